' Runs tree-view virtualization through a generic linear coordinator by treating the visible nodes
' as a flat vertical list of equal-height rows. PrepareVisibleProjectionPlan must run first in
' each pass: it reconfigures the linear coordinator, decides whether measurements are stale, and
' returns the realization plan for the current offset. The total-extent, hit-test and
' scroll-request methods then read that same configured state. Remembered revisions, node count
' and row extent form a baseline that each call compares against to decide on invalidation.
Imports System
Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.Virtualization

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOTreeViewVirtualizationCoordinator

    ''' <summary>
    ''' All measurement, index and extent arithmetic is delegated to this instance.
    ''' </summary>
    Private ReadOnly _linear As DRAVOLIOLinearVirtualizationConsumerCoordinator =New DRAVOLIOLinearVirtualizationConsumerCoordinator()

    ''' <summary>
    ''' The -1 sentinels, together with _hasBaseline being False, force the first call to refresh
    ''' measurements.
    ''' </summary>
    Private _lastProjectionRevision As Integer = -1
    Private _lastLayoutRevision As Integer = -1
    Private _lastVisibleNodeCount As Integer = -1
    Private _lastRowExtentPx As Single = -1.0F
    Private _hasBaseline As Boolean =False
    Friend ReadOnly Property LastPlan As DRAVOLIOVirtualizationRealizationPlan
        Get
            Return _linear.LastPlan
        End Get
    End Property
    Friend Function PrepareVisibleProjectionPlan(ctx As JalriRexContext,
                                                 visibleNodeCount As Integer,
                                                 rowExtentPx As Single,
                                                 viewportRectPx As SKRect,
                                                 visibleProjectionOffsetPx As Single,
                                                 projectionRevision As Integer,
                                                 layoutRevision As Integer) As DRAVOLIOVirtualizationRealizationPlan

        ' Inputs are clamped: a negative node count becomes 0, and a row extent of 0 or less
        ' becomes 1 px, so the linear math never divides by zero.
        Dim itemCount As Integer =Math.Max(0, visibleNodeCount)

        Dim safeRowExtent As Single =Math.Max(1.0F,
                                              DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(rowExtentPx))

        Dim safeProjectionRevision As Integer =Math.Max(0, projectionRevision)
        Dim safeLayoutRevision As Integer =Math.Max(0, layoutRevision)


        ' The linear coordinator is reconfigured on every call, before the environment is
        ' evaluated, so the evaluation sees the current count and row extent.
        _linear.Configure(itemCount,
                          safeRowExtent,
                          3,
                          DRAVOLIOVirtualizationAxis.Vertical,
                          DRAVOLIOVirtualizationExtentStrategy.HierarchicalVisibleProjection)

        ' The stamp combines the revisions and count into one hash, plus the viewport size
        ' revision and height, so a change in any of them can reach EvaluateEnvironment.
        Dim stamp As DRAVOLIOVirtualizationEnvironmentStamp =
            DRAVOLIOLinearVirtualizationConsumerCoordinator.CreateEnvironmentStamp(
                ctx,
                CombineRevisions(safeProjectionRevision,
                                 safeLayoutRevision,
                                 itemCount),
                DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(
                    viewportRectPx.Width,
                    viewportRectPx.Height),
                viewportRectPx.Height)

        Dim decision As DRAVOLIOVirtualizationInvalidationDecision =
            _linear.EvaluateEnvironment(stamp)

        ' A refresh happens when either the linear coordinator's decision or this class's own
        ' baseline comparison says so, and the baseline is updated only inside this branch.
        If ShouldRefreshMeasurements(decision:=decision,
                                     projectionRevision:=safeProjectionRevision,
                                     layoutRevision:=safeLayoutRevision,
                                     visibleNodeCount:=itemCount,
                                     rowExtentPx:=safeRowExtent) Then

            _linear.InvalidateMeasurements(
                DRAVOLIOVirtualizationInvalidationReason.ItemCollectionChanged)

            _lastProjectionRevision =safeProjectionRevision
            _lastLayoutRevision =safeLayoutRevision
            _lastVisibleNodeCount =itemCount
            _lastRowExtentPx =safeRowExtent
            _hasBaseline =True
        End If

        ' The offset and viewport height are both clamped to be non-negative before the viewport
        ' update produces the plan.
        Dim safeOffset As Single =Math.Max(0.0F,
                                           DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(
                                               visibleProjectionOffsetPx))

        Dim safeExtent As Single =Math.Max(0.0F,
                                           DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(
                                               viewportRectPx.Height))

        Return _linear.UpdateViewport(safeOffset,
                                      safeExtent)
    End Function
    Friend Function ResolveVisibleProjectionTotalExtentPx() As Single
        Return _linear.ResolveTotalExtent()
    End Function
    ''' <summary>
    ''' Returns -1 for a viewport of 1 px or less, or for a point outside it; otherwise the Y
    ''' coordinate is mapped through the scroll offset to a row index.
    ''' </summary>
    Friend Function ResolveVisibleHitIndex(ptPx As SKPoint,
                                         rowsViewportPx As SKRect,
                                         visibleProjectionOffsetPx As Single) As Integer

        If rowsViewportPx.Width <=1.0F OrElse rowsViewportPx.Height <=1.0F Then
            Return -1

        End If
        If Not rowsViewportPx.Contains(ptPx.X, ptPx.Y) Then Return -1

        Return _linear.ResolveIndexAtPointY(ptPx.Y,
                                            rowsViewportPx.Top,
                                            rowsViewportPx.Bottom,
                                            visibleProjectionOffsetPx)

    End Function
    Friend Function CreateScrollToVisibleIndexRequest(index As Integer,
                                                      visibleProjectionOffsetPx As Single,
                                                      viewportExtentPx As Single,
                                                      Optional alignment As DRAVOLIOVirtualizationAlignment = DRAVOLIOVirtualizationAlignment.Nearest) _
        As DRAVOLIOVirtualizationScrollRequest

        Return _linear.CreateScrollToIndexRequest(index, visibleProjectionOffsetPx, viewportExtentPx, alignment)
    End Function
    Private Function ShouldRefreshMeasurements(
        decision As DRAVOLIOVirtualizationInvalidationDecision,
        projectionRevision As Integer,
        layoutRevision As Integer,
        visibleNodeCount As Integer,
        rowExtentPx As Single) As Boolean

        ' The checks run in a fixed order: the first call with no baseline, then the linear
        ' decision, then each remembered value.
        If Not _hasBaseline Then Return True
        If decision IsNot Nothing AndAlso decision.Invalidated Then Return True

        If _lastProjectionRevision <> projectionRevision Then Return True
        If _lastLayoutRevision <> layoutRevision Then Return True
        If _lastVisibleNodeCount <> visibleNodeCount Then Return True
        ' A tolerance of 0.001 px ignores floating-point noise; 24.0 against 24.0004 triggers no
        ' refresh.
        If Math.Abs(_lastRowExtentPx - rowExtentPx) >= 0.001F Then Return True

        Return False

    End Function
    ''' <summary>
    ''' A 31-multiply, xor hash computed in Long and masked to 31 bits after each step, so the
    ''' result is never negative and always fits an Integer. With revisions 0 and 0 and a count of
    ''' 5: 713, then 22103, then 685193, and 685193 xor 5 = 685196.
    ''' </summary>
    Private Shared Function CombineRevisions(projectionRevision As Integer,
                                             layoutRevision As Integer,
                                             visibleNodeCount As Integer) As Integer

        Return CInt(((((((((23& * 31&) Xor Math.Max(0, projectionRevision)) And 2147483647&) * 31&) Xor Math.Max(0, layoutRevision)) And 2147483647&) * 31&) Xor Math.Max(0, visibleNodeCount)) And 2147483647&)

    End Function
End Class
End Namespace
