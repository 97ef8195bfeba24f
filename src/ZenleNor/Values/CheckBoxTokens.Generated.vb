Namespace ZenleNor.Values

''' <summary>
''' Fixed sizes, fallbacks, stroke widths and byte alphas for a check box. The constants have no
''' behaviour, and the private constructor prevents instances.
''' </summary>
Friend NotInheritable Class CheckBoxTokens
    Friend Const BoxSize As Single = 18.0F
    ''' <summary>
    ''' The minimum height exceeds the 18-unit box by 6.
    ''' </summary>
    Friend Const MinHeight As Single = 24.0F
    Friend Const LabelGap As Single = 8.0F
    Friend Const TextPadRight As Single = 4.0F
    Friend Const HitPadAfterText As Single = 6.0F
    Friend Const MinLabelWidth As Single = 18.0F

    ' Small safety pad helps avoid clipping across font fallback/views.
    Friend Const VerticalTextSafetyPad As Single = 4.0F

    Friend Const FallbackCharacterWidth As Single = 7.0F
    Friend Const FallbackTextHeight As Single = 17.0F

    ''' <summary>
    ''' An inset of 4 on each side of the 18-unit box leaves a 10-unit area for the glyph.
    ''' </summary>
    Friend Const GlyphInset As Single = 4.0F
    Friend Const GlyphStroke As Single = 2.0F
    Friend Const MixedGlyphWidth As Single = 8.0F
    Friend Const MixedGlyphStroke As Single = 2.0F

    Friend Const FocusRingInset As Single = 0.0F
    Friend Const FocusRingWidth As Single = 1.05F

    ''' <summary>
    ''' Byte alphas out of 255: 54 is about 21%, 92 about 36% and 120 about 47% opacity.
    ''' </summary>
    Friend Const CheckedFillAlpha As Byte = 54
    Friend Const CheckedRingAlpha As Byte = 92
    Friend Const DisabledGlyphAlpha As Byte = 120

    Friend Const TextScale As Single = 1.0F
    Friend Const ShadowEnabled As Boolean = False

    Private Sub New()
    End Sub

End Class

End Namespace
