' Constants for the message box frame: header size ratios and layered overlay alphas, close-button
' state alphas and glyph, text leading, and button focus and border values.
Imports System.Diagnostics.CodeAnalysis

Namespace JalriRex.Values
' Tokens owned by MessageBoxComposition.  The dialog is one frame drawn
' by one brush, so header vocabulary lives here — not in the general
' material or panel systems.
Friend NotInheritable Class MessageBoxTokens
    ''' <summary>
    ''' The header is sized by a ratio of 0.23. The crown and seam bands below also use ratios of
    ''' 0.16, with dip minimums of 8 and 10.
    ''' </summary>
    Friend Const HeaderHeightRatio As Single = 0.23F
    ''' <summary>
    ''' The overlay alphas fall from 168 at the top, through 132, to 92 at the bottom.
    ''' </summary>
    Friend Const HeaderOverlayTopAlpha As Byte = 168
    Friend Const HeaderOverlayMidAlpha As Byte = 132
    Friend Const HeaderOverlayBotAlpha As Byte = 92
    Friend Const HeaderCrownAlpha0 As Byte = 26
    Friend Const HeaderCrownAlpha1 As Byte = 8
    ''' <summary>
    ''' The seam alphas stay small (8, 12, 6). The crown alphas fade from 26 to 8.
    ''' </summary>
    Friend Const HeaderSeamAlpha0 As Byte = 8
    Friend Const HeaderSeamAlpha1 As Byte = 12
    Friend Const HeaderSeamAlpha2 As Byte = 6
    Friend Const HeaderCrownHeightMinDip As Single = 8.0F
    Friend Const HeaderCrownHeightRatio As Single = 0.16F
    Friend Const HeaderSeamHeightMinDip As Single = 10.0F
    Friend Const HeaderSeamHeightRatio As Single = 0.16F
    Friend Const HeaderSeamBottomExtendDip As Single = 2.0F
    ''' <summary>
    ''' The close background alpha rises from 18 on hover to 28 when pressed. The glyph stroke is
    ''' 1.5, inset 7.
    ''' </summary>
    Friend Const CloseBgHoverAlpha As Byte = 18
    Friend Const CloseBgPressedAlpha As Byte = 28
    Friend Const CloseGlyphStrokeDip As Single = 1.5F
    Friend Const CloseGlyphInsetDip As Single = 7.0F
    Friend Const CloseCornerMul As Single = 0.28F
    Friend Const TitleBaselineNudgeDip As Single = 1.0F
    Friend Const ContentTopPadDip As Single = 2.0F
    Friend Const DetailTopGapDip As Single = 8.0F
    Friend Const MessageLeadingDip As Single = 1.35F
    Friend Const DetailLeadingDip As Single = 1.28F
    Friend Const ButtonCornerMul As Single = 0.26F
    Friend Const ButtonFocusInsetDip As Single = 1.0F
    Friend Const ButtonFocusAlpha As Byte = 72
    Friend Const ButtonBorderDip As Single = 1.0F

    Private Sub New()
    End Sub
End Class
End Namespace
