Namespace ZenleNor.SearchBoxSystem
''' <summary>
''' First-stage advanced filter token for SearchBox. It stores an explicit
''' column/value relationship and renders it into a reserved SearchBox
''' expression. This is not a general boolean expression parser.
''' </summary>
Friend NotInheritable Class DRAVOLIOSearchBoxAdvancedFilterToken

    Friend Sub New(columnKey As String, valueText As String, expressionText As String)
        ' All three parts are trimmed and never Nothing, so length checks are enough.
        Me.ColumnKey = Normalize(columnKey)
        Me.ValueText = Normalize(valueText)
        Me.ExpressionText = Normalize(expressionText)
    End Sub

    Friend ReadOnly Property ColumnKey As String
    Friend ReadOnly Property ValueText As String
    Friend ReadOnly Property ExpressionText As String
    ' Validity is intentionally simple at this stage: a token is usable when it
    ' can contribute a non-empty reserved expression term.
    Friend ReadOnly Property IsValid As Boolean
        Get
            ' Column tokens with a blank column or value have an empty expression, so they are
            ' invalid.
            Return ExpressionText.Length > 0
        End Get
    End Property

    ' Current commit path produces reserved expressions such as ColumnKey:"text".
    Friend Shared Function CreateColumnContains(columnKey As String, valueText As String) As DRAVOLIOSearchBoxAdvancedFilterToken
        Dim normalizedColumn As String = Normalize(columnKey)
        Dim normalizedValue As String = Normalize(valueText)
        ' A blank column or value gives an empty, invalid token rather than a half-built term such
        ' as "Dept:".
        If normalizedColumn.Length = 0 OrElse normalizedValue.Length = 0 Then
            Return New DRAVOLIOSearchBoxAdvancedFilterToken(String.Empty, String.Empty, String.Empty)
        End If

        ' Example: ("Dept", " Sales Department ") gives Dept:"Sales Department".
        Return New DRAVOLIOSearchBoxAdvancedFilterToken(
            normalizedColumn,
            normalizedValue,
            normalizedColumn & ":" & QuoteIfNeeded(normalizedValue))
    End Function

    ' Carries an explicit expression term into the same token/chip/commit path.
    Friend Shared Function CreateExpression(expressionText As String) As DRAVOLIOSearchBoxAdvancedFilterToken
        Dim normalizedExpression As String = Normalize(expressionText)
        ' A blank expression gives an invalid token with no column or value.
        Return New DRAVOLIOSearchBoxAdvancedFilterToken(String.Empty, String.Empty, normalizedExpression)
    End Function

    ' Quotes column values only when needed; this keeps the reserved expression
    ' readable while still allowing spaces in text like Sales Department.
    Private Shared Function QuoteIfNeeded(value As String) As String
        Dim normalized As String = Normalize(value)
        ' Only a space triggers quoting. Any double quotes inside are removed, so the value cannot
        ' end the quoted term early.
        If normalized.IndexOf(" "c) >= 0 Then
            Return """" & normalized.Replace("""", "") & """"
        End If
        Return normalized
    End Function

    ' Shared input normalization for advanced-filter rendering.
    Friend Shared Function Normalize(value As String) As String
        If value Is Nothing Then Return String.Empty
        Return value.Trim()
    End Function
End Class
End Namespace
