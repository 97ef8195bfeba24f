' Builds a document from a string by optionally rewriting CRLF and lone CR to LF, scanning the
' result once into line ranges, and keeping both together. Its queries translate between flat text
' indexes and line/column pairs. Text indexes are clamped to 0..Text.Length and line numbers to
' the first or last line. Line lookup is a binary search over the ranges, which the scan emits in
' text order. A document made by FromText has at least one line, because the scan appends a final
' range even for empty text.
Namespace ZenleNor.TextInput

''' <summary>
''' Immutable multiline text document foundation for future DRAVOLIOTextInput multiline mode.
''' Owns the normalized text string and scanned line ranges so later caret,
''' selection, wrapping and rendering code can share a single text-index model.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextMultilineDocument

#Region " Fields "

    Private _Text As String
    Private _Lines As IReadOnlyList(Of DRAVOLIOTextLineRange)
    ''' <summary>
    ''' Records whether normalization was requested, even when the text held no CR to rewrite.
    ''' </summary>
    Private _NormalizedLineEndings As Boolean
    ''' <summary>
    ''' One scanner serves every document; Scan keeps its working state in locals.
    ''' </summary>
    Private Shared ReadOnly Scanner As New DRAVOLIOTextLineBreakScanner

#End Region

#Region " Properties "

    Friend ReadOnly Property Text As String
        Get
            Return _Text
        End Get
    End Property

    Friend ReadOnly Property Lines As IReadOnlyList(Of DRAVOLIOTextLineRange)
        Get
            Return _Lines
        End Get
    End Property

    Friend ReadOnly Property NormalizedLineEndings As Boolean
        Get
            Return _NormalizedLineEndings
        End Get
    End Property

    Friend ReadOnly Property LineCount As Integer
        Get
            Return Lines.Count
        End Get
    End Property

#End Region

#Region " Constructors "

    Private Sub New(text As String, lines As IReadOnlyList(Of DRAVOLIOTextLineRange), normalizedLineEndings As Boolean)
        _Text = If(text, String.Empty)
        _Lines = If(lines, Array.Empty(Of DRAVOLIOTextLineRange)())
        _NormalizedLineEndings = normalizedLineEndings
    End Sub

#End Region

#Region " Public Shared Methods "

    Friend Shared Function FromText(value As String, Optional normalizeLineEndings As Boolean = True) As DRAVOLIOTextMultilineDocument
        Dim content = If(value, String.Empty)
        If normalizeLineEndings Then
            content = DRAVOLIOTextLineBreakScanner.NormalizeLineEndings(content)
        End If

        Dim lines = Scanner.Scan(content)
        Return New DRAVOLIOTextMultilineDocument(content, lines, normalizeLineEndings)
    End Function

#End Region

#Region " Public Methods "

    Friend Function GetLine(lineIndex As Integer) As DRAVOLIOTextLineRange
        ' An empty line list is an error here, while out-of-range line numbers are clamped.
        If Lines.Count = 0 Then Throw New InvalidOperationException("Document has no lines.")
        If lineIndex < 0 Then lineIndex = 0
        If lineIndex >= Lines.Count Then lineIndex = Lines.Count - 1
        Return Lines(lineIndex)
    End Function

    Friend Function GetLineText(lineIndex As Integer) As String
        Return GetLine(lineIndex).GetText(Text)
    End Function

    Friend Function GetLineIndexFromTextIndex(textIndex As Integer) As Integer

        If Lines.Count = 0 Then Return 0

        Dim index = ClampTextIndex(textIndex)
        Dim low = 0
        Dim high = Lines.Count - 1

        Do While low <= high
            Dim mid = low + (high - low) \ 2
            Dim range = Lines(mid)

            If index < range.StartIndex Then
                high = mid - 1
            ElseIf index > range.EndIndexExclusive Then
                low = mid + 1
            Else
                Return mid
            End If
        Loop

        If low <= 0 Then Return 0
        If low >= Lines.Count Then Return Lines.Count - 1
        Return low

    End Function

    Friend Function GetColumnFromTextIndex(textIndex As Integer) As Integer
        Dim lineIndex = GetLineIndexFromTextIndex(textIndex)
        Dim line = GetLine(lineIndex)
        Return Math.Max(0, ClampTextIndex(textIndex) - line.StartIndex)
    End Function

    Friend Function GetTextIndexFromLineColumn(lineIndex As Integer, column As Integer) As Integer
        Dim line = GetLine(lineIndex)
        Dim value = column
        If value < 0 Then value = 0
        ' Column is capped at the line length so the result stays before the break: column 10 on a
        ' line starting at 4 with length 2 gives 6.
        If value > line.Length Then value = line.Length
        Return line.StartIndex + value
    End Function

    Friend Function ClampTextIndex(textIndex As Integer) As Integer
        If textIndex < 0 Then Return 0
        If textIndex > Text.Length Then Return Text.Length
        Return textIndex
    End Function

#End Region

#Region " Functions "

    <Conditional("DEBUG")>
    Private Sub Validate()
        If Lines Is Nothing Then Return
        For index = 0 To Lines.Count - 1
            Dim range = Lines(index)
            ' Line range validation belongs to DRAVOLIOTextLineRange when deeper checks are needed.
        Next
    End Sub

#End Region

End Class

End Namespace
