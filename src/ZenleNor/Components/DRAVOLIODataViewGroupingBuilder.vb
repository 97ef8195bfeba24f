' Groups a view's row indexes by the display text of one column and records each run of equal text
' as a bucket. ApplyGrouping sorts the caller's sourceIndexes list in place by trimmed,
' case-insensitive group text, using original position as the tie-breaker. It then walks the
' sorted list once and closes a bucket each time the text changes. Each bucket keeps the
' normalized column key, the value text, its first and last position in the sorted list and its
' row count. The snapshot holds these in a read-only list with the total row count, and blank or
' unresolvable cells group under "(Blank)".
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic

Namespace ZenleNor.Components
''' <summary>
''' Immutable; the constructor clamps its inputs so FirstVisibleRowIndex is at least 0,
''' LastVisibleRowIndex is never below it, and RowCount is never negative.
''' </summary>
Friend NotInheritable Class DRAVOLIODataViewGroupBucket

    Private _ColumnKey As String
    Private _ValueText As String
    Private _FirstVisibleRowIndex As Integer
    Private _LastVisibleRowIndex As Integer
    Private _RowCount As Integer

    Friend Sub New(
        ByVal columnKey As String,
        ByVal valueText As String,
        ByVal firstVisibleRowIndex As Integer,
        ByVal lastVisibleRowIndex As Integer,
        ByVal rowCount As Integer)

        _ColumnKey = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
        _ValueText = NormalizeValueText(valueText)
        _FirstVisibleRowIndex = Math.Max(0, firstVisibleRowIndex)
        ' Compares against the already clamped first index, so first 2 and last 1 become 2 and 2.
        _LastVisibleRowIndex = Math.Max(Me.FirstVisibleRowIndex, lastVisibleRowIndex)
        _RowCount = Math.Max(0, rowCount)
    End Sub

    Friend ReadOnly Property ColumnKey As String
        Get
            Return Me._ColumnKey
        End Get
    End Property

    Friend ReadOnly Property ValueText As String
        Get
            Return Me._ValueText
        End Get
    End Property

    Friend ReadOnly Property FirstVisibleRowIndex As Integer
        Get
            Return Me._FirstVisibleRowIndex
        End Get
    End Property

    Friend ReadOnly Property LastVisibleRowIndex As Integer
        Get
            Return Me._LastVisibleRowIndex
        End Get
    End Property

    Friend ReadOnly Property RowCount As Integer
        Get
            Return Me._RowCount
        End Get
    End Property

    Friend ReadOnly Property HeaderText As String
        Get
            ' Example: ValueText "Open" with RowCount 12 gives "Open  (12)", with two spaces
            ' before the count.
            Return ValueText & "  (" & RowCount.ToString(System.Globalization.CultureInfo.CurrentCulture) & ")"
        End Get
    End Property

    ''' <summary>
    ''' Empty or whitespace-only text becomes "(Blank)", the same label ResolveGroupText gives blank
    ''' cells.
    ''' </summary>
    Private Shared Function NormalizeValueText(ByVal value As String) As String
        Dim normalized = If(value, String.Empty).Trim()
        If normalized.Length = 0 Then
            Return "(Blank)"
        End If

        Return normalized
    End Function

End Class

''' <summary>
''' Result of one grouping pass; Empty is the shared no-grouping instance, and IsActive needs both a
''' group column key and at least one bucket.
''' </summary>
Friend NotInheritable Class DRAVOLIODataViewGroupingSnapshot

    Private ReadOnly _buckets As IReadOnlyList(Of DRAVOLIODataViewGroupBucket)

    Friend Shared ReadOnly Empty As New DRAVOLIODataViewGroupingSnapshot(
        String.Empty,
        Array.Empty(Of DRAVOLIODataViewGroupBucket)(),
        0)

    Friend Sub New(
        ByVal groupColumnKey As String,
        ByVal buckets As IEnumerable(Of DRAVOLIODataViewGroupBucket),
        ByVal totalRowCount As Integer)

        Dim normalizedKey = If(groupColumnKey, String.Empty).Trim()
        _GroupColumnKey = If(normalizedKey.Length = 0, String.Empty, DRAVOLIODataGridColumn.NormalizeKey(normalizedKey))
        ' Copies the buckets into a new list before wrapping it, so later changes to the caller's
        ' sequence do not reach the snapshot; a null sequence gives an empty list.
        _buckets = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIODataViewGroupBucket)(
            New List(Of DRAVOLIODataViewGroupBucket)(If(buckets, Array.Empty(Of DRAVOLIODataViewGroupBucket)())))
        Me._TotalRowCount = Math.Max(0, totalRowCount)
    End Sub

    Friend ReadOnly Property GroupColumnKey As String

    Friend ReadOnly Property Buckets As IReadOnlyList(Of DRAVOLIODataViewGroupBucket)
        Get
            Return _buckets
        End Get
    End Property

    Friend ReadOnly Property GroupCount As Integer
        Get
            Return _buckets.Count
        End Get
    End Property

    Friend ReadOnly Property TotalRowCount As Integer

    Friend ReadOnly Property IsActive As Boolean
        Get
            Return GroupColumnKey.Length > 0 AndAlso GroupCount > 0
        End Get
    End Property

End Class

