' Same parameters and return type as the float surface size contract, applied here to surface
' layouts.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Layout
Friend Interface IMASSurfaceLayoutContract
    Function MeasureSurfaceLayout(context As DRAVOLIOSizeContext,
                                  availableSize As SKSize,
                                  intent As DRAVOLIOSize) As DRAVOLIOSizeResult
End Interface
End Namespace
