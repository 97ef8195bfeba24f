Imports SkiaSharp

Namespace ZenleNor.TextInput
    ''' <summary>
    ''' Vertical viewport coordinator for the multiline editor.
    ''' Keeps scroll offset and caret visibility logic out of the main controls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextMultilineViewport

        ''' <summary>
        ''' The caret line is kept at least 4 px inside the top and bottom content edges.
        ''' </summary>
        Private Const CARET_PADDING_PX As Single = 4.0F

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Keeps the current vertical scroll offset inside the valid range for the paragraph height.
        ''' </summary>
        Friend Function EnsureScrollInRange(contentR As SKRect,
                                            paragraph As DRAVOLIOTextParagraphLayout,
                                            currentVerticalScrollPx As Single) As Single
            If paragraph Is Nothing Then Return 0.0F

            ' A content area of 1 px or less cannot scroll.
            If contentR.Height <= 1.0F Then Return 0.0F

            ' For a TotalHeight of 400 and a content height of 150, the offset is capped at 250.
            ' Content shorter than the view gets a cap of 0.
            Dim maxOffset As Single = Math.Max(0.0F, paragraph.TotalHeight - contentR.Height)
            Dim normalized As Single = DRAVOLIOTextMultilineViewport.NormalizeScroll(currentVerticalScrollPx)

            If normalized < 0.0F Then Return 0.0F
            If normalized > maxOffset Then Return maxOffset
            Return normalized
        End Function

        ''' <summary>
        ''' Scrolls only when the caret line is outside the visible content rect.
        ''' </summary>
        Friend Function EnsureCaretVisible(contentR As SKRect,
                                           paragraph As DRAVOLIOTextParagraphLayout,
                                           caretIndex As Integer,
                                           currentVerticalScrollPx As Single) As Single
            If paragraph Is Nothing Then Return 0.0F
            If contentR.Height <= 1.0F Then Return 0.0F

            ' The scroll is clamped first, so the adjustment starts from a valid offset.
            Dim nextScroll As Single = Me.EnsureScrollInRange(contentR, paragraph, currentVerticalScrollPx)
            Dim owner As DRAVOLIOTextWrappedLine = paragraph.GetLineFromTextIndex(caretIndex)
            If owner Is Nothing Then Return nextScroll

            Dim visibleTop As Single = contentR.Top + DRAVOLIOTextMultilineViewport.CARET_PADDING_PX
            Dim visibleBottom As Single = contentR.Bottom - DRAVOLIOTextMultilineViewport.CARET_PADDING_PX

            ' Line bounds already include the scroll the layout was built with. This therefore
            ' assumes the layout was built with currentVerticalScrollPx. For a content top of 10
            ' (visibleTop 14) and a line top of 6, the scroll drops by 8.
            If owner.Bounds.Top < visibleTop Then
                nextScroll -= visibleTop - owner.Bounds.Top
            ElseIf owner.Bounds.Bottom > visibleBottom Then
                nextScroll += owner.Bounds.Bottom - visibleBottom
            End If

            ' The result is clamped again, so the padding never pushes the scroll past either end.
            Return Me.EnsureScrollInRange(contentR, paragraph, nextScroll)
        End Function

        ''' <summary>
        ''' Normalizes tiny floating-point drift so render and hit-testing stay stable.
        ''' </summary>
        Private Shared Function NormalizeScroll(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            ' Offsets under 0.01 px are treated as zero, and NaN or infinity become 0.
            If Math.Abs(value) < 0.01F Then Return 0.0F
            Return value
        End Function

    End Class
End Namespace
