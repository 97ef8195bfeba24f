' Contract for a layout node: Measure returns a size from a measure context, and Arrange returns a
' result from an arrange context.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace JalriRex.Composition
Public Interface IMASLayoutNode
    Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize
    Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
End Interface
End Namespace
