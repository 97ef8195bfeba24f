' Holds the preview card's shell, viewport and toolbar colors as structures with read-only fields,
' so each copy is independent and no field can be reassigned after construction. Being value
' types, these groups cannot be Nothing, which is why PreviewCardTheme copies them without null
' checks.
Imports SkiaSharp
Namespace JalriRex.Theming

    Public Structure PreviewCardShellTheme

        Public ReadOnly Fill As SKColor
        Public ReadOnly Stroke As SKColor

        Public Sub New(fill As SKColor, stroke As SKColor)
            Me.Fill = fill
            Me.Stroke = stroke
        End Sub

    End Structure

    Public Structure PreviewCardViewportTheme

        Public ReadOnly Stroke As SKColor
        Public ReadOnly Shadow As SKColor

        Public Sub New(stroke As SKColor, shadow As SKColor)
            Me.Stroke = stroke
            Me.Shadow = shadow
        End Sub

    End Structure

    Public Structure PreviewCardToolbarTheme

        Public ReadOnly Background As SKColor
        Public ReadOnly ButtonFill As SKColor
        Public ReadOnly ButtonStroke As SKColor
        Public ReadOnly Icon As SKColor
        Public ReadOnly IconHover As SKColor
        Public ReadOnly IconPressed As SKColor
        Public ReadOnly IconDisabled As SKColor

        ''' <summary>
        ''' Short form that fills in the rest. The button stroke becomes transparent, hover and
        ''' pressed reuse the icon color, and the disabled icon is the icon color with alpha set to
        ''' 120. For example, an icon at alpha 255 keeps its red, green and blue at about 47 percent
        ''' opacity. SKColor.WithAlpha sets the alpha rather than scaling it, so an icon at alpha 60
        ''' gets a more opaque disabled form.
        ''' </summary>
        Public Sub New(
            background As SKColor,
            buttonFill As SKColor,
            icon As SKColor
        )

            Me.New(
                background,
                buttonFill,
                SKColors.Transparent,
                icon,
                icon,
                icon,
                icon.WithAlpha(120)
            )
        End Sub

        ''' <summary>
        ''' Full form; all seven colors are positional SKColors, so the argument order must match
        ''' the field list.
        ''' </summary>
        Public Sub New(
            background As SKColor,
            buttonFill As SKColor,
            buttonStroke As SKColor,
            icon As SKColor,
            iconHover As SKColor,
            iconPressed As SKColor,
            iconDisabled As SKColor
        )

            Me.Background = background
            Me.ButtonFill = buttonFill
            Me.ButtonStroke = buttonStroke
            Me.Icon = icon
            Me.IconHover = iconHover
            Me.IconPressed = iconPressed
            Me.IconDisabled = iconDisabled
        End Sub

    End Structure

End Namespace
