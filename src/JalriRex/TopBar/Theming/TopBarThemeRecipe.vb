' Holds the top bar's eleven theme colors in two immutable classes. TopBarThemeRecipe takes them
' as constructor arguments, and TopBarTheme copies them out of a recipe to serve them through
' ITopBarTheme. Neither class derives, blends or validates a color. Because SKColor is a value
' type, a built theme keeps its own copies and no longer depends on the recipe.
Imports SkiaSharp

Namespace JalriRex.TopBar.Theming

    ''' <summary>
    ''' Public so consumers can read it through ITopBarTheme, but its only constructor is Friend, so
    ''' code outside this assembly cannot create one.
    ''' </summary>
    Public NotInheritable Class TopBarTheme
        Implements ITopBarTheme

        ''' <summary>
        ''' One ReadOnly field per exposed color, each assigned once in the constructor. There are
        ''' no setters, so a theme never changes after creation.
        ''' </summary>
        Private ReadOnly _barBase As SKColor
        Private ReadOnly _barTopLift As SKColor
        Private ReadOnly _barBottomShade As SKColor
        Private ReadOnly _barSheen As SKColor
        Private ReadOnly _outerHairlineBase As SKColor
        Private ReadOnly _innerHighlightBase As SKColor
        Private ReadOnly _innerShadeBase As SKColor
        Private ReadOnly _bottomSeparator As SKColor
        Private ReadOnly _shadowBase As SKColor
        Private ReadOnly _innerShadowBase As SKColor
        Private ReadOnly _titleText As SKColor

        ' ============================================================
        ' Internal production path:
        '   TopBarThemeMapper -> TopBarThemeRecipe -> TopBarTheme
        ' Consumers read the immutable colors exposed below.
        ' ============================================================
        Friend Sub New(recipe As TopBarThemeRecipe)
            ' A missing recipe fails with ArgumentNullException before any field is assigned.
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

            ' Copies follow the same bar, edge and shadow/title groups as the recipe's constructor
            ' parameters. Adding a color means adding it to the recipe, here and to a property
            ' below, and to ITopBarTheme if it is to be exposed.
            _barBase = recipe.BarBase
            _barTopLift = recipe.BarTopLift
            _barBottomShade = recipe.BarBottomShade
            _barSheen = recipe.BarSheen

            _outerHairlineBase = recipe.OuterHairlineBase
            _innerHighlightBase = recipe.InnerHighlightBase
            _innerShadeBase = recipe.InnerShadeBase
            _bottomSeparator = recipe.BottomSeparator

            _shadowBase = recipe.ShadowBase
            _innerShadowBase = recipe.InnerShadowBase
            _titleText = recipe.TitleText
        End Sub

        ''' <summary>
        ''' Each property returns its stored field and implements the ITopBarTheme member of the
        ''' same name.
        ''' </summary>
        Public ReadOnly Property BarBase As SKColor Implements ITopBarTheme.BarBase
            Get
                Return _barBase
            End Get
        End Property

        Public ReadOnly Property BarTopLift As SKColor Implements ITopBarTheme.BarTopLift
            Get
                Return _barTopLift
            End Get
        End Property

        Public ReadOnly Property BarBottomShade As SKColor Implements ITopBarTheme.BarBottomShade
            Get
                Return _barBottomShade
            End Get
        End Property

        Public ReadOnly Property BarSheen As SKColor Implements ITopBarTheme.BarSheen
            Get
                Return _barSheen
            End Get
        End Property

        Public ReadOnly Property OuterHairlineBase As SKColor Implements ITopBarTheme.OuterHairlineBase
            Get
                Return _outerHairlineBase
            End Get
        End Property

        Public ReadOnly Property InnerHighlightBase As SKColor Implements ITopBarTheme.InnerHighlightBase
            Get
                Return _innerHighlightBase
            End Get
        End Property

        Public ReadOnly Property InnerShadeBase As SKColor Implements ITopBarTheme.InnerShadeBase
            Get
                Return _innerShadeBase
            End Get
        End Property

        Public ReadOnly Property BottomSeparator As SKColor Implements ITopBarTheme.BottomSeparator
            Get
                Return _bottomSeparator
            End Get
        End Property

        ''' <summary>
        ''' ShadowBase, InnerShadowBase and TitleText form the last group of three colors.
        ''' </summary>
        Public ReadOnly Property ShadowBase As SKColor Implements ITopBarTheme.ShadowBase
            Get
                Return _shadowBase
            End Get
        End Property

        Public ReadOnly Property InnerShadowBase As SKColor Implements ITopBarTheme.InnerShadowBase
            Get
                Return _innerShadowBase
            End Get
        End Property

        Public ReadOnly Property TitleText As SKColor Implements ITopBarTheme.TitleText
            Get
                Return _titleText
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Friend value holder for the same eleven colors, filled only through its constructor.
    ''' </summary>
    Friend NotInheritable Class TopBarThemeRecipe
        Private ReadOnly _barBase As SKColor
        Private ReadOnly _barTopLift As SKColor
        Private ReadOnly _barBottomShade As SKColor
        Private ReadOnly _barSheen As SKColor

        Private ReadOnly _outerHairlineBase As SKColor
        Private ReadOnly _innerHighlightBase As SKColor
        Private ReadOnly _innerShadeBase As SKColor
        Private ReadOnly _bottomSeparator As SKColor

        Private ReadOnly _shadowBase As SKColor
        Private ReadOnly _innerShadowBase As SKColor
        Private ReadOnly _titleText As SKColor

        ''' <summary>
        ''' Takes all eleven colors positionally, and all share the SKColor type, so swapping two
        ''' arguments still compiles; named arguments keep call sites in order. No color is checked
        ''' or adjusted.
        ''' </summary>
        Public Sub New(
            barBase As SKColor,
            barTopLift As SKColor,
            barBottomShade As SKColor,
            barSheen As SKColor,
            outerHairlineBase As SKColor,
            innerHighlightBase As SKColor,
            innerShadeBase As SKColor,
            bottomSeparator As SKColor,
            shadowBase As SKColor,
            innerShadowBase As SKColor,
            titleText As SKColor)

            ' Stored exactly as passed, so any color, including a fully transparent one, reaches
            ' the theme unchanged.
            _barBase = barBase
            _barTopLift = barTopLift
            _barBottomShade = barBottomShade
            _barSheen = barSheen

            _outerHairlineBase = outerHairlineBase
            _innerHighlightBase = innerHighlightBase
            _innerShadeBase = innerShadeBase
            _bottomSeparator = bottomSeparator

            _shadowBase = shadowBase
            _innerShadowBase = innerShadowBase
            _titleText = titleText
        End Sub

        ''' <summary>
        ''' Read-only accessors that the TopBarTheme constructor copies from; none computes
        ''' anything.
        ''' </summary>
        Public ReadOnly Property BarBase As SKColor
            Get
                Return _barBase
            End Get
        End Property

        Public ReadOnly Property BarTopLift As SKColor
            Get
                Return _barTopLift
            End Get
        End Property

        Public ReadOnly Property BarBottomShade As SKColor
            Get
                Return _barBottomShade
            End Get
        End Property

        Public ReadOnly Property BarSheen As SKColor
            Get
                Return _barSheen
            End Get
        End Property

        Public ReadOnly Property OuterHairlineBase As SKColor
            Get
                Return _outerHairlineBase
            End Get
        End Property

        Public ReadOnly Property InnerHighlightBase As SKColor
            Get
                Return _innerHighlightBase
            End Get
        End Property

        Public ReadOnly Property InnerShadeBase As SKColor
            Get
                Return _innerShadeBase
            End Get
        End Property

        Public ReadOnly Property BottomSeparator As SKColor
            Get
                Return _bottomSeparator
            End Get
        End Property

        Public ReadOnly Property ShadowBase As SKColor
            Get
                Return _shadowBase
            End Get
        End Property

        Public ReadOnly Property InnerShadowBase As SKColor
            Get
                Return _innerShadowBase

            End Get
        End Property

        ''' <summary>
        ''' Last of the eleven colors, copied into TopBarTheme._titleText.
        ''' </summary>
        Public ReadOnly Property TitleText As SKColor
            Get
                Return _titleText
            End Get
        End Property
    End Class

End Namespace
