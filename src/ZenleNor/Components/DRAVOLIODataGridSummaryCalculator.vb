' Builds the footer summary row for a data view from its visible columns and visible rows.
' Calculate puts a row count in the first visible column. For each other visible column it takes a
' type from the column's declared type code, or from the first usable cell value, and hands the
' column to the numeric, boolean or date aggregator. Each aggregator reads cells through
' GetVisibleRow and GetValue and skips any cell its Try converter rejects. The result is formatted
' with the column's format string or a current-culture default.
Imports System.Globalization

Namespace ZenleNor.Components
	''' <summary>
	''' Holds only shared helpers; the private constructor blocks instances.
	''' </summary>
	Friend NotInheritable Class DRAVOLIODataGridSummaryCalculator

		Private Sub New()
		End Sub

		''' <summary>
		''' Returns the shared Empty row for a null view, for no visible rows or columns, and when
		''' no cell gets any text. The cells array has one slot per column, so each slot index
		''' equals its column index, and hidden or unsummarised columns keep a Nothing slot.
		''' </summary>
		Friend Shared Function Calculate(ByVal view As DRAVOLIODataView) As DRAVOLIODataGridSummaryRow
			If view Is Nothing Then
				Return DRAVOLIODataGridSummaryRow.Empty
			End If

			Dim visibleCount As Integer = view.VisibleRowCount
			If visibleCount <= 0 OrElse view.Columns Is Nothing OrElse view.Columns.Count = 0 Then
				Return DRAVOLIODataGridSummaryRow.Empty
			End If

			Dim cells() As DRAVOLIODataGridSummaryCell = New DRAVOLIODataGridSummaryCell(view.Columns.Count - 1) {}
			' The count label goes to the leftmost non-null visible column even when earlier
			' columns are hidden; -1 means none and matches no index.
			Dim firstVisibleColumnIndex As Integer = ResolveFirstVisibleColumnIndex(view)

			For columnIndex As Integer = 0 To view.Columns.Count - 1
				Dim column As DRAVOLIODataGridColumn = view.Columns(columnIndex)
				If column Is Nothing OrElse column.IsVisible = False Then Continue For

				If columnIndex = firstVisibleColumnIndex Then
					' The count label replaces any type summary for this column; with 1234 visible
					' rows it reads "Count 1,234" under an en-US culture.
					cells(columnIndex) = New DRAVOLIODataGridSummaryCell( _
						columnIndex, _
						column.Key, _
						"Count " & visibleCount.ToString("N0", CultureInfo.CurrentCulture), _
						True, _
						False)
					Continue For
				End If

				' Empty text means the type is not numeric, boolean or date, or that no cell
				' converted, so this column gets no cell.
				Dim summaryText As String = ResolveColumnSummaryText(view, column, visibleCount)
				If summaryText.Length = 0 Then
					Continue For
				End If

				' The numeric flag re-resolves the same effective type code that
				' ResolveColumnSummaryText used to pick the aggregator.
				cells(columnIndex) = New DRAVOLIODataGridSummaryCell( _
					columnIndex, _
					column.Key, _
					summaryText, _
					False, _
					IsNumericTypeCode(ResolveEffectiveTypeCode(view, column, visibleCount)))
			Next

			Dim summaryRow As New DRAVOLIODataGridSummaryRow(cells, visibleCount)
			If summaryRow.HasContent = False Then
				Return DRAVOLIODataGridSummaryRow.Empty
			End If

			Return summaryRow
		End Function

		Private Shared Function ResolveFirstVisibleColumnIndex(ByVal view As DRAVOLIODataView) As Integer
			If view Is Nothing OrElse view.Columns Is Nothing Then
				Return -1
			End If

			For columnIndex As Integer = 0 To view.Columns.Count - 1
				Dim column As DRAVOLIODataGridColumn = view.Columns(columnIndex)
				If column Is Nothing OrElse column.IsVisible = False Then Continue For
				Return columnIndex
			Next

			Return -1
		End Function

		''' <summary>
		''' Numeric type codes go to sum and average, Boolean to true and false counts, and DateTime
		''' to a date range; String, Empty and any other code yield no text.
		''' </summary>
		Private Shared Function ResolveColumnSummaryText(ByVal view As DRAVOLIODataView, _
		                                                ByVal column As DRAVOLIODataGridColumn, _
		                                                ByVal visibleRowCount As Integer) As String
			If view Is Nothing OrElse column Is Nothing OrElse visibleRowCount <= 0 Then
				Return String.Empty
			End If

			Dim typeCode As TypeCode = ResolveEffectiveTypeCode(view, column, visibleRowCount)
			If IsNumericTypeCode(typeCode) Then
				Return ResolveNumericSummaryText(view, column, visibleRowCount)
			End If

			If typeCode = TypeCode.Boolean Then
				Return ResolveBooleanSummaryText(view, column, visibleRowCount)
			End If

			If typeCode = TypeCode.DateTime Then
				Return ResolveDateSummaryText(view, column, visibleRowCount)
			End If

			Return String.Empty
		End Function

		''' <summary>
		''' A declared ValueTypeCode other than Empty always wins. Otherwise the first visible cell
		''' that is neither Nothing nor DBNull decides, so cells {Nothing, DBNull, 5} give Int32. A
		''' non-IConvertible value, or an InvalidCastException from GetTypeCode, makes the column
		''' String; no usable value at all gives Empty.
		''' </summary>
		Private Shared Function ResolveEffectiveTypeCode(ByVal view As DRAVOLIODataView, _
		                                                ByVal column As DRAVOLIODataGridColumn, _
		                                                ByVal visibleRowCount As Integer) As TypeCode
			If column Is Nothing Then
				Return TypeCode.Empty
			End If

			If column.ValueTypeCode <> TypeCode.Empty Then
				Return column.ValueTypeCode
			End If

			For rowIndex As Integer = 0 To visibleRowCount - 1
				Dim row As DRAVOLIODataGridRow = view.GetVisibleRow(rowIndex)
				If row Is Nothing Then Continue For

				Dim value As Object = row.GetValue(column.Key)
				If value Is Nothing Then Continue For

				Dim convertible As IConvertible = TryCast(value, IConvertible)
				If convertible Is Nothing Then
					Return TypeCode.String
				End If

				Try
					Dim code As TypeCode = convertible.GetTypeCode()
					If code = TypeCode.Empty OrElse code = TypeCode.DBNull Then
						Continue For
					End If
					Return code
				Catch ex As InvalidCastException
					Return TypeCode.String
				End Try
			Next

			Return TypeCode.Empty
		End Function

		''' <summary>
		''' Only cells accepted by TryConvertDecimal count toward the sum and the divisor. Cells 10,
		''' 20 and "abc" give sum 30 and average 15, shown as "Σ 30.00  Avg 15.00" when the column
		''' has no format string, under en-US.
		''' </summary>
		Private Shared Function ResolveNumericSummaryText(ByVal view As DRAVOLIODataView, _
		                                                  ByVal column As DRAVOLIODataGridColumn, _
		                                                  ByVal visibleRowCount As Integer) As String
			Dim sum As Decimal = 0D
			Dim count As Integer = 0

			For rowIndex As Integer = 0 To visibleRowCount - 1
				Dim row As DRAVOLIODataGridRow = view.GetVisibleRow(rowIndex)
				If row Is Nothing Then
					Continue For
				End If

				Dim numericValue As Decimal = 0D
				If TryConvertDecimal(row.GetValue(column.Key), numericValue) = False Then
					Continue For
				End If

				sum += numericValue
				count += 1
			Next

			' Returning here when nothing converted also keeps the average below from dividing by
			' zero.
			If count = 0 Then
				Return String.Empty
			End If

			Dim average As Decimal = sum / count
			Dim sumText As String = FormatDecimal(sum, column.FormatString)
			Dim avgText As String = FormatDecimal(average, column.FormatString)

			Return "Σ " & sumText & "  Avg " & avgText
		End Function

		''' <summary>
		''' Rejected cells count toward neither total; the text shows the true count and then the
		''' false count, as in "✓ 3  ✕ 1".
		''' </summary>
		Private Shared Function ResolveBooleanSummaryText(ByVal view As DRAVOLIODataView, _
		                                                  ByVal column As DRAVOLIODataGridColumn, _
		                                                  ByVal visibleRowCount As Integer) As String
			Dim trueCount As Integer = 0
			Dim falseCount As Integer = 0

			For rowIndex As Integer = 0 To visibleRowCount - 1
				Dim row As DRAVOLIODataGridRow = view.GetVisibleRow(rowIndex)
				If row Is Nothing Then
					Continue For
				End If

				Dim booleanValue As Boolean = False
				If TryConvertBoolean(row.GetValue(column.Key), booleanValue) = False Then
					Continue For
				End If

				If booleanValue Then
					trueCount += 1
				Else
					falseCount += 1
				End If
			Next

			If trueCount = 0 AndAlso falseCount = 0 Then
				Return String.Empty
			End If

			Return "✓ " & trueCount.ToString("N0", CultureInfo.CurrentCulture) & _
			       "  ✕ " & falseCount.ToString("N0", CultureInfo.CurrentCulture)
		End Function

		''' <summary>
		''' minDate starts at MaxValue and maxDate at MinValue, so the first converted date replaces
		''' both. Distinct dates give "min → max"; when all converted dates are equal, a single date
		''' is shown.
		''' </summary>
		Private Shared Function ResolveDateSummaryText(ByVal view As DRAVOLIODataView, _
		                                               ByVal column As DRAVOLIODataGridColumn, _
		                                               ByVal visibleRowCount As Integer) As String
			Dim minDate As DateTime = DateTime.MaxValue
			Dim maxDate As DateTime = DateTime.MinValue
			Dim valueCount As Integer = 0

			For rowIndex As Integer = 0 To visibleRowCount - 1
				Dim row As DRAVOLIODataGridRow = view.GetVisibleRow(rowIndex)
				If row Is Nothing Then
					Continue For
				End If

				Dim dateValue As DateTime = DateTime.MinValue
				If TryConvertDateTime(row.GetValue(column.Key), dateValue) = False Then
					Continue For
				End If

				If dateValue < minDate Then
					minDate = dateValue
				End If

				If dateValue > maxDate Then
					maxDate = dateValue
				End If

				valueCount += 1
			Next

			If valueCount = 0 Then
				Return String.Empty
			End If

			If minDate = maxDate Then
				Return FormatDate(minDate, column.FormatString)
			End If

			Return FormatDate(minDate, column.FormatString) & " → " & FormatDate(maxDate, column.FormatString)
		End Function

		''' <summary>
		''' Single and Double NaN or infinity are rejected before conversion. Anything else goes
		''' through Convert.ToDecimal with the current culture, so numeric strings parse too. Cast,
		''' format and overflow failures return False and leave result at 0.
		''' </summary>
		Private Shared Function TryConvertDecimal(ByVal value As Object, _
		                                          ByRef result As Decimal) As Boolean
			result = 0D
			If value Is Nothing Then
				Return False
			End If

			Try
				If TypeOf value Is Single Then
					Dim singleValue As Single = CType(value, Single)
					If Single.IsNaN(singleValue) OrElse Single.IsInfinity(singleValue) Then
						Return False
					End If
				ElseIf TypeOf value Is Double Then
					Dim doubleValue As Double = CType(value, Double)
					If Double.IsNaN(doubleValue) OrElse Double.IsInfinity(doubleValue) Then
						Return False
					End If
				End If

				result = Convert.ToDecimal(value, CultureInfo.CurrentCulture)
				Return True
			Catch ex As InvalidCastException
				Return False
			Catch ex As FormatException
				Return False
			Catch ex As OverflowException
				Return False
			End Try
		End Function

		''' <summary>
		''' A real Boolean is taken directly. Other values are trimmed and lower-cased and then
		''' matched against the fixed word lists, so " Yes " gives True and "0" gives False. Other
		''' text, blank text and Nothing return False.
		''' </summary>
		Private Shared Function TryConvertBoolean(ByVal value As Object, _
		                                          ByRef result As Boolean) As Boolean
			result = False
			If value Is Nothing Then
				Return False
			End If

			If TypeOf value Is Boolean Then
				result = CType(value, Boolean)
				Return True
			End If

			Dim textValue As String = Convert.ToString(value, CultureInfo.CurrentCulture)
			If String.IsNullOrWhiteSpace(textValue) Then
				Return False
			End If

			Select Case textValue.Trim().ToLowerInvariant()
				Case "true", "yes", "ja", "1"
					result = True
					Return True
				Case "false", "no", "nein", "0"
					result = False
					Return True
				Case Else
					Return False
			End Select
		End Function

		''' <summary>
		''' A real DateTime is taken as is; any other value is turned to text and parsed with the
		''' current culture's date rules.
		''' </summary>
		Private Shared Function TryConvertDateTime(ByVal value As Object, _
		                                           ByRef result As DateTime) As Boolean
			result = DateTime.MinValue
			If value Is Nothing Then
				Return False
			End If

			If TypeOf value Is DateTime Then
				result = CType(value, DateTime)
				Return True
			End If

			Dim textValue As String = Convert.ToString(value, CultureInfo.CurrentCulture)
			If String.IsNullOrWhiteSpace(textValue) Then
				Return False
			End If

			Return DateTime.TryParse(textValue, CultureInfo.CurrentCulture, DateTimeStyles.None, result)
		End Function

		''' <summary>
		''' A null or whitespace-only format counts as none. Both no format and a format that throws
		''' FormatException fall back to N2, which gives two decimals with group separators.
		''' </summary>
		Private Shared Function FormatDecimal(ByVal value As Decimal, _
		                                      ByVal formatString As String) As String
			Dim format As String = If(formatString, String.Empty).Trim()
			If format.Length > 0 Then
				Try
					Return value.ToString(format, CultureInfo.CurrentCulture)
				Catch ex As FormatException
					Return value.ToString("N2", CultureInfo.CurrentCulture)
				End Try
			End If

			Return value.ToString("N2", CultureInfo.CurrentCulture)
		End Function

		''' <summary>
		''' Same fallback rule as FormatDecimal, with the culture's short date pattern "d" as the
		''' default.
		''' </summary>
		Private Shared Function FormatDate(ByVal value As DateTime, _
		                                   ByVal formatString As String) As String
			Dim format As String = If(formatString, String.Empty).Trim()
			If format.Length > 0 Then
				Try
					Return value.ToString(format, CultureInfo.CurrentCulture)
				Catch ex As FormatException
					Return value.ToString("d", CultureInfo.CurrentCulture)
				End Try
			End If

			Return value.ToString("d", CultureInfo.CurrentCulture)
		End Function

		''' <summary>
		''' Char, Boolean, DateTime, String and the other non-number codes return False.
		''' </summary>
		Private Shared Function IsNumericTypeCode(ByVal typeCode As TypeCode) As Boolean
			Select Case typeCode
				Case TypeCode.Byte, _
				     TypeCode.SByte, _
				     TypeCode.Int16, _
				     TypeCode.UInt16, _
				     TypeCode.Int32, _
				     TypeCode.UInt32, _
				     TypeCode.Int64, _
				     TypeCode.UInt64, _
				     TypeCode.Single, _
				     TypeCode.Double, _
				     TypeCode.Decimal
					Return True

				Case Else
					Return False
			End Select
		End Function

	End Class
End Namespace
