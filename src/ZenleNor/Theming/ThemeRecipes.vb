' Defines three small holder classes that bundle the sub-themes needed by a menu, a toggle switch
' and an input control, so each bundle can be built in one place and passed on as a single object.
' Each recipe takes its parts in its constructor, keeps them in ReadOnly fields and exposes them
' through getter-only properties, so a recipe never changes after construction. MenuTheme,
' ToggleSwitchTheme and DRAVOLIOInputTheme each take the matching recipe and copy these parts out
' of it. Option Infer Off requires every local in this file to declare its type explicitly.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace ZenleNor.Theming
    ''' <summary>
    ''' Groups the menu surface, item surface and item text themes. All three are structures, so the
    ''' recipe stores its own copies and none of these fields can be Nothing.
    ''' </summary>
    Friend NotInheritable Class MenuThemeRecipe
        Private ReadOnly _surface As DRAVOLIOMenuSurfaceTheme
        Private ReadOnly _itemSurface As DRAVOLIOMenuItemSurfaceTheme
        Private ReadOnly _itemText As DRAVOLIOMenuItemTextTheme

        Friend Sub New(surface As DRAVOLIOMenuSurfaceTheme, itemSurface As DRAVOLIOMenuItemSurfaceTheme, itemText As DRAVOLIOMenuItemTextTheme)
            _surface = surface
            _itemSurface = itemSurface
            _itemText = itemText
        End Sub

        Friend ReadOnly Property Surface As DRAVOLIOMenuSurfaceTheme
            Get
                Return _surface
            End Get
        End Property

        Friend ReadOnly Property ItemSurface As DRAVOLIOMenuItemSurfaceTheme
            Get
                Return _itemSurface
            End Get
        End Property

        Friend ReadOnly Property ItemText As DRAVOLIOMenuItemTextTheme
            Get
                Return _itemText
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Groups the track, thumb and text themes for a toggle switch. Unlike the structure-based menu
    ''' parts, these are classes, so the recipe holds references to the caller's instances rather
    ''' than copies.
    ''' </summary>
    Friend NotInheritable Class ToggleSwitchThemeRecipe
        Private ReadOnly _track As DRAVOLIOToggleSwitchTrackTheme
        Private ReadOnly _thumb As DRAVOLIOToggleSwitchThumbTheme
        Private ReadOnly _text As DRAVOLIOToggleSwitchTextTheme

        ''' <summary>
        ''' Each argument is checked before any field is assigned. A constructed recipe therefore
        ''' always has all three parts, and the exception names the first argument that was Nothing.
        ''' </summary>
        Friend Sub New(track As DRAVOLIOToggleSwitchTrackTheme, thumb As DRAVOLIOToggleSwitchThumbTheme, text As DRAVOLIOToggleSwitchTextTheme)
            If track Is Nothing Then
                Throw New ArgumentNullException(NameOf(track))
            End If

            If thumb Is Nothing Then
                Throw New ArgumentNullException(NameOf(thumb))
            End If

            If text Is Nothing Then
                Throw New ArgumentNullException(NameOf(text))
            End If

            _track = track
            _thumb = thumb
            _text = text
        End Sub

        Friend ReadOnly Property Track As DRAVOLIOToggleSwitchTrackTheme
            Get
                Return _track
            End Get
        End Property

        Friend ReadOnly Property Thumb As DRAVOLIOToggleSwitchThumbTheme
            Get
                Return _thumb
            End Get
        End Property

        Friend ReadOnly Property Text As DRAVOLIOToggleSwitchTextTheme
            Get
                Return _text
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Groups seven input-control sub-themes in the order surface, border, text, states, search,
    ''' password and numeric. The constructor takes them by position in that same order.
    ''' </summary>
    Friend NotInheritable Class InputThemeRecipe
        Private ReadOnly _surface As DRAVOLIOInputSurfaceTheme
        Private ReadOnly _border As DRAVOLIOInputBorderTheme
        Private ReadOnly _text As DRAVOLIOInputTextTheme
        Private ReadOnly _states As DRAVOLIOInputStateTheme
        Private ReadOnly _search As DRAVOLIOInputSearchTheme
        Private ReadOnly _password As DRAVOLIOInputPasswordTheme
        Private ReadOnly _numeric As DRAVOLIOInputNumericTheme

        Friend Sub New(surface As DRAVOLIOInputSurfaceTheme, border As DRAVOLIOInputBorderTheme, text As DRAVOLIOInputTextTheme, states As DRAVOLIOInputStateTheme, search As DRAVOLIOInputSearchTheme, password As DRAVOLIOInputPasswordTheme, numeric As DRAVOLIOInputNumericTheme)
            _surface = surface
            _border = border
            _text = text
            _states = states
            _search = search
            _password = password
            _numeric = numeric
        End Sub

        Friend ReadOnly Property Surface As DRAVOLIOInputSurfaceTheme
            Get
                Return _surface
            End Get
        End Property

        Friend ReadOnly Property Border As DRAVOLIOInputBorderTheme
            Get
                Return _border
            End Get
        End Property

        Friend ReadOnly Property Text As DRAVOLIOInputTextTheme
            Get
                Return _text
            End Get
        End Property

        Friend ReadOnly Property States As DRAVOLIOInputStateTheme
            Get
                Return _states
            End Get
        End Property

        Friend ReadOnly Property Search As DRAVOLIOInputSearchTheme
            Get
                Return _search
            End Get
        End Property

        Friend ReadOnly Property Password As DRAVOLIOInputPasswordTheme
            Get
                Return _password
            End Get
        End Property

        Friend ReadOnly Property Numeric As DRAVOLIOInputNumericTheme
            Get
                Return _numeric
            End Get
        End Property
    End Class
End Namespace
