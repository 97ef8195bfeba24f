' Internal contract for a layout node. Measure returns a desired SKSize from a measure context.
' Arrange takes an arrange context and returns an arrange result.
Imports System.ComponentModel
Imports SkiaSharp

Namespace ZenleNor.Composition

  <EditorBrowsable(EditorBrowsableState.Advanced)>
  Friend Interface IMASLayoutNode

    Function Measure(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize

    Function Arrange(ByVal context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult

  End Interface

End Namespace
