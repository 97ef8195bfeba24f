Namespace ZenleNor.Layout
''' <summary>
''' Internal orchestrator for the Core layout pipeline.
''' Keeps measure/arrange responsibilities split by concern while exposing a single Core entry boundary.
''' </summary>
Friend NotInheritable Class DRAVOLIOLayoutEngine
    ''' <summary>
    ''' Both engines are created once per orchestrator and reused for every pass. Measure and
    ''' Arrange forward to them without change.
    ''' </summary>
    Private ReadOnly _measure As DRAVOLIOLayoutMeasureEngine
    Private ReadOnly _arrange As DRAVOLIOLayoutArrangeEngine

    Public Sub New()
        _measure = New DRAVOLIOLayoutMeasureEngine()
        _arrange = New DRAVOLIOLayoutArrangeEngine()
    End Sub

    Friend Function Measure(node As DRAVOLIOLayoutNode,
                            context As DRAVOLIOLayoutContext) As SkiaSharp.SKSize
        Return _measure.Measure(node, context)
    End Function

    Friend Function Arrange(node As DRAVOLIOLayoutNode,
                            context As DRAVOLIOLayoutContext) As DRAVOLIOLayoutPlan
        Return _arrange.Arrange(node, context)
    End Function
End Class
End Namespace
