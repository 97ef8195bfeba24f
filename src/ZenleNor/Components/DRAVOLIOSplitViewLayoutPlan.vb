' Turns a theme context, pixel bounds and a size intent into one read-only set of split-view
' layout metrics. Create asks the responsive resolver for a profile using the shared Thresholds.
' It then derives a text metric scale and a padding from the profile's DPI, content and chrome
' scales, and the private constructor applies final lower bounds to both.
Option Strict On
Option Explicit On

Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOSplitViewLayoutPlan
        ''' <summary>
        ''' One instance is shared by every plan, so each resolution uses the same breakpoints. The
        ''' first two arguments come from the preferred size tokens.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
            New DRAVOLIOResponsiveLayoutThresholds(
                SplitViewTokens.PreferredWidthDip,
                SplitViewTokens.PreferredHeightDip,
                720.0F,
                280.0F,
                520.0F,
                190.0F,
                260.0F,
                110.0F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property PixelDpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property PaddingPx As Single

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, metricDpi As Single, paddingPx As Single)
            ' A null profile falls back to one resolved from an empty context and size, so
            ' ResponsiveProfile and PixelDpi are never read from Nothing.
            Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Me.ResponsiveProfile = resolvedProfile
            Me.PixelDpi = resolvedProfile.DpiScale
            Me.MetricDpi = Math.Max(0.25F, metricDpi)
            Me.PaddingPx = Math.Max(0.0F, paddingPx)
        End Sub

        Friend Shared Function Create(ctx As JalriRexContext,
                                      boundsPx As SKRect,
                                      sizeIntent As DRAVOLIOSize) As DRAVOLIOSplitViewLayoutPlan
            Dim profile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)
            ' A non-positive or non-finite ContentScale counts as 1. Otherwise it is clamped to
            ' 0.66–1.24; for example, DpiScale 2 with ContentScale 1.5 gives 2 × 1.24 = 2.48.
            Dim metricDpi = profile.DpiScale * ClampScale(profile.ContentScale, 0.66F, 1.24F)
            Dim paddingPx = SplitViewTokens.PaddingDip * profile.DpiScale * ClampScale(profile.ChromeScale, 0.62F, 1.22F)
            ' For example, 18 dip × DpiScale 2 × ChromeScale 1 = 36 px, which a collapsed profile
            ' caps at 4 × 2 = 8 px.
            If profile.IsCollapsed Then paddingPx = Math.Min(paddingPx, 4.0F * profile.DpiScale)
            Return New DRAVOLIOSplitViewLayoutPlan(profile, metricDpi, paddingPx)
        End Function

        Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0 Then Return 1.0F
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function
    End Class
End Namespace
