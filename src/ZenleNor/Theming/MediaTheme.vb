' Assembles a media theme from a MediaThemeRecipe. The constructor copies four region themes, one
' control theme and one text theme out of the recipe and exposes them through the IMASMediaTheme
' properties. The region, control and text themes are classes whose colors are written only in
' their constructors and have no setters, so they are fixed once made. Because they are classes,
' the theme and the recipe hold references to the same objects rather than copies. Neither this
' constructor nor MediaThemeRecipe checks the six parts for Nothing, so a property returns Nothing
' whenever the recipe held Nothing.
#Region "Imports"

Imports System.ComponentModel
Imports SkiaSharp

#End Region

Namespace ZenleNor.Theming

#Region "Theme"

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class MediaTheme
        Implements IMASMediaTheme

#Region "Constructor"

        ''' <summary>
        ''' Only the recipe itself is checked. Its six members are read once here, and the theme
        ''' keeps those references, not the recipe.
        ''' </summary>
        Friend Sub New(ByVal recipe As MediaThemeRecipe)

            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            ' The four region properties share one type, so only their names keep them apart. A
            ' region placed in the wrong recipe slot would compile and pass through here
            ' unnoticed.
            _shell = recipe.Shell
            _toolbar = recipe.Toolbar
            _stage = recipe.Stage
            _footer = recipe.Footer
            _control = recipe.Control
            _text = recipe.Text

        End Sub

#End Region

#Region "Backing Fields"

        ''' <summary>
        ''' ReadOnly, so each reference is fixed for the theme's lifetime. The objects they point to
        ''' are shared with the recipe.
        ''' </summary>
        Private ReadOnly _shell As DRAVOLIOMediaRegionTheme
        Private ReadOnly _toolbar As DRAVOLIOMediaRegionTheme
        Private ReadOnly _stage As DRAVOLIOMediaRegionTheme
        Private ReadOnly _footer As DRAVOLIOMediaRegionTheme
        Private ReadOnly _control As DRAVOLIOMediaControlTheme
        Private ReadOnly _text As DRAVOLIOMediaTextTheme

#End Region

#Region "Properties - Implementation"

        ''' <summary>
        ''' Each implementation property returns the stored reference itself, so callers receive the
        ''' same object the recipe was built with.
        ''' </summary>
        Public ReadOnly Property Shell As DRAVOLIOMediaRegionTheme Implements IMASMediaTheme.Shell
            Get
                Return _shell
            End Get
        End Property

        Public ReadOnly Property Toolbar As DRAVOLIOMediaRegionTheme Implements IMASMediaTheme.Toolbar
            Get
                Return _toolbar
            End Get
        End Property

        Public ReadOnly Property Stage As DRAVOLIOMediaRegionTheme Implements IMASMediaTheme.Stage
            Get
                Return _stage
            End Get
        End Property

        Public ReadOnly Property Footer As DRAVOLIOMediaRegionTheme Implements IMASMediaTheme.Footer
            Get
                Return _footer
            End Get
        End Property

        ''' <summary>
        ''' Control and Text use their own classes rather than DRAVOLIOMediaRegionTheme, so each
        ''' carries a different set of colors from the four regions.
        ''' </summary>
        Public ReadOnly Property Control As DRAVOLIOMediaControlTheme Implements IMASMediaTheme.Control
            Get
                Return _control
            End Get
        End Property

        Public ReadOnly Property Text As DRAVOLIOMediaTextTheme Implements IMASMediaTheme.Text
            Get
                Return _text
            End Get
        End Property

#End Region

    End Class

#End Region

