' Tab header constants: height 40, padding 6 by 4, a gap of 6 between items, a minimum item width
' of 72 and text padding of 12. The item insets are 0.
Imports System.Diagnostics.CodeAnalysis

Namespace JalriRex.Values
' Owner of TabHeader geometry and rendering.
Friend NotInheritable Class TabsTokens
    Friend Const Height As Single = 40.0F
    Friend Const PaddingX As Single = 6.0F
    Friend Const PaddingY As Single = 4.0F
    Friend Const ItemGap As Single = 6.0F
    Friend Const ItemInsetX As Single = 0.0F
    Friend Const ItemInsetY As Single = 0.0F
    Friend Const ItemMinWidth As Single = 72.0F
    Friend Const ItemTextPadX As Single = 12.0F

    Private Sub New()
    End Sub
End Class
End Namespace
