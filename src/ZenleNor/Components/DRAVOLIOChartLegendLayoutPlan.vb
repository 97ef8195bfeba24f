' Turns a responsive layout profile into fixed pixel metrics and visibility switches for a chart
' legend. Create takes the given profile, or a default resolved with Thresholds when none is
' given. It scales each design token by the DPI multiplied by a chrome, gap or content factor, and
' decides which sections appear from the layout mode and the available width. It then passes
' everything to the private constructor, which clamps every value into a usable range, so drawing
' code can read the plan without further checks.
Imports System
Imports ZenleNor.Layout

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOChartLegendLayoutPlan
        ''' <summary>
        ''' Passed to the resolver only when no profile is supplied, both in Create and in the
        ''' constructor; the eight values are handed over as they stand.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(420.0F, 300.0F, 330.0F, 230.0F, 240.0F, 160.0F, 150.0F, 96.0F)
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                    paddingPx As Single,
                    headerHeightPx As Single,
                    footerHeightPx As Single,
                    rowHeightPx As Single,
                    rowGapPx As Single,
                    rowPaddingPx As Single,
                    rowRadiusPx As Single,
                    swatchSizePx As Single,
                    swatchRadiusPx As Single,
                    valueWidthPx As Single,
                    maxVisibleItems As Integer,
                    showHeader As Boolean,
                    showSummary As Boolean,
                    showFooter As Boolean,
                    showValues As Boolean,
                    showValueBars As Boolean)
            ' A Nothing profile is replaced by one resolved from an empty context, an empty size
            ' and the default size, the same fallback Create uses, so direct construction behaves
            ' alike and the lines below can read Mode and DpiScale.
            Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))

            ResponsiveProfile = resolvedProfile
            Mode = resolvedProfile.Mode
            ' A non-positive, NaN or infinite DpiScale becomes 1, and anything below 0.64 is
            ' raised to 0.64; for example 0.5 gives 0.64 and 0 gives 1.
            Dpi = CSng(Math.Max(0.64R, PositiveOrDefault(resolvedProfile.DpiScale, 1.0F)))
            ' NaN, infinite or negative measurements collapse to zero instead of failing, and a
            ' hidden header or footer passed as 0 stays 0.
            _PaddingPx = PositiveOrZero(paddingPx)
            _HeaderHeightPx = PositiveOrZero(headerHeightPx)
            _FooterHeightPx = PositiveOrZero(footerHeightPx)
            ' Rows are at least 24 px tall even when the scaled token is smaller or invalid, so a
            ' scaled height of 18 becomes 24.
            _RowHeightPx = Math.Max(24.0F, PositiveOrDefault(rowHeightPx, 24.0F))
            _RowGapPx = PositiveOrZero(rowGapPx)
            _RowPaddingPx = PositiveOrZero(rowPaddingPx)
            _RowRadiusPx = PositiveOrZero(rowRadiusPx)
            ' Swatches get the same kind of floor at 8 px.
            _SwatchSizePx = Math.Max(8.0F, PositiveOrDefault(swatchSizePx, 8.0F))
            _SwatchRadiusPx = PositiveOrZero(swatchRadiusPx)
            _ValueWidthPx = PositiveOrZero(valueWidthPx)
            ' At least one row stays visible even if zero or a negative cap is passed.
            _MaxVisibleItems = Math.Max(1, maxVisibleItems)
            _ShowHeader = showHeader
            _ShowSummary = showSummary
            _ShowFooter = showFooter
            _ShowValues = showValues
            _ShowValueBars = showValueBars
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property RowGapPx As Single
        Friend ReadOnly Property RowPaddingPx As Single
        Friend ReadOnly Property RowRadiusPx As Single
        Friend ReadOnly Property SwatchSizePx As Single
        Friend ReadOnly Property SwatchRadiusPx As Single
        Friend ReadOnly Property ValueWidthPx As Single
        Friend ReadOnly Property MaxVisibleItems As Integer
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowSummary As Boolean
        Friend ReadOnly Property ShowFooter As Boolean
        Friend ReadOnly Property ShowValues As Boolean
        Friend ReadOnly Property ShowValueBars As Boolean

        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOChartLegendLayoutPlan
            Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            ' Each scale is floored at 0.64 so small or zero profile factors cannot shrink the
            ' legend away; DpiScale 1.0 with ChromeScale 0.4 gives 0.4, raised to 0.64, while
            ' DpiScale 1.5 with ChromeScale 0.5 gives 0.75.
            Dim dpiScale = CSng(Math.Max(0.64R, resolvedProfile.DpiScale))
            Dim chromeScale = CSng(Math.Max(0.64R, dpiScale * resolvedProfile.ChromeScale))
            Dim gapScale = CSng(Math.Max(0.64R, dpiScale * resolvedProfile.GapScale))
            Dim contentScale = CSng(Math.Max(0.64R, dpiScale * resolvedProfile.ContentScale))
            ' The header shows in every mode except Collapsed, the footer only in Full and Dense,
            ' the summary only in Full with at least 300 DIP of width, and values only above the
            ' minimal modes with at least 230 DIP.
            Dim showHeader = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showFooter = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showSummary = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full AndAlso resolvedProfile.AvailableSizeDip.Width >= 300.0F
            Dim showValues = Not resolvedProfile.IsMinimalOrSmaller AndAlso resolvedProfile.AvailableSizeDip.Width >= 230.0F
            Dim maxVisibleItems As Integer

            ' Row cap by mode: Full and Dense allow five, Compact four, and every other mode
            ' three.
            Select Case resolvedProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full
                    maxVisibleItems = 5
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    maxVisibleItems = Math.Min(5, 5)
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    maxVisibleItems = 4
                Case Else
                    maxVisibleItems = 3
            End Select

            ' Padding and row spacing follow gapScale; header, footer, radii and swatch follow
            ' chromeScale; row height and value column follow contentScale. A hidden header,
            ' footer or value column is passed as zero so callers can size them without checking
            ' the flags. Value bars need values and a mode above compact.
            Return New DRAVOLIOChartLegendLayoutPlan(
            resolvedProfile,
            Values.ChartLegendTokens.PaddingDip * gapScale,
            If(showHeader, Values.ChartLegendTokens.HeaderHeightDip * chromeScale, 0.0F),
            If(showFooter, Values.ChartLegendTokens.FooterHeightDip * chromeScale, 0.0F),
            Values.ChartLegendTokens.RowHeightDip * contentScale,
            Values.ChartLegendTokens.RowGapDip * gapScale,
            Values.ChartLegendTokens.RowPaddingDip * gapScale,
            Values.ChartLegendTokens.RowRadiusDip * chromeScale,
            Values.ChartLegendTokens.SwatchSizeDip * chromeScale,
            Values.ChartLegendTokens.SwatchRadiusDip * chromeScale,
            If(showValues, Values.ChartLegendTokens.ValueWidthDip * contentScale, 0.0F),
            maxVisibleItems,
            showHeader,
            showSummary,
            showFooter,
            showValues,
            showValues AndAlso Not resolvedProfile.IsCompactOrSmaller)
        End Function

        ''' <summary>
        ''' For sizes where zero makes no sense: NaN, infinity, zero and negatives all yield the
        ''' fallback.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return fallback
            End If

            Return value
        End Function

        ''' <summary>
        ''' For sizes where zero is valid: only NaN, infinity and negatives are replaced, so 0
        ''' passes through unchanged.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function
    End Class
End Namespace
