' Adapts the grid's row metrics to a vertical virtualized-items controller. Each call passes the
' row count and row extent through ResolveRowExtent with a 32 px fallback, then ensures a
' controller exists for them. EnsureController replaces the controller only when the count or
' extent changes, so controller state, including its lease count, lasts only while both stay the
' same. Callers should pass consistent row metrics to every method; alternating values rebuild the
' controller on each call.
Imports Namespace_DRAVOLIOVirtualization = ZenleNor.Virtualization

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIODataGridVirtualizationCoordinator
        ''' <summary>
        ''' The value 3 is passed to the controller options as the overscan item count.
        ''' </summary>
        Private Const DefaultOverscanItemCount As Integer = 3
        Private _controller As Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizedItemsController
        ''' <summary>
        ''' The -1 sentinels cannot match normalized inputs, so the first call always builds a
        ''' controller.
        ''' </summary>
        Private _itemCount As Integer = -1
        Private _rowExtentPx As Single = -1.0F

        Friend Function Update(rowCount As Integer,
                               rowExtentPx As Single,
                               viewportOffsetPx As Single,
                               viewportExtentPx As Single) As Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationRealizationPlan
            Dim normalizedRowCount = Math.Max(0, rowCount)
            Dim normalizedRowExtent = ResolveRowExtent(rowExtentPx)
            ' Offset and extent are normalized to non-negative values before the viewport is
            ' built, so a zero-height viewport can be passed on.
            Dim normalizedViewportExtent = Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportExtentPx)
            Dim normalizedViewportOffset = Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportOffsetPx)
            EnsureController(normalizedRowCount, normalizedRowExtent)

            Return _controller.Update(New Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationViewport(normalizedViewportOffset,
                                                                                               normalizedViewportExtent))
        End Function

        Friend Function CreateScrollToRowRequest(rowIndex As Integer,
                                                 rowCount As Integer,
                                                 rowExtentPx As Single,
                                                 viewportOffsetPx As Single,
                                                 viewportExtentPx As Single,
                                                 Optional alignment As Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationAlignment = Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationAlignment.Nearest) _
            As Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationScrollRequest

            Dim normalizedRowExtent = ResolveRowExtent(rowExtentPx)
            ' Unlike Update, the viewport extent here goes through NormalizePositiveOrFallback
            ' with the row extent as fallback.
            EnsureController(Math.Max(0, rowCount), normalizedRowExtent)
            Return _controller.CreateScrollToIndexRequest(
                rowIndex,
                New Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationViewport(
                    Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportOffsetPx),
                    Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationNumericGuard.NormalizePositiveOrFallback(
                        viewportExtentPx,
                        normalizedRowExtent)),
                alignment)
        End Function

        Friend Function ResolveTotalExtent(rowCount As Integer, rowExtentPx As Single) As Single
            Dim normalizedRowExtent = ResolveRowExtent(rowExtentPx)
            EnsureController(Math.Max(0, rowCount), normalizedRowExtent)
            Return _controller.TotalExtentPx()
        End Function

        Friend Function ResolveRowOffset(rowIndex As Integer, rowCount As Integer, rowExtentPx As Single) As Single
            Dim normalizedRowExtent = ResolveRowExtent(rowExtentPx)
            EnsureController(Math.Max(0, rowCount), normalizedRowExtent)
            Return _controller.ResolveOffsetForIndex(rowIndex)
        End Function

        Friend Function ResolveRowIndexAtOffset(rowCount As Integer,
                                                rowExtentPx As Single,
                                                contentOffsetPx As Single) As Integer
            Dim normalizedRowExtent = ResolveRowExtent(rowExtentPx)
            EnsureController(Math.Max(0, rowCount), normalizedRowExtent)
            Return _controller.ResolveIndexAtOffset(contentOffsetPx)
        End Function

        Friend ReadOnly Property CreatedLeaseCount As Integer
            Get
                ' This is zero before any controller exists, and it comes from the newest
                ' controller, so a rebuild resets it.
                Return If(_controller Is Nothing, 0, _controller.CreatedLeaseCount)
            End Get
        End Property

        Private Sub EnsureController(rowCount As Integer, rowExtentPx As Single)
            ' The cache key is the row count plus the row extent within 0.0001 px.
            If _controller IsNot Nothing AndAlso
                _itemCount = rowCount AndAlso
                Math.Abs(_rowExtentPx - rowExtentPx) < 0.0001F Then
                Return
            End If

            _itemCount = Math.Max(0, rowCount)
            _rowExtentPx = ResolveRowExtent(rowExtentPx)
            _controller = New Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizedItemsController(
                New Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationOptions(
                    _itemCount,
                    _rowExtentPx,
                    DefaultOverscanItemCount,
                    Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationAxis.Vertical,
                    Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides))
        End Sub

        Private Shared Function ResolveRowExtent(rowExtentPx As Single) As Single
            Return Namespace_DRAVOLIOVirtualization.DRAVOLIOVirtualizationNumericGuard.NormalizePositiveOrFallback(rowExtentPx, 32.0F)
        End Function
    End Class
End Namespace
