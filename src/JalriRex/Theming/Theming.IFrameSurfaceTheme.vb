' Colors for framed surfaces: fallback fill, border and separator hairlines, three surface colors,
' wash, cold tint, outer and inner borders, shadow, accent, top lift and bottom anchor.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Theming
Public Interface IFrameSurfaceTheme
    ReadOnly Property FallbackFill As SKColor
    ReadOnly Property BorderHairline As SKColor
    ReadOnly Property SeparatorHairline As SKColor
    ''' <summary>
    ''' SurfaceTop through ShadowBase repeat the IAcrylicSurfaceTheme color names, with ColdTint
    ''' here in place of BackgroundColdTint.
    ''' </summary>
    ReadOnly Property SurfaceTop As SKColor
    ReadOnly Property SurfaceMid As SKColor
    ReadOnly Property SurfaceBot As SKColor
    ReadOnly Property MaterialWash As SKColor
    ReadOnly Property ColdTint As SKColor
    ReadOnly Property BorderOuter As SKColor
    ReadOnly Property BorderInner As SKColor
    ReadOnly Property ShadowBase As SKColor
    ReadOnly Property BorderAccent As SKColor
    ReadOnly Property TopLift As SKColor
    ReadOnly Property BottomAnchor As SKColor
End Interface
End Namespace
