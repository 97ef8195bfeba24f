' Builds an immutable layout plan for a status banner from a theme context, pixel bounds and a
' size intent. Create resolves a responsive profile against the shared Thresholds, derives a
' metric DPI from the profile's chrome and content scales, and decides whether the icon fits. The
' private constructor stores the results, filling in a fallback profile when given Nothing.
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Controls
    Friend NotInheritable Class DRAVOLIOStatusBannerLayoutPlan
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            520.0F, 86.0F,
            320.0F, 72.0F,
            220.0F, 48.0F,
            128.0F, 28.0F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property PixelDpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property ShowIcon As Boolean

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        metricDpi As Single,
                        showIcon As Boolean)
            ' A Nothing profile is replaced by one resolved from an empty context, empty size and
            ' default size intent, so PixelDpi is read from a non-null profile.
            Dim safeProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SkiaSharp.SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))
            Me.ResponsiveProfile = safeProfile
            Me.PixelDpi = safeProfile.DpiScale
            ' The metric DPI is floored at 0.25.
            Me.MetricDpi = Math.Max(0.25F, metricDpi)
            Me.ShowIcon = showIcon
        End Sub

        Friend Shared Function Create(ctx As JalriRexContext,
                                      boundsPx As SkiaSharp.SKRect,
                                      sizeIntent As DRAVOLIOSize,
                                      requestedIcon As Boolean) As DRAVOLIOStatusBannerLayoutPlan
            Dim profile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)
            ' The chrome and content scales are averaged, then clamped. For example, chrome 1.5
            ' and content 1.0 average to 1.25, which clamps to 1.22; with DpiScale 2 the metric
            ' DPI becomes 2.44.
            Dim metricScale = ClampScale((profile.ChromeScale + profile.ContentScale) * 0.5F, 0.66F, 1.22F)
            Dim metricDpi = profile.DpiScale * metricScale
            ' The icon needs three things: a request, a profile that is not minimal or smaller,
            ' and a width of at least 210 scaled by DpiScale (315 px at DpiScale 1.5).
            Dim showIcon = requestedIcon AndAlso
                           Not profile.IsMinimalOrSmaller AndAlso
                           boundsPx.Width >= 210.0F * profile.DpiScale

            Return New DRAVOLIOStatusBannerLayoutPlan(profile, metricDpi, showIcon)
        End Function

        Private Shared Function ClampScale(value As Single,
                                           minValue As Single,
                                           maxValue As Single) As Single
            ' NaN, infinite, zero or negative averages become 1.0 rather than being clamped to
            ' minValue.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function
    End Class
End Namespace
