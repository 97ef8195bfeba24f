' Builds a tile theme from a TileThemeRecipe, taking its surface, text and icon themes and
' exposing them through the IMASTileTheme properties. TileThemeRecipe refuses Nothing for any of
' the three, and this constructor refuses a Nothing recipe, so every property of a built TileTheme
' returns a real object. The three part classes each hold a fixed set of SKColor values set only
' in their constructors. The theme shares those objects with the recipe by reference.
#Region "Imports"

Imports System.ComponentModel

#End Region

Namespace ZenleNor.Theming

#Region "Theme"

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class TileTheme
        Implements IMASTileTheme

#Region "Constructor"

        ''' <summary>
        ''' Only the recipe needs checking here. Its three members were already checked for Nothing
        ''' when the recipe was built, and its fields are ReadOnly, so they cannot have become
        ''' Nothing since.
        ''' </summary>
        Friend Sub New(ByVal recipe As TileThemeRecipe)

            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            ' Copies references, not colors: the part objects are shared with the recipe. None of
            ' them offers a way to change its colors after construction.
            _surface = recipe.Surface
            _text = recipe.Text
            _icon = recipe.Icon

        End Sub

#End Region

#Region "Backing Fields"

        ''' <summary>
        ''' ReadOnly, and non-Nothing for the theme's whole lifetime.
        ''' </summary>
        Private ReadOnly _surface As DRAVOLIOTileSurfaceTheme
        Private ReadOnly _text As DRAVOLIOTileTextTheme
        Private ReadOnly _icon As DRAVOLIOTileIconTheme

#End Region

