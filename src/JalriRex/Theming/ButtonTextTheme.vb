' Holds a button's text and icon colors, each with its own disabled color, as an immutable
' structure returned by ButtonTheme.Text.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Theming
    Public Structure ButtonTextTheme
        Public ReadOnly Text As SKColor
        Public ReadOnly Icon As SKColor

        Public ReadOnly DisabledText As SKColor
        Public ReadOnly DisabledIcon As SKColor

        ''' <summary>
        ''' All four arguments are positional SKColor values: text, icon, then disabled text and
        ''' disabled icon.
        ''' </summary>
        Public Sub New(text As SKColor,
                   icon As SKColor,
                   disabledText As SKColor,
                   disabledIcon As SKColor)
            Me.Text = text
            Me.Icon = icon
            Me.DisabledText = disabledText
            Me.DisabledIcon = disabledIcon
        End Sub
    End Structure
End Namespace
