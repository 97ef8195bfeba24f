Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Theming

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Column Layout "

    ''' <summary>
    ''' Builds one rect per visible column across contentRect, using the layout engine with the
    ''' current _columns and dpi. DrawHeader passes the header rect and DrawDetailsRows passes the
    ''' rows viewport, so both get columns from the same inputs.
    ''' </summary>
    Private Function BuildColumnRects(contentRect As SKRect, dpi As Single) As List(Of SKRect)
        Return DRAVOLIOListViewColumnLayoutEngine.BuildColumnRects(contentRect, _columns, dpi)
    End Function

    ''' <summary>
    ''' Maps an actual index into _columns to its position among the visible columns, which is how
    ''' the per-visible-column rect lists are indexed; callers treat a negative result as having no
    ''' rect.
    ''' </summary>
    Private Function GetVisibleColumnIndex(actualColumnIndex As Integer) As Integer
        Return DRAVOLIOListViewColumnLayoutEngine.GetVisibleColumnIndex(_columns, actualColumnIndex)
    End Function

    ''' <summary>
    ''' Inverse of GetVisibleColumnIndex: turns a visible position back into an index into _columns,
    ''' through which rendering reads header text, sort state, alignment and cell text.
    ''' </summary>
    Private Function GetActualColumnIndexFromVisibleIndex(visibleIndex As Integer) As Integer
        Return DRAVOLIOListViewColumnLayoutEngine.GetActualColumnIndexFromVisibleIndex(_columns, visibleIndex)
    End Function

    ''' <summary>
    ''' Delegates to the auto-fit service with the items, the icon size for the current mode and the
    ''' current sort column and direction, and returns the service's Boolean result unchanged.
    ''' </summary>
    Private Function AutoFitColumn(columnIndex As Integer, ctx As JalriRexContext) As Boolean
        Return DRAVOLIOListViewColumnAutoFitService.AutoFitColumn(columnIndex, _columns, _items, ctx, GetItemIconSizeDip(), _sortColumnIndex, _sortDirection)
    End Function

#End Region

#Region " Hit Testing "

    ''' <summary>
    ''' Tests against _lastHeaderRectPx as cached by the last Render, so the point is resolved
    ''' against the layout that was painted rather than a freshly computed one.
    ''' </summary>
    Private Function HitTestHeaderColumnIndex(ptPx As SKPoint, dpi As Single) As Integer
        ' Only Details has a header; other modes report no header column.
        If _viewMode <> DRAVOLIOListViewMode.Details Then
            Return -1
        End If

        Return DRAVOLIOListViewHitTestService.HitTestHeaderColumnIndex(ptPx, _lastHeaderRectPx, _columns, dpi)
    End Function

    Private Function HitTestItemIndex(ctx As JalriRexContext, ptPx As SKPoint) As Integer
        If ctx Is Nothing Then
            Return -1
        End If

        ' The dpi is used only by the LargeIcon path and the fallback service; the linear path
        ' works from cached pixel rects and the scroll offset.
        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

        ' LargeIcon resolves against the grouped grid. Linear modes the coordinator supports
        ' resolve against the current plan. Anything else falls back to the shared hit-test
        ' service.
        If _viewMode = DRAVOLIOListViewMode.LargeIcon Then
            Return HitTestLargeIconGroupedItemIndex(ctx, ptPx, dpi)
        End If

        If DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLinearController(_viewMode) Then
            ' The coordinator resolves the point against the rows viewport cached by the last
            ' Render and the current scroll offset, so before the first paint this path sees an
            ' empty viewport.
            Dim index As Integer = _virtualization.ResolveLinearHitIndex(ptPx, _lastRowsViewportPx, ResolveScrollOffsetPx())

            ' Null or unselectable items report -1, the same as empty space. A right-click on one
            ' therefore becomes an empty-space request.
            If index < 0 OrElse index >= _items.Count Then
                Return -1
            End If

            If _items(index) Is Nothing OrElse Not _items(index).IsSelectable Then
                Return -1
            End If

            Return index
        End If

        Return DRAVOLIOListViewHitTestService.HitTestItemIndex(
            ptPx,
            _viewMode,
            _lastRowsViewportPx,
            _items,
            _scroll,
            dpi,
            AddressOf ResolveItemRowHeightPx,
            AddressOf ResolveTileRowHeight,
            AddressOf ResolveLargeIconTileSize,
            AddressOf ResolveLargeIconColumnCount)
    End Function

    Private Function HitTestLargeIconGroupedItemIndex(ctx As JalriRexContext, ptPx As SKPoint, dpi As Single) As Integer
        If ctx Is Nothing Then
            Return -1
        End If

        If _scroll Is Nothing Then
            Return -1
        End If

        If _items.Count <= 0 Then
            Return -1
        End If

        ' Depends on the viewport and scroll adapter from the last Render.
        If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then
            Return -1
        End If

        Dim tileSize As SKSize = ResolveLargeIconTileSize(dpi)

        If tileSize.Width <= 1.0F OrElse tileSize.Height <= 1.0F Then
            Return -1
        End If

        ' Column count is derived the same way DrawLargeIconItems derives it, so the hit grid
        ' lines up with the tiles that were painted.
        Dim cols As Integer = ResolveLargeIconColumnCount(tileSize.Width)
        If cols <= 0 Then
            cols = 1
        End If

        ' Refreshed first so the band map matches the current scroll offset and viewport before
        ' the point is resolved.
        RefreshLargeIconVirtualizationPlan(ctx, dpi)

        ' The grid left is centred the same way as in painting, and the tile pad falls back to the
        ' dip token times dpi when no layout plan exists, matching the inset applied to each
        ' painted tile.
        Dim index As Integer = _virtualization.ResolveLargeIconHitIndex(
            ptPx,
            _lastRowsViewportPx,
            ResolveScrollOffsetPx(),
            ResolveLargeIconGridLeftPx(cols, tileSize.Width),
            tileSize.Width,
            If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTilePadPx, ZenleNor.Values.CollectionTokens.LargeIconTilePadDip * dpi))

        ' Indexes outside the item list, null items and unselectable items are all reported as -1,
        ' the same answer as empty space.
        If index < 0 OrElse index >= _items.Count Then
            Return -1
        End If

        If _items(index) Is Nothing OrElse Not _items(index).IsSelectable Then
            Return -1
        End If

        Return index
    End Function

#End Region

End Class

End Namespace
