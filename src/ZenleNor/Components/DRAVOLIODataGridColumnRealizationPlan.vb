' Lists which physical column indexes were prepared for the current slot window, along with the
' first and last scrollable indexes and the overscan used. The constructor drops negative indexes
' and repeats of the index just kept, and ContainsColumn scans the list on the assumption that it
' ascends.
Imports System.Collections.ObjectModel

Namespace ZenleNor.Components
''' <summary>
''' Beschreibt die physischen Spaltenindizes, die im aktuellen Slot-Fenster aufbereitet wurden.
''' </summary>
Friend NotInheritable Class DRAVOLIODataGridColumnRealizationPlan

    Private ReadOnly _realizedColumnIndexes As IReadOnlyList(Of Integer)

    Private Shared ReadOnly EmptyIndexes As IReadOnlyList(Of Integer) =
        New ReadOnlyCollection(Of Integer)(New List(Of Integer))

    ''' <summary>
    ''' Shared plan with no columns, -1 for both scrollable indexes and zero overscan, used as the
    ''' fallback when a layout gets no plan.
    ''' </summary>
    Friend Shared ReadOnly Empty As New DRAVOLIODataGridColumnRealizationPlan(EmptyIndexes, -1, -1, 0.0F)

    Friend Sub New(realizedColumnIndexes As IEnumerable(Of Integer),
                   firstScrollableColumnIndex As Integer,
                   lastScrollableColumnIndex As Integer,
                   overscanPx As Single)
        Dim normalizedIndexes As New List(Of Integer)()
        Dim previousIndex As Integer

        If realizedColumnIndexes IsNot Nothing Then
            previousIndex = -1
            For Each rawIndex As Integer In realizedColumnIndexes
                ' Removes only adjacent duplicates: 2, 2, 3 becomes 2, 3, but 2, 3, 2 stays as
                ' given.
                If rawIndex < 0 OrElse rawIndex = previousIndex Then
                    Continue For
                End If

                normalizedIndexes.Add(rawIndex)
                previousIndex = rawIndex
            Next
        End If

        _realizedColumnIndexes = New ReadOnlyCollection(Of Integer)(normalizedIndexes)
        Me.FirstScrollableColumnIndex = firstScrollableColumnIndex
        Me.LastScrollableColumnIndex = lastScrollableColumnIndex
        Me.OverscanPx = Math.Max(0.0F, overscanPx)
    End Sub

    Friend ReadOnly Property RealizedColumnIndexes As IReadOnlyList(Of Integer)
        Get
            Return _realizedColumnIndexes
        End Get
    End Property

    Friend ReadOnly Property FirstScrollableColumnIndex As Integer
    Friend ReadOnly Property LastScrollableColumnIndex As Integer
    Friend ReadOnly Property OverscanPx As Single

    Friend ReadOnly Property Count As Integer
        Get
            Return _realizedColumnIndexes.Count
        End Get
    End Property

    Friend ReadOnly Property IsEmpty As Boolean
        Get
            Return _realizedColumnIndexes.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' Callers are expected to supply ascending indexes: the scan stops at the first index larger
    ''' than columnIndex, so for 1, 4, 7 a query for 5 ends at 7 with False.
    ''' </summary>
    Friend Function ContainsColumn(columnIndex As Integer) As Boolean
        If columnIndex < 0 Then
            Return False
        End If

        For Each rawIndex As Integer In _realizedColumnIndexes
            If rawIndex = columnIndex Then
                Return True
            End If
            If rawIndex > columnIndex Then
                Return False
            End If
        Next

        Return False
    End Function

End Class
End Namespace
