' Defines tile colors in three groups, text, surface and icon, each an immutable class set through
' its constructor. TileThemeRecipe bundles one of each and refuses Nothing for any group.
' TileTheme's Friend constructor then takes the three references from the recipe and exposes them
' through ITileTheme. Because the recipe's checks run first, a TileTheme built from a recipe
' always holds three non-null groups, while the colors inside the groups are never validated.
Option Strict On
Imports SkiaSharp

Namespace JalriRex.Theming
    ''' <summary>
    ''' Color sample for Title, Caption and fallback text.
    ''' </summary>
    Public NotInheritable Class TileTextTheme
        ''' <summary>
        ''' _Title and the other underscored names are the implicit backing fields that Visual Basic
        ''' creates for the read-only auto-properties below, so the values are fixed once the
        ''' constructor returns.
        ''' </summary>
        Public Sub New(title As SKColor, captionMuted As SKColor, fallbackMuted As SKColor)
            _Title = title
            _CaptionMuted = captionMuted
            _FallbackMuted = fallbackMuted
        End Sub

        Public ReadOnly Property Title As SKColor
        Public ReadOnly Property CaptionMuted As SKColor
        Public ReadOnly Property FallbackMuted As SKColor
    End Class

    ''' <summary>
    ''' Colors of the Tile surface and its outer and inner accents.
    ''' </summary>
    Public NotInheritable Class TileSurfaceTheme
        ''' <summary>
        ''' The seven colors are stored in the order given, with no check on any of them.
        ''' </summary>
        Public Sub New(baseTop As SKColor,
                       baseMid As SKColor,
                       baseBottom As SKColor,
                       borderHairline As SKColor,
                       borderInner As SKColor,
                       innerHighlight As SKColor,
                       innerShade As SKColor)
            _BaseTop = baseTop
            _BaseMid = baseMid
            _BaseBottom = baseBottom
            _BorderHairline = borderHairline
            _BorderInner = borderInner
            _InnerHighlight = innerHighlight
            _InnerShade = innerShade
        End Sub

        Public ReadOnly Property BaseTop As SKColor
        Public ReadOnly Property BaseMid As SKColor
        Public ReadOnly Property BaseBottom As SKColor
        Public ReadOnly Property BorderHairline As SKColor
        Public ReadOnly Property BorderInner As SKColor
        Public ReadOnly Property InnerHighlight As SKColor
        Public ReadOnly Property InnerShade As SKColor
    End Class

    ''' <summary>
    ''' Colors for tile Normal/Disabled state.
    ''' </summary>
    Public NotInheritable Class TileIconTheme
        ''' <summary>
        ''' The parameter names differ from the property names: normalCol sets Normal and
        ''' disabledCol sets Disabled.
        ''' </summary>
        Public Sub New(normalCol As SKColor, disabledCol As SKColor)
            _Normal = normalCol
            _Disabled = disabledCol
        End Sub

        Public ReadOnly Property Normal As SKColor
        Public ReadOnly Property Disabled As SKColor
    End Class

    ''' <summary>
    ''' Immutable visual recipe for Tile components.
    ''' </summary>
    Friend NotInheritable Class TileThemeRecipe
        Private ReadOnly _surface As TileSurfaceTheme
        Private ReadOnly _text As TileTextTheme
        Private ReadOnly _icon As TileIconTheme

        Public Sub New(surface As TileSurfaceTheme,
                       text As TileTextTheme,
                       icon As TileIconTheme)
            ' All three groups are checked before any field is assigned, so a Nothing argument
            ' never leaves a partly filled recipe.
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

        Public ReadOnly Property Surface As TileSurfaceTheme
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property Text As TileTextTheme
            Get
                Return _text
            End Get
        End Property

        Public ReadOnly Property Icon As TileIconTheme
            Get
                Return _icon
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Public, consumer-facing contract of the Tile theming component.
    ''' </summary>
    Public NotInheritable Class TileTheme
        Implements ITileTheme

        Private ReadOnly _surface As TileSurfaceTheme
        Private ReadOnly _text As TileTextTheme
        Private ReadOnly _icon As TileIconTheme

        ''' <summary>
        ''' The recipe's constructor already rejected null groups, so only the recipe itself needs
        ''' checking here; the three groups are shared references, not copies.
        ''' </summary>
        Friend Sub New(recipe As TileThemeRecipe)
            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            _surface = recipe.Surface
            _text = recipe.Text
            _icon = recipe.Icon
        End Sub

        Public ReadOnly Property Surface As TileSurfaceTheme Implements ITileTheme.Surface
            Get
                Return _surface
            End Get
        End Property

        Public ReadOnly Property Text As TileTextTheme Implements ITileTheme.Text
            Get
                Return _text
            End Get
        End Property

        Public ReadOnly Property Icon As TileIconTheme Implements ITileTheme.Icon
            Get
                Return _icon
            End Get
        End Property

    End Class
End Namespace
