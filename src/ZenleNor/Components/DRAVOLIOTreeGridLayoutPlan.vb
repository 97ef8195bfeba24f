' Turns a responsive layout profile into fixed pixel metrics and visibility flags for the tree
' grid. Create reads the profile's mode and its DPI, chrome, gap and content scales. It multiplies
' the TreeGridTokens design sizes by those scales, picks row and column limits per mode, and
' passes everything to the private constructor, which sanitizes each value again. A null profile
' is replaced, in both places, by one resolved from an empty logical size with the shared
' Thresholds, so a plan can be built without a profile. The finished plan is immutable.
Imports ZenleNor.Layout

Namespace ZenleNor.Components
''' <summary>
''' Internal adaptive layout plan for the Tree grid.
''' It keeps chrome, density, and future layer toggles out of the draw methods.
''' </summary>
Friend NotInheritable Class DRAVOLIOTreeGridLayoutPlan

    ''' <summary>
    ''' Used whenever a null profile must be resolved here; the first two arguments come from the
    ''' tree-grid design tokens and the rest are fixed literals handed to the threshold type.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
        Values.TreeGridTokens.PreferredWidthDip,
        Values.TreeGridTokens.PreferredHeightDip,
        720.0F,
        380.0F,
        460.0F,
        260.0F,
        260.0F,
        170.0F)

    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
    Friend ReadOnly Property Dpi As Single

    Friend ReadOnly Property ContentInsetPx As Single
    Friend ReadOnly Property HeaderHeightPx As Single
    Friend ReadOnly Property HeaderGapPx As Single
    Friend ReadOnly Property FooterHeightPx As Single
    Friend ReadOnly Property FooterGapPx As Single
    Friend ReadOnly Property GridHeaderHeightPx As Single
    Friend ReadOnly Property GridInnerInsetPx As Single
    Friend ReadOnly Property RowHeightPx As Single
    Friend ReadOnly Property RowGapPx As Single
    Friend ReadOnly Property SummaryWidthPx As Single
    Friend ReadOnly Property MaxVisibleRows As Integer
    Friend ReadOnly Property MaxVisibleValueColumns As Integer

    Friend ReadOnly Property ShowHeader As Boolean
    Friend ReadOnly Property ShowHeaderSummary As Boolean
    Friend ReadOnly Property ShowFooter As Boolean

    Private Sub New(
        profile As DRAVOLIOResponsiveLayoutProfile,
        dpi As Single,
        contentInsetPx As Single,
        headerHeightPx As Single,
        headerGapPx As Single,
        footerHeightPx As Single,
        footerGapPx As Single,
        gridHeaderHeightPx As Single,
        gridInnerInsetPx As Single,
        rowHeightPx As Single,
        rowGapPx As Single,
        summaryWidthPx As Single,
        maxVisibleRows As Integer,
        maxVisibleValueColumns As Integer,
        showHeader As Boolean,
        showHeaderSummary As Boolean,
        showFooter As Boolean)

        ' Repeats Create's null fallback so the constructor never stores a null profile; Mode is
        ' read from this normalized profile.
        Dim normalizedProfile As DRAVOLIOResponsiveLayoutProfile =
            If(
                profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))

        Me.ResponsiveProfile = normalizedProfile
        Me.Mode = normalizedProfile.Mode
        ' Create passes its chrome scale here. A NaN, infinite or non-positive value falls back to
        ' the profile's DpiScale, and the result is floored at 0.64, so 0.5 becomes 0.64.
        Me.Dpi = Math.Max(0.64F, PositiveOrDefault(dpi, normalizedProfile.DpiScale))

        ' Metrics may legitimately be zero, as hidden header and footer values are, so only NaN,
        ' infinite or negative inputs are reset to 0.
        Me.ContentInsetPx = PositiveOrZero(contentInsetPx)
        Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
        Me.HeaderGapPx = PositiveOrZero(headerGapPx)
        Me.FooterHeightPx = PositiveOrZero(footerHeightPx)
        Me.FooterGapPx = PositiveOrZero(footerGapPx)
        Me.GridHeaderHeightPx = PositiveOrZero(gridHeaderHeightPx)
        Me.GridInnerInsetPx = PositiveOrZero(gridInnerInsetPx)
        ' Rows cannot collapse: an invalid input becomes 12, and a valid one below 12, such as
        ' 9.5, is raised to 12.
        Me.RowHeightPx = Math.Max(12.0F, PositiveOrDefault(rowHeightPx, 12.0F))
        Me.RowGapPx = PositiveOrZero(rowGapPx)
        Me.SummaryWidthPx = PositiveOrZero(summaryWidthPx)
        ' A limit below 1, including 0 or a negative, is raised to 1.
        Me.MaxVisibleRows = Math.Max(1, maxVisibleRows)
        Me.MaxVisibleValueColumns = Math.Max(1, maxVisibleValueColumns)

        Me.ShowHeader = showHeader
        Me.ShowHeaderSummary = showHeaderSummary
        Me.ShowFooter = showFooter
    End Sub

    Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOTreeGridLayoutPlan
        Dim p As DRAVOLIOResponsiveLayoutProfile =
            If(
                profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))

        ' Each scale is DpiScale times one profile factor, floored at 0.64; DpiScale 1.5 with
        ' ChromeScale 0.8 gives 1.2, while 0.5 with 1.0 gives 0.64.
        Dim chromeScale As Single = Math.Max(0.64F, p.DpiScale * p.ChromeScale)
        Dim gapScale As Single = Math.Max(0.64F, p.DpiScale * p.GapScale)
        Dim contentScale As Single = Math.Max(0.64F, p.DpiScale * p.ContentScale)
        ' The header shows in every mode except Collapsed. The footer shows only in Default, Dense
        ' and Compact, so Full and Collapsed have none. The header summary shows only in Default
        ' and Dense.
        Dim hasHeader As Boolean = Not p.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
        Dim hasFooter As Boolean = p.Mode = DRAVOLIOResponsiveLayoutMode.[Default] OrElse
                                   p.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse
                                   p.Mode = DRAVOLIOResponsiveLayoutMode.Compact
        Dim hasHeaderSummary As Boolean = p.Mode = DRAVOLIOResponsiveLayoutMode.[Default] OrElse
                                          p.Mode = DRAVOLIOResponsiveLayoutMode.Dense

        Dim maxVisibleRows As Integer
        Dim maxVisibleValueColumns As Integer
        ' Full takes its limits from the design tokens and Dense and Compact use fixed smaller
        ' caps. Every other mode, Default and Collapsed among them, gets the Case Else limits of 4
        ' rows and 1 value column.
        Select Case p.Mode
            Case DRAVOLIOResponsiveLayoutMode.Full
                maxVisibleRows = Values.TreeGridTokens.MaxVisibleRows
                maxVisibleValueColumns = Values.TreeGridTokens.MaxVisibleValueColumns
            Case DRAVOLIOResponsiveLayoutMode.Dense
                maxVisibleRows = 8
                maxVisibleValueColumns = 3
            Case DRAVOLIOResponsiveLayoutMode.Compact
                maxVisibleRows = 6
                maxVisibleValueColumns = 2
            Case Else
                maxVisibleRows = 4
                maxVisibleValueColumns = 1
        End Select

        ' A hidden header or footer gets zero height and zero gap. Fixed gaps scale with gapScale,
        ' so 10 at gapScale 1.2 gives a 12 px header gap. The summary width of 280 at chromeScale
        ' 1.25 gives 350 px. Only row height uses contentScale.
        Return New DRAVOLIOTreeGridLayoutPlan(
            p,
            chromeScale,
            Values.TreeGridTokens.PaddingDip * chromeScale,
            If(hasHeader, Values.TreeGridTokens.HeaderHeightDip * chromeScale, 0.0F),
            If(hasHeader, 10.0F * gapScale, 0.0F),
            If(hasFooter, Values.TreeGridTokens.FooterHeightDip * chromeScale, 0.0F),
            If(hasFooter, 8.0F * gapScale, 0.0F),
            Values.TreeGridTokens.GridHeaderHeightDip * chromeScale,
            6.0F * gapScale,
            Values.TreeGridTokens.RowHeightDip * contentScale,
            Values.TreeGridTokens.RowGapDip * gapScale,
            280.0F * chromeScale,
            maxVisibleRows,
            maxVisibleValueColumns,
            hasHeader,
            hasHeaderSummary,
            hasFooter)
    End Function

    ''' <summary>
    ''' Returns fallback for NaN, infinity of either sign, or any value at or below zero; 0 and -2
    ''' both yield the fallback.
    ''' </summary>
    Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse
           Single.IsInfinity(value) OrElse
           value <= 0.0F Then
            Return fallback
        End If
        Return value
    End Function

    ''' <summary>
    ''' Unlike PositiveOrDefault, keeps zero and maps NaN, infinity and negatives to 0.
    ''' </summary>
    Private Shared Function PositiveOrZero(value As Single) As Single
        If Single.IsNaN(value) OrElse
           Single.IsInfinity(value) OrElse
           value < 0.0F Then
            Return 0.0F
        End If
        Return value
    End Function

End Class
End Namespace
