' Gathers the surface, text and icon themes that TileTheme reads from, refusing Nothing for any of
' them so that every recipe is complete.
#Region "Imports"

Imports SkiaSharp

#End Region

Namespace ZenleNor.Theming

#Region "Recipe"

    ''' <summary>
    ''' Internal recipe for constructing a themed tile visual set.
    ''' </summary>
    Friend NotInheritable Class TileThemeRecipe

#Region "Constructor"

        Friend Sub New(ByVal surface As DRAVOLIOTileSurfaceTheme,
                       ByVal text As DRAVOLIOTileTextTheme,
                       ByVal icon As DRAVOLIOTileIconTheme)

            ' Each argument is checked in turn before any field is set. When several are missing,
            ' the exception names the first one in the order surface, text, icon.
            If surface Is Nothing Then
                Throw New ArgumentNullException(NameOf(surface))
            End If
            If text Is Nothing Then
                Throw New ArgumentNullException(NameOf(text))
            End If
            If icon Is Nothing Then
                Throw New ArgumentNullException(NameOf(icon))
            End If

            _surface = surface
            _text = text
            _icon = icon

        End Sub

#End Region

#Region "Backing Fields"

        ''' <summary>
        ''' ReadOnly and set only after all three checks pass, so each property returns a
        ''' non-Nothing object for the recipe's lifetime.
        ''' </summary>
        Private ReadOnly _surface As DRAVOLIOTileSurfaceTheme
        Private ReadOnly _text As DRAVOLIOTileTextTheme
        Private ReadOnly _icon As DRAVOLIOTileIconTheme

#End Region

#Region "Properties - Public"

        Friend ReadOnly Property Surface As DRAVOLIOTileSurfaceTheme
            Get
                Return _surface
            End Get
        End Property

        Friend ReadOnly Property Text As DRAVOLIOTileTextTheme
            Get
                Return _text
            End Get
        End Property

        Friend ReadOnly Property Icon As DRAVOLIOTileIconTheme
            Get
                Return _icon
            End Get
        End Property

#End Region

    End Class

#End Region

End Namespace
