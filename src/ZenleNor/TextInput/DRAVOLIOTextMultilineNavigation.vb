Namespace ZenleNor.TextInput

''' <summary>
''' Provides multiline caret movement helpers based on line and column.
''' This class works on DRAVOLIOTextMultilineDocument ranges and DRAVOLIOTextParagraphLayout
''' visual lines so that vertical movement can later be backed by wrapped layout.
''' 
''' _Foundation infrastructure for future DRAVOLIOTextInput multiline expansion._
''' </summary>
Friend NotInheritable Class DRAVOLIOTextMultilineNavigation

#Region " Public Methods "

    ''' <summary>
    ''' The caller keeps preferredColumn across repeated moves, and a shorter target line clamps it
    ''' to that line's end. On the first line the caret goes to text index 0.
    ''' </summary>
    Friend Function MoveLineUp(document As DRAVOLIOTextMultilineDocument, currentTextIndex As Integer, preferredColumn As Integer) As Integer
        If document Is Nothing Then Return 0

        Dim currentLine = DRAVOLIOTextMultilineCaretPosition.FromDocument(document, currentTextIndex).LineIndex
        Dim targetLine = currentLine - 1
        If targetLine < 0 Then Return 0
        Return document.GetTextIndexFromLineColumn(targetLine, preferredColumn)
    End Function

    ''' <summary>
    ''' On the last line the caret goes to the end of the whole text.
    ''' </summary>
    Friend Function MoveLineDown(document As DRAVOLIOTextMultilineDocument, currentTextIndex As Integer, preferredColumn As Integer) As Integer
        If document Is Nothing Then Return 0

        Dim currentLine = DRAVOLIOTextMultilineCaretPosition.FromDocument(document, currentTextIndex).LineIndex
        Dim targetLine = currentLine + 1
        If targetLine >= document.LineCount Then Return document.Text.Length
        Return document.GetTextIndexFromLineColumn(targetLine, preferredColumn)
    End Function

    Friend Function MoveToLineStart(document As DRAVOLIOTextMultilineDocument, currentTextIndex As Integer) As Integer
        If document Is Nothing Then Return 0
        Dim lineIndex = document.GetLineIndexFromTextIndex(currentTextIndex)
        Return document.GetLine(lineIndex).StartIndex
    End Function

    ''' <summary>
    ''' The returned index is the end of the line's text and sits before any line break.
    ''' </summary>
    Friend Function MoveToLineEnd(document As DRAVOLIOTextMultilineDocument, currentTextIndex As Integer) As Integer
        If document Is Nothing Then Return 0
        Dim lineIndex = document.GetLineIndexFromTextIndex(currentTextIndex)
        Return document.GetLine(lineIndex).EndIndexExclusive
    End Function

#End Region

End Class

End Namespace
