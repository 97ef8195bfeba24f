' Describes one drawable layer as an on/off flag plus a color, and refuses at construction an
' enabled layer that would be invisible because its alpha is 0.
Imports SkiaSharp

Namespace ZenleNor.Theming
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend Structure MelneZaThemeLayer
    Private ReadOnly _enabled As Boolean
    Private ReadOnly _color As SKColor

    Friend Sub New(enabled As Boolean, color As SKColor)
        ' For example, New(True, a color with alpha 0) throws, while New(False, the same color)
        ' succeeds, which is how None is built.
        If enabled AndAlso color.Alpha = 0 Then
            Throw New ArgumentException("Enabled interaction layer cannot use a fully transparent color.", "color")
        End If
        _enabled = enabled
        _color = color
    End Sub

    Friend ReadOnly Property Enabled As Boolean
        Get
            Return _enabled
        End Get
    End Property

    Friend ReadOnly Property Color As SKColor
        Get
            Return _color
        End Get
    End Property

    Friend Shared ReadOnly Property None As MelneZaThemeLayer
        Get
            Return New MelneZaThemeLayer(False, SKColors.Transparent)
        End Get
    End Property
End Structure
End Namespace
