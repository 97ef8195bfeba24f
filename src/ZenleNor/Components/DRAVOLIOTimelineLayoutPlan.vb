' Turns a theme-driven responsive profile and a size intent into fixed layout numbers for the
' timeline. Create resolves the profile against the shared Thresholds, derives a content DPI and a
' chrome DPI, and insets the bounds by padding scaled with the chrome DPI. It then passes the
' results to the private constructor, which guards them again. A plan therefore never holds a null
' profile, a metric DPI under 0.25 or a content rectangle one pixel or thinner.
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' متخطط هندسي صغير لمكون التسلسل الزمني الرسومي.
    ''' يحسب المقاييس من ملف التخطيط المتجاوب الناتج عن الثيم و SizeIntent الممرر للمكون.
    ''' لا يرسم؛ كل ما يقدمه أرقام محسوبة يمكن اختبارها من غير WinForms.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTimelineLayoutPlan
        ''' <summary>
        ''' Create and the constructor's fallback profile both resolve against these same
        ''' thresholds.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
            New DRAVOLIOResponsiveLayoutThresholds(720.0F, 360.0F, 520.0F, 140.0F, 320.0F, 96.0F, 180.0F, 48.0F)

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, metricDpi As Single,
                        contentRectPx As SKRect, forceCompactRows As Boolean)
            ' A null profile is replaced by one resolved from an empty context, an empty size and
            ' the default size intent, so ResponsiveProfile and PixelDpi can always be read.
            _ResponsiveProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            _PixelDpi = _ResponsiveProfile.DpiScale
            ' The floor holds even when Create passes a zero or negative product from a bad
            ' DpiScale.
            _MetricDpi = System.Math.Max(0.25F, metricDpi)
            ' Rectangles one pixel or less in either dimension become SKRect.Empty, including
            ' inverted ones where padding exceeds the bounds.
            _ContentRectPx = If(contentRectPx.Width > 1.0F AndAlso contentRectPx.Height > 1.0F,
                contentRectPx, SKRect.Empty)
            _ForceCompactRows = forceCompactRows
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property PixelDpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property ContentRectPx As SKRect
        Friend ReadOnly Property ForceCompactRows As Boolean

        Friend Shared Function Create(ctx As JalriRexContext, boundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOTimelineLayoutPlan
            Dim profile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, boundsPx, sizeIntent, Thresholds)
            ' Example: DpiScale 1.5 with ContentScale 2.0 clamps to 1.22, giving 1.83, while
            ' ContentScale 0.9 passes through, giving 1.35.
            Dim metricDpi = profile.DpiScale *
                            ClampScale(profile.ContentScale, 0.66F, 1.22F)
            ' Chrome gets its own, slightly lower range, so padding scales apart from the content
            ' metric.
            Dim chromeDpi = profile.DpiScale *
                            ClampScale(profile.ChromeScale, 0.62F, 1.18F)
            Dim horizontalPadding = Values.TimelineTokens.PaddingHorizontalDip * chromeDpi
            Dim verticalPadding = Values.TimelineTokens.PaddingVerticalDip * chromeDpi
            Dim contentRect = New SKRect(
                boundsPx.Left + horizontalPadding,
                boundsPx.Top + verticalPadding,
                boundsPx.Right - horizontalPadding,
                boundsPx.Bottom - verticalPadding)
            ' A collapsed profile gets no content area at all, whatever the padding produced.
            If profile.IsCollapsed Then contentRect = SKRect.Empty
            Return New DRAVOLIOTimelineLayoutPlan(profile, metricDpi, contentRect, profile.IsCompactOrSmaller)
        End Function

        Private Shared Function ClampScale(value As Single, minValue As Single, maxValue As Single) As Single
            ' A non-finite or non-positive scale yields 1, meaning plain DPI, instead of being
            ' clamped to the minimum. For example, NaN gives 1.0, while 0.5 in the range 0.66 to
            ' 1.22 gives 0.66.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return System.Math.Max(minValue, System.Math.Min(maxValue, value))
        End Function
    End Class
End Namespace
