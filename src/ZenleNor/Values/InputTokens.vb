' Groups the sizes, paddings, glyph metrics, alphas and placeholder strings for single-line,
' multiline, numeric, password and combo input fields as Friend constants. There is no shared
' state.
Namespace ZenleNor.Values
    ' Named input-field metrics used by layout, drawing, focus handling, and
    ' hit-testing.
    Friend NotInheritable Class InputTokens
        Private Sub New()
        End Sub

        Friend Const DefaultWidth As Single = 184.0F
        Friend Const MultilineDefaultWidth As Single = 240.0F
        ''' <summary>
        ''' The multiline minimums (120 × 80) sit below the multiline defaults (240 × 120).
        ''' </summary>
        Friend Const MultilineDefaultHeight As Single = 120.0F
        ''' <summary>
        ''' MinWidth is slightly under 112, well below DefaultWidth (184).
        ''' </summary>
        Friend Const MinWidth As Single = 111.99999F
        Friend Const MultilineMinWidth As Single = 120.0F
        Friend Const MultilineMinHeight As Single = 80.0F
        Friend Const Height As Single = 34.0F
        Friend Const PaddingX As Single = 14.0F
        Friend Const PaddingY As Single = 5.0F
        Friend Const IconSize As Single = 18.0F
        Friend Const IconGap As Single = 10.0F
        Friend Const FocusRingInset As Single = 1.0F
        Friend Const FocusRingAlpha As Byte = 85
        Friend Const FocusRingWidth As Single = 1.2F
        ''' <summary>
        ''' Because this is a Const Boolean, its value is set when compiled and cannot be switched
        ''' at run time.
        ''' </summary>
        Friend Const HoverNeutralEnabled As Boolean = True
        Friend Const TextScale As Single = 1.1F
        Friend Const NumericStepperWidth As Single = 28.0F
        Friend Const NumericStepperSeparatorInsetY As Single = 6.0F
        Friend Const NumericGlyphStroke As Single = 1.5F
        Friend Const NumericGlyphHalfW As Single = 4.5F
        Friend Const NumericGlyphHalfH As Single = 3.2F
        ''' <summary>
        ''' The reserved width (34) exceeds the drawn reveal width (30) by 4 dip.
        ''' </summary>
        Friend Const PasswordRevealWidth As Single = 30.0F
        Friend Const PasswordRevealReservedWidth As Single = 34.0F
        Friend Const PasswordRevealSeparatorInsetY As Single = 6.0F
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
        ''' Both placeholders are literal English text held as constants, so changing them means
        ''' editing and rebuilding here.
        ''' </summary>
        Friend Const DefaultPlaceholder As String = "Search icons..."
        Friend Const DefaultComboPlaceholder As String = "Select..."
    End Class
End Namespace
