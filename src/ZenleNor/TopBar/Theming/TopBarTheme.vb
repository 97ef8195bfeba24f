' Defines two immutable sets of eleven SkiaSharp colors for the top bar. TopBarThemeRecipe takes
' the colors positionally, and TopBarTheme copies them from a recipe at construction and exposes
' them through IMASTopBarTheme. SKColor is a value type, so the theme holds its own copies and is
' unaffected by what happens to the recipe later. All eleven constructor parameters share one
' type, so passing two colors in the wrong order compiles without error and only shows up on
' screen.
Imports System.ComponentModel
Imports SkiaSharp
Imports ZenleNor.TopBar.Theming

Namespace ZenleNor.TopBar.Theming
''' <summary>
''' Advanced browsability hides the type from default IntelliSense listings; it does not change
''' access.
''' </summary>
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class TopBarTheme
    Implements IMASTopBarTheme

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

    Friend Sub New(ByVal recipe As TopBarThemeRecipe)
        ' The theme requires a recipe; a null recipe throws ArgumentNullException rather than
        ' leaving every color at its default value.
        If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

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
    ''' Every interface property returns the value captured in the constructor; nothing is
    ''' recalculated or read from the recipe again.
    ''' </summary>
    Public ReadOnly Property BarBase As SKColor Implements IMASTopBarTheme.BarBase
        Get
            Return _barBase
        End Get
    End Property

    Public ReadOnly Property BarTopLift As SKColor Implements IMASTopBarTheme.BarTopLift
        Get
            Return _barTopLift
        End Get
    End Property

    Public ReadOnly Property BarBottomShade As SKColor Implements IMASTopBarTheme.BarBottomShade
        Get
            Return _barBottomShade
        End Get
    End Property

    Public ReadOnly Property BarSheen As SKColor Implements IMASTopBarTheme.BarSheen
        Get
            Return _barSheen
        End Get
    End Property

    Public ReadOnly Property OuterHairlineBase As SKColor Implements IMASTopBarTheme.OuterHairlineBase
        Get
            Return _outerHairlineBase
        End Get
    End Property

    Public ReadOnly Property InnerHighlightBase As SKColor Implements IMASTopBarTheme.InnerHighlightBase
        Get
            Return _innerHighlightBase
        End Get
    End Property

    Public ReadOnly Property InnerShadeBase As SKColor Implements IMASTopBarTheme.InnerShadeBase
        Get
            Return _innerShadeBase
        End Get
    End Property

    Public ReadOnly Property BottomSeparator As SKColor Implements IMASTopBarTheme.BottomSeparator
        Get
            Return _bottomSeparator
        End Get
    End Property

    Public ReadOnly Property ShadowBase As SKColor Implements IMASTopBarTheme.ShadowBase
        Get
            Return _shadowBase
        End Get
    End Property

    Public ReadOnly Property InnerShadowBase As SKColor Implements IMASTopBarTheme.InnerShadowBase
        Get
            Return _innerShadowBase
        End Get
    End Property

    Public ReadOnly Property TitleText As SKColor Implements IMASTopBarTheme.TitleText
        Get
            Return _titleText
        End Get
    End Property
End Class

''' <summary>
''' Carries the colors to TopBarTheme and does no validation, so any SKColor, including fully
''' transparent ones, passes through as given.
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
    ''' Parameter order is the only thing that ties each argument to its role; callers should pass
    ''' colors by name to avoid silent swaps.
    ''' </summary>
    Friend Sub New(
        ByVal barBase As SKColor,
        ByVal barTopLift As SKColor,
        ByVal barBottomShade As SKColor,
        ByVal barSheen As SKColor,
        ByVal outerHairlineBase As SKColor,
        ByVal innerHighlightBase As SKColor,
        ByVal innerShadeBase As SKColor,
        ByVal bottomSeparator As SKColor,
        ByVal shadowBase As SKColor,
        ByVal innerShadowBase As SKColor,
        ByVal titleText As SKColor)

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
    ''' Each property returns the color exactly as it was given to the constructor.
    ''' </summary>
    Friend ReadOnly Property BarBase As SKColor
        Get
            Return _barBase
        End Get
    End Property

    Friend ReadOnly Property BarTopLift As SKColor
        Get
            Return _barTopLift
        End Get
    End Property

    Friend ReadOnly Property BarBottomShade As SKColor
        Get
            Return _barBottomShade
        End Get
    End Property

    Friend ReadOnly Property BarSheen As SKColor
        Get
            Return _barSheen
        End Get
    End Property

    Friend ReadOnly Property OuterHairlineBase As SKColor
        Get
            Return _outerHairlineBase
        End Get
    End Property

    Friend ReadOnly Property InnerHighlightBase As SKColor
        Get
            Return _innerHighlightBase
        End Get
    End Property

    Friend ReadOnly Property InnerShadeBase As SKColor
        Get
            Return _innerShadeBase
        End Get
    End Property

    Friend ReadOnly Property BottomSeparator As SKColor
        Get
            Return _bottomSeparator
        End Get
    End Property

    Friend ReadOnly Property ShadowBase As SKColor
        Get
            Return _shadowBase
        End Get
    End Property

    Friend ReadOnly Property InnerShadowBase As SKColor
        Get
            Return _innerShadowBase
        End Get
    End Property

    Friend ReadOnly Property TitleText As SKColor
        Get
            Return _titleText
        End Get
    End Property
End Class
End Namespace
