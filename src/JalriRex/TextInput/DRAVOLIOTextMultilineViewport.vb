' Computes vertical scroll offsets for a multiline input. EnsureScrollInRange keeps a scroll value
' between 0 and the paragraph height that extends past the visible area. EnsureCaretVisible shifts
' the scroll so the caret's wrapped line sits inside the content area with 4px of padding, then
' clamps it again.
Option Explicit On
Option Strict On

Imports SkiaSharp

Namespace JalriRex.TextInput
    Friend NotInheritable Class DRAVOLIOTextMultilineViewport
        Private Const CARET_PADDING_PX As Single = 4.0F

        Public Function EnsureScrollInRange(contentR As SKRect,
                                            paragraph As DRAVOLIOTextParagraphLayout,
                                            currentVerticalScrollPx As Single) As Single
            If paragraph Is Nothing Then Return 0.0F
            If contentR.Height <= 1.0F Then Return 0.0F

            ' Example: TotalHeight 500 with a 200px-tall area gives maxScroll 300, so 350 becomes
            ' 300 and -5 becomes 0. Content shorter than the area allows no scroll.
            Dim maxScroll = Math.Max(0.0F, paragraph.TotalHeight - contentR.Height)
            Dim value = NormalizeScroll(currentVerticalScrollPx)
            If value < 0.0F Then Return 0.0F
            If value > maxScroll Then Return maxScroll
            Return value
        End Function

        Public Function EnsureCaretVisible(contentR As SKRect,
                                           paragraph As DRAVOLIOTextParagraphLayout,
                                           caretIndex As Integer,
                                           currentVerticalScrollPx As Single) As Single
            If paragraph Is Nothing Then Return 0.0F
            If contentR.Height <= 1.0F Then Return 0.0F

            Dim resolvedScroll = EnsureScrollInRange(contentR, paragraph, currentVerticalScrollPx)
            Dim line = paragraph.GetLineFromTextIndex(caretIndex)
            If line Is Nothing Then Return resolvedScroll

            Dim topSafe = contentR.Top + CARET_PADDING_PX
            Dim bottomSafe = contentR.Bottom - CARET_PADDING_PX

            ' Line bounds are compared with contentR directly. With Top 0, Bottom 200 and a line
            ' at 190 to 210, bottomSafe is 196 and the scroll grows by 14. The top check wins when
            ' a line is taller than the safe band.
            If line.Bounds.Top < topSafe Then
                resolvedScroll -= (topSafe - line.Bounds.Top)
            ElseIf line.Bounds.Bottom > bottomSafe Then
                resolvedScroll += (line.Bounds.Bottom - bottomSafe)
            End If

            Return EnsureScrollInRange(contentR, paragraph, resolvedScroll)
        End Function

        Private Shared Function NormalizeScroll(value As Single) As Single
            ' NaN and infinite values reset to 0, and values within 0.01 of zero are treated as 0.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If Math.Abs(value) < 0.01F Then Return 0.0F
            Return value
        End Function

    End Class
End Namespace
