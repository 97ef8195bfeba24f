' Holds a caret as a text index together with the line and column it falls on; FromDocument fills
' all three from a document so that they agree.
Namespace ZenleNor.TextInput

''' <summary>
''' Represents the multiline caret by line and column while preserving the
''' underlying text index used by the single-line editing pipeline.
''' Foundation infrastructure for future DRAVOLIOTextInput multiline behavior.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextMultilineCaretPosition

#Region " Fields "

    Private _TextIndex As Integer
    Private _LineIndex As Integer
    Private _Column As Integer

#End Region

#Region " Properties "

    Friend ReadOnly Property TextIndex As Integer
        Get
            Return _TextIndex
        End Get
    End Property

    Friend ReadOnly Property LineIndex As Integer
        Get
            Return _LineIndex
        End Get
    End Property

    Friend ReadOnly Property Column As Integer
        Get
            Return _Column
        End Get
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Only rejects negative values; it does not check that the three numbers describe the same
    ''' position.
    ''' </summary>
    Friend Sub New(textIndex As Integer, lineIndex As Integer, column As Integer)
        If textIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(textIndex))
        If lineIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(lineIndex))
        If column < 0 Then Throw New ArgumentOutOfRangeException(NameOf(column))

        _TextIndex = textIndex
        _LineIndex = lineIndex
        _Column = column
    End Sub

#End Region

#Region " Public Shared Methods "

    Friend Shared Function FromDocument(document As DRAVOLIOTextMultilineDocument, textIndex As Integer) As DRAVOLIOTextMultilineCaretPosition
        ' A missing document gives the origin caret instead of an exception.
        If document Is Nothing Then Return New DRAVOLIOTextMultilineCaretPosition(0, 0, 0)

        ' Clamping first makes the stored index the one the line and column were computed for:
        ' index 50 in a 10-character text is stored as 10.
        Dim clampedIndex = document.ClampTextIndex(textIndex)
        Dim lineIndex = document.GetLineIndexFromTextIndex(clampedIndex)
        Dim column = document.GetColumnFromTextIndex(clampedIndex)
        Return New DRAVOLIOTextMultilineCaretPosition(clampedIndex, lineIndex, column)
    End Function

#End Region

End Class

End Namespace
