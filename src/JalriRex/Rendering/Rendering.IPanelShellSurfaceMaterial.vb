' Contract for a panel shell surface material with an id and a feature set, drawing into a rounded
' pixel rectangle on an SKCanvas.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Rendering
Friend Interface IPanelShellSurfaceMaterial
    ReadOnly Property Id As String
    ReadOnly Property Features As PanelShellMaterialFeatures

    Sub Draw(canvas As SKCanvas,
             rectPx As SKRect,
             radiusPx As Single,
             context As PanelShellMaterialContext)
End Interface
End Namespace
