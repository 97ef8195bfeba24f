' Finds word boundaries in a string. Each UTF-16 character is classed as white space, letter or
' digit, mark, symbol, punctuation or other, and the methods walk over a run of one class, with
' letters, digits and marks counting as one class. FindPrevious and FindNext skip white space next
' to the index before walking the run, giving caret targets for word moves and word deletion.
' FindWordStart and FindWordEnd give the edges of the run under an index, for word selection. Null
' text is treated as empty, and out-of-range indexes are clamped rather than rejected.
Option Strict On
Option Explicit On

Imports System
Imports System.Globalization

#Region " Private Classes "
Namespace ZenleNor.TextInput

Friend NotInheritable Class DRAVOLIOTextWordBoundary

#Region " Constructor "

    Private Sub New()
    End Sub

#End Region

#Region " Private Enumerators "

    ''' <summary>
    ''' The values only tag runs; no code compares them by order.
    ''' </summary>
    Private Enum CharKind As Integer
        WhiteSpace = 0
        LetterOrDigit = 1
        Mark = 2
        Symbol = 3
        Punctuation = 4
        Other = 5
    End Enum

#End Region

#Region " Friend Methods "

    Friend Shared Function FindPrevious(text As String,
                                        index As Integer) As Integer

        Dim safe As String = If(text, String.Empty)
        ' An index at or before 0 is already at the start.
        If index <= 0 Then
            Return 0
        End If

        If index > safe.Length Then
            index = safe.Length
        End If

        ' Keep previous-word behavior predictable:
        ' 1. skip consecutive white space
        ' 2. read the target kind from the preceding character
        ' 3. move to the beginning of the run of that word type

        Dim idx As Integer = index
        While idx > 0 AndAlso IsWhite(safe(idx - 1))
            idx -= 1
        End While

        If idx <= 0 Then
            Return 0
        End If

        ' The run's class is taken from the character just before idx. For example, "x+=yz" from
        ' index 3 reads "=", a math symbol, walks back over "+" as well, and stops at "x",
        ' returning 1.
        Dim targetKind As CharKind = GetKind(safe(idx - 1))

        While idx > 0 AndAlso
              IsSameWordRun(GetKind(safe(idx - 1)),
                            targetKind)
            idx -= 1
        End While

        Return idx

    End Function

    Friend Shared Function FindNext(text As String,
                                    index As Integer) As Integer

        Dim safe As String = If(text, String.Empty)
        If index < 0 Then
            index = 0
        End If

        ' At or past the end, the result is the text length.
        If index >= safe.Length Then
            Return safe.Length
        End If

        ' Keep next-word skipping edge-aware and consistent with
        ' block-based move behavior:
        ' 1. skip consecutive white space
        ' 2. read the target kind from current character/block
        ' 3. jump over the entire run of same word type

        Dim idx As Integer = index
        While idx < safe.Length AndAlso IsWhite(safe(idx))
            idx += 1
        End While

        If idx >= safe.Length Then
            Return safe.Length
        End If

        ' For example, "foo  bar" from index 3 skips both spaces to 5, then walks over "bar" to 8.
        Dim targetKind As CharKind = GetKind(safe(idx))

        While idx < safe.Length AndAlso
              IsSameWordRun(GetKind(safe(idx)),
                            targetKind)
            idx += 1
        End While

        Return idx

    End Function

    Friend Shared Function FindWordStart(text As String,
                                         index As Integer) As Integer

        Dim safe As String = If(text, String.Empty)
        If safe.Length = 0 Then
            Return 0
        End If

        ' Indexes at or past the end of the text fall back to the last character.

        If index < 0 Then
            index = 0
        End If

        If index >= safe.Length Then
            index = safe.Length - 1
        End If

        ' On white space the index itself is returned, and FindWordEnd does the same, so the pair
        ' gives an empty span there.
        If IsWhite(safe(index)) Then
            Return index
        End If

        Dim kind As CharKind = GetKind(safe(index))
        Dim i As Integer = index

        ' For "foo bar" at 5 this walks back to 4; FindWordEnd from 5 walks forward to 7, an
        ' exclusive end.
        While i > 0 AndAlso
              IsSameWordRun(GetKind(safe(i - 1)),
                            kind)
            i -= 1
        End While

        Return i

    End Function

    Friend Shared Function FindWordEnd(text As String,
                                       index As Integer) As Integer

        Dim safe As String = If(text, String.Empty)
        If safe.Length = 0 Then
            Return 0
        End If

        If index < 0 Then
            index = 0
        End If

        If index >= safe.Length Then
            index = safe.Length - 1
        End If

        If IsWhite(safe(index)) Then
            Return index
        End If

        Dim kind As CharKind = GetKind(safe(index))
        Dim i As Integer = index

        While i < safe.Length AndAlso
              IsSameWordRun(GetKind(safe(i)),
                            kind)
            i += 1
        End While

        Return i

    End Function

#End Region

#Region " Private Methods "

    Private Shared Function IsWhite(ch As Char) As Boolean
        Return Char.IsWhiteSpace(ch)
    End Function

    ''' <summary>
    ''' Letters, digits and marks join each other, so a base letter followed by a combining accent
    ''' stays in one word. Every other class joins only itself, so "-." is one punctuation run.
    ''' </summary>
    Private Shared Function IsSameWordRun(current As CharKind,
                                         target As CharKind) As Boolean

        If target = CharKind.LetterOrDigit Then
            Return current = CharKind.LetterOrDigit OrElse
                   current = CharKind.Mark
        End If

        If target = CharKind.Mark Then
            Return current = CharKind.LetterOrDigit OrElse
                   current = CharKind.Mark
        End If

        Return current = target

    End Function

    Private Shared Function GetKind(ch As Char) As CharKind

        ' White space is tested first and letters or digits second, so the category switch below
        ' only sees the remaining characters.
        If Char.IsWhiteSpace(ch) Then
            Return CharKind.WhiteSpace
        End If

        If Char.IsLetterOrDigit(ch) Then
            Return CharKind.LetterOrDigit
        End If

        ' Characters outside the Basic Multilingual Plane arrive as two surrogate chars, which
        ' match none of the cases and fall to Other.
        Select Case CharUnicodeInfo.GetUnicodeCategory(ch)
            Case UnicodeCategory.NonSpacingMark,
                 UnicodeCategory.SpacingCombiningMark,
                 UnicodeCategory.EnclosingMark
                Return CharKind.Mark

            Case UnicodeCategory.DashPunctuation,
                 UnicodeCategory.OpenPunctuation,
                 UnicodeCategory.ClosePunctuation,
                 UnicodeCategory.InitialQuotePunctuation,
                 UnicodeCategory.FinalQuotePunctuation,
                 UnicodeCategory.OtherPunctuation,
                 UnicodeCategory.ConnectorPunctuation
                Return CharKind.Punctuation

            Case UnicodeCategory.ModifierSymbol,
                 UnicodeCategory.CurrencySymbol,
                 UnicodeCategory.MathSymbol,
                 UnicodeCategory.OtherSymbol
                Return CharKind.Symbol
        End Select

        ' Control, format, private-use and other unlisted categories land here and form runs of
        ' their own.
        Return CharKind.Other

    End Function

#End Region

End Class

End Namespace
#End Region
