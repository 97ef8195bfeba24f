' Toggle switch geometry and state alphas: a size of 36 by 20, a minimum height of 24, a thumb
' inset of 2 plus 0.5 more when pressed, and on and disabled alphas.
Imports System.Diagnostics.CodeAnalysis

' Theme-level definitions for control classes in Theme/Controls/.
Namespace JalriRex.Values
'8==================================================================================
' Owner of ToggleSwitch geometry and rendering.
'8==================================================================================
Friend NotInheritable Class ToggleSwitchTokens
    Friend Const Width As Single = 36.0F
    Friend Const Height As Single = 20.0F
    ''' <summary>
    ''' MinHeight (24) is larger than Height (20).
    ''' </summary>
    Friend Const MinHeight As Single = 24.0F
    Friend Const ThumbInset As Single = 2.0F
    Friend Const ThumbPressedExtraInset As Single = 0.5F
    Friend Const FocusRingInset As Single = 0.0F
    Friend Const FocusRingWidth As Single = 1.05F
    ''' <summary>
    ''' The on-state fill (54) and ring (88) alphas nearly match the radio button's checked values
    ''' of 52 and 88.
    ''' </summary>
    Friend Const OnFillAlpha As Byte = 54
    Friend Const OnRingAlpha As Byte = 88
    Friend Const DisabledThumbAlpha As Byte = 140
    Friend Const DisabledTrackAlpha As Byte = 96
    Friend Const ShadowEnabled As Boolean = False

    Private Sub New()
    End Sub
End Class
End Namespace
