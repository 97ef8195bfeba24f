' A surface material, identified by a string Id, that draws onto a Skia canvas using a material
' context.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Rendering
Friend Interface IMASSurfaceMaterial
    ReadOnly Property Id As String

    Sub Draw(canvas As SKCanvas, context As DRAVOLIOSurfaceMaterialContext)
End Interface
End Namespace
