Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.TextRendering

Namespace ZenleNor.TextInput
    ''' <summary>
    ''' Computes caret positions, hit-test indices and scroll offsets for single-line and multiline
    ''' text input by asking freshly built inline or paragraph layouts. Single-line queries go
    ''' through BuildInlineLayout and multiline ones through BuildParagraphLayout, with text of
    ''' Nothing treated as empty and caret indices clamped to [0, length] before the layout sees
    ''' them. The class keeps no state beyond a constant: callers own the scroll offsets, pass them
    ''' in and store what comes back. EnsureCaretVisible nudges the horizontal offset toward the
    ''' caret and then hands it to EnsureScrollInRange, while EnsureVerticalScrollInRange clamps
    ''' vertical scroll against the paragraph's total height.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputLayoutEngine
        ''' <summary>
        ''' The caret is kept at least this far inside each horizontal edge of the content rect.
        ''' </summary>
        Private Const CARET_PADDING_PX As Single = 8.0F

        ''' <summary>
        ''' Every query method below builds a fresh layout, including the full caret map, so each
        ''' call costs a complete measurement of the text.
        ''' </summary>
        Friend Function BuildInlineLayout(contentR As SKRect,
                                          paint As SKPaint,
                                          scrollOffsetPx As Single,
                                          isRtl As Boolean,
                                          displayText As String,
                                          Optional crispRendering As Boolean = True) As DRAVOLIOTextInlineLayout
            ' Create takes the text before the direction flag, unlike this method's parameter
            ' order, so a change to either signature must keep this mapping straight. Text is
            ' forwarded as given, without the Nothing-to-empty step the query methods apply.
            Return DRAVOLIOTextInlineLayout.Create(contentR,
                                              paint,
                                              scrollOffsetPx,
                                              displayText,
                                              isRtl,
                                              crispRendering)
        End Function

        ''' <summary>
        ''' Both scroll offsets are forwarded unclamped, and Create takes wordWrap before the
        ''' horizontal offset. EnsureVerticalScrollInRange gives the valid vertical range.
        ''' </summary>
        Friend Function BuildParagraphLayout(contentR As SKRect,
                                             paint As SKPaint,
                                             displayText As String,
                                             wordWrap As Boolean,
                                             verticalScrollOffsetPx As Single,
                                             horizontalScrollOffsetPx As Single,
                                             Optional normalizeLineEndings As Boolean = True,
                                             Optional crispRendering As Boolean = True) As DRAVOLIOTextParagraphLayout
            ' Text of Nothing becomes empty before the multiline document is built.
            Return DRAVOLIOTextParagraphLayout.Create(DRAVOLIOTextMultilineDocument.FromText(If(displayText, String.Empty), normalizeLineEndings),
                                                 contentR,
                                                 paint,
                                                 verticalScrollOffsetPx,
                                                 wordWrap,
                                                 horizontalScrollOffsetPx,
                                                 crispRendering)
        End Function

        ''' <summary>
        ''' Empty text or a missing paint gives 0 without measuring, and Math.Max keeps the result
        ''' from ever being negative.
        ''' </summary>
        Friend Function MeasureTextWidth(value As String, paint As SKPaint) As Single
            If String.IsNullOrEmpty(value) Then Return 0.0F
            If paint Is Nothing Then Return 0.0F
            Return Math.Max(0.0F, DRAVOLIOShapedText.MeasureWidth(value, paint))
        End Function

        ''' <summary>
        ''' TextX comes from a full layout, so asking for the text origin and a caret position
        ''' separately measures the text twice.
        ''' </summary>
        Friend Function GetTextX(contentR As SKRect, paint As SKPaint, scrollOffsetPx As Single, isRtl As Boolean, displayText As String, Optional crispRendering As Boolean = True) As Single
            Return BuildInlineLayout(contentR, paint, scrollOffsetPx, isRtl, displayText, crispRendering).TextX
        End Function

        ''' <summary>
        ''' Forwards every argument unchanged, so both names give identical results, including the
        ''' clamping of out-of-range indices.
        ''' </summary>
        Friend Function GetCaretX(contentR As SKRect, paint As SKPaint, scrollOffsetPx As Single, caretIndex As Integer, isRtl As Boolean, displayText As String, Optional crispRendering As Boolean = True) As Single
            Return GetCaretXForIndex(contentR, paint, scrollOffsetPx, caretIndex, isRtl, displayText, crispRendering)
        End Function

        Friend Function GetCaretXForIndex(contentR As SKRect,
                                          paint As SKPaint,
                                          scrollOffsetPx As Single,
                                          index As Integer,
                                          isRtl As Boolean,
                                          displayText As String,
                                          Optional crispRendering As Boolean = True) As Single
            Dim safeText As String = If(displayText, String.Empty)
            ' Clamping keeps the layout from seeing an index past the text, for example 12 on
            ' "hello" becomes 5 and -3 becomes 0.
            Dim safeIndex As Integer = ClampIndex(index, safeText.Length)
            Return BuildInlineLayout(contentR, paint, scrollOffsetPx, isRtl, safeText, crispRendering).GetCaretX(safeIndex)
        End Function

        ''' <summary>
        ''' Only the point's X is used; a single-line layout ignores Y.
        ''' </summary>
        Friend Function GetIndexFromPoint(contentR As SKRect,
                                          paint As SKPaint,
                                          scrollOffsetPx As Single,
                                          ptPx As SKPoint,
                                          isRtl As Boolean,
                                          displayText As String,
                                          Optional crispRendering As Boolean = True) As Integer
            Dim safeText As String = If(displayText, String.Empty)
            ' The layout's answer is clamped again, so the returned index always lies in [0,
            ' length] whatever GetIndexFromX produces.
            Return ClampIndex(BuildInlineLayout(contentR, paint, scrollOffsetPx, isRtl, safeText, crispRendering).GetIndexFromX(ptPx.X),
                              safeText.Length)
        End Function

        ''' <summary>
        ''' The point and index are passed through unclamped, so the result is whatever the
        ''' paragraph layout's hit test returns.
        ''' </summary>
        Friend Function GetMultilineIndexFromPoint(contentR As SKRect,
                                                   paint As SKPaint,
                                                   ptPx As SKPoint,
                                                   displayText As String,
                                                   wordWrap As Boolean,
                                                   verticalScrollOffsetPx As Single,
                                                   horizontalScrollOffsetPx As Single,
                                                   Optional crispRendering As Boolean = True) As Integer
            ' Line endings are always normalized here, whatever the caller's document uses.
            Return BuildParagraphLayout(contentR, paint, displayText, wordWrap, verticalScrollOffsetPx, horizontalScrollOffsetPx, True, crispRendering).GetIndexFromPoint(ptPx)
        End Function

        Friend Function GetMultilineCaretPoint(contentR As SKRect,
                                               paint As SKPaint,
                                               caretIndex As Integer,
                                               displayText As String,
                                               wordWrap As Boolean,
                                               verticalScrollOffsetPx As Single,
                                               horizontalScrollOffsetPx As Single,
                                               Optional crispRendering As Boolean = True) As SKPoint
            Dim safeText As String = If(displayText, String.Empty)
            ' The index is clamped against the length of the text as passed in, then handed to a
            ' layout built with normalized line endings.
            Dim safeIndex As Integer = ClampIndex(caretIndex, safeText.Length)
            Return BuildParagraphLayout(contentR, paint, safeText, wordWrap, verticalScrollOffsetPx, horizontalScrollOffsetPx, True, crispRendering).GetCaretPoint(safeIndex)
        End Function

        ''' <summary>
        ''' Returns a corrected scroll offset and leaves state unchanged. A rect 2 px wide or less,
        ''' or text that fits within 0.5 px of the viewport, always gives 0.
        ''' </summary>
        Friend Function EnsureCaretVisible(contentR As SKRect, paint As SKPaint, currentScrollOffsetPx As Single, caretIndex As Integer, isRtl As Boolean, displayText As String, Optional crispRendering As Boolean = True) As Single
            ' A rect 2 px wide or less has no room to keep the caret inside the padding, so
            ' scrolling is reset rather than computed.
            If contentR.Width <= 2.0F Then Return 0.0F
            If paint Is Nothing Then Return 0.0F

            Dim safeText As String = If(displayText, String.Empty)
            Dim idx As Integer = ClampIndex(caretIndex, safeText.Length)
            ' The measured width only decides whether scrolling is possible at all; caret
            ' positions come from the layout built below.
            Dim textWidth As Single = MeasureTextWidth(safeText, paint)
            Dim viewportWidth As Single = Math.Max(0.0F, contentR.Width)
            ' The 0.5 px tolerance absorbs rounding, so text measuring 200.4 px in a 200 px
            ' viewport still gives 0.
            If textWidth <= viewportWidth + 0.5F Then Return 0.0F

            ' Normalizing first keeps a NaN or infinite offset out of the layout and the
            ' arithmetic below.
            Dim scrollOffsetPx As Single = NormalizeScroll(currentScrollOffsetPx)
            Dim layout As DRAVOLIOTextInlineLayout = BuildInlineLayout(contentR, paint, scrollOffsetPx, isRtl, safeText, crispRendering)
            Dim caretX As Single = layout.GetCaretX(idx)
            ' With Left 10 and Right 210 the caret must sit between 18 and 202, and a caret inside
            ' that band leaves the offset untouched.
            Dim leftBound As Single = contentR.Left + CARET_PADDING_PX
            Dim rightBound As Single = contentR.Right - CARET_PADDING_PX

            ' LTR scroll moves text left as it grows, while RTL scroll adds to the origin, hence
            ' the opposite signs. Example, LTR caret at Left + 3 with bound Left + 8: scroll drops
            ' by 5.
            If caretX < leftBound Then
                If isRtl Then
                    scrollOffsetPx += leftBound - caretX
                Else
                    scrollOffsetPx -= leftBound - caretX
                End If
            ElseIf caretX > rightBound Then
                ' Right-side example, LTR caret at Right - 2 with bound Right - 8: scroll grows by
                ' 6, moving the text left until the caret meets the bound.
                If isRtl Then
                    scrollOffsetPx -= caretX - rightBound
                Else
                    scrollOffsetPx += caretX - rightBound
                End If
            End If

            ' The correction can overshoot near the text ends, so the result is clamped afterward.
            Return EnsureScrollInRange(contentR, paint, scrollOffsetPx, isRtl, safeText)
        End Function

        ''' <summary>
        ''' Allowed ranges are [0, max] for LTR and [-max, 0] for RTL. Example, 300 px text in a 200
        ''' px viewport gives max 100.
        ''' </summary>
        Friend Function EnsureScrollInRange(contentR As SKRect, paint As SKPaint, currentScrollOffsetPx As Single, isRtl As Boolean, displayText As String) As Single
            ' Unlike EnsureCaretVisible, there is no minimum-width check, so a zero-width rect
            ' allows scrolling across the whole text width.
            If paint Is Nothing Then Return 0.0F
            Dim safeText As String = If(displayText, String.Empty)
            Dim textWidth As Single = MeasureTextWidth(safeText, paint)
            Dim viewportWidth As Single = Math.Max(0.0F, contentR.Width)
            If textWidth <= viewportWidth + 0.5F Then Return 0.0F

            Dim maxScrollDistance As Single = Math.Max(0.0F, textWidth - viewportWidth)
            Dim scrollOffsetPx As Single = NormalizeScroll(currentScrollOffsetPx)
            ' With 300 px text in a 200 px viewport, RTL offsets of 30 and -150 become 0 and -100,
            ' while LTR offsets of -5 and 150 become 0 and 100.
            If isRtl Then
                If scrollOffsetPx > 0.0F Then scrollOffsetPx = 0.0F
                If scrollOffsetPx < -maxScrollDistance Then scrollOffsetPx = -maxScrollDistance
            Else
                If scrollOffsetPx < 0.0F Then scrollOffsetPx = 0.0F
                If scrollOffsetPx > maxScrollDistance Then scrollOffsetPx = maxScrollDistance
            End If
            ' An offset already in range comes back as normalized, so a value like 0.004 still
            ' returns as 0.
            Return scrollOffsetPx
        End Function

        Friend Function EnsureVerticalScrollInRange(contentR As SKRect,
                                                    paint As SKPaint,
                                                    displayText As String,
                                                    wordWrap As Boolean,
                                                    currentVerticalScrollPx As Single,
                                                    Optional crispRendering As Boolean = True) As Single
            If paint Is Nothing Then Return 0.0F
            ' A rect 1 px tall or less gives 0 before any layout is built.
            If contentR.Height <= 1.0F Then Return 0.0F

            ' The layout is built at zero scroll only to read TotalHeight. Allowed range is [0,
            ' TotalHeight - Height].
            Dim doc As DRAVOLIOTextParagraphLayout = BuildParagraphLayout(contentR, paint, displayText, wordWrap, 0.0F, 0.0F, True, crispRendering)
            ' With TotalHeight 500 and Height 200 the maximum is 300, and content shorter than the
            ' rect gives 0, pinning scroll to the top.
            Dim maxScroll As Single = Math.Max(0.0F, doc.TotalHeight - contentR.Height)
            ' Normalizing first matters because NaN fails both comparisons below and would
            ' otherwise be returned unchanged.
            Dim scrollY As Single = NormalizeScroll(currentVerticalScrollPx)
            If scrollY < 0.0F Then scrollY = 0.0F
            If scrollY > maxScroll Then scrollY = maxScroll
            Return scrollY
        End Function

        ''' <summary>
        ''' The upper limit is inclusive because a caret may sit after the last character, and a
        ''' maxLen of 0 turns any input into 0.
        ''' </summary>
        Private Shared Function ClampIndex(value As Integer, maxLen As Integer) As Integer
            If value < 0 Then Return 0
            If value > maxLen Then Return maxLen
            Return value
        End Function

        ''' <summary>
        ''' Values within 0.01 px of zero snap to 0, which stops a tiny residue from counting as
        ''' scrolled. Non-finite values also become 0.
        ''' </summary>
        Private Shared Function NormalizeScroll(value As Single) As Single
            ' Without this check NaN would slip through every range clamp in the class, since all
            ' comparisons with NaN are false.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If Math.Abs(value) < 0.01F Then Return 0.0F
            Return value
        End Function

    End Class
End Namespace
