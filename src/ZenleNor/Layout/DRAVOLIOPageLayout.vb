' Page layout measures exactly as a stack does. When arranging, it may narrow the given bounds to
' a centered column no wider than the node's MaxContentWidth, then hands the stack arrange the
' result.
Imports ZenleNor.Controls

Namespace ZenleNor.Layout
Friend NotInheritable Class DRAVOLIOPageLayout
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
        Dim pageBounds = bounds
        ' Narrowing applies only when a positive maximum is set and the bounds are wider than it.
        ' For example, bounds 1000 wide starting at 0 with MaxContentWidth 600 give left 200 and a
        ' column from 200 to 800, with top and bottom unchanged.
        If node.MaxContentWidth > 0.0F AndAlso bounds.Width > node.MaxContentWidth Then
            Dim left = bounds.Left + (bounds.Width - node.MaxContentWidth) / 2.0F
            pageBounds = New SkiaSharp.SKRect(left, bounds.Top, left + node.MaxContentWidth, bounds.Bottom)
        End If

        DRAVOLIOStackLayout.Arrange(node, pageBounds, context, measureEngine, arrangeEngine, slots)
    End Sub
End Class
End Namespace
