' Holds the colors for check box labels and selection marks in two immutable groups: one for label
' text, and one for the selected fill, ring and glyph. An internal recipe bundles both groups and
' rejects Nothing for either. The public CheckBoxTheme built from that recipe can therefore read
' them without checking. The theme copies the two group references out of the recipe once, in its
' constructor. From then on recipe and theme share the same group instances, and none of these
' types lets a value change after construction.
Imports SkiaSharp

Namespace JalriRex.Theming
''' <summary>
''' Recipe for control-local check box selection styling.
''' </summary>
Friend NotInheritable Class CheckBoxThemeRecipe

    Private ReadOnly _text As CheckBoxTextTheme
    Private ReadOnly _selection As CheckBoxSelectionTheme

    Public Sub New(text As CheckBoxTextTheme, selection As CheckBoxSelectionTheme)
        ' Both groups are classes, so they are checked here. The theme constructor relies on this
        ' check and copies the groups without a test of its own.
        If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
        If selection Is Nothing Then Throw New ArgumentNullException(NameOf(selection))
        _text = text
        _selection = selection
    End Sub

    Public ReadOnly Property Text As CheckBoxTextTheme
        Get
            Return _text
        End Get
    End Property

    Public ReadOnly Property Selection As CheckBoxSelectionTheme
        Get
            Return _selection
        End Get
    End Property

End Class

''' <summary>
''' Control-local text colors for check box labels.
''' </summary>
Public NotInheritable Class CheckBoxTextTheme

    Private ReadOnly _normal As SKColor
    Private ReadOnly _disabled As SKColor

    ''' <summary>
    ''' SKColor is a value type, so both colors are stored as copies and can never be Nothing. A
    ''' null check is neither possible nor needed.
    ''' </summary>
    Public Sub New(normal As SKColor, disabled As SKColor)
        _normal = normal
        _disabled = disabled
    End Sub

    Public ReadOnly Property Normal As SKColor
        Get
            Return _normal
        End Get
    End Property

    Public ReadOnly Property Disabled As SKColor
        Get
            Return _disabled
        End Get
    End Property

End Class

''' <summary>
''' Control-local selected fill, strong ring, and glyph colors for check boxes.
''' </summary>
Public NotInheritable Class CheckBoxSelectionTheme

    Private ReadOnly _fillBase As SKColor
    Private ReadOnly _ringBase As SKColor
    Private ReadOnly _glyphColor As SKColor

    Public Sub New(fillBase As SKColor, ringBase As SKColor, glyphColor As SKColor)
        _fillBase = fillBase
        _ringBase = ringBase
        _glyphColor = glyphColor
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

    Public ReadOnly Property GlyphColor As SKColor
        Get
            Return _glyphColor
        End Get
    End Property

End Class

''' <summary>
''' Public stateful theme facade for check box styling.
''' </summary>
Public NotInheritable Class CheckBoxTheme
    Implements ICheckBoxTheme

    Private ReadOnly _text As CheckBoxTextTheme
    Private ReadOnly _selection As CheckBoxSelectionTheme

    ''' <summary>
    ''' Friend, so only code in this assembly can create the theme, and only from a recipe. The two
    ''' groups are read once here and never re-read, so later reads of Text and Selection return
    ''' these same instances.
    ''' </summary>
    Friend Sub New(recipe As CheckBoxThemeRecipe)
        If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
        _text = recipe.Text
        _selection = recipe.Selection
    End Sub

    Public ReadOnly Property Text As CheckBoxTextTheme Implements ICheckBoxTheme.Text
        Get
            Return _text
        End Get
    End Property

    Public ReadOnly Property Selection As CheckBoxSelectionTheme Implements ICheckBoxTheme.Selection
        Get
            Return _selection
        End Get
    End Property

End Class
End Namespace
