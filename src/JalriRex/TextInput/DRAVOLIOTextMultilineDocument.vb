' Immutable text paired with its precomputed line ranges. FromText optionally normalizes line
' endings, then scans. Line lookups clamp out-of-range line numbers, and a text index is mapped to
' its line by binary search over the ordered ranges. Because Scan always returns at least one
' range, documents built through FromText always have a line for GetLine to return.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Diagnostics

Namespace JalriRex.TextInput

    Friend NotInheritable Class DRAVOLIOTextMultilineDocument

        ''' <summary>
        ''' Shared by all documents; Scan keeps its working state in locals, so one instance serves
        ''' every call.
        ''' </summary>
        Private Shared ReadOnly Scanner As New DRAVOLIOTextLineBreakScanner()

        Private Sub New(ByVal text As String,
                        ByVal lines As IReadOnlyList(Of DRAVOLIOTextLineRange),
                        ByVal normalizedLineEndings As Boolean)

            Me.Text = If(text, String.Empty)
            ' A null line list becomes an empty array, on which GetLine throws.
            Me.Lines = If(lines, Array.Empty(Of DRAVOLIOTextLineRange)())
            Me.NormalizedLineEndings = normalizedLineEndings

        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property Lines As IReadOnlyList(Of DRAVOLIOTextLineRange)
        Public ReadOnly Property NormalizedLineEndings As Boolean

        Public ReadOnly Property LineCount As Integer
            Get
                Return Lines.Count
            End Get
        End Property

        Public Shared Function FromText(ByVal value As String,
                                        Optional ByVal normalizeLineEndings As Boolean = True) As DRAVOLIOTextMultilineDocument

            Dim source As String = If(value, String.Empty)

            If normalizeLineEndings Then
                source = DRAVOLIOTextLineBreakScanner.NormalizeLineEndings(source)
            End If

            Dim lines As IReadOnlyList(Of DRAVOLIOTextLineRange) = Scanner.Scan(source)
            Return New DRAVOLIOTextMultilineDocument(source, lines, normalizeLineEndings)

        End Function

        Public Function GetLine(ByVal lineIndex As Integer) As DRAVOLIOTextLineRange

            If Lines.Count = 0 Then
                Throw New InvalidOperationException("Document has no lines.")
            End If

            If lineIndex < 0 Then lineIndex = 0
            If lineIndex >= Lines.Count Then lineIndex = Lines.Count - 1

            Return Lines(lineIndex)

        End Function

        Public Function GetLineText(ByVal lineIndex As Integer) As String
            Return GetLine(lineIndex).GetText(Text)
        End Function

        Public Function GetLineIndexFromTextIndex(ByVal textIndex As Integer) As Integer

            If Lines.Count = 0 Then Return 0

            Dim idx As Integer = ClampTextIndex(textIndex)

            Dim lo As Integer = 0
            Dim hi As Integer = Lines.Count - 1

            While lo <= hi

                Dim mid As Integer = lo + ((hi - lo) \ 2)
                Dim r As DRAVOLIOTextLineRange = Lines(mid)

                If idx < r.StartIndex Then
                    hi = mid - 1
                ElseIf idx > r.EndIndexExclusive Then
                    lo = mid + 1
                Else
                    Return mid
                End If

            End While

            ' Reached when the index falls inside a two-character break. In unnormalized
            ' "ab\r\ncd", index 3 ends with lo = 1, so it maps to the following line.
            If lo <= 0 Then Return 0
            If lo >= Lines.Count Then Return Lines.Count - 1

            Return lo

        End Function

        Public Function GetColumnFromTextIndex(ByVal textIndex As Integer) As Integer

            Dim lineIndex As Integer = GetLineIndexFromTextIndex(textIndex)
            Dim line As DRAVOLIOTextLineRange = GetLine(lineIndex)

            ' The column is the clamped index minus the line start, floored at 0 for indexes
            ' inside a break.
            Return Math.Max(0, ClampTextIndex(textIndex) - line.StartIndex)

        End Function

        Public Function GetTextIndexFromLineColumn(ByVal lineIndex As Integer,
                                                    ByVal column As Integer) As Integer

            Dim line As DRAVOLIOTextLineRange = GetLine(lineIndex)

            Dim safeColumn As Integer = column
            If safeColumn < 0 Then safeColumn = 0
            ' A column past the line's end lands at the end of the line. For example, column 10 on
            ' a line of length 3 gives start + 3.
            If safeColumn > line.Length Then safeColumn = line.Length

            Return line.StartIndex + safeColumn

        End Function

        Public Function ClampTextIndex(ByVal textIndex As Integer) As Integer
            If textIndex < 0 Then Return 0
            If textIndex > Text.Length Then Return Text.Length
            Return textIndex
        End Function

        <Conditional("DEBUG")>
        Private Sub Validate()

            If Lines Is Nothing Then Exit Sub

            For i As Integer = 0 To Lines.Count - 1

                Dim r As DRAVOLIOTextLineRange = Lines(i)

            Next

        End Sub

    End Class

End Namespace