#Region "Properties - Implementation"

        ''' <summary>
        ''' Returns the shared surface object itself rather than a copy.
        ''' </summary>
        Public ReadOnly Property Surface As DRAVOLIOTileSurfaceTheme Implements IMASTileTheme.Surface
            Get
                Return _surface
            End Get
        End Property

        ''' <summary>
        ''' Text and Icon return their shared objects in the same way as Surface.
        ''' </summary>
        Public ReadOnly Property Text As DRAVOLIOTileTextTheme Implements IMASTileTheme.Text
            Get
                Return _text
            End Get
        End Property

        Public ReadOnly Property Icon As DRAVOLIOTileIconTheme Implements IMASTileTheme.Icon
            Get
                Return _icon
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Seven surface colors, each set once in the constructor. The private fields have no setters
    ''' and no other writer, so an instance keeps its colors.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOTileSurfaceTheme
#Region "Constructor"
        ''' <summary>
        ''' All seven arguments are positional SKColor values. baseTop, baseMid and baseBottom must
        ''' be passed in that order, or the gradient colors swap silently.
        ''' </summary>
        Friend Sub New(ByVal baseTop As SkiaSharp.SKColor,
                       ByVal baseMid As SkiaSharp.SKColor,
                       ByVal baseBottom As SkiaSharp.SKColor,
                       ByVal borderHairline As SkiaSharp.SKColor,
                       ByVal borderInner As SkiaSharp.SKColor,
                       ByVal innerHighlight As SkiaSharp.SKColor,
                       ByVal innerShade As SkiaSharp.SKColor)
            _BaseTop = baseTop
            _BaseMid = baseMid
            _BaseBottom = baseBottom
            _BorderHairline = borderHairline
            _BorderInner = borderInner
            _InnerHighlight = innerHighlight
            _InnerShade = innerShade
        End Sub
#End Region

#Region "Backing Fields"

        ' Base gradient top color
        Private _BaseTop As SkiaSharp.SKColor
        ' Base gradient mid color
        Private _BaseMid As SkiaSharp.SKColor
        ' Base gradient bottom color
        Private _BaseBottom As SkiaSharp.SKColor
        ' Hairline border color
        Private _BorderHairline As SkiaSharp.SKColor
        ' Inner border color
        Private _BorderInner As SkiaSharp.SKColor
        ' Inner highlight glint color
        Private _InnerHighlight As SkiaSharp.SKColor
        ' Inner shade color
        Private _InnerShade As SkiaSharp.SKColor
#End Region

#Region "Properties - Public"
        Friend ReadOnly Property BaseTop As SkiaSharp.SKColor
            ' Return base gradient top color.
            Get
                Return _BaseTop
            End Get
        End Property

        Friend ReadOnly Property BaseMid As SkiaSharp.SKColor
            ' Return base gradient mid color.
            Get
                Return _BaseMid
            End Get
        End Property

        Friend ReadOnly Property BaseBottom As SkiaSharp.SKColor
            ' Return base gradient bottom color.
            Get
                Return _BaseBottom
            End Get
        End Property

        Friend ReadOnly Property BorderHairline As SkiaSharp.SKColor
            ' Return hairline border color.
            Get
                Return _BorderHairline
            End Get
        End Property

        Friend ReadOnly Property BorderInner As SkiaSharp.SKColor
            ' Return inner border color.
            Get
                Return _BorderInner
            End Get
        End Property

        Friend ReadOnly Property InnerHighlight As SkiaSharp.SKColor
            ' Return inner highlight glint color.
            Get
                Return _InnerHighlight
            End Get
        End Property

        Friend ReadOnly Property InnerShade As SkiaSharp.SKColor
            ' Return inner shade color.
            Get
                Return _InnerShade
            End Get
        End Property
#End Region
    End Class

    ''' <summary>
    ''' Three text colors, fixed at construction like the surface theme.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOTileTextTheme
#Region "Constructor"
        ''' <summary>
        ''' captionMuted and fallbackMuted share a type and sit side by side, so a transposed pair
        ''' compiles without warning.
        ''' </summary>
        Friend Sub New(ByVal title As SkiaSharp.SKColor,
                       ByVal captionMuted As SkiaSharp.SKColor,
                       ByVal fallbackMuted As SkiaSharp.SKColor)
            _Title = title
            _CaptionMuted = captionMuted
            _FallbackMuted = fallbackMuted

        End Sub
#End Region

#Region "Backing Fields"
        Private _Title As SkiaSharp.SKColor
        Private _CaptionMuted As SkiaSharp.SKColor
        Private _FallbackMuted As SkiaSharp.SKColor
#End Region

#Region "Properties - Public"
        Friend ReadOnly Property Title As SkiaSharp.SKColor
            Get
                Return _Title
            End Get
        End Property

        Friend ReadOnly Property CaptionMuted As SkiaSharp.SKColor
            Get
                Return _CaptionMuted
            End Get
        End Property

        Friend ReadOnly Property FallbackMuted As SkiaSharp.SKColor
            Get
                Return _FallbackMuted
            End Get
        End Property
#End Region
    End Class

    ''' <summary>
    ''' Two icon colors, normal and disabled. The constructor parameters carry a Col suffix that the
    ''' properties drop.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOTileIconTheme
#Region "Constructor"
        ''' <summary>
        ''' Both arguments are SKColor values, so they are copied in and cannot be Nothing. Their
        ''' order decides which becomes Normal and which Disabled.
        ''' </summary>
        Friend Sub New(ByVal normalCol As SkiaSharp.SKColor,
                       ByVal disabledCol As SkiaSharp.SKColor)
            _Normal = normalCol
            _Disabled = disabledCol
        End Sub
#End Region

#Region "Backing Fields"
        Private _Normal As SkiaSharp.SKColor
        Private _Disabled As SkiaSharp.SKColor
#End Region

#Region "Properties - Public"
        Friend ReadOnly Property Normal As SkiaSharp.SKColor
            Get
                ' Return normal icon color.
                Return _Normal
            End Get
        End Property

        Friend ReadOnly Property Disabled As SkiaSharp.SKColor
            Get
                ' Return disabled icon color.
                Return _Disabled
            End Get
        End Property
#End Region
    End Class

#End Region

End Namespace
