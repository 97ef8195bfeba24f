Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Theming

    ''' <summary>
    ''' Immutable view over a TabThemeRecipe.
    ''' </summary>
    Public NotInheritable Class TabTheme
        Implements ITabTheme

        ''' <summary>
        ''' The four parts are fixed in the constructor; being ReadOnly, they cannot be reassigned
        ''' afterwards.
        ''' </summary>
        Private ReadOnly _strip As TabStripTheme
        Private ReadOnly _item As TabItemTheme
        Private ReadOnly _nav As TabNavTheme
        Private ReadOnly _text As TabTextTheme

        ''' <summary>
        ''' TabThemeRecipe throws on any null part, so after this check Strip, Item, Nav and Text
        ''' are never Nothing.
        ''' </summary>
        Friend Sub New(recipe As TabThemeRecipe)
            ' A missing recipe fails here by parameter name instead of as a NullReferenceException
            ' on the reads below.
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

            ' Each part is read from the recipe once, so this theme keeps those values even if the
            ' recipe would later return others.
            _strip = recipe.Strip
            _item = recipe.Item
            _nav = recipe.Nav
            _text = recipe.Text
        End Sub

        ''' <summary>
        ''' Like the other three properties, this returns the field stored in New, so every read
        ''' through ITabTheme gives the same part.
        ''' </summary>
        Public ReadOnly Property Strip As TabStripTheme Implements ITabTheme.Strip
            Get
                Return _strip
            End Get
        End Property

        Public ReadOnly Property Item As TabItemTheme Implements ITabTheme.Item
            Get
                Return _item
            End Get
        End Property

        Public ReadOnly Property Nav As TabNavTheme Implements ITabTheme.Nav
            Get
                Return _nav
            End Get
        End Property

        Public ReadOnly Property Text As TabTextTheme Implements ITabTheme.Text
            Get
                Return _text
            End Get
        End Property
    End Class

End Namespace
