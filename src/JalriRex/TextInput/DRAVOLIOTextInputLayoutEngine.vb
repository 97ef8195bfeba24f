' Turns a text box's content rectangle, paint, text and scroll offsets into layouts, and answers
' the pixel questions an editor asks: where the caret sits, which index a point hits, and what
' scroll offset keeps things in range. Single-line queries go through BuildInlineLayout, and
' paragraph queries go through BuildParagraphLayout, which first turns the text into a multiline
' document. Nothing is cached, so every call rebuilds its layout from its arguments. Callers store
' the scroll offset returned by EnsureCaretVisible or EnsureScrollInRange and pass it back on the
' next call. Indexes are clamped to 0..length, and non-finite or tiny scroll values are treated as
' 0.
Option Strict On
Option Explicit On

Imports System
Imports JalriRex.TextRendering
Imports SkiaSharp

Namespace JalriRex.TextInput

    Friend NotInheritable Class DRAVOLIOTextInputLayoutEngine

        ''' <summary>
        ''' EnsureCaretVisible scrolls only once the caret comes within this many pixels of either
        ''' side of the content rectangle.
        ''' </summary>
        Private Const CARET_PADDING_PX As Single = 8.0F

        Public Function BuildInlineLayout(ByVal contentR As SKRect,
                                          ByVal paint As SKPaint,
                                          ByVal scrollOffsetPx As Single,
                                          ByVal isRtl As Boolean,
                                          ByVal displayText As String) As DRAVOLIOTextInlineLayout

            ' The factory takes displayText before isRtl, which is the reverse of this method's
            ' parameter order.
            Return DRAVOLIOTextInlineLayout.Create(contentR, paint, scrollOffsetPx, displayText, isRtl)

        End Function

        Public Function BuildParagraphLayout(ByVal contentR As SKRect,
                                             ByVal paint As SKPaint,
                                             ByVal displayText As String,
                                             ByVal wordWrap As Boolean,
                                             ByVal verticalScrollOffsetPx As Single,
                                             ByVal horizontalScrollOffsetPx As Single,
                                             Optional ByVal normalizeLineEndings As Boolean = True) As DRAVOLIOTextParagraphLayout

            ' Null text becomes empty. With normalization on, CR LF and lone CR become LF before
            ' scanning, so the layout works on text that can be shorter than displayText as
            ' passed.
            Dim document As DRAVOLIOTextMultilineDocument =
            DRAVOLIOTextMultilineDocument.FromText(If(displayText, String.Empty), normalizeLineEndings)

            Return DRAVOLIOTextParagraphLayout.Create(
            document,
            contentR,
            paint,
            verticalScrollOffsetPx,
            wordWrap,
            horizontalScrollOffsetPx
            )
        End Function

        Public Function MeasureTextWidth(ByVal value As String, ByVal paint As SKPaint) As Single
            ' Empty text or a missing paint measures 0 without calling the shaper.
            If String.IsNullOrEmpty(value) Then Return 0.0F
            If paint Is Nothing Then Return 0.0F

            ' Negative results are floored at 0, so width comparisons in the scroll methods never
            ' see a negative text width.
            Return Math.Max(0.0F, DRAVOLIOShapedText.MeasureWidth(value, paint))
        End Function


        Public Function GetTextX(ByVal contentR As SKRect,
                                 ByVal paint As SKPaint,
                                 ByVal scrollOffsetPx As Single,
                                 ByVal isRtl As Boolean,
                                 ByVal displayText As String) As Single

            ' A full inline layout is built just to read TextX, so this costs as much as any other
            ' layout query.
            Return BuildInlineLayout(contentR, paint, scrollOffsetPx, isRtl, displayText).TextX
        End Function

        ''' <summary>
        ''' Pure pass-through to GetCaretXForIndex with the same arguments.
        ''' </summary>
        Public Function GetCaretX(ByVal contentR As SKRect,
                          ByVal paint As SKPaint,
                          ByVal scrollOffsetPx As Single,
                          ByVal caretIndex As Integer,
                          ByVal isRtl As Boolean,
                          ByVal displayText As String) As Single

            Return GetCaretXForIndex(
              contentR,
              paint,
              scrollOffsetPx,
              caretIndex,
              isRtl,
              displayText
              )
        End Function

        Public Function GetCaretXForIndex(ByVal contentR As SKRect,
                               ByVal paint As SKPaint,
                               ByVal scrollOffsetPx As Single,
                               ByVal index As Integer,
                               ByVal isRtl As Boolean,
                               ByVal displayText As String) As Single

            Dim s As String = If(displayText, String.Empty)
            ' Clamping comes first, so an index of -3 puts the caret at 0 and an index past the
            ' end puts it after the last character.
            Dim idx As Integer = ClampIndex(index, s.Length)

            Return BuildInlineLayout(contentR, paint, scrollOffsetPx, isRtl, s).GetCaretX(idx)
        End Function

        Public Function GetIndexFromPoint(ByVal contentR As SKRect,
                                  ByVal paint As SKPaint,
                                  ByVal scrollOffsetPx As Single,
                                  ByVal ptPx As SKPoint,
                                  ByVal isRtl As Boolean,
                                  ByVal displayText As String) As Integer

            Dim s As String = If(displayText, String.Empty)
            Dim idx As Integer = BuildInlineLayout(contentR, paint, scrollOffsetPx, isRtl, s).GetIndexFromX(ptPx.X)
            ' The hit-test result is clamped again, so the returned index is always a caret
            ' position inside s.
            Return ClampIndex(idx, s.Length)
        End Function

        Public Function GetMultilineIndexFromPoint(ByVal contentR As SKRect,
                                                ByVal paint As SKPaint,
                                                ByVal ptPx As SKPoint,
                                                ByVal displayText As String,
                                                ByVal wordWrap As Boolean,
                                                ByVal verticalScrollOffsetPx As Single,
                                                ByVal horizontalScrollOffsetPx As Single) As Integer

            ' Line endings are always normalized here, so the hit-tested layout is built over the
            ' normalized text, not over displayText as given.
            Dim layout As DRAVOLIOTextParagraphLayout =
        BuildParagraphLayout(
            contentR,
            paint,
            displayText,
            wordWrap,
            verticalScrollOffsetPx,
            horizontalScrollOffsetPx,
            True
            )

            Return layout.GetIndexFromPoint(ptPx)
        End Function

        Public Function GetMultilineCaretPoint(ByVal contentR As SKRect,
                                       ByVal paint As SKPaint,
                                       ByVal caretIndex As Integer,
                                       ByVal displayText As String,
                                       ByVal wordWrap As Boolean,
                                       ByVal verticalScrollOffsetPx As Single,
                                       ByVal horizontalScrollOffsetPx As Single) As SKPoint

            Dim s As String = If(displayText, String.Empty)
            ' The caret index is clamped against the length of the text as passed, before
            ' normalization.
            Dim idx As Integer = ClampIndex(caretIndex, s.Length)

            Dim layout As DRAVOLIOTextParagraphLayout =
        BuildParagraphLayout(
            contentR,
            paint,
            s,
            wordWrap,
            verticalScrollOffsetPx,
            horizontalScrollOffsetPx,
            True
            )

            Return layout.GetCaretPoint(idx)
        End Function

        ''' <summary>
        ''' Returns a new horizontal scroll offset. For example, LTR, content 100..300, text wider
        ''' than 200 and caret at x 310: the right edge is 292, so scroll grows by 18 and is then
        ''' clamped to the allowed range.
        ''' </summary>
        Public Function EnsureCaretVisible(ByVal contentR As SKRect,
                                           ByVal paint As SKPaint,
                                           ByVal currentScrollOffsetPx As Single,
                                           ByVal caretIndex As Integer,
                                           ByVal isRtl As Boolean,
                                           ByVal displayText As String) As Single

            ' Rectangles of 2 px or less, or a missing paint, get no scrolling.
            If contentR.Width <= 2.0F Then Return 0.0F
            If paint Is Nothing Then Return 0.0F

            Dim s As String = If(displayText, String.Empty)
            Dim idx As Integer = ClampIndex(caretIndex, s.Length)
            Dim textW As Single = MeasureTextWidth(s, paint)
            Dim availW As Single = Math.Max(0.0F, contentR.Width)

            ' Text that fits, with 0.5 px of tolerance, returns 0 and drops any earlier offset.
            ' For example, textW 200.4 and availW 200 gives 0.
            If textW <= availW + 0.5F Then Return 0.0F

            Dim scroll As Single = NormalizeScroll(currentScrollOffsetPx)
            ' The caret is located with the current scroll, so its x matches what is drawn now.
            Dim caretX As Single = BuildInlineLayout(contentR, paint, scroll, isRtl, s).GetCaretX(idx)

            Dim leftEdge As Single = contentR.Left + CARET_PADDING_PX
            Dim rightEdge As Single = contentR.Right - CARET_PADDING_PX

            ' In LTR the offset grows to reveal a caret past the right edge. In RTL the signs are
            ' reversed, which matches the ranges EnsureScrollInRange allows: 0..overflow for LTR
            ' and -overflow..0 for RTL.
            If caretX < leftEdge Then
                If isRtl Then
                    scroll += (leftEdge - caretX)
                Else
                    scroll -= (leftEdge - caretX)
                End If
            ElseIf caretX > rightEdge Then
                If isRtl Then
                    scroll -= (caretX - rightEdge)
                Else
                    scroll += (caretX - rightEdge)
                End If
            End If

            ' The adjusted offset is always passed through the range clamp, so an overshoot, or an
            ' offset left over from longer text, is pulled back.
            Return EnsureScrollInRange(contentR, paint, scroll, isRtl, s)
        End Function

        ''' <summary>
        ''' Clamps a horizontal offset to the text's overflow. For example, textW 500 and availW 200
        ''' give an overflow of 300: in LTR, 350 becomes 300 and -20 becomes 0; in RTL, 50 becomes 0
        ''' and -400 becomes -300.
        ''' </summary>
        Public Function EnsureScrollInRange(ByVal contentR As SKRect,
                                            ByVal paint As SKPaint,
                                            ByVal currentScrollOffsetPx As Single,
                                            ByVal isRtl As Boolean,
                                            ByVal displayText As String) As Single

            If paint Is Nothing Then Return 0.0F

            Dim s As String = If(displayText, String.Empty)
            Dim textW As Single = MeasureTextWidth(s, paint)
            Dim availW As Single = Math.Max(0.0F, contentR.Width)

            ' Uses the same 0.5 px fit tolerance as EnsureCaretVisible, so both agree on when
            ' scrolling is off.
            If textW <= availW + 0.5F Then Return 0.0F

            Dim overflowX As Single = Math.Max(0.0F, textW - availW)
            Dim scroll As Single = NormalizeScroll(currentScrollOffsetPx)

            If isRtl Then
                If scroll > 0.0F Then scroll = 0.0F
                If scroll < -overflowX Then scroll = -overflowX
            Else
                If scroll < 0.0F Then scroll = 0.0F
                If scroll > overflowX Then scroll = overflowX
            End If

            Return scroll
        End Function

        ''' <summary>
        ''' Clamps a vertical offset to 0..(TotalHeight - height). For example, a total height of
        ''' 400 in a 150 px box allows up to 250.
        ''' </summary>
        Public Function EnsureVerticalScrollInRange(ByVal contentR As SKRect,
                                                   ByVal paint As SKPaint,
                                                   ByVal displayText As String,
                                                   ByVal wordWrap As Boolean,
                                                   ByVal currentVerticalScrollPx As Single) As Single

            If paint Is Nothing Then Return 0F
            ' A box 1 px high or less cannot scroll.
            If contentR.Height <= 1F Then Return 0F

            ' Both offsets are 0 because only TotalHeight is read from this layout.
            Dim layout As DRAVOLIOTextParagraphLayout =
        BuildParagraphLayout(
            contentR,
            paint,
            displayText,
            wordWrap,
            0F,
            0F,
            True
        )

            Dim maxScroll As Single =
        Math.Max(0F, layout.TotalHeight - contentR.Height)

            Dim scroll As Single = NormalizeScroll(currentVerticalScrollPx)

            If scroll < 0F Then scroll = 0F
            If scroll > maxScroll Then scroll = maxScroll

            Return scroll
        End Function

        ''' <summary>
        ''' Caret positions run 0..maxLen inclusive, because the caret can sit after the last
        ''' character.
        ''' </summary>
        Private Shared Function ClampIndex(ByVal value As Integer, ByVal maxLen As Integer) As Integer
            If value < 0 Then Return 0
            If value > maxLen Then Return maxLen
            Return value
        End Function

        ''' <summary>
        ''' Non-finite values reset to 0, and magnitudes under 0.01 snap to 0 so that float drift
        ''' never counts as scrolled.
        ''' </summary>
        Private Shared Function NormalizeScroll(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If Math.Abs(value) < 0.01F Then Return 0.0F
            Return value
        End Function

    End Class

End Namespace
