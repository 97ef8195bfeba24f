' Follows the same shape as the check box theme, but for radio buttons. Label colors and the
' selected fill, ring and dot colors live in two immutable groups. An internal recipe bundles them
' after rejecting Nothing for either. The public RadioButtonTheme copies both references from the
' recipe once, in its Friend constructor. Recipe and theme then share the same group instances,
' whose colors never change after construction.
Imports SkiaSharp

Namespace JalriRex.Theming
''' <summary>
''' Recipe for control-local radio button selection styling.
''' </summary>
Friend NotInheritable Class RadioButtonThemeRecipe

    Private ReadOnly _text As RadioButtonTextTheme
    Private ReadOnly _selection As RadioButtonSelectionTheme

    Public Sub New(text As RadioButtonTextTheme, selection As RadioButtonSelectionTheme)
        If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
        If selection Is Nothing Then Throw New ArgumentNullException(NameOf(selection))
        _text = text
        _selection = selection
    End Sub

    Public ReadOnly Property Text As RadioButtonTextTheme
        Get
            Return _text
        End Get
    End Property

    Public ReadOnly Property Selection As RadioButtonSelectionTheme
        Get
            Return _selection
        End Get
    End Property

End Class

''' <summary>
''' Control-local text colors for radio button labels.
''' </summary>
Public NotInheritable Class RadioButtonTextTheme

    ''' <summary>
    ''' Normal and Disabled are auto-implemented ReadOnly properties, so their hidden backing fields
    ''' can be assigned only here. Me is needed because VB would otherwise bind the case-insensitive
    ''' names to the parameters.
    ''' </summary>
    Public Sub New(normal As SKColor, disabled As SKColor)
        Me.Normal = normal
        Me.Disabled = disabled
    End Sub

    Public ReadOnly Property Normal As SKColor

    Public ReadOnly Property Disabled As SKColor

End Class

''' <summary>
''' Control-local selected fill, strong ring, and dot colors for radio buttons.
''' </summary>
Public NotInheritable Class RadioButtonSelectionTheme

    Private ReadOnly _fillBase As SKColor
    Private ReadOnly _ringBase As SKColor
    Private ReadOnly _dotColor As SKColor

    ''' <summary>
    ''' Unlike the text group, this class uses explicit backing fields. The behaviour is the same:
    ''' all three colors are fixed at construction.
    ''' </summary>
    Public Sub New(fillBase As SKColor, ringBase As SKColor, dotColor As SKColor)
        _fillBase = fillBase
        _ringBase = ringBase
        _dotColor = dotColor
    End Sub

    Public ReadOnly Property FillBase As SKColor
        Get
            Return _fillBase
        End Get
    End Property

    Public ReadOnly Property RingBase As SKColor
        Get
            Return _ringBase
        End Get
    End Property

    Public ReadOnly Property DotColor As SKColor
        Get
            Return _dotColor
        End Get
    End Property

End Class

''' <summary>
''' Public stateful theme facade for radio button styling.
''' </summary>
Public NotInheritable Class RadioButtonTheme
    Implements IRadioButtonTheme

    Private ReadOnly _text As RadioButtonTextTheme
    Private ReadOnly _selection As RadioButtonSelectionTheme

    Friend Sub New(recipe As RadioButtonThemeRecipe)
        ' This single check is enough, because the recipe constructor has already refused Nothing
        ' for both groups that are read below.
        If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
        _text = recipe.Text
        _selection = recipe.Selection
    End Sub

    Public ReadOnly Property Text As RadioButtonTextTheme Implements IRadioButtonTheme.Text

        Get
            Return _text
        End Get

    End Property

    Public ReadOnly Property Selection As RadioButtonSelectionTheme Implements IRadioButtonTheme.Selection

        Get
            Return _selection
        End Get

    End Property

End Class
End Namespace
