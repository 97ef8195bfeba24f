' Builds the runtime theme objects for menus, toggle switches and input controls from their
' recipes. Each class rejects a Nothing recipe, copies every part of the recipe into its own
' ReadOnly fields during construction, and then serves those parts through properties that
' implement the matching IMAS interface. Because the copy happens once, a theme does not depend on
' its recipe after the constructor returns. The EditorBrowsable Advanced attribute keeps these
' types out of default IntelliSense listings.
Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class MenuTheme
        Implements IMASMenuTheme

        Private ReadOnly _surface As DRAVOLIOMenuSurfaceTheme
        Private ReadOnly _itemSurface As DRAVOLIOMenuItemSurfaceTheme
        Private ReadOnly _itemText As DRAVOLIOMenuItemTextTheme

        ''' <summary>
        ''' Each recipe getter is read once here. The menu parts are structures, so this theme keeps
        ''' independent copies of them.
        ''' </summary>
        Friend Sub New(recipe As MenuThemeRecipe)
            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            _surface = recipe.Surface
            _itemSurface = recipe.ItemSurface
            _itemText = recipe.ItemText
        End Sub

        ''' <summary>
        ''' The surface theme is a structure, so each read of this property returns a copy.
        ''' </summary>
        Public ReadOnly Property Surface As DRAVOLIOMenuSurfaceTheme Implements IMASMenuTheme.Surface
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property ItemSurface As DRAVOLIOMenuItemSurfaceTheme Implements IMASMenuTheme.ItemSurface
            Get
                Return _itemSurface
            End Get
        End Property

        Public ReadOnly Property ItemText As DRAVOLIOMenuItemTextTheme Implements IMASMenuTheme.ItemText
            Get
                Return _itemText
            End Get
        End Property
    End Class

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ToggleSwitchTheme
        Implements IMASToggleSwitchTheme

        Private ReadOnly _track As DRAVOLIOToggleSwitchTrackTheme
        Private ReadOnly _thumb As DRAVOLIOToggleSwitchThumbTheme
        Private ReadOnly _text As DRAVOLIOToggleSwitchTextTheme

        ''' <summary>
        ''' ToggleSwitchThemeRecipe already refuses Nothing parts, so a theme built from it always
        ''' has a track, thumb and text. These three are class instances shared with the recipe, and
        ''' their properties are read-only, so neither side can change them.
        ''' </summary>
        Friend Sub New(recipe As ToggleSwitchThemeRecipe)
            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            _track = recipe.Track
            _thumb = recipe.Thumb
            _text = recipe.Text
        End Sub

        Public ReadOnly Property Track As DRAVOLIOToggleSwitchTrackTheme Implements IMASToggleSwitchTheme.Track
            Get
                Return _track
            End Get
        End Property

        Public ReadOnly Property Thumb As DRAVOLIOToggleSwitchThumbTheme Implements IMASToggleSwitchTheme.Thumb
            Get
                Return _thumb
            End Get
        End Property

        Public ReadOnly Property Text As DRAVOLIOToggleSwitchTextTheme Implements IMASToggleSwitchTheme.Text
            Get
                Return _text
            End Get
        End Property
    End Class

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOInputTheme
        Implements IMASInputTheme

        Private ReadOnly _surface As DRAVOLIOInputSurfaceTheme
        Private ReadOnly _border As DRAVOLIOInputBorderTheme
        Private ReadOnly _text As DRAVOLIOInputTextTheme
        Private ReadOnly _states As DRAVOLIOInputStateTheme
        Private ReadOnly _search As DRAVOLIOInputSearchTheme
        Private ReadOnly _password As DRAVOLIOInputPasswordTheme
        Private ReadOnly _numeric As DRAVOLIOInputNumericTheme

        ''' <summary>
        ''' All seven parts are taken from the recipe in the same order its constructor stores them.
        ''' They pass through unchanged, with no check beyond the recipe itself being non-Nothing.
        ''' </summary>
        Friend Sub New(recipe As InputThemeRecipe)
            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            _surface = recipe.Surface
            _border = recipe.Border
            _text = recipe.Text
            _states = recipe.States
            _search = recipe.Search
            _password = recipe.Password
            _numeric = recipe.Numeric
        End Sub

        Public ReadOnly Property Surface As DRAVOLIOInputSurfaceTheme Implements IMASInputTheme.Surface
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property Border As DRAVOLIOInputBorderTheme Implements IMASInputTheme.Border
            Get
                Return _border
            End Get
        End Property

        Public ReadOnly Property Text As DRAVOLIOInputTextTheme Implements IMASInputTheme.Text
            Get
                Return _text
            End Get
        End Property

        Public ReadOnly Property States As DRAVOLIOInputStateTheme Implements IMASInputTheme.States
            Get
                Return _states
            End Get
        End Property

        ''' <summary>
        ''' The square brackets only escape the identifier; the property is still named Search and
        ''' maps to IMASInputTheme.Search.
        ''' </summary>
        Public ReadOnly Property [Search] As DRAVOLIOInputSearchTheme Implements IMASInputTheme.Search
            Get
                Return _search
            End Get
        End Property

        Public ReadOnly Property Password As DRAVOLIOInputPasswordTheme Implements IMASInputTheme.Password
            Get
                Return _password
            End Get
        End Property

        Public ReadOnly Property Numeric As DRAVOLIOInputNumericTheme Implements IMASInputTheme.Numeric
            Get
                Return _numeric
            End Get
        End Property
    End Class
End Namespace
