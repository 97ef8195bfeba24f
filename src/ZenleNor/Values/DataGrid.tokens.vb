Option Strict On
Option Explicit On

Imports ZenleNor.General

Namespace ZenleNor.Values
    Friend NotInheritable Class DataGridTokens
        ''' <summary>
        ''' These Const fields are compile-time constants, so a value changed here only takes effect
        ''' where the code referring to it is rebuilt.
        ''' </summary>
        Friend Const SurfaceInsetDip As Single = 1
        Friend Const SurfaceBorderStrokeDip As Single = 1
        Friend Const ContentInsetDip As Single = 6
        Friend Const GridLineStrokeDip As Single = 1
        ''' <summary>
        ''' The 2-dip cell marker is thinner than the 3-dip row marker, and the row marker is as
        ''' wide as SelectionRowMarkerWidthDip.
        ''' </summary>
        Friend Const ModifiedCellMarkerStrokeDip As Single = 2
        Friend Const ModifiedRowMarkerWidthDip As Single = 3
        Friend Const SelectionRowMarkerWidthDip As Single = 3
        Friend Const SelectionRowMarkerVerticalInsetDip As Single = 5
        ''' <summary>
        ''' The selected pill's width of 12 is half of this 24-dip gutter, and the pill is 18 tall,
        ''' so the pill is taller than it is wide.
        ''' </summary>
        Friend Const RowSelectorGutterWidthDip As Single = 24
        Friend Const RowSelectorDotSizeDip As Single = 5
        Friend Const RowSelectorSelectedPillWidthDip As Single = 12
        Friend Const RowSelectorSelectedPillHeightDip As Single = 18
        ''' <summary>
        ''' The header dot is 1 dip smaller than RowSelectorDotSizeDip 5.
        ''' </summary>
        Friend Const RowSelectorHeaderDotSizeDip As Single = 4
        Friend Const HeaderBottomStrokeDip As Single = 1
        ''' <summary>
        ''' The stroke of 1.15 is not a whole number, so its pixel width depends on the dpi given to
        ''' ToPx.
        ''' </summary>
        Friend Const FocusRingStrokeDip As Single = 1.15
        Friend Const FocusRingInsetDip As Single = 1
        ''' <summary>
        ''' Left and right text insets total 16 dip per cell.
        ''' </summary>
        Friend Const CellTextInsetLeftDip As Single = 8
        Friend Const CellTextInsetRightDip As Single = 8
        Friend Const CellTextInsetVerticalDip As Single = 1
        Friend Const EditSurfaceInsetDip As Single = 2
        Friend Const EditSurfaceCornerRadiusDip As Single = 6
        Friend Const EditSurfaceBorderStrokeDip As Single = 1
        ''' <summary>
        ''' The caret stroke of 1.2 is a fraction of a dip, like FocusRingStrokeDip 1.15.
        ''' </summary>
        Friend Const EditCaretStrokeDip As Single = 1.2
        Friend Const EditCaretVerticalInsetDip As Single = 5
        Friend Const EmptyStateHorizontalInsetDip As Single = 14
        Friend Const EmptyStateVerticalInsetDip As Single = 6
        Friend Const EmptyStateCardInsetDip As Single = 18
        Friend Const EmptyStateCardCornerRadiusDip As Single = 12
        ''' <summary>
        ''' This 360-dip cap equals AutoFitMaximumWidthDip.
        ''' </summary>
        Friend Const EmptyStateCardMaxWidthDip As Single = 360
        ''' <summary>
        ''' This is a one-character string, not empty, so it has a measurable width.
        ''' </summary>
        Friend Const EmptyCellPlaceholderText As String = "—"
        Friend Const BooleanChipHeightDip As Single = 20
        Friend Const BooleanChipMinWidthDip As Single = 46
        ''' <summary>
        ''' Radius 10 is half of BooleanChipHeightDip 20, so chip ends are full semicircles.
        ''' </summary>
        Friend Const BooleanChipCornerRadiusDip As Single = 10
        Friend Const BooleanChipHorizontalInsetDip As Single = 10
        Friend Const SummaryFooterMinHeightDip As Single = 30
        Friend Const SummaryFooterTopStrokeDip As Single = 2
        Friend Const ResizeHitSlopDip As Single = 5
        Friend Const ResizeGuideStrokeDip As Single = 1.5
        ''' <summary>
        ''' Indicator 7, gap 5 and right inset 9 add up to 21 dip.
        ''' </summary>
        Friend Const HeaderIndicatorSizeDip As Single = 7
        Friend Const HeaderIndicatorGapDip As Single = 5
        Friend Const HeaderIndicatorRightInsetDip As Single = 9
        Friend Const HeaderResizeCueWidthDip As Single = 2
        ''' <summary>
        ''' The ! suffix makes the literal Single. Since 0.88^5 ≈ 0.53 and 0.88^6 ≈ 0.46, a factor
        ''' applied once per step halves a value in about six steps.
        ''' </summary>
        Friend Const ScrollMouseWheelFriction As Single = 0.88!
        Friend Const KeyboardPageFallbackRowStep As Integer = 8
        ''' <summary>
        ''' 128 is 2^7.
        ''' </summary>
        Friend Const AutoFitSampleRowLimit As Integer = 128
        Friend Const AutoFitHorizontalPaddingDip As Single = 18
        ''' <summary>
        ''' The 360-dip cap is twenty times AutoFitHorizontalPaddingDip 18.
        ''' </summary>
        Friend Const AutoFitMaximumWidthDip As Single = 360
        Friend Const HorizontalWheelStepDip As Single = 48
        ''' <summary>
        ''' An 8-dip guard is one sixth of HorizontalWheelStepDip 48.
        ''' </summary>
        Friend Const HorizontalOverscrollGuardDip As Single = 8
        ''' <summary>
        ''' Overscan 96 is twice HorizontalWheelStepDip 48.
        ''' </summary>
        Friend Const ColumnVirtualizationOverscanDip As Single = 96
        ''' <summary>
        ''' 160 dip is 16 percent of a 1000-dip viewport, and PinnedColumnMaxViewportRatio gives 420
        ''' of the same viewport.
        ''' </summary>
        Friend Const PinnedColumnMinimumScrollableViewportDip As Single = 160
        ''' <summary>
        ''' 0.42 of a 1000-dip viewport is 420 dip.
        ''' </summary>
        Friend Const PinnedColumnMaxViewportRatio As Single = 0.42!
        Friend Const PinnedColumnDividerStrokeDip As Single = 1.4
        Friend Const PinnedColumnShadowWidthDip As Single = 7
        ''' <summary>
        ''' This is an Integer count, not a dip size, unlike most of the tokens around it.
        ''' </summary>
        Friend Const ColumnChooserHiddenColumnMenuLimit As Integer = 6
        ''' <summary>
        ''' Selection alphas rise from row 44 to range cell 54 to single cell 86. Hover 24 and zebra
        ''' 8 sit below row selection.
        ''' </summary>
        Friend Const SelectedRowAlpha As Byte = 44
        Friend Const SelectedCellAlpha As Byte = 86
        Friend Const SelectedRangeCellAlpha As Byte = 54
        Friend Const HoverRowAlpha As Byte = 24
        Friend Const ZebraRowAlpha As Byte = 8
        ''' <summary>
        ''' Alpha is a Byte from 0 to 255, and 170 is exactly two thirds of 255.
        ''' </summary>
        Friend Const FocusRingAlpha As Byte = 170
        ''' <summary>
        ''' The sorted and hover header alphas are both 18, and selection at 26 sits just above
        ''' them.
        ''' </summary>
        Friend Const SortedHeaderAlpha As Byte = 18
        Friend Const HeaderHoverAlpha As Byte = 18
        Friend Const HeaderSelectionAlpha As Byte = 26
        Friend Const HeaderResizeCueAlpha As Byte = 180
        Friend Const HeaderFilterIndicatorAlpha As Byte = 210
        Friend Const HeaderGroupingIndicatorAlpha As Byte = 220
        ''' <summary>
        ''' At 72, the general filter alpha is about one third of HeaderFilterIndicatorAlpha 210.
        ''' </summary>
        Friend Const HeaderGeneralFilterAlpha As Byte = 72
        Friend Const ResizeGuideAlpha As Byte = 210
        ''' <summary>
        ''' 235 of 255 is about 92 percent, so the edit fill is close to opaque.
        ''' </summary>
        Friend Const EditSurfaceFillAlpha As Byte = 235
        Friend Const EditSurfaceBorderAlpha As Byte = 210
        Friend Const EditSelectionAlpha As Byte = 72
        Friend Const EditDirtyBorderAlpha As Byte = 170
        ''' <summary>
        ''' In this trio, the validation fill of 30 is faint next to its 230 border and message
        ''' alphas.
        ''' </summary>
        Friend Const EditValidationFillAlpha As Byte = 30
        Friend Const EditValidationBorderAlpha As Byte = 230
        Friend Const EditValidationMessageAlpha As Byte = 230
        Friend Const HorizontalOverflowFadeAlpha As Byte = 34
        Friend Const PinnedColumnDividerAlpha As Byte = 190
        Friend Const PinnedColumnShadowAlpha As Byte = 28
        Friend Const ReadOnlyCellFillAlpha As Byte = 16
        ''' <summary>
        ''' 150 of 255 is about 59 percent.
        ''' </summary>
        Friend Const EmptyCellTextAlpha As Byte = 150
        ''' <summary>
        ''' The true chip fill of 42 is stronger than the false chip fill of 24. Both share
        ''' BooleanChipBorderAlpha 140.
        ''' </summary>
        Friend Const BooleanTrueChipFillAlpha As Byte = 42
        Friend Const BooleanFalseChipFillAlpha As Byte = 24
        Friend Const BooleanChipBorderAlpha As Byte = 140
        Friend Const ModifiedCellMarkerAlpha As Byte = 210
        Friend Const ModifiedRowMarkerAlpha As Byte = 185
        Friend Const EmptyStateCardFillAlpha As Byte = 190
        Friend Const EmptyStateCardBorderAlpha As Byte = 90
        Friend Const SummaryFooterAccentAlpha As Byte = 135
        Friend Const SummaryFooterCellAlpha As Byte = 12
        ''' <summary>
        ''' The primary footer cell alpha of 24 is twice SummaryFooterCellAlpha 12.
        ''' </summary>
        Friend Const SummaryFooterPrimaryCellAlpha As Byte = 24
        Friend Const SelectionRowMarkerAlpha As Byte = 205
        Friend Const RowSelectorHoverAlpha As Byte = 58
        Friend Const RowSelectorSelectedAlpha As Byte = 185
        Friend Const RowSelectorHeaderAlpha As Byte = 90
        ''' <summary>
        ''' 0.28 of a 600-dip viewport is 168 dip.
        ''' </summary>
        Friend Const SummaryFooterMaxViewportRatio As Single = 0.28!

        ''' <summary>
        ''' A Private constructor together with NotInheritable means that no instance or subclass
        ''' can be made, so members are reached only through the class name.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Forwards to PixelSnap.ToPx from ZenleNor.General, so callers of these tokens need not
        ''' import that namespace.
        ''' </summary>
        Friend Shared Function ToPx(dip As Single, dpi As Single) As Single
            ' Both arguments go through unchanged and in the same order, so the result and any
            ' rounding come from PixelSnap.ToPx alone.
            Return PixelSnap.ToPx(dip, dpi)
        End Function
    End Class
End Namespace
