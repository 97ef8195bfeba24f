' Pairs a toolbar button's rectangle with the preview action it triggers.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Controls
Friend Structure PreviewToolbarButton
    Public Rect As SKRect
    Public Action As PreviewAction
End Structure
End Namespace
