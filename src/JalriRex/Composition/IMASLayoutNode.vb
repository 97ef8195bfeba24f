Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Composition
''' <summary>
''' Stable internal layout node contract for 176 Composition scale-free runtime.
''' </summary>
Public Interface IMASLayoutNode
    ''' <summary>
    ''' The host runs Measure once per apply, then Arrange once, or twice when the first Arrange
    ''' changes scroll state.
    ''' </summary>
    Function Measure(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
    Function Arrange(ByVal context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
End Interface
End Namespace
