' Holds fixed layout, glyph, focus-ring and alpha values for a check box as constants, with a
' private constructor so the class is never instantiated.
Namespace JalriRex.Values
    Friend NotInheritable Class CheckBoxTokens
        ''' <summary>
        ''' BoxSize 18 leaves 6 units of slack inside MinHeight 24.
        ''' </summary>
        Public Const BoxSize As Single = 18.0F
        Public Const MinHeight As Single = 24.0F
        Public Const LabelGap As Single = 8.0F
        Public Const TextPadRight As Single = 4.0F

        Public Const GlyphInset As Single = 4.0F
        Public Const GlyphStroke As Single = 2.0F
        Public Const MixedGlyphWidth As Single = 8.0F
        Public Const MixedGlyphStroke As Single = 2.0F
        Public Const FocusRingInset As Single = 0.0F
        Public Const FocusRingWidth As Single = 1.05F

        ''' <summary>
        ''' As fractions of 255, these alphas are about 21%, 36% and 47% opacity.
        ''' </summary>
        Public Const CheckedFillAlpha As Byte = 54
        Public Const CheckedRingAlpha As Byte = 92
        Public Const DisabledGlyphAlpha As Byte = 120

        Public Const TextScale As Single = 1.0F
        Public Const ShadowEnabled As Boolean = False

        Private Sub New()
        End Sub
    End Class
End Namespace
