Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Diagnostics

Namespace JalriRex.TextInput

    Friend NotInheritable Class DRAVOLIOTextLineBreakScanner

        Public Function Scan(ByVal value As String) As IReadOnlyList(Of DRAVOLIOTextLineRange)

            Dim s As String = If(value, String.Empty)
            Dim lines As New List(Of DRAVOLIOTextLineRange)()

            Dim lineStartIndex As Integer = 0
            Dim lineIndex As Integer = 0

            Dim i As Integer = 0
            While i < s.Length

                Dim ch As Char = s(i)

                If ch = ControlChars.Cr OrElse ch = ControlChars.Lf Then

                    Dim breakLength As Integer = 1

                    ' CR followed by LF counts as one two-character break; a lone CR or LF is one
                    ' character.
                    If ch = ControlChars.Cr AndAlso i + 1 < s.Length AndAlso s(i + 1) = ControlChars.Lf Then
                        breakLength = 2
                    End If

                    lines.Add(
                        New DRAVOLIOTextLineRange(
                            lineIndex,
                            lineStartIndex,
                            i - lineStartIndex,
                            breakLength
                        )
                    )

                    i += breakLength
                    ' The next line starts right after the whole break, so break characters belong
                    ' to no line's text.
                    lineStartIndex = i
                    lineIndex += 1

                Else
                    i += 1
                End If

            End While

            ' The text after the last break always forms the final line, even when it is empty.
            lines.Add(
        New DRAVOLIOTextLineRange(
            lineIndex,
            lineStartIndex,
            s.Length - lineStartIndex,
            0
        )
    )

            Validate(lines, s.Length)
            Return lines

        End Function

        Public Shared Function NormalizeLineEndings(ByVal value As String) As String

            Dim s As String = If(value, String.Empty)
            If s.Length = 0 Then Return String.Empty

            ' CR LF is replaced first. Doing lone CR first would turn CR LF into two LFs and add
            ' an empty line.
            s = s.Replace(ControlChars.CrLf, ControlChars.Lf)
            s = s.Replace(ControlChars.Cr, ControlChars.Lf)

            Return s

        End Function

        <Conditional("DEBUG")>
        Private Shared Sub Validate(ByVal lines As IReadOnlyList(Of DRAVOLIOTextLineRange),
                            ByVal textLength As Integer)

            If lines Is Nothing Then Exit Sub

            For i As Integer = 0 To lines.Count - 1

                Dim r As DRAVOLIOTextLineRange = lines(i)
                If r Is Nothing Then Continue For

                Dim actualNext As Integer =
            r.NextLineStartIndex

            Next
        End Sub

    End Class

End Namespace
