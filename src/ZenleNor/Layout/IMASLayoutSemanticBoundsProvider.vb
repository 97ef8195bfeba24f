' Turns a surface's outer Skia rectangle and its size result into semantic layout bounds, given a
' default slot.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Layout
Friend Interface IMASLayoutSemanticBoundsProvider
    Function ResolveLayoutSemanticBounds(outerBounds As SKRect,
                                         sizeResult As DRAVOLIOSizeResult,
                                         defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds
End Interface
End Namespace
