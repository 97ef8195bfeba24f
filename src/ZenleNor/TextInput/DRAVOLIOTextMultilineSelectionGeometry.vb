' Turns a selection given as a global start and length into one piece per wrapped line, then into
' rectangles. BuildSpans clamps the selection to the layout text and intersects it with each
' line's index range. BuildRects converts each piece's line-local ends to X positions through the
' line's inline layout and stretches the rectangle over the line's full height.
Imports SkiaSharp

Namespace ZenleNor.TextInput

''' <summary>
''' Builds internal multiline selection spans from an DRAVOLIOTextParagraphLayout.
''' Each span belongs to one DRAVOLIOTextWrappedLine and is measured through the
''' line's DRAVOLIOTextInlineLayout so RTL/mixed visual segments use the existing
''' shaped geometry instead of linear string prefix measurement.
''' _Foundation infrastructure for future DRAVOLIOTextInput multiline expansion._
''' </summary>
Friend NotInheritable Class DRAVOLIOTextMultilineSelectionGeometry

#Region " Public Methods "

    Friend Function BuildSpans(layout As DRAVOLIOTextParagraphLayout, selectionStart As Integer,
                               selectionLength As Integer) As IReadOnlyList(Of DRAVOLIOTextMultilineSelectionSpan)

        Dim spans As New List(Of DRAVOLIOTextMultilineSelectionSpan)
        If layout Is Nothing OrElse layout.LineCount <= 0 OrElse selectionLength <= 0 Then Return spans

        Dim start = Clamp(selectionStart, 0, layout.Text.Length)
        ' The end is clamped to no lower than the start and no higher than the text length: with
        ' 10 characters, start 8 and length 5 give 8..10.
        Dim [end] = Clamp(selectionStart + selectionLength, start, layout.Text.Length)
        If [end] <= start Then Return spans

        For index = 0 To layout.LineCount - 1
            Dim line = layout.Lines(index)
            If line Is Nothing Then Continue For

            Dim lineStart = line.StartIndex
            Dim lineEnd = line.EndIndexExclusive
            ' Stops once a line starts past the selection end, which relies on the lines being
            ' ordered by StartIndex.
            If [end] < lineStart Then Exit For
            If start > lineEnd Then Continue For

            Dim overlapStart = Math.Max(start, lineStart)
            Dim overlapEnd = Math.Min([end], lineEnd)
            ' A line that only touches the selection at an edge yields no span: selection 3..5
            ' against a line spanning 5..8 overlaps 5..5 and is skipped.
            If overlapEnd <= overlapStart Then Continue For
            spans.Add(New DRAVOLIOTextMultilineSelectionSpan(line, overlapStart, overlapEnd))
        Next

        Return spans

    End Function

    Friend Function BuildRects(layout As DRAVOLIOTextParagraphLayout, selectionStart As Integer,
                               selectionLength As Integer, paint As SkiaSharp.SKPaint) As IReadOnlyList(Of SkiaSharp.SKRect)

        Dim rects As New List(Of SkiaSharp.SKRect)
        If layout Is Nothing OrElse paint Is Nothing Then Return rects

        For Each span In BuildSpans(layout, selectionStart, selectionLength)
            If span Is Nothing OrElse span.Line Is Nothing OrElse span.Line.InlineLayout Is Nothing Then Continue For

            Dim x1 = span.Line.InlineLayout.GetCaretX(span.LocalStart)
            Dim x2 = span.Line.InlineLayout.GetCaretX(span.LocalEndExclusive)
            ' Min and Max order the edges, since on right-to-left text the end position can lie
            ' left of the start.
            Dim left = Math.Min(x1, x2)
            Dim right = Math.Max(x1, x2)
            If right <= left Then Continue For

            rects.Add(New SkiaSharp.SKRect(left, span.Line.Bounds.Top, right, span.Line.Bounds.Bottom))
        Next

        Return rects

    End Function

#End Region

#Region " Functions "

    Private Shared Function Clamp(value As Integer, minValue As Integer, maxValue As Integer) As Integer
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function

#End Region

End Class

End Namespace
