' Orders source row indexes by the value each row holds in one sort column, for sorting a list of
' visible row indexes. Compare resolves both indexes to rows and compares their column values as
' booleans, dates or decimals when the resolved type calls for it and both values convert.
' Otherwise it compares the rows' display text. Descending order flips that result, but ties fall
' back to ascending source index, so equal rows keep their source order in both directions and the
' order is deterministic.
Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIODataViewVisibleRowIndexComparer
        Implements IComparer(Of Integer)

        Private ReadOnly _rows As IReadOnlyList(Of DRAVOLIODataGridRow)
        Private ReadOnly _sortColumn As DRAVOLIODataGridColumn
        Private ReadOnly _direction As DRAVOLIODataGridSortDirection

        Friend Sub New(rows As IReadOnlyList(Of DRAVOLIODataGridRow), sortColumn As DRAVOLIODataGridColumn, direction As DRAVOLIODataGridSortDirection)
            Me._rows = rows
            Me._sortColumn = sortColumn
            Me._direction = direction
        End Sub

        ''' <summary>
        ''' An index outside the row list resolves to no row and is treated like a null value. Only
        ''' a nonzero column result is negated, so with Descending a null value sorts after non-null
        ''' ones. The source-index tie-break stays ascending: indexes 4 and 1 with equal values give
        ''' 1 before 4 in either direction.
        ''' </summary>
        Private Function Compare(leftSourceIndex As Integer, rightSourceIndex As Integer) As Integer Implements IComparer(Of Integer).Compare
            Dim leftRow As DRAVOLIODataGridRow = Me.ResolveRow(leftSourceIndex)
            Dim rightRow As DRAVOLIODataGridRow = Me.ResolveRow(rightSourceIndex)
            Dim result As Integer = CompareRowsByColumn(leftRow, rightRow, Me._sortColumn)

            If result <> 0 AndAlso Me._direction = DRAVOLIODataGridSortDirection.Descending Then
                result = -result
            End If

            If result = 0 Then
                result = leftSourceIndex.CompareTo(rightSourceIndex)
            End If

            Return result
        End Function

        Private Function ResolveRow(sourceIndex As Integer) As DRAVOLIODataGridRow
            If Me._rows Is Nothing Then Return Nothing
            If sourceIndex < 0 OrElse sourceIndex >= Me._rows.Count Then Return Nothing
            Return Me._rows(sourceIndex)
        End Function

        ''' <summary>
        ''' A null column makes every pair equal, which leaves the order to the source-index
        ''' tie-break. Null values sort before any non-null value. When no typed case applies, or
        ''' either value fails to convert, control falls out of the Select to a case-insensitive
        ''' current-culture comparison of GetText, so values typed as String compare as text, for
        ''' example "10" before "9".
        ''' </summary>
        Private Shared Function CompareRowsByColumn(leftRow As DRAVOLIODataGridRow, rightRow As DRAVOLIODataGridRow, column As DRAVOLIODataGridColumn) As Integer
            If column Is Nothing Then Return 0

            Dim leftValue As Object = If(leftRow Is Nothing, Nothing, leftRow.GetValue(column.Key))
            Dim rightValue As Object = If(rightRow Is Nothing, Nothing, rightRow.GetValue(column.Key))
            If leftValue Is Nothing AndAlso rightValue Is Nothing Then Return 0
            If leftValue Is Nothing Then Return -1
            If rightValue Is Nothing Then Return 1

            Dim typeCode As TypeCode = ResolveColumnTypeCode(column, leftValue, rightValue)

            Select Case typeCode
                Case TypeCode.Boolean
                    ' False sorts before True.
                    Dim leftBoolean As Boolean
                    Dim rightBoolean As Boolean
                    If TryConvertBoolean(leftValue, leftBoolean) AndAlso TryConvertBoolean(rightValue, rightBoolean) Then
                        Return leftBoolean.CompareTo(rightBoolean)
                    End If
                Case TypeCode.DateTime
                    Dim leftDateTime As DateTime
                    Dim rightDateTime As DateTime
                    If TryConvertDateTime(leftValue, leftDateTime) AndAlso TryConvertDateTime(rightValue, rightDateTime) Then
                        Return DateTime.Compare(leftDateTime, rightDateTime)
                    End If
                ' Every numeric kind is widened to Decimal so that mixed types compare by value. A
                ' Double that is NaN or outside Decimal's range raises OverflowException inside
                ' TryConvertDecimal and so falls back to text.
                Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Dim leftDecimal As Decimal
                    Dim rightDecimal As Decimal
                    If TryConvertDecimal(leftValue, leftDecimal) AndAlso TryConvertDecimal(rightValue, rightDecimal) Then
                        Return leftDecimal.CompareTo(rightDecimal)
                    End If
            End Select

            Dim leftText As String = If(leftRow Is Nothing, String.Empty, leftRow.GetText(column))
            Dim rightText As String = If(rightRow Is Nothing, String.Empty, rightRow.GetText(column))
            Return String.Compare(leftText, rightText, StringComparison.CurrentCultureIgnoreCase)
        End Function

        ''' <summary>
        ''' The column's declared ValueTypeCode wins when set; otherwise the runtime types decide.
        ''' Equal codes are used as they are, two different numeric codes become Decimal, and any
        ''' other mix takes the left value's code. For example, Int32 5 against Double 2.5 resolves
        ''' to Decimal and compares 5 &gt; 2.5. Int32 against String resolves to Int32 and then
        ''' tries to convert both values.
        ''' </summary>
        Private Shared Function ResolveColumnTypeCode(column As DRAVOLIODataGridColumn, leftValue As Object, rightValue As Object) As TypeCode
            If column IsNot Nothing AndAlso column.ValueTypeCode <> TypeCode.Empty Then Return column.ValueTypeCode
            Dim leftTypeCode As TypeCode = If(leftValue Is Nothing, TypeCode.Empty, Type.GetTypeCode(leftValue.GetType()))
            Dim rightTypeCode As TypeCode = If(rightValue Is Nothing, TypeCode.Empty, Type.GetTypeCode(rightValue.GetType()))

            If leftTypeCode <> TypeCode.Empty AndAlso leftTypeCode = rightTypeCode Then
                Return leftTypeCode
            End If

            If IsNumericTypeCode(leftTypeCode) AndAlso IsNumericTypeCode(rightTypeCode) Then
                Return TypeCode.Decimal
            End If

            If leftTypeCode <> TypeCode.Empty Then Return leftTypeCode
            Return rightTypeCode
        End Function

        Private Shared Function IsNumericTypeCode(typeCode As TypeCode) As Boolean
            Select Case typeCode
                Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Conversion failures become False so the caller can fall back to text; the current
        ''' culture governs how string values are parsed.
        ''' </summary>
        Private Shared Function TryConvertDecimal(value As Object, ByRef result As Decimal) As Boolean
            Try
                result = Convert.ToDecimal(value, Globalization.CultureInfo.CurrentCulture)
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

        ''' <summary>
        ''' Follows the pattern of TryConvertDecimal for dates, with DateTime.MinValue as the result
        ''' on failure.
        ''' </summary>
        Private Shared Function TryConvertDateTime(value As Object, ByRef result As DateTime) As Boolean
            Try
                result = Convert.ToDateTime(value, Globalization.CultureInfo.CurrentCulture)
                Return True
            Catch ex As InvalidCastException
                result = DateTime.MinValue
                Return False
            Catch ex As FormatException
                result = DateTime.MinValue
                Return False
            End Try
        End Function

        Private Shared Function TryConvertBoolean(value As Object, ByRef result As Boolean) As Boolean
            Try
                result = Convert.ToBoolean(value, Globalization.CultureInfo.CurrentCulture)
                Return True
            Catch ex As InvalidCastException
                result = False
                Return False
            Catch ex As FormatException
                result = False
                Return False
            End Try
        End Function
    End Class
End Namespace
