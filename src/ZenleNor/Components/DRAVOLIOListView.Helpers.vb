' Shared plumbing for the list view. It attaches item and column models to this control as owner
' and detaches them again. It routes change notifications from those models into repaints,
' selection normalization and layout invalidation. It lazily builds the scroll adapter and row
' painter from the theme context, and it holds small index and value clamps. The notification
' methods ignore models that are not in this control's collections, so a detached model cannot
' trigger work here. Both revision counters wrap from Integer.MaxValue to zero instead of
' overflowing.
Imports SkiaSharp
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Ownership Helpers "

    ''' <summary>
    ''' Gives the item a back-reference to this control so its later changes can reach the Notify
    ''' methods below. Nothing is ignored.
    ''' </summary>
    Private Sub AttachItemToThis(item As DRAVOLIOListViewItem)
        If item IsNot Nothing Then
            item.AttachOwner(Me)
        End If
    End Sub

    ''' <summary>
    ''' Clears each item's owner so removed items stop routing notifications here. It walks the
    ''' current contents, so it must run before the list itself is cleared.
    ''' </summary>
    Private Sub DetachAllItems()
        For Each item As DRAVOLIOListViewItem In _items
            If item IsNot Nothing Then
                item.AttachOwner(Nothing)
            End If
        Next
    End Sub

    Private Sub AttachColumnToThis(column As DRAVOLIOListViewColumn)
        If column IsNot Nothing Then
            column.AttachOwner(Me)
        End If
    End Sub

    Private Sub DetachAllColumns()
        For Each column As DRAVOLIOListViewColumn In _columns
            If column IsNot Nothing Then
                column.AttachOwner(Nothing)
            End If
        Next
    End Sub

#End Region

#Region " Model Notifications "

    ''' <summary>
    ''' Repaints only. The membership check stops an item that was already removed from invalidating
    ''' this control.
    ''' </summary>
    Friend Sub NotifyItemVisualChanged(item As DRAVOLIOListViewItem)
        If item IsNot Nothing AndAlso _items.Contains(item) Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' A selectability change can leave a newly disabled index selected. So the item revision is
    ''' bumped and the selection is normalized against IsItemEnabled. The event is raised only after
    ''' the repaint request, and only when normalization actually changed the selection.
    ''' </summary>
    Friend Sub NotifyItemSelectableStateChanged(item As DRAVOLIOListViewItem)
        If item Is Nothing OrElse Not _items.Contains(item) Then
            Return
        End If

        MarkItemCollectionChanged()

        Dim changed As Boolean = _selection.NormalizeAfterItemsChanged(_items.Count, AddressOf IsItemEnabled)
        If changed Then
            MarkSelectionSnapshotDirty()
        End If

        InvalidateVisual()

        If changed Then
            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Friend Sub NotifyColumnVisualChanged(column As DRAVOLIOListViewColumn)
        If column IsNot Nothing AndAlso _columns.Contains(column) Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' A column's size or visibility changed, so the cached header rectangles are dropped and the
    ''' layout revision is bumped. During an active resize drag the drag state is kept so the drag
    ''' continues. Otherwise resize hover, double-click memory and the cursor are reset, because
    ''' they refer to the old edge positions.
    ''' </summary>
    Friend Sub NotifyColumnLayoutChanged(column As DRAVOLIOListViewColumn)
        If column Is Nothing OrElse Not _columns.Contains(column) Then
            Return
        End If

        _lastHeaderColumnRectsPx.Clear()
        MarkListViewLayoutChanged()

        If _columnResize.IsDragging Then
            InvalidateVisual()
            Return
        End If

        _columnResize.Reset()
        ResetHeaderResizeClickMemory()
        ResetResizeCursor()
        InvalidateVisual()
    End Sub

#End Region

#Region " Runtime Helpers "

    ''' <summary>
    ''' The scroll adapter is created once, with fixed numeric arguments, and afterwards only
    ''' receives the new theme context. The row painter is rebuilt whenever the typography instance
    ''' differs by reference, so a new but equal typography object still causes a rebuild. A failure
    ''' while disposing the old painter is swallowed so the new painter is still created.
    ''' </summary>
    Private Sub EnsureRuntime(ctx As JalriRexContext)
        If ctx Is Nothing Then
            Return
        End If

        If _scroll Is Nothing Then
            _scroll = ZenleNor.Scroll.ScrollFactory.Create(ctx, AddressOf InvalidateVisual, 10.0F, 36.0F)
        Else
            _scroll.UpdateThemeContext(ctx)
        End If

        If _rowPainter Is Nothing OrElse Not ReferenceEquals(_lastTypography, ctx.Typography) Then
            Try
                _rowPainter?.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex, Nothing, "EnsureRuntime", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\Core\DRAVOLIOListView.Helpers.vb", 110)
            End Try

            _rowPainter = New ListRowPainter(ctx.Typography)
            _lastTypography = ctx.Typography
        End If
    End Sub

    ''' <summary>
    ''' A changed item collection also invalidates the cached selection snapshots, because those map
    ''' indices to item references.
    ''' </summary>
    Private Sub MarkItemCollectionChanged()
        If _itemCollectionRevision = Integer.MaxValue Then
            _itemCollectionRevision = 0
        Else
            _itemCollectionRevision += 1
        End If

        MarkSelectionSnapshotDirty()
    End Sub

    ''' <summary>
    ''' Uses the same wrap rule as the item revision, but here the wrap itself counts as the change:
    ''' MaxValue becomes 0 and the method returns.
    ''' </summary>
    Private Sub MarkListViewLayoutChanged()
        If _layoutRevision = Integer.MaxValue Then
            _layoutRevision = 0
            Return
        End If

        _layoutRevision += 1
    End Sub

    ''' <summary>
    ''' Overlarge values clamp to the last valid index, while negatives and an empty list map to -1.
    ''' With 5 items, 7 gives 4 and -3 gives -1.
    ''' </summary>
    Private Function NormalizeIndex(index As Integer) As Integer
        If _items.Count <= 0 Then
            Return -1
        End If

        If index < 0 Then
            Return -1
        End If

        If index >= _items.Count Then
            Return _items.Count - 1
        End If

        Return index
    End Function

    ''' <summary>
    ''' Both an out-of-range index and a null item text give an empty string, so callers never
    ''' receive Nothing.
    ''' </summary>
    Private Function GetItemText(index As Integer) As String
        If index < 0 OrElse index >= _items.Count Then
            Return String.Empty
        End If

        Return If(_items(index).Text, String.Empty)
    End Function

    ''' <summary>
    ''' NaN and the infinities map to 0 rather than to either bound. For example, 1.5 gives 1, -0.2
    ''' gives 0 and NaN gives 0.
    ''' </summary>
    Private Shared Function Clamp01(v As Single) As Single
        If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then
            Return 0.0F
        End If

        If v < 0.0F Then
            Return 0.0F
        End If

        If v > 1.0F Then
            Return 1.0F
        End If

        Return v
    End Function

#End Region

End Class

End Namespace
