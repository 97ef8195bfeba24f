' Finds word boundaries in a string by classifying each UTF-16 char as whitespace, letter or
' digit, mark, punctuation, symbol or other. FindPrevious and FindNext skip whitespace and then
' cross one run of like characters. FindWordStart and FindWordEnd grow a run outward from one
' character. Each surrogate half falls under the Surrogate category and so counts as Other.
Option Strict On
Option Explicit On

Imports System.Globalization

Namespace JalriRex.TextInput
Friend NotInheritable Class DRAVOLIOTextWordBoundary
    Private Sub New()
    End Sub

    ''' <summary>
    ''' In "foo, bar", index 5 skips the space back to 4 and then crosses the comma run, returning
    ''' 3. Index 8 crosses "bar" and returns 5.
    ''' </summary>
    Public Shared Function FindPrevious(text As String, index As Integer) As Integer
        Dim src As String = If(text, String.Empty)
        If index <= 0 Then Return 0
        If index > src.Length Then index = src.Length

        Dim i As Integer = index

        While i > 0 AndAlso IsWhite(src(i - 1))
            i -= 1
        End While

        If i <= 0 Then Return 0

        Dim kind As CharKind = GetKind(src(i - 1))
        While i > 0 AndAlso IsSameWordRun(GetKind(src(i - 1)), kind)
            i -= 1
        End While

        Return i
    End Function

    ''' <summary>
    ''' Stops at the end of the run it crosses, not at the start of the next word. In "foo, bar",
    ''' index 0 returns 3 and index 3 returns 4.
    ''' </summary>
    Public Shared Function FindNext(text As String, index As Integer) As Integer
        Dim src As String = If(text, String.Empty)
        If index < 0 Then index = 0
        If index >= src.Length Then Return src.Length

        Dim i As Integer = index

        While i < src.Length AndAlso IsWhite(src(i))
            i += 1
        End While

        If i >= src.Length Then Return src.Length

        Dim kind As CharKind = GetKind(src(i))
        While i < src.Length AndAlso IsSameWordRun(GetKind(src(i)), kind)
            i += 1
        End While

        Return i
    End Function

    ''' <summary>
    ''' A whitespace index returns itself, and FindWordEnd does the same, so start equals end and
    ''' the caller treats it as no word. An index past the end is clamped to the last character.
    ''' </summary>
    Public Shared Function FindWordStart(text As String, index As Integer) As Integer
        Dim src As String = If(text, String.Empty)
        If src.Length = 0 Then Return 0

        If index < 0 Then index = 0
        If index >= src.Length Then index = src.Length - 1

        If IsWhite(src(index)) Then Return index

        Dim kind As CharKind = GetKind(src(index))
        Dim i As Integer = index

        While i > 0 AndAlso IsSameWordRun(GetKind(src(i - 1)), kind)
            i -= 1
        End While

        Return i
    End Function

    ''' <summary>
    ''' The returned end is exclusive, one past the last character of the run.
    ''' </summary>
    Public Shared Function FindWordEnd(text As String, index As Integer) As Integer
        Dim src As String = If(text, String.Empty)
        If src.Length = 0 Then Return 0

        If index < 0 Then index = 0
        If index >= src.Length Then index = src.Length - 1

        If IsWhite(src(index)) Then Return index

        Dim kind As CharKind = GetKind(src(index))
        Dim i As Integer = index

        While i < src.Length AndAlso IsSameWordRun(GetKind(src(i)), kind)
            i += 1
        End While

        Return i
    End Function

    Private Shared Function IsWhite(ch As Char) As Boolean
        Return Char.IsWhiteSpace(ch)
    End Function

    ''' <summary>
    ''' Letters, digits and marks join each other in either order, so a letter followed by a
    ''' combining mark stays one word. Every other kind matches only itself.
    ''' </summary>
    Private Shared Function IsSameWordRun(current As CharKind, target As CharKind) As Boolean
        If target = CharKind.LetterOrDigit Then
            Return (current = CharKind.LetterOrDigit OrElse current = CharKind.Mark)
        End If
        If target = CharKind.Mark Then
            Return (current = CharKind.LetterOrDigit OrElse current = CharKind.Mark)
        End If
        Return (current = target)
    End Function

    Private Enum CharKind
        WhiteSpace
        LetterOrDigit
        Mark
        Symbol
        Punctuation
        Other
    End Enum

    ''' <summary>
    ''' Whitespace and then letter or digit are tested before the Unicode category, so those checks
    ''' take precedence.
    ''' </summary>
    Private Shared Function GetKind(ch As Char) As CharKind
        If Char.IsWhiteSpace(ch) Then Return CharKind.WhiteSpace
        If Char.IsLetterOrDigit(ch) Then Return CharKind.LetterOrDigit

        Select Case CharUnicodeInfo.GetUnicodeCategory(ch)
            Case UnicodeCategory.NonSpacingMark,
                 UnicodeCategory.SpacingCombiningMark,
                 UnicodeCategory.EnclosingMark
                Return CharKind.Mark

            Case UnicodeCategory.ConnectorPunctuation,
                 UnicodeCategory.DashPunctuation,
                 UnicodeCategory.OpenPunctuation,
                 UnicodeCategory.ClosePunctuation,
                 UnicodeCategory.InitialQuotePunctuation,
                 UnicodeCategory.FinalQuotePunctuation,
                 UnicodeCategory.OtherPunctuation
                Return CharKind.Punctuation

            Case UnicodeCategory.MathSymbol,
                 UnicodeCategory.CurrencySymbol,
                 UnicodeCategory.ModifierSymbol,
                 UnicodeCategory.OtherSymbol
                Return CharKind.Symbol

            Case Else
                Return CharKind.Other
        End Select
    End Function
End Class
End Namespace
