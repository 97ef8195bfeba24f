' Sizing and glyph constants for text inputs, numeric steppers, the password reveal and the combo
' chevron, plus the default placeholder strings.
Imports System.Diagnostics.CodeAnalysis

' Theme-level definitions for control classes in Theme/Controls/.
Namespace JalriRex.Values
' Owner of Input / ComboBox / NumericInput sizing and rendering.
Friend NotInheritable Class InputTokens
    Friend Const Height As Single = 36.0F
    Friend Const PaddingX As Single = 16.0F
    Friend Const IconSize As Single = 18.0F
    Friend Const IconGap As Single = 10.0F
    Friend Const FocusRingInset As Single = 1.0F
    ''' <summary>
    ''' The focus ring uses a Byte alpha of 85, a width of 1.2 and an inset of 1.
    ''' </summary>
    Friend Const FocusRingAlpha As Byte = 85
    Friend Const FocusRingWidth As Single = 1.2F
    Friend Const HoverNeutralEnabled As Boolean = True
    Friend Const TextScale As Single = 1.1F
    ''' <summary>
    ''' The numeric stepper (28 wide) and the password reveal (30 wide) both have a separator inset
    ''' of 6 on the Y axis.
    ''' </summary>
    Friend Const NumericStepperWidth As Single = 28.0F
    Friend Const NumericStepperSeparatorInsetY As Single = 6.0F
    Friend Const NumericGlyphStroke As Single = 1.5F
    ''' <summary>
    ''' These are half extents, so doubled they give 9 by 6.4 for the numeric glyph and 14 by 9 for
    ''' the chevron below.
    ''' </summary>
    Friend Const NumericGlyphHalfW As Single = 4.5F
    Friend Const NumericGlyphHalfH As Single = 3.2F
    Friend Const PasswordRevealWidth As Single = 30.0F
    Friend Const PasswordRevealSeparatorInsetY As Single = 6.0F
    ''' <summary>
    ''' The eye is 14 by 8, with a pupil radius of 1.9 and a stroke of 1.45.
    ''' </summary>
    Friend Const PasswordEyeWidth As Single = 14.0F
    Friend Const PasswordEyeHeight As Single = 8.0F
    Friend Const PasswordEyePupilRadius As Single = 1.9F
    Friend Const PasswordEyeStroke As Single = 1.45F
    Friend Const DisabledWashAlpha As Byte = 45
    Friend Const RightGlyphTightenMul As Single = 0.35F
    Friend Const ChevronStroke As Single = 1.6F
    Friend Const ChevronHalfW As Single = 7.0F
    Friend Const ChevronHalfH As Single = 4.5F

    ''' <summary>
    ''' The placeholders are fixed English literals compiled in as constants.
    ''' </summary>
    Friend Const DefaultPlaceholder As String = "Search icons..."
    Friend Const DefaultComboPlaceholder As String = "Select..."

    Private Sub New()
    End Sub
End Class
End Namespace
