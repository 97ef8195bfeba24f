' Stateless rules shared by the filter builder: text normalization with length caps, operator
' captions and whether an operator takes a value, capped rule cloning, index clamping and
' scroll-window math, right-to-left detection, summary text and theme colour fallbacks. The
' summary builders chain these helpers. BuildRuleSummary normalizes the field name, captions the
' operator through NormalizeOperator, and reads the value only when OperatorUsesValue allows it. A
' group of members at the end return a constant True.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports ZenleNor.Diagnostics
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOFilterBuilderPolicy
        ''' <summary>
        ''' Character caps passed to NormalizeText, applied after whitespace is collapsed and
        ''' trimmed.
        ''' </summary>
        Friend Const MaxTitleLength As Integer = 96
        Friend Const MaxFieldLength As Integer = 80
        Friend Const MaxValueLength As Integer = 120

        ''' <summary>
        ''' All members are Shared, so the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeTitle(value As String) As String
            Dim normalized As String = NormalizeText(value, MaxTitleLength)
            ' Empty or whitespace-only input falls back to a fixed caption, whereas
            ' NormalizeValueText can return an empty string.
            Return If(normalized.Length = 0, "Filter builder", normalized)
        End Function

        Friend Shared Function NormalizeFieldName(value As String) As String
            Dim normalized As String = NormalizeText(value, MaxFieldLength)
            Return If(normalized.Length = 0, "Field", normalized)
        End Function

        Friend Shared Function NormalizeValueText(value As String) As String
            Return NormalizeText(value, MaxValueLength)
        End Function

        Friend Shared Function NormalizeText(value As String, maxLength As Integer) As String
            ' CRLF, CR and LF each become a space, and CollapseSpaces then merges every whitespace
            ' run, tabs included, into one space before the trim. For example, "  a\r\n\tb  "
            ' becomes "a b". Nothing becomes an empty string.
            Dim normalized As String = CollapseSpaces(If(value Is Nothing, String.Empty, value).Replace(ControlChars.CrLf, " ").Replace(Chr(13), " ").Replace(Chr(10), " ")).Trim()
            ' A maxLength of zero or less disables truncation rather than producing an empty
            ' string.
            Dim limit As Integer = Math.Max(0, maxLength)
            Return If(limit > 0 AndAlso normalized.Length > limit, normalized.Substring(0, limit), normalized)
        End Function

        ''' <summary>
        ''' Walks each character and keeps one space per whitespace run, since previousWasSpace
        ''' suppresses the rest. For example, "x \t\n y" becomes "x y".
        ''' </summary>
        Private Shared Function CollapseSpaces(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If
            Dim builder As New List(Of Char)(value.Length)
            Dim previousWasSpace As Boolean = False
            For Each chars As Char In value
                Dim isSpace As Boolean = Char.IsWhiteSpace(chars)
                If isSpace Then
                    If Not previousWasSpace Then builder.Add(" "c)
                Else
                    builder.Add(chars)
                End If
                previousWasSpace = isSpace
            Next
            Return New String(builder.ToArray())
        End Function

        ''' <summary>
        ''' Any value outside the range from Equals to IsNotEmpty falls back to Equals, so captions
        ''' and value checks always receive a known member.
        ''' </summary>
        Friend Shared Function NormalizeOperator(value As DRAVOLIOFilterOperator) As DRAVOLIOFilterOperator
            Return If(value >= DRAVOLIOFilterOperator.Equals AndAlso value <= DRAVOLIOFilterOperator.IsNotEmpty, value, DRAVOLIOFilterOperator.Equals)
        End Function

        ''' <summary>
        ''' Equals, along with any out-of-range value normalized to it, reaches Case Else and reads
        ''' "is".
        ''' </summary>
        Friend Shared Function BuildOperatorCaption(value As DRAVOLIOFilterOperator) As String
            Select Case NormalizeOperator(value)
                Case DRAVOLIOFilterOperator.NotEquals
                    Return "is not"
                Case DRAVOLIOFilterOperator.Contains
                    Return "contains"
                Case DRAVOLIOFilterOperator.StartsWith
                    Return "starts with"
                Case DRAVOLIOFilterOperator.EndsWith
                    Return "ends with"
                Case DRAVOLIOFilterOperator.GreaterThan
                    Return ">"
                Case DRAVOLIOFilterOperator.GreaterOrEqual
                    Return ">="
                Case DRAVOLIOFilterOperator.LessThan
                    Return "<"
                Case DRAVOLIOFilterOperator.LessOrEqual
                    Return "<="
                Case DRAVOLIOFilterOperator.IsEmpty
                    Return "is empty"
                Case DRAVOLIOFilterOperator.IsNotEmpty
                    Return "is not empty"
                Case Else
                    Return "is"
            End Select
        End Function

        ''' <summary>
        ''' Only IsEmpty and IsNotEmpty ignore the value text, so summaries omit it for those two
        ''' operators.
        ''' </summary>
        Friend Shared Function OperatorUsesValue(value As DRAVOLIOFilterOperator) As Boolean
            Dim rowOperator As DRAVOLIOFilterOperator = NormalizeOperator(value)
            Return rowOperator <> DRAVOLIOFilterOperator.IsEmpty AndAlso rowOperator <> DRAVOLIOFilterOperator.IsNotEmpty
        End Function

        ''' <summary>
        ''' Returns a new list of clones that skips Nothing entries and stops once MaxStoredRules
        ''' items are collected. A Nothing source gives an empty list, never Nothing.
        ''' </summary>
        Friend Shared Function CloneRules(rules As IEnumerable(Of DRAVOLIOFilterRule)) As List(Of DRAVOLIOFilterRule)
            Dim cloned As New List(Of DRAVOLIOFilterRule)()
            If rules Is Nothing Then
                Return cloned
            End If
            For Each rule As DRAVOLIOFilterRule In rules
                If rule Is Nothing Then
                    Continue For
                End If
                cloned.Add(rule.Clone())
                If cloned.Count >= FilterBuilderTokens.MaxStoredRules Then
                    Exit For
                End If
            Next
            Return cloned
        End Function

        ''' <summary>
        ''' Returns -1 for an empty list or a negative index, and otherwise caps the index at the
        ''' last item. For example, index 7 with count 5 gives 4.
        ''' </summary>
        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            If count <= 0 OrElse index < 0 Then
                Return -1
            End If
            Return If(index >= count, count - 1, index)
        End Function

        ''' <summary>
        ''' The top index is first clamped into the range from 0 to itemCount minus the token
        ''' window, then moved just enough to keep the selection in view. For example, with a 3-row
        ''' window, 10 items, top 0 and selection 5, maxTopIndex is 7 and the result is 5 - 3 + 1 =
        ''' 3. A selection above the top becomes the new top.
        ''' </summary>
        Friend Shared Function EnsureVisibleTopIndex(selectedIndex As Integer, currentTopIndex As Integer, itemCount As Integer) As Integer
            If itemCount <= 0 Then
                Return 0
            End If
            Dim maxTopIndex As Integer = Math.Max(0, itemCount - FilterBuilderTokens.MaxVisibleRows)
            Dim topIndex As Integer = Math.Max(0, Math.Min(currentTopIndex, maxTopIndex))
            If selectedIndex < 0 Then
                Return topIndex
            End If
            If selectedIndex < topIndex Then
                Return Math.Max(0, selectedIndex)
            End If
            If selectedIndex >= topIndex + FilterBuilderTokens.MaxVisibleRows Then
                Return Math.Max(0, Math.Min(maxTopIndex, selectedIndex - FilterBuilderTokens.MaxVisibleRows + 1))
            End If
            Return topIndex
        End Function

        ''' <summary>
        ''' A failure in the localization lookup is reported to the exception silencer and treated
        ''' as left-to-right, so callers always get a Boolean.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOFilterBuilderPolicy.ResolveRightToLeft", "ResolveRightToLeft", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\FilterBuilder\DRAVOLIOFilterBuilderPolicy.vb", 161)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' For example, "Age", GreaterThan and an empty value give "Age &gt; Value", and "Name"
        ''' with IsEmpty gives "Name is empty". A Nothing rule gives an empty string.
        ''' </summary>
        Friend Shared Function BuildRuleSummary(rule As DRAVOLIOFilterRule) As String
            If rule Is Nothing Then
                Return String.Empty
            End If
            Dim fieldName As String = NormalizeFieldName(rule.FieldName)
            Dim operatorText As String = BuildOperatorCaption(rule.FilterOperator)
            If Not OperatorUsesValue(rule.FilterOperator) Then
                Return fieldName & " " & operatorText
            End If
            Dim valueText As String = NormalizeValueText(rule.ValueText)
            If valueText.Length = 0 Then
                valueText = "Value"
            End If
            Return fieldName & " " & operatorText & " " & valueText
        End Function

        ''' <summary>
        ''' Zero and negative counts share the "No filters added" text, and larger counts are
        ''' formatted with the current culture, so 3 gives "3 active filters".
        ''' </summary>
        Friend Shared Function BuildFooterSummary(count As Integer) As String
            If count <= 0 Then
                Return "No filters added"
            ElseIf count = 1 Then
                Return "1 active filter"
            End If
            Return count.ToString(CultureInfo.CurrentCulture) & " active filters"
        End Function

        ''' <summary>
        ''' Precedence runs from brand primary to semantic Info to a fixed RGB colour, and a Nothing
        ''' context goes straight to the fixed colour.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            ElseIf ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            Else
                Return New SKColor(64, 132, 246)
            End If
        End Function

        ''' <summary>
        ''' Uses the context's theme text colour when present and otherwise the Color.Text default.
        ''' Both paths apply the same token alpha, so opacity does not depend on the theme.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.PrimaryText.WithAlpha(FilterBuilderTokens.TextAlpha), Color.Text.Primary.WithAlpha(FilterBuilderTokens.TextAlpha))
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.SecondaryText.WithAlpha(FilterBuilderTokens.MutedTextAlpha), Color.Text.Secondary.WithAlpha(FilterBuilderTokens.MutedTextAlpha))
        End Function

        ''' <summary>
        ''' This and each following Has* member returns a constant True, independent of any state or
        ''' input.
        ''' </summary>
        Friend Shared Function HasNoQueryExecutionPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoSqlOrLinqTranslatorPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDataBindingEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoProviderSyncPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDataGridWrapperPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class
End Namespace
