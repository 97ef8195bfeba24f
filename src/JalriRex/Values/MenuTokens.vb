' Two parallel constant sets, one for drop-down panels and one for context menus. Each set has
' width bounds, panel padding, row and separator heights and a right glyph reserve.
Imports System.Diagnostics.CodeAnalysis

Namespace JalriRex.Values
' Tokens owned by MenuComposition / MenuStrip.
Friend NotInheritable Class MenuTokens
    Friend Const DropDownPanelGapY As Single = 4.0F
    Friend Const DropDownPanelGapX As Single = 3.0F
    ''' <summary>
    ''' DropDownSubMenuOverlap is 2. The context counterpart is a horizontal gap of 2 with a
    ''' vertical overlap of 0.
    ''' </summary>
    Friend Const DropDownSubMenuOverlap As Single = 2.0F
    Friend Const DropDownPanelMinWidth As Single = 180.0F
    Friend Const DropDownPanelMaxWidth As Single = 260.0F
    Friend Const DropDownPanelPadX As Single = 9.0F
    Friend Const DropDownPanelPadY As Single = 6.0F
    ''' <summary>
    ''' Drop-down rows are 28 tall with corner 7 and text size 12. Row separators use a Byte alpha
    ''' of 40.
    ''' </summary>
    Friend Const DropDownRowHeight As Single = 28.0F
    Friend Const DropDownSeparatorHeight As Single = 1.0F
    Friend Const DropDownRowCorner As Single = 7.0F
    Friend Const DropDownTextSize As Single = 12.0F
    Friend Const DropDownRightGlyphReserve As Single = 22.0F
    Friend Const DropDownRowSeparatorAlpha As Byte = 40

    ''' <summary>
    ''' Context panels may be 176 to 320 wide, a wider range than the 180 to 260 allowed for
    ''' drop-downs. Context rows are 30 tall, against 28 for drop-downs.
    ''' </summary>
    Friend Const ContextPanelMinWidth As Single = 176.0F
    Friend Const ContextPanelMaxWidth As Single = 320.0F
    Friend Const ContextPanelPadX As Single = 9.0F
    Friend Const ContextPanelPadY As Single = 6.0F
    Friend Const ContextScreenGap As Single = 4.0F
    Friend Const ContextSubMenuGapX As Single = 2.0F
    Friend Const ContextSubMenuOverlapY As Single = 0.0F
    Friend Const ContextRowHeight As Single = 30.0F
    Friend Const ContextSeparatorHeight As Single = 1.0F
    Friend Const ContextItemMinWidth As Single = 160.0F
    ''' <summary>
    ''' Context items reserve 22 on both sides, for the left glyph lane and the right glyph, plus
    ''' text padding of 10.
    ''' </summary>
    Friend Const ContextLeftGlyphLaneWidth As Single = 22.0F
    Friend Const ContextRightGlyphReserve As Single = 22.0F
    Friend Const ContextItemTextPadX As Single = 10.0F
    Friend Const ContextTextMeasureSlack As Single = 20.0F

    Private Sub New()
    End Sub
End Class
End Namespace
