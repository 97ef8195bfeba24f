' Computes caret targets for moving up, down, to line start and to line end, returned as text
' indexes into the document. Up and down use the caller's preferredColumn, clamped to the target
' line's length. A caller that keeps the column across moves can therefore pass through a short
' line and return to the original column. Each method returns 0 when the document is missing.
Option Strict On
Option Explicit On

Imports System

Namespace JalriRex.TextInput

    Friend NotInheritable Class DRAVOLIOTextMultilineNavigation

        Public Function MoveLineUp(ByVal document As DRAVOLIOTextMultilineDocument,
                                   ByVal currentTextIndex As Integer,
                                   ByVal preferredColumn As Integer) As Integer

            If document Is Nothing Then Return 0

            Dim caret As DRAVOLIOTextMultilineCaretPosition =
            DRAVOLIOTextMultilineCaretPosition.FromDocument(document, currentTextIndex)

            Dim targetLine As Integer = caret.LineIndex - 1
            ' Moving up from the first line jumps to the start of the text instead of staying put.
            If targetLine < 0 Then
                Return 0
            End If

            Return document.GetTextIndexFromLineColumn(
            targetLine,
            preferredColumn
        )
        End Function

        Public Function MoveLineDown(ByVal document As DRAVOLIOTextMultilineDocument,
                                     ByVal currentTextIndex As Integer,
                                     ByVal preferredColumn As Integer) As Integer

            If document Is Nothing Then Return 0

            Dim caret As DRAVOLIOTextMultilineCaretPosition =
            DRAVOLIOTextMultilineCaretPosition.FromDocument(document, currentTextIndex)

            Dim targetLine As Integer = caret.LineIndex + 1
            ' Moving down from the last line jumps to the end of the text.
            If targetLine >= document.LineCount Then
                Return document.Text.Length
            End If

            Return document.GetTextIndexFromLineColumn(
            targetLine,
            preferredColumn
        )
        End Function

        Public Function MoveToLineStart(ByVal document As DRAVOLIOTextMultilineDocument,
                                        ByVal currentTextIndex As Integer) As Integer

            If document Is Nothing Then Return 0

            Dim line As Integer =
            document.GetLineIndexFromTextIndex(currentTextIndex)

            ' The line is found from the clamped index, so any index lands on a real line's start.
            Return document.GetLine(line).StartIndex
        End Function

        Public Function MoveToLineEnd(ByVal document As DRAVOLIOTextMultilineDocument,
                                      ByVal currentTextIndex As Integer) As Integer

            If document Is Nothing Then Return 0

            Dim line As Integer =
            document.GetLineIndexFromTextIndex(currentTextIndex)

            ' The end stops before the break, so the caret stays on the current line.
            Return document.GetLine(line).EndIndexExclusive
        End Function

    End Class

End Namespace
