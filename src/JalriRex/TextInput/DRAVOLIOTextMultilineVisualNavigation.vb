' Moves a text index by wrapped (visual) lines rather than logical ones. Up and down find the
' caret's wrapped line, step to the neighbouring one and hit-test a horizontal position there,
' taken from preferredX when given and from the caret's current x otherwise. GetPreferredX
' supplies that x, so a caller can keep one column across repeated vertical moves. Start and end
' return the bounds of the current wrapped line.
Option Explicit On
Option Strict On

Namespace JalriRex.TextInput
    Friend NotInheritable Class DRAVOLIOTextMultilineVisualNavigation
        Public Function MoveVisualLineUp(layout As DRAVOLIOTextParagraphLayout,
                                         currentTextIndex As Integer,
                                         preferredX As Single?) As Integer
            ' An empty layout gives 0; an index the layout can't place on a line is returned
            ' clamped to the text instead of moved.
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0
            Dim current = layout.GetLineFromTextIndex(currentTextIndex)
            If current Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)
            Dim targetLine = current.WrappedLineIndex - 1
            ' Moving up from the first wrapped line goes to index 0, the start of the text.
            If targetLine < 0 Then Return 0
            Return ResolveIndexOnVisualLine(layout, targetLine, currentTextIndex, preferredX)
        End Function

        Public Function MoveVisualLineDown(layout As DRAVOLIOTextParagraphLayout,
                                           currentTextIndex As Integer,
                                           preferredX As Single?) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0
            Dim current = layout.GetLineFromTextIndex(currentTextIndex)
            If current Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)
            Dim targetLine = current.WrappedLineIndex + 1
            ' Moving down from the last wrapped line goes to the end of the text.
            If targetLine >= layout.LineCount Then Return layout.Text.Length
            Return ResolveIndexOnVisualLine(layout, targetLine, currentTextIndex, preferredX)
        End Function

        Public Function MoveToVisualLineStart(layout As DRAVOLIOTextParagraphLayout,
                                              currentTextIndex As Integer) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0
            Dim line = layout.GetLineFromTextIndex(currentTextIndex)
            If line Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)
            Return line.StartIndex
        End Function

        Public Function MoveToVisualLineEnd(layout As DRAVOLIOTextParagraphLayout,
                                            currentTextIndex As Integer) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0
            Dim line = layout.GetLineFromTextIndex(currentTextIndex)
            If line Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)
            ' EndIndexExclusive is returned as is: the index just after the line's last character.
            Return line.EndIndexExclusive
        End Function

        Public Function GetPreferredX(layout As DRAVOLIOTextParagraphLayout,
                                      currentTextIndex As Integer) As Single
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0.0F
            Return layout.GetCaretPoint(currentTextIndex).X
        End Function

        Private Shared Function ResolveIndexOnVisualLine(layout As DRAVOLIOTextParagraphLayout,
                                                         wrappedLineIndex As Integer,
                                                         currentTextIndex As Integer,
                                                         preferredX As Single?) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0
            If wrappedLineIndex < 0 Then Return 0
            If wrappedLineIndex >= layout.LineCount Then Return layout.Text.Length

            Dim targetLine = layout.Lines(wrappedLineIndex)
            ' A target line without an inline layout can't be hit-tested, so the index stays at
            ' its clamped current value.
            If targetLine Is Nothing OrElse targetLine.InlineLayout Is Nothing Then
                Return layout.ClampTextIndex(currentTextIndex)
            End If

            ' The x is hit-tested against the target line's inline layout, and the local result is
            ' turned back into a paragraph index through ToGlobalIndex.
            Dim x = If(preferredX.HasValue, preferredX.Value, layout.GetCaretPoint(currentTextIndex).X)
            Dim localIndex = targetLine.InlineLayout.GetIndexFromX(x)
            Return targetLine.ToGlobalIndex(localIndex)
        End Function

    End Class
End Namespace
