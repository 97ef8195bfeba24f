' Maps caret movement keys onto text indices using the wrapped visual lines of a
' DRAVOLIOTextParagraphLayout rather than logical paragraphs, so Up and Down step between the
' wrapped rows of one paragraph. Each method finds the line that owns the caret and picks a target
' line. For vertical moves it then converts a horizontal position back to an index through that
' line's inline layout. The class holds no state. The caller keeps the preferred X from
' GetPreferredX and passes it to repeated Up and Down moves, so the column is kept across short
' lines.
Namespace ZenleNor.TextInput
    ''' <summary>
    ''' Resolves keyboard navigation targets using visual editor lines instead of source logical paragraphs.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextMultilineVisualNavigation

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Moves to the previous visual line while attempting to preserve the current horizontal intent.
        ''' </summary>
        Friend Function MoveVisualLineUp(layout As DRAVOLIOTextParagraphLayout,
                                         currentTextIndex As Integer,
                                         preferredX As Single?) As Integer
            ' Without lines there is nothing to navigate, and index 0 is returned.
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0

            Dim currentLine As DRAVOLIOTextWrappedLine = layout.GetLineFromTextIndex(currentTextIndex)
            If currentLine Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)

            Dim targetWrappedIndex As Integer = currentLine.WrappedLineIndex - 1
            ' Moving up from the first visual line jumps to the start of the text.
            If targetWrappedIndex < 0 Then Return 0
            Return DRAVOLIOTextMultilineVisualNavigation.ResolveIndexOnVisualLine(layout, targetWrappedIndex, currentTextIndex, preferredX)
        End Function

        ''' <summary>
        ''' Moves to the next visual line while attempting to preserve the current horizontal intent.
        ''' </summary>
        Friend Function MoveVisualLineDown(layout As DRAVOLIOTextParagraphLayout,
                                           currentTextIndex As Integer,
                                           preferredX As Single?) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0

            Dim currentLine As DRAVOLIOTextWrappedLine = layout.GetLineFromTextIndex(currentTextIndex)
            If currentLine Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)

            Dim targetWrappedIndex As Integer = currentLine.WrappedLineIndex + 1
            ' Moving down from the last visual line jumps to the end of the text.
            If targetWrappedIndex >= layout.LineCount Then Return layout.Text.Length
            Return DRAVOLIOTextMultilineVisualNavigation.ResolveIndexOnVisualLine(layout, targetWrappedIndex, currentTextIndex, preferredX)
        End Function

        ''' <summary>
        ''' Moves to the start of the current visual line.
        ''' </summary>
        Friend Function MoveToVisualLineStart(layout As DRAVOLIOTextParagraphLayout,
                                              currentTextIndex As Integer) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0
            Dim currentLine As DRAVOLIOTextWrappedLine = layout.GetLineFromTextIndex(currentTextIndex)
            If currentLine Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)
            ' This is the start of the owning wrapped row, which for a wrapped paragraph is not
            ' the start of the paragraph.
            Return currentLine.StartIndex
        End Function

        ''' <summary>
        ''' Moves to the end of the current visual line.
        ''' </summary>
        Friend Function MoveToVisualLineEnd(layout As DRAVOLIOTextParagraphLayout,
                                            currentTextIndex As Integer) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0
            Dim currentLine As DRAVOLIOTextWrappedLine = layout.GetLineFromTextIndex(currentTextIndex)
            If currentLine Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)
            ' The end index is exclusive: the position just after the row's last character.
            Return currentLine.EndIndexExclusive
        End Function

        ''' <summary>
        ''' Resolves the caret X used for vertical repeats.
        ''' </summary>
        Friend Function GetPreferredX(layout As DRAVOLIOTextParagraphLayout,
                                      currentTextIndex As Integer) As Single
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0.0F
            ' Returns the caret point's X in viewport coordinates, the same space
            ' ResolveIndexOnVisualLine compares against.
            Return layout.GetCaretPoint(currentTextIndex).X
        End Function

        ''' <summary>
        ''' Maps a target x-position onto the requested visual line.
        ''' </summary>
        Private Shared Function ResolveIndexOnVisualLine(layout As DRAVOLIOTextParagraphLayout,
                                                         wrappedLineIndex As Integer,
                                                         currentTextIndex As Integer,
                                                         preferredX As Single?) As Integer
            If layout Is Nothing OrElse layout.LineCount <= 0 Then Return 0
            If wrappedLineIndex < 0 Then Return 0
            If wrappedLineIndex >= layout.LineCount Then Return layout.Text.Length

            Dim targetLine As DRAVOLIOTextWrappedLine = layout.Lines(wrappedLineIndex)
            ' A missing target line or inline layout leaves the caret at its clamped current
            ' index.
            If targetLine Is Nothing OrElse targetLine.InlineLayout Is Nothing Then Return layout.ClampTextIndex(currentTextIndex)

            ' A preferred X wins over the current caret X, so moving through a short line to a
            ' longer one returns to the original column. The local index from the hit test is
            ' mapped back to a global text index.
            Dim targetX As Single = If(preferredX.HasValue, preferredX.Value, layout.GetCaretPoint(currentTextIndex).X)
            Dim localIndex As Integer = targetLine.InlineLayout.GetIndexFromX(targetX)
            Return targetLine.ToGlobalIndex(localIndex)
        End Function

    End Class
End Namespace
