' Defines the tree grid's private state records and its input handling, selection and scrolling
' logic, along with small geometry helpers. Rows form a tree of TreeGridRowState objects.
' BuildVisibleRows flattens the expanded part of that tree into a cached list tagged with depth
' and tied to _treeRevision, and keyboard, wheel and selection code all work on indices into that
' list. Pointer handling reads the TreeGridRowHit list built by the last render, so hit tests
' match what was last painted rather than the current tree. Changes to rows or expansion go
' through InvalidateTreeProjection before the projection is read again; otherwise the cached list
' is reused.
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOTreeGrid

        ''' <summary>
        ''' Per-column record. Key is fixed at construction through the auto-property backing field,
        ''' while Header and WidthWeight stay writable.
        ''' </summary>
        Private NotInheritable Class TreeGridColumnState
            ''' <summary>
            ''' Stores the values as given. Normalization of key, header and weight is done by the
            ''' caller, AddColumn.
            ''' </summary>
            Friend Sub New(key As String, header As String, widthWeight As Single)
                _Key = key
                Me.Header = header
                Me.WidthWeight = widthWeight
            End Sub

            Friend ReadOnly Property Key As String
            Friend Property Header As String
            Friend Property WidthWeight As Single
        End Class

        ''' <summary>
        ''' A node of the row tree. Parent is Nothing for roots and is set by AddChildRow for
        ''' children. Children keeps insertion order, and that order is the display order.
        ''' </summary>
        Private NotInheritable Class TreeGridRowState
            ''' <summary>
            ''' Values is always a fresh list. A null sequence yields an empty list rather than
            ''' Nothing, so DrawRow can index it after checking Count.
            ''' </summary>
            Friend Sub New(key As String, label As String, values As IEnumerable(Of String), expanded As Boolean)
                _Key = key
                Me.Label = label
                _Values = New List(Of String)()
                If values IsNot Nothing Then
                    For Each value In values
                        ' Each cell is passed through the policy's text normalizer on the way in,
                        ' so stored values are already in display form.
                        Me.Values.Add(DRAVOLIOTreeGridPolicy.NormalizeCellText(value))
                    Next
                End If
                _Children = New List(Of TreeGridRowState)()
                Me.Expanded = expanded
            End Sub

            Friend ReadOnly Property Key As String
            Friend Property Label As String
            Friend ReadOnly Property Values As List(Of String)
            Friend ReadOnly Property Children As List(Of TreeGridRowState)
            Friend Property Parent As TreeGridRowState
            Friend Property Expanded As Boolean
        End Class

        ''' <summary>
        ''' One entry of the flattened projection. Depth is 0 for roots and increases by one per
        ''' ancestor, and DrawRow uses it for indentation and depth guides.
        ''' </summary>
        Private NotInheritable Class VisibleTreeGridRow
            Friend Sub New(row As TreeGridRowState, depth As Integer)
                _Row = row
                _Depth = depth
            End Sub

            Friend ReadOnly Property Row As TreeGridRowState
            Friend ReadOnly Property Depth As Integer
        End Class

        ''' <summary>
        ''' Geometry of one painted row in pixel coordinates. RowKey is the row's canonical key.
        ''' ExpanderRect is recorded even for leaf rows, where ToggleRow simply returns False.
        ''' </summary>
        Private NotInheritable Class TreeGridRowHit
            Friend Sub New(rowKey As String, rect As SKRect, expanderRect As SKRect)
                _RowKey = rowKey
                _Rect = rect
                _ExpanderRect = expanderRect
            End Sub

            Friend ReadOnly Property RowKey As String
            Friend ReadOnly Property Rect As SKRect
            Friend ReadOnly Property ExpanderRect As SKRect
        End Class

        ''' <summary>
        ''' Tracks the row under the pointer and repaints only when the hovered key actually
        ''' changes, including the change to empty when the pointer leaves all rows.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim hit = HitTestRow(ptPx)
            Dim hoverKey As String = If(hit IsNot Nothing, hit.RowKey, String.Empty)
            If String.Equals(_hoverRowKey, hoverKey, StringComparison.Ordinal) Then Return

            _hoverRowKey = hoverKey
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Only the left button starts a press. Pressing a row records it for the click check in
        ''' OnMouseUp. Pressing empty space inside the content rect is still reported as handled so
        ''' the host treats the grid as the target.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim hit = HitTestRow(ptPx)
            If hit IsNot Nothing Then
                _pressedRowKey = hit.RowKey
                InvalidateVisual()
                Return True
            End If

            Return _contentRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' A click counts only when press and release land on the same row. _pressedRowKey is
        ''' cleared first so every exit path leaves no pressed highlight behind.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim pressedKey As String = _pressedRowKey
            _pressedRowKey = String.Empty
            Dim hit = HitTestRow(ptPx)

            If hit IsNot Nothing AndAlso String.Equals(hit.RowKey, pressedKey, StringComparison.Ordinal) Then
                ' If the release is inside the expander but ToggleRow returns False because the
                ' row is a leaf, the code falls through and selects the row instead.
                If hit.ExpanderRect.Contains(ptPx.X, ptPx.Y) AndAlso ToggleRow(hit.RowKey) Then Return True

                SetSelection(hit.RowKey, shouldRaiseEvent:=True)
                Return True
            End If

            ' The press started on a row but the release landed elsewhere. A repaint removes the
            ' pressed fill, and the event is still consumed.
            If pressedKey.Length > 0 Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Leave and cancel share one reset, so hover and pressed states never outlive the pointer
        ''' session.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ResetPointerState()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ResetPointerState()
        End Sub

        ''' <summary>
        ''' Only the pressed state is dropped here. Hover is kept because the pointer may still be
        ''' over the grid.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            _pressedRowKey = String.Empty
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' _gridRect and the viewport capacity come from the last paint. Before the first render
        ''' _gridRect is empty, so no point is claimed.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            Return Visible AndAlso Enabled AndAlso _gridRect.Contains(ptPx.X, ptPx.Y) AndAlso HasScrollableRowViewport()
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False
            Return CanScrollRowViewport(delta)
        End Function

        ''' <summary>
        ''' Each wheel event moves exactly one row regardless of the delta's magnitude. A negative
        ''' delta scrolls toward later rows and is clamped at the max top index; a positive delta
        ''' scrolls back toward row 0.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
            If Not CanScrollRowViewport(delta) Then Return

            Dim previousTopRowIndex As Integer = _topRowIndex
            If delta < 0 Then
                _topRowIndex = Math.Min(ResolveRowViewportMaxTop(), _topRowIndex + 1)
            ElseIf delta > 0 Then
                _topRowIndex = Math.Max(0, _topRowIndex - 1)
            End If

            If previousTopRowIndex <> _topRowIndex Then InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Navigation works on visible rows only. If the selection is hidden or empty, movement
        ''' starts from index 0. Left and Right report handled only when they collapsed, expanded or
        ''' moved the selection; otherwise the key is left to the host.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If Not Enabled OrElse RowCount = 0 Then Return False

            Dim visibleRows As List(Of VisibleTreeGridRow) = BuildVisibleRows()
            If visibleRows.Count = 0 Then Return False

            Dim currentIndex As Integer = FindVisibleIndex(_selectedRowKey, visibleRows)
            If currentIndex < 0 Then currentIndex = 0

            Select Case keyCode
                Case Keys.Up
                    SelectVisibleIndex(Math.Max(0, currentIndex - 1), visibleRows)
                    Return True
                Case Keys.Down
                    SelectVisibleIndex(Math.Min(visibleRows.Count - 1, currentIndex + 1), visibleRows)
                    Return True
                Case Keys.Home
                    SelectVisibleIndex(0, visibleRows)
                    Return True
                Case Keys.End
                    SelectVisibleIndex(visibleRows.Count - 1, visibleRows)
                    Return True
                Case Keys.Left
                    ' The policy's right-to-left flag swaps the meaning of Left and Right inside
                    ' the helpers, so Left in RTL expands or moves to a child.
                    If CollapseOrMoveToParent(visibleRows(currentIndex).Row, DRAVOLIOTreeGridPolicy.ResolveRightToLeft()) Then Return True
                Case Keys.Right
                    If ExpandOrMoveToChild(visibleRows(currentIndex).Row, DRAVOLIOTreeGridPolicy.ResolveRightToLeft()) Then Return True
            End Select

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
        End Function

        ''' <summary>
        ''' Collapses an expanded parent first. A second press then moves the selection to the
        ''' parent. A collapsed or leaf root row returns False.
        ''' </summary>
        Private Function CollapseOrMoveToParent(row As TreeGridRowState, isRtl As Boolean) As Boolean
            ' In RTL this delegates with isRtl False. Passing False is what keeps the two helpers
            ' from calling each other forever.
            If isRtl Then Return ExpandOrMoveToChild(row, False)

            If row.Children.Count > 0 AndAlso row.Expanded Then
                SetRowExpanded(row.Key, False)
                Return True
            End If

            ' Moving to the parent needs no re-expansion because a visible child implies its
            ' parent is expanded.
            If row.Parent IsNot Nothing Then
                SetSelection(row.Parent.Key, shouldRaiseEvent:=True)
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Mirror of CollapseOrMoveToParent. A collapsed parent is expanded first, a second press
        ''' selects its first child, and a leaf returns False.
        ''' </summary>
        Private Function ExpandOrMoveToChild(row As TreeGridRowState, isRtl As Boolean) As Boolean
            If isRtl Then Return CollapseOrMoveToParent(row, False)
            If row.Children.Count = 0 Then Return False

            If Not row.Expanded Then
                SetRowExpanded(row.Key, True)
                Return True
            End If

            ' Children(0) is visible at this point because the row is expanded and was itself
            ' visible.
            SetSelection(row.Children(0).Key, shouldRaiseEvent:=True)
            Return True
        End Function

        ''' <summary>
        ''' Callers already clamp the index. The policy clamp is a second guard, and a negative
        ''' result means nothing is selected.
        ''' </summary>
        Private Sub SelectVisibleIndex(index As Integer, visible As List(Of VisibleTreeGridRow))
            If visible Is Nothing OrElse visible.Count = 0 Then Return

            Dim clampedIndex As Integer = DRAVOLIOTreeGridPolicy.ClampIndex(index, visible.Count)
            If clampedIndex >= 0 Then SetSelection(visible(clampedIndex).Row.Key, shouldRaiseEvent:=True)
        End Sub

        ''' <summary>
        ''' Resolves the key through the case-insensitive lookup and stores the row's canonical key,
        ''' so later ordinal comparisons in painting and the visible index map match. Unknown keys
        ''' are ignored.
        ''' </summary>
        Private Sub SetSelection(rowKey As String, shouldRaiseEvent As Boolean)
            Dim row = FindRow(rowKey)
            If row Is Nothing Then Return

            Dim changed As Boolean = Not String.Equals(_selectedRowKey, row.Key, StringComparison.Ordinal)
            _selectedRowKey = row.Key
            ' NormalizeViewState scrolls _topRowIndex so the newly selected row falls inside the
            ' viewport. It does not expand ancestors; SelectRow does that beforehand.
            NormalizeViewState()
            InvalidateVisual()

            ' The event fires only for a real change, so reselecting the current row from a click
            ' or key is silent.
            If changed AndAlso shouldRaiseEvent Then RaiseSelectedRowChangedSafe()
        End Sub

        ''' <summary>
        ''' Brings selection and scroll back in line with the current projection. An empty
        ''' projection clears both. A selection that is empty or hidden, for example under a
        ''' collapsed ancestor, falls back to the first visible row, and that fallback raises no
        ''' SelectedRowChanged.
        ''' </summary>
        Private Sub NormalizeViewState()
            Dim visibleRows As List(Of VisibleTreeGridRow) = BuildVisibleRows()
            If visibleRows.Count = 0 Then
                _selectedRowKey = String.Empty
                _topRowIndex = 0
                Return
            End If

            If _selectedRowKey.Length = 0 OrElse FindVisibleIndex(_selectedRowKey, visibleRows) < 0 Then
                _selectedRowKey = visibleRows(0).Row.Key
            End If

            ' The current top is kept unless the selected row lies outside the window. See
            ' EnsureVisibleRowIndex for how far it moves.
            _topRowIndex = EnsureVisibleRowIndex(FindVisibleIndex(_selectedRowKey, visibleRows), _topRowIndex, visibleRows.Count, _rowViewportCapacity)
        End Sub

        ''' <summary>
        ''' Returns the shared cached list, not a copy. It is rebuilt only when
        ''' _visibleRowsCacheRevision differs from _treeRevision, so callers must not modify it and
        ''' see rebuilt contents after the next invalidation.
        ''' </summary>
        Private Function BuildVisibleRows() As List(Of VisibleTreeGridRow)
            If _visibleRowsCacheRevision <> _treeRevision Then
                _visibleRowsCache.Clear()
                _visibleRowIndexByKey.Clear()

                ' An explicit stack gives a depth-first pre-order walk without recursion. Pushing
                ' roots and children in reverse makes them pop in their stored order. Example:
                ' A(expanded; A1, A2) and B give A:0, A1:1, A2:1, B:0.
                Dim pending As New Stack(Of KeyValuePair(Of TreeGridRowState, Integer))()
                For rootIndex As Integer = _roots.Count - 1 To 0 Step -1
                    pending.Push(New KeyValuePair(Of TreeGridRowState, Integer)(_roots(rootIndex), 0))
                Next

                While pending.Count > 0
                    Dim entry = pending.Pop()
                    Dim row As TreeGridRowState = entry.Key
                    If row IsNot Nothing Then
                        ' The index map is filled alongside the list, so FindVisibleIndex is a
                        ' dictionary lookup instead of a scan.
                        _visibleRowIndexByKey(row.Key) = _visibleRowsCache.Count
                        _visibleRowsCache.Add(New VisibleTreeGridRow(row, entry.Value))

                        ' Children of collapsed rows are never pushed, which hides whole subtrees
                        ' regardless of their own Expanded flags.
                        If row.Expanded AndAlso row.Children.Count > 0 Then
                            For childIndex As Integer = row.Children.Count - 1 To 0 Step -1
                                pending.Push(New KeyValuePair(Of TreeGridRowState, Integer)(row.Children(childIndex), entry.Value + 1))
                            Next
                        End If
                    End If
                End While

                _visibleRowsCacheRevision = _treeRevision
            End If

            Return _visibleRowsCache
        End Function

        ''' <summary>
        ''' Walks from the parent up to the root and expands any collapsed ancestor. It returns True
        ''' if anything changed, so the caller knows to invalidate the projection. The row itself is
        ''' not expanded.
        ''' </summary>
        Private Function EnsureAncestorsExpanded(row As TreeGridRowState) As Boolean
            Dim changed As Boolean = False
            Dim ancestor As TreeGridRowState = row.Parent

            While ancestor IsNot Nothing
                If Not ancestor.Expanded Then
                    ancestor.Expanded = True
                    changed = True
                End If
                ancestor = ancestor.Parent
            End While

            Return changed
        End Function

        ''' <summary>
        ''' Column keys are matched after trimming and ignoring case, and a null key is treated as
        ''' empty.
        ''' </summary>
        Private Function FindColumn(columnKey As String) As TreeGridColumnState
            Dim key As String = If(columnKey, String.Empty).Trim()

            For Each column In _columns
                If String.Equals(column.Key, key, StringComparison.OrdinalIgnoreCase) Then Return column
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Lookup is trimmed and case-insensitive through _rowLookup. Null or blank keys return
        ''' Nothing without touching the dictionary.
        ''' </summary>
        Private Function FindRow(rowKey As String) As TreeGridRowState
            Dim key As String = If(rowKey, String.Empty).Trim()
            If key.Length = 0 Then Return Nothing

            Dim row As TreeGridRowState = Nothing
            If _rowLookup.TryGetValue(key, row) Then Return row

            Return Nothing
        End Function

        ''' <summary>
        ''' Advances the revision so the next BuildVisibleRows rebuilds.
        ''' </summary>
        Private Sub InvalidateTreeProjection(reason As String)
            ' At Integer.MaxValue the counter wraps to 0 and the cache revision is set to -1. The
            ' two values then still differ, and the increment can never overflow.
            If _treeRevision = Integer.MaxValue Then
                _treeRevision = 0
                _visibleRowsCacheRevision = -1
            Else
                _treeRevision += 1
            End If

            ' The cache is emptied immediately as well, so nothing reads stale entries even before
            ' the rebuild.
            _visibleRowsCache.Clear()
            _visibleRowIndexByKey.Clear()
        End Sub

        ''' <summary>
        ''' Recursive pre-order walk over every row, including children of collapsed rows, appending
        ''' canonical keys to the caller's list.
        ''' </summary>
        Private Sub CollectRowKeys(rows As IEnumerable(Of TreeGridRowState), keys As List(Of String))
            For Each row In rows
                keys.Add(row.Key)
                CollectRowKeys(row.Children, keys)
            Next
        End Sub

        ''' <summary>
        ''' Computes the top row index that keeps selectedIndex inside a window of visibleCapacity
        ''' rows. Example: 10 rows, capacity 4, top 0, selected 6 gives a max top of 6; because 6 ≥
        ''' 0 + 4, the result is min(6, 6 − 4 + 1) = 3, so rows 3 to 6 show.
        ''' </summary>
        Private Shared Function EnsureVisibleRowIndex(selectedIndex As Integer,
                                                      currentTopIndex As Integer,
                                                      visibleRowCount As Integer,
                                                      visibleCapacity As Integer) As Integer
            If visibleRowCount <= 0 Then Return 0

            ' Capacity below 1 is treated as 1, so the arithmetic never divides the window into
            ' nothing.
            Dim capacity As Integer = Math.Max(1, visibleCapacity)
            Dim maxTopIndex As Integer = Math.Max(0, visibleRowCount - capacity)
            Dim topIndex As Integer = Math.Max(0, Math.Min(currentTopIndex, maxTopIndex))

            If selectedIndex < 0 Then Return topIndex
            ' A selection above the window scrolls so it becomes the top row.
            If selectedIndex < topIndex Then Return Math.Max(0, selectedIndex)
            ' A selection below the window scrolls the least amount needed so it becomes the last
            ' row.
            If selectedIndex >= topIndex + capacity Then Return Math.Max(0, Math.Min(maxTopIndex, selectedIndex - capacity + 1))

            Return topIndex
        End Function

        ''' <summary>
        ''' Scrolling is possible only when visible rows exceed the capacity from the last paint,
        ''' for example 5 rows against capacity 4.
        ''' </summary>
        Private Function HasScrollableRowViewport() As Boolean
            Return BuildVisibleRows().Count > Math.Max(1, _rowViewportCapacity)
        End Function

        ''' <summary>
        ''' Example: 10 visible rows with capacity 4 give a max top of 6. Counts at or below
        ''' capacity give 0.
        ''' </summary>
        Private Function ResolveRowViewportMaxTop() As Integer
            Return Math.Max(0, BuildVisibleRows().Count - Math.Max(1, _rowViewportCapacity))
        End Function

        ''' <summary>
        ''' Mirrors the direction rules of OnMouseWheel, so the host is told whether a wheel event
        ''' would actually move the viewport.
        ''' </summary>
        Private Function CanScrollRowViewport(delta As Integer) As Boolean
            If delta = 0 Then Return False

            Dim maxTopIndex As Integer = ResolveRowViewportMaxTop()
            If maxTopIndex <= 0 Then Return False
            If delta < 0 Then Return _topRowIndex < maxTopIndex
            If delta > 0 Then Return _topRowIndex > 0

            Return False
        End Function

        ''' <summary>
        ''' The list argument is only checked for Nothing. The index comes from
        ''' _visibleRowIndexByKey after BuildVisibleRows ensures the map is current. Lookup is
        ''' ordinal, so the key must be canonical.
        ''' </summary>
        Private Function FindVisibleIndex(rowKey As String, visible As List(Of VisibleTreeGridRow)) As Integer
            If visible Is Nothing Then Return -1

            BuildVisibleRows()
            Dim index As Integer = -1
            If _visibleRowIndexByKey.TryGetValue(If(rowKey, String.Empty), index) Then Return index

            Return -1
        End Function

        ''' <summary>
        ''' Scans the rects recorded by the last render. The first containing rect wins, and points
        ''' between rows or outside the painted window return Nothing.
        ''' </summary>
        Private Function HitTestRow(pt As SKPoint) As TreeGridRowHit
            For Each hit In _rowHits
                If hit.Rect.Contains(pt.X, pt.Y) Then Return hit
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Skips the repaint when there is no hover or pressed state to clear.
        ''' </summary>
        Private Sub ResetPointerState()
            If _hoverRowKey.Length = 0 AndAlso _pressedRowKey.Length = 0 Then Return

            _hoverRowKey = String.Empty
            _pressedRowKey = String.Empty
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Label width is the larger of the token minimum scaled by dpi and the preferred share of
        ''' the width, then capped at 64% of the width. The column sits on the leading edge: left in
        ''' LTR, right in RTL.
        ''' </summary>
        Private Shared Function GetLabelColumnRect(rect As SKRect, dpi As Single, isRtl As Boolean) As SKRect
            Dim labelWidth As Single = Math.Max(Values.TreeGridTokens.LabelColumnMinWidthDip * dpi, rect.Width * Values.TreeGridTokens.LabelColumnPreferredRatio)
            labelWidth = Math.Min(labelWidth, rect.Width * 0.64F)

            If isRtl Then
                Return New SKRect(rect.Right - labelWidth, rect.Top, rect.Right, rect.Bottom)
            End If

            Return New SKRect(rect.Left, rect.Top, rect.Left + labelWidth, rect.Bottom)
        End Function

        ''' <summary>
        ''' Splits the space beside the label column into value columns. The number shown is limited
        ''' by the plan and by a 72 dip minimum width. Example at dpi 1: 300 px fits floor(300/72) =
        ''' 4; with a plan max of 3 and weights 1, 2, 1, the widths are 75, 150 and 75.
        ''' </summary>
        Private Function GetVisibleValueColumnRects(rect As SKRect,
                                                    labelRect As SKRect,
                                                    dpi As Single,
                                                    isRtl As Boolean,
                                                    maxVisibleColumns As Integer) As List(Of SKRect)
            Dim result As New List(Of SKRect)()
            If _columns.Count = 0 Then Return result

            Dim valueArea As SKRect = If(isRtl,
                New SKRect(rect.Left, rect.Top, labelRect.Left, rect.Bottom),
                New SKRect(labelRect.Right, rect.Top, rect.Right, rect.Bottom))
            If valueArea.Width <= 1.0F Then Return result

            Dim minColumnWidth As Single = Math.Max(72.0F * dpi, 1.0F)
            ' At least one column is always allowed even when the area is narrower than the
            ' minimum width.
            Dim fittingColumns As Integer = Math.Max(1, CInt(Math.Floor(valueArea.Width / minColumnWidth)))
            Dim visibleColumns As Integer = Math.Max(1, Math.Min(Math.Max(1, maxVisibleColumns), fittingColumns))
            Dim maxLeftIndex As Integer = Math.Max(0, _columns.Count - visibleColumns)
            ' Side effect: the horizontal scroll offset is clamped here. Painting code that reads
            ' _leftColumnIndex relies on this call having run first in the same paint.
            _leftColumnIndex = Math.Max(0, Math.Min(_leftColumnIndex, maxLeftIndex))

            Dim columnsToDraw As Integer = Math.Min(visibleColumns, _columns.Count - _leftColumnIndex)
            If columnsToDraw <= 0 Then Return result

            ' Weights below 0.25 are raised to 0.25 both when summing and when sizing, so no
            ' column shrinks to nothing.
            Dim totalWeight As Single = 0.0F
            For i As Integer = 0 To columnsToDraw - 1
                Dim columnIndex As Integer = _leftColumnIndex + i
                totalWeight += Math.Max(0.25F, _columns(columnIndex).WidthWeight)
            Next

            If totalWeight <= 0.0F Then Return result

            Dim x As Single = valueArea.Left
            For i As Integer = 0 To columnsToDraw - 1
                ' In RTL the columns are laid out from the right end of the range so the first
                ' logical column ends up on the right.
                Dim columnIndex As Integer = If(isRtl, _leftColumnIndex + columnsToDraw - 1 - i, _leftColumnIndex + i)
                Dim columnWidth As Single = valueArea.Width * Math.Max(0.25F, _columns(columnIndex).WidthWeight) / totalWeight
                Dim columnRect As New SKRect(x, valueArea.Top, x + columnWidth, valueArea.Bottom)
                result.Add(PixelSnap.SnapRect(columnRect, dpi))
                x += columnWidth
            Next

            ' After reversing, index i again corresponds to logical column _leftColumnIndex + i in
            ' both directions.
            If isRtl Then result.Reverse()

            Return result
        End Function

        ''' <summary>
        ''' Draws a faint line on the cell's leading edge, inset 5 dip at the top and bottom, with a
        ''' stroke width of at least one pixel.
        ''' </summary>
        Private Sub DrawVerticalDivider(canvas As SKCanvas, rect As SKRect, dpi As Single, accent As SKColor, isRtl As Boolean)
            Dim x As Single = If(isRtl, rect.Right, rect.Left)

            Using dividerPaint As New SKPaint()
                dividerPaint.IsAntialias = True
                dividerPaint.Style = SKPaintStyle.Stroke
                dividerPaint.StrokeWidth = Math.Max(1.0F, dpi)
                dividerPaint.Color = accent.WithAlpha(Values.TreeGridTokens.DividerAlpha)
                canvas.DrawLine(x, rect.Top + 5.0F * dpi, x, rect.Bottom - 5.0F * dpi, dividerPaint)
            End Using
        End Sub

        Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
        End Function

        Private Shared Function InsetHorizontal(rect As SKRect, insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx, rect.Top, rect.Right - insetPx, rect.Bottom)
        End Function

        ''' <summary>
        ''' Each Raise*Safe wrapper sends handler exceptions to the input-boundary silencer with the
        ''' event name, so a throwing subscriber does not unwind the state change or paint that
        ''' raised it.
        ''' </summary>
        Private Sub RaiseTreeGridChangedSafe()
            Try
                RaiseEvent TreeGridChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTreeGrid.TreeGridChanged", NameOf(RaiseTreeGridChangedSafe))
            End Try
        End Sub

        Private Sub RaiseSelectedRowChangedSafe()
            Try
                RaiseEvent SelectedRowChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTreeGrid.SelectedRowChanged", NameOf(RaiseSelectedRowChangedSafe))
            End Try
        End Sub

        Private Sub RaiseRowExpandedChangedSafe()
            Try
                RaiseEvent RowExpandedChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTreeGrid.RowExpandedChanged", NameOf(RaiseRowExpandedChangedSafe))
            End Try
        End Sub

        ''' <summary>
        ''' Returns the manifest's default regardless of the grid's current columns or rows.
        ''' </summary>
        Friend Function CreateTreeGridReadinessManifest() As DRAVOLIOTreeGridReadinessManifest
            Return DRAVOLIOTreeGridReadinessManifest.CreateDefault()
        End Function

    End Class
End Namespace
