' Turns a pixel point into a header column index or a selectable item index, returning -1 for
' misses and unusable inputs. The class keeps no state: all sizing comes in as arguments or
' delegates supplied by the list view. Header hits are found among the visible column rects built
' by the layout engine, then mapped back to an index into the full column list. Item hits go
' through one entry point that rejects bad input, then picks a grid walk for LargeIcon mode or a
' row-by-row walk for every other mode. A hit on a row or tile whose item is not selectable also
' yields -1.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOListViewHitTestService

        ''' <summary>
        ''' These delegates let the caller supply tile size, column count and row heights for the
        ''' current layout and DPI.
        ''' </summary>
        Friend Delegate Function ResolveLargeIconColumnCountDelegate(tileWidthPx As Single) As Integer
        Friend Delegate Function ResolveLargeIconTileSizePxDelegate(dpi As Single) As SKSize
        Friend Delegate Function ResolveRowHeightPxDelegate(index As Integer, dpi As Single) As Single
        Friend Delegate Function ResolveTileRowHeightPxDelegate(dpi As Single) As Single

        ''' <summary>
        ''' Private constructor; the class is used only through its Shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function HitTestHeaderColumnIndex(
            ptPx As SKPoint,
            headerRectPx As SKRect,
            columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
            dpi As Single) As Integer

            ' Headers 1 pixel or less in either dimension are treated as absent.
            If headerRectPx.Width <= 1.0F OrElse headerRectPx.Height <= 1.0F Then

                Return -1

            End If

            If Not headerRectPx.Contains(ptPx.X, ptPx.Y) Then

                Return -1

            End If

            ' DRAVOLIOListViewColumnLayoutEngine.BuildColumnRects 는 이미 숨김 열을 제외한 “보이는 열 rect 배열” 을 돌려준다.
            Dim visibleColumnRectsPx As List(Of SKRect) =
                DRAVOLIOListViewColumnLayoutEngine.BuildColumnRects(headerRectPx, columns, dpi)

            If visibleColumnRectsPx Is Nothing OrElse visibleColumnRectsPx.Count <= 0 Then

                Return -1

            End If

            ' The loop index counts visible rects only, so it is passed with the full column list
            ' to GetActualColumnIndexFromVisibleIndex rather than returned directly.
            For visibleColumnIndex As Integer = 0 To visibleColumnRectsPx.Count - 1

                If visibleColumnRectsPx(visibleColumnIndex).Contains(ptPx.X, ptPx.Y) Then

                    Return DRAVOLIOListViewColumnLayoutEngine.GetActualColumnIndexFromVisibleIndex(columns, visibleColumnIndex)

                End If
            Next

            Return -1

        End Function

        ''' <summary>
        ''' Guards empty items, missing scroll, degenerate viewport and points outside the viewport
        ''' before dispatching by view mode.
        ''' </summary>
        Friend Shared Function HitTestItemIndex(
            ptPx As SKPoint,
            viewMode As DRAVOLIOListViewMode,
            rowsViewportPx As SKRect,
            items As IReadOnlyList(Of DRAVOLIOListViewItem),
            scroll As ZenleNor.SkiaScroll.SkiaScrollAdapter,
            dpi As Single,
            resolveRowHeightPx As ResolveRowHeightPxDelegate,
            resolveTileRowHeightPx As ResolveTileRowHeightPxDelegate,
            resolveLargeIconTileSizePx As ResolveLargeIconTileSizePxDelegate,
            resolveLargeIconColumnCount As ResolveLargeIconColumnCountDelegate) As Integer

            If items Is Nothing OrElse items.Count <= 0 Then

                Return -1

            End If

            If scroll Is Nothing Then

                Return -1

            End If

            If rowsViewportPx.Width <= 1.0F OrElse rowsViewportPx.Height <= 1.0F Then

                Return -1

            End If

            ' Rows are only hit inside the viewport, even though rows scrolled partly out of view
            ' extend beyond it.
            If Not rowsViewportPx.Contains(ptPx.X, ptPx.Y) Then

                Return -1

            End If

            Select Case viewMode

                Case DRAVOLIOListViewMode.LargeIcon
                    Return HitTestLargeIconItemIndex(ptPx, rowsViewportPx, items, scroll, dpi, resolveLargeIconTileSizePx, resolveLargeIconColumnCount)

                Case Else
                    Return HitTestLinearItemIndex(ptPx, rowsViewportPx, items, scroll, dpi, resolveRowHeightPx)

            End Select

        End Function

        Private Shared Function HitTestLinearItemIndex(
            ptPx As SKPoint,
            rowsViewportPx As SKRect,
            items As IReadOnlyList(Of DRAVOLIOListViewItem),
            scroll As ZenleNor.SkiaScroll.SkiaScrollAdapter,
            dpi As Single,
            resolveRowHeightPx As ResolveRowHeightPxDelegate) As Integer

            If items Is Nothing OrElse items.Count <= 0 Then

                Return -1

            End If

            If scroll Is Nothing Then

                Return -1
            End If

            If resolveRowHeightPx Is Nothing Then

                Return -1
            End If

            Dim effectiveDpi As Single = dpi

            ' An unusable DPI falls back to 1 so row heights can still be resolved.
            If effectiveDpi <= 0.0F OrElse
               Single.IsNaN(effectiveDpi) OrElse
               Single.IsInfinity(effectiveDpi) Then

                effectiveDpi = 1.0F
            End If

            ' scroll.Offset 을 기준으로:
            '   - 스크롤 오프셋을 화면 상의 top 위치로 변환(음수), 
            '   - 각 row 높이를 누적해 itemTopPx 를 구한다.

            Dim scrollOffsetPx As Single = 0.0F

            Try

                scrollOffsetPx = scroll.Offset

            Catch ex As Exception
                ' SkiaScroll.Offset 이 어떤 이유로 실패하면 방어적으로 0 사용
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "HitTestLinearItemIndex")
                scrollOffsetPx = 0.0F

            End Try

            ' Row 0's top sits above the viewport by the scroll offset; with viewport top 40 and
            ' offset 100, it starts at -60. Rows above the viewport are still walked from index 0
            ' because their heights position the later rows.
            Dim itemTopPx As Single = rowsViewportPx.Top - scrollOffsetPx

            For i As Integer = 0 To items.Count - 1

                ' Heights are resolved per index, so rows may differ in height.
                Dim rowHeightPx As Single = resolveRowHeightPx(i, effectiveDpi)

                If rowHeightPx <= 0.0F OrElse
                Single.IsNaN(rowHeightPx) OrElse
                Single.IsInfinity(rowHeightPx) Then

                    ' A bad height becomes 1 so the walk always advances.
                    rowHeightPx = 1.0F
                End If

                Dim itemRectPx As SKRect =
                    New SKRect(
                        rowsViewportPx.Left,
                        itemTopPx,
                        rowsViewportPx.Right,
                        itemTopPx + rowHeightPx
                    )

                ' Example with 30-pixel rows, top 40 and offset 100: row tops are -60, -30, 0, 30,
                ' 60, so a point at y 75 falls in row 4.
                If itemRectPx.Contains(ptPx.X, ptPx.Y) Then

                    ' 그룹 헤더 등 선택 불가 항목이면 선택 대상 아님
                    If items(i) IsNot Nothing AndAlso items(i).IsSelectable Then

                        Return i

                    End If

                    ' Rows do not overlap, so a hit on a non-selectable row, such as a group
                    ' header, ends the search with -1 instead of trying later rows.
                    Return -1

                End If

                itemTopPx += rowHeightPx

                ' 뷰포트 아래로 완전히 벗어나면 더 이상 검사할 필요 없음
                If itemTopPx > rowsViewportPx.Bottom Then

                    Exit For

                End If

            Next

            Return -1

        End Function

        Private Shared Function HitTestLargeIconItemIndex(
            ptPx As SKPoint,
            rowsViewportPx As SKRect,
            items As IReadOnlyList(Of DRAVOLIOListViewItem),
            scroll As ZenleNor.SkiaScroll.SkiaScrollAdapter,
            dpi As Single,
            resolveLargeIconTileSizePx As ResolveLargeIconTileSizePxDelegate,
            resolveLargeIconColumnCount As ResolveLargeIconColumnCountDelegate) As Integer

            If items Is Nothing OrElse items.Count <= 0 Then

                Return -1

            End If

            If scroll Is Nothing Then

                Return -1

            End If

            If resolveLargeIconTileSizePx Is Nothing Then

                Return -1

            End If

            If resolveLargeIconColumnCount Is Nothing Then

                Return -1

            End If

            Dim effectiveDpi As Single = dpi

            If effectiveDpi <= 0.0F OrElse
               Single.IsNaN(effectiveDpi) OrElse
               Single.IsInfinity(effectiveDpi) Then

                effectiveDpi = 1.0F
            End If

            Dim tileSize As SKSize = resolveLargeIconTileSizePx(effectiveDpi)

            ' Tiles 1 pixel or less in either dimension cannot be hit.
            If tileSize.Width <= 1.0F OrElse tileSize.Height <= 1.0F Then

                Return -1

            End If

            Dim columnCount As Integer = resolveLargeIconColumnCount(tileSize.Width)

            If columnCount <= 0 Then

                Return -1

            End If

            ' VB's / is floating division here, so Ceiling rounds a partial last row up: 10 items
            ' in 4 columns give 3 rows.
            Dim rowCount As Integer = CInt(Math.Ceiling(items.Count / columnCount))

            ' The scroll adapter is asked which tile rows are visible for this tile height and row
            ' count. Its StartY is then used as the top of the first visible row.
            Dim visibleRange As ZenleNor.SkiaScroll.SkiaScrollAdapter.VisibleRange =
                scroll.GetVisibleRange(tileSize.Height, rowCount)

            If visibleRange Is Nothing Then

                Return -1

            End If

            If visibleRange.FirstIndex < 0 OrElse visibleRange.LastIndex < visibleRange.FirstIndex Then

                Return -1

            End If

            Dim rowTopPx As Single = visibleRange.StartY

            For rowIndex As Integer = visibleRange.FirstIndex To visibleRange.LastIndex

                For columnIndex As Integer = 0 To columnCount - 1

                    ' Items are laid out row-major, so with 4 columns, row 2 column 1 is item 9.
                    Dim itemIndex As Integer = rowIndex * columnCount + columnIndex

                    ' 큰 아이콘 타일.
                    If itemIndex >= 0 AndAlso itemIndex < items.Count Then

                        Dim tileLeftPx As Single = rowsViewportPx.Left + columnIndex * tileSize.Width

                        ' The tile rect is inset by the padding token, scaled by DPI, on every
                        ' side, so a point in the gap between tiles hits nothing.
                        Dim tileRectPx As New SKRect(
                        tileLeftPx + ZenleNor.Values.CollectionTokens.LargeIconTilePadDip * effectiveDpi,
                        rowTopPx + ZenleNor.Values.CollectionTokens.LargeIconTilePadDip * effectiveDpi,
                        tileLeftPx + tileSize.Width - ZenleNor.Values.CollectionTokens.LargeIconTilePadDip * effectiveDpi,
                        rowTopPx + tileSize.Height - ZenleNor.Values.CollectionTokens.LargeIconTilePadDip * effectiveDpi
                    )

                        If tileRectPx.Contains(ptPx.X, ptPx.Y) Then

                            If items(itemIndex) IsNot Nothing AndAlso items(itemIndex).IsSelectable Then
                                Return itemIndex
                            End If

                            ' Tiles do not overlap, so a hit on a non-selectable item ends the
                            ' search.
                            Return -1
                        End If
                    End If
                Next

                rowTopPx += tileSize.Height

            Next

            Return -1

        End Function

    End Class

End Namespace
