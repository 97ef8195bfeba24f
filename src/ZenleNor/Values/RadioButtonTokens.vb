' Holds the radio button's circle, dot, label spacing, alpha and focus ring values as Friend
' constants, including a fallback character width and a fixed shadow switch.
Namespace ZenleNor.Values
    ' ── RadioButton widget token set ──
    Friend NotInheritable Class RadioButtonTokens
        Private Sub New()
        End Sub

        Friend Const OuterSize As Single = 18.0F
        Friend Const MinHeight As Single = 24.0F
        Friend Const LabelGap As Single = 8.0F
        Friend Const TextPadRight As Single = 4.0F
        Friend Const HitPadAfterText As Single = 6.0F
        Friend Const MinLabelWidth As Single = 18.0F
        Friend Const VerticalTextSafetyPad As Single = 4.0F
        Friend Const FallbackCharacterWidth As Single = 7.0F

        ''' <summary>
        ''' The dot (7) fits inside the outer circle (18), leaving 5.5 dip on each side.
        ''' </summary>
        Friend Const DotSize As Single = 7.0F
        ''' <summary>
        ''' Pressed, the dot scales to 7 × 0.94 = 6.58 dip.
        ''' </summary>
        Friend Const DotPressedScale As Single = 0.94F
        Friend Const CheckedFillAlpha As Byte = 52
        Friend Const CheckedRingAlpha As Byte = 88
        Friend Const DotDisabledAlpha As Byte = 120
        Friend Const TextScale As Single = 1.0F
        Friend Const FocusRingInset As Single = 0.0F
        Friend Const FocusRingWidth As Single = 1.05F
        ''' <summary>
        ''' As a Const Boolean, the shadow setting is fixed when compiled.
        ''' </summary>
        Friend Const ShadowEnabled As Boolean = False
    End Class
End Namespace
