' Scans plain text once, left to right, and turns it into coloured spans for comments, strings,
' numbers and keywords, which callers lay over the text. The keyword set is filled only in the
' constructor and matched case-insensitively. The four colour properties are read on every
' GetSpans call, so changing one affects the next scan. FindLineEnd bounds comment spans, and no
' span ever includes a line break. Text that matches no rule, including identifiers that are not
' keywords, produces no span.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports SkiaSharp

Namespace ZenleNor.TextInput
    ''' <summary>
    ''' Highlighter base leggero per il canale syntax DRAVOLIO.
    ''' Supporta keyword, numeri, stringhe e commenti senza mescolarsi con il tema.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextBasicSyntaxHighlighter
        Implements IMASTextSyntaxHighlighter

        ''' <summary>
        ''' Case-insensitive ordinal set, so "IF" and "If" both match "if", and adding a duplicate
        ''' changes nothing.
        ''' </summary>
        Private ReadOnly _keywords As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Read-only copy that Keywords builds the first time it is read. One build is enough
        ''' because keywords are only ever added from the constructor.
        ''' </summary>
        Private _keywordsView As IReadOnlyCollection(Of String) = Nothing

        Public Property KeywordColor As SKColor = New SKColor(86, 156, 214)
        Public Property NumberColor As SKColor = New SKColor(181, 206, 168)
        Public Property StringColor As SKColor = New SKColor(206, 145, 120)
        Public Property CommentColor As SKColor = New SKColor(106, 153, 85)

        ''' <summary>
        ''' Built-in keywords are loaded first, then any extras from the caller. Both go through
        ''' AddKeywordInternal, which trims each entry and drops null or blank ones.
        ''' </summary>
        Public Sub New(Optional ByVal additionalKeywords As IEnumerable(Of String) = Nothing)
            For Each keyword In New String() {
                "if", "else", "for", "while", "return", "true", "false", "null", "nothing",
                "public", "private", "protected", "friend", "class", "interface", "function", "sub", "dim",
                "as", "new", "try", "catch", "finally", "select", "case", "imports", "namespace",
                "inherits", "implements", "readonly", "property", "get", "set", "option", "strict", "explicit",
                "on", "off", "and", "or", "not", "then", "end"
            }
                AddKeywordInternal(keyword)
            Next

            If additionalKeywords IsNot Nothing Then
                For Each keyword In additionalKeywords
                    AddKeywordInternal(keyword)
                Next
            End If
        End Sub

        Public ReadOnly Property Keywords As IReadOnlyCollection(Of String)
            Get
                If _keywordsView Is Nothing Then _keywordsView = New List(Of String)(_keywords).AsReadOnly()
                Return _keywordsView
            End Get
        End Property

        Private Sub AddKeywordInternal(ByVal value As String)
            If String.IsNullOrWhiteSpace(value) Then Return
            _keywords.Add(value.Trim())
        End Sub

        ''' <summary>
        ''' Spans come out in ascending start order and never overlap, because each branch moves
        ''' index past what it consumed. Null or empty text gives an empty list.
        ''' </summary>
        Public Function GetSpans(ByVal text As String) As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan) _
            Implements IMASTextSyntaxHighlighter.GetSpans
            Dim safeText As String = If(text, String.Empty)
            Dim spans As New List(Of DRAVOLIOTextSyntaxSpan)()
            If safeText.Length = 0 Then Return spans

            Dim index As Integer = 0
            While index < safeText.Length
                Dim current As Char = safeText(index)
                If current = vbCr OrElse current = vbLf Then
                    index += 1
                ElseIf current = "'"c Then
                    ' A single quote starts a comment that runs up to the next CR or LF, or to the
                    ' end of the text, without including the break.
                    Dim lineEnd As Integer = FindLineEnd(safeText, index)
                    spans.Add(New DRAVOLIOTextSyntaxSpan(index, lineEnd - index, DRAVOLIOTextSyntaxStyle.FromColor(CommentColor)))
                    index = lineEnd
                ElseIf current = "/"c AndAlso index + 1 < safeText.Length AndAlso safeText(index + 1) = "/"c Then
                    Dim lineEnd As Integer = FindLineEnd(safeText, index)
                    spans.Add(New DRAVOLIOTextSyntaxSpan(index, lineEnd - index, DRAVOLIOTextSyntaxStyle.FromColor(CommentColor)))
                    index = lineEnd
                ElseIf current = ControlChars.Quote Then
                    Dim start As Integer = index
                    index += 1
                    While index < safeText.Length
                        If safeText(index) = vbCr OrElse safeText(index) = vbLf Then Exit While
                        If safeText(index) = ControlChars.Quote Then
                            index += 1
                            Exit While
                        End If
                        index += 1
                    End While
                    spans.Add(New DRAVOLIOTextSyntaxSpan(start, index - start, DRAVOLIOTextSyntaxStyle.FromColor(StringColor)))
                ElseIf Char.IsDigit(current) Then
                    Dim start As Integer = index
                    index += 1
                    ' Dots and commas are accepted after the first digit, so "1,234.5" becomes a
                    ' single number span. A number must start with a digit, so in ".5" only the 5
                    ' is highlighted.
                    While index < safeText.Length AndAlso (Char.IsDigit(safeText(index)) OrElse safeText(index) = "."c OrElse safeText(index) = ","c)
                        index += 1
                    End While
                    spans.Add(New DRAVOLIOTextSyntaxSpan(start, index - start, DRAVOLIOTextSyntaxStyle.FromColor(NumberColor)))
                ElseIf Char.IsLetter(current) OrElse current = "_"c Then
                    Dim start As Integer = index
                    index += 1
                    While index < safeText.Length AndAlso (Char.IsLetterOrDigit(safeText(index)) OrElse safeText(index) = "_"c)
                        index += 1
                    End While

                    Dim token As String = safeText.Substring(start, index - start)
                    ' The whole identifier is consumed even when it is not a keyword, so the digit
                    ' in a name such as "x1" is never highlighted as a number.
                    If _keywords.Contains(token) Then
                        ' Each keyword span gets its own style object, set to bold on top of the
                        ' keyword colour.
                        Dim style As DRAVOLIOTextSyntaxStyle = DRAVOLIOTextSyntaxStyle.FromColor(KeywordColor)
                        style.Bold = True
                        spans.Add(New DRAVOLIOTextSyntaxSpan(start, index - start, style))
                    End If
                Else
                    index += 1
                End If
            End While

            Return spans
        End Function

        ''' <summary>
        ''' Returns the index of the first CR or LF at or after start, or the text length when none
        ''' follows. A negative start is treated as 0.
        ''' </summary>
        Private Shared Function FindLineEnd(ByVal value As String, ByVal start As Integer) As Integer
            If String.IsNullOrEmpty(value) Then Return 0

            Dim i As Integer = Math.Max(0, start)
            While i < value.Length
                If value(i) = vbCr OrElse value(i) = vbLf Then Exit While
                i += 1
            End While

            Return i
        End Function

    End Class
End Namespace
