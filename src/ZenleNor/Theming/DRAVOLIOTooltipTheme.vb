' Describes a tooltip as immutable classes: eleven surface colors for the body, wash, borders,
' hairline, lift and arrow, plus one text color. TooltipThemeRecipe pairs the two. TooltipTheme
' copies both references from the recipe at construction and serves them through IMASTooltipTheme,
' so the recipe and the theme share the same objects.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Theming
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOTooltipSurfaceTheme
    ''' <summary>
    ''' All eleven parameters are SKColor, so a positional swap compiles silently. The body has
    ''' three colors (SurfaceTop, SurfaceMid, SurfaceBot), while the lift has only LiftTop and
    ''' LiftMid.
    ''' </summary>
    Friend Sub New(surfaceTop As SkiaSharp.SKColor,
                   surfaceMid As SkiaSharp.SKColor,
                   surfaceBot As SkiaSharp.SKColor,
                   wash As SkiaSharp.SKColor,
                   borderOuter As SkiaSharp.SKColor,
                   borderInner As SkiaSharp.SKColor,
                   hairline As SkiaSharp.SKColor,
                   liftTop As SkiaSharp.SKColor,
                   liftMid As SkiaSharp.SKColor,
                   arrowFill As SkiaSharp.SKColor,
                   arrowStroke As SkiaSharp.SKColor)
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

    ''' <summary>
    ''' Get-only auto-properties can be set only in the constructor, so the colors never change
    ''' afterwards.
    ''' </summary>
    Friend ReadOnly Property SurfaceTop As SkiaSharp.SKColor
    Friend ReadOnly Property SurfaceMid As SkiaSharp.SKColor
    Friend ReadOnly Property SurfaceBot As SkiaSharp.SKColor
    Friend ReadOnly Property Wash As SkiaSharp.SKColor
    Friend ReadOnly Property BorderOuter As SkiaSharp.SKColor
    Friend ReadOnly Property BorderInner As SkiaSharp.SKColor
    Friend ReadOnly Property Hairline As SkiaSharp.SKColor
    Friend ReadOnly Property LiftTop As SkiaSharp.SKColor
    Friend ReadOnly Property LiftMid As SkiaSharp.SKColor
    Friend ReadOnly Property ArrowFill As SkiaSharp.SKColor
    Friend ReadOnly Property ArrowStroke As SkiaSharp.SKColor
End Class

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOTooltipTextTheme
    ''' <summary>
    ''' A class with one color. As a reference type it can be Nothing, which TooltipThemeRecipe
    ''' rejects.
    ''' </summary>
    Friend Sub New(text As SKColor)
        Me.Text = text
    End Sub

    Friend ReadOnly Property Text As SKColor
End Class

<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class TooltipTheme
    Implements IMASTooltipTheme

    Private ReadOnly _surface As DRAVOLIOTooltipSurfaceTheme
    Private ReadOnly _text As DRAVOLIOTooltipTextTheme

    Friend Sub New(recipe As TooltipThemeRecipe)
        ' Only the recipe is checked here, because its own constructor has already refused a
        ' Nothing surface or text.
        If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
        _surface = recipe.Surface
        _text = recipe.Text
    End Sub

    Public ReadOnly Property Surface As DRAVOLIOTooltipSurfaceTheme Implements IMASTooltipTheme.Surface
        Get
            Return _surface
        End Get
    End Property

    Public ReadOnly Property Text As DRAVOLIOTooltipTextTheme Implements IMASTooltipTheme.Text
        Get
            Return _text
        End Get
    End Property
End Class
End Namespace
