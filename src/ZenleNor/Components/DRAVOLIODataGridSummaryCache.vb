' Caches one computed summary row for a data grid and decides when it may be reused. Cells hold
' fixed per-column values, and a row holds a copied read-only list of cells plus a visible row
' count. A snapshot stamps a row with the projection and summary revisions it was built for and a
' ready flag. The cache keeps one snapshot and a dirty flag: Invalidate marks it dirty,
' PrepareSnapshot recomputes through DRAVOLIODataGridSummaryCalculator.Calculate when the snapshot
' is dirty or stamped with other revisions, and ReadSnapshot only returns a stored snapshot whose
' stamps match, never computing. Hits, misses and invalidations are reported to
' DRAVOLIOPerformanceSystem under the data grid summary kind.
Imports ZenleNor.Performance

Namespace ZenleNor.Components
    ''' <summary>
    ''' Fixed once built: a null text is stored as an empty string, and the key passes through
    ''' DRAVOLIODataGridColumn.NormalizeKey, so ColumnKey returns the normalized form rather than
    ''' what the caller passed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridSummaryCell
        Private _ColumnIndex As Integer
        Private _ColumnKey As String
        Private _Text As String
        Private _IsPrimary As Boolean
        Private _IsNumericSummary As Boolean

        Friend Sub New(columnIndex As Integer, columnKey As String, text As String, isPrimary As Boolean, isNumericSummary As Boolean)
            Me._ColumnIndex = columnIndex
            Me._ColumnKey = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
            Me._Text = If(text, String.Empty)
            Me._IsPrimary = isPrimary
            Me._IsNumericSummary = isNumericSummary
        End Sub

        Friend ReadOnly Property ColumnIndex As Integer
            Get
                Return Me._ColumnIndex
            End Get
        End Property

        Friend ReadOnly Property ColumnKey As String
            Get
                Return Me._ColumnKey
            End Get
        End Property

        Friend ReadOnly Property Text As String
            Get
                Return Me._Text
            End Get
        End Property

        Friend ReadOnly Property IsPrimary As Boolean
            Get
                Return Me._IsPrimary
            End Get
        End Property

        Friend ReadOnly Property IsNumericSummary As Boolean
            Get
                Return Me._IsNumericSummary
            End Get
        End Property

        ''' <summary>
        ''' Whitespace-only text counts as no text, so a cell holding " " does not make its row
        ''' report HasContent.
        ''' </summary>
        Friend ReadOnly Property HasText As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Me.Text)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The constructor copies the given cells into a new list behind a read-only wrapper, so later
    ''' changes to the caller's list do not reach the row. A null list gives an empty row, and a
    ''' negative visible row count is stored as 0.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridSummaryRow
        Private ReadOnly _cells As IReadOnlyList(Of DRAVOLIODataGridSummaryCell)
        Private _VisibleRowCount As Integer

        Friend Shared ReadOnly Empty As New DRAVOLIODataGridSummaryRow(Array.Empty(Of DRAVOLIODataGridSummaryCell)(), 0)

        Friend Sub New(cells As IReadOnlyList(Of DRAVOLIODataGridSummaryCell), visibleRowCount As Integer)
            Me._cells = New ObjectModel.ReadOnlyCollection(Of DRAVOLIODataGridSummaryCell)(New List(Of DRAVOLIODataGridSummaryCell)(If(cells, Array.Empty(Of DRAVOLIODataGridSummaryCell)())))
            Me._VisibleRowCount = Math.Max(0, visibleRowCount)
        End Sub

        Friend ReadOnly Property Cells As IReadOnlyList(Of DRAVOLIODataGridSummaryCell)
            Get
                Return Me._cells
            End Get
        End Property

        Friend ReadOnly Property VisibleRowCount As Integer
            Get
                Return Me._VisibleRowCount
            End Get
        End Property

        ''' <summary>
        ''' Returns True as soon as one non-null cell has non-whitespace text; an empty list or
        ''' all-blank cells give False.
        ''' </summary>
        Friend ReadOnly Property HasContent As Boolean
            Get
                For Each cell As DRAVOLIODataGridSummaryCell In Me._cells
                    If cell IsNot Nothing AndAlso cell.HasText Then Return True
                Next

                Return False
            End Get
        End Property

        ''' <summary>
        ''' Looks up by position in Cells, not by each cell's ColumnIndex, so the two agree only
        ''' when cells are listed in column order. Out-of-range positions give Nothing instead of
        ''' throwing.
        ''' </summary>
        Friend Function GetCell(columnIndex As Integer) As DRAVOLIODataGridSummaryCell
            If columnIndex < 0 OrElse columnIndex >= Me._cells.Count Then Return Nothing
            Return Me._cells(columnIndex)
        End Function
    End Class

    ''' <summary>
    ''' A null row becomes DRAVOLIODataGridSummaryRow.Empty, and negative revisions are clamped to 0
    ''' on construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridSummarySnapshot
        Private ReadOnly _row As DRAVOLIODataGridSummaryRow
        Private _ProjectionRevision As Long
        Private _SummaryRevision As Long
        Private _IsReady As Boolean

        ''' <summary>
        ''' Built with isReady False, so Matches is False for it whatever revisions are asked.
        ''' </summary>
        Friend Shared ReadOnly Empty As New DRAVOLIODataGridSummarySnapshot(DRAVOLIODataGridSummaryRow.Empty, 0L, 0L, False)

        Friend Sub New(row As DRAVOLIODataGridSummaryRow, projectionRevision As Long, summaryRevision As Long, isReady As Boolean)
            Me._row = If(row, DRAVOLIODataGridSummaryRow.Empty)
            Me._ProjectionRevision = Math.Max(0L, projectionRevision)
            Me._SummaryRevision = Math.Max(0L, summaryRevision)
            Me._IsReady = isReady
        End Sub

        Friend ReadOnly Property Row As DRAVOLIODataGridSummaryRow
            Get
                Return Me._row
            End Get
        End Property

        Friend ReadOnly Property ProjectionRevision As Long
            Get
                Return Me._ProjectionRevision
            End Get
        End Property

        Friend ReadOnly Property SummaryRevision As Long
            Get
                Return Me._SummaryRevision
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Me._IsReady
            End Get
        End Property

        Friend ReadOnly Property HasContent As Boolean
            Get
                Return Me._row IsNot Nothing AndAlso Me._row.HasContent
            End Get
        End Property

        ''' <summary>
        ''' Clamps the requested revisions the same way the constructor does, so asking for (-1, 5)
        ''' matches a snapshot stored with (0, 5).
        ''' </summary>
        Friend Function Matches(projectionRevision As Long, summaryRevision As Long) As Boolean
            Return Me.IsReady AndAlso Me.ProjectionRevision = Math.Max(0L, projectionRevision) AndAlso Me.SummaryRevision = Math.Max(0L, summaryRevision)
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIODataGridSummaryCache
        Private _snapshot As DRAVOLIODataGridSummarySnapshot
        Private _isDirty As Boolean

        Public Sub New()
            Me._snapshot = DRAVOLIODataGridSummarySnapshot.Empty
            Me._isDirty = True
        End Sub

        Friend ReadOnly Property IsDirty As Boolean
            Get
                Return Me._isDirty
            End Get
        End Property

        ''' <summary>
        ''' Only raises the dirty flag and keeps the stored snapshot. ReadSnapshot will not return
        ''' that snapshot, and the next PrepareSnapshot recomputes even if the revisions are
        ''' unchanged.
        ''' </summary>
        Friend Sub Invalidate()
            Me._isDirty = True
            DRAVOLIOPerformanceSystem.RecordCacheInvalidated(DRAVOLIOPerformanceCacheKind.DataGridSummary)
        End Sub

        ''' <summary>
        ''' Each failing check returns the empty snapshot and records a miss but leaves the stored
        ''' snapshot in place. For example, after PrepareSnapshot(view, 3, 7), ReadSnapshot(3, 7) is
        ''' a hit, while ReadSnapshot(4, 7) misses until PrepareSnapshot runs with (4, 7).
        ''' </summary>
        Friend Function ReadSnapshot(projectionRevision As Long, summaryRevision As Long) As DRAVOLIODataGridSummarySnapshot
            If Me._snapshot Is Nothing Then
                DRAVOLIOPerformanceSystem.RecordCacheMiss(DRAVOLIOPerformanceCacheKind.DataGridSummary)
                Return DRAVOLIODataGridSummarySnapshot.Empty
            End If

            If Me._isDirty Then
                DRAVOLIOPerformanceSystem.RecordCacheMiss(DRAVOLIOPerformanceCacheKind.DataGridSummary)
                Return DRAVOLIODataGridSummarySnapshot.Empty
            End If

            If Not Me._snapshot.Matches(projectionRevision, summaryRevision) Then
                DRAVOLIOPerformanceSystem.RecordCacheMiss(DRAVOLIOPerformanceCacheKind.DataGridSummary)
                Return DRAVOLIODataGridSummarySnapshot.Empty
            End If

            DRAVOLIOPerformanceSystem.RecordCacheHit(DRAVOLIOPerformanceCacheKind.DataGridSummary)
            Return Me._snapshot
        End Function

        Friend Function PrepareSnapshot(view As DRAVOLIODataView, projectionRevision As Long, summaryRevision As Long) As DRAVOLIODataGridSummarySnapshot
            ' A null view stores the not-ready empty snapshot and clears dirty without recording
            ' anything; because that snapshot never matches, later ReadSnapshot calls still miss.
            If view Is Nothing Then
                Me._snapshot = DRAVOLIODataGridSummarySnapshot.Empty
                Me._isDirty = False
                Return Me._snapshot
            End If

            If Not Me._isDirty AndAlso Me._snapshot IsNot Nothing AndAlso Me._snapshot.Matches(projectionRevision, summaryRevision) Then
                DRAVOLIOPerformanceSystem.RecordCacheHit(DRAVOLIOPerformanceCacheKind.DataGridSummary)
                Return Me._snapshot
            End If

            DRAVOLIOPerformanceSystem.RecordCacheMiss(DRAVOLIOPerformanceCacheKind.DataGridSummary)
            ' The result is stored as ready with the caller's revisions and dirty is cleared, so a
            ' ReadSnapshot with the same revisions now hits.
            Dim summaryRow As DRAVOLIODataGridSummaryRow = DRAVOLIODataGridSummaryCalculator.Calculate(view)
            Me._snapshot = New DRAVOLIODataGridSummarySnapshot(summaryRow, projectionRevision, summaryRevision, True)
            Me._isDirty = False
            Return Me._snapshot
        End Function
    End Class
End Namespace
