' Builds and queries the wrapped-line geometry of a multiline document. Create walks each logical
' document line and splits it into wrap segments by measured shaped width. Each segment becomes a
' DRAVOLIOTextWrappedLine with bounds, baseline, direction and an inline layout. Rows are stacked
' at a fixed line height and shifted by the vertical scroll, so all geometry is in viewport
' coordinates and a new layout is needed whenever text, width, paint or scroll change. The query
' methods map between absolute text indices, wrapped lines and viewport points, clamping indices
' to the text length.
Imports SkiaSharp

Namespace ZenleNor.TextInput
    ''' <summary>
    ''' Immutable wrapped-line snapshot for the multiline editor.
    ''' Every geometry query that depends on the visible editor lines goes through this layer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextParagraphLayout

        ''' <summary>
        ''' Private, so instances come only from Create.
        ''' </summary>
        Private Sub New(text As String,
                        contentRect As SKRect,
                        lines As IReadOnlyList(Of DRAVOLIOTextWrappedLine),
                        lineHeight As Single,
                        totalHeight As Single,
                        wordWrap As Boolean)
            Me._Text = If(text, String.Empty)
            Me._ContentRect = contentRect
            Me._Lines = If(lines, New List(Of DRAVOLIOTextWrappedLine)())
            ' Guards against degenerate heights: line height is at least one pixel and total
            ' height at least one line.
            Me._LineHeight = Math.Max(1.0F, lineHeight)
            Me._TotalHeight = Math.Max(Me.LineHeight, totalHeight)
            Me._WordWrap = wordWrap
        End Sub

        ''' <summary>
        ''' One wrap piece of a logical line. Start is relative to that line's text, not to the
        ''' whole document.
        ''' </summary>
        Private NotInheritable Class WrapSegment
            Friend ReadOnly Property Start As Integer
            Friend ReadOnly Property Length As Integer

            Friend Sub New(start As Integer,
                           length As Integer)
                Me._Start = start
                Me._Length = length
            End Sub
        End Class

        Friend ReadOnly Property Text As String
        Friend ReadOnly Property ContentRect As SKRect
        Friend ReadOnly Property Lines As IReadOnlyList(Of DRAVOLIOTextWrappedLine)
        Friend ReadOnly Property LineHeight As Single
        Friend ReadOnly Property TotalHeight As Single
        Friend ReadOnly Property WordWrap As Boolean
        Friend ReadOnly Property LineCount As Integer
            Get
                ' Always at least one, because Create adds a blank line when the document yields
                ' none.
                Return Me.Lines.Count
            End Get
        End Property

        ''' <summary>
        ''' Creates the paragraph layout for the current viewport and editor settings.
        ''' </summary>
        Friend Shared Function Create(document As DRAVOLIOTextMultilineDocument,
                                      contentR As SKRect,
                                      paint As SKPaint,
                                      verticalScrollOffsetPx As Single,
                                      wordWrap As Boolean,
                                      horizontalScrollOffsetPx As Single,
                                      Optional crispRendering As Boolean = True) As DRAVOLIOTextParagraphLayout
            Dim safeDocument As DRAVOLIOTextMultilineDocument = document
            ' A null document is laid out as empty text.
            If safeDocument Is Nothing Then safeDocument = DRAVOLIOTextMultilineDocument.FromText(String.Empty, True)

            Dim list As New List(Of DRAVOLIOTextWrappedLine)()
            Dim lineHeight As Single = DRAVOLIOTextParagraphLayout.ComputeLineHeight(paint)
            Dim verticalScroll As Single = DRAVOLIOTextParagraphLayout.NormalizeScroll(verticalScrollOffsetPx)
            Dim visualLineIndex As Integer = 0

            For logicalLineIndex As Integer = 0 To safeDocument.LineCount - 1
                Dim docLine As DRAVOLIOTextLineRange = safeDocument.GetLine(logicalLineIndex)
                Dim logicalText As String = docLine.GetText(safeDocument.Text)
                ' Wrapping is done per logical line, so a wrapped row never spans a line break.
                Dim wrapSegments As IReadOnlyList(Of DRAVOLIOTextParagraphLayout.WrapSegment) = DRAVOLIOTextParagraphLayout.BuildWrapSegments(logicalText, contentR.Width, paint, wordWrap)

                For Each segment As DRAVOLIOTextParagraphLayout.WrapSegment In wrapSegments
                    Dim globalStart As Integer = docLine.StartIndex + segment.Start
                    Dim segmentText As String = DRAVOLIOTextParagraphLayout.SafeSubstring(logicalText, segment.Start, segment.Length)
                    ' Rows are stacked by visual index and shifted up by the scroll. With content
                    ' Top 10, line height 20, visual index 3 and scroll 25, top = 10 + 60 - 25 =
                    ' 45.
                    Dim top As Single = contentR.Top + visualLineIndex * lineHeight - verticalScroll
                    Dim bounds As New SKRect(contentR.Left, top, contentR.Right, top + lineHeight)
                    Dim baselineY As Single = DRAVOLIOTextParagraphLayout.ComputeBaseline(bounds, paint)
                    ' Direction is decided per wrapped segment, so the rows of one paragraph can
                    ' differ in direction.
                    Dim segmentIsRtl As Boolean = DRAVOLIOTextParagraphLayout.ResolveIsRtl(segmentText)
                    ' Horizontal scroll applies only when word wrap is off, since wrapped rows are
                    ' cut to the content width.
                    Dim inlineHorizontalOffset As Single = If(wordWrap, 0.0F, horizontalScrollOffsetPx)
                    Dim inlineLayout As DRAVOLIOTextInlineLayout = DRAVOLIOTextInlineLayout.Create(bounds, paint, inlineHorizontalOffset, segmentText, segmentIsRtl, crispRendering)
                    list.Add(New DRAVOLIOTextWrappedLine(visualLineIndex,
                                                    logicalLineIndex,
                                                    globalStart,
                                                    segment.Length,
                                                    segmentText,
                                                    bounds,
                                                    baselineY,
                                                    segmentIsRtl,
                                                    inlineLayout))
                    visualLineIndex += 1
                Next segment
            Next logicalLineIndex

            ' Guarantees one empty line at the text start, so the queries always have a line to
            ' return.
            If list.Count = 0 Then
                Dim bounds As New SKRect(contentR.Left, contentR.Top - verticalScroll, contentR.Right, contentR.Top + lineHeight - verticalScroll)
                Dim inlineLayout As DRAVOLIOTextInlineLayout = DRAVOLIOTextInlineLayout.Create(bounds, paint, 0.0F, String.Empty, False, crispRendering)
                list.Add(New DRAVOLIOTextWrappedLine(0, 0, 0, 0, String.Empty, bounds, DRAVOLIOTextParagraphLayout.ComputeBaseline(bounds, paint), False, inlineLayout))
            End If

            ' Total height is the row count times the line height; for example, 5 rows of 20 px
            ' give 100.
            Dim totalH As Single = Math.Max(lineHeight, list.Count * lineHeight)
            Dim result As New DRAVOLIOTextParagraphLayout(safeDocument.Text, contentR, list, lineHeight, totalH, wordWrap)
            ' Validate is compiled into DEBUG builds only, because of its Conditional attribute.
            result.Validate()
            Return result
        End Function

        ''' <summary>
        ''' Returns the wrapped line that owns the supplied absolute text index.
        ''' </summary>
        Friend Function GetLineFromTextIndex(textIndex As Integer) As DRAVOLIOTextWrappedLine
            ' Clamps the index first, then scans the rows in order. When no row claims the index,
            ' the first row is returned for 0 or below and the last row otherwise.
            If Me.Lines.Count = 0 Then Return Nothing

            Dim safeIndex As Integer = Me.ClampTextIndex(textIndex)
            For Each line As DRAVOLIOTextWrappedLine In Me.Lines
                If line IsNot Nothing AndAlso line.ContainsTextIndex(safeIndex) Then Return line
            Next line

            If safeIndex <= 0 Then Return Me.Lines(0)
            Return Me.Lines(Me.Lines.Count - 1)
        End Function

        ''' <summary>
        ''' Resolves the wrapped line for the supplied viewport point.
        ''' </summary>
        Friend Function GetLineFromPoint(ptPx As SKPoint) As DRAVOLIOTextWrappedLine
            If Me.Lines.Count = 0 Then Return Nothing

            Dim best As DRAVOLIOTextWrappedLine = Me.Lines(0)
            Dim bestDistance As Single = Math.Abs(ptPx.Y - best.Bounds.MidY)

            For lineIndex As Integer = 1 To Me.Lines.Count - 1
                Dim candidate As DRAVOLIOTextWrappedLine = Me.Lines(lineIndex)
                If candidate Is Nothing Then Continue For

                If ptPx.Y >= candidate.Bounds.Top AndAlso ptPx.Y <= candidate.Bounds.Bottom Then Return candidate
                Dim distance As Single = Math.Abs(ptPx.Y - candidate.Bounds.MidY)
                If distance < bestDistance Then
                    bestDistance = distance
                    best = candidate
                End If
            Next lineIndex

            Return best
        End Function

        ''' <summary>
        ''' Returns the caret point for the requested absolute text index.
        ''' </summary>
        Friend Function GetCaretPoint(textIndex As Integer) As SKPoint
            Dim ownerLine As DRAVOLIOTextWrappedLine = Me.GetLineFromTextIndex(textIndex)
            If ownerLine Is Nothing OrElse ownerLine.InlineLayout Is Nothing Then
                Return New SKPoint(Me.ContentRect.Left, Me.ContentRect.Top)
            End If

            Dim localIndex As Integer = ownerLine.ToLocalIndex(textIndex)
            Dim caretX As Single = ownerLine.InlineLayout.GetCaretX(localIndex)
            ' Y is the owning row's baseline, not its top. Without an owning row or inline layout,
            ' the content rect's top-left corner is returned.
            Return New SKPoint(caretX, ownerLine.BaselineY)
        End Function

        ''' <summary>
        ''' Resolves the absolute text index nearest to the supplied viewport point.
        ''' </summary>
        Friend Function GetIndexFromPoint(ptPx As SKPoint) As Integer
            Dim targetLine As DRAVOLIOTextWrappedLine = Me.GetLineFromPoint(ptPx)
            If targetLine Is Nothing OrElse targetLine.InlineLayout Is Nothing Then Return 0

            ' X is hit-tested within the chosen row, and the local result is mapped back to a
            ' document index.
            Dim localIndex As Integer = targetLine.InlineLayout.GetIndexFromX(ptPx.X)
            Return targetLine.ToGlobalIndex(localIndex)
        End Function

        ''' <summary>
        ''' Clamps an absolute text index to the bounds of the layout text.
        ''' </summary>
        Friend Function ClampTextIndex(index As Integer) As Integer
            If index < 0 Then Return 0
            If index > Me.Text.Length Then Return Me.Text.Length
            Return index
        End Function

        ''' <summary>
        ''' Segments a logical paragraph into one or more visual wrapped lines.
        ''' </summary>
        Private Shared Function BuildWrapSegments(text As String,
                                                  maxWidth As Single,
                                                  paint As SKPaint,
                                                  wordWrap As Boolean) As IReadOnlyList(Of DRAVOLIOTextParagraphLayout.WrapSegment)
            Dim safeText As String = If(text, String.Empty)
            Dim segments As New List(Of DRAVOLIOTextParagraphLayout.WrapSegment)()

            ' An empty logical line still yields one zero-length segment, so blank lines take up a
            ' visual row.
            If safeText.Length = 0 Then
                segments.Add(New DRAVOLIOTextParagraphLayout.WrapSegment(0, 0))
                Return segments
            End If

            ' Nothing is wrapped when word wrap is off, when there is no paint to measure with, or
            ' when the width is 4 px or less; the whole line becomes one segment.
            If Not wordWrap OrElse paint Is Nothing OrElse maxWidth <= 4.0F Then
                segments.Add(New DRAVOLIOTextParagraphLayout.WrapSegment(0, safeText.Length))
                Return segments
            End If

            Dim cursor As Integer = 0
            While cursor < safeText.Length
                Dim remaining As Integer = safeText.Length - cursor
                Dim fitLen As Integer = DRAVOLIOTextParagraphLayout.FindMaxFittingLength(safeText, cursor, remaining, maxWidth, paint)

                ' Forcing at least one character guarantees progress even when a single glyph is
                ' wider than the line.
                If fitLen <= 0 Then fitLen = 1

                ' A word break is looked for only when the rest of the line does not fit.
                If fitLen < remaining Then
                    Dim wordBreak As Integer = DRAVOLIOTextParagraphLayout.FindWordBreakLength(safeText, cursor, fitLen)
                    If wordBreak > 0 Then fitLen = wordBreak
                End If

                segments.Add(New DRAVOLIOTextParagraphLayout.WrapSegment(cursor, fitLen))
                cursor += fitLen
            End While

            Return segments
        End Function

        ''' <summary>
        ''' Measures the maximum substring length that fits in the supplied width.
        ''' </summary>
        Private Shared Function FindMaxFittingLength(text As String,
                                                     start As Integer,
                                                     maxLength As Integer,
                                                     maxWidth As Single,
                                                     paint As SKPaint) As Integer
            ' Binary search over lengths 1..maxLength, measuring shaped width with a 0.5 px
            ' tolerance. It assumes width grows with length, and returns 0 when even one character
            ' is too wide.
            Dim lo As Integer = 1
            Dim hi As Integer = maxLength
            Dim bestLen As Integer = 0

            While lo <= hi
                Dim mid As Integer = lo + (hi - lo) \ 2
                Dim width As Single = ZenleNor.TextRendering.DRAVOLIOShapedText.MeasureWidth(DRAVOLIOTextParagraphLayout.SafeSubstring(text, start, mid), paint)
                If width <= maxWidth + 0.5F Then
                    bestLen = mid
                    lo = mid + 1
                Else
                    hi = mid - 1
                End If
            End While

            Return bestLen
        End Function

        ''' <summary>
        ''' Searches backwards from the width-limited end index to find a friendly break opportunity.
        ''' </summary>
        Private Shared Function FindWordBreakLength(text As String,
                                                    start As Integer,
                                                    maxLen As Integer) As Integer
            ' Scans forward and records the length up to and including the last whitespace, hyphen
            ' or slash. Example: "foo bar baz" from 0 with maxLen 9 records 4, then 8, so the row
            ' becomes "foo bar " and "baz" starts the next row.
            Dim lastBreak As Integer = -1
            Dim endIndex As Integer = Math.Min(text.Length, start + maxLen)

            For index As Integer = start To endIndex - 1
                Dim ch As Char = text(index)
                If Char.IsWhiteSpace(ch) OrElse ch = "-"c OrElse ch = "/"c Then lastBreak = index - start + 1
            Next index

            ' Zero means no usable break was found: either there is none, or the last one is
            ' already at the fitted end. In both cases the caller keeps the width-limited length.
            If lastBreak <= 0 OrElse lastBreak = maxLen Then Return 0
            Return lastBreak
        End Function

        ''' <summary>
        ''' Returns a substring guarded against runaway multiline wrap indexes.
        ''' </summary>
        Private Shared Function SafeSubstring(text As String,
                                              start As Integer,
                                              length As Integer) As String
            Dim safeText As String = If(text, String.Empty)
            ' Negative starts are raised to 0, starts past the end give an empty string, and the
            ' length is trimmed to the text end.
            If start < 0 Then start = 0
            If start >= safeText.Length Then Return String.Empty
            If length < 0 Then length = 0
            If start + length > safeText.Length Then length = safeText.Length - start
            If length <= 0 Then Return String.Empty
            Return safeText.Substring(start, length)
        End Function

        ''' <summary>
        ''' Resolves a paint-stable line height for wrapped multiline geometry.
        ''' </summary>
        Private Shared Function ComputeLineHeight(paint As SKPaint) As Single
            ' 16 px is the fallback when there is no paint, and also when the metrics give 1 px or
            ' less.
            If paint Is Nothing Then Return 16.0F

            Dim metrics As SKFontMetrics = ZenleNor.TextRendering.DRAVOLIOTextMetrics.ResolveFontMetrics(paint)
            ' Non-negative leading is added and the result is rounded up to whole pixels; for
            ' example, 18.3 becomes 19.
            Dim lh As Single = ZenleNor.TextRendering.DRAVOLIOTextMetrics.ResolveLineHeight(metrics, paint) + Math.Max(0.0F, metrics.Leading)
            If lh <= 1.0F Then lh = 16.0F
            Return CSng(Math.Ceiling(lh))
        End Function

        ''' <summary>
        ''' Computes the baseline for one wrapped visual line.
        ''' </summary>
        Private Shared Function ComputeBaseline(bounds As SKRect,
                                                paint As SKPaint) As Single
            ' Without a paint the baseline falls at the row's vertical middle.
            If paint Is Nothing Then Return bounds.MidY
            Return ZenleNor.TextRendering.DRAVOLIOTextMetrics.ResolveCenteredBaselineY(bounds, paint)
        End Function

        ''' <summary>
        ''' Resolves whether a wrapped line contains any directional characters.
        ''' </summary>
        Private Shared Function ResolveIsRtl(text As String) As Boolean
            ' Shaping failures are swallowed, and the row is then treated as left-to-right.
            Try
                Return ZenleNor.TextRendering.DRAVOLIOShapedText.IsRtl(If(text, String.Empty))
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Normalizes tiny scroll drift so hit-test and render use the same coordinates.
        ''' </summary>
        Private Shared Function NormalizeScroll(value As Single) As Single
            ' NaN and infinity become 0, and values under 0.01 px in magnitude snap to 0; for
            ' example, 0.004 becomes 0.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If Math.Abs(value) < 0.01F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' Debug-time walk over the wrapped lines.
        ''' </summary>
        <System.Diagnostics.Conditional("DEBUG")>
        Private Sub Validate()
            If Me.Lines Is Nothing Then Return

            For lineIndex As Integer = 0 To Me.Lines.Count - 1
                Dim line As DRAVOLIOTextWrappedLine = Me.Lines(lineIndex)
            Next lineIndex
        End Sub

    End Class
End Namespace
