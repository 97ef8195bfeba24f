' Turns a responsive layout profile into fixed pixel metrics for a tooltip: padding, screen gap,
' width limits, minimum text width, a line cap and the arrow size. Create resolves the profile
' from the theme context, available bounds and size intent against the shared Thresholds. The
' private constructor clamps the profile's chrome, gap and content scales, then multiplies fixed
' base sizes by DPI and the matching scale. Every value is read-only after construction, so a
' change of bounds, DPI or theme needs a new plan.
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Controls
    Friend NotInheritable Class DRAVOLIOTooltipLayoutPlan
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(320.0F, 96.0F, 220.0F, 72.0F, 150.0F, 48.0F, 78.0F, 24.0F)

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            ' A null profile falls back to one resolved from an empty context and an empty size,
            ' so the steps below never read from a null profile.
            Dim safeProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Dim chromeScale As Single = ClampScale(safeProfile.ChromeScale, 0.66F, 1.22F)
            Dim gapScale As Single = ClampScale(safeProfile.GapScale, 0.56F, 1.16F)
            Dim contentScale As Single = ClampScale(safeProfile.ContentScale, 0.66F, 1.22F)
            ' Collapsed mode caps each scale further. For example, a chrome scale of 1.0 becomes
            ' 0.72, so PaddingXPx at DPI 1.5 drops from 15 to 10.8.
            If safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                chromeScale = Math.Min(chromeScale, 0.72F)
                gapScale = Math.Min(gapScale, 0.62F)
                contentScale = Math.Min(contentScale, 0.74F)
            End If

            ResponsiveProfile = safeProfile
            Dpi = safeProfile.DpiScale
            ' MetricDpi multiplies DPI by the clamped content scale, e.g. 2.0 × 0.8 = 1.6.
            MetricDpi = safeProfile.DpiScale * contentScale
            PaddingXPx = 10.0F * safeProfile.DpiScale * chromeScale
            PaddingYPx = 6.0F * safeProfile.DpiScale * chromeScale
            ScreenGapPx = 8.0F * safeProfile.DpiScale * gapScale
            MinWidthPx = 46.0F * safeProfile.DpiScale * chromeScale
            MaxWidthPx = 320.0F * safeProfile.DpiScale * contentScale
            MinTextWidthPx = 32.0F * safeProfile.DpiScale * contentScale
            ' Collapsed allows 2 lines and Minimal allows 3; every other mode allows 8.
            MaxLines = If(safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed, 2, If(safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal, 3, 8))
            ' The arrow size is never below 4 px before snapping: at DPI 1 with chrome scale 0.5
            ' the raw 3.5 is raised to 4.
            ArrowSizePx = PixelSnap.SafeRadius(Math.Max(4.0F, 7.0F * safeProfile.DpiScale * chromeScale))
        End Sub

        Friend Shared Function Create(ctx As JalriRexContext, availableBoundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOTooltipLayoutPlan
            Return New DRAVOLIOTooltipLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
        End Function

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property PaddingXPx As Single
        Friend ReadOnly Property PaddingYPx As Single
        Friend ReadOnly Property ScreenGapPx As Single
        Friend ReadOnly Property MinWidthPx As Single
        Friend ReadOnly Property MaxWidthPx As Single
        Friend ReadOnly Property MinTextWidthPx As Single
        Friend ReadOnly Property MaxLines As Integer
        Friend ReadOnly Property ArrowSizePx As Single

        Private Shared Function ClampScale(value As Single, minimum As Single, maximum As Single) As Single
            ' Non-finite or non-positive scales reset to the neutral 1.0 rather than to the
            ' minimum. Other values are clamped, so 1.5 against a 1.22 ceiling yields 1.22.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Min(maximum, Math.Max(minimum, value))
        End Function
    End Class
End Namespace
