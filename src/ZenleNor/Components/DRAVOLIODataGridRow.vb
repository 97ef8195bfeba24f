' Holds one grid row's cell values in a dictionary keyed case-insensitively by normalized column
' key, alongside a set of keys marked as modified. SetValue raises Changed with the affected key
' whenever a stored value actually changes, and ClearModifiedCells raises a shared modified-state
' notification. Text for display and filtering comes from GetText(column), which applies the
' column's FormatString through FormatValue, while the public GetText(key) ignores formatting.
' FromColumnValues builds a row by position from a column list, and MatchesFilter tests formatted
' visible cells against filter text.
Namespace ZenleNor.Components
    ''' <summary>
    ''' Row container for <see cref="DRAVOLIODataGrid"/> with values keyed by column key.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODataGridRow
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _modifiedCellKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Gets key-indexed values for this row.
        ''' </summary>
        Public ReadOnly Property Values As IReadOnlyDictionary(Of String, Object)
            Get
                ' A new read-only wrapper over the live dictionary is built on each access, so
                ' callers see later SetValue changes but cannot write.
                Return New Global.System.Collections.ObjectModel.ReadOnlyDictionary(Of String, Object)(_values)
            End Get
        End Property

        Friend Event Changed As Global.System.EventHandler(Of DRAVOLIODataGridRowChangedEventArgs)

        Friend ReadOnly Property HasModifiedCells As Boolean
            Get
                Return _modifiedCellKeys.Count > 0
            End Get
        End Property

        Friend Function IsCellModified(columnKey As String) As Boolean
            Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
            Return _modifiedCellKeys.Contains(normalizedKey)
        End Function

        ''' <summary>
        ''' Adds to the set without raising Changed; only ClearModifiedCells notifies about modified
        ''' state. Duplicates are absorbed by the set.
        ''' </summary>
        Friend Sub MarkCellModified(columnKey As String)
            Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
            _modifiedCellKeys.Add(normalizedKey)
        End Sub

        Friend Sub ClearModifiedCells()
            ' An empty set returns early so no redundant notification is raised.
            If _modifiedCellKeys.Count = 0 Then Return
            _modifiedCellKeys.Clear()
            RaiseEvent Changed(Me, DRAVOLIODataGridRowChangedEventArgs.ModifiedStateChanged)
        End Sub

        Public Function SetValue(columnKey As String, value As Object) As DRAVOLIODataGridRow
            Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
            Dim currentValue As Object = Nothing
            ' Skips only when the key already exists with an equal value. Example: setting Nothing
            ' on a key never stored still adds the entry and raises Changed.
            If _values.TryGetValue(normalizedKey, currentValue) AndAlso Object.Equals(currentValue, value) Then
                Return Me
            End If

            _values(normalizedKey) = value
            RaiseEvent Changed(Me, DRAVOLIODataGridRowChangedEventArgs.ValueChanged(normalizedKey))
            Return Me
        End Function

        Public Function GetValue(columnKey As String) As Object
            Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
            Dim value As Object = Nothing
            ' Missing keys and stored Nothing both yield Nothing, so callers cannot tell them
            ' apart here.
            If _values.TryGetValue(normalizedKey, value) Then Return value
            Return Nothing
        End Function

        Public Function GetText(columnKey As String) As String
            Dim value As Object = GetValue(columnKey)
            If value Is Nothing Then Return String.Empty
            ' Uses the current culture with no column format string, unlike the Friend overload
            ' below.
            Return Convert.ToString(value, Global.System.Globalization.CultureInfo.CurrentCulture)
        End Function

        Friend Function GetText(column As DRAVOLIODataGridColumn) As String
            If column Is Nothing Then Return String.Empty
            Return FormatValue(GetValue(column.Key), column.FormatString)
        End Function

        Friend Shared Function FromColumnValues(
                                               columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
                                               values As IEnumerable(Of Object)
                                               ) As DRAVOLIODataGridRow
            Dim row As New DRAVOLIODataGridRow()
            ' Null values become an empty sequence, so every column then receives Nothing.
            Dim valueArray As Object() =
                Global.System.Linq.Enumerable.ToArray(Of Object)(If(values, Global.System.Linq.Enumerable.Empty(Of Object)()))
            If columns Is Nothing Then Return row

            ' Values map by position: a null column is skipped but still consumes its index,
            ' missing trailing values become Nothing and extra values are ignored. Example: three
            ' columns and values {1, 2} give the third column Nothing.
            For columnIndex As Integer = 0 To columns.Count - 1
                Dim column As DRAVOLIODataGridColumn = columns(columnIndex)
                If column Is Nothing Then Continue For

                Dim value As Object = Nothing
                If columnIndex < valueArray.Length Then
                    value = valueArray(columnIndex)
                End If
                ' Columns whose keys differ only by case share one cell, so the later position
                ' overwrites the earlier one.
                row.SetValue(column.Key, value)
            Next

            Return row
        End Function

        Friend Function MatchesFilter(filterText As String, columns As IEnumerable(Of DRAVOLIODataGridColumn)) As Boolean
            ' Null, empty or whitespace-only filters match every row; otherwise the filter text is
            ' used untrimmed.
            If String.IsNullOrWhiteSpace(filterText) Then Return True
            If columns Is Nothing Then Return False

            For Each column As DRAVOLIODataGridColumn In columns
                ' Hidden columns are never searched, and matching uses formatted text, so a format
                ' string changes what a filter can hit.
                If column Is Nothing OrElse Not column.IsVisible Then Continue For
                Dim text As String = GetText(column)
                ' Current-culture, case-insensitive substring test; the first matching column ends
                ' the loop.
                If text.IndexOf(filterText, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private Shared Function FormatValue(value As Object, formatString As String) As String
            If value Is Nothing Then Return String.Empty

            Dim formattable As Global.System.IFormattable = TryCast(value, Global.System.IFormattable)
            ' Format strings apply only to IFormattable values; a blank format string or a
            ' non-formattable value falls through to plain conversion.
            If formattable IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(formatString) Then
                Try
                    Return formattable.ToString(formatString, Global.System.Globalization.CultureInfo.CurrentCulture)
                Catch ex As Global.System.FormatException
                    ' An invalid format string for the value's type falls back to unformatted text
                    ' instead of throwing.
                    Return Convert.ToString(value, Global.System.Globalization.CultureInfo.CurrentCulture)
                End Try
            End If

            Return Convert.ToString(value, Global.System.Globalization.CultureInfo.CurrentCulture)
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIODataGridRowChangedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Blank keys stay empty rather than becoming "Column", so an empty ColumnKey marks a
        ''' notification not tied to any cell.
        ''' </summary>
        Private Sub New(columnKey As String, affectsValues As Boolean, affectsModifiedState As Boolean)
            Dim normalized As String = If(columnKey, String.Empty).Trim()
            Me.ColumnKey = If(normalized.Length = 0, String.Empty, DRAVOLIODataGridColumn.NormalizeKey(normalized))
            Me.AffectsValues = affectsValues
            Me.AffectsModifiedState = affectsModifiedState
        End Sub

        Friend Shared Function ValueChanged(columnKey As String) As DRAVOLIODataGridRowChangedEventArgs
            Return New DRAVOLIODataGridRowChangedEventArgs(columnKey, affectsValues:=True, affectsModifiedState:=False)
        End Function

        ''' <summary>
        ''' One shared instance is reused for every modified-state notification, with no key and
        ''' only AffectsModifiedState set.
        ''' </summary>
        Friend Shared ReadOnly ModifiedStateChanged As DRAVOLIODataGridRowChangedEventArgs =
            New DRAVOLIODataGridRowChangedEventArgs(String.Empty, affectsValues:=False, affectsModifiedState:=True)

        Friend ReadOnly Property ColumnKey As String
        Friend ReadOnly Property AffectsValues As Boolean
        Friend ReadOnly Property AffectsModifiedState As Boolean
    End Class

End Namespace
