' Lists the tab strip's width, height, paddings, item gap, item sizes and overflow allowances as
' Friend constants, with no state.
Namespace ZenleNor.Values
    ' ── Tabs widget token set ──
    Friend NotInheritable Class TabsTokens
        Private Sub New()
        End Sub

        Friend Const DefaultWidth As Single = 220.0F
        ''' <summary>
        ''' Two minimum-width items with one gap and both side paddings take 72 × 2 + 6 + 6 × 2 =
        ''' 162, which is more than MinWidth (144) and less than DefaultWidth (220).
        ''' </summary>
        Friend Const MinWidth As Single = 144.0F
        Friend Const Height As Single = 40.0F

        Friend Const PaddingX As Single = 6.0F
        Friend Const PaddingY As Single = 4.0F

        Friend Const ItemGap As Single = 6.0F
        Friend Const ItemInsetX As Single = 0.0F
        Friend Const ItemInsetY As Single = 0.0F
        Friend Const ItemMinWidth As Single = 72.0F
        Friend Const ItemTextPadX As Single = 12.0F
        ''' <summary>
        ''' Both overflow allowances are 2 dip.
        ''' </summary>
        Friend Const VisualOverflowDip As Single = 2.0F
        Friend Const TouchComfortOverflowDip As Single = 2.0F
    End Class
End Namespace
