Option Strict On
Option Explicit On

Imports System

Namespace JalriRex.TextInput

    Friend NotInheritable Class DRAVOLIOTextMultilineCaretPosition

        Public Sub New(ByVal textIndex As Integer,
                           ByVal lineIndex As Integer,
                           ByVal column As Integer)

            If textIndex < 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(textIndex))
            End If

            If lineIndex < 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(lineIndex))
            End If

            If column < 0 Then
                Throw New ArgumentOutOfRangeException(NameOf(column))
            End If

            Me.TextIndex = textIndex
            Me.LineIndex = lineIndex
            Me.Column = column

        End Sub

        Public ReadOnly Property TextIndex As Integer
        Public ReadOnly Property LineIndex As Integer
        Public ReadOnly Property Column As Integer

        Public Shared Function FromDocument(ByVal document As DRAVOLIOTextMultilineDocument,
                                            ByVal textIndex As Integer) As DRAVOLIOTextMultilineCaretPosition

            ' Without a document the position falls back to the origin.
            If document Is Nothing Then
                Return New DRAVOLIOTextMultilineCaretPosition(0, 0, 0)
            End If

            ' Clamping first means an out-of-range index maps to the start or end of the text.
            Dim idx As Integer = document.ClampTextIndex(textIndex)
            Dim lineIdx As Integer = document.GetLineIndexFromTextIndex(idx)
            Dim column As Integer = document.GetColumnFromTextIndex(idx)

            Return New DRAVOLIOTextMultilineCaretPosition(
            idx,
            lineIdx,
            column
        )
        End Function

    End Class

End Namespace
