' Describes one drawable layer as an on/off flag plus a color, with the rule that an enabled layer
' must not be fully transparent. None and the structure's default value are both disabled.
Option Strict On
Imports SkiaSharp

Namespace JalriRex.Theming
    Public Structure InteractionThemeLayer
        Public Shared ReadOnly Property None As InteractionThemeLayer
            Get
                Return New InteractionThemeLayer(False, SKColors.Transparent)
            End Get
        End Property

        Private ReadOnly _enabled As Boolean
        Private ReadOnly _color As SKColor

        Public Sub New(enabled As Boolean, color As SKColor)
            ' A disabled layer may keep any color, including alpha 0 as None does, while an
            ' enabled layer with alpha 0 throws.
            If enabled AndAlso color.Alpha = 0 Then
                Throw New ArgumentException("Enabled interaction layer cannot use a fully transparent color.", NameOf(color))
            End If

            _enabled = enabled
            _color = color
        End Sub

        Public ReadOnly Property Enabled As Boolean
            Get
                Return _enabled
            End Get
        End Property

        Public ReadOnly Property Color As SKColor
            Get
                Return _color
            End Get
        End Property
    End Structure
End Namespace
