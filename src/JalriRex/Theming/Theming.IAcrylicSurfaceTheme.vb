' Colors for an acrylic surface: three surface colors for top, middle and bottom, a material wash,
' outer and inner borders, a shadow base and a cold tint.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Theming
Public Interface IAcrylicSurfaceTheme
    ReadOnly Property SurfaceTop As SKColor
    ReadOnly Property SurfaceMid As SKColor
    ReadOnly Property SurfaceBot As SKColor
    ReadOnly Property MaterialWash As SKColor
    ReadOnly Property BorderOuter As SKColor
    ReadOnly Property BorderInner As SKColor
    ReadOnly Property ShadowBase As SKColor
    ReadOnly Property BackgroundColdTint As SKColor
End Interface
End Namespace
