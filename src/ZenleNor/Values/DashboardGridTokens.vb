Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace ZenleNor.Values
''' <summary>
''' DashboardGridTokens
''' Chat-safe visual truth for the DRAVOLIO DashboardGrid contract.
'''
''' Owns only dashboard/panel-grid geometry, visible-count limits, cell sizing,
''' widget drawing values, selected-state feedback, empty-state text, and static
''' boundary text. The application owns widget data, refresh, persistence,
''' loading, metrics, sparklines, commands, chart rendering, and lifecycle ownership.
''' </summary>
Friend NotInheritable Class DashboardGridTokens
    ''' <summary>
    ''' Private constructor so this constants-only class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Const MinWidthDip As Single = 360.0F
    Friend Const PreferredWidthDip As Single = 760.0F
    Friend Const MaxWidthDip As Single = 1280.0F
    Friend Const MinHeightDip As Single = 300.0F
    Friend Const ContractMinWidthDip As Single = 260.0F
    Friend Const ContractMinHeightDip As Single = 200.0F
    Friend Const PreferredHeightDip As Single = 520.0F
    Friend Const PaddingDip As Single = 16.0F
    Friend Const HeaderHeightDip As Single = 46.0F
    Friend Const FooterHeightDip As Single = 28.0F
    ''' <summary>
    ''' Four columns need 4 × 160 + 3 × 10 = 670 dip, plus 2 × 16 padding = 702 dip. That fits
    ''' inside PreferredWidthDip (760).
    ''' </summary>
    Friend Const CellMinWidthDip As Single = 160.0F
    Friend Const CellHeightDip As Single = 104.0F
    Friend Const CellGapDip As Single = 10.0F
    Friend Const WidgetRadiusDip As Single = 18.0F
    Friend Const WidgetPaddingDip As Single = 12.0F
    Friend Const AccentRailWidthDip As Single = 3.0F
    Friend Const MaxWidgets As Integer = 64
    Friend Const MaxVisibleWidgets As Integer = 12
    Friend Const MaxColumns As Integer = 4
    ''' <summary>
    ''' Two columns need 2 × 160 + 10 = 330 dip of cell area.
    ''' </summary>
    Friend Const MinColumns As Integer = 2
    ''' <summary>
    ''' With both spans at 2, one widget covers at most 2 × 2 cells. At MinColumns, a full-span
    ''' widget fills a whole row.
    ''' </summary>
    Friend Const MaxSpanColumns As Integer = 2
    Friend Const MaxSpanRows As Integer = 2
    Friend Const TextAlpha As Byte = 232
    Friend Const MutedTextAlpha As Byte = 158
    Friend Const EmptyTextAlpha As Byte = 132
    Friend Const WidgetFillAlpha As Byte = 26
    Friend Const WidgetHoverAlpha As Byte = 38
    Friend Const WidgetPressedAlpha As Byte = 56
    Friend Const WidgetSelectedAlpha As Byte = 72
    Friend Const WidgetStrokeAlpha As Byte = 48
    Friend Const AccentFillAlpha As Byte = 104
    Friend Const DefaultTitle As String = "Dashboard"
    Friend Const DefaultWidgetTitle As String = "Widget"
    Friend Const EmptyDashboardText As String = "No dashboard widgets yet"
    Friend Const BoundaryText As String = "Visual dashboard grid only • application owns data and refresh"
End Class
End Namespace
