Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    ''' <summary>
    ''' A NotInheritable holder of Const sizes. Its private constructor rules out instances.
    ''' </summary>
    Friend NotInheritable Class FileBrowserTokens
        ''' <summary>
        ''' 320 by 220 matches NotificationPanelTokens MinWidthDip and MinHeightDip.
        ''' </summary>
        Friend Const MinWidth As Single = 320
        Friend Const MinHeight As Single = 220
        ''' <summary>
        ''' Explorer rows are 38, so they are 2 dip taller than this 36-dip row.
        ''' </summary>
        Friend Const RowHeight As Single = 36
        Friend Const HeaderHeight As Single = 38
        Friend Const BreadcrumbHeight As Single = 34
        Friend Const ContentPadX As Single = 10
        Friend Const ContentPadY As Single = 10
        Friend Const IconSize As Single = 16
        ''' <summary>
        ''' Two 10-dip gaps beside the three picker columns would bring their 476 dip to 496.
        ''' </summary>
        Friend Const ColumnGap As Single = 10
        ''' <summary>
        ''' Preferred picker columns sum to 260 + 96 + 120 = 476 dip, and their minimums to 160 + 70
        ''' + 80 = 310.
        ''' </summary>
        Friend Const PickerNameColumnWidth As Single = 260
        Friend Const PickerNameColumnMinWidth As Single = 160
        Friend Const PickerSizeColumnWidth As Single = 96
        Friend Const PickerSizeColumnMinWidth As Single = 70
        Friend Const PickerTypeColumnWidth As Single = 120
        Friend Const PickerTypeColumnMinWidth As Single = 80
        ''' <summary>
        ''' Explorer columns sum to 220 + 130 + 90 + 150 = 590 dip, with minimums of 140 + 90 + 70 +
        ''' 110 = 410.
        ''' </summary>
        Friend Const ExplorerNameColumnWidth As Single = 220
        Friend Const ExplorerNameColumnMinWidth As Single = 140
        Friend Const ExplorerTypeColumnWidth As Single = 130
        Friend Const ExplorerTypeColumnMinWidth As Single = 90
        Friend Const ExplorerSizeColumnWidth As Single = 90
        Friend Const ExplorerSizeColumnMinWidth As Single = 70
        Friend Const ExplorerDateModifiedColumnWidth As Single = 150
        Friend Const ExplorerDateModifiedColumnMinWidth As Single = 110
        ''' <summary>
        ''' 0.28 of a 1000-dip width is 280, just below ExplorerPreferredTreePaneWidth 286.
        ''' </summary>
        Friend Const ExplorerTreeWidthRatio As Single = 0.28
        ''' <summary>
        ''' The 12-dip split gap equals ExplorerSplitterGripWidth.
        ''' </summary>
        Friend Const ExplorerSplitGap As Single = 12
        Friend Const ExplorerTreeRowHeight As Single = 38
        Friend Const ExplorerListRowHeight As Single = 38
        ''' <summary>
        ''' The Explorer icon is 22 dip, 6 more than IconSize 16.
        ''' </summary>
        Friend Const ExplorerIconSize As Single = 22
        Friend Const ExplorerListHeaderHeight As Single = 30
        Friend Const ExplorerToolbarHeight As Single = 34
        Friend Const ExplorerToolbarGap As Single = 5
        ''' <summary>
        ''' The toolbar ranges from 34 dip down to this 24-dip minimum, a 10-dip difference.
        ''' </summary>
        Friend Const ExplorerToolbarMinHeight As Single = 24
        Friend Const ExplorerToolbarCollapseReserve As Single = 4
        Friend Const ExplorerSplitterGripWidth As Single = 12
        ''' <summary>
        ''' The minimum grip of 6 is half of ExplorerSplitterGripWidth 12.
        ''' </summary>
        Friend Const ExplorerSplitterGripMinWidth As Single = 6
        ''' <summary>
        ''' Pane width floors shrink in order 176, 48, 40.
        ''' </summary>
        Friend Const ExplorerMinPaneWidth As Single = 176
        Friend Const ExplorerMinPaneFloor As Single = 48
        Friend Const ExplorerEmergencyPaneWidth As Single = 40
        Friend Const ExplorerPreferredTreePaneWidth As Single = 286
        ''' <summary>
        ''' 326 is 40 more than ExplorerPreferredTreePaneWidth 286.
        ''' </summary>
        Friend Const ExplorerMaxDefaultTreePaneWidth As Single = 326
        ''' <summary>
        ''' 0.3 of a 1000-dip width gives 300, which falls between 286 and 326.
        ''' </summary>
        Friend Const ExplorerRatioFallback As Single = 0.3
        ''' <summary>
        ''' 0.18 and 0.82 add to 1, so the bounds mirror each other around the midpoint.
        ''' </summary>
        Friend Const ExplorerRatioMin As Single = 0.18
        Friend Const ExplorerRatioMax As Single = 0.82
        ''' <summary>
        ''' The 0.45 limit lies inside the range of ExplorerRatioMin 0.18 to ExplorerRatioMax 0.82.
        ''' </summary>
        Friend Const ExplorerDefaultRatioWideTreeLimit As Single = 0.45
        Friend Const ExplorerNavigationToolbarHorizontalPadding As Single = 10
        Friend Const ExplorerNavigationToolbarVerticalInset As Single = 3
        Friend Const ExplorerNavigationToolbarGap As Single = 6
        ''' <summary>
        ''' A 28-dip item plus two 3-dip vertical insets makes 34, which equals
        ''' ExplorerToolbarHeight.
        ''' </summary>
        Friend Const ExplorerNavigationToolbarItemHeight As Single = 28
        Friend Const ExplorerNavigationToPathGap As Single = 10
        Friend Const ExplorerPathMinWidth As Single = 160
        ''' <summary>
        ''' The search box can shrink by 100 dip, from 220 to 120.
        ''' </summary>
        Friend Const ExplorerSearchWidth As Single = 220
        Friend Const ExplorerSearchMinWidth As Single = 120
        ''' <summary>
        ''' A count held as Single so it enters Single arithmetic under Option Strict without a
        ''' conversion.
        ''' </summary>
        Friend Const ExplorerCommandButtonsBeforePathCount As Single = 5.0F
        Friend Const ExplorerNavigationSpacerMinWidth As Single = 6

        Private Sub New()
        End Sub
    End Class
End Namespace
