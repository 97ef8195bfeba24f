' Lays out a list view's column strips inside a content rectangle and maps a column's position in
' the full column list to its position among visible columns, and back. BuildColumnRects skips
' null and hidden columns, so its rectangles are numbered by visible position, the same numbering
' GetVisibleColumnIndex produces and GetActualColumnIndexFromVisibleIndex consumes. Each column
' gets its minimum width first, then its preferred width if it has no fill weight, then a weighted
' share of the leftover space, all scaled by the dpi factor.
Imports SkiaSharp

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOListViewColumnLayoutEngine
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Content 1 px wide or less gives an empty list, and no visible columns gives the whole
    ''' content as one rectangle; otherwise rectangles run left to right at full content height.
    ''' </summary>
    Friend Shared Function BuildColumnRects(contentRect As SKRect,
                                            columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                            dpi As Single) As List(Of SKRect)
        Dim rects As New List(Of SKRect)()
        If contentRect.Width <= 1.0F Then Return rects
        If columns Is Nothing OrElse columns.Count <= 0 Then
            rects.Add(contentRect)
            Return rects
        End If

        Dim visibleColumns As New List(Of DRAVOLIOListViewColumn)()
        For Each col As DRAVOLIOListViewColumn In columns
            If col IsNot Nothing AndAlso col.Visible Then visibleColumns.Add(col)
        Next
        If visibleColumns.Count <= 0 Then
            rects.Add(contentRect)
            Return rects
        End If

        ' A zero, negative, NaN or infinite dpi falls back to 1, so the Dip values are used
        ' unscaled.
        Dim applied = If(dpi > 0.0F AndAlso Not Single.IsNaN(dpi) AndAlso Not Single.IsInfinity(dpi), dpi, 1.0F)
        Dim contentWidth = Math.Max(0.0F, contentRect.Width)
        Dim minWidths(visibleColumns.Count - 1) As Single
        Dim totalMinWidth As Single = 0.0F
        For i As Integer = 0 To visibleColumns.Count - 1
            minWidths(i) = Math.Max(1.0F, visibleColumns(i).MinWidthDip * applied)
            totalMinWidth += minWidths(i)
        Next

        ' Minimum column widths remain authoritative. If the table cannot fit,
        ' shrink the whole table proportionally so neither edge is discarded.
        If totalMinWidth > contentWidth AndAlso totalMinWidth > 0.0F Then
            Dim shrinkScale = contentWidth / totalMinWidth
            ' Example: content 100 px with minimums 80 and 40 gives scale 100/120, so the first
            ' column gets 66.67 px and the last gets the remaining 33.33 px; running the last
            ' column to the right edge absorbs rounding drift.
            Dim compactLeft = contentRect.Left
            For compactIndex As Integer = 0 To visibleColumns.Count - 1
                Dim compactWidth = Math.Max(1.0F, minWidths(compactIndex) * shrinkScale)
                If compactIndex = visibleColumns.Count - 1 Then compactWidth = Math.Max(0.0F, contentRect.Right - compactLeft)
                rects.Add(New SKRect(compactLeft, contentRect.Top, compactLeft + compactWidth, contentRect.Bottom))
                compactLeft += compactWidth
            Next
            Return rects
        End If

        Dim available = Math.Max(0.0F, contentWidth - totalMinWidth)
        Dim extraWidths(visibleColumns.Count - 1) As Single
        Dim fixedExtra As Single = 0.0F
        For i As Integer = 0 To visibleColumns.Count - 1
            Dim col = visibleColumns(i)
            ' Columns without a positive fill weight ask for the part of their preferred width
            ' above their minimum; if these requests exceed the space left, all of them are scaled
            ' by one factor.
            If col.FillWeight <= 0.0F Then
                Dim fixedWidth = Math.Max(col.MinWidthDip, col.WidthDip) * applied
                Dim extra = Math.Max(0.0F, fixedWidth - minWidths(i))
                extraWidths(i) = extra
                fixedExtra += extra
            End If
        Next
        If fixedExtra > 0.0F AndAlso available > 0.0F Then
            Dim fixedApplied = Math.Min(available, fixedExtra)
            Dim fixedScale = fixedApplied / fixedExtra
            For i As Integer = 0 To visibleColumns.Count - 1
                minWidths(i) += extraWidths(i) * fixedScale
            Next
            available -= fixedApplied
        End If

        ' Fill columns share the remainder by weight; with no fill column it stays unused and the
        ' last rectangle ends short of the right edge. Example at dpi 1 in 300 px: a fixed column
        ' with min 50 and width 120 plus a fill column with min 50 get 120 and 180.
        If available > 0.0F Then
            Dim totalFillWeight As Single = 0.0F
            For Each col In visibleColumns
                If col.FillWeight > 0.0F Then totalFillWeight += col.FillWeight
            Next
            If totalFillWeight > 0.0F Then
                For i As Integer = 0 To visibleColumns.Count - 1
                    If visibleColumns(i).FillWeight > 0.0F Then minWidths(i) += available * (visibleColumns(i).FillWeight / totalFillWeight)
                Next
            End If
        End If

        ' Rectangles are clipped at the right edge, and the loop stops once that edge is reached,
        ' so fewer rectangles than visible columns can be returned.
        Dim x = contentRect.Left
        For i As Integer = 0 To visibleColumns.Count - 1
            Dim width = Math.Max(1.0F, minWidths(i))
            If x + width > contentRect.Right Then width = Math.Max(0.0F, contentRect.Right - x)
            rects.Add(New SKRect(x, contentRect.Top, x + width, contentRect.Bottom))
            x += width
            If x >= contentRect.Right Then Exit For
        Next
        Return rects
    End Function

    ''' <summary>
    ''' With columns visible, hidden, visible, index 2 maps to 1 and index 1 maps to -1, because a
    ''' hidden or null column has no visible position.
    ''' </summary>
    Friend Shared Function GetVisibleColumnIndex(columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                                 actualColumnIndex As Integer) As Integer
        If columns Is Nothing OrElse actualColumnIndex < 0 OrElse actualColumnIndex >= columns.Count Then Return -1
        Dim visible As Integer = -1
        For i As Integer = 0 To columns.Count - 1
            Dim col = columns(i)
            If col IsNot Nothing AndAlso col.Visible Then
                visible += 1
                If i = actualColumnIndex Then Return visible
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' With columns visible, hidden, visible, visible index 1 returns 2, and an index past the last
    ''' visible column returns -1.
    ''' </summary>
    Friend Shared Function GetActualColumnIndexFromVisibleIndex(columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
                                                                visibleIndex As Integer) As Integer
        If columns Is Nothing OrElse visibleIndex < 0 Then Return -1
        Dim visible As Integer = -1
        For i As Integer = 0 To columns.Count - 1
            Dim col = columns(i)
            If col IsNot Nothing AndAlso col.Visible Then
                visible += 1
                If visible = visibleIndex Then Return i
            End If
        Next
        Return -1
    End Function
End Class
End Namespace
