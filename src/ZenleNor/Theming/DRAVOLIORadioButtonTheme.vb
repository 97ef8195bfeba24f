' Defines the radio button color sets and the theme that exposes them. RadioButtonThemeRecipe
' holds one text set and one selection set. RadioButtonTheme copies both references out of the
' recipe at construction and serves them through IMASRadioButtonTheme. The sets are classes, so
' the recipe and the theme point at the same immutable objects.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIORadioButtonSelectionTheme
    Friend Sub New(fillBase As SKColor,
                   ringBase As SKColor,
                   dotColor As SKColor)
        Me._fillBase = fillBase
        Me._ringBase = ringBase
        Me._dotColor = dotColor
    End Sub

    Private ReadOnly _fillBase As SKColor
    Private ReadOnly _ringBase As SKColor
    Private ReadOnly _dotColor As SKColor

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

    Friend ReadOnly Property DotColor As SKColor
        Get
            Return _dotColor
        End Get
    End Property
End Class

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIORadioButtonTextTheme
    Friend Sub New(normal As SKColor,
                   disabled As SKColor)

        Me._Normal = normal
        Me._Disabled = disabled
    End Sub

    Private ReadOnly _Normal As SKColor
    Private ReadOnly _Disabled As SKColor

    Friend ReadOnly Property Normal As SKColor
        Get
            Return _Normal
        End Get
    End Property

    Friend ReadOnly Property Disabled As SKColor
        Get
            Return _Disabled
        End Get
    End Property
End Class

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class RadioButtonTheme
    Implements IMASRadioButtonTheme

    Private ReadOnly _text As DRAVOLIORadioButtonTextTheme
    Private ReadOnly _selection As DRAVOLIORadioButtonSelectionTheme

    ''' <summary>
    ''' Checks only the recipe, whose constructor already refused Nothing for either part.
    ''' </summary>
    Friend Sub New(recipe As RadioButtonThemeRecipe)
        If recipe Is Nothing Then
            Throw New ArgumentNullException(NameOf(recipe))
        End If

        ' Because the parts are copied out here, later reads do not go back through the recipe.
        Me._text = recipe.Text
        Me._selection = recipe.Selection
    End Sub

    Public ReadOnly Property Text As DRAVOLIORadioButtonTextTheme Implements IMASRadioButtonTheme.Text
        Get
            Return _text
        End Get
    End Property

    Public ReadOnly Property Selection As DRAVOLIORadioButtonSelectionTheme Implements IMASRadioButtonTheme.Selection
        Get
            Return _selection
        End Get
    End Property
End Class
End Namespace
