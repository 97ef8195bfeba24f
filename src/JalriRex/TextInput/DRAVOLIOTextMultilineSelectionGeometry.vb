' Turns a selection range over a wrapped paragraph into per-line pieces, and then into highlight
' rectangles. BuildSpans intersects the clamped selection with each wrapped line's StartIndex to
' EndIndexExclusive range and keeps the line plus the global bounds in a
' DRAVOLIOTextMultilineSelectionSpan. BuildRects converts each span's local ends to x positions
' through the line's inline layout, then stretches the rectangle over the full line height.
Option Explicit On
Option Strict On

Imports SkiaSharp

Namespace JalriRex.TextInput
    Friend NotInheritable Class DRAVOLIOTextMultilineSelectionGeometry
        Public Function BuildSpans(layout As DRAVOLIOTextParagraphLayout,
                                   selectionStart As Integer,
                                   selectionLength As Integer) As IReadOnlyList(Of DRAVOLIOTextMultilineSelectionSpan)
            Dim result As New List(Of DRAVOLIOTextMultilineSelectionSpan)()
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return result
            If selectionLength <= 0 Then Return result

            ' Both ends are clamped to the text: start 5 with length 100 on a 20-character text
            ' gives 5 to 20, and the end never falls below the start.
            Dim selStart = Clamp(selectionStart, 0, layout.Text.Length)
            Dim selEnd = Clamp(selectionStart + selectionLength, selStart, layout.Text.Length)
            If selEnd <= selStart Then Return result

            For i = 0 To layout.LineCount - 1
                Dim ln = layout.Lines(i)
                If ln Is Nothing Then Continue For

                Dim lineStart = ln.StartIndex
                Dim lineEnd = ln.EndIndexExclusive

                ' Lines are walked in order, so once a line starts past the selection end no later
                ' line can overlap, and the loop stops.
                If selEnd < lineStart Then Exit For
                If selStart > lineEnd Then Continue For

                Dim spanStart = Math.Max(selStart, lineStart)
                Dim spanEnd = Math.Min(selEnd, lineEnd)
                If spanEnd <= spanStart Then Continue For

                result.Add(New DRAVOLIOTextMultilineSelectionSpan(ln, spanStart, spanEnd))
            Next

            Return result
        End Function

        Public Function BuildRects(layout As DRAVOLIOTextParagraphLayout,
                                   selectionStart As Integer,
                                   selectionLength As Integer,
                                   paint As SKPaint) As IReadOnlyList(Of SKRect)
            Dim result As New List(Of SKRect)()
            If layout Is Nothing OrElse paint Is Nothing Then Return result

            Dim spans = BuildSpans(layout, selectionStart, selectionLength)

            For Each span0 In spans
                If span0 Is Nothing OrElse span0.Line Is Nothing OrElse span0.Line.InlineLayout Is Nothing Then Continue For

                ' x0 and x1 are caret positions at the span's local ends. Ordering them with Min
                ' and Max also gives a correct rectangle on right-to-left lines, where x falls as
                ' the index rises.
                Dim x0 = span0.Line.InlineLayout.GetCaretX(span0.LocalStart)
                Dim x1 = span0.Line.InlineLayout.GetCaretX(span0.LocalEndExclusive)

                Dim left = Math.Min(x0, x1)
                Dim right = Math.Max(x0, x1)
                ' Spans that map to zero width produce no rectangle, just like lines without an
                ' inline layout above.
                If right <= left Then Continue For

                result.Add(New SKRect(left, span0.Line.Bounds.Top, right, span0.Line.Bounds.Bottom))
            Next

            Return result
        End Function

        Private Shared Function Clamp(value As Integer, minValue As Integer, maxValue As Integer) As Integer
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOTextMultilineSelectionSpan
        ''' <summary>
        ''' Holds one line's share of a selection in paragraph-wide indices. The constructor rejects
        ''' a null line, a negative start and an end before the start, so Length is never negative.
        ''' </summary>
        Public Sub New(line As DRAVOLIOTextWrappedLine,
                       selectionStart As Integer,
                       selectionEndExclusive As Integer)
            If line Is Nothing Then Throw New ArgumentNullException(NameOf(line))
            If selectionStart < 0 Then Throw New ArgumentOutOfRangeException(NameOf(selectionStart))
            If selectionEndExclusive < selectionStart Then Throw New ArgumentOutOfRangeException(NameOf(selectionEndExclusive))

            Me.Line = line
            Me.SelectionStart = selectionStart
            Me.SelectionEndExclusive = selectionEndExclusive
        End Sub

        Public ReadOnly Property Line As DRAVOLIOTextWrappedLine
        Public ReadOnly Property SelectionStart As Integer
        Public ReadOnly Property SelectionEndExclusive As Integer
        Public ReadOnly Property Length As Integer
            Get
                Return SelectionEndExclusive - SelectionStart
            End Get
        End Property

        ''' <summary>
        ''' Local indices are derived on each read through the line's ToLocalIndex, and BuildRects
        ''' feeds them to the inline layout.
        ''' </summary>
        Public ReadOnly Property LocalStart As Integer
            Get
                Return Line.ToLocalIndex(SelectionStart)
            End Get
        End Property

        Public ReadOnly Property LocalEndExclusive As Integer
            Get
                Return Line.ToLocalIndex(SelectionEndExclusive)
            End Get
        End Property
    End Class
End Namespace
