' Holds the editable state of a two-slot color picker: hue, saturation, value and alpha for a
' primary and a secondary color, plus hover, drag and apply-color UI flags. ActiveSlot chooses
' which set of fields the Active* properties read and the SetActive* methods write, so a caller
' switches slots once and then edits through those members. Colors are kept as separate HSV fields
' rather than as an SKColor, so hue survives while saturation or value is edited through
' SetActiveHue or SetActiveSV.
Namespace JalriRex.Components
    Friend NotInheritable Class DRAVOLIOColorPickerState
        ''' <summary>
        ''' Records which kind of pointer drag is under way, with None when no drag is active.
        ''' </summary>
        Friend Enum DragMode
            None = 0
            Hue = 1
            SaturationBrightness = 2
        End Enum

        ''' <summary>
        ''' Hue is in degrees, while saturation and value use the unit range that SetActiveHSV
        ''' clamps to.
        ''' </summary>
        Friend PrimaryHue As Single = 195.0F
        Friend PrimarySaturation As Single = 0.58F
        Friend PrimaryValue As Single = 1.0F
        Friend PrimaryAlpha As Byte = 255

        Friend SecondaryHue As Single = 275.0F
        Friend SecondarySaturation As Single = 0.44F
        Friend SecondaryValue As Single = 1.0F
        Friend SecondaryAlpha As Byte = 255

        ''' <summary>
        ''' The Active* members and SetActiveHSV test only for Secondary, so every other slot value
        ''' acts as Primary.
        ''' </summary>
        Friend ActiveSlot As DRAVOLIOColorPickerSlot = DRAVOLIOColorPickerSlot.Primary

        Friend ShowApplyColorOption As Boolean = False
        Friend ApplyColorChecked As Boolean = False
        Friend ApplyColorText As String = "Apply color"

        Friend IsHover As Boolean
        Friend ActiveDrag As DragMode = DragMode.None

        Friend Property PrimaryColor As SkiaSharp.SKColor
            Get
                ' FromHsv is always given 255 and the stored alpha is then applied with WithAlpha,
                ' so transparency never depends on the HSV conversion.
                Return JalriRex.Values.ColorMath.FromHsv(PrimaryHue, PrimarySaturation, PrimaryValue, 255).WithAlpha(PrimaryAlpha)
            End Get
            Set(value As SkiaSharp.SKColor)
                ' The components are stored exactly as ToHsv returns them, without the
                ' NormalizeHueDegrees and ClampUnit steps that SetActiveHSV applies.
                Dim hsv As Values.ColorMath.HsvColor = Values.ColorMath.ToHsv(value)
                PrimaryHue = hsv.H
                PrimarySaturation = hsv.S
                PrimaryValue = hsv.V
                PrimaryAlpha = value.Alpha
            End Set
        End Property

        Friend Property SecondaryColor As SkiaSharp.SKColor
            Get
                Return JalriRex.Values.ColorMath.FromHsv(SecondaryHue, SecondarySaturation, SecondaryValue, 255).WithAlpha(SecondaryAlpha)
            End Get
            Set(value As SkiaSharp.SKColor)
                Dim hsv As Values.ColorMath.HsvColor = Values.ColorMath.ToHsv(value)
                SecondaryHue = hsv.H
                SecondarySaturation = hsv.S
                SecondaryValue = hsv.V
                SecondaryAlpha = value.Alpha
            End Set
        End Property

        Friend ReadOnly Property ActiveColor As SkiaSharp.SKColor
            Get
                ' With ActiveSlot = Secondary this yields the secondary HSV fields at
                ' SecondaryAlpha; in every other case it yields the primary color.
                Return If(ActiveSlot = DRAVOLIOColorPickerSlot.Secondary, SecondaryColor, PrimaryColor)
            End Get
        End Property

        Friend ReadOnly Property ActiveHue As Single
            Get
                Return If(ActiveSlot = DRAVOLIOColorPickerSlot.Secondary, SecondaryHue, PrimaryHue)
            End Get
        End Property

        Friend ReadOnly Property ActiveSaturation As Single
            Get
                Return If(ActiveSlot = DRAVOLIOColorPickerSlot.Secondary, SecondarySaturation, PrimarySaturation)
            End Get
        End Property

        Friend ReadOnly Property ActiveValue As Single
            Get
                Return If(ActiveSlot = DRAVOLIOColorPickerSlot.Secondary, SecondaryValue, PrimaryValue)
            End Get
        End Property

        Friend Sub SetActiveHSV(h As Single, s As Single, v As Single)
            ' The inputs are normalized before either slot is written, so both branches store the
            ' same cleaned values; alpha is left untouched.
            h = Values.ColorMath.NormalizeHueDegrees(h)
            s = Values.ColorMath.ClampUnit(s)
            v = Values.ColorMath.ClampUnit(v)

            If ActiveSlot = DRAVOLIOColorPickerSlot.Secondary Then
                SecondaryHue = h
                SecondarySaturation = s
                SecondaryValue = v
            Else
                PrimaryHue = h
                PrimarySaturation = s
                PrimaryValue = v
            End If
        End Sub

        Friend Sub SetActiveHue(h As Single)
            ' This passes the active slot's current saturation and value back in, so only hue
            ' changes, and it still goes through the normalization in SetActiveHSV.
            SetActiveHSV(h, ActiveSaturation, ActiveValue)
        End Sub

        Friend Sub SetActiveSV(s As Single, v As Single)
            ' This keeps the stored hue even when the new saturation or value is zero, a case in
            ' which a hue recovered from RGB would carry no information.
            SetActiveHSV(ActiveHue, s, v)
        End Sub
    End Class
End Namespace
