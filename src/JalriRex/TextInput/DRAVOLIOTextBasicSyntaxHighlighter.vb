' Scans a string once, left to right, and returns colored spans for comments, quoted strings,
' numbers and words found in a case-insensitive keyword set. Text that matches none of these gets
' no span. GetSpans does the scan and calls FindLineEnd to find where comments stop. The four
' color properties are read during each scan, so changing them affects only later calls. Keywords
' hands out the live set, so callers can add or remove words.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports SkiaSharp

Namespace JalriRex.TextInput
Public NotInheritable Class DRAVOLIOTextBasicSyntaxHighlighter
    Implements IMASTextSyntaxHighlighter

    ''' <summary>
    ''' Case-insensitive, so "If", "IF" and "if" all match; filled in the constructor and exposed
    ''' live through Keywords.
    ''' </summary>
    Private ReadOnly _keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        KeywordColor = New SKColor(86, 156, 214)
        NumberColor = New SKColor(181, 206, 168)
        StringColor = New SKColor(206, 145, 120)
        CommentColor = New SKColor(106, 153, 85)

        For Each keyword In {
        "if", "else", "for", "while", "return", "true", "false", "null", "nothing",
        "public", "private", "protected", "friend", "class", "interface", "function",
        "sub", "dim", "as", "new", "try", "catch", "finally", "select", "case",
        "imports", "namespace", "inherits", "implements", "readonly", "property",
        "get", "set", "option", "strict", "explicit", "on", "off", "and", "or",
        "not", "then", "end"
    }
            _keywords.Add(keyword)
        Next
    End Sub

    Public Property KeywordColor As SKColor

    Public Property NumberColor As SKColor

    Public Property StringColor As SKColor

    Public Property CommentColor As SKColor

    Public ReadOnly Property Keywords As ISet(Of String) Implements IMASTextSyntaxHighlighter.Keywords
        Get
            Return _keywords
        End Get
    End Property

    ''' <summary>
    ''' Every branch consumes at least one character, so the loop always advances, and spans are
    ''' added in increasing start order without overlapping. Null input is treated as empty and
    ''' returns an empty list.
    ''' </summary>
    Public Function GetSpans(text As String) As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan) Implements IMASTextSyntaxHighlighter.GetSpans
        Dim value As String = If(text, String.Empty)
        Dim spans As New List(Of DRAVOLIOTextSyntaxSpan)()

        If value.Length = 0 Then
            Return spans
        End If

        Dim index As Integer = 0

        While index < value.Length
            Dim character As Char = value(index)

            ' Line breaks are skipped here on their own, so the comment and string branches, which
            ' stop before them, resume on the next line.
            If character = ChrW(13) OrElse character = ChrW(10) Then
                index += 1

            ElseIf character = "'"c Then
                ' A single quote starts a comment that runs up to the line break, not including
                ' it; in "x 'hi" followed by a newline, the span starts at 2 with length 3.
                Dim commentEnd As Integer = FindLineEnd(value, index)
                spans.Add(New DRAVOLIOTextSyntaxSpan(index, commentEnd - index, DRAVOLIOTextSyntaxStyle.FromColor(CommentColor)))
                index = commentEnd

            ElseIf character = "/"c AndAlso index + 1 < value.Length AndAlso value(index + 1) = "/"c Then
                ' A double slash is also a comment; a lone slash falls through to the last branch
                ' and is skipped.
                Dim commentEnd As Integer = FindLineEnd(value, index)
                spans.Add(New DRAVOLIOTextSyntaxSpan(index, commentEnd - index, DRAVOLIOTextSyntaxStyle.FromColor(CommentColor)))
                index = commentEnd

            ElseIf character = """"c Then
                ' The span includes both quote marks. An unterminated string ends at the line
                ' break or the end of the text, so a quote, "ab" and then a newline give start 0
                ' and length 3.
                Dim stringStart As Integer = index
                index += 1

                While index < value.Length
                    If value(index) = ChrW(13) OrElse value(index) = ChrW(10) Then
                        Exit While
                    End If

                    ' The scan stops at the first quote after the opening one, so a doubled quote
                    ' inside a string ends this span and the next quote opens a new one.
                    If value(index) = """"c Then
                        index += 1
                        Exit While
                    End If

                    index += 1
                End While

                spans.Add(New DRAVOLIOTextSyntaxSpan(stringStart, index - stringStart, DRAVOLIOTextSyntaxStyle.FromColor(StringColor)))

            ElseIf Char.IsDigit(character) Then
                ' Digits, dots and commas after a leading digit all join the number, so "1,000.5"
                ' is one span of length 7.
                Dim numberStart As Integer = index
                index += 1

                While index < value.Length AndAlso (Char.IsDigit(value(index)) OrElse value(index) = "."c OrElse value(index) = ","c)
                    index += 1
                End While

                spans.Add(New DRAVOLIOTextSyntaxSpan(numberStart, index - numberStart, DRAVOLIOTextSyntaxStyle.FromColor(NumberColor)))

            ElseIf Char.IsLetter(character) OrElse character = "_"c Then
                ' Digits after the first character belong to the word, so the digit in "x1" is
                ' consumed here and never colored as a number.
                Dim wordStart As Integer = index
                index += 1

                While index < value.Length AndAlso (Char.IsLetterOrDigit(value(index)) OrElse value(index) = "_"c)
                    index += 1
                End While

                Dim word As String = value.Substring(wordStart, index - wordStart)

                ' Only keywords get a span, styled bold; other words are consumed without one.
                If _keywords.Contains(word) Then
                    Dim style As DRAVOLIOTextSyntaxStyle = DRAVOLIOTextSyntaxStyle.FromColor(KeywordColor)
                    style.Bold = True
                    spans.Add(New DRAVOLIOTextSyntaxSpan(wordStart, index - wordStart, style))
                End If

            Else
                ' Any other character, such as a space or punctuation, is skipped without a span.
                index += 1
            End If
        End While

        Return spans
    End Function

    ''' <summary>
    ''' Returns the index of the first carriage return or line feed at or after start, or the text
    ''' length when none follows. A negative start is clamped to 0, and null or empty text returns
    ''' 0.
    ''' </summary>
    Private Shared Function FindLineEnd(value As String, start As Integer) As Integer
        If String.IsNullOrEmpty(value) Then
            Return 0
        End If

        Dim index As Integer = Math.Max(0, start)

        While index < value.Length
            If value(index) = ChrW(13) OrElse value(index) = ChrW(10) Then
                Exit While
            End If

            index += 1
        End While

        Return index
    End Function

End Class
End Namespace
