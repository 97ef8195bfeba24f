' Lays out one line of text inside a content rectangle and turns it into a caret map. The map is
' an array with the x position of every caret slot from 0 to the text length. The constructor
' fixes the origin TextX from the scroll offset and direction. It measures the text without its
' trailing whitespace as one piece, adds the whitespace per character, and then fills the map
' once. Caret x, hit testing and arrow movement read only that map, and selection rectangles also
' use font metrics for their height. An instance never changes after construction, so it must be
' rebuilt when text, paint, rect or scroll change.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.TextRendering

Namespace ZenleNor.TextInput
    ''' <summary>Single-line text layout.</summary>
    Friend NotInheritable Class DRAVOLIOTextInlineLayout
        Friend Shared Function Create(contentR As SKRect, paint As SKPaint, scrollOffsetPx As Single, displayText As String, isRtl As Boolean, Optional crispRendering As Boolean = True) As DRAVOLIOTextInlineLayout
            Return New DRAVOLIOTextInlineLayout(contentR, paint, scrollOffsetPx, displayText, isRtl, crispRendering)
        End Function

        Private Sub New(contentR As SKRect, paint As SKPaint, scrollOffsetPx As Single, displayText As String, isRtl As Boolean, crispRendering As Boolean)
            _Text = If(displayText, String.Empty)
            _IsRtl = isRtl
            _ContentRect = contentR
            _ScrollOffsetPx = NormalizeScroll(scrollOffsetPx)

            ' Without paint or text there is nothing to measure. The origin sits at the leading
            ' edge shifted by scroll (the right edge for RTL, the left for LTR), and the map gets
            ' one slot so index 0 still has a position.
            If paint Is Nothing OrElse Me.Text.Length = 0 Then
                _FullWidth = 0.0F
                _TextX = ResolveTextOriginX(If(isRtl, contentR.Right + Me.ScrollOffsetPx, contentR.Left - Me.ScrollOffsetPx), crispRendering)
                _ShapedRun = DRAVOLIOTextShapedRun.Empty(Me.Text)
                _caretXs = New Single() {Me.TextX}
                Return
            End If
            _ShapedRun = DRAVOLIOShapedText.GetShapedRun(Me.Text, paint)

            ' Trailing whitespace is measured apart from the run, per character with space
            ' advances. For "ab  ", trailingStart is 2, visibleText is "ab" and trailingText is
            ' the two spaces.
            Dim trailingStart As Integer = GetTrailingWhitespaceStart(Me.Text)
            Dim visibleText As String = Me.Text.Substring(0, trailingStart)
            Dim trailingText As String = Me.Text.Substring(trailingStart)
            Dim visibleWidth As Single = MeasureVisibleWidth(visibleText, paint)
            Dim trailingWidth As Single = MeasureWhitespaceAdvance(trailingText, paint)
            _FullWidth = visibleWidth + trailingWidth
            ' RTL puts the right end of the visible text at the content's right edge, and a
            ' positive scroll pushes it right. Trailing whitespace lies left of TextX, so it plays
            ' no part in this offset. LTR starts at the left edge, and a positive scroll moves the
            ' text left.
            If isRtl Then
                _TextX = ResolveTextOriginX(contentR.Right - visibleWidth + Me.ScrollOffsetPx, crispRendering)
            Else
                _TextX = ResolveTextOriginX(contentR.Left - Me.ScrollOffsetPx, crispRendering)
            End If
            _caretXs = BuildStableCaretMap(Me.Text, paint, Me.TextX, visibleWidth, trailingStart, isRtl)
        End Sub

        ''' <summary>
        ''' Holds one x per caret slot, Text.Length + 1 entries, filled in the constructor and only
        ''' read afterwards.
        ''' </summary>
        Private ReadOnly _caretXs As Single()
        Friend ReadOnly Property Text As String
        Friend ReadOnly Property IsRtl As Boolean
        Friend ReadOnly Property ContentRect As SKRect
        Friend ReadOnly Property ScrollOffsetPx As Single
        Friend ReadOnly Property FullWidth As Single
        Friend ReadOnly Property TextX As Single
        Friend ReadOnly Property ShapedRun As DRAVOLIOTextShapedRun

        ''' <summary>
        ''' Out-of-range indices are clamped to the first or last slot rather than rejected, so an
        ''' index beyond the text yields the end position.
        ''' </summary>
        Friend Function GetCaretX(index As Integer) As Single
            If _caretXs Is Nothing OrElse _caretXs.Length = 0 Then Return Me.TextX
            If index < 0 Then index = 0
            If index >= _caretXs.Length Then index = _caretXs.Length - 1
            Return _caretXs(index)
        End Function

        ''' <summary>
        ''' Hit testing is a linear scan for the slot whose x is closest to the point. Only a
        ''' strictly smaller distance wins, so ties keep the lower index. With map [10,16,23,27],
        ''' x=19.5 is 3.5 px from both slot 1 and slot 2 and gives 1.
        ''' </summary>
        Friend Function GetIndexFromX(x As Single) As Integer
            If _caretXs Is Nothing OrElse _caretXs.Length <= 1 Then Return 0
            Dim bestIndex As Integer = 0
            Dim bestDistance As Single = Math.Abs(x - _caretXs(0))
            For index As Integer = 1 To _caretXs.Length - 1
                Dim distance As Single = Math.Abs(x - _caretXs(index))
                If distance < bestDistance Then
                    bestDistance = distance
                    bestIndex = index
                End If
            Next
            Return bestIndex
        End Function

        ''' <summary>
        ''' Moves by screen position, not by logical index, so in RTL text a rightward move lowers
        ''' the index. The result is the slot nearest to the current x strictly on the requested
        ''' side, and only the sign of direction matters. Slots within 0.01 px of the current x are
        ''' skipped, and if no slot lies on that side the current index is returned unchanged. With
        ''' map [10,16,23,27] and index 1, direction 1 gives 2 and direction -1 gives 0.
        ''' </summary>
        Friend Function GetNextVisualCaretIndex(currentIndex As Integer, direction As Integer) As Integer
            If _caretXs Is Nothing OrElse _caretXs.Length <= 1 Then Return 0
            If currentIndex < 0 Then currentIndex = 0
            If currentIndex >= _caretXs.Length Then currentIndex = _caretXs.Length - 1
            If direction = 0 Then Return currentIndex

            Dim currentX As Single = _caretXs(currentIndex)
            Dim bestIndex As Integer = currentIndex
            Dim bestDelta As Single = Single.MaxValue
            For index As Integer = 0 To _caretXs.Length - 1
                If index = currentIndex Then Continue For
                Dim delta As Single = _caretXs(index) - currentX
                If direction > 0 Then
                    If delta > 0.01F AndAlso delta < bestDelta Then
                        bestDelta = delta
                        bestIndex = index
                    End If
                Else
                    If delta < -0.01F AndAlso (-delta) < bestDelta Then
                        bestDelta = -delta
                        bestIndex = index
                    End If
                End If
            Next
            Return bestIndex
        End Function

        ''' <summary>
        ''' Spans the caret x of both ends. Min and Max order them, so RTL maps where the start lies
        ''' right of the end still work, and the span is clipped to contentR.
        ''' </summary>
        Friend Function GetSelectionRect(selectionStart As Integer, selectionLength As Integer, baselineY As Single, paint As SKPaint, contentR As SKRect) As SKRect
            If selectionLength <= 0 Then Return SKRect.Empty
            If paint Is Nothing Then Return SKRect.Empty

            Dim startIndex As Integer = Math.Max(0, selectionStart)
            Dim endIndex As Integer = Math.Max(0, selectionStart + selectionLength)
            If startIndex > Me.Text.Length Then startIndex = Me.Text.Length
            If endIndex > Me.Text.Length Then endIndex = Me.Text.Length
            If endIndex <= startIndex Then Return SKRect.Empty

            Dim x1 As Single = GetCaretX(startIndex)
            Dim x2 As Single = GetCaretX(endIndex)
            Dim left As Single = Math.Max(contentR.Left, Math.Min(x1, x2))
            Dim right As Single = Math.Min(contentR.Right, Math.Max(x1, x2))
            If right <= left Then Return SKRect.Empty

            Dim metrics As SKFontMetrics = DRAVOLIOTextMetrics.ResolveFontMetrics(paint)
            ' Height runs from ascent to descent around the baseline, kept 1 px inside the content
            ' rect. For example, baseline 20, ascent -12 and descent 4 in a 0..30 rect give top 8
            ' and bottom 24. If clipping collapses it, the height falls back to the larger of 8 px
            ' and the text size, still capped at the content bottom.
            Dim top As Single = Math.Max(contentR.Top + 1.0F, baselineY + metrics.Ascent)
            Dim bottom As Single = Math.Min(contentR.Bottom - 1.0F, baselineY + metrics.Descent)
            If bottom <= top Then bottom = Math.Min(contentR.Bottom - 1.0F, top + Math.Max(8.0F, paint.TextSize))
            Return New SKRect(left, top, right, bottom)
        End Function

        ''' <summary>
        ''' LTR slots are measured as whole prefixes of the visible text and RTL slots as suffixes.
        ''' In RTL, slot 0 is textX + visibleWidth and slot trailingStart is textX. Trailing
        ''' whitespace slots then continue outward by per-character advances: rightward from the
        ''' visible end in LTR, leftward from textX in RTL. For LTR with textX 10 and "ab ", prefix
        ''' widths 6 and 13 and a 4 px space give [10,16,23,27].
        ''' </summary>
        Private Shared Function BuildStableCaretMap(text As String, paint As SKPaint, textX As Single, visibleWidth As Single, trailingStart As Integer, isRtl As Boolean) As Single()
            Dim safeText As String = If(text, String.Empty)
            Dim len As Integer = safeText.Length
            Dim result(len) As Single

            If len = 0 OrElse paint Is Nothing Then
                result(0) = textX
                Return result
            End If

            ' Keeps trailingStart inside 0..len so the Substring calls stay in range.
            If trailingStart < 0 Then trailingStart = 0
            If trailingStart > len Then trailingStart = len
            Dim visibleText As String = safeText.Substring(0, trailingStart)

            If isRtl Then
                For offset As Integer = 0 To trailingStart
                    Dim suffix As String = visibleText.Substring(offset)
                    result(offset) = textX + MeasureVisibleWidth(suffix, paint)
                Next
                Dim nextX As Single = textX
                For index As Integer = trailingStart + 1 To len
                    nextX -= MeasureCharAdvance(safeText(index - 1), paint)
                    result(index) = nextX
                Next
            Else
                For offset As Integer = 0 To trailingStart
                    Dim prefix As String = visibleText.Substring(0, offset)
                    result(offset) = textX + MeasureVisibleWidth(prefix, paint)
                Next
                Dim nextX As Single = textX + visibleWidth
                For index As Integer = trailingStart + 1 To len
                    nextX += MeasureCharAdvance(safeText(index - 1), paint)
                    result(index) = nextX
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns the length of the text without its trailing whitespace run. An all-whitespace
        ''' string gives 0, and "ab  " gives 2.
        ''' </summary>
        Private Shared Function GetTrailingWhitespaceStart(value As String) As Integer
            If String.IsNullOrEmpty(value) Then Return 0

            Dim endIndex As Integer = value.Length
            Do While endIndex > 0 AndAlso Char.IsWhiteSpace(value(endIndex - 1))
                endIndex -= 1
            Loop
            Return endIndex
        End Function

        Private Shared Function MeasureVisibleWidth(value As String, paint As SKPaint) As Single
            If String.IsNullOrEmpty(value) OrElse paint Is Nothing Then Return 0.0F
            Return Math.Max(0.0F, DRAVOLIOShapedText.MeasureWidth(value, paint))
        End Function

        ''' <summary>
        ''' Sums MeasureCharAdvance per character, so each tab adds four space widths.
        ''' </summary>
        Private Shared Function MeasureWhitespaceAdvance(value As String, paint As SKPaint) As Single
            If String.IsNullOrEmpty(value) OrElse paint Is Nothing Then Return 0.0F

            Dim totalWidth As Single = 0.0F
            For Each ch As Char In value
                totalWidth += MeasureCharAdvance(ch, paint)
            Next
            Return totalWidth
        End Function

        ''' <summary>
        ''' A tab counts as four spaces and any other whitespace as one. Other characters are
        ''' measured alone. A width of 0.01 or less, NaN or infinity falls back to a quarter of the
        ''' text size with a 2 px floor, for example 4 px at size 16.
        ''' </summary>
        Private Shared Function MeasureCharAdvance(ch As Char, paint As SKPaint) As Single
            If paint Is Nothing Then Return 4.0F
            If ch = ControlChars.Tab Then Return MeasureSingleSpace(paint) * 4.0F
            If Char.IsWhiteSpace(ch) Then Return MeasureSingleSpace(paint)

            Dim width As Single = DRAVOLIOTextMetrics.MeasureSimpleTextWidth(ch.ToString(), paint)
            If width > 0.01F AndAlso Not Single.IsNaN(width) AndAlso Not Single.IsInfinity(width) Then Return width
            Return Math.Max(2.0F, paint.TextSize * 0.25F)
        End Function

        ''' <summary>
        ''' Tries the width of a lone space first, then the gap a space adds between two letters ("n
        ''' n" minus "nn"). The last resort is 0.28 of the text size with a 3 px floor.
        ''' </summary>
        Private Shared Function MeasureSingleSpace(paint As SKPaint) As Single
            If paint Is Nothing Then Return 4.0F

            Dim spaceWidth As Single = DRAVOLIOTextMetrics.MeasureSimpleTextWidth(" ", paint)
            If spaceWidth > 0.01F AndAlso Not Single.IsNaN(spaceWidth) AndAlso Not Single.IsInfinity(spaceWidth) Then Return spaceWidth

            Dim paired As Single = DRAVOLIOTextMetrics.MeasureSimpleTextWidth("n n", paint) - DRAVOLIOTextMetrics.MeasureSimpleTextWidth("nn", paint)
            If paired > 0.01F AndAlso Not Single.IsNaN(paired) AndAlso Not Single.IsInfinity(paired) Then Return paired
            Return Math.Max(3.0F, paint.TextSize * 0.28F)
        End Function

        ''' <summary>
        ''' With crisp rendering the origin goes through DRAVOLIOTextCrispRendering.SnapTextX;
        ''' otherwise it is used unchanged.
        ''' </summary>
        Private Shared Function ResolveTextOriginX(value As Single, crispRendering As Boolean) As Single
            If Not crispRendering Then Return value
            Return DRAVOLIOTextCrispRendering.SnapTextX(value)
        End Function

        ''' <summary>
        ''' Turns NaN or infinite scroll into 0 so it can't carry into TextX and every caret x.
        ''' </summary>
        Private Shared Function NormalizeScroll(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return value
        End Function

    End Class
End Namespace
