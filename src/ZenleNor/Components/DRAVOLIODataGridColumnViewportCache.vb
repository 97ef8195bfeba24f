' Caches per-column pixel metrics and uses them to answer total-width, pinned-count, pinned-width
' and virtualized layout queries for the grid. Every query first calls EnsureMetrics. It rebuilds
' the entries only after Invalidate, or when the column count or the DPI changes. A width or
' visibility change that keeps the count therefore needs an explicit Invalidate. ResolveLayout
' places pinned columns directly, then binary-searches the cumulative edges for the scrollable
' columns inside the viewport plus overscan. Only those columns get rectangles; the rest keep
' empty rects and -1 edges. Cache hits, misses and invalidations are reported to the performance
' system.
Imports ZenleNor.Values

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIODataGridColumnViewportCache
        ''' <summary>
        ''' There is one entry per input column, including hidden ones. A hidden entry has zero
        ''' width and left equal to right at the running total, so both edge sequences never
        ''' decrease across entries, which the binary searches depend on.
        ''' </summary>
        Private NotInheritable Class ColumnMetricEntry
            Friend Sub New(columnIndex As Integer,
                           isVisible As Boolean,
                           widthPx As Single,
                           logicalLeftPx As Single,
                           logicalRightPx As Single)

                Me.ColumnIndex = columnIndex
                Me.IsVisible = isVisible
                ' These clamps keep the width and left edge non-negative and ensure the right edge
                ' is never less than the left edge.
                Me.WidthPx = Math.Max(0.0F, widthPx)
                Me.LogicalLeftPx = Math.Max(0.0F, logicalLeftPx)
                Me.LogicalRightPx = Math.Max(Me.LogicalLeftPx, logicalRightPx)
            End Sub

            Friend ReadOnly Property ColumnIndex As Integer
            Friend ReadOnly Property IsVisible As Boolean
            Friend ReadOnly Property WidthPx As Single
            Friend ReadOnly Property LogicalLeftPx As Single
            Friend ReadOnly Property LogicalRightPx As Single
        End Class

        ''' <summary>
        ''' The position of each entry in this list equals its ColumnIndex, so _entries(i) describes
        ''' columns(i).
        ''' </summary>
        Private ReadOnly _entries As New List(Of ColumnMetricEntry)()
        Private _isDirty As Boolean = True
        ''' <summary>
        ''' The -1 values are sentinels that cannot match a real safe DPI or column count, so the
        ''' first query always misses the cache.
        ''' </summary>
        Private _cachedDpi As Single = -1.0F
        Private _cachedColumnCount As Integer = -1
        Private _totalWidthPx As Single

        ''' <summary>
        ''' EnsureMetrics compares only the dirty flag, the column count and the DPI. Callers must
        ''' therefore call this after changing a column's width or visibility.
        ''' </summary>
        Friend Sub Invalidate()
            _isDirty = True
            Performance.DRAVOLIOPerformanceSystem.RecordCacheInvalidated(
                Performance.DRAVOLIOPerformanceCacheKind.DataGridColumnViewport)
        End Sub

        Friend Function ResolveTotalWidthPx(columns As IReadOnlyList(Of DRAVOLIODataGridColumn), dpi As Single) As Single
            EnsureMetrics(columns, dpi)
            Return _totalWidthPx
        End Function

        ''' <summary>
        ''' Same rules as DRAVOLIODataGridPinnedColumnPolicy.ResolvePinnedLeadingColumnCount, read from
        ''' cached widths. The result is the first visible column's index plus one, so hidden
        ''' columns before it count as pinned and add no width.
        ''' </summary>
        Friend Function ResolvePinnedLeadingColumnCount(columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
                                                        totalContentWidthPx As Single,
                                                        viewportWidthPx As Single,
                                                        dpi As Single) As Integer
            EnsureMetrics(columns, dpi)
            ' Content within half a pixel of the viewport counts as fitting, matching the overflow
            ' test in DRAVOLIODataGridHorizontalViewport.
            If _entries.Count = 0 OrElse totalContentWidthPx <= viewportWidthPx + 0.5F Then
                Return 0
            End If

            Dim firstVisibleColumn As ColumnMetricEntry = Nothing
            For Each entry In _entries
                If entry.IsVisible Then
                    firstVisibleColumn = entry
                    Exit For
                End If
            Next

            ' A zero-width first visible column cannot serve as a pinned rail.
            If firstVisibleColumn Is Nothing OrElse firstVisibleColumn.WidthPx <= 0.0F Then
                Return 0
            End If

            Dim safeDpi = ResolveSafeDpi(dpi)
            ' If the first visible column would take more than the token's share of the viewport,
            ' pinning is refused.
            Dim maximumAllowedWidth = viewportWidthPx * DataGridTokens.PinnedColumnMaxViewportRatio
            If firstVisibleColumn.WidthPx > maximumAllowedWidth Then
                Return 0
            End If

            Dim minimumScrollableWidth = DataGridTokens.ToPx(DataGridTokens.PinnedColumnMinimumScrollableViewportDip, safeDpi)
            ' Pinning must leave at least the minimum scrollable width; otherwise the scrollable
            ' area would be too narrow to use.
            If viewportWidthPx - firstVisibleColumn.WidthPx < minimumScrollableWidth Then
                Return 0
            End If

            ' Adding one turns the index into a count, so any hidden columns before the first
            ' visible one are included in the pinned range.
            Return firstVisibleColumn.ColumnIndex + 1
        End Function

        Friend Function ResolvePinnedWidthPx(columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
                                             pinnedLeadingColumnCount As Integer,
                                             dpi As Single) As Single
            EnsureMetrics(columns, dpi)
            Return ResolvePinnedWidthFromMetrics(pinnedLeadingColumnCount)
        End Function

        Friend Function ResolveLayout(columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
                                      contentRectPx As SkiaSharp.SKRect,
                                      dpi As Single,
                                      horizontalOffsetPx As Single,
                                      pinnedLeadingColumnCount As Integer) As DRAVOLIODataGridColumnLayout
            EnsureMetrics(columns, dpi)
            Dim columnCount = If(columns Is Nothing, 0, columns.Count)
            Dim columnRects As New List(Of SkiaSharp.SKRect)(columnCount)
            Dim logicalLeftEdges As New List(Of Single)(columnCount)
            Dim logicalRightEdges As New List(Of Single)(columnCount)
            ' All three lists are pre-filled with placeholders so that the indexed assignments
            ' below are always in range and unrealized columns stay empty.
            For index = 0 To columnCount - 1
                columnRects.Add(SkiaSharp.SKRect.Empty)
                logicalLeftEdges.Add(-1.0F)
                logicalRightEdges.Add(-1.0F)
            Next
            ' For no columns or a degenerate content rect, requested pinning is ignored and the
            ' plan is empty, but the cached total width is still reported for scroll extents.
            If columnCount = 0 OrElse contentRectPx.Width <= 0 OrElse contentRectPx.Height <= 0 Then
                Return New DRAVOLIODataGridColumnLayout(
                    columnRects,
                    logicalLeftEdges,
                    logicalRightEdges,
                    _totalWidthPx,
                    contentRectPx,
                    0,
                    0.0F,
                    DRAVOLIODataGridColumnRealizationPlan.Empty)
            End If

            Dim safeDpi = ResolveSafeDpi(dpi)
            Dim scrollOffset = Math.Max(0.0F, horizontalOffsetPx)
            Dim pinnedCount = Math.Min(Math.Max(0, pinnedLeadingColumnCount), columnCount)
            Dim pinnedWidth = ResolvePinnedWidthFromMetrics(pinnedCount)
            Dim scrollableViewportWidth = Math.Max(0.0F, contentRectPx.Width - pinnedWidth)
            Dim layoutOverscan = Math.Max(0.0F, DataGridTokens.ToPx(DataGridTokens.ColumnVirtualizationOverscanDip, safeDpi))
            Dim firstScrollableIndex As Integer = -1
            Dim lastScrollableIndex As Integer = -1
            Dim realizedColumnIndices As New List(Of Integer)()

            ' Pinned columns are placed at contentRect.Left plus their logical left edge,
            ' independent of the scroll offset. This works because they come first and their
            ' logical edges therefore run from zero across the pinned band.
            For Each entry In _entries
                If Not entry.IsVisible OrElse entry.ColumnIndex >= pinnedCount Then
                    Continue For
                End If

                realizedColumnIndices.Add(entry.ColumnIndex)
                Dim rectLeft = contentRectPx.Left + entry.LogicalLeftPx
                columnRects(entry.ColumnIndex) = New SkiaSharp.SKRect(
                    rectLeft,
                    contentRectPx.Top,
                    rectLeft + entry.WidthPx,
                    contentRectPx.Bottom)
                logicalLeftEdges(entry.ColumnIndex) = entry.LogicalLeftPx
                logicalRightEdges(entry.ColumnIndex) = entry.LogicalRightPx
            Next

            ' The search window covers the logical range of the scroll offset plus the viewport,
            ' widened by overscan. For example, with pinned width 80, offset 200, scrollable width
            ' 400 and overscan 40, the window is 240 to 720.
            If scrollableViewportWidth > 0.0F Then
                ' Max keeps the window start at or after the pinned band when the offset is
                ' smaller than the overscan.
                Dim firstVisibleLogicalX = Math.Max(pinnedWidth,
                                                    pinnedWidth + scrollOffset - layoutOverscan)
                Dim lastVisibleLogicalX = pinnedWidth + scrollOffset +
                                          scrollableViewportWidth + layoutOverscan
                firstScrollableIndex = FindFirstScrollableColumnIndex(
                    firstVisibleLogicalX,
                    pinnedCount)
                lastScrollableIndex = FindLastScrollableColumnIndex(
                    lastVisibleLogicalX,
                    pinnedCount)
            End If

            If firstScrollableIndex >= 0 AndAlso
               lastScrollableIndex >= firstScrollableIndex Then
                ' Columns in the found range that are hidden or pinned are skipped, so only
                ' visible scrollable columns are realized.
                For scrollableIndex = firstScrollableIndex To _
                    Math.Min(lastScrollableIndex, _entries.Count - 1)
                    Dim entry = _entries(scrollableIndex)
                    If Not entry.IsVisible OrElse entry.ColumnIndex < pinnedCount Then
                        Continue For
                    End If

                    realizedColumnIndices.Add(entry.ColumnIndex)
                    ' This reduces to contentLeft + LogicalLeft - offset. For example, LogicalLeft
                    ' 300, offset 200 and contentLeft 0 place the column at x=100, just right of
                    ' an 80 px pinned band.
                    Dim logicalScrollableLeft = entry.LogicalLeftPx - pinnedWidth
                    Dim rectLeft = contentRectPx.Left + pinnedWidth +
                                   logicalScrollableLeft - scrollOffset
                    columnRects(entry.ColumnIndex) = New SkiaSharp.SKRect(
                        rectLeft,
                        contentRectPx.Top,
                        rectLeft + entry.WidthPx,
                        contentRectPx.Bottom)
                    logicalLeftEdges(entry.ColumnIndex) = entry.LogicalLeftPx
                    logicalRightEdges(entry.ColumnIndex) = entry.LogicalRightPx
                Next
            End If

            Dim realizationPlan As New DRAVOLIODataGridColumnRealizationPlan(
                realizedColumnIndices,
                firstScrollableIndex,
                lastScrollableIndex,
                layoutOverscan)

            Return New DRAVOLIODataGridColumnLayout(
                columnRects,
                logicalLeftEdges,
                logicalRightEdges,
                _totalWidthPx,
                contentRectPx,
                pinnedCount,
                pinnedWidth,
                realizationPlan)
        End Function

        ''' <summary>
        ''' The cache key is the dirty flag, the column count and the DPI within 0.0001. Column
        ''' identities and widths are not compared.
        ''' </summary>
        Private Sub EnsureMetrics(columns As IReadOnlyList(Of DRAVOLIODataGridColumn), dpi As Single)
            Dim safeDpi = ResolveSafeDpi(dpi)
            Dim columnCount = If(columns Is Nothing, 0, columns.Count)
            If Not _isDirty AndAlso
               _cachedColumnCount = columnCount AndAlso
               Math.Abs(_cachedDpi - safeDpi) < 0.0001F Then
                Performance.DRAVOLIOPerformanceSystem.RecordCacheHit(
                    Performance.DRAVOLIOPerformanceCacheKind.DataGridColumnViewport)
                Return
            End If

            Performance.DRAVOLIOPerformanceSystem.RecordCacheMiss(
                Performance.DRAVOLIOPerformanceCacheKind.DataGridColumnViewport)
            _entries.Clear()
            _totalWidthPx = 0.0F
            _cachedDpi = safeDpi
            _cachedColumnCount = columnCount
            If columns IsNot Nothing Then
                For index = 0 To columns.Count - 1
                    Dim column = columns(index)
                    ' Null and hidden columns get width 0 and do not advance the running total, so
                    ' the next visible column starts where the previous one ended.
                    Dim isVisible = column IsNot Nothing AndAlso column.IsVisible
                    Dim widthPx = If(isVisible, ResolveColumnWidthPx(column, safeDpi), 0.0F)
                    Dim logicalLeft = _totalWidthPx
                    Dim logicalRight = logicalLeft
                    If isVisible Then
                        logicalRight = logicalLeft + widthPx
                        _totalWidthPx = logicalRight
                    End If
                    _entries.Add(New ColumnMetricEntry(index, isVisible, widthPx, logicalLeft, logicalRight))
                Next
            End If
            _isDirty = False
        End Sub

        ''' <summary>
        ''' This sums the visible widths of the first N entries, with N clamped to the entry count.
        ''' Hidden entries in that range add nothing.
        ''' </summary>
        Private Function ResolvePinnedWidthFromMetrics(pinnedLeadingColumnCount As Integer) As Single
            If pinnedLeadingColumnCount <= 0 OrElse _entries.Count = 0 Then
                Return 0.0F
            End If

            Dim resolvedPinnedCount = Math.Min(pinnedLeadingColumnCount, _entries.Count)
            Dim pinnedWidth As Single = 0.0F
            For index = 0 To resolvedPinnedCount - 1
                Dim entry = _entries(index)
                If entry IsNot Nothing AndAlso entry.IsVisible Then
                    pinnedWidth += entry.WidthPx
                End If
            Next

            Return Math.Max(0.0F, pinnedWidth)
        End Function

        ''' <summary>
        ''' A binary search from the first non-pinned index finds the lowest entry whose right edge
        ''' reaches the threshold. It then scans forward past hidden or pinned entries. If no entry
        ''' reaches the threshold, the scan restarts at the first non-pinned index. The result is -1
        ''' only when no visible scrollable entry exists.
        ''' </summary>
        Private Function FindFirstScrollableColumnIndex(logicalRightThresholdPx As Single,
                                                        pinnedLeadingColumnCount As Integer) As Integer
            Dim searchLowerIndex = Math.Max(0, pinnedLeadingColumnCount)
            Dim searchUpperIndex = _entries.Count - 1
            Dim firstCandidate As Integer = -1

            While searchLowerIndex <= searchUpperIndex
                Dim middleIndex = searchLowerIndex + (searchUpperIndex - searchLowerIndex) \ 2
                If _entries(middleIndex).LogicalRightPx >= logicalRightThresholdPx Then
                    firstCandidate = middleIndex
                    searchUpperIndex = middleIndex - 1
                Else
                    searchLowerIndex = middleIndex + 1
                End If
            End While

            If firstCandidate < 0 Then
                firstCandidate = Math.Max(0, pinnedLeadingColumnCount)
            End If

            For index = firstCandidate To _entries.Count - 1
                Dim entry = _entries(index)
                If entry.IsVisible AndAlso entry.ColumnIndex >= pinnedLeadingColumnCount Then
                    Return index
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' A binary search finds the highest entry whose left edge is at or before the threshold,
        ''' then scans backward to the nearest visible non-pinned entry. The result is -1 when even
        ''' the first scrollable entry starts past the threshold.
        ''' </summary>
        Private Function FindLastScrollableColumnIndex(logicalLeftThresholdPx As Single,
                                                       pinnedLeadingColumnCount As Integer) As Integer
            Dim searchLowerIndex = Math.Max(0, pinnedLeadingColumnCount)
            Dim searchUpperIndex = _entries.Count - 1
            Dim lastCandidate As Integer = -1

            While searchLowerIndex <= searchUpperIndex
                Dim middleIndex = searchLowerIndex + (searchUpperIndex - searchLowerIndex) \ 2
                If _entries(middleIndex).LogicalLeftPx <= logicalLeftThresholdPx Then
                    lastCandidate = middleIndex
                    searchLowerIndex = middleIndex + 1
                Else
                    searchUpperIndex = middleIndex - 1
                End If
            End While

            If lastCandidate < 0 Then
                Return -1
            End If

            For index = Math.Min(lastCandidate, _entries.Count - 1) To _
                Math.Max(0, pinnedLeadingColumnCount) Step -1
                Dim entry = _entries(index)
                If entry.IsVisible AndAlso entry.ColumnIndex >= pinnedLeadingColumnCount Then
                    Return index
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' This is the same width rule as DRAVOLIODataGridColumnLayoutEngine, so the cached and
        ''' uncached layouts agree.
        ''' </summary>
        Private Shared Function ResolveColumnWidthPx(column As DRAVOLIODataGridColumn, dpi As Single) As Single
            If column Is Nothing Then
                Return 0.0F
            End If

            Return Math.Max(column.MinWidthDip, column.WidthDip) * ResolveSafeDpi(dpi)
        End Function

        Private Shared Function ResolveSafeDpi(dpi As Single) As Single
            Return If(dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi), 1.0F, dpi)
        End Function
    End Class
End Namespace
