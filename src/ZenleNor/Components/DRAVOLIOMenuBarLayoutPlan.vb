' Turns a menu bar's pixel bounds and size intent into fixed layout values: a responsive profile,
' a pixel DPI, a metric DPI and an inner content rectangle. Create resolves the profile from the
' theme, derives the scales and insets the bounds, and the private constructor then normalizes
' these values.
Imports SkiaSharp
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOMenuBarLayoutPlan
        ''' <summary>
        ''' These thresholds are shared by every plan and are passed both to the theme-based
        ''' resolver and to the fallback resolver.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(760F, 42F, 360F, 32F,
                                                                              220F,
                                                                              22F,
                                                                              128F,
                                                                              14F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property PixelDpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property ContentRectPx As SKRect

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        metricDpiValue As Single,
                        contentRect As SKRect)
            ' A null profile falls back to one resolved from an empty context and empty size, so
            ' PixelDpi and ResponsiveProfile always have a value.
            Dim resolvedProfile = If(profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                            SKSize.Empty,
                                                            DRAVOLIOSize.Default,
                                                            Thresholds))
            _ResponsiveProfile = resolvedProfile
            _PixelDpi = resolvedProfile.DpiScale
            ' Flooring at 0.25 keeps MetricDpi positive even when a caller passes zero or a
            ' negative value.
            _MetricDpi = Math.Max(0.25F, metricDpiValue)
            ' An inset rectangle whose padding exceeds the bounds has a width or height of 1 or
            ' less, or a negative one, and is replaced by an empty rectangle.
            _ContentRectPx = If(contentRect.Width > 1F AndAlso contentRect.Height > 1F, contentRect, SKRect.Empty)
        End Sub

        Friend Shared Function Create(ctx As JalriRexContext,
                                      boundsPx As SKRect,
                                      sizeIntent As DRAVOLIOSize) As DRAVOLIOMenuBarLayoutPlan
            Dim profile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)
            ' For example, a DpiScale of 2 and a ContentScale of 1.5 clamp to 1.2, giving a metric
            ' DPI of 2.4.
            Dim metricDpiValue = profile.DpiScale * ClampScale(profile.ContentScale, 0.66F, 1.2F)
            Dim chromeScale = profile.DpiScale * ClampScale(profile.ChromeScale, 0.62F, 1.18F)
            Dim contentRect As New SKRect(boundsPx.Left + ZenleNor.Values.MenuTokens.MenuBarPaddingHorizontalDip * chromeScale,
                                          boundsPx.Top + ZenleNor.Values.MenuTokens.MenuBarPaddingVerticalDip * chromeScale,
                                          boundsPx.Right - ZenleNor.Values.MenuTokens.MenuBarPaddingHorizontalDip * chromeScale,
                                          boundsPx.Bottom - ZenleNor.Values.MenuTokens.MenuBarPaddingVerticalDip * chromeScale)
            ' A collapsed profile keeps its scales but has no content area.
            If profile.IsCollapsed Then contentRect = SKRect.Empty
            Return New DRAVOLIOMenuBarLayoutPlan(profile, metricDpiValue, contentRect)
        End Function

        Private Shared Function ClampScale(value As Single,
                                           minValue As Single,
                                           maxValue As Single) As Single
            ' Invalid or non-positive scales become 1, which is neutral, instead of being clamped
            ' to the minimum.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0F Then Return 1F
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function
    End Class
End Namespace
