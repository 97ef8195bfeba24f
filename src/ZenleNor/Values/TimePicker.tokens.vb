' Keeps the time picker's placeholder text, default minute step, clock popup geometry, button
' alphas and popup owner key as constants in a type that cannot be instantiated.
Option Strict On
Option Explicit On

Namespace ZenleNor.Values
    Friend NotInheritable Class TimePickerTokens
        Friend Const Placeholder As String = "Select time..."
        ''' <summary>
        ''' 5 divides 60 evenly, which gives 12 steps per hour.
        ''' </summary>
        Friend Const DefaultMinuteStep As Integer = 5

        Friend Const ClockPopupWidthDip As Single = 292
        ''' <summary>
        ''' The popup is 292 wide by default with a floor of 248. Its 254 height is a single fixed
        ''' value, with no separate minimum declared here.
        ''' </summary>
        Friend Const ClockPopupHeightDip As Single = 254
        Friend Const ClockPopupMinWidthDip As Single = 248
        Friend Const ClockPopupGapDip As Single = 6
        Friend Const ClockOuterPadDip As Single = 12
        Friend Const ClockInnerGapDip As Single = 8

        Friend Const ClockHeaderHeightDip As Single = 32
        Friend Const ClockDisplayHeightDip As Single = 46
        Friend Const ClockStepperHeightDip As Single = 86
        Friend Const ClockColumnGapDip As Single = 10
        Friend Const StepperButtonHeightDip As Single = 26
        Friend Const StepperLabelHeightDip As Single = 18
        Friend Const StepperGapDip As Single = 3
        Friend Const FooterGapDip As Single = 8
        Friend Const FooterButtonHeightDip As Single = 32
        Friend Const ClockIconSizeDip As Single = 16
        Friend Const ClockIconStrokeDip As Single = 1.45

        Friend Const DisplayWashAlpha As Byte = 24
        Friend Const ButtonHoverOverlayAlpha As Byte = 34
        Friend Const ButtonPressedOverlayAlpha As Byte = 54
        ''' <summary>
        ''' The fill alphas are nearly opaque (220 and 240 of 255), while the hover and pressed
        ''' overlays are light (34 and 54).
        ''' </summary>
        Friend Const ButtonFillAlpha As Byte = 220
        Friend Const ButtonPressedFillAlpha As Byte = 240
        Friend Const ClockPopupOwnerKey As String = "DRAVOLIO.TimePicker.Clock"

        Private Sub New()
        End Sub
    End Class
End Namespace
