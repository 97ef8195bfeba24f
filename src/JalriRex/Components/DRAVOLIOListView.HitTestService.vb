' Turns a pixel pointer position into a header column index or an item index, returning -1 for any
' miss, degenerate input or non-selectable item. Header hits build the column rects with the
' layout engine and convert the visible index of the hit rect back to a full-list column index.
' Item hits depend on the view mode: LargeIcon tests a grid of tiles limited to the scroll
' adapter's visible row range, while every other mode walks rows from the top using per-row
' heights. Sizes that depend on the owning control arrive through the delegates, so the service
' keeps no state between calls.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports JalriRex.General
Imports JalriRex.SkiaScroll

Namespace JalriRex.Components

    Friend NotInheritable Class DRAVOLIOListViewHitTestService

        Private Sub New()
        End Sub

        Public Shared Function HitTestHeaderColumnIndex(
            ptPx As SKPoint,
            headerRectPx As SKRect,
            columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
            dpi As Single
        ) As Integer

            ' Size and containment are checked first, so no layout is built for points outside the
            ' header.
            If headerRectPx.Width <= 1.0F OrElse headerRectPx.Height <= 1.0F Then Return -1
            If Not headerRectPx.Contains(ptPx.X, ptPx.Y) Then Return -1

            ' The rects are rebuilt on every call from the current columns and dpi, so the hit
            ' areas follow the current widths and visibility.
            Dim rects As List(Of SKRect) = DRAVOLIOListViewColumnLayoutEngine.BuildColumnRects(headerRectPx, columns, dpi)
            If rects Is Nothing OrElse rects.Count <= 0 Then Return -1

            For i As Integer = 0 To rects.Count - 1
                If rects(i).Contains(ptPx.X, ptPx.Y) Then
                    ' i counts visible columns only, so it has to be mapped back before it can
                    ' index the full column list.
                    Return DRAVOLIOListViewColumnLayoutEngine.GetActualColumnIndexFromVisibleIndex(columns, i)
                End If
            Next

            Return -1
        End Function

        Public Shared Function HitTestItemIndex(
            ptPx As SKPoint,
            viewMode As DRAVOLIOListViewMode,
            rowsViewportPx As SKRect,
            items As IReadOnlyList(Of DRAVOLIOListViewItem),
            scroll As SkiaScrollAdapter,
            dpi As Single,
            resolveRowHeightPx As ResolveRowHeightPxDelegate,
            resolveTileRowHeightPx As ResolveTileRowHeightPxDelegate,
            resolveLargeIconTileSizePx As ResolveLargeIconTileSizePxDelegate,
            resolveLargeIconColumnCount As ResolveLargeIconColumnCountDelegate
        ) As Integer

            If items Is Nothing OrElse items.Count <= 0 Then Return -1
            If scroll Is Nothing Then Return -1
            If rowsViewportPx.Width <= 1.0F OrElse rowsViewportPx.Height <= 1.0F Then Return -1
            If Not rowsViewportPx.Contains(ptPx.X, ptPx.Y) Then Return -1

            ' Only LargeIcon uses grid hit testing, and all other modes share the linear row walk.
            Select Case viewMode
                Case DRAVOLIOListViewMode.LargeIcon
                    Return HitTestLargeIconItemIndex(
                        ptPx,
                        rowsViewportPx,
                        items,
                        scroll,
                        dpi,
                        resolveLargeIconTileSizePx,
                        resolveLargeIconColumnCount
                    )

                Case Else
                    Return HitTestLinearItemIndex(
                        ptPx,
                        rowsViewportPx,
                        items,
                        scroll,
                        dpi,
                        resolveRowHeightPx
                    )
            End Select
        End Function

        Private Shared Function HitTestLinearItemIndex(
            ptPx As SKPoint,
            rowsViewportPx As SKRect,
            items As IReadOnlyList(Of DRAVOLIOListViewItem),
            scroll As SkiaScrollAdapter,
            dpi As Single,
            resolveRowHeightPx As ResolveRowHeightPxDelegate
        ) As Integer

            If items Is Nothing OrElse items.Count <= 0 Then Return -1
            If scroll Is Nothing Then Return -1
            If resolveRowHeightPx Is Nothing Then Return -1

            Dim d As Single = dpi
            If d <= 0.0F OrElse Single.IsNaN(d) OrElse Single.IsInfinity(d) Then d = 1.0F

            Dim scrollO As Single = 0.0F
            ' If reading Offset throws, the offset is taken as 0 and hit testing goes on as if the
            ' list were not scrolled.
            Try
                scrollO = scroll.Offset
            Catch
                scrollO = 0.0F
            End Try

            ' Row 0 starts Offset pixels above the viewport top. For example, with top 100, offset
            ' 30 and rows 20 high, row 0 spans 70–90 and row 1 spans 90–110, so y = 95 hits index
            ' 1.
            Dim yCursor As Single = rowsViewportPx.Top - scrollO

            For i As Integer = 0 To items.Count - 1
                Dim rh As Single = resolveRowHeightPx(i, d)
                ' Invalid heights count as 1 px, so the cursor always moves down and each row gets
                ' its own band.
                If rh <= 0.0F OrElse Single.IsNaN(rh) OrElse Single.IsInfinity(rh) Then rh = 1.0F

                Dim bounds As New SKRect(rowsViewportPx.Left, yCursor, rowsViewportPx.Right, yCursor + rh)

                If bounds.Contains(ptPx.X, ptPx.Y) Then
                    ' A hit on a null, disabled or group-header row ends the search with -1
                    ' instead of going on to another row.
                    If items(i) Is Nothing OrElse Not items(i).IsSelectable Then Return -1
                    Return i
                End If

                yCursor += rh

                ' The point lies inside the viewport, so no row that starts below its bottom can
                ' contain it.
                If yCursor > rowsViewportPx.Bottom Then Exit For
            Next

            Return -1
        End Function

        Private Shared Function HitTestLargeIconItemIndex(
            ptPx As SKPoint,
            rowsViewportPx As SKRect,
            items As IReadOnlyList(Of DRAVOLIOListViewItem),
            scroll As SkiaScrollAdapter,
            dpi As Single,
            resolveLargeIconTileSizePx As ResolveLargeIconTileSizePxDelegate,
            resolveLargeIconColumnCount As ResolveLargeIconColumnCountDelegate
        ) As Integer

            If items Is Nothing OrElse items.Count <= 0 Then Return -1
            If scroll Is Nothing Then Return -1
            If resolveLargeIconTileSizePx Is Nothing Then Return -1
            If resolveLargeIconColumnCount Is Nothing Then Return -1

            Dim d As Single = dpi
            If d <= 0.0F OrElse Single.IsNaN(d) OrElse Single.IsInfinity(d) Then d = 1.0F

            Dim tile As SKSize = resolveLargeIconTileSizePx(d)
            If tile.Width <= 1.0F OrElse tile.Height <= 1.0F Then Return -1

            ' The column count comes from the tile width through the delegate, and a count of zero
            ' or less means no grid.
            Dim cols As Integer = resolveLargeIconColumnCount(tile.Width)
            If cols <= 0 Then Return -1

            ' The ceiling keeps a partial last row, for example 10 items in 4 columns give 3 rows.
            Dim totalRows As Integer = CInt(Math.Ceiling(CDbl(items.Count) / CDbl(cols)))
            ' The adapter limits the search to the rows it reports as visible, and StartY is used
            ' as the top of row FirstIndex.
            Dim visible As SkiaScrollAdapter.VisibleRange = scroll.GetVisibleRange(tile.Height, totalRows)
            If visible Is Nothing Then Return -1
            If visible.FirstIndex < 0 OrElse visible.LastIndex < visible.FirstIndex Then Return -1

            Dim y As Single = visible.StartY

            For r As Integer = visible.FirstIndex To visible.LastIndex
                For c As Integer = 0 To cols - 1
                    Dim idx As Integer = (r * cols) + c
                    ' This skips the empty cells of a partial last row.
                    If idx < 0 OrElse idx >= items.Count Then Continue For

                    Dim x As Single = rowsViewportPx.Left + (c * tile.Width)
                    ' Each tile is inset by 4 DIP on every side, so the gaps between tiles do not
                    ' hit. For example, at dpi 1 with 100 px tiles, column 1 hits from Left+104 to
                    ' Left+196.
                    Dim rect As New SKRect(
                        x + (4.0F * d),
                        y + (4.0F * d),
                        x + tile.Width - (4.0F * d),
                        y + tile.Height - (4.0F * d)
                    )

                    If rect.Contains(ptPx.X, ptPx.Y) Then
                        If items(idx) Is Nothing OrElse Not items(idx).IsSelectable Then Return -1
                        Return idx
                    End If
                Next

                y += tile.Height
            Next

            Return -1
        End Function

        ''' <summary>
        ''' The row-height delegate receives the item index, so rows can differ in height.
        ''' </summary>
        Public Delegate Function ResolveRowHeightPxDelegate(index As Integer, dpi As Single) As Single
        Public Delegate Function ResolveTileRowHeightPxDelegate(dpi As Single) As Single
        Public Delegate Function ResolveLargeIconTileSizePxDelegate(dpi As Single) As SKSize
        Public Delegate Function ResolveLargeIconColumnCountDelegate(tileWidthPx As Single) As Integer

    End Class

End Namespace
