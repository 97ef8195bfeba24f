' Layout constants for the icon grid: a column cap, overscan rows, cell size bounds, base and
' Smart gap ranges, icon insets, and tile stroke and highlight values.
Imports System.Diagnostics.CodeAnalysis

Namespace JalriRex.Values
' Owned by IconGrid and its support surface.
Friend NotInheritable Class IconGridTokens
    Friend Const MaxCols As Integer = 10
    ''' <summary>
    ''' MaxCols caps the grid at 10 columns, while ForceReduceCols is 0.
    ''' </summary>
    Friend Const ForceReduceCols As Integer = 0

    Friend Const OverscanRows As Integer = 1

    Friend Const CellSize As Single = 76.0F
    ''' <summary>
    ''' The default cell size of 76 lies within the 68 to 96 range.
    ''' </summary>
    Friend Const CellSizeMin As Single = 68.0F
    Friend Const CellSizeMax As Single = 96.0F
    Friend Const Padding As Single = 14.0F
    Friend Const EdgePad As Single = 8.0F
    Friend Const TopBreathing As Single = 2.0F
    Friend Const TopBreathingMul As Single = 0.35F
    Friend Const ColGap As Single = 14.0F
    Friend Const RowGap As Single = 18.0F
    Friend Const ColGapBoost As Single = 0.1F
    Friend Const RowGapBoost As Single = 0.06F
    ''' <summary>
    ''' Smart column gaps span 12 to 26 and Smart row gaps span 14 to 30. The base ColGap of 14 and
    ''' RowGap of 18 fall inside those spans.
    ''' </summary>
    Friend Const SmartColGapMin As Single = 12.0F
    Friend Const SmartColGapMax As Single = 26.0F
    Friend Const SmartColBalance As Single = 0.9F
    Friend Const SmartRowGapMin As Single = 14.0F
    Friend Const SmartRowGapMax As Single = 30.0F
    Friend Const SmartRowBalance As Single = 0.7F
    Friend Const ScrollGutter As Single = 12.0F
    ''' <summary>
    ''' The icon inset runs from 6 up to a maximum of 10, with an extra pad of 3.
    ''' </summary>
    Friend Const IconInsetDip As Single = 6.0F
    Friend Const IconInsetMaxDip As Single = 10.0F
    Friend Const IconExtraPadDip As Single = 3.0F

    Friend Const TileBorderStrokeDip As Single = 1.0F
    Friend Const TileInnerHighlightInsetPx As Single = 1.0F
    Friend Const TileInnerHighlightStrokePx As Single = 1.0F
    Friend Const TileSelectedLiftPx As Single = 1.0F
    Friend Const TileInnerHighlightAlpha As Byte = 32

    Private Sub New()
    End Sub
End Class
End Namespace
