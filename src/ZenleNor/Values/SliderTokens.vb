' Holds sizes, alpha levels and value defaults for a slider, including range, step, tick and
' keyboard factors and a display format. The class holds constants only. The value defaults
' describe a 0 to 100 range with value 0 and step 1.
Namespace ZenleNor.Values
    ''' <summary>
    ''' Structural budgets for the standalone DRAVOLIOSlider surface.
    ''' Slider is an independent input owner, not a row in DRAVOLIOListBox or a panel-local static widget.
    ''' </summary>
    Friend NotInheritable Class SliderTokens

        ''' <summary>
        ''' Width runs from 180 to 720 with 360 preferred. The value label variant adds 22 to the 72
        ''' height, 4 more than the label's own 18.
        ''' </summary>
        Friend Const MinWidthDip As Single = 180.0F
        Friend Const PreferredWidthDip As Single = 360.0F
        Friend Const MaxWidthDip As Single = 720.0F
        Friend Const HeightDip As Single = 72.0F
        Friend Const HeightWithValueLabelDip As Single = 94.0F
        Friend Const PaddingHorizontalDip As Single = 16.0F
        Friend Const PaddingVerticalDip As Single = 12.0F

        Friend Const TrackHeightDip As Single = 6.0F
        Friend Const TrackRadiusDip As Single = 3.0F
        Friend Const ThumbSizeDip As Single = 20.0F
        ''' <summary>
        ''' The thumb grows from 20 to 24 when pressed, 2 on each side.
        ''' </summary>
        Friend Const ThumbPressedSizeDip As Single = 24.0F
        Friend Const ThumbStrokeDip As Single = 2.0F
        Friend Const FocusStrokeDip As Single = 2.0F
        Friend Const TickHeightDip As Single = 5.0F
        Friend Const TickWidthDip As Single = 1.0F
        Friend Const ValueLabelHeightDip As Single = 18.0F

        Friend Const TrackInactiveAlpha As Byte = 56
        Friend Const TrackActiveAlpha As Byte = 210
        Friend Const ThumbFillAlpha As Byte = 245
        Friend Const ThumbHoverAlpha As Byte = 255
        Friend Const ThumbPressedAlpha As Byte = 255
        Friend Const ThumbBorderAlpha As Byte = 198
        Friend Const FocusAlpha As Byte = 176
        Friend Const TickAlpha As Byte = 112
        Friend Const TextAlpha As Byte = 214
        Friend Const DisabledAlpha As Byte = 92

        ''' <summary>
        ''' The smallest allowed span between minimum and maximum is 0.000001.
        ''' </summary>
        Friend Const MinRangeSpan As Double = 0.000001R
        Friend Const DefaultMinimum As Double = 0.0R
        Friend Const DefaultMaximum As Double = 100.0R
        Friend Const DefaultValue As Double = 0.0R
        Friend Const DefaultStep As Double = 1.0R
        Friend Const DefaultTickFrequency As Double = 10.0R
        ''' <summary>
        ''' Over the default 100-wide range, dividing by 100 gives 1 and multiplying that by 10
        ''' gives 10.
        ''' </summary>
        Friend Const KeyboardAutoStepDivisor As Double = 100.0R
        Friend Const KeyboardPageStepMultiplier As Double = 10.0R
        ''' <summary>
        ''' The default tick frequency of 10 over 0 to 100 gives 10 intervals, well under the cap of
        ''' 100.
        ''' </summary>
        Friend Const MaxTickCount As Integer = 100

        ''' <summary>
        ''' A .NET custom numeric format that shows up to three decimals, rounds and drops trailing
        ''' zeros. So 12.5 shows as 12.5, 3.0 as 3 and 1.23456 as 1.235.
        ''' </summary>
        Friend Const ValueFormat As String = "0.###"

        Private Sub New()
        End Sub

    End Class
End Namespace
