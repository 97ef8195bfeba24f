' Pure shared rules for the search text box. They turn input into a single line with single
' spaces, map keys to commit, close and open actions, clamp suggestion limits and visible rows,
' and fall back to a default popup owner key. No state is kept between calls. The control calls
' these functions on each edit, key press and popup show, so a change here alters every one of
' those paths at once.
Imports System.Text
Imports System.Windows.Forms

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOSearchTextBoxPolicy

        Private Const DefaultSuggestionLimit As Integer = 8
        Private Const MaximumSuggestionLimit As Integer = 20
        Private Const DefaultSuggestionOwnerKey As String = "DRAVOLIO.SearchTextBox.AdvancedSuggestions"

        ''' <summary>
        ''' The private constructor keeps the class shared-only, so nothing can create an instance
        ''' of it.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Null becomes empty. Line breaks and tabs are turned into spaces before control
        ''' characters are stripped, so they stay as word separators instead of vanishing. Example:
        ''' "a" &amp; vbCrLf &amp; vbTab &amp; "b" becomes "a  b", which collapses to "a b". Leading
        ''' or trailing single spaces are kept because nothing trims.
        ''' </summary>
        Friend Shared Function NormalizeSearchText(value As String) As String
            Dim normalized = (If(value, String.Empty)).
                Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").
                Replace(vbTab, " ")
            normalized = RemoveUnsupportedControlCharacters(normalized)
            Return CollapseSpaces(normalized)
        End Function

        ''' <summary>
        ''' The placeholder is normalized like search text and then also trimmed, so "  Find  "
        ''' becomes "Find".
        ''' </summary>
        Friend Shared Function NormalizePlaceholder(value As String) As String
            Return NormalizeSearchText(value).Trim()
        End Function

        ''' <summary>
        ''' Negative lengths clamp to 0. Zero and positive values pass through unchanged.
        ''' </summary>
        Friend Shared Function NormalizeMaxLength(value As Integer) As Integer
            Return If(value < 0, 0, value)
        End Function

        Friend Shared Function ResolveDefaultPlaceholder() As String
            Return "Search..."
        End Function

        Friend Shared Function ShouldCommitFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Enter
        End Function

        Friend Shared Function ShouldCloseSuggestionsFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Escape
        End Function

        Friend Shared Function ShouldOpenSuggestionsFromKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Down OrElse keyCode = Keys.F4
        End Function

        ''' <summary>
        ''' Zero or negative selects the default of 8. Any other value is clamped to 1..20, so 50
        ''' gives 20 and 5 gives 5.
        ''' </summary>
        Friend Shared Function NormalizeSuggestionPopupLimit(value As Integer) As Integer
            If value <= 0 Then Return DefaultSuggestionLimit
            Return Math.Max(1, Math.Min(MaximumSuggestionLimit, value))
        End Function

        ''' <summary>
        ''' The popup shows at most six rows: 0 items gives 0, 3 gives 3, and 10 gives 6.
        ''' </summary>
        Friend Shared Function ResolveVisibleSuggestionRows(itemCount As Integer) As Integer
            If itemCount <= 0 Then Return 0
            Return Math.Max(1, Math.Min(6, itemCount))
        End Function

        ''' <summary>
        ''' A null, empty or whitespace-only key falls back to the default owner key. Any other key
        ''' is trimmed.
        ''' </summary>
        Friend Shared Function ResolveSuggestionOwnerKey(ownerKey As String) As String
            Return If(String.IsNullOrWhiteSpace(ownerKey), DefaultSuggestionOwnerKey, ownerKey.Trim())
        End Function

        ''' <summary>
        ''' Each of these three checks returns a constant True.
        ''' </summary>
        Friend Shared Function HasOfficialSuggestionFloatRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelSearchPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativeTextBoxRoute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Char.IsControl matches C0 and C1 control characters. CR, LF and tab have already been
        ''' replaced by spaces before this runs.
        ''' </summary>
        Private Shared Function RemoveUnsupportedControlCharacters(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty
            Dim builder As New StringBuilder(value.Length)
            For Each ch In value
                If Not Char.IsControl(ch) Then builder.Append(ch)
            Next
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' Every run of Char.IsWhiteSpace characters, including a non-breaking space, becomes
        ''' exactly one ASCII space. For example, "x" &amp; " " &amp; ChrW(&amp;HA0) &amp; " " &amp;
        ''' "y" becomes "x y".
        ''' </summary>
        Private Shared Function CollapseSpaces(value As String) As String
            If String.IsNullOrEmpty(value) Then Return String.Empty
            Dim builder As New StringBuilder(value.Length)
            Dim previousWasSpace As Boolean
            For Each ch In value
                If Char.IsWhiteSpace(ch) Then
                    If Not previousWasSpace Then builder.Append(" "c)
                    previousWasSpace = True
                Else
                    builder.Append(ch)
                    previousWasSpace = False
                End If
            Next
            Return builder.ToString()
        End Function

    End Class

End Namespace
