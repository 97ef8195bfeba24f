' Decides whether a grid row passes a filter plan. Every non-null token in the plan must match. A
' column-scoped token tests the one column the evaluation context resolves for its key; an
' unscoped token passes if any visible column matches. Contains does a case-insensitive substring
' test on display text. Equality and ordering parse both sides to the type chosen by the column's
' declared type code or the value's runtime type, then try an untyped parse chain, then fall back
' to culture-aware case-insensitive text comparison. All parsing uses the current culture.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Globalization

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIODataViewFilterEvaluator

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a new evaluation context from the columns on each call; callers testing many rows can
    ''' build the context once and use the overload below.
    ''' </summary>
    Friend Shared Function Matches(
        ByVal row As DRAVOLIODataGridRow,
        ByVal columns As IEnumerable(Of DRAVOLIODataGridColumn),
        ByVal plan As DRAVOLIODataViewFilterPlan) As Boolean

        Return Matches(row,
                       DRAVOLIODataViewFilterEvaluationContext.Create(columns),
                       plan)
    End Function

    ''' <summary>
    ''' A null row fails, a missing or inactive plan passes every row, and an active plan with a
    ''' null or empty context fails every row.
    ''' </summary>
    Friend Shared Function Matches(
        ByVal row As DRAVOLIODataGridRow,
        ByVal context As DRAVOLIODataViewFilterEvaluationContext,
        ByVal plan As DRAVOLIODataViewFilterPlan) As Boolean

        If row Is Nothing Then
            Return False
        End If

        If plan Is Nothing OrElse Not plan.IsActive Then
            Return True
        End If

        If context Is Nothing OrElse context.IsEmpty Then
            Return False
        End If

        ' Tokens combine with AND, so the first failing token ends the check; null tokens are
        ' ignored, so an active plan whose tokens are all null passes.
        For Each token In plan.Tokens
            If token Is Nothing Then
                Continue For
            End If

            If Not MatchesToken(row, context, token) Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Shared Function MatchesToken(
        ByVal row As DRAVOLIODataGridRow,
        ByVal context As DRAVOLIODataViewFilterEvaluationContext,
        ByVal token As DRAVOLIODataViewFilterToken) As Boolean

        If token.IsColumnScoped Then
            ' An unknown column key makes the token fail; it does not fall back to searching all
            ' columns.
            Dim targetColumn = context.ResolveColumn(token.ColumnKey)
            If targetColumn Is Nothing Then
                Return False
            End If

            Return MatchesColumn(row, targetColumn, token)
        End If

        ' An unscoped token is tried against each visible column of the context in turn; with no
        ' visible columns it fails.
        For Each column In context.VisibleColumns
            If MatchesColumn(row, column, token) Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Shared Function MatchesColumn(
        ByVal row As DRAVOLIODataGridRow,
        ByVal column As DRAVOLIODataGridColumn,
        ByVal token As DRAVOLIODataViewFilterToken) As Boolean

        If column Is Nothing Then
            Return False
        End If

        ' Hidden columns never match, even when a scoped token names them directly.
        If Not column.IsVisible Then
            Return False
        End If

        ' Both forms of the cell are read: display text feeds Contains and the text fallback, and
        ' the underlying value feeds typed parsing.
        Dim value = row.GetValue(column.Key)
        Dim cellText = row.GetText(column)
        Dim filterText = token.ValueText

        Select Case token.OperatorKind
            Case DRAVOLIODataViewFilterOperator.Contains
                If cellText Is Nothing OrElse filterText Is Nothing Then
                    Return False
                End If
                ' Case-insensitive substring match in the current culture; an empty filter text
                ' matches any non-null cell text.
                Return cellText.IndexOf(filterText, StringComparison.CurrentCultureIgnoreCase) >= 0

            Case DRAVOLIODataViewFilterOperator.Equals
                ' Equals and NotEquals share CompareCellValue, which returns a number on every
                ' path, so NotEquals is true exactly when Equals is false.
                Return CompareCellValue(value, cellText, filterText, column) = 0

            Case DRAVOLIODataViewFilterOperator.NotEquals
                Return CompareCellValue(value, cellText, filterText, column) <> 0

            Case DRAVOLIODataViewFilterOperator.GreaterThan
                Dim comparison As Integer = 0
                ' An ordering operator matches only when the comparison succeeds and its sign
                ' fits; the text fallback inside TryCompareCellValue decides whenever typed
                ' parsing fails.
                Return TryCompareCellValue(value, cellText, filterText, column, comparison) AndAlso comparison > 0

            Case DRAVOLIODataViewFilterOperator.GreaterThanOrEqual
                Dim comparison As Integer = 0
                Return TryCompareCellValue(value, cellText, filterText, column, comparison) AndAlso comparison >= 0

            Case DRAVOLIODataViewFilterOperator.LessThan
                Dim comparison As Integer = 0
                Return TryCompareCellValue(value, cellText, filterText, column, comparison) AndAlso comparison < 0

            Case DRAVOLIODataViewFilterOperator.LessThanOrEqual
                Dim comparison As Integer = 0
                Return TryCompareCellValue(value, cellText, filterText, column, comparison) AndAlso comparison <= 0
        End Select

        ' An operator with no case above matches nothing.
        Return False
    End Function

    Private Shared Function CompareCellValue(
        ByVal value As Object,
        ByVal cellText As String,
        ByVal filterText As String,
        ByVal column As DRAVOLIODataGridColumn) As Integer

        Dim comparison As Integer = 0
        If TryCompareCellValue(value, cellText, filterText, column, comparison) Then
            Return comparison
        End If

        Return String.Compare(If(cellText, String.Empty), If(filterText, String.Empty), StringComparison.CurrentCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Parses both sides to the resolved type; if either side fails, control falls through to the
    ''' untyped parse chain and then to a case-insensitive text comparison, which sets result and
    ''' returns True.
    ''' </summary>
    Private Shared Function TryCompareCellValue(
        ByVal value As Object,
        ByVal cellText As String,
        ByVal filterText As String,
        ByVal column As DRAVOLIODataGridColumn,
        ByRef result As Integer) As Boolean

        Select Case ResolveTypeCode(value, column)
            Case TypeCode.Boolean
                Dim leftBoolean As Boolean = False
                Dim rightBoolean As Boolean = False
                ' Example: a Boolean column with value True and filter text "yes" compares True
                ' with True and gives 0.
                If TryParseBoolean(value, leftBoolean) AndAlso
                   TryParseBoolean(filterText, rightBoolean) Then
                    result = leftBoolean.CompareTo(rightBoolean)
                    Return True
                End If

            Case TypeCode.DateTime
                Dim leftDate As Date
                Dim rightDate As Date
                If TryParseDateTime(value, leftDate) AndAlso
                   TryParseDateTime(filterText, rightDate) Then
                    result = Date.Compare(leftDate, rightDate)
                    Return True
                End If

            ' Every numeric type is compared as Decimal, so an Int32 value 9 against filter "10"
            ' gives -1, unlike text order, where "9" sorts after "10".
            Case TypeCode.SByte, TypeCode.Byte,
                 TypeCode.Int16, TypeCode.UInt16,
                 TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64,
                 TypeCode.Single, TypeCode.Double,
                 TypeCode.Decimal
                Dim leftNumber As Decimal
                Dim rightNumber As Decimal
                If TryParseDecimal(value, leftNumber) AndAlso
                   TryParseDecimal(filterText, rightNumber) Then
                    result = leftNumber.CompareTo(rightNumber)
                    Return True
                End If
        End Select

        ' Reached when typed parsing fails or the type code is String, Char or another unlisted
        ' code; a String column holding "12" against filter "3" still compares as numbers, 12 > 3.
        If TryCompareUntypedValue(value, filterText, result) Then
            Return True
        End If

        result = String.Compare(If(cellText, String.Empty), If(filterText, String.Empty), StringComparison.CurrentCultureIgnoreCase)
        Return True
    End Function

    ''' <summary>
    ''' Tries decimal, then date, then boolean, and needs both sides to parse as the same kind; the
    ''' first kind that succeeds decides, so "1" against "0" compares as numbers, not booleans.
    ''' </summary>
    Private Shared Function TryCompareUntypedValue(
        ByVal value As Object,
        ByVal filterText As String,
        ByRef result As Integer) As Boolean

        Dim decimalLeft As Decimal
        Dim decimalRight As Decimal
        Dim dateLeft As Date
        Dim dateRight As Date
        Dim boolLeft As Boolean
        Dim boolRight As Boolean

        If TryParseDecimal(value, decimalLeft) AndAlso TryParseDecimal(filterText, decimalRight) Then
            result = decimalLeft.CompareTo(decimalRight)
            Return True
        End If

        If TryParseDateTime(value, dateLeft) AndAlso TryParseDateTime(filterText, dateRight) Then
            result = Date.Compare(dateLeft, dateRight)
            Return True
        End If

        If TryParseBoolean(value, boolLeft) AndAlso TryParseBoolean(filterText, boolRight) Then
            result = boolLeft.CompareTo(boolRight)
            Return True
        End If

        ' Reset to 0 so callers see a defined value when no kind fits.
        result = 0
        Return False
    End Function

    ''' <summary>
    ''' A column's declared type code wins over the runtime type; null values and Object-typed
    ''' values count as String, which sends them to the untyped chain.
    ''' </summary>
    Private Shared Function ResolveTypeCode(
        ByVal value As Object,
        ByVal column As DRAVOLIODataGridColumn) As TypeCode

        If column IsNot Nothing AndAlso column.ValueTypeCode <> TypeCode.Empty Then
            Return column.ValueTypeCode
        End If

        If value Is Nothing Then
            Return TypeCode.String
        End If

        Dim result = Type.GetTypeCode(value.GetType())
        If result = TypeCode.Empty OrElse result = TypeCode.Object Then
            Return TypeCode.String
        End If

        Return result
    End Function

    Private Shared Function TryParseDecimal(
        ByVal value As Object,
        ByRef result As Decimal) As Boolean

        If value Is Nothing Then
            result = 0D
            Return False
        End If

        Try
            ' Strings are parsed with the current culture's separators; only cast, format and
            ' overflow failures are caught, and other exceptions propagate.
            result = Convert.ToDecimal(value, CultureInfo.CurrentCulture)
            Return True
        Catch ex As InvalidCastException
            result = 0D
            Return False
        Catch ex As FormatException
            result = 0D
            Return False
        Catch ex As OverflowException
            result = 0D
            Return False
        End Try
    End Function

    Private Shared Function TryParseDateTime(
        ByVal value As Object,
        ByRef result As Date) As Boolean

        If value Is Nothing Then
            result = Date.MinValue
            Return False
        End If

        Try
            ' Only cast and format failures are caught; for example, an Int32 value raises
            ' InvalidCastException here and yields False.
            result = Convert.ToDateTime(value, CultureInfo.CurrentCulture)
            Return True
        Catch ex As InvalidCastException
            result = Date.MinValue
            Return False
        Catch ex As FormatException
            result = Date.MinValue
            Return False
        End Try
    End Function

    Private Shared Function TryParseBoolean(
        ByVal value As Object,
        ByRef result As Boolean) As Boolean

        If value Is Nothing Then
            result = False
            Return False
        End If

        ' A real Boolean is taken as is; any other value is turned into text and checked against a
        ' fixed word list.
        If TypeOf value Is Boolean Then
            result = CBool(value)
            Return True
        End If

        Dim text = Convert.ToString(value, CultureInfo.CurrentCulture)
        If text Is Nothing Then
            result = False
            Return False
        End If

        ' Trims and ignores case, accepting English and German words plus 1 and 0; " Yes " gives
        ' True, while "2" or "y" fails.
        Select Case text.Trim().ToLowerInvariant()
            Case "true", "yes", "ja", "1"
                result = True
                Return True

            Case "false", "no", "nein", "0"
                result = False
                Return True
        End Select

        result = False
        Return False
    End Function

End Class
End Namespace
