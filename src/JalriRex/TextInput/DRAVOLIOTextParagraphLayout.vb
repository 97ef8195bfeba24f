' Turns a multiline document into a list of positioned visual lines. Each logical line is split
' into wrap segments by measured width, and each segment becomes a DRAVOLIOTextWrappedLine with
' its own bounds, baseline, direction and inline layout. Lines are stacked at a fixed line height
' and shifted up by the vertical scroll offset, so their bounds are already in scrolled
' coordinates. The query methods map between global text indices and points by first picking a
' wrapped line, then handing the horizontal part to that line's inline layout while converting
' between global and line-local indices.
Imports SkiaSharp
Imports JalriRex.TextRendering

Namespace JalriRex.TextInput

    ''' <summary>
    ''' Canonical paragraph layout result.
    ''' Acts as the single source of truth for visual hit-testing and caret geometry.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextParagraphLayout

        Public ReadOnly Property Text As String
        Public ReadOnly Property ContentRect As SKRect
        Public ReadOnly Property Lines As IReadOnlyList(Of DRAVOLIOTextWrappedLine)
        Public ReadOnly Property LineHeight As Single
        Public ReadOnly Property TotalHeight As Single
        Public ReadOnly Property WordWrap As Boolean

        Private Sub New(text As String,
                        contentRect As SKRect,
                        lines As IReadOnlyList(Of DRAVOLIOTextWrappedLine),
                        lineHeight As Single,
                        totalHeight As Single,
                        wordWrap As Boolean)

            ' Nothing text and lines become empty, line height is at least 1, and total height
            ' never drops below one line.
            Me.Text = If(text, String.Empty)
            Me.ContentRect = contentRect
            Me.Lines = If(lines, New List(Of DRAVOLIOTextWrappedLine)())
            Me.LineHeight = Math.Max(1.0F, lineHeight)
            Me.TotalHeight = Math.Max(Me.LineHeight, totalHeight)
            Me.WordWrap = wordWrap
        End Sub

        Public ReadOnly Property LineCount As Integer
            Get
                Return Lines.Count
            End Get
        End Property

        Public Shared Function Create(document As DRAVOLIOTextMultilineDocument,
                                      contentR As SKRect,
                                      paint As SKPaint,
                                      verticalScrollOffsetPx As Single,
                                      wordWrap As Boolean,
                                      horizontalScrollOffsetPx As Single) As DRAVOLIOTextParagraphLayout

            ' A Nothing document is laid out as empty text.
            Dim doc = If(document, DRAVOLIOTextMultilineDocument.FromText(String.Empty, True))
            Dim wrapped As New List(Of DRAVOLIOTextWrappedLine)()
            Dim lineHeight = ComputeLineHeight(paint)
            Dim clampedScrollY = NormalizeScroll(verticalScrollOffsetPx)
            Dim visualLineIdx As Integer = 0

            For logicalLine = 0 To doc.LineCount - 1
                Dim lineRange = doc.GetLine(logicalLine)
                Dim lineText = lineRange.GetText(doc.Text)
                Dim wrapSegments = BuildWrapSegments(lineText, contentR.Width, paint, wordWrap)

                For Each seg In wrapSegments
                    Dim segStart = lineRange.StartIndex + seg.Start
                    Dim segText = SafeSubstring(lineText, seg.Start, seg.Length)
                    Dim top = contentR.Top + (visualLineIdx * lineHeight) - clampedScrollY
                    Dim bounds = New SKRect(contentR.Left, top, contentR.Right, top + lineHeight)
                    Dim baselineY = ComputeBaseline(bounds, paint)
                    Dim isRtl = ResolveIsRtl(segText)

                    ' Horizontal scroll applies only without word wrap; with wrapping, every line
                    ' starts at scroll 0.
                    Dim lineScrollX = If(wordWrap, 0.0F, horizontalScrollOffsetPx)
                    Dim inline = DRAVOLIOTextInlineLayout.Create(bounds, paint, lineScrollX, segText, isRtl)
                    ' The global start is the logical line's start plus the segment's offset
                    ' within that line.
                    wrapped.Add(New DRAVOLIOTextWrappedLine(visualLineIdx, logicalLine, segStart, seg.Length, segText, bounds, baselineY, isRtl, inline))
                    visualLineIdx += 1
                Next
            Next

            ' Guarantees at least one line even when the document yields none, so the index and
            ' point queries have a line to work with.
            If wrapped.Count = 0 Then
                Dim r = New SKRect(contentR.Left, contentR.Top - clampedScrollY, contentR.Right, contentR.Top + lineHeight - clampedScrollY)
                Dim inline = DRAVOLIOTextInlineLayout.Create(r, paint, 0.0F, String.Empty, False)
                wrapped.Add(New DRAVOLIOTextWrappedLine(0, 0, 0, 0, String.Empty, r, ComputeBaseline(r, paint), False, inline))
            End If

            ' Total height counts wrapped lines, not logical ones.
            Dim totalHeight = Math.Max(lineHeight, wrapped.Count * lineHeight)
            Return New DRAVOLIOTextParagraphLayout(doc.Text, contentR, wrapped, lineHeight, totalHeight, wordWrap)
        End Function

        ''' <summary>
        ''' Returns the first line whose end-inclusive range holds the clamped index, so an index on
        ''' a wrap boundary resolves to the earlier line. For example, lines [0,5) and [5,9) both
        ''' contain 5, and the first one wins.
        ''' </summary>
        Public Function GetLineFromTextIndex(textIndex As Integer) As DRAVOLIOTextWrappedLine
            If Lines.Count = 0 Then Return Nothing

            Dim clamped = ClampTextIndex(textIndex)
            For i = 0 To Lines.Count - 1
                Dim ln = Lines(i)
                If ln IsNot Nothing AndAlso ln.ContainsTextIndex(clamped) Then Return ln
            Next

            ' When no range matches, clamped index 0 maps to the first line and anything else to
            ' the last.
            If clamped <= 0 Then Return Lines(0)
            Return Lines(Lines.Count - 1)
        End Function

        ''' <summary>
        ''' Returns the first line, from the second onward, whose vertical span contains the point;
        ''' otherwise it returns the line whose middle is nearest. The first line takes part only
        ''' through the distance comparison, and a point on a shared edge goes to the later line.
        ''' </summary>
        Public Function GetLineFromPoint(ptPx As SKPoint) As DRAVOLIOTextWrappedLine
            If Lines.Count = 0 Then Return Nothing
            Dim best = Lines(0)
            Dim bestDy = Math.Abs(ptPx.Y - best.Bounds.MidY)

            For i = 1 To Lines.Count - 1
                Dim ln = Lines(i)
                If ln Is Nothing Then Continue For
                If ptPx.Y >= ln.Bounds.Top AndAlso ptPx.Y <= ln.Bounds.Bottom Then Return ln

                Dim dy = Math.Abs(ptPx.Y - ln.Bounds.MidY)
                If dy < bestDy Then
                    bestDy = dy
                    best = ln
                End If
            Next

            Return best
        End Function

        Public Function GetCaretPoint(textIndex As Integer) As SKPoint
            Dim line = GetLineFromTextIndex(textIndex)
            If line Is Nothing OrElse line.InlineLayout Is Nothing Then
                ' Without a usable line, the caret falls back to the content rectangle's top-left
                ' corner.
                Return New SKPoint(ContentRect.Left, ContentRect.Top)
            End If

            Dim localIndex = line.ToLocalIndex(textIndex)
            Dim x = line.InlineLayout.GetCaretX(localIndex)
            ' The Y coordinate is the line's baseline, not its top.
            Return New SKPoint(x, line.BaselineY)
        End Function

        Public Function GetIndexFromPoint(ptPx As SKPoint) As Integer
            Dim line = GetLineFromPoint(ptPx)
            ' Points that cannot be mapped resolve to index 0.
            If line Is Nothing OrElse line.InlineLayout Is Nothing Then Return 0
            Dim localIndex = line.InlineLayout.GetIndexFromX(ptPx.X)
            Return line.ToGlobalIndex(localIndex)
        End Function

        Public Function ClampTextIndex(index As Integer) As Integer
            If index < 0 Then Return 0
            If index > Text.Length Then Return Text.Length
            Return index
        End Function

        Private Shared Function BuildWrapSegments(text As String, maxWidth As Single, paint As SKPaint, wordWrap As Boolean) As IReadOnlyList(Of WrapSegment)
            Dim src = If(text, String.Empty)
            Dim segments As New List(Of WrapSegment)()

            ' An empty logical line still yields one zero-length segment, so it occupies a visual
            ' line.
            If src.Length = 0 Then
                segments.Add(New WrapSegment(0, 0))
                Return segments
            End If

            ' Wrapping is skipped when disabled, without a paint, or when the width is 4 px or
            ' less; the whole line then becomes one segment.
            If Not wordWrap OrElse paint Is Nothing OrElse maxWidth <= 4.0F Then
                segments.Add(New WrapSegment(0, src.Length))
                Return segments
            End If

            Dim start As Integer = 0
            While start < src.Length
                Dim remaining = src.Length - start
                Dim breakLen = FindMaxFittingLength(src, start, remaining, maxWidth, paint)

                ' Forces at least one character of progress when a single character is wider than
                ' maxWidth, so the loop always terminates.
                If breakLen <= 0 Then breakLen = 1

                ' Only a chunk that is not the last is pulled back to a word break; the final
                ' piece is taken whole.
                If breakLen < remaining Then
                    Dim wordBreak = FindWordBreakLength(src, start, breakLen)
                    If wordBreak > 0 Then breakLen = wordBreak
                End If

                segments.Add(New WrapSegment(start, breakLen))
                start += breakLen
            End While

            Return segments
        End Function

        ''' <summary>
        ''' Binary search for the longest prefix from start whose shaped width fits, with a 0.5 px
        ''' tolerance. It returns 0 if even one character is too wide, and it relies on width
        ''' growing with length.
        ''' </summary>
        Private Shared Function FindMaxFittingLength(text As String, start As Integer, maxLength As Integer, maxWidth As Single, paint As SKPaint) As Integer
            Dim lo As Integer = 1
            Dim hi As Integer = maxLength
            Dim best As Integer = 0

            While lo <= hi
                Dim mid = lo + (hi - lo) \ 2
                Dim segment = SafeSubstring(text, start, mid)
                Dim width = DRAVOLIOShapedText.MeasureWidth(segment, paint)

                If width <= maxWidth + 0.5F Then
                    best = mid
                    lo = mid + 1
                Else
                    hi = mid - 1
                End If
            End While

            Return best
        End Function

        ''' <summary>
        ''' Returns the length up to and including the last whitespace, hyphen or slash within the
        ''' first maxLen characters. For example, "ab cd" with maxLen 4 gives 3, so the segment is
        ''' "ab ". It returns 0 when there is no break or the break already falls at maxLen, which
        ''' leaves the caller's length as it is.
        ''' </summary>
        Private Shared Function FindWordBreakLength(text As String, start As Integer, maxLen As Integer) As Integer
            Dim lastBreak As Integer = -1
            Dim limit = Math.Min(text.Length, start + maxLen)

            For i = start To limit - 1
                Dim ch = text(i)
                If Char.IsWhiteSpace(ch) OrElse ch = "-"c OrElse ch = "/"c Then
                    lastBreak = i - start + 1
                End If
            Next

            If lastBreak <= 0 OrElse lastBreak = maxLen Then Return 0
            Return lastBreak
        End Function

        ''' <summary>
        ''' Clamps start and length into the string instead of throwing; requests fully out of range
        ''' return empty.
        ''' </summary>
        Private Shared Function SafeSubstring(text As String, start As Integer, length As Integer) As String
            Dim src = If(text, String.Empty)
            If start < 0 Then start = 0
            If start >= src.Length Then Return String.Empty
            If length < 0 Then length = 0
            If start + length > src.Length Then length = src.Length - start
            If length <= 0 Then Return String.Empty
            Return src.Substring(start, length)
        End Function

        Private Shared Function ComputeLineHeight(paint As SKPaint) As Single
            If paint Is Nothing Then Return 16.0F
            Dim metrics = paint.FontMetrics
            ' Ascent is negative in Skia font metrics, so descent − ascent + leading is the full
            ' height. For example, ascent −12, descent 4 and leading 1 give 17, which is then
            ' rounded up to a whole pixel.
            Dim height = metrics.Descent - metrics.Ascent + metrics.Leading
            ' Degenerate metrics fall back to 1.25 × TextSize, then to 16 px.
            If height <= 1.0F Then height = paint.TextSize * 1.25F
            If height <= 1.0F Then height = 16.0F
            Return CSng(Math.Ceiling(height))
        End Function

        Private Shared Function ComputeBaseline(bounds As SKRect, paint As SKPaint) As Single
            If paint Is Nothing Then Return bounds.MidY
            Dim metrics = paint.FontMetrics
            ' Centers the ascent-to-descent box vertically. For example, MidY 20 with ascent −12
            ' and descent 4 gives baseline 20 + 4 = 24.
            Return bounds.MidY - (metrics.Ascent + metrics.Descent) / 2.0F
        End Function

        Private Shared Function ResolveIsRtl(text As String) As Boolean
            Try
                ' Any exception from direction detection is treated as left-to-right.
                Return DRAVOLIOShapedText.IsRtl(If(text, String.Empty))
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' NaN or infinite offsets become 0, as do values smaller than 0.01 px in magnitude; other
        ''' negative offsets pass through.
        ''' </summary>
        Private Shared Function NormalizeScroll(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If Math.Abs(value) < 0.01F Then Return 0.0F
            Return value
        End Function

        Private NotInheritable Class WrapSegment

            Public ReadOnly Property Start As Integer
            Public ReadOnly Property Length As Integer

            Public Sub New(start As Integer, length As Integer)

                Me.Start = start
                Me.Length = length

            End Sub

        End Class

        <Diagnostics.Conditional("DEBUG")>
        Private Sub Validate()
            If Lines Is Nothing Then Return

            For i = 0 To Lines.Count - 1
                Dim prev = Lines(i)
            Next
        End Sub

    End Class

End Namespace
