Namespace ZenleNor.TextInput

''' <summary>
''' Scans a stable string and returns immutable line ranges for the multiline text foundation.
''' Supports LF, CRLF and lone CR. Scan does not normalize line endings or allocate a
''' new line string; callers keep the source-of-truth string and use ranges as indexes.
''' Foundation infrastructure for future DRAVOLIOTextInput multiline mode.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextLineBreakScanner

#Region " Public Methods "

    ''' <summary>
    ''' Always returns at least one range. Null or empty input gives a single empty line at 0, and a
    ''' trailing break produces a final empty line. For example, "a" CRLF "b" gives (0,0,1,2) and
    ''' (1,3,1,0).
    ''' </summary>
    Friend Function Scan(value As String) As IReadOnlyList(Of DRAVOLIOTextLineRange)

        Dim content = If(value, String.Empty)
        Dim result As New List(Of DRAVOLIOTextLineRange)
        Dim lineStart = 0
        Dim lineIndex = 0
        Dim index = 0

        While index < content.Length
            Dim ch = content(index)
            If ch <> ChrW(13) AndAlso ch <> ChrW(10) Then
                index += 1
                Continue While
            End If

            Dim lineBreakLength = 1
            ' A CR directly followed by LF is one two-character break, while a CR followed by
            ' anything else, or at the end, is a one-character break.
            If ch = ChrW(13) AndAlso index + 1 < content.Length AndAlso content(index + 1) = ChrW(10) Then
                lineBreakLength = 2
            End If

            result.Add(New DRAVOLIOTextLineRange(lineIndex, lineStart, index - lineStart, lineBreakLength))
            index += lineBreakLength
            lineStart = index
            lineIndex += 1
        End While

        ' The last line is added unconditionally and never has a break, which is what makes a
        ' trailing break yield an empty final line.
        result.Add(New DRAVOLIOTextLineRange(lineIndex, lineStart, content.Length - lineStart, 0))
        Validate(result, content.Length)
        Return result

    End Function

#End Region

#Region " Public Shared Methods "

    Friend Shared Function NormalizeLineEndings(value As String) As String

        Dim content = If(value, String.Empty)
        If content.Length = 0 Then Return String.Empty

        ' CRLF must be replaced before lone CR, otherwise each CRLF would become two LFs and add a
        ' blank line.
        content = content.Replace(vbCrLf, vbLf)
        content = content.Replace(vbCr, vbLf)
        Return content

    End Function

#End Region

#Region " Functions "

    <Conditional("DEBUG")>
    Private Shared Sub Validate(lines As IReadOnlyList(Of DRAVOLIOTextLineRange), textLength As Integer)

        If lines Is Nothing Then Return

        For index = 0 To lines.Count - 1
            Dim range = lines(index)
            If range Is Nothing Then Continue For
            Dim nextStart = range.NextLineStartIndex
            Debug.Assert(nextStart >= 0)
        Next

    End Sub

#End Region

End Class

End Namespace
