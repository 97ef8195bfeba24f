' Keeps a grid's source columns and rows and derives from them a lazily rebuilt projection: the
' source indexes of rows passing the filter, in sort order, plus a grouping snapshot and a
' row-to-index lookup. Every mutation goes through ScheduleChanged. That call marks the projection
' dirty and/or invalidates the summary cache, then raises Changed or, inside a DeferRefresh scope,
' records it as pending. Readers call EnsureVisibleProjection first, so a burst of changes costs
' one rebuild on the next read. Column and row Changed events feed the same path, and revision
' counters go to the summary cache alongside each snapshot request.
Imports System.Runtime.CompilerServices

Namespace ZenleNor.Components

    Public NotInheritable Class DRAVOLIODataView

        Public Sub New()
        End Sub

        Public Event Changed As EventHandler

        Private ReadOnly _columns As New List(Of DRAVOLIODataGridColumn)()
        Private ReadOnly _rows As New List(Of DRAVOLIODataGridRow)()
        ''' <summary>
        ''' Reference-identity sets, so adding the same instance twice is caught in constant time
        ''' even if a type overrides Equals.
        ''' </summary>
        Private ReadOnly _columnMembership As New HashSet(Of DRAVOLIODataGridColumn)(ReferenceEqualityComparer(Of DRAVOLIODataGridColumn).Instance)
        Private ReadOnly _rowMembership As New HashSet(Of DRAVOLIODataGridRow)(ReferenceEqualityComparer(Of DRAVOLIODataGridRow).Instance)
        ''' <summary>
        ''' Source indexes into _rows, in display order, rebuilt from scratch by
        ''' RebuildVisibleProjection.
        ''' </summary>
        Private ReadOnly _visibleRowIndexes As New List(Of Integer)()
        Private ReadOnly _projectionIndex As New DRAVOLIODataViewProjectionIndex()
        Private ReadOnly _summaryCache As New DRAVOLIODataGridSummaryCache()
        ''' <summary>
        ''' Read-only wrappers over the live lists, so callers see later changes but cannot add or
        ''' remove items through them.
        ''' </summary>
        Private ReadOnly _columnsView As IReadOnlyList(Of DRAVOLIODataGridColumn) = _columns.AsReadOnly()
        Private ReadOnly _rowsView As IReadOnlyList(Of DRAVOLIODataGridRow) = _rows.AsReadOnly()

        Private _filterText As String = String.Empty
        Private _groupColumnKey As String = String.Empty
        ''' <summary>
        ''' Reset to Empty when grouping or columns change, and recomputed on the next rebuild.
        ''' </summary>
        Private _groupingSnapshot As DRAVOLIODataViewGroupingSnapshot = DRAVOLIODataViewGroupingSnapshot.Empty
        Private _filterPlan As DRAVOLIODataViewFilterPlan = DRAVOLIODataViewFilterPlan.Empty
        Private _sortColumnKey As String = String.Empty
        Private _sortDirection As DRAVOLIODataGridSortDirection = DRAVOLIODataGridSortDirection.None
        ''' <summary>
        ''' Starts True, so the first read builds the projection.
        ''' </summary>
        Private _projectionDirty As Boolean = True
        ''' <summary>
        ''' _projectionRevision advances on each rebuild and _summaryRevision on each summary
        ''' invalidation. Both are handed to PrepareSnapshot and ReadSnapshot.
        ''' </summary>
        Private _projectionRevision As Long
        Private _summaryRevision As Long
        ''' <summary>
        ''' Nesting count of open DeferRefresh scopes; Changed is held back while it is above zero.
        ''' </summary>
        Private _deferRefreshDepth As Integer
        Private _pendingChanged As Boolean
        ''' <summary>
        ''' A counter rather than a flag, so nested suppression unwinds correctly. While it is above
        ''' zero, both the column and the row handlers ignore events.
        ''' </summary>
        Private _suppressItemNotifications As Integer

        ''' <summary>
        ''' Only the Changed event is deferred; dirty flags and summary invalidation still happen
        ''' immediately. For example, an outer and an inner scope around three AddRow calls raise a
        ''' single Changed when the outer scope is disposed.
        ''' </summary>
        Public Function DeferRefresh() As IDisposable
            _deferRefreshDepth += 1

            Return New DRAVOLIODataViewRefreshScope(Me)
        End Function

        Public ReadOnly Property Columns As IReadOnlyList(Of DRAVOLIODataGridColumn)
            Get
                Return _columnsView
            End Get
        End Property

        Public ReadOnly Property Rows As IReadOnlyList(Of DRAVOLIODataGridRow)
            Get
                Return _rowsView
            End Get
        End Property

        Public ReadOnly Property VisibleRowCount As Integer
            Get
                ' Reading the count rebuilds the projection if any change has marked it dirty.
                EnsureVisibleProjection()
                Return _visibleRowIndexes.Count
            End Get
        End Property

        Public ReadOnly Property FilterText As String
            Get
                Return _filterText
            End Get
        End Property

        Public ReadOnly Property SortColumnKey As String
            Get
                Return _sortColumnKey
            End Get
        End Property

        Public ReadOnly Property SortDirection As DRAVOLIODataGridSortDirection
            Get
                Return _sortDirection
            End Get
        End Property

        Friend ReadOnly Property IsFilterActive As Boolean
            Get
                ' Checks for Nothing because _filterPlan is replaced with whatever the parser
                ' returns.
                Return _filterPlan IsNot Nothing AndAlso _filterPlan.IsActive
            End Get
        End Property

        Friend ReadOnly Property HasGeneralFilter As Boolean
            Get
                Return _filterPlan IsNot Nothing AndAlso _filterPlan.HasGeneralToken
            End Get
        End Property

        Friend Function HasActiveFilterForColumn(columnKey As String) As Boolean
            Return _filterPlan IsNot Nothing AndAlso _filterPlan.HasColumnToken(columnKey)
        End Function

        Friend ReadOnly Property IsGroupingActive As Boolean
            Get
                Return _groupColumnKey.Length > 0
            End Get
        End Property

        Friend ReadOnly Property GroupColumnKey As String
            Get
                Return _groupColumnKey
            End Get
        End Property

        Friend ReadOnly Property GroupingSnapshot As DRAVOLIODataViewGroupingSnapshot
            Get
                ' Rebuilding here also recomputes _groupingSnapshot, which grouping changes reset
                ' to Empty.
                If _projectionDirty Then
                    EnsureVisibleProjection()
                End If

                Return If(_groupingSnapshot, DRAVOLIODataViewGroupingSnapshot.Empty)
            End Get
        End Property

        Friend Function HasActiveGroupingForColumn(columnKey As String) As Boolean
            ' A blank key normalizes to "Column", so it matches only a group key literally named
            ' that.
            Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)

            Return _groupColumnKey.Length > 0 AndAlso
                   String.Equals(_groupColumnKey, normalizedKey, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function AddColumn(key As String, headerText As String) As DRAVOLIODataGridColumn
            ' The unique key is chosen before construction, and the handler is attached before the
            ' column enters the list, so no later change to it is missed.
            Dim column As New DRAVOLIODataGridColumn(CreateUniqueColumnKey(key), headerText)

            AttachColumn(column)
            _columns.Add(column)
            _columnMembership.Add(column)
            ScheduleChanged(True, True)

            Return column

        End Function

        Public Function AddColumn(column As DRAVOLIODataGridColumn) As DRAVOLIODataGridColumn
            If column Is Nothing Then Throw New ArgumentNullException(NameOf(column))

            ' Checks identity only; a different instance with a clashing key is accepted and
            ' renamed.
            If _columnMembership.Contains(column) Then
                Throw New InvalidOperationException("The same DRAVOLIODataGridColumn instance cannot be added to a DRAVOLIODataView more than once.")
            End If

            ' May rename the column; for example, adding "Price" when "price" already exists gives
            ' "Price2".
            column.SetResolvedKey(CreateUniqueColumnKey(column.Key))
            AttachColumn(column)
            _columns.Add(column)
            _columnMembership.Add(column)
            ScheduleChanged(True, True)

            Return column

        End Function

        Public Function AddRow(ParamArray values() As Object) As DRAVOLIODataGridRow
            ' Values are matched against the current column list, and a Nothing array becomes an
            ' empty one.
            Dim row As DRAVOLIODataGridRow = DRAVOLIODataGridRow.FromColumnValues(_columns, If(values, Array.Empty(Of Object)()))

            Return AddRow(row)

        End Function

        Public Function AddRow(row As DRAVOLIODataGridRow) As DRAVOLIODataGridRow
            If row Is Nothing Then Throw New ArgumentNullException(NameOf(row))

            If _rowMembership.Contains(row) Then
                Throw New InvalidOperationException("The same DRAVOLIODataGridRow instance cannot be added to a DRAVOLIODataView more than once.")
            End If

            ' Subscribes before adding, so any edit to the row after this call reaches
            ' OnRowChanged.
            AttachRow(row)
            _rows.Add(row)
            _rowMembership.Add(row)
            ScheduleChanged(True, True)

            Return row

        End Function

        Public Sub ClearRows()
            ' Returns without raising Changed when there is nothing to clear.
            If _rows.Count = 0 Then
                Return
            End If

            For Each row As DRAVOLIODataGridRow In _rows
                ' Unsubscribes each row, so removed rows can no longer mark the view dirty.
                DetachRow(row)
            Next

            _rows.Clear()
            _rowMembership.Clear()
            ScheduleChanged(True, True)

        End Sub

        Public Sub ClearColumns()
            If _columns.Count = 0 Then
                Return
            End If

            For Each column As DRAVOLIODataGridColumn In _columns
                DetachColumn(column)
            Next

            _columns.Clear()
            _columnMembership.Clear()
            ' The sort and grouping keys would name columns that no longer exist, so they are
            ' reset here.
            _sortColumnKey = String.Empty
            _sortDirection = DRAVOLIODataGridSortDirection.None
            _groupColumnKey = String.Empty
            _groupingSnapshot = DRAVOLIODataViewGroupingSnapshot.Empty
            ScheduleChanged(True, True)

        End Sub

        Public Function Refresh() As DRAVOLIODataView
            ' Forces a full rebuild and prepares the summary snapshot now instead of on the next
            ' read. The closing ScheduleChanged passes no invalidation flags and only raises
            ' Changed. Returns Me so calls can be chained.
            _projectionDirty = True
            ' Invalidating before the rebuild makes the snapshot prepared below use the new
            ' summary revision.
            InvalidateVisibleSummarySnapshot()
            EnsureVisibleProjection()
            PrepareVisibleSummarySnapshot()
            ScheduleChanged(affectsProjection:=False, affectsSummary:=False)

            Return Me
        End Function

        Public Function GetVisibleRow(visibleIndex As Integer) As DRAVOLIODataGridRow
            EnsureVisibleProjection()

            ' Out-of-range indexes return Nothing instead of throwing; the second check covers a
            ' stored index that no longer fits _rows.
            If visibleIndex < 0 OrElse visibleIndex >= _visibleRowIndexes.Count Then
                Return Nothing
            End If

            Dim sourceIndex As Integer = _visibleRowIndexes(visibleIndex)

            If sourceIndex < 0 OrElse sourceIndex >= _rows.Count Then
                Return Nothing
            End If

            Return _rows(sourceIndex)

        End Function

        Public Function GetSourceRowIndexForVisibleRow(visibleIndex As Integer) As Integer
            EnsureVisibleProjection()

            If visibleIndex < 0 OrElse visibleIndex >= _visibleRowIndexes.Count Then
                Return -1
            End If

            Return _visibleRowIndexes(visibleIndex)

        End Function

        Friend Function GetVisibleIndexOfRow(row As DRAVOLIODataGridRow) As Integer
            ' Nothing yields -1 without forcing a rebuild.
            If row Is Nothing Then
                Return -1
            End If

            EnsureVisibleProjection()

            ' _projectionIndex is rebuilt last in RebuildVisibleProjection, so the lookup reflects
            ' the final filtered, sorted and grouped order.
            Return _projectionIndex.GetVisibleIndex(row)

        End Function

        Friend Function GetSourceIndexOfRow(row As DRAVOLIODataGridRow) As Integer
            If row Is Nothing Then
                Return -1
            End If

            EnsureVisibleProjection()

            Return _projectionIndex.GetSourceIndex(row)

        End Function

        Friend Function PrepareVisibleSummarySnapshot() As DRAVOLIODataGridSummarySnapshot
            EnsureVisibleProjection()

            ' Ensures the projection first, so the projection revision passed in belongs to the
            ' rows the summary will cover.
            Return _summaryCache.PrepareSnapshot(Me, _projectionRevision, _summaryRevision)

        End Function

        Friend Function ReadVisibleSummarySnapshot() As DRAVOLIODataGridSummarySnapshot
            ' Neither rebuilds the projection nor computes anything; it only asks the cache for a
            ' snapshot at the current revisions.
            Return _summaryCache.ReadSnapshot(_projectionRevision, _summaryRevision)

        End Function

        Public Sub SetFilterText(filterText As String)
            ' The value is trimmed and compared ordinally, so "  a  " after "a" is a no-op, while
            ' "A" after "a" triggers a re-parse.
            Dim newFilterText As String = If(filterText, String.Empty).Trim()

            If String.Equals(_filterText, newFilterText, StringComparison.Ordinal) Then
                Return
            End If

            _filterText = newFilterText
            ' Parsed once here, so every rebuild reuses the plan instead of reparsing the text.
            _filterPlan = DRAVOLIODataViewFilterParser.Parse(newFilterText)
            ScheduleChanged(True, True)

        End Sub

        Friend Function SetColumnMenuFilter(columnKey As String,
                                           operatorKind As DRAVOLIODataViewFilterOperator,
                                           valueText As String) As Boolean
            ' Resolves to the column's stored key, so a request for "PRICE" is written into the
            ' filter using the column's own spelling.
            Dim resolvedKey As String = ResolveExistingColumnKey(columnKey)
            Dim trimmedValue As String
            Dim newFilterText As String

            If resolvedKey.Length = 0 Then
                Return False
            End If

            trimmedValue = If(valueText, String.Empty).Trim()
            If trimmedValue.Length = 0 Then
                Return False
            End If

            ' Other tokens are kept in order and the new column token goes last. For example, with
            ' a general token and a Price token in the plan, setting Price greater than 20 keeps
            ' the general token and ends the text with Price>20.
            newFilterText = BuildFilterTextWithReplacement(resolvedKey, CreateColumnFilterExpression(resolvedKey, operatorKind, trimmedValue))
            ' False means the text did not change and nothing was scheduled.
            If String.Equals(_filterText, newFilterText, StringComparison.Ordinal) Then
                Return False
            End If

            _filterText = newFilterText
            _filterPlan = DRAVOLIODataViewFilterParser.Parse(newFilterText)
            ScheduleChanged(affectsProjection:=True, affectsSummary:=True)
            Return True

        End Function

        Friend Function ClearColumnMenuFilter(columnKey As String) As Boolean
            Dim resolvedKey As String = ResolveExistingColumnKey(columnKey)
            Dim newFilterText As String

            If resolvedKey.Length = 0 Then
                Return False
            End If

            ' Returns False when this column has no column-scoped token; general tokens are never
            ' removed here.
            If _filterPlan Is Nothing OrElse Not _filterPlan.HasColumnToken(resolvedKey) Then
                Return False
            End If

            ' An empty replacement drops the column's tokens without adding any new ones.
            newFilterText = BuildFilterTextWithReplacement(resolvedKey, String.Empty)
            If String.Equals(_filterText, newFilterText, StringComparison.Ordinal) Then
                Return False
            End If

            _filterText = newFilterText
            _filterPlan = DRAVOLIODataViewFilterParser.Parse(newFilterText)
            ScheduleChanged(affectsProjection:=True, affectsSummary:=True)
            Return True

        End Function

        Friend Function ClearAllMenuFilters() As Boolean
            ' Clears general text tokens as well as column tokens.
            If String.IsNullOrWhiteSpace(_filterText) Then
                Return False
            End If

            _filterText = String.Empty
            _filterPlan = DRAVOLIODataViewFilterPlan.Empty
            ScheduleChanged(affectsProjection:=True, affectsSummary:=True)
            Return True

        End Function

        Friend Function SetColumnMenuGrouping(columnKey As String) As Boolean
            Dim resolvedKey As String = ResolveExistingColumnKey(columnKey)

            If resolvedKey.Length = 0 Then
                Return False
            End If

            If String.Equals(_groupColumnKey, resolvedKey, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            _groupColumnKey = resolvedKey
            _groupingSnapshot = DRAVOLIODataViewGroupingSnapshot.Empty
            ' Grouping needs a rebuild but does not invalidate the summary cache; the rebuild
            ' still advances _projectionRevision.
            ScheduleChanged(True, False)
            Return True

        End Function

        Friend Function ClearColumnMenuGrouping() As Boolean
            If _groupColumnKey.Length = 0 Then
                Return False
            End If

            _groupColumnKey = String.Empty
            _groupingSnapshot = DRAVOLIODataViewGroupingSnapshot.Empty
            ScheduleChanged(True, False)
            Return True

        End Function

        Public Sub SortByColumn(columnKey As String, direction As DRAVOLIODataGridSortDirection)
            ' None clears any sort, whatever column is passed.
            If direction = DRAVOLIODataGridSortDirection.None Then
                ClearSort()
                Return
            End If

            Dim resolvedKey As String = ResolveExistingSortableColumnKey(columnKey)

            ' Unknown and non-sortable columns are ignored silently, leaving the current sort as
            ' it was.
            If resolvedKey.Length = 0 Then
                Return
            End If

            ' Key comparison ignores case, so sorting by "price" while "Price" is active in the
            ' same direction does nothing.
            If Not String.Equals(_sortColumnKey, resolvedKey, StringComparison.OrdinalIgnoreCase) OrElse _sortDirection <> direction Then
                _sortColumnKey = resolvedKey
                _sortDirection = direction
                ScheduleChanged(True, True)
            End If

        End Sub

        Public Sub ClearSort()
            If _sortDirection = DRAVOLIODataGridSortDirection.None AndAlso _sortColumnKey.Length = 0 Then
                Return
            End If

            _sortColumnKey = String.Empty
            _sortDirection = DRAVOLIODataGridSortDirection.None
            ScheduleChanged(True, True)

        End Sub

        Friend Function TrySetCellValue(visibleRowIndex As Integer, columnIndex As Integer, value As Object) As Boolean
            ' The row is addressed by visible position, but the column by its position in
            ' _columns.
            Dim row As DRAVOLIODataGridRow = GetVisibleRow(visibleRowIndex)

            If row Is Nothing Then
                Return False
            End If

            If columnIndex < 0 OrElse columnIndex >= _columns.Count Then
                Return False
            End If

            Dim column As DRAVOLIODataGridColumn = _columns(columnIndex)

            If column Is Nothing OrElse column.IsReadOnly Then
                Return False
            End If

            ' An equal value is left alone and still returns True; only a real change marks the
            ' cell modified and schedules work.
            If Not Equals(row.GetValue(column.Key), value) Then
                ' The row raises its own Changed from SetValue and MarkCellModified. Suppression
                ' keeps OnRowChanged from handling those events, and the single ScheduleChanged
                ' below replaces them.
                _suppressItemNotifications += 1
                Try
                    row.SetValue(column.Key, value)
                    row.MarkCellModified(column.Key)
                Finally
                    _suppressItemNotifications -= 1
                End Try
                ' Rebuilds only when the column drives filtering, sorting or grouping; the default
                ' argument always invalidates summaries.
                ScheduleChanged(DoesCellValueChangeAffectProjection(column))
            End If

            Return True

        End Function

        ''' <summary>
        ''' Reserializes the current plan, dropping every column-scoped token for replaceColumnKey
        ''' (compared case-insensitively), then appends the trimmed replacement. Pieces are joined
        ''' with single spaces, and blank pieces are skipped.
        ''' </summary>
        Private Function BuildFilterTextWithReplacement(replaceColumnKey As String, replacementToken As String) As String
            Dim parts As New List(Of String)
            Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(replaceColumnKey)

            If _filterPlan IsNot Nothing Then
                For Each token As DRAVOLIODataViewFilterToken In _filterPlan.Tokens
                    If token Is Nothing Then
                        Continue For
                    End If

                    If token.IsColumnScoped AndAlso
                       String.Equals(token.ColumnKey, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If

                    parts.Add(CreateFilterExpression(token))
                Next
            End If

            Dim trimmedReplacement As String = If(replacementToken, String.Empty).Trim()
            If trimmedReplacement.Length > 0 Then
                parts.Add(trimmedReplacement)
            End If

            Return String.Join(" ", parts.Where(Function(part) Not String.IsNullOrWhiteSpace(part)))

        End Function

        Private Shared Function CreateFilterExpression(token As DRAVOLIODataViewFilterToken) As String
            If token Is Nothing Then
                Return String.Empty
            End If

            ' General tokens carry no column or operator, only the value.
            If Not token.IsColumnScoped Then
                Return QuoteFilterValue(token.ValueText)
            End If

            Return CreateColumnFilterExpression(token.ColumnKey, token.OperatorKind, token.ValueText)

        End Function

        Private Shared Function CreateColumnFilterExpression(columnKey As String,
                                                            operatorKind As DRAVOLIODataViewFilterOperator,
                                                            valueText As String) As String
            Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)

            If normalizedKey.Length = 0 Then
                Return String.Empty
            End If

            Dim quotedValue As String = QuoteFilterValue(valueText)

            ' An empty value yields an empty expression, which BuildFilterTextWithReplacement then
            ' skips.
            If quotedValue.Length = 0 Then
                Return String.Empty
            End If

            ' For example, ("Price", GreaterThanOrEqual, "10") gives Price>=10, and ("Name",
            ' Equals, "red box") gives Name="red box".
            Return normalizedKey & ResolveFilterOperatorText(operatorKind) & quotedValue

        End Function

        Private Shared Function ResolveFilterOperatorText(operatorKind As DRAVOLIODataViewFilterOperator) As String
            Select Case operatorKind
                Case DRAVOLIODataViewFilterOperator.[Equals]
                    Return "="

                Case DRAVOLIODataViewFilterOperator.NotEquals
                    Return "!="

                Case DRAVOLIODataViewFilterOperator.GreaterThan
                    Return ">"

                Case DRAVOLIODataViewFilterOperator.GreaterThanOrEqual
                    Return ">="

                Case DRAVOLIODataViewFilterOperator.LessThan
                    Return "<"

                Case DRAVOLIODataViewFilterOperator.LessThanOrEqual
                    Return "<="

                ' None and any unlisted value fall back to ':'.
                Case Else
                    Return ":"
            End Select

        End Function

        Private Shared Function QuoteFilterValue(valueText As String) As String
            Dim trimmedValue As String = If(valueText, String.Empty).Trim()
            Dim needsQuotes As Boolean

            If trimmedValue.Length = 0 Then
                Return String.Empty
            End If

            needsQuotes = False

            For Each ch As Char In trimmedValue
                ' Quotes are needed only for whitespace or a double quote, so a plain value such
                ' as 10 stays bare.
                If Char.IsWhiteSpace(ch) OrElse ch = ControlChars.Quote Then
                    needsQuotes = True
                    Exit For
                End If
            Next

            If Not needsQuotes Then
                Return trimmedValue
            End If

            ' Embedded quotes are removed, not escaped: say "hi" becomes "say hi" wrapped in one
            ' pair of quotes.
            Return """" & trimmedValue.Replace("""", String.Empty) & """"

        End Function

        ''' <summary>
        ''' Readers call this first, so several changes in a row cost one rebuild at the next read.
        ''' </summary>
        Private Sub EnsureVisibleProjection()
            If _projectionDirty Then
                RebuildVisibleProjection()
            End If

        End Sub

        ''' <summary>
        ''' The order matters: filter in source order, then sort, then grouping over the sorted
        ''' indexes, and only then the row lookup, so each step sees the previous step's final
        ''' order.
        ''' </summary>
        Private Sub RebuildVisibleProjection()
            Dim filterContext As DRAVOLIODataViewFilterEvaluationContext
            Dim sortColumn As DRAVOLIODataGridColumn

            _visibleRowIndexes.Clear()
            ' Grows capacity to the row count up front, so the Add loop below does not reallocate.
            EnsureVisibleProjectionCapacity()
            filterContext = Nothing

            ' With no active plan, no evaluation context is built and every non-null row is kept.
            If _filterPlan IsNot Nothing AndAlso _filterPlan.IsActive Then
                filterContext = DRAVOLIODataViewFilterEvaluationContext.Create(_columns)
            End If

            For i As Integer = 0 To _rows.Count - 1
                Dim row As DRAVOLIODataGridRow = _rows(i)

                ' Nothing entries in _rows are skipped, so they never appear in the projection.
                If row Is Nothing Then
                    Continue For
                End If

                If filterContext Is Nothing OrElse
                   DRAVOLIODataViewFilterEvaluator.Matches(row, filterContext, _filterPlan) Then
                    _visibleRowIndexes.Add(i)
                End If
            Next

            ' A sort key whose column has since been removed stays stored but has no effect.
            ' List.Sort is not stable, so rows with equal keys keep no fixed relative order unless
            ' the comparer breaks ties.
            If _sortDirection <> DRAVOLIODataGridSortDirection.None AndAlso _sortColumnKey.Length > 0 Then
                sortColumn = ResolveExistingColumn(_sortColumnKey)

                If sortColumn IsNot Nothing Then
                    _visibleRowIndexes.Sort(New DRAVOLIODataViewVisibleRowIndexComparer(_rows, sortColumn, _sortDirection))
                End If
            End If

            _groupingSnapshot = DRAVOLIODataViewGroupingSnapshot.Empty

            If _groupColumnKey.Length > 0 Then
                Dim groupColumn As DRAVOLIODataGridColumn = ResolveExistingColumn(_groupColumnKey)

                If groupColumn Is Nothing Then
                    ' A grouping column that no longer exists silently turns grouping off.
                    _groupColumnKey = String.Empty
                Else
                    _groupingSnapshot = DRAVOLIODataViewGroupingBuilder.ApplyGrouping(_rows,
                                                                                 _columns,
                                                                                 _visibleRowIndexes,
                                                                                 groupColumn.Key)
                End If
            End If

            _projectionIndex.Rebuild(_rows, _visibleRowIndexes)
            _projectionDirty = False
            ' Advanced after every rebuild, so the summary cache is handed a new projection
            ' revision.
            _projectionRevision = NextRevision(_projectionRevision)

        End Sub

        Private Function DoesCellValueChangeAffectProjection(column As DRAVOLIODataGridColumn) As Boolean
            If column Is Nothing Then
                ' An unknown column is treated as possibly affecting the projection.
                Return True
            End If

            Return DoesCellValueChangeAffectProjection(column.Key)

        End Function

        Private Function DoesCellValueChangeAffectProjection(columnKey As String) As Boolean
            Dim rawKey As String = If(columnKey, String.Empty).Trim()

            If rawKey.Length = 0 Then
                Return True
            End If

            Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(rawKey)

            ' Any active filter forces a rebuild whatever the column, because the edited value may
            ' change which rows match.
            If IsFilterActive Then
                Return True
            End If

            If _groupColumnKey.Length > 0 AndAlso
               String.Equals(_groupColumnKey, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If

            ' For example, when sorted by Price with no filter or grouping, editing Name returns
            ' False, so only Changed is raised and no rebuild happens.
            Return _sortDirection <> DRAVOLIODataGridSortDirection.None AndAlso
                   String.Equals(_sortColumnKey, normalizedKey, StringComparison.OrdinalIgnoreCase)

        End Function

        Private Sub EnsureVisibleProjectionCapacity()
            ' Only grows; capacity is never reduced after rows are cleared.
            If _visibleRowIndexes.Capacity < _rows.Count Then
                _visibleRowIndexes.Capacity = _rows.Count
            End If

        End Sub

        Private Function CreateUniqueColumnKey(proposedKey As String) As String
            Dim baseKey As String = DRAVOLIODataGridColumn.NormalizeKey(proposedKey)

            ' Blank and "Column" keys get a position-based name, so the third column (two already
            ' present) becomes Column3.
            If String.Equals(baseKey, "Column", StringComparison.OrdinalIgnoreCase) Then
                baseKey = "Column" & (_columns.Count + 1).ToString(Globalization.CultureInfo.InvariantCulture)
            End If

            Dim key As String = baseKey
            Dim suffix As Integer = 2

            ' Collisions are case-insensitive and append 2, 3 and so on to the base key; for
            ' example, if Column3 is taken the result is Column32.
            While _columns.Any(Function(column) column IsNot Nothing AndAlso String.Equals(column.Key, key, StringComparison.OrdinalIgnoreCase))
                key = baseKey & suffix.ToString(Globalization.CultureInfo.InvariantCulture)
                suffix += 1
            End While

            Return key

        End Function

        Private Function ResolveExistingColumnKey(columnKey As String) As String
            Dim column As DRAVOLIODataGridColumn = ResolveExistingColumn(columnKey)

            Return If(column Is Nothing, String.Empty, column.Key)

        End Function

        Private Function ResolveExistingSortableColumnKey(columnKey As String) As String
            Dim column As DRAVOLIODataGridColumn = ResolveExistingColumn(columnKey)

            If column Is Nothing OrElse Not column.CanSort Then
                Return String.Empty
            End If

            Return column.Key

        End Function

        Private Function ResolveExistingColumn(columnKey As String) As DRAVOLIODataGridColumn
            Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)

            ' The first case-insensitive match wins, and a blank key resolves to a column named
            ' "Column" if one exists.
            Return _columns.FirstOrDefault(Function(column) column IsNot Nothing AndAlso String.Equals(column.Key, normalizedKey, StringComparison.OrdinalIgnoreCase))

        End Function

        ''' <summary>
        ''' Attach and Detach are paired by the add and clear methods, so each member holds one
        ''' subscription to OnColumnChanged or OnRowChanged.
        ''' </summary>
        Private Sub AttachColumn(column As DRAVOLIODataGridColumn)
            If column IsNot Nothing Then
                AddHandler column.Changed, AddressOf OnColumnChanged
            End If

        End Sub

        Private Sub DetachColumn(column As DRAVOLIODataGridColumn)
            If column IsNot Nothing Then
                RemoveHandler column.Changed, AddressOf OnColumnChanged
            End If

        End Sub

        Private Sub AttachRow(row As DRAVOLIODataGridRow)
            If row IsNot Nothing Then
                AddHandler row.Changed, AddressOf OnRowChanged
            End If

        End Sub

        Private Sub DetachRow(row As DRAVOLIODataGridRow)
            If row IsNot Nothing Then
                RemoveHandler row.Changed, AddressOf OnRowChanged
            End If

        End Sub

        Private Sub OnColumnChanged(sender As Object, e As DRAVOLIODataGridColumnChangedEventArgs)
            ' Ignores column events while TrySetCellValue is writing.
            If _suppressItemNotifications > 0 Then
                Return
            End If

            Dim column As DRAVOLIODataGridColumn
            Dim affectsProjection As Boolean
            Dim affectsSummary As Boolean

            column = TryCast(sender, DRAVOLIODataGridColumn)
            affectsProjection = e IsNot Nothing AndAlso e.AffectsProjection
            ' A missing args object is treated as affecting summaries but not the projection.
            affectsSummary = e Is Nothing OrElse e.AffectsSummary

            If column IsNot Nothing AndAlso
               Not column.CanSort AndAlso
               String.Equals(_sortColumnKey, column.Key, StringComparison.OrdinalIgnoreCase) Then
                _sortColumnKey = String.Empty
                _sortDirection = DRAVOLIODataGridSortDirection.None
                ' Dropping the sort changes row order, so the projection is rebuilt even if the
                ' event itself did not ask for it.
                affectsProjection = True
            End If

            ScheduleChanged(affectsProjection, affectsSummary)

        End Sub

        Private Sub OnRowChanged(sender As Object, e As DRAVOLIODataGridRowChangedEventArgs)
            If _suppressItemNotifications > 0 Then
                Return
            End If

            ' Row가 바뀌었을 때, SummaryCache도 제거해줘야함
            If e Is Nothing Then
                ' Without args, everything is assumed to have changed.
                ScheduleChanged(True, True)
            ElseIf e.AffectsValues Then
                ' Uses the event's column key to decide whether the edited value can move or hide
                ' rows.
                ScheduleChanged(DoesCellValueChangeAffectProjection(e.ColumnKey), True)
            ElseIf e.AffectsModifiedState Then
                ' A modified-state change only raises Changed, leaving projection and summary
                ' valid. An event with neither flag set raises nothing.
                ScheduleChanged(affectsProjection:=False, affectsSummary:=False)
            End If

        End Sub

        Private Sub ScheduleChanged(affectsProjection As Boolean, Optional affectsSummary As Boolean = True)
            ' Flags are applied even while refresh is deferred, so reads inside a scope still see
            ' current data.
            If affectsProjection Then
                _projectionDirty = True
            End If

            If affectsSummary Then
                InvalidateVisibleSummarySnapshot()
            End If

            If _deferRefreshDepth > 0 Then
                ' Repeated changes inside a scope collapse into one pending Changed.
                _pendingChanged = True
                Return
            End If

            RaiseEvent Changed(Me, EventArgs.Empty)

        End Sub

        Private Sub InvalidateVisibleSummarySnapshot()
            _summaryRevision = NextRevision(_summaryRevision)
            _summaryCache.Invalidate()

        End Sub

        Private Shared Function NextRevision(currentRevision As Long) As Long
            ' Wraps to 1 instead of adding past Long.MaxValue, which Visual Basic's default
            ' checked arithmetic would turn into an OverflowException.
            If currentRevision >= Long.MaxValue Then
                Return 1
            End If

            Return currentRevision + 1

        End Function

        Private Sub CompleteDeferredRefresh()
            ' Guards against a scope disposed after the count has already reached zero.
            If _deferRefreshDepth > 0 Then
                _deferRefreshDepth -= 1

                ' Only the outermost scope raises the pending Changed; inner scopes just decrement
                ' the count.
                If _deferRefreshDepth <= 0 AndAlso _pendingChanged Then
                    _pendingChanged = False
                    RaiseEvent Changed(Me, EventArgs.Empty)
                End If
            End If

        End Sub

        Private NotInheritable Class DRAVOLIODataViewRefreshScope
            Implements IDisposable

            Private _owner As DRAVOLIODataView

            Friend Sub New(owner As DRAVOLIODataView)
                _owner = owner
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                Dim currentOwner As DRAVOLIODataView = _owner

                ' Clearing _owner makes a second Dispose a no-op, so one scope never decrements
                ' the depth twice.
                If currentOwner IsNot Nothing Then
                    _owner = Nothing
                    currentOwner.CompleteDeferredRefresh()
                End If
            End Sub

        End Class

        ''' <summary>
        ''' Compares by identity and hashes with RuntimeHelpers.GetHashCode, so any Equals or
        ''' GetHashCode overrides on rows or columns have no effect on membership.
        ''' </summary>
        Private NotInheritable Class ReferenceEqualityComparer(Of T As Class)
            Implements IEqualityComparer(Of T)

            Friend Shared ReadOnly Instance As New ReferenceEqualityComparer(Of T)

            Private Sub New()
            End Sub

            Public Overloads Function Equals(left As T, right As T) As Boolean Implements IEqualityComparer(Of T).Equals
                Return Object.ReferenceEquals(left, right)
            End Function

            Public Overloads Function GetHashCode(value As T) As Integer Implements IEqualityComparer(Of T).GetHashCode
                ' Nothing hashes to 0.
                If value Is Nothing Then Return 0

                Return RuntimeHelpers.GetHashCode(value)
            End Function

        End Class

    End Class

End Namespace
