' Per-toast layout result: an id, pixel rectangles for the panel and each part, plus opacity and
' the remaining lifetime ratio.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Rendering
Friend Structure DRAVOLIOToastLayoutInfo
    Public ToastId As Integer
    Public PanelRectPx As SKRect
    Public AccentRectPx As SKRect
    Public TitleRectPx As SKRect
    Public MessageRectPx As SKRect
    Public ActionRectPx As SKRect
    Public CloseRectPx As SKRect
    Public LifetimeBarRectPx As SKRect

    Public Opacity As Single
    Public RemainingRatio As Single
End Structure
End Namespace
