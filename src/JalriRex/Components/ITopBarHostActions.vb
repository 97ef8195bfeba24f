' Lets a top bar hand a drag gesture, as screen-space points, to its host.
Namespace JalriRex.Components
    Friend Interface ITopBarHostActions
        Sub BeginDrag(screenPt As SkiaSharp.SKPoint)
        Sub DragTo(screenPt As SkiaSharp.SKPoint)
        Sub EndDrag()
    End Interface
End Namespace
