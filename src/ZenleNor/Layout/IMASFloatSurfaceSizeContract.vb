' One measurement contract for float surfaces: it takes a size context, the available Skia size
' and a size intent, and returns a size result.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Layout
Friend Interface IMASFloatSurfaceSizeContract
    Function MeasureFloatSurface(context As DRAVOLIOSizeContext,
                                 availableSize As SKSize,
                                 intent As DRAVOLIOSize) As DRAVOLIOSizeResult
End Interface
End Namespace
