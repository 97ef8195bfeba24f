' Defines the check box color sets and the theme that exposes them. A CheckBoxThemeRecipe carries
' one text set and one selection set. CheckBoxTheme copies those two references out of the recipe
' when it is constructed and serves them through IMASCheckBoxTheme, so the theme and the recipe
' share the same color objects. Every type here is immutable after construction.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOCheckBoxSelectionTheme
    Friend Sub New(fillBase As SKColor,
                   ringBase As SKColor,
                   glyphColor As SKColor)
        Me._fillBase = fillBase
        Me._ringBase = ringBase
        Me._glyphColor = glyphColor
    End Sub

    Private ReadOnly _fillBase As SKColor
    Private ReadOnly _ringBase As SKColor
    Private ReadOnly _glyphColor As SKColor

    Friend ReadOnly Property FillBase As SKColor
        Get
            Return _fillBase
        End Get
    End Property

    Friend ReadOnly Property RingBase As SKColor
        Get
            Return _ringBase
        End Get
    End Property

    Friend ReadOnly Property GlyphColor As SKColor
        Get
            Return _glyphColor
        End Get
    End Property
End Class

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOCheckBoxTextTheme
    Friend Sub New(normal As SKColor,
                   disabled As SKColor)
        Me._normal = normal
        Me._disabled = disabled
    End Sub

    Private ReadOnly _normal As SKColor
    Private ReadOnly _disabled As SKColor

    Friend ReadOnly Property Normal As SKColor
        Get
            Return _normal
        End Get
    End Property

    Friend ReadOnly Property Disabled As SKColor
        Get
            Return _disabled
        End Get
    End Property
End Class

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class CheckBoxTheme
    Implements IMASCheckBoxTheme

    Private ReadOnly _text As DRAVOLIOCheckBoxTextTheme
    Private ReadOnly _selection As DRAVOLIOCheckBoxSelectionTheme

    ''' <summary>
    ''' The recipe already rejected Nothing parts, so only the recipe itself needs a check here.
    ''' </summary>
    Friend Sub New(recipe As CheckBoxThemeRecipe)
        If recipe Is Nothing Then
            Throw New ArgumentNullException(NameOf(recipe))
        End If

        Me._text = recipe.Text
        Me._selection = recipe.Selection
    End Sub

    Public ReadOnly Property Text As DRAVOLIOCheckBoxTextTheme Implements IMASCheckBoxTheme.Text
        Get
            Return _text
        End Get
    End Property

    Public ReadOnly Property Selection As DRAVOLIOCheckBoxSelectionTheme Implements IMASCheckBoxTheme.Selection
        Get
            Return _selection
        End Get
    End Property
End Class
End Namespace
