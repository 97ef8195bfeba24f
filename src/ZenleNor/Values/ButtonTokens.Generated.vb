' Fixed sizes for standard, split and glyph-only buttons, plus small nudges for text and icon
' placement. The constants have no behaviour, and the private constructor prevents instances.
Namespace ZenleNor.Values

Friend NotInheritable Class ButtonTokens
    Friend Const TextBaselineNudge As Single = -0.15F
    Friend Const IconCenterNudgeY As Single = -0.1F

    Friend Const DefaultWidth As Single = 76.0F
    Friend Const DefaultHeight As Single = 42.0F
    Friend Const MinWidth As Single = 58.0F
    ''' <summary>
    ''' 35.7 is 0.85 × the 42 default height.
    ''' </summary>
    Friend Const MinHeight As Single = 35.7F
    Friend Const PaddingX As Single = 14.0F

    ' Safety pad avoids clipping across font fallback/rendering differences.
    Friend Const ContentVerticalSafetyPad As Single = 8.0F
    Friend Const IconSize As Single = 17.0F
    Friend Const IconGap As Single = 9.0F

    ''' <summary>
    ''' Subtracting the 36-unit menu width from the default width leaves 96, and from the minimum
    ''' width leaves 56.
    ''' </summary>
    Friend Const SplitButtonDefaultWidth As Single = 132.0F
    Friend Const SplitButtonMinimumWidth As Single = 92.0F
    Friend Const SplitButtonMenuWidth As Single = 36.0F
    Friend Const SplitButtonMenuOwnerKey As String = "DRAVOLIO.SplitButton.Menu"

    ''' <summary>
    ''' Glyph sides step down from 32 to 28 to 24.
    ''' </summary>
    Friend Const GlyphDefaultSide As Single = 32.0F
    Friend Const GlyphToolbarSide As Single = 28.0F
    Friend Const GlyphMinimumSide As Single = 24.0F
    Friend Const GlyphContentInset As Single = 4.0F
    Friend Const GlyphVisualOverflow As Single = 1.0F

    Private Sub New()
    End Sub

End Class

End Namespace
