' Turns a responsive layout profile into a fixed set of pixel sizes and visibility flags for a
' data form. Create resolves the profile, falling back to a default built from Thresholds when
' none is given. It derives separate chrome, gap and content scales from the DPI scale, decides
' which header, summary and helper areas show and whether labels stack above values, and
' multiplies design tokens by those scales. The private constructor then sanitizes every value, so
' a finished plan holds no NaN, infinite or negative size. Callers only read the resulting
' properties.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Runtime.CompilerServices
Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIODataFormLayoutPlan

        ''' <summary>
        ''' Passed to the resolver whenever no profile is supplied, both in Create and in the
        ''' constructor, so every default plan resolves against these same eight values.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            720.0F,
            320.0F,
            520.0F,
            250.0F,
            340.0F,
            190.0F,
            230.0F,
            120.0F)

        ''' <summary>
        ''' Lengths that are NaN, infinite or negative become 0, while zero stays 0, so hidden areas
        ''' keep no space.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        paddingHorizontalPx As Single,
                        paddingVerticalPx As Single,
                        radiusPx As Single,
                        headerTitleHeightPx As Single,
                        headerDescriptionHeightPx As Single,
                        headerGapPx As Single,
                        headerBottomGapPx As Single,
                        summaryHeightPx As Single,
                        summaryGapPx As Single,
                        rowHeightPx As Single,
                        rowGapPx As Single,
                        rowRadiusPx As Single,
                        rowPaddingHorizontalPx As Single,
                        rowPaddingVerticalPx As Single,
                        labelColumnWidthPx As Single,
                        helperHeightPx As Single,
                        showDescription As Boolean,
                        showSummary As Boolean,
                        showHelperText As Boolean,
                        stackLabelAndValue As Boolean)
            ' Repeats the fallback from Create, so a plan never holds a null profile even if the
            ' constructor receives Nothing.
            _ResponsiveProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            _Mode = _ResponsiveProfile.Mode
            ' A DPI scale that is zero, negative, NaN or infinite is first replaced by 1.0; any
            ' valid scale below 0.64 is raised to 0.64.
            _Dpi = Math.Max(0.64F, PositiveOrDefault(_ResponsiveProfile.DpiScale, 1.0F))
            _PaddingHorizontalPx = PositiveOrZero(paddingHorizontalPx)
            _PaddingVerticalPx = PositiveOrZero(paddingVerticalPx)
            _RadiusPx = PositiveOrZero(radiusPx)
            _HeaderTitleHeightPx = PositiveOrZero(headerTitleHeightPx)
            _HeaderDescriptionHeightPx = PositiveOrZero(headerDescriptionHeightPx)
            _HeaderGapPx = PositiveOrZero(headerGapPx)
            _HeaderBottomGapPx = PositiveOrZero(headerBottomGapPx)
            _SummaryHeightPx = PositiveOrZero(summaryHeightPx)
            _SummaryGapPx = PositiveOrZero(summaryGapPx)
            ' Row height gets its own floor instead of PositiveOrZero: invalid or non-positive
            ' input becomes 24, and a smaller value such as 18 is raised to 24, so a row never
            ' collapses.
            _RowHeightPx = Math.Max(24.0F, PositiveOrDefault(rowHeightPx, 24.0F))
            _RowGapPx = PositiveOrZero(rowGapPx)
            _RowRadiusPx = PositiveOrZero(rowRadiusPx)
            _RowPaddingHorizontalPx = PositiveOrZero(rowPaddingHorizontalPx)
            _RowPaddingVerticalPx = PositiveOrZero(rowPaddingVerticalPx)
            _LabelColumnWidthPx = PositiveOrZero(labelColumnWidthPx)
            _HelperHeightPx = PositiveOrZero(helperHeightPx)
            _ShowDescription = showDescription
            _ShowSummary = showSummary
            _ShowHelperText = showHelperText
            _StackLabelAndValue = stackLabelAndValue
        End Sub

        ''' <summary>
        ''' Each property is assigned only in the private constructor, so a plan cannot change after
        ''' Create returns it.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingHorizontalPx As Single
        Friend ReadOnly Property PaddingVerticalPx As Single
        Friend ReadOnly Property RadiusPx As Single
        Friend ReadOnly Property HeaderTitleHeightPx As Single
        Friend ReadOnly Property HeaderDescriptionHeightPx As Single
        Friend ReadOnly Property HeaderGapPx As Single
        Friend ReadOnly Property HeaderBottomGapPx As Single
        Friend ReadOnly Property SummaryHeightPx As Single
        Friend ReadOnly Property SummaryGapPx As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property RowGapPx As Single
        Friend ReadOnly Property RowRadiusPx As Single
        Friend ReadOnly Property RowPaddingHorizontalPx As Single
        Friend ReadOnly Property RowPaddingVerticalPx As Single
        Friend ReadOnly Property LabelColumnWidthPx As Single
        Friend ReadOnly Property HelperHeightPx As Single
        Friend ReadOnly Property ShowDescription As Boolean
        Friend ReadOnly Property ShowSummary As Boolean
        Friend ReadOnly Property ShowHelperText As Boolean
        Friend ReadOnly Property StackLabelAndValue As Boolean

        ''' <summary>
        ''' compactOverride hides the description and helper text and forces the dense row height,
        ''' but it leaves summary visibility and label stacking to the profile alone.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile, compactOverride As Boolean) As DRAVOLIODataFormLayoutPlan
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            ' Every scale has the same 0.64 floor. With DpiScale 1.5, GapScale 0.4 and ChromeScale
            ' 1.0, gapScale is Max(0.64, 0.6) = 0.64 and chromeScale is 1.5.
            Dim dpiScale As Single = Math.Max(0.64F, resolvedProfile.DpiScale)
            Dim chromeScale As Single = Math.Max(0.64F, dpiScale * resolvedProfile.ChromeScale)
            Dim gapScale As Single = Math.Max(0.64F, dpiScale * resolvedProfile.GapScale)
            Dim contentScale As Single = Math.Max(0.64F, dpiScale * resolvedProfile.ContentScale)
            ' Labels stack above values in Compact, Minimal and Collapsed modes, and in any other
            ' mode, Expanded included, once the available width drops below 420 dip.
            Dim labelStacked As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact OrElse
                resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal OrElse
                resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed OrElse
                resolvedProfile.AvailableSizeDip.Width < 420.0F
            ' The description shows only in Expanded and Dense modes; when hidden, its height is
            ' passed as 0.
            Dim descriptionVisible As Boolean = Not compactOverride AndAlso (resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Expanded OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense)
            ' Summary is hidden only in Minimal and Collapsed, and then both its height and its
            ' gap become 0, so no empty space is left.
            Dim summaryVisible As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim helperTextVisible As Boolean = Not compactOverride AndAlso resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            ' Only Expanded mode without the override uses the normal row height token; every
            ' other case uses the dense token.
            Dim rowHeight As Single = If(compactOverride OrElse resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Expanded, Values.DataFormTokens.DenseRowHeightDip, Values.DataFormTokens.RowHeightDip)
            ' A stacked row is raised to at least 58 dip before scaling; with contentScale 1.25, a
            ' dense token below 58 ends as 58 × 1.25 = 72.5 px.
            If labelStacked Then rowHeight = Math.Max(rowHeight, 58.0F)

            Return New DRAVOLIODataFormLayoutPlan(
                profile:=resolvedProfile,
                paddingHorizontalPx:=Values.DataFormTokens.PaddingHorizontalDip * gapScale,
                paddingVerticalPx:=Values.DataFormTokens.PaddingVerticalDip * gapScale,
                radiusPx:=Values.DataFormTokens.RadiusDip * chromeScale,
                headerTitleHeightPx:=26.0F * chromeScale,
                headerDescriptionHeightPx:=If(descriptionVisible, 20.0F * contentScale, 0.0F),
                headerGapPx:=Values.DataFormTokens.HeaderGapDip * gapScale,
                headerBottomGapPx:=Values.DataFormTokens.HeaderBottomGapDip * gapScale,
                summaryHeightPx:=If(summaryVisible, Values.DataFormTokens.SummaryHeightDip * contentScale, 0.0F),
                summaryGapPx:=If(summaryVisible, Values.DataFormTokens.SummaryGapDip * gapScale, 0.0F),
                rowHeightPx:=rowHeight * contentScale,
                rowGapPx:=Values.DataFormTokens.RowGapDip * gapScale,
                rowRadiusPx:=Values.DataFormTokens.RowRadiusDip * chromeScale,
                rowPaddingHorizontalPx:=Values.DataFormTokens.RowPaddingHorizontalDip * gapScale,
                rowPaddingVerticalPx:=Values.DataFormTokens.RowPaddingVerticalDip * gapScale,
                labelColumnWidthPx:=Values.DataFormTokens.LabelColumnWidthDip * contentScale,
                helperHeightPx:=If(helperTextVisible, Values.DataFormTokens.HelperHeightDip * contentScale, 0.0F),
                showDescription:=descriptionVisible,
                showSummary:=summaryVisible,
                showHelperText:=helperTextVisible,
                stackLabelAndValue:=labelStacked)
        End Function

        ''' <summary>
        ''' NaN, infinity, zero and negatives all return the fallback.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F, fallback, value)
        End Function

        ''' <summary>
        ''' Unlike PositiveOrDefault, zero counts as a valid result; only NaN, infinity and
        ''' negatives become 0.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F, 0.0F, value)
        End Function

    End Class

End Namespace
