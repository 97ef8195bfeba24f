' Holds the editable state of a two-slot color picker. Each slot keeps hue in degrees, saturation
' and value, plus a separate alpha byte, and colors are rebuilt from these on every read through
' ColorMath. The Active* properties and the SetActive* methods route reads and writes to whichever
' slot ActiveSlot selects, so switching slots only means changing ActiveSlot. The hover, pressed
' and drag fields record pointer interaction by hit area and drag kind, but nothing in this class
' sets them.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Values

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOColorPickerState

        Friend Enum HitArea
            None = 0
            SaturationBrightness = 1
            Hue = 2
            ApplyToggle = 4
            PrimarySlot = 5
            SecondarySlot = 6
        End Enum

        Friend Enum DragMode
            None = 0
            Hue = 1
            SaturationBrightness = 2
        End Enum

        ''' <summary>
        ''' Primary slot defaults; SetActiveHSV keeps saturation and value clamped to the unit range
        ''' and normalizes hue in degrees.
        ''' </summary>
        Friend PrimaryHue As Single = 195.0F
        Friend PrimarySaturation As Single = 0.58F
        Friend PrimaryValue As Single = 1.0F
        Friend PrimaryAlpha As Byte = 255

        Friend SecondaryHue As Single = 275.0F
        Friend SecondarySaturation As Single = 0.44F
        Friend SecondaryValue As Single = 1.0F
        Friend SecondaryAlpha As Byte = 255

        Friend ActiveSlot As DRAVOLIOColorPickerSlot = DRAVOLIOColorPickerSlot.Primary

        Friend ShowApplyColorOption As Boolean = False
        Friend ApplyColorChecked As Boolean = False
        Friend ApplyColorText As String = "Apply color"

        Friend IsHover As Boolean = False
        Friend HoverArea As HitArea = HitArea.None
        Friend PressedArea As HitArea = HitArea.None

        Friend ActiveDrag As DragMode = DragMode.None

        ''' <summary>
        ''' The getter builds an opaque color from HSV and then swaps in the stored alpha, so alpha
        ''' never passes through the HSV conversion. The setter stores ToHsv's components as
        ''' returned, without the normalizing and clamping that SetActiveHSV applies.
        ''' </summary>
        Friend Property PrimaryColor As SKColor
            Get
                Return ColorMath _
                .FromHsv(PrimaryHue, PrimarySaturation, PrimaryValue, 255) _
                .WithAlpha(PrimaryAlpha)
            End Get
            Set(value As SKColor)
                Dim hsv = ColorMath.ToHsv(value)

                PrimaryHue = hsv.H
                PrimarySaturation = hsv.S
                PrimaryValue = hsv.V
                PrimaryAlpha = value.Alpha
            End Set
        End Property

        Friend Property SecondaryColor As SKColor
            Get
                Return ColorMath _
                .FromHsv(SecondaryHue, SecondarySaturation, SecondaryValue, 255) _
                .WithAlpha(SecondaryAlpha)
            End Get
            Set(value As SKColor)
                Dim hsv = ColorMath.ToHsv(value)

                SecondaryHue = hsv.H
                SecondarySaturation = hsv.S
                SecondaryValue = hsv.V
                SecondaryAlpha = value.Alpha
            End Set
        End Property

        ''' <summary>
        ''' Any ActiveSlot value other than Secondary reads the primary slot, here and in the three
        ''' properties below.
        ''' </summary>
        Friend ReadOnly Property ActiveColor As SKColor
            Get
                If ActiveSlot = DRAVOLIOColorPickerSlot.Secondary Then
                    Return SecondaryColor
                End If
                Return PrimaryColor
            End Get
        End Property

        Friend ReadOnly Property ActiveHue As Single
            Get
                If ActiveSlot = DRAVOLIOColorPickerSlot.Secondary Then
                    Return SecondaryHue
                End If
                Return PrimaryHue
            End Get
        End Property

        Friend ReadOnly Property ActiveSaturation As Single
            Get
                If ActiveSlot = DRAVOLIOColorPickerSlot.Secondary Then
                    Return SecondarySaturation
                End If
                Return PrimarySaturation
            End Get
        End Property

        Friend ReadOnly Property ActiveValue As Single
            Get
                If ActiveSlot = DRAVOLIOColorPickerSlot.Secondary Then
                    Return SecondaryValue
                End If
                Return PrimaryValue
            End Get
        End Property

        ''' <summary>
        ''' Writes to the active slot only and leaves that slot's alpha unchanged. Inputs are
        ''' normalized and clamped before storing, so callers may pass raw values such as
        ''' pointer-derived coordinates.
        ''' </summary>
        Friend Sub SetActiveHSV(ByVal h As Single, ByVal s As Single, ByVal v As Single)
            h = ColorMath.NormalizeHueDegrees(h)
            s = ColorMath.ClampUnit(s)
            v = ColorMath.ClampUnit(v)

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

        ''' <summary>
        ''' Reads the active slot's current saturation and value and writes them back unchanged, so
        ''' a hue drag keeps the saturation/brightness point where it was.
        ''' </summary>
        Friend Sub SetActiveHue(ByVal h As Single)
            SetActiveHSV(h, ActiveSaturation, ActiveValue)
        End Sub

        ''' <summary>
        ''' Keeps the active hue fixed while the saturation/brightness area is dragged.
        ''' </summary>
        Friend Sub SetActiveSV(ByVal s As Single, ByVal v As Single)
            SetActiveHSV(ActiveHue, s, v)
        End Sub

    End Class

End Namespace
