' Two top-bar host interfaces: drag actions taking screen SKPoints (BeginDrag, DragTo, EndDrag)
' and a parameterless Invalidate.
Option Strict On

Imports SkiaSharp

Namespace ZenleNor.Components

Friend Interface ITopBarHostActions
    Sub BeginDrag(ByVal screenPt As SKPoint)
    Sub DragTo(ByVal screenPt As SKPoint)
    Sub EndDrag()
End Interface

Friend Interface ITopBarInvalidator
    Sub Invalidate()
End Interface

End Namespace
