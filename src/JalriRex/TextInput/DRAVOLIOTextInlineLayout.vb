' Lays out one line of display text and turns it into a table of caret X positions, one per caret
' index. The constructor measures the non-whitespace part as a whole, adds trailing whitespace one
' character at a time, and places the text start from the edge chosen by direction and scroll. It
' then fills the caret table once. Caret lookup, hit testing, visual arrow moves and selection
' rectangles all read that same table, so they always agree with each other. An instance is
' immutable, so a caller builds a new one whenever the text, paint, scroll or direction changes.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.TextRendering

Namespace JalriRex.TextInput
''' <summary>
'''  Shaped inline layout for one-line text editing.
'''  It keeps width measurement, RTL mapping, end-padding whitespace handling,
'''  caret mapping, hit testing and selection rectangles in one authority.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextInlineLayout
    ''' <summary>
    ''' Holds Text.Length + 1 entries, where entry i is the screen X of the caret that sits before
    ''' character i. It is filled once in the constructor and only read afterwards.
    ''' </summary>
    Private ReadOnly _caretXs As Single()

    Public ReadOnly Property Text As String
    Public ReadOnly Property IsRtl As Boolean
    Public ReadOnly Property ContentRect As SKRect
    Public ReadOnly Property ScrollOffsetPx As Single
    Public ReadOnly Property FullWidth As Single
    Public ReadOnly Property TextX As Single
    Public ReadOnly Property ShapedRun As DRAVOLIOTextShapedRun

    Public Shared Function Create(contentR As SKRect,
                                  paint As SKPaint,
                                  scrollOffsetPx As Single,
                                  displayText As String,
                                  isRtl As Boolean) As DRAVOLIOTextInlineLayout
        Return New DRAVOLIOTextInlineLayout(contentR, paint, scrollOffsetPx, displayText, isRtl)
    End Function

    Private Sub New(contentR As SKRect,
                    paint As SKPaint,
                    rawScrollOffset As Single,
                    displayText As String,
                    rightToLeft As Boolean)

        Me.Text = If(displayText, String.Empty)
        Me.IsRtl = rightToLeft
        Me.ContentRect = contentR
        ' A NaN or infinite scroll offset becomes 0, so TextX and every caret X stay finite.
        Me.ScrollOffsetPx = NormalizeScroll(rawScrollOffset)

        ' With no paint or no text, the table has one caret at TextX. In RTL that is the right
        ' edge plus scroll, which matches the non-empty formula when the visible width is 0.
        If paint Is Nothing OrElse Me.Text.Length = 0 Then
            Me.FullWidth = 0.0F
            Me.TextX = If(rightToLeft, contentR.Right + Me.ScrollOffsetPx, contentR.Left - Me.ScrollOffsetPx)
            Me.ShapedRun = DRAVOLIOTextShapedRun.Empty(Me.Text)
            _caretXs = New Single() {Me.TextX}
            Return
        End If

        Me.ShapedRun = DRAVOLIOShapedText.GetShapedRun(Me.Text, paint)

        ' Trailing whitespace is split off and measured per character. For "ab  ", trailingStart
        ' is 2, the visible part is "ab" and the trailing part is two spaces, each adding one
        ' space advance to FullWidth.
        Dim trailingStart As Integer = GetTrailingWhitespaceStart(Me.Text)
        Dim visibleText As String = Me.Text.Substring(0, trailingStart)
        Dim trailingWhitespace As String = Me.Text.Substring(trailingStart)

        Dim visibleWidth As Single = MeasureVisibleWidth(visibleText, paint)
        Dim whitespaceWidth As Single = MeasureWhitespaceAdvance(trailingWhitespace, paint)

        Me.FullWidth = visibleWidth + whitespaceWidth

        ' RTL places the visible text so its right end meets contentR.Right, and scroll is added
        ' instead of subtracted. For example, Right = 200, visibleWidth = 50 and scroll = 0 give
        ' TextX = 150. Trailing whitespace in RTL then extends to the left of TextX.
        If rightToLeft Then
            ' In RTL mode, caretIndex = logical index, while screen X changes on the opposite side.
            Me.TextX = contentR.Right - visibleWidth + Me.ScrollOffsetPx
        Else
            Me.TextX = contentR.Left - Me.ScrollOffsetPx
        End If

        _caretXs = BuildStableCaretMap(Me.Text, paint, Me.TextX, visibleWidth, trailingStart, rightToLeft)
    End Sub

    ''' <summary>
    ''' Out-of-range indexes are clamped, so -3 maps to the first caret and anything past the end
    ''' maps to the last caret.
    ''' </summary>
    Public Function GetCaretX(index As Integer) As Single
        If _caretXs Is Nothing OrElse _caretXs.Length = 0 Then Return TextX
        If index < 0 Then index = 0
        If index >= _caretXs.Length Then index = _caretXs.Length - 1
        Return _caretXs(index)
    End Function

    ''' <summary>
    ''' Hit test by a linear scan for the caret whose X is nearest to x. The strict comparison keeps
    ''' the lower index on ties. For example, carets {10, 20, 30} and x = 24 give index 1. With one
    ''' caret or none, the result is 0.
    ''' </summary>
    Public Function GetIndexFromX(x As Single) As Integer
        If _caretXs Is Nothing OrElse _caretXs.Length <= 1 Then Return 0

        Dim best As Integer = 0
        Dim bestDelta As Single = Math.Abs(x - _caretXs(0))

        For i As Integer = 1 To _caretXs.Length - 1
            Dim delta As Single = Math.Abs(x - _caretXs(i))
            If delta < bestDelta Then
                bestDelta = delta
                best = i
            End If
        Next

        Return best
    End Function

    ''' <summary>
    ''' Finds the caret whose X is nearest on the requested side of the current caret. Only the sign
    ''' of direction counts, and carets within 0.01 px are ignored. In RTL, moving right can
    ''' therefore lower the logical index. If no caret lies on that side, the current (clamped)
    ''' index is returned.
    ''' </summary>
    Public Function GetNextVisualCaretIndex(currentIndex As Integer, direction As Integer) As Integer
        If _caretXs Is Nothing OrElse _caretXs.Length <= 1 Then Return 0

        If currentIndex < 0 Then currentIndex = 0
        If currentIndex >= _caretXs.Length Then currentIndex = _caretXs.Length - 1
        If direction = 0 Then Return currentIndex

        Dim currentX As Single = _caretXs(currentIndex)
        Dim bestIndex As Integer = currentIndex
        Dim bestDistance As Single = Single.MaxValue

        For i As Integer = 0 To _caretXs.Length - 1
            If i = currentIndex Then Continue For

            Dim dx As Single = _caretXs(i) - currentX
            If direction > 0 Then
                If dx > 0.01F AndAlso dx < bestDistance Then
                    bestDistance = dx
                    bestIndex = i
                End If
            Else
                If dx < -0.01F AndAlso (-dx) < bestDistance Then
                    bestDistance = -dx
                    bestIndex = i
                End If
            End If
        Next

        Return bestIndex
    End Function

    ''' <summary>
    ''' The selection ends are turned into caret X values and ordered, because in RTL startX is
    ''' usually greater than endX. The span is clipped to contentR horizontally and sized from the
    ''' font ascent and descent around baselineY, kept 1 px inside the top and bottom.
    ''' </summary>
    Public Function GetSelectionRect(selectionStart As Integer,
                                     selectionLength As Integer,
                                     baselineY As Single,
                                     paint As SKPaint,
                                     contentR As SKRect) As SKRect

        If selectionLength <= 0 Then Return SKRect.Empty
        If paint Is Nothing Then Return SKRect.Empty

        Dim start As Integer = Math.Max(0, selectionStart)
        ' End is computed from the unclamped start, so start -2 with length 5 yields the range
        ' 0..3.
        Dim [end] As Integer = Math.Max(0, selectionStart + selectionLength)

        If start > Text.Length Then start = Text.Length
        If [end] > Text.Length Then [end] = Text.Length
        If [end] <= start Then Return SKRect.Empty

        Dim startX As Single = GetCaretX(start)
        Dim endX As Single = GetCaretX([end])

        Dim left As Single = Math.Max(contentR.Left, Math.Min(startX, endX))
        Dim right As Single = Math.Min(contentR.Right, Math.Max(startX, endX))
        If right <= left Then Return SKRect.Empty

        Dim metrics As SKFontMetrics = paint.FontMetrics
        Dim top As Single = Math.Max(contentR.Top + 1.0F, baselineY + metrics.Ascent)
        Dim bottom As Single = Math.Min(contentR.Bottom - 1.0F, baselineY + metrics.Descent)

        ' If clipping leaves no height, the rectangle falls back to max(8, TextSize) below top,
        ' still capped at contentR.Bottom - 1.
        If bottom <= top Then
            bottom = Math.Min(contentR.Bottom - 1.0F, top + Math.Max(8.0F, paint.TextSize))
        End If

        Return New SKRect(left, top, right, bottom)
    End Function

    ''' <summary>
    ''' Carets inside the visible text come from measuring the whole prefix (LTR) or suffix (RTL)
    ''' with the shaped measurer, so shaping between characters is reflected. Carets in trailing
    ''' whitespace accumulate per-character advances past that. For example, LTR "ab " with widths a
    ''' = 5, ab = 11, space = 3 and origin 0 gives {0, 5, 11, 14}. Each visible index needs one full
    ''' measure.
    ''' </summary>
    Private Shared Function BuildStableCaretMap(sourceText As String,
                                                paint As SKPaint,
                                                originX As Single,
                                                visibleWidth As Single,
                                                trailingStart As Integer,
                                                rightToLeft As Boolean) As Single()

        Dim src As String = If(sourceText, String.Empty)
        Dim charCount As Integer = src.Length
        ' A VB array bound is the upper index, so this allocates charCount + 1 slots.
        Dim caretXs(charCount) As Single

        If charCount = 0 OrElse paint Is Nothing Then
            caretXs(0) = originX
            Return caretXs
        End If

        If trailingStart < 0 Then trailingStart = 0
        If trailingStart > charCount Then trailingStart = charCount

        Dim visibleText As String = src.Substring(0, trailingStart)

        If rightToLeft Then
            ' Caret i sits at the origin plus the width of the text from i onward. Caret 0 lands
            ' at the right end of the visible text, and caret trailingStart lands at the origin.
            For i As Integer = 0 To trailingStart
                Dim suffix As String = visibleText.Substring(i)
                caretXs(i) = originX + MeasureVisibleWidth(suffix, paint)
            Next

            Dim rtlX As Single = originX
            ' Trailing whitespace in RTL continues leftward from the origin, one advance per
            ' character.
            For i As Integer = trailingStart + 1 To charCount
                rtlX -= MeasureCharAdvance(src(i - 1), paint)
                caretXs(i) = rtlX
            Next
        Else
            For i As Integer = 0 To trailingStart
                Dim prefix As String = visibleText.Substring(0, i)
                caretXs(i) = originX + MeasureVisibleWidth(prefix, paint)
            Next

            ' In LTR, trailing whitespace starts at the right end of the visible text and grows
            ' rightward.
            Dim ltrX As Single = originX + visibleWidth
            For i As Integer = trailingStart + 1 To charCount
                ltrX += MeasureCharAdvance(src(i - 1), paint)
                caretXs(i) = ltrX
            Next
        End If

        Return caretXs
    End Function

    ''' <summary>
    ''' Returns the index where the trailing whitespace run begins. All-whitespace text gives 0, and
    ''' text with no trailing whitespace gives its Length.
    ''' </summary>
    Private Shared Function GetTrailingWhitespaceStart(value As String) As Integer
        If String.IsNullOrEmpty(value) Then Return 0

        Dim i As Integer = value.Length
        While i > 0 AndAlso Char.IsWhiteSpace(value(i - 1))
            i -= 1
        End While
        Return i
    End Function

    Private Shared Function MeasureVisibleWidth(value As String, paint As SKPaint) As Single
        If String.IsNullOrEmpty(value) OrElse paint Is Nothing Then Return 0.0F
        ' A negative measured width is floored to 0.
        Return Math.Max(0.0F, DRAVOLIOShapedText.MeasureWidth(value, paint))
    End Function

    Private Shared Function MeasureWhitespaceAdvance(value As String, paint As SKPaint) As Single
        If String.IsNullOrEmpty(value) OrElse paint Is Nothing Then Return 0.0F

        Dim total As Single = 0.0F
        For Each ch As Char In value
            total += MeasureCharAdvance(ch, paint)
        Next
        Return total
    End Function

    ''' <summary>
    ''' A tab counts as four space advances, and any other whitespace as one. Other characters are
    ''' measured alone; if that width is tiny, NaN or infinite, the result falls back to max(2,
    ''' TextSize × 0.25), which is 4 at TextSize 16.
    ''' </summary>
    Private Shared Function MeasureCharAdvance(ch As Char, paint As SKPaint) As Single
        If paint Is Nothing Then Return 4.0F

        If ch = ControlChars.Tab Then
            Return MeasureSingleSpace(paint) * 4.0F
        End If

        If Char.IsWhiteSpace(ch) Then
            Return MeasureSingleSpace(paint)
        End If

        Dim glyph As String = ch.ToString()
        Dim width As Single = paint.MeasureText(glyph)
        If width > 0.01F AndAlso Not Single.IsNaN(width) AndAlso Not Single.IsInfinity(width) Then
            Return width
        End If

        Return Math.Max(2.0F, paint.TextSize * 0.25F)
    End Function

    Private Shared Function MeasureSingleSpace(paint As SKPaint) As Single
        If paint Is Nothing Then Return 4.0F

        Dim width As Single = paint.MeasureText(" ")
        If width > 0.01F AndAlso Not Single.IsNaN(width) AndAlso Not Single.IsInfinity(width) Then
            Return width
        End If

        ' If the space itself measures as nothing, its advance is inferred as the width of "n n"
        ' minus "nn". The last fallback is max(3, TextSize × 0.28), which is 5.6 at TextSize 20.
        Dim pairWidth As Single = paint.MeasureText("n n")
        Dim joinedWidth As Single = paint.MeasureText("nn")
        Dim delta As Single = pairWidth - joinedWidth
        If delta > 0.01F AndAlso Not Single.IsNaN(delta) AndAlso Not Single.IsInfinity(delta) Then
            Return delta
        End If

        Return Math.Max(3.0F, paint.TextSize * 0.28F)
    End Function

    Private Shared Function NormalizeScroll(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
        Return value
    End Function
End Class
End Namespace
