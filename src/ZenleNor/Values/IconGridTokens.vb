' Supplies column and overscan counts, cell size bounds, edge paddings, gap bounds and tile stroke
' values for the icon grid as Friend constants. Gaps and sizes come as base values with Min/Max
' bounds and fractional Boost/Balance factors.
Namespace ZenleNor.Values
    ' ── Visual style constants for the icon grid ──
    ' Named design tokens only; no layout implementation and no calculated
    ' sizes or gaps live here.
    Friend NotInheritable Class IconGridTokens
        Private Sub New()
        End Sub

        Friend Const MaxCols As Integer = 10
        Friend Const ForceReduceCols As Integer = 0
        Friend Const OverscanRows As Integer = 1

        ''' <summary>
        ''' The default CellSize (76) lies inside the range from CellSizeMin (68) to CellSizeMax
        ''' (96).
        ''' </summary>
        Friend Const CellSize As Single = 76.0F
        Friend Const CellSizeMin As Single = 68.0F
        Friend Const CellSizeMax As Single = 96.0F

        Friend Const Padding As Single = 14.0F
        Friend Const EdgePad As Single = 8.0F
        Friend Const TopBreathing As Single = 2.0F
        Friend Const TopBreathingMul As Single = 0.35F

        Friend Const ColGap As Single = 14.0F
        Friend Const RowGap As Single = 18.0F
        ''' <summary>
        ''' The Boost and Balance values are fractions, not lengths. The base ColGap (14) sits
        ''' inside the smart column range of 12 to 26, and RowGap (18) sits inside the smart row
        ''' range of 14 to 30.
        ''' </summary>
        Friend Const ColGapBoost As Single = 0.1F
        Friend Const RowGapBoost As Single = 0.06F
        Friend Const SmartColGapMin As Single = 12.0F
        Friend Const SmartColGapMax As Single = 26.0F
        Friend Const SmartColBalance As Single = 0.9F
        Friend Const SmartRowGapMin As Single = 14.0F
        Friend Const SmartRowGapMax As Single = 30.0F
        Friend Const SmartRowBalance As Single = 0.7F

        Friend Const ScrollGutter As Single = 12.0F

        ''' <summary>
        ''' IconInsetDip (6) stays below IconInsetMaxDip (10).
        ''' </summary>
        Friend Const IconInsetDip As Single = 6.0F
        Friend Const IconInsetMaxDip As Single = 10.0F
        Friend Const IconExtraPadDip As Single = 3.0F

        Friend Const TileBorderStrokeDip As Single = 1.0F
        ''' <summary>
        ''' These tile values carry a Px suffix rather than Dip, unlike the other lengths in this
        ''' class.
        ''' </summary>
        Friend Const TileInnerHighlightInsetPx As Single = 1.0F
        Friend Const TileInnerHighlightStrokePx As Single = 1.0F
        Friend Const TileInnerHighlightAlpha As Byte = 32
        Friend Const TileSelectedLiftPx As Single = 1.0F
    End Class
End Namespace
