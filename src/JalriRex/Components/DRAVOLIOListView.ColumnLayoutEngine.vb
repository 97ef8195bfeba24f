' Splits a content rectangle into side-by-side pixel rectangles for the visible columns, and
' converts between a column's index in the full list and its index among visible columns.
' BuildColumnRects returns at most one rect per visible column, in list order, so a rect's
' position in the result is a visible index. GetActualColumnIndexFromVisibleIndex turns that
' position back into a full-list index. All three methods skip null and hidden columns the same
' way, which keeps the index mapping and the rect list aligned. DIP widths become pixels by
' multiplying by the dpi factor.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports JalriRex.General

Namespace JalriRex.Components

    Friend NotInheritable Class DRAVOLIOListViewColumnLayoutEngine

        ''' <summary>
        ''' The class only holds shared functions, and the private constructor prevents instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Widths are settled in three passes: every column first gets its minimum, then fixed
        ''' columns (fill weight 0) grow toward WidthDip, then whatever space remains is shared
        ''' among weighted columns.
        ''' </summary>
        Public Shared Function BuildColumnRects(
            contentRect As SKRect,
            columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
            dpi As Single
        ) As List(Of SKRect)

            Dim rects As New List(Of SKRect)()

            ' A degenerate area yields an empty list, so callers that loop over the rects find no
            ' hits.
            If contentRect.Width <= 1.0F Then Return rects

            ' With no columns at all, the whole area is treated as a single cell.
            If columns Is Nothing OrElse columns.Count <= 0 Then
                rects.Add(contentRect)
                Return rects
            End If

            Dim visibleColumns As New List(Of DRAVOLIOListViewColumn)()

            For Each column As DRAVOLIOListViewColumn In columns
                If column IsNot Nothing AndAlso column.Visible Then
                    visibleColumns.Add(column)
                End If
            Next

            If visibleColumns.Count <= 0 Then
                rects.Add(contentRect)
                Return rects
            End If

            Dim d As Single = dpi
            ' A non-positive, NaN or infinite dpi is treated as 1 so that widths stay finite.
            If d <= 0.0F OrElse Single.IsNaN(d) OrElse Single.IsInfinity(d) Then d = 1.0F

            Dim totalWidth As Single = Math.Max(0.0F, contentRect.Width)
            Dim minWidthsPx As Single() = New Single(visibleColumns.Count - 1) {}
            Dim minTotal As Single = 0.0F

            For i As Integer = 0 To visibleColumns.Count - 1
                ' Each minimum is at least 1 px, for example MinWidthDip 60 at dpi 1.5 gives 90
                ' px.
                minWidthsPx(i) = Math.Max(1.0F, visibleColumns(i).MinWidthDip * d)
                minTotal += minWidthsPx(i)
            Next

            ' When the minimums alone overflow, every column is scaled by the same factor. For
            ' example, minimums 90 and 60 (150) in 100 px give a factor of 0.667, so the first
            ' column is 60 px and the last takes the remaining 40 px.
            If minTotal > totalWidth AndAlso minTotal > 0.0F Then
                Dim shrink As Single = totalWidth / minTotal
                Dim x As Single = contentRect.Left

                For i As Integer = 0 To visibleColumns.Count - 1
                    Dim w As Single = Math.Max(1.0F, minWidthsPx(i) * shrink)
                    ' The last column takes exactly what is left, so the row ends at Right despite
                    ' float rounding or the 1 px floor.
                    If i = visibleColumns.Count - 1 Then
                        w = Math.Max(0.0F, contentRect.Right - x)
                    End If

                    rects.Add(New SKRect(x, contentRect.Top, x + w, contentRect.Bottom))
                    x += w
                Next

                Return rects
            End If

            Dim extraWidth As Single = Math.Max(0.0F, totalWidth - minTotal)
            Dim desiredExtras As Single() = New Single(visibleColumns.Count - 1) {}
            Dim desiredExtraTotal As Single = 0.0F

            For i As Integer = 0 To visibleColumns.Count - 1
                Dim col As DRAVOLIOListViewColumn = visibleColumns(i)

                ' Fixed columns want WidthDip, but never less than MinWidthDip, so their desired
                ' extra is never negative.
                If col.FillWeight <= 0.0F Then
                    Dim desiredW As Single = Math.Max(col.MinWidthDip, col.WidthDip) * d
                    Dim extra As Single = Math.Max(0.0F, desiredW - minWidthsPx(i))
                    desiredExtras(i) = extra
                    desiredExtraTotal += extra
                End If
            Next

            ' If there is too little space for every desired extra, each column gets the same
            ' fraction. For example, extras of 30 and 10 with 20 px spare give ratio 0.5, so the
            ' columns grow by 15 and 5 and no space is left.
            If desiredExtraTotal > 0.0F AndAlso extraWidth > 0.0F Then
                Dim usedExtra As Single = Math.Min(extraWidth, desiredExtraTotal)
                Dim ratio As Single = usedExtra / desiredExtraTotal

                For i As Integer = 0 To visibleColumns.Count - 1
                    minWidthsPx(i) += desiredExtras(i) * ratio
                Next

                extraWidth -= usedExtra
            End If

            ' Leftover space is split by weight, for example weights 1 and 3 with 40 px spare give
            ' 10 and 30. If no column has a weight, the leftover stays empty at the right.
            If extraWidth > 0.0F Then
                Dim totalFill As Single = 0.0F

                For Each col As DRAVOLIOListViewColumn In visibleColumns
                    If col.FillWeight > 0.0F Then totalFill += col.FillWeight
                Next

                If totalFill > 0.0F Then
                    For i As Integer = 0 To visibleColumns.Count - 1
                        Dim col As DRAVOLIOListViewColumn = visibleColumns(i)
                        If col.FillWeight > 0.0F Then
                            minWidthsPx(i) += extraWidth * (col.FillWeight / totalFill)
                        End If
                    Next
                End If
            End If

            Dim columnLeft As Single = contentRect.Left

            For i As Integer = 0 To visibleColumns.Count - 1
                ' This final pass cuts a column off at the right edge and stops once the edge is
                ' reached, so the list can hold fewer rects than there are visible columns.
                Dim w As Single = Math.Max(1.0F, minWidthsPx(i))

                If columnLeft + w > contentRect.Right Then
                    w = Math.Max(0.0F, contentRect.Right - columnLeft)
                End If

                rects.Add(New SKRect(columnLeft, contentRect.Top, columnLeft + w, contentRect.Bottom))
                columnLeft += w

                If columnLeft >= contentRect.Right Then Exit For
            Next

            Return rects
        End Function

        ''' <summary>
        ''' Returns -1 for an out-of-range, null or hidden column. For example, with [A visible, B
        ''' hidden, C visible], index 2 gives 1 and index 1 gives -1.
        ''' </summary>
        Public Shared Function GetVisibleColumnIndex(
            columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
            actualColumnIndex As Integer
        ) As Integer

            If columns Is Nothing Then Return -1
            If actualColumnIndex < 0 OrElse actualColumnIndex >= columns.Count Then Return -1

            Dim visibleIndex As Integer = -1

            For i As Integer = 0 To columns.Count - 1
                Dim ci As DRAVOLIOListViewColumn = columns(i)
                If ci Is Nothing OrElse Not ci.Visible Then Continue For

                visibleIndex += 1
                If i = actualColumnIndex Then Return visibleIndex
            Next

            Return -1
        End Function

        ''' <summary>
        ''' This is the inverse of GetVisibleColumnIndex: in the same example, visible index 1 gives
        ''' 2. A visible index past the last visible column gives -1.
        ''' </summary>
        Public Shared Function GetActualColumnIndexFromVisibleIndex(
            columns As IReadOnlyList(Of DRAVOLIOListViewColumn),
            visibleIndex As Integer
        ) As Integer

            If columns Is Nothing Then Return -1
            If visibleIndex < 0 Then Return -1

            Dim visibleSeen As Integer = -1

            For i As Integer = 0 To columns.Count - 1
                Dim col As DRAVOLIOListViewColumn = columns(i)
                If col Is Nothing OrElse Not col.Visible Then Continue For

                visibleSeen += 1
                If visibleSeen = visibleIndex Then Return i
            Next

            Return -1
        End Function

    End Class

End Namespace