#Region "Region Theme"

    ''' <summary>
    ''' Holds the eight colors for one media region. SKColor is a value type, so each color is
    ''' stored by value and can never be Nothing.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOMediaRegionTheme

#Region "Constructor"
        ''' <summary>
        ''' All eight arguments are SKColor, so only their position tells them apart. Passing sheen
        ''' where shadow is expected compiles without complaint.
        ''' </summary>
        Friend Sub New(ByVal surfaceTop As SKColor,
                       ByVal surfaceMid As SKColor,
                       ByVal surfaceBottom As SKColor,
                       ByVal borderOuter As SKColor,
                       ByVal borderInner As SKColor,
                       ByVal sheen As SKColor,
                       ByVal shadow As SKColor,
                       ByVal accent As SKColor)

            _SurfaceTop = surfaceTop
            _SurfaceMid = surfaceMid
            _SurfaceBottom = surfaceBottom
            _BorderOuter = borderOuter
            _BorderInner = borderInner
            _Sheen = sheen
            _Shadow = shadow
            _Accent = accent
        End Sub
#End Region

#Region "Backing Fields"
        ''' <summary>
        ''' These fields are not declared ReadOnly, but they are written only in the constructor and
        ''' exposed without setters, so the colors stay as constructed.
        ''' </summary>
        Private _SurfaceTop As SKColor
        Private _SurfaceMid As SKColor
        Private _SurfaceBottom As SKColor
        Private _BorderOuter As SKColor
        Private _BorderInner As SKColor
        Private _Sheen As SKColor
        Private _Shadow As SKColor
        Private _Accent As SKColor
#End Region

#Region "Properties - Public"
        Friend ReadOnly Property SurfaceTop As SKColor
            Get
                Return _SurfaceTop
            End Get
        End Property

        Friend ReadOnly Property SurfaceMid As SKColor
            Get
                Return _SurfaceMid
            End Get
        End Property

        Friend ReadOnly Property SurfaceBottom As SKColor
            Get
                ' Return bottom color
                Return _SurfaceBottom
            End Get
        End Property

        Friend ReadOnly Property BorderOuter As SKColor
            Get
                ' Return border outer color
                Return _BorderOuter
            End Get
        End Property

        Friend ReadOnly Property BorderInner As SKColor
            Get
                ' Return border inner color
                Return _BorderInner
            End Get
        End Property

        Friend ReadOnly Property Sheen As SKColor
            Get
                ' Return sheen color
                Return _Sheen
            End Get
        End Property

        Friend ReadOnly Property Shadow As SKColor
            Get
                ' Return shadow color
                Return _Shadow
            End Get
        End Property

        Friend ReadOnly Property Accent As SKColor
            Get
                ' Return accent color
                Return _Accent
            End Get
        End Property
#End Region

    End Class

#End Region

#Region "Control Theme"

    ''' <summary>
    ''' Five colors for media controls. As in the region theme, every field is set once in the
    ''' constructor and exposed read-only.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOMediaControlTheme
#Region "Constructor"
        ''' <summary>
        ''' Five SKColor arguments in a fixed order. Because the types match, fill and fillSelected,
        ''' or icon and iconMuted, are easy to transpose.
        ''' </summary>
        Friend Sub New(ByVal fill As SKColor,
                       ByVal fillSelected As SKColor,
                       ByVal border As SKColor,
                       ByVal icon As SKColor,
                       ByVal iconMuted As SKColor)

            _Fill = fill
            _FillSelected = fillSelected
            _Border = border
            _Icon = icon
            _IconMuted = iconMuted

        End Sub
#End Region

#Region "Backing Fields"
        Private _Fill As SKColor
        Private _FillSelected As SKColor
        Private _Border As SKColor
        Private _Icon As SKColor
        Private _IconMuted As SKColor
#End Region

#Region "Properties - Public"
        Friend ReadOnly Property Fill As SKColor
            Get
                ' Return control fill color
                Return _Fill
            End Get
        End Property

        Friend ReadOnly Property FillSelected As SKColor
            Get
                ' Return selected fill color
                Return _FillSelected
            End Get
        End Property

        Friend ReadOnly Property Border As SKColor
            Get
                ' Return control border color
                Return _Border
            End Get
        End Property

        Friend ReadOnly Property Icon As SKColor
            Get
                ' Return icon color
                Return _Icon
            End Get
        End Property

        Friend ReadOnly Property IconMuted As SKColor
            Get
                ' Return muted icon color
                Return _IconMuted
            End Get
        End Property
#End Region

    End Class

#End Region

#Region "Text Theme"

    ''' <summary>
    ''' Four text colors, fixed at construction and returned unchanged by the properties below.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOMediaTextTheme

#Region "Constructor"

        ''' <summary>
        ''' The four SKColor arguments are positional, so swapping muted and disabled compiles
        ''' silently.
        ''' </summary>
        Friend Sub New(ByVal primary As SKColor,
                       ByVal secondary As SKColor,
                       ByVal muted As SKColor,
                       ByVal disabled As SKColor)

            _Primary = primary
            _Secondary = secondary
            _Muted = muted
            _Disabled = disabled

        End Sub

#End Region

#Region "Backing Fields"

        Private _Primary As SKColor
        Private _Secondary As SKColor
        Private _Muted As SKColor
        Private _Disabled As SKColor

#End Region

#Region "Properties - Public"

        Friend ReadOnly Property Primary As SKColor
            Get
                ' Return primary text color
                Return _Primary
            End Get
        End Property

        Friend ReadOnly Property Secondary As SKColor
            Get
                ' Return secondary text color
                Return _Secondary
            End Get
        End Property

        Friend ReadOnly Property Muted As SKColor
            Get
                ' Return muted text color
                Return _Muted
            End Get
        End Property

        Friend ReadOnly Property Disabled As SKColor
            Get
                ' Return disabled text color
                Return _Disabled
            End Get
        End Property

#End Region

    End Class

#End Region

End Namespace
