' Section layout adds no rules of its own: measure and arrange both forward every argument
' unchanged to the stack layout, so any change in stack behaviour applies to sections too.
Imports ZenleNor.Controls

Namespace ZenleNor.Layout
Friend NotInheritable Class DRAVOLIOSectionLayout
    Private Sub New()
    End Sub

    Friend Shared Function Measure(node As DRAVOLIOLayoutNode,
                                   context As DRAVOLIOLayoutContext,
                                   measureEngine As DRAVOLIOLayoutMeasureEngine) As SkiaSharp.SKSize
        Return DRAVOLIOStackLayout.Measure(node, context, measureEngine)
    End Function

    Friend Shared Sub Arrange(node As DRAVOLIOLayoutNode,
                              bounds As SkiaSharp.SKRect,
                              context As DRAVOLIOLayoutContext,
                              measureEngine As DRAVOLIOLayoutMeasureEngine,
                              arrangeEngine As DRAVOLIOLayoutArrangeEngine,
                              slots As IDictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot))
        ' Unlike the page layout, bounds are passed through with no width cap.
        DRAVOLIOStackLayout.Arrange(node, bounds, context, measureEngine, arrangeEngine, slots)
    End Sub
End Class
End Namespace