Friend NotInheritable Class DRAVOLIODataViewGroupingBuilder

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reorders sourceIndexes in place, and bucket positions refer to positions in the reordered
    ''' list, so they line up only when rows are shown in that order.
    ''' </summary>
    Friend Shared Function ApplyGrouping(
        ByVal rows As IReadOnlyList(Of DRAVOLIODataGridRow),
        ByVal columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
        ByVal sourceIndexes As List(Of Integer),
        ByVal groupColumnKey As String) As DRAVOLIODataViewGroupingSnapshot

        ' Null inputs, an empty index list or an unknown group column return Empty and leave
        ' sourceIndexes unsorted.
        If rows Is Nothing OrElse columns Is Nothing OrElse sourceIndexes Is Nothing OrElse sourceIndexes.Count = 0 Then
            Return DRAVOLIODataViewGroupingSnapshot.Empty
        End If

        Dim groupColumn = ResolveColumn(columns, groupColumnKey)
        If groupColumn Is Nothing Then
            Return DRAVOLIODataViewGroupingSnapshot.Empty
        End If

        ' Records each index's position before sorting, for use as a tie-breaker because List.Sort
        ' is not stable; for a duplicated index, only its first position is kept.
        Dim originalPositions As New Dictionary(Of Integer, Integer)()
        For position As Integer = 0 To sourceIndexes.Count - 1
            Dim sourceIndex = sourceIndexes(position)
            If Not originalPositions.ContainsKey(sourceIndex) Then
                originalPositions.Add(sourceIndex, position)
            End If
        Next

        sourceIndexes.Sort(Function(left, right)
                               Dim leftText = ResolveGroupText(rows, groupColumn, left)
                               Dim rightText = ResolveGroupText(rows, groupColumn, right)
                               ' Example: texts "b", "A" and "a" at positions 0, 1 and 2 sort to
                               ' "A", "a", "b", and the equal "A" and "a" keep their original
                               ' order.
                               Dim compareResult = StringComparer.CurrentCultureIgnoreCase.Compare(leftText, rightText)
                               If compareResult <> 0 Then
                                   Return compareResult
                               End If

                               Dim leftPosition As Integer = 0
                               Dim rightPosition As Integer = 0
                               If originalPositions.TryGetValue(left, leftPosition) AndAlso
                                  originalPositions.TryGetValue(right, rightPosition) Then
                                   Return leftPosition.CompareTo(rightPosition)
                               End If

                               Return left.CompareTo(right)
                           End Function)

        Dim buckets As New List(Of DRAVOLIODataViewGroupBucket)()
        Dim currentValue As String = String.Empty
        Dim currentFirstVisibleRowIndex As Integer = -1
        Dim currentRowCount As Integer = 0

        For visiblePosition As Integer = 0 To sourceIndexes.Count - 1
            Dim sourceIndex = sourceIndexes(visiblePosition)
            Dim valueText = ResolveGroupText(rows, groupColumn, sourceIndex)

            ' The first entry of the sorted list opens the first bucket.
            If currentFirstVisibleRowIndex < 0 Then
                currentValue = valueText
                currentFirstVisibleRowIndex = visiblePosition
                currentRowCount = 1
                Continue For
            End If

            ' Uses the same case-insensitive test as the sort, so "Open" and "open" share one
            ' bucket, labelled by the first text seen.
            If String.Equals(currentValue, valueText, StringComparison.CurrentCultureIgnoreCase) Then
                currentRowCount += 1
                Continue For
            End If

            ' A change of text closes the current bucket at the previous position; texts A, A, B
            ' give bucket A over positions 0 to 1 with 2 rows, and B starts at 2.
            buckets.Add(New DRAVOLIODataViewGroupBucket(
                groupColumn.Key,
                currentValue,
                currentFirstVisibleRowIndex,
                visiblePosition - 1,
                currentRowCount))

            currentValue = valueText
            currentFirstVisibleRowIndex = visiblePosition
            currentRowCount = 1
        Next

        ' Closes the last open bucket at the final position of the list.
        If currentFirstVisibleRowIndex >= 0 Then
            buckets.Add(New DRAVOLIODataViewGroupBucket(
                groupColumn.Key,
                currentValue,
                currentFirstVisibleRowIndex,
                sourceIndexes.Count - 1,
                currentRowCount))
        End If

        ' TotalRowCount counts list entries, duplicate indexes included.
        Return New DRAVOLIODataViewGroupingSnapshot(groupColumn.Key, buckets, sourceIndexes.Count)
    End Function

    Private Shared Function ResolveColumn(
        ByVal columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
        ByVal columnKey As String) As DRAVOLIODataGridColumn

        ' Keys are normalized and then matched ignoring case, and the first matching column wins;
        ' an empty normalized key finds nothing.
        Dim normalizedKey = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
        If normalizedKey.Length = 0 Then
            Return Nothing
        End If

        For Each column In columns
            If column Is Nothing Then
                Continue For
            End If

            If String.Equals(column.Key, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                Return column
            End If
        Next

        Return Nothing
    End Function

    Private Shared Function ResolveGroupText(
        ByVal rows As IReadOnlyList(Of DRAVOLIODataGridRow),
        ByVal column As DRAVOLIODataGridColumn,
        ByVal sourceIndex As Integer) As String

        ' Out-of-range indexes, null rows and blank text all map to "(Blank)", so they sort and
        ' group together with empty cells.
        If rows Is Nothing OrElse column Is Nothing OrElse sourceIndex < 0 OrElse sourceIndex >= rows.Count Then
            Return "(Blank)"
        End If

        Dim row = rows(sourceIndex)
        If row Is Nothing Then
            Return "(Blank)"
        End If

        Dim text = If(row.GetText(column), String.Empty).Trim()
        If text.Length = 0 Then
            Return "(Blank)"
        End If

        Return text
    End Function

End Class
End Namespace
