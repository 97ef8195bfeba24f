' Holds tooltip bubble colors in two immutable groups. The surface group covers body, wash,
' borders, hairline, lift and arrow; the text group holds a single color. TooltipThemeRecipe
' refuses Nothing for either group. The public TooltipTheme can be created only inside the
' assembly, from such a recipe. It copies both references once and serves them through
' ITooltipTheme. Recipe and theme therefore share the same group instances, and no color can
' change after construction.
Imports SkiaSharp

Namespace JalriRex.Theming
''' <summary>
''' Internal recipe bundle for tooltip styling.
''' </summary>
Friend NotInheritable Class TooltipThemeRecipe

    Private ReadOnly _surface As TooltipSurfaceTheme
    Private ReadOnly _text As TooltipTextTheme

    Public Sub New(surface As TooltipSurfaceTheme, text As TooltipTextTheme)
        If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
        If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
        _surface = surface
        _text = text
    End Sub

    Public ReadOnly Property Surface As TooltipSurfaceTheme
        Get
            Return _surface
        End Get
    End Property

    Public ReadOnly Property Text As TooltipTextTheme
        Get
            Return _text
        End Get
    End Property

End Class

''' <summary>
''' Control-local surface tokens for tooltip bubbles.
''' </summary>
Public NotInheritable Class TooltipSurfaceTheme

    ''' <summary>
    ''' Eleven SKColor parameters are matched to properties by position, not by name. Any two
    ''' swapped arguments compile and show only as wrong colors on screen, so call sites must keep
    ''' this exact order.
    ''' </summary>
    Public Sub New(surfaceTop As SKColor, surfaceMid As SKColor, surfaceBot As SKColor, wash As SKColor, borderOuter As SKColor, borderInner As SKColor, hairline As SKColor, liftTop As SKColor, liftMid As SKColor, arrowFill As SKColor, arrowStroke As SKColor)
        Me.SurfaceTop = surfaceTop
        Me.SurfaceMid = surfaceMid
        Me.SurfaceBot = surfaceBot
        Me.Wash = wash
        Me.BorderOuter = borderOuter
        Me.BorderInner = borderInner
        Me.Hairline = hairline
        Me.LiftTop = liftTop
        Me.LiftMid = liftMid
        Me.ArrowFill = arrowFill
        Me.ArrowStroke = arrowStroke
    End Sub

    Public ReadOnly Property SurfaceTop As SKColor

    Public ReadOnly Property SurfaceMid As SKColor

    Public ReadOnly Property SurfaceBot As SKColor

    Public ReadOnly Property Wash As SKColor

    Public ReadOnly Property BorderOuter As SKColor

    Public ReadOnly Property BorderInner As SKColor

    Public ReadOnly Property Hairline As SKColor

    Public ReadOnly Property LiftTop As SKColor

    Public ReadOnly Property LiftMid As SKColor

    Public ReadOnly Property ArrowFill As SKColor

    Public ReadOnly Property ArrowStroke As SKColor

End Class

''' <summary>
''' Control-local text tokens for tooltip bubbles.
''' </summary>
Public NotInheritable Class TooltipTextTheme

    ''' <summary>
    ''' The parameter text differs from the property Text only in case, so Me is what makes this
    ''' line assign the property instead of the parameter.
    ''' </summary>
    Public Sub New(text As SKColor)
        Me.Text = text
    End Sub

    Public ReadOnly Property Text As SKColor

End Class

''' <summary>
''' Public stateful theme facade for tooltip styling.
''' </summary>
Public NotInheritable Class TooltipTheme
    Implements ITooltipTheme

    Private ReadOnly _surface As TooltipSurfaceTheme
    Private ReadOnly _text As TooltipTextTheme

    Friend Sub New(recipe As TooltipThemeRecipe)
        ' The recipe has already refused Nothing for its groups, so once this check passes the
        ' theme never holds a missing surface or text group.
        If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
        _surface = recipe.Surface
        _text = recipe.Text
    End Sub

    Public ReadOnly Property Surface As TooltipSurfaceTheme Implements ITooltipTheme.Surface

        Get
            Return _surface
        End Get

    End Property

    Public ReadOnly Property Text As TooltipTextTheme Implements ITooltipTheme.Text

        Get
            Return _text
        End Get

    End Property

End Class
End Namespace
