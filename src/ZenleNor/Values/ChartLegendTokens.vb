' Holds fixed sizes in dip, byte alpha levels, item limits and default text for the chart legend
' control, with no logic of its own.
Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace ZenleNor.Values
''' <summary>
''' ChartLegendTokens
''' Chat-safe visual truth for ChartLegend.
'''
''' Owns only legend geometry, row visuals, selected state, value text placement,
''' swatch drawing, state suppliers, and static boundary text. Charts own data,
''' series, scales, rendering, and hover/selection semantics.
''' </summary>
Friend NotInheritable Class ChartLegendTokens
    ''' <summary>
    ''' The private constructor means the class is never instantiated; its constants are read
    ''' through the type name.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Const MinWidthDip As Single = 260.0F
    Friend Const PreferredWidthDip As Single = 420.0F
    Friend Const MaxWidthDip As Single = 680.0F
    Friend Const MinHeightDip As Single = 150.0F
    ''' <summary>
    ''' The contract minimums of 180 × 120 dip sit below the regular minimums of 260 × 150 dip.
    ''' </summary>
    Friend Const ContractMinWidthDip As Single = 180.0F
    Friend Const ContractMinHeightDip As Single = 120.0F
    Friend Const PreferredHeightDip As Single = 300.0F
    Friend Const PaddingDip As Single = 16.0F
    Friend Const HeaderHeightDip As Single = 42.0F
    Friend Const FooterHeightDip As Single = 26.0F
    ''' <summary>
    ''' Five visible rows with four gaps take 5 × 42 + 4 × 7 = 238 dip.
    ''' </summary>
    Friend Const RowHeightDip As Single = 42.0F
    Friend Const RowGapDip As Single = 7.0F
    Friend Const RowPaddingDip As Single = 10.0F
    Friend Const RowRadiusDip As Single = 13.0F
    Friend Const SwatchSizeDip As Single = 14.0F
    ''' <summary>
    ''' A 5-dip radius on a 14-dip swatch rounds the corners without making a circle.
    ''' </summary>
    Friend Const SwatchRadiusDip As Single = 5.0F
    Friend Const ValueWidthDip As Single = 96.0F
    Friend Const MaxItems As Integer = 80
    Friend Const MaxVisibleItems As Integer = 5
    Friend Const TextAlpha As Byte = 232
    Friend Const MutedTextAlpha As Byte = 158
    Friend Const EmptyTextAlpha As Byte = 132
    ''' <summary>
    ''' Row alpha rises on the 0–255 byte scale from fill 14 to hover 34, pressed 52 and selected
    ''' 70, with the selected stroke at 116.
    ''' </summary>
    Friend Const RowFillAlpha As Byte = 14
    Friend Const RowHoverAlpha As Byte = 34
    Friend Const RowPressedAlpha As Byte = 52
    Friend Const RowSelectedAlpha As Byte = 70
    Friend Const RowSelectedStrokeAlpha As Byte = 116
    Friend Const SwatchStrokeAlpha As Byte = 120
    Friend Const DefaultTitle As String = "Chart legend"
    Friend Const DefaultItemLabel As String = "Series"
    Friend Const EmptyText As String = "No legend items yet"
    Friend Const BoundaryText As String = "Legend visual surface only • chart data and rendering stay outside this control"
End Class
End Namespace
