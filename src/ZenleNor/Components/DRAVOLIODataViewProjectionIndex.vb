' Indexes data grid rows by object identity so that a row can be turned back into its position in
' the source list and in the visible ordering without scanning. Rebuild fills both maps from the
' source rows and a list of source indexes in visible order, replacing anything from an earlier
' call. The two lookups then read those maps and answer -1 for any row not present.
Imports System.Runtime.CompilerServices

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIODataViewProjectionIndex
        ''' <summary>
        ''' Keyed by reference through the nested comparer, so two distinct row objects that would
        ''' be equal under their own Equals still get separate entries.
        ''' </summary>
        Private ReadOnly _sourceIndexByRow As New Dictionary(Of DRAVOLIODataGridRow, Integer)(ReferenceEqualityComparer.Instance)
        Private ReadOnly _visibleIndexByRow As New Dictionary(Of DRAVOLIODataGridRow, Integer)(ReferenceEqualityComparer.Instance)
        Friend Sub New()
        End Sub

        Friend Sub Clear()
            Me._sourceIndexByRow.Clear()
            Me._visibleIndexByRow.Clear()
        End Sub

        ''' <summary>
        ''' Null rows are skipped, and a row reference listed twice keeps its last index. The
        ''' visible index is the position within visibleRowIndexes, so out-of-range or null entries
        ''' are skipped but still use up a position: rows [A, B, C] with visible [2, 9, 0] map C to
        ''' 0 and A to 2, and B then gets -1.
        ''' </summary>
        Friend Sub Rebuild(rows As IReadOnlyList(Of DRAVOLIODataGridRow), visibleRowIndexes As IReadOnlyList(Of Integer))
            Me.Clear()
            If rows Is Nothing Then Return

            For i As Integer = 0 To rows.Count - 1
                Dim row As DRAVOLIODataGridRow = rows(i)
                If row Is Nothing Then Continue For
                Me._sourceIndexByRow(row) = i
            Next

            If visibleRowIndexes Is Nothing Then Return

            For visibleIndex As Integer = 0 To visibleRowIndexes.Count - 1
                Dim sourceIndex As Integer = visibleRowIndexes(visibleIndex)
                If sourceIndex < 0 OrElse sourceIndex >= rows.Count Then Continue For
                Dim row As DRAVOLIODataGridRow = rows(sourceIndex)
                If row Is Nothing Then Continue For
                Me._visibleIndexByRow(row) = visibleIndex
            Next
        End Sub

        Friend Function GetVisibleIndex(row As DRAVOLIODataGridRow) As Integer
            If row Is Nothing Then Return -1
            Dim index As Integer = -1
            If Me._visibleIndexByRow.TryGetValue(row, index) Then Return index
            Return -1
        End Function

        Friend Function GetSourceIndex(row As DRAVOLIODataGridRow) As Integer
            If row Is Nothing Then Return -1
            Dim index As Integer = -1
            If Me._sourceIndexByRow.TryGetValue(row, index) Then Return index
            Return -1
        End Function

        ''' <summary>
        ''' Counts distinct mapped rows, which can be fewer than the input lengths when nulls,
        ''' duplicates or bad indexes were dropped.
        ''' </summary>
        Friend ReadOnly Property SourceIndexCount As Integer
            Get
                Return Me._sourceIndexByRow.Count
            End Get
        End Property

        Friend ReadOnly Property VisibleIndexCount As Integer
            Get
                Return Me._visibleIndexByRow.Count
            End Get
        End Property

        Private NotInheritable Class ReferenceEqualityComparer
            Implements IEqualityComparer(Of DRAVOLIODataGridRow)

            Friend Shared ReadOnly Instance As New ReferenceEqualityComparer()
            Private Sub New()
            End Sub

            Public Function Equals(left As DRAVOLIODataGridRow, right As DRAVOLIODataGridRow) As Boolean Implements IEqualityComparer(Of DRAVOLIODataGridRow).Equals
                Return ReferenceEquals(left, right)
            End Function

            ''' <summary>
            ''' RuntimeHelpers.GetHashCode gives the identity hash and ignores any GetHashCode
            ''' override on the row type, which keeps it consistent with the ReferenceEquals check.
            ''' </summary>
            Public Function GetHashCode(value As DRAVOLIODataGridRow) As Integer Implements IEqualityComparer(Of DRAVOLIODataGridRow).GetHashCode
                If value Is Nothing Then Return 0
                Return RuntimeHelpers.GetHashCode(value)
            End Function
        End Class
    End Class
End Namespace
