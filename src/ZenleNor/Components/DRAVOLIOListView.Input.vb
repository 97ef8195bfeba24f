' Routes pointer, wheel and keyboard input for the list view. Mouse-down is handled in a priority
' order: rename editor, Details resize edge, sortable header, scrollbar, then item selection. A
' right click only records a pending context-menu request, which fires on mouse-up. Hover, pressed
' and pending-menu state are shared fields that the cancel, leave, detach and clear paths reset.
' While a rename is active, keys go to the editor; otherwise they move or change the selection.
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Behaviors
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Input
Imports ZenleNor.Performance
Imports ZenleNor.Theming

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Input Helpers "

    Private Sub ResetItemClickMemory()
        _itemDoubleClick.Reset()
    End Sub

    Private Sub ResetHeaderResizeClickMemory()
        _headerResizeDoubleClick.Reset()
    End Sub

    ''' <summary>
    ''' Index -1 together with the empty-space flag off means no request is pending.
    ''' </summary>
    Private Sub ResetPendingContextMenuRequest()
        _pendingContextMenuIndex = -1
        _pendingContextMenuIsEmptySpace = False
        _pendingContextMenuPointPx = New SKPoint(0.0F, 0.0F)
        _pendingContextMenuAnchorRectPx = SKRect.Empty
    End Sub

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Clears transient pointer state so that no row stays pressed or hovered if the control is
    ''' attached again.
    ''' </summary>
    Protected Overrides Sub OnDetached()
        MyBase.OnDetached()

        CancelScrollInteraction()
        _columnResize.CancelInteraction()
        _pressedIndex = -1
        _hoverIndex = -1
        ResetPendingContextMenuRequest()
        ResetResizeCursor()
    End Sub

    ''' <summary>
    ''' Each reset sets changed only when there was something to clear, so a cancel with nothing
    ''' active does not repaint.
    ''' </summary>
    Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
        Dim changed As Boolean = False

        If _pressedIndex <> -1 Then
            _pressedIndex = -1
            changed = True
        End If

        If _pendingContextMenuIndex <> -1 OrElse _pendingContextMenuIsEmptySpace Then
            ResetPendingContextMenuRequest()
            changed = True
        End If

        If _hoverIndex <> -1 Then
            _hoverIndex = -1
            changed = True
        End If

        If _scrollInteraction.Cancel(_scroll) Then
            changed = True
        End If

        If _columnResize.IsDragging OrElse _columnResize.HoverColumnIndex <> -1 Then
            _columnResize.CancelInteraction()
            changed = True
        End If

        ResetResizeCursor()

        If changed Then
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
        ' Cancel any active inline rename when the hosting form loses focus.
        If IsInlineRenameActive Then
            CancelInlineRename(False)
        End If
        ' Afterwards, pointer state is cleared the same way as for a cancelled capture.
        OnMouseCancel(ctx)
    End Sub

    ''' <summary>
    ''' Releases resources in order: the icon resolver (disposed only if owned), the frame and
    ''' shadow painters, the row painter and the scroll adapter. Each dispose is wrapped on its own
    ''' so one failure does not skip the rest. The lazily created fields are then set to Nothing.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            DisposeOwnedIconResolver()

            Try
                _surface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\Core\DRAVOLIOListView.Lifetime.vb", 95)
            End Try

            Try
                _shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\Core\DRAVOLIOListView.Lifetime.vb", 100)
            End Try

            Try
                _rowPainter?.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\Core\DRAVOLIOListView.Lifetime.vb", 105)
            End Try

            Try
                _scroll?.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\Core\DRAVOLIOListView.Lifetime.vb", 110)
            End Try

            _rowPainter = Nothing
            _scroll = Nothing
            _lastTypography = Nothing
        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region " Mouse Input "

    ''' <summary>
    ''' While a column drag is active, movement only resizes columns and updates the cursor.
    ''' Otherwise, header edge hover is tracked in Details view only, the scrollbar gets the next
    ''' chance at the pointer, and then item hover is recomputed. Unselectable items are reported as
    ''' -1 so they never show a hover state.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.ListView, "DRAVOLIOListView.OnMouseMove")
        EnsureRuntime(ctx)

        If _columnResize.IsDragging Then
            If _columnResize.UpdateDrag(_columns, PixelSnap.SafeDpi(ctx.Dpi), ptPx) Then
                MarkListViewLayoutChanged()
                InvalidateVisual()
            End If

            UpdateResizeCursor()
            Return
        End If

        If _viewMode = DRAVOLIOListViewMode.Details Then
            If _columnResize.UpdateHover(_lastHeaderRectPx, _lastHeaderColumnRectsPx, _columns, PixelSnap.SafeDpi(ctx.Dpi), ptPx) Then
                InvalidateVisual()
            End If
        Else
            If _columnResize.ClearHoverOnly() Then
                InvalidateVisual()
            End If
        End If

        UpdateResizeCursor()

        If HandleScrollbarMove(ptPx) Then
            Return
        End If

        Dim hover As Integer = HitTestItemIndex(ctx, ptPx)

        If hover >= 0 AndAlso hover < _items.Count Then
            If _items(hover) Is Nothing OrElse Not _items(hover).IsSelectable Then
                hover = -1
            End If
        End If

        If _hoverIndex <> hover Then
            _hoverIndex = hover
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the press was consumed by the rename editor, the header, the scrollbar or
    ''' an item.
    ''' </summary>
    Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        DRAVOLIOPerformanceSystem.RecordConsumerInput(DRAVOLIOPerformanceConsumerKind.ListView, "DRAVOLIOListView.OnMouseDown")
        EnsureRuntime(ctx)

        ' If an inline rename editor is active, let it handle the mouse-down first.
        If IsInlineRenameActive AndAlso HandleInlineRenameMouseDown(ctx, ptPx, button) Then
            Return True
        End If

        If button = System.Windows.Forms.MouseButtons.Left AndAlso _viewMode = DRAVOLIOListViewMode.Details Then
            Dim resizeHit As DRAVOLIOListViewColumnResizeHit = _columnResize.HitTest(_lastHeaderRectPx, _lastHeaderColumnRectsPx, _columns, PixelSnap.SafeDpi(ctx.Dpi), ptPx)

            If resizeHit.IsValid Then
                ' A second press on the same resize edge, counted by the double-click tracker from
                ' the column index and pointer position, auto-fits that column.
                If _headerResizeDoubleClick.IsDoubleClick(resizeHit.ColumnIndex, ptPx) Then
                    If AutoFitColumn(resizeHit.ColumnIndex, ctx) Then
                        InvalidateVisual()
                    End If

                    ' A double-click on a resize edge auto-fits the column without starting a drag.
                    _pressedIndex = -1
                    UpdateResizeCursor()
                    Return True
                End If

                If _columnResize.BeginDrag(_lastHeaderRectPx, _lastHeaderColumnRectsPx, _columns, PixelSnap.SafeDpi(ctx.Dpi), ptPx) Then
                    MarkListViewLayoutChanged()
                    _pressedIndex = -1
                    UpdateResizeCursor()
                    InvalidateVisual()
                    Return True
                End If
            End If

            Dim headerColumnIndex As Integer = HitTestHeaderColumnIndex(ptPx, PixelSnap.SafeDpi(ctx.Dpi))

            If headerColumnIndex >= 0 AndAlso headerColumnIndex < _columns.Count Then
                Dim column As DRAVOLIOListViewColumn = _columns(headerColumnIndex)

                ' Clicking a sortable header cycles the direction: a different column starts
                ' Ascending, and the same column toggles between Ascending and Descending. Only
                ' the indicator changes here; ColumnHeaderClicked lets the host do the sorting.
                If column IsNot Nothing AndAlso column.Sortable Then
                    Dim nextDirection As DRAVOLIOListViewSortDirection

                    If _sortColumnIndex <> headerColumnIndex Then
                        nextDirection = DRAVOLIOListViewSortDirection.Ascending
                    ElseIf _sortDirection = DRAVOLIOListViewSortDirection.Ascending Then
                        nextDirection = DRAVOLIOListViewSortDirection.Descending
                    Else
                        nextDirection = DRAVOLIOListViewSortDirection.Ascending
                    End If

                    SetSortState(headerColumnIndex, nextDirection)
                    RaiseEvent ColumnHeaderClicked(Me, New DRAVOLIOListViewColumnClickEventArgs(headerColumnIndex, nextDirection))
                    UpdateResizeCursor()
                    Return True
                End If
            End If
        End If

        If button = System.Windows.Forms.MouseButtons.Left AndAlso HandleScrollbarMouseDown(ptPx, ctx.Dpi) Then
            UpdateResizeCursor()
            Return True
        End If

        Dim index As Integer = HitTestItemIndex(ctx, ptPx)

        ' A right click on an item selects it, unless it is already selected and primary, and
        ' records a pending request. The anchor is a small square at the pointer: 2 px at dpi 1, 4
        ' px at dpi 2. Off any item but inside the rows viewport, an empty-space request is
        ' recorded instead. Anywhere else the click is not handled.
        If button = System.Windows.Forms.MouseButtons.Right Then
            ResetPendingContextMenuRequest()

            Dim dpiForAnchor As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim anchorSize As Single = Math.Max(2.0F, 2.0F * dpiForAnchor)
            Dim anchorRectPx As New SKRect(ptPx.X, ptPx.Y, ptPx.X + anchorSize, ptPx.Y + anchorSize)

            If index >= 0 AndAlso index < _items.Count AndAlso _items(index) IsNot Nothing AndAlso _items(index).IsSelectable Then
                If Not _selection.IsSelected(index) OrElse SelectedIndex <> index Then
                    If SelectSingle(index) Then
                        EnsureSelectedVisible()
                        RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                        InvalidateVisual()
                    End If
                End If

                _pendingContextMenuIndex = index
                _pendingContextMenuIsEmptySpace = False
                _pendingContextMenuPointPx = ptPx
                _pendingContextMenuAnchorRectPx = anchorRectPx

                Return True
            End If

            If _lastRowsViewportPx.Contains(ptPx.X, ptPx.Y) Then
                _pendingContextMenuIndex = -1
                _pendingContextMenuIsEmptySpace = True
                _pendingContextMenuPointPx = ptPx
                _pendingContextMenuAnchorRectPx = anchorRectPx

                Return True
            End If

            Return False
        End If

        If button <> System.Windows.Forms.MouseButtons.Left Then
            Return False
        End If

        ' A left click on empty space clears the selection and forgets the last item click. It is
        ' reported as handled only if something was actually deselected.
        If index < 0 Then
            _pressedIndex = -1

            Dim cleared As Boolean = _selection.Clear()
            ResetItemClickMemory()

            If cleared Then
                MarkSelectionSnapshotDirty()
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If

            UpdateResizeCursor()
            Return cleared
        End If

        If _items(index) Is Nothing OrElse Not _items(index).IsSelectable Then
            _pressedIndex = -1
            UpdateResizeCursor()
            Return False
        End If

        _pressedIndex = index

        Dim ctrl As Boolean = (Control.ModifierKeys And Keys.Control) = Keys.Control
        Dim shift As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
        Dim changed As Boolean

        ' Shift selects a range ending at this index, Ctrl toggles the item, and a plain click
        ' replaces the selection. Shift wins when both modifiers are held.
        If shift Then
            changed = SelectRange(index)
        ElseIf ctrl Then
            changed = ToggleSelection(index)
        Else
            changed = SelectSingle(index)
        End If

        If changed Then
            EnsureSelectedVisible()
            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
        End If

        UpdateResizeCursor()
        InvalidateVisual()
        Return True
    End Function

    ''' <summary>
    ''' Mouse-up ends a column drag first, then a scrollbar drag. A context-menu request fires only
    ''' here, and only if it was recorded on the matching mouse-down. Its state is copied and
    ''' cleared before the event is raised. A left release on the same item that was pressed counts
    ''' toward double-click detection, which raises ItemActivated.
    ''' </summary>
    Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        EnsureRuntime(ctx)

        If button = System.Windows.Forms.MouseButtons.Left AndAlso _columnResize.IsDragging Then
            If _columnResize.EndDrag() Then
                UpdateResizeCursor()
                InvalidateVisual()
                Return True
            End If
        End If

        Dim scrollHandled As Boolean = False

        If button = System.Windows.Forms.MouseButtons.Left Then
            scrollHandled = _scrollInteraction.HandleMouseUp(_scroll)
        End If

        If button = System.Windows.Forms.MouseButtons.Right Then
            Dim pendingIndex As Integer = _pendingContextMenuIndex
            Dim pendingIsEmptySpace As Boolean = _pendingContextMenuIsEmptySpace
            Dim pendingPointPx As SKPoint = _pendingContextMenuPointPx
            Dim pendingAnchorRectPx As SKRect = _pendingContextMenuAnchorRectPx

            ResetPendingContextMenuRequest()

            ' The item is checked again because the list may have changed between press and
            ' release.
            If pendingIndex >= 0 AndAlso pendingIndex < _items.Count AndAlso _items(pendingIndex) IsNot Nothing AndAlso _items(pendingIndex).IsSelectable Then
                RaiseEvent ItemContextMenuRequested(Me, New DRAVOLIOListViewItemContextMenuRequestedEventArgs(pendingIndex, _items(pendingIndex), pendingPointPx, pendingAnchorRectPx))
                InvalidateVisual()
                Return True
            End If

            If pendingIsEmptySpace Then
                RaiseEvent EmptySpaceContextMenuRequested(Me, New DRAVOLIOListViewEmptySpaceContextMenuRequestedEventArgs(pendingPointPx, pendingAnchorRectPx))
                InvalidateVisual()
                Return True
            End If

            If scrollHandled Then
                InvalidateVisual()
            End If

            Return scrollHandled
        End If

        If button <> System.Windows.Forms.MouseButtons.Left Then
            If scrollHandled Then
                InvalidateVisual()
            End If

            Return scrollHandled
        End If

        Dim previousPressed As Integer = _pressedIndex
        _pressedIndex = -1

        ' Any completed item press counts as handled, even when the release lands elsewhere.
        ' Releasing on a different item resets the double-click memory.
        If previousPressed >= 0 Then
            Dim index As Integer = HitTestItemIndex(ctx, ptPx)

            If index = previousPressed AndAlso index < _items.Count AndAlso _items(index) IsNot Nothing AndAlso _items(index).IsSelectable Then
                If _itemDoubleClick.IsDoubleClick(index, ptPx) Then
                    RaiseEvent ItemActivated(Me, EventArgs.Empty)
                End If
            Else
                ResetItemClickMemory()
            End If

            scrollHandled = True
        End If

        UpdateResizeCursor()

        If scrollHandled Then
            InvalidateVisual()
        End If

        Return scrollHandled
    End Function

    ''' <summary>
    ''' An active column or scrollbar drag is not cancelled, so a drag that leaves the control
    ''' continues. Only hover, pending-menu and press state are cleared, and press state only when
    ''' no scrollbar drag is running.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
        Dim changed As Boolean = False

        If Not _columnResize.IsDragging AndAlso _columnResize.HoverColumnIndex <> -1 Then
            _columnResize.ClearHoverOnly()
            changed = True
        End If

        If _hoverIndex <> -1 Then
            _hoverIndex = -1
            changed = True
        End If

        If _pendingContextMenuIndex <> -1 OrElse _pendingContextMenuIsEmptySpace Then
            ResetPendingContextMenuRequest()
            changed = True
        End If

        If Not _scrollInteraction.IsDragging AndAlso _pressedIndex <> -1 Then
            _pressedIndex = -1
            changed = True
        End If

        If Not _scrollInteraction.IsDragging AndAlso _scrollInteraction.HandleMouseLeave(_scroll) Then
            changed = True
        End If

        If _columnResize.IsDragging Then
            UpdateResizeCursor()
        Else
            ResetResizeCursor()
        End If

        If changed Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Claims wheel input anywhere over the control once the scroll adapter exists.
    ''' </summary>
    Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
        If ctx Is Nothing Then
            Return False
        End If

        Return _scroll IsNot Nothing
    End Function

    ''' <summary>
    ''' Reports whether the adapter would move for this delta, using the step size of the current
    ''' view mode.
    ''' </summary>
    Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
        If Not WantsPointerWheel(ctx, ptPx) Then
            Return False
        End If

        EnsureRuntime(ctx)
        If _scroll Is Nothing Then
            Return False
        End If

        Dim stepPx As Single = ResolveScrollStepPx(PixelSnap.SafeDpi(ctx.Dpi))
        Return _scroll.CanMouseWheel(delta, stepPx)
    End Function

    ''' <summary>
    ''' A failed commit, such as an empty or rejected name, blocks the scroll so the editor stays
    ''' over its row.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
        EnsureRuntime(ctx)

        ' Commit inline rename before any list-view mutation initiated by wheel scrolling.
        If IsInlineRenameActive AndAlso Not CommitInlineRename() Then
            Return
        End If

        If _scroll Is Nothing Then
            Return
        End If

        Dim stepPx As Single = ResolveScrollStepPx(PixelSnap.SafeDpi(ctx.Dpi))
        Dim changed As Boolean = _scroll.MouseWheel(delta, stepPx)

        If changed Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' While the scrollbar claims the pointer, item hover is cleared. A hover change on the rail
    ''' alone still repaints, but item hover processing continues after it.
    ''' </summary>
    Private Function HandleScrollbarMove(ptPx As SKPoint) As Boolean
        Dim previousHover As Boolean = _scrollInteraction.IsHover

        If _scrollInteraction.HandleMove(_scroll, _lastRailRectPx, ptPx) Then
            _hoverIndex = -1
            InvalidateVisual()
            Return True
        End If

        If previousHover <> _scrollInteraction.IsHover Then
            InvalidateVisual()
        End If

        Return False
    End Function

    Private Function HandleScrollbarMouseDown(ptPx As SKPoint, dpi As Single) As Boolean
        Dim dpiSafe As Single = PixelSnap.SafeDpi(dpi)
        Dim stepPx As Single = ResolveScrollStepPx(dpiSafe)

        ' Handles a left press on the scrollbar rail, using the same step size as the wheel.
        If _scrollInteraction.HandleMouseDown(_scroll, _lastRailRectPx, ptPx, stepPx, 0.9F) Then
            _hoverIndex = -1
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' One scroll step is one visual row in the current mode: a tile row in LargeIcon and Tiles,
    ''' otherwise the configured row height, at least 1 px. With 28 dip rows at dpi 1.5, the step is
    ''' 42 px.
    ''' </summary>
    Private Function ResolveScrollStepPx(dpi As Single) As Single
        Dim dpiSafe As Single = dpi

        If dpiSafe <= 0.0F OrElse Single.IsNaN(dpiSafe) OrElse Single.IsInfinity(dpiSafe) Then
            dpiSafe = 1.0F
        End If

        Select Case _viewMode
            Case DRAVOLIOListViewMode.LargeIcon
                Return ResolveLargeIconTileSize(dpiSafe).Height
            Case DRAVOLIOListViewMode.Tiles
                Return ResolveTileRowHeight(dpiSafe)
            Case Else
                Return Math.Max(1.0F, _rowHeightDip * dpiSafe)
        End Select
    End Function

#End Region

#Region " Keyboard Input "

    ''' <summary>
    ''' Character input only matters during a rename. Otherwise it returns False so the host can
    ''' route the input elsewhere.
    ''' </summary>
    Protected Overrides Function OnTextInput(ctx As JalriRexContext, text As String) As Boolean
        If Not IsInlineRenameActive Then
            Return False
        End If

        Return HandleInlineRenameTextInput(text)
    End Function

    ''' <summary>
    ''' Escape during a column drag ends the drag before the rename editor or selection handling
    ''' sees the key.
    ''' </summary>
    Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As System.Windows.Forms.Keys) As Boolean
        If keyCode = Keys.Escape AndAlso _columnResize.IsDragging Then
            If _columnResize.EndDrag() Then
                UpdateResizeCursor()
                InvalidateVisual()
                Return True
            End If
        End If

        If IsInlineRenameActive Then
            Return HandleInlineRenameKeyDown(ctx, keyCode)
        End If

        If _items.Count <= 0 Then
            Return False
        End If

        ' F2 renames the primary selection with the base name preselected. If the rename cannot
        ' start, F2 matches no navigation case and is left unhandled.
        If keyCode = Keys.F2 Then
            Dim renameIndex As Integer = SelectedIndex

            If renameIndex >= 0 AndAlso BeginInlineRename(renameIndex, True) Then
                Return True
            End If
        End If

        Dim current As Integer = SelectedIndex

        ' With no selection, navigation starts from the first selectable item. Down, and Right in
        ' LargeIcon, then select that item itself instead of stepping past it.
        If current < 0 Then
            current = FindNextSelectable(0)
        End If

        Select Case keyCode
            Case Keys.Up
                current = FindKeyboardTargetIndex(current, -1, True)
                If current >= 0 Then
                    SelectedIndex = current
                    Return True
                End If
            Case Keys.Down
                current = If(SelectedIndex < 0, current, FindKeyboardTargetIndex(current, 1, True))
                If current >= 0 Then
                    SelectedIndex = current
                    Return True
                End If
            Case Keys.Left
                If _viewMode = DRAVOLIOListViewMode.LargeIcon Then
                    current = FindKeyboardTargetIndex(current, -1, False)
                    If current >= 0 Then
                        SelectedIndex = current
                        Return True
                    End If
                End If
            Case Keys.Right
                If _viewMode = DRAVOLIOListViewMode.LargeIcon Then
                    current = If(SelectedIndex < 0, current, FindKeyboardTargetIndex(current, 1, False))
                    If current >= 0 Then
                        SelectedIndex = current
                        Return True
                    End If
                End If
            Case Keys.Home
                current = FindNextSelectable(0)
                If current >= 0 Then
                    SelectedIndex = current
                    Return True
                End If
            Case Keys.End
                current = FindPreviousSelectable(_items.Count - 1)
                If current >= 0 Then
                    SelectedIndex = current
                    Return True
                End If
            ' Space is consumed so it reaches no other handler while no rename is active.
            Case Keys.Space
                Return True
            Case Keys.Enter
                If SelectedIndex >= 0 AndAlso SelectedIndex < _items.Count AndAlso _items(SelectedIndex) IsNot Nothing AndAlso _items(SelectedIndex).IsSelectable Then
                    RaiseEvent ItemActivated(Me, EventArgs.Empty)
                    Return True
                End If
            ' Ctrl+A selects every enabled item and reports handled only when this changed the
            ' selection.
            Case Keys.A
                If (Control.ModifierKeys And Keys.Control) = Keys.Control Then
                    Dim changed As Boolean = _selection.SelectAllEnabled(_items.Count, AddressOf IsItemEnabled)
                    If changed Then
                        MarkSelectionSnapshotDirty()
                        RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                        InvalidateVisual()
                    End If

                    Return changed
                End If
            ' Escape clears the selection and reports handled only if something was selected.
            Case Keys.Escape
                Dim cleared As Boolean = _selection.Clear()
                If cleared Then
                    MarkSelectionSnapshotDirty()
                    RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If

                Return cleared
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Steps by one item, or by one grid row of cols items for vertical moves in LargeIcon, and
    ''' skips unselectable items at the same stride. A start outside the list begins just beyond the
    ''' end it moves away from. Example: with 4 columns and current 5, Down tries 9, then 13 if 9 is
    ''' unselectable. Dpi comes from the host context, falling back to 1.
    ''' </summary>
    Private Function FindKeyboardTargetIndex(currentIndex As Integer, direction As Integer, vertical As Boolean) As Integer
        If _items.Count <= 0 Then
            Return -1
        End If

        If direction = 0 Then
            Return -1
        End If

        Dim probe As Integer = currentIndex
        If probe < 0 OrElse probe >= _items.Count Then
            probe = If(direction > 0, -1, _items.Count)
        End If

        Dim stepValue As Integer = direction

        If _viewMode = DRAVOLIOListViewMode.LargeIcon AndAlso vertical Then
            Dim dpiForNav As Single = 1.0F

            Try
                If Host IsNot Nothing AndAlso Host.Context IsNot Nothing Then
                    dpiForNav = PixelSnap.SafeDpi(Host.Context.Dpi)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "FindKeyboardTargetIndex", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\Input\DRAVOLIOListView.Input.vb", 631)
                dpiForNav = 1.0F
            End Try

            Dim largeTileSize As SKSize = ResolveLargeIconTileSize(dpiForNav)
            Dim cols As Integer = ResolveLargeIconColumnCount(largeTileSize.Width)
            If cols > 0 Then
                stepValue = direction * cols
            End If
        End If

        Dim target As Integer = probe + stepValue

        While target >= 0 AndAlso target < _items.Count
            If _items(target) IsNot Nothing AndAlso _items(target).IsSelectable Then
                Return target
            End If

            target += stepValue
        End While

        Return -1
    End Function

    ''' <summary>
    ''' Scans forward from startIndex (negative values start at 0) for the first selectable item, or
    ''' returns -1.
    ''' </summary>
    Private Function FindNextSelectable(startIndex As Integer) As Integer
        If _items.Count <= 0 Then
            Return -1
        End If

        For i As Integer = Math.Max(0, startIndex) To _items.Count - 1
            If _items(i) IsNot Nothing AndAlso _items(i).IsSelectable Then
                Return i
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Scans backward from startIndex (values past the end start at the last item) for the first
    ''' selectable item, or returns -1.
    ''' </summary>
    Private Function FindPreviousSelectable(startIndex As Integer) As Integer
        If _items.Count <= 0 Then
            Return -1
        End If

        For i As Integer = Math.Min(_items.Count - 1, startIndex) To 0 Step -1
            If _items(i) IsNot Nothing AndAlso _items(i).IsSelectable Then
                Return i
            End If
        Next

        Return -1
    End Function

#End Region

#Region " Cursor Policy "

    ''' <summary>
    ''' The horizontal resize cursor shows while dragging a column edge or hovering one.
    ''' </summary>
    Private Sub UpdateResizeCursor()
        If _columnResize Is Nothing Then
            ResetResizeCursor()
            Return
        End If

        DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(_columnResize.IsDragging OrElse _columnResize.HoverColumnIndex >= 0)
    End Sub

    Private Sub ResetResizeCursor()
        DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(False)
    End Sub

#End Region

End Class

End Namespace
