' Groups the color picker's colors by the part they paint: selection slots, the disabled wash, the
' preview, text, swatches, the gradient surfaces and the markers. Each class takes all of its
' colors through its constructor and exposes them as read-only properties, so a group cannot
' change once it is built. The groups are passed into a ColorPickerThemeRecipe, which
' ColorPickerTheme then reads. SKColor is a structure, so no single color can be Nothing; only a
' whole group reference can.
Imports SkiaSharp

Namespace JalriRex.Theming

    ' ==================================================
    ' Control theme recipe
    ' ==================================================

    Public NotInheritable Class ColorPickerSlotTheme

        ''' <summary>
        ''' Fill and stroke come in normal and selected pairs; only the selected state has the extra
        ''' inner stroke, with no normal counterpart.
        ''' </summary>
        Public ReadOnly Property NormalFill As SKColor

        Public ReadOnly Property SelectedFill As SKColor

        Public ReadOnly Property NormalStroke As SKColor

        Public ReadOnly Property SelectedStroke As SKColor

        Public ReadOnly Property SelectedInnerStroke As SKColor

        Public Sub New(
            normalFill As SKColor,
            selectedFill As SKColor,
            normalStroke As SKColor,
            selectedStroke As SKColor,
            selectedInnerStroke As SKColor
        )

            ' All five parameters share the SKColor type, so passing two in the wrong order
            ' compiles without warning; callers must follow the declared order.
            Me.NormalFill = normalFill
            Me.SelectedFill = selectedFill
            Me.NormalStroke = normalStroke
            Me.SelectedStroke = selectedStroke
            Me.SelectedInnerStroke = selectedInnerStroke
        End Sub

    End Class

    Public NotInheritable Class ColorPickerSurfaceTheme

        Public ReadOnly Property DisabledWash As SKColor

        Public Sub New(disabledWash As SKColor)
            Me.DisabledWash = disabledWash
        End Sub

    End Class

    Public NotInheritable Class ColorPickerPreviewTheme

        Public ReadOnly Property Stroke As SKColor

        Public ReadOnly Property Divider As SKColor

        Public Sub New(stroke As SKColor, divider As SKColor)
            Me.Stroke = stroke
            Me.Divider = divider
        End Sub

    End Class

    Public NotInheritable Class ColorPickerTextTheme

        Public ReadOnly Property Normal As SKColor

        Public ReadOnly Property Disabled As SKColor

        Public Sub New(normal As SKColor, disabled As SKColor)
            Me.Normal = normal
            Me.Disabled = disabled
        End Sub

    End Class

    Public NotInheritable Class ColorPickerSwatchTheme

        ''' <summary>
        ''' Swatch strokes take black before white, while the gradient surface group below takes
        ''' white before black, so the two constructors must not be called with the same argument
        ''' order.
        ''' </summary>
        Public ReadOnly Property BlackStroke As SKColor

        Public ReadOnly Property WhiteStroke As SKColor

        Public Sub New(blackStroke As SKColor, whiteStroke As SKColor)
            Me.BlackStroke = blackStroke
            Me.WhiteStroke = whiteStroke
        End Sub

    End Class

    Public NotInheritable Class ColorPickerGradientSurfaceTheme

        Public ReadOnly Property WhiteStroke As SKColor

        Public ReadOnly Property BlackStroke As SKColor

        Public ReadOnly Property Gloss As SKColor

        ''' <summary>
        ''' Two top depth colors, kept apart by the 0 and 1 suffix, and one bottom depth; all six
        ''' gradient surface colors are set only through positional constructor parameters.
        ''' </summary>
        Public ReadOnly Property TopDepth0 As SKColor

        Public ReadOnly Property TopDepth1 As SKColor

        Public ReadOnly Property BottomDepth As SKColor

        Public Sub New(
            whiteStroke As SKColor,
            blackStroke As SKColor,
            gloss As SKColor,
            topDepth0 As SKColor,
            topDepth1 As SKColor,
            bottomDepth As SKColor
        )
            Me.WhiteStroke = whiteStroke
            Me.BlackStroke = blackStroke
            Me.Gloss = gloss
            Me.TopDepth0 = topDepth0
            Me.TopDepth1 = topDepth1
            Me.BottomDepth = bottomDepth
        End Sub

    End Class

    Public NotInheritable Class ColorPickerMarkerTheme

        ''' <summary>
        ''' Two black-and-white stroke pairs, one for markers named SV and one for markers named
        ''' Hue; each pair lists black first.
        ''' </summary>
        Public ReadOnly Property SVBlackStroke As SKColor

        Public ReadOnly Property SVWhiteStroke As SKColor

        Public ReadOnly Property HueBlackStroke As SKColor

        Public ReadOnly Property HueWhiteStroke As SKColor

        Public Sub New(
            svBlackStroke As SKColor,
            svWhiteStroke As SKColor,
            hueBlackStroke As SKColor,
            hueWhiteStroke As SKColor
        )
            Me.SVBlackStroke = svBlackStroke
            Me.SVWhiteStroke = svWhiteStroke
            Me.HueBlackStroke = hueBlackStroke
            Me.HueWhiteStroke = hueWhiteStroke
        End Sub

    End Class

End Namespace
