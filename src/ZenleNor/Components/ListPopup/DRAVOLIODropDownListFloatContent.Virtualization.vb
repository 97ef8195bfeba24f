' Connects the list to the linear virtualization coordinator. It configures the coordinator with
' the item count and an estimated row height, asks it for scroll targets and for the item under a
' point, and keeps a collection revision that changes whenever the count changes.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components.ListPopup

    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent

        Private Sub EnsureSelectedRowVisible(rowH As Single)
            If _scroll Is Nothing Then Return
            If _selectedIndex < 0 OrElse _selectedIndex >= ItemCount() Then Return

            EnsureLinearVirtualizationConfigured(ItemCount(), Math.Max(1.0F, rowH))

            ' The viewport is the rows-host height, or one row height before any layout exists.
            ' Nearest alignment is used, and the resulting offset is applied directly to the
            ' adapter.
            Dim request = _virtualization.CreateScrollToIndexRequest(
            _selectedIndex,
            _scroll.Offset,
            If(_rowsHost.IsEmpty, Math.Max(1.0F, rowH), Math.Max(1.0F, _rowsHost.Height)),
            ZenleNor.Virtualization.DRAVOLIOVirtualizationAlignment.Nearest)

            _scroll.ScrollToOffset(request.TargetOffsetPx)
        End Sub

        Private Sub EnsureLinearVirtualizationConfigured(itemCount As Integer, rowHeightPx As Single)
            _virtualization.Configure(
            Math.Max(0, itemCount),
            Math.Max(1.0F, rowHeightPx),
            2,
            ZenleNor.Virtualization.DRAVOLIOVirtualizationAxis.Vertical,
            ZenleNor.Virtualization.DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)
        End Sub

        Private Function ResolveVirtualizedHitIndex(localPt As SkiaSharp.SKPoint) As Integer
            If _itemsArea.IsEmpty Then Return -1

            ' The Y position is resolved within the items area at the current offset, or at offset
            ' 0 when there is no adapter.
            Return _virtualization.ResolveIndexAtPointY(
            localPt.Y,
            _itemsArea.Top,
            _itemsArea.Bottom,
            If(_scroll Is Nothing, 0.0F, _scroll.Offset))
        End Function

        Private Sub RefreshItemCollectionRevision(totalItems As Integer)
            Dim normalizedCount As Integer = Math.Max(0, totalItems)
            If normalizedCount = _knownItemCount Then Return

            _knownItemCount = normalizedCount
            ' The revision wraps from Integer.MaxValue to 1 instead of overflowing. For example, a
            ' count change from 5 to 6 with revision 3 gives revision 4, while an unchanged count
            ' leaves it alone.
            If _itemCollectionRevision = Integer.MaxValue Then
                _itemCollectionRevision = 1
            Else
                _itemCollectionRevision += 1
            End If
        End Sub

    End Class

End Namespace
