Namespace ZenleNor.Layout
''' <summary>
''' Window, panel-shell, selection-panel and dialog sizes in DIP, except the members suffixed Px,
''' which are pixels.
''' </summary>
Friend NotInheritable Class DRAVOLIOApplicationSurfaceSizeTokens
    ''' <summary>
    ''' The preferred settings window of 780 × 560 is 180 wider and 160 higher than the 600 × 400
    ''' minimum.
    ''' </summary>
    Friend Const SettingsWindowPreferredWidthDip As Single = 780.0F
    Friend Const SettingsWindowPreferredHeightDip As Single = 560.0F
    Friend Const SettingsWindowMinWidthDip As Single = 600.0F
    Friend Const SettingsWindowMinHeightDip As Single = 400.0F
    ''' <summary>
    ''' This is the same 43.74 as ApplicationTopBarCompactHeight, which is 48.6 × 0.9, and must be
    ''' kept equal to it by hand.
    ''' </summary>
    Friend Const SettingsWindowTopBarHeightDip As Single = 43.739998F
    ''' <summary>
    ''' The panel-shell defaults repeat the selection-panel fallback tier: 700–760 wide, 540–580
    ''' high, ratio 0.72.
    ''' </summary>
    Friend Const PanelShellDefaultMinWidthDip As Single = 700.0F
    Friend Const PanelShellDefaultMinHeightDip As Single = 540.0F
    Friend Const PanelShellDefaultMaxWidthDip As Single = 760.0F
    Friend Const PanelShellDefaultMaxHeightDip As Single = 580.0F
    Friend Const PanelShellDefaultWidthRatio As Single = 0.72F
    Friend Const PanelShellDefaultHeightRatio As Single = 0.72F
    ''' <summary>
    ''' Panel-shell and selection-panel toolbars share 36 heights and 8 button gaps but differ in
    ''' button width (128 vs 126) and content gap (12 vs 16). Their footers match exactly at 38,
    ''' 118, 10 and 14.
    ''' </summary>
    Friend Const PanelShellToolbarHeightDip As Single = 36.0F
    Friend Const PanelShellToolbarButtonHeightDip As Single = 36.0F
    Friend Const PanelShellToolbarButtonWidthDip As Single = 128.0F
    Friend Const PanelShellToolbarButtonGapDip As Single = 8.0F
    Friend Const PanelShellToolbarContentGapDip As Single = 12.0F
    Friend Const PanelShellFooterSectionHeightDip As Single = 38.0F
    Friend Const PanelShellFooterActionHeightDip As Single = 38.0F
    Friend Const PanelShellFooterActionWidthDip As Single = 118.0F
    Friend Const PanelShellFooterActionGapDip As Single = 10.0F
    Friend Const PanelShellFooterBodyGapDip As Single = 14.0F
    Friend Const PanelShellSectionEdgeInsetDip As Single = 0.0F
    ''' <summary>
    ''' The preferred dialog width of 760 equals PanelShellDefaultMaxWidthDip, and the 420 × 280
    ''' minimum sits 340 wide and 240 high below the 760 × 520 preference.
    ''' </summary>
    Friend Const PanelShellDialogPreferredWidthDip As Single = 760.0F
    Friend Const PanelShellDialogPreferredHeightDip As Single = 520.0F
    Friend Const PanelShellDialogMinWidthDip As Single = 420.0F
    Friend Const PanelShellDialogMinHeightDip As Single = 280.0F
    ''' <summary>
    ''' RenderPaddingPx and SupersampleScale are Integer, unlike the Single DIP members: the padding
    ''' is a pixel count and the scale is a unitless whole number.
    ''' </summary>
    Friend Const PanelShellDialogRenderPaddingPx As Integer = 2
    Friend Const PanelShellDialogSupersampleScale As Integer = 1
    Friend Const PanelShellDialogShellMarginDip As Single = 18.0F
    ''' <summary>
    ''' Group box padding is 14 horizontal and 12 vertical, with one vertical value serving both top
    ''' and bottom.
    ''' </summary>
    Friend Const SelectionPanelScrollbarEdgeInsetDip As Single = 6.0F
    Friend Const SelectionPanelGroupBoxPaddingHorizontalDip As Single = 14.0F
    Friend Const SelectionPanelGroupBoxPaddingVerticalDip As Single = 12.0F
    Friend Const SelectionPanelToolbarSectionHeightDip As Single = 36.0F
    Friend Const SelectionPanelToolbarButtonWidthDip As Single = 126.0F
    Friend Const SelectionPanelToolbarButtonHeightDip As Single = 36.0F
    Friend Const SelectionPanelToolbarButtonGapDip As Single = 8.0F
    Friend Const SelectionPanelToolbarContentGapDip As Single = 16.0F
    Friend Const SelectionPanelFooterSectionHeightDip As Single = 38.0F
    Friend Const SelectionPanelFooterButtonWidthDip As Single = 118.0F
    Friend Const SelectionPanelFooterButtonHeightDip As Single = 38.0F
    Friend Const SelectionPanelFooterButtonGapDip As Single = 10.0F
    Friend Const SelectionPanelFooterContentGapDip As Single = 14.0F
    ''' <summary>
    ''' Each tier keeps its minimum below its maximum, and the tiers step up: compact 520–620 ×
    ''' 380–460, default 620–700 × 460–520, fallback 700–760 × 540–580, wide 820–940 × 520–620.
    ''' Compact max equals default min, and default max width equals fallback min width.
    ''' </summary>
    Friend Const SelectionPanelCompactMinWidthDip As Single = 520.0F
    Friend Const SelectionPanelCompactMinHeightDip As Single = 380.0F
    Friend Const SelectionPanelCompactMaxWidthDip As Single = 620.0F
    Friend Const SelectionPanelCompactMaxHeightDip As Single = 460.0F
    ''' <summary>
    ''' Width and height ratios differ only in the compact tier (0.58/0.56) and the wide tier
    ''' (0.82/0.72); default uses 0.64 and fallback 0.72 on both axes. The ratios are unitless,
    ''' unlike the Dip limits beside them.
    ''' </summary>
    Friend Const SelectionPanelCompactWidthRatio As Single = 0.58F
    Friend Const SelectionPanelCompactHeightRatio As Single = 0.56F
    Friend Const SelectionPanelDefaultMinWidthDip As Single = 620.0F
    Friend Const SelectionPanelDefaultMinHeightDip As Single = 460.0F
    Friend Const SelectionPanelDefaultMaxWidthDip As Single = 700.0F
    Friend Const SelectionPanelDefaultMaxHeightDip As Single = 520.0F
    Friend Const SelectionPanelDefaultWidthRatio As Single = 0.64F
    Friend Const SelectionPanelDefaultHeightRatio As Single = 0.64F
    ''' <summary>
    ''' The wide tier's 520–620 height range starts at the default tier's 520 maximum and contains
    ''' the whole fallback range of 540–580. So height does not rise strictly from fallback to wide,
    ''' while width does, from 760 to 820.
    ''' </summary>
    Friend Const SelectionPanelWideMinWidthDip As Single = 820.0F
    Friend Const SelectionPanelWideMinHeightDip As Single = 520.0F
    Friend Const SelectionPanelWideMaxWidthDip As Single = 940.0F
    Friend Const SelectionPanelWideMaxHeightDip As Single = 620.0F
    Friend Const SelectionPanelWideWidthRatio As Single = 0.82F
    Friend Const SelectionPanelWideHeightRatio As Single = 0.72F
    Friend Const SelectionPanelFallbackMinWidthDip As Single = 700.0F
    Friend Const SelectionPanelFallbackMinHeightDip As Single = 540.0F
    Friend Const SelectionPanelFallbackMaxWidthDip As Single = 760.0F
    Friend Const SelectionPanelFallbackMaxHeightDip As Single = 580.0F
    Friend Const SelectionPanelFallbackWidthRatio As Single = 0.72F
    Friend Const SelectionPanelFallbackHeightRatio As Single = 0.72F
    ''' <summary>
    ''' The narrow description width equals the compact tier's minimum width of 520. Narrow
    ''' descriptions get 44 of height against the default 28.
    ''' </summary>
    Friend Const SelectionPanelNarrowDescriptionWidthDip As Single = 520.0F
    Friend Const SelectionPanelNarrowDescriptionHeightDip As Single = 44.0F
    Friend Const SelectionPanelDefaultDescriptionHeightDip As Single = 28.0F
    ''' <summary>
    ''' The description bottom gap of 4, count row of 26 and scroll top gap of 10 add up to 40, set
    ''' beside a description height of 28 by default or 44 when narrow.
    ''' </summary>
    Friend Const SelectionPanelDescriptionBottomGapDip As Single = 4.0F
    Friend Const SelectionPanelCountRowHeightDip As Single = 26.0F
    Friend Const SelectionPanelScrollTopGapDip As Single = 10.0F
    Friend Const SelectionPanelColumnGapDip As Single = 18.0F
    ''' <summary>
    ''' A row of 30 plus its 6 gap is 36, the same figure as the toolbar section and button heights.
    ''' </summary>
    Friend Const SelectionPanelRowHeightDip As Single = 30.0F
    Friend Const SelectionPanelRowGapDip As Single = 6.0F
    Friend Const SelectionPanelEstimatedScrollRailWidthDip As Single = 22.0F
    Friend Const SelectionPanelContentLeftPadDip As Single = 2.0F
    ''' <summary>
    ''' 120 × 4 + 18 × 3 = 534, which is above the 520 compact minimum width and the 520 narrow
    ''' description width.
    ''' </summary>
    Friend Const SelectionPanelMinimumColumnWidthDip As Single = 120.0F
    ''' <summary>
    ''' The threshold and column count are Integer counts, not DIP; the threshold of 8 is twice the
    ''' column count of 4.
    ''' </summary>
    Friend Const SelectionPanelGridThresholdItemCount As Integer = 8
    Friend Const SelectionPanelGridColumnCount As Integer = 4
    ''' <summary>
    ''' Dialog paddings fall from 14 by default to 10 for the file picker and 8 for the file
    ''' explorer.
    ''' </summary>
    Friend Const PanelShellDialogDefaultPaddingDip As Single = 14.0F
    Friend Const PanelShellDialogFilePickerPaddingDip As Single = 10.0F
    Friend Const PanelShellDialogFileExplorerPaddingDip As Single = 8.0F
    ''' <summary>
    ''' These carry the same 14 and 12 values as the SelectionPanelGroupBox paddings, but they are
    ''' in pixels rather than DIP.
    ''' </summary>
    Friend Const PanelShellContentGroupBoxPaddingHorizontalPx As Single = 14.0F
    ''' <summary>
    ''' Top padding is 12 but bottom is 14, so, unlike the selection-panel group box, the vertical
    ''' padding here is uneven.
    ''' </summary>
    Friend Const PanelShellContentGroupBoxPaddingTopPx As Single = 12.0F
    Friend Const PanelShellContentGroupBoxPaddingBottomPx As Single = 14.0F

    ''' <summary>
    ''' The Private constructor blocks instances of a class that holds only constants.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
End Namespace
