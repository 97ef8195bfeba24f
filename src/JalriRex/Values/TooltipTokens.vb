Imports System.Diagnostics.CodeAnalysis

Namespace JalriRex.Values
' Hosts TooltipOverlay; Fenster metrics stay in TooltipOverlay.vb.
Friend NotInheritable Class TooltipTokens
    ''' <summary>
    ''' Tooltip size limits are 46 to 320 wide, with a minimum height of 24 and padding of 10 by 6.
    ''' </summary>
    Friend Const MinWidth As Single = 46.0F
    Friend Const MaxWidth As Single = 320.0F
    Friend Const MinHeight As Single = 24.0F
    Friend Const PaddingX As Single = 10.0F
    Friend Const PaddingY As Single = 6.0F
    ''' <summary>
    ''' The offsets are 12 on X and 18 on Y, with a screen gap of 8 and a corner radius of 8.
    ''' </summary>
    Friend Const OffsetX As Single = 12.0F
    Friend Const OffsetY As Single = 18.0F
    Friend Const ScreenGap As Single = 8.0F
    Friend Const CornerRadius As Single = 8.0F

    Private Sub New()
    End Sub
End Class
End Namespace
