' Represents a selection of item indexes as an immutable value. Every operation returns a new
' state, or this same instance when the request is ignored. The private constructor is the single
' place where indexes are normalized: it drops negatives, removes duplicates and sorts ascending,
' so SelectedIndexes is always a sorted set. Mode governs each operation: None ignores all
' changes, SingleItem keeps at most one index, and other modes allow many. The anchor records the
' index an operation was keyed on and is stored without validation.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace ZenleNor.Virtualization
    Friend NotInheritable Class DRAVOLIOVirtualizationSelectionState
        Private ReadOnly _selectedIndexes As ReadOnlyCollection(Of Integer)
        Private ReadOnly _Mode As DRAVOLIOVirtualizationSelectionMode
        Private ReadOnly _AnchorIndex As Integer?

        Private Sub New(mode As DRAVOLIOVirtualizationSelectionMode, selectedIndexes As IEnumerable(Of Integer), anchorIndex As Integer?)
            _Mode = mode
            Dim normalizedSource = If(selectedIndexes, Enumerable.Empty(Of Integer)())
            ' For example, {5, -1, 2, 5} becomes {2, 5}.
            _selectedIndexes = New ReadOnlyCollection(Of Integer)(normalizedSource.
                Where(Function(index) index >= 0).
                Distinct().
                OrderBy(Function(index) index).
                ToArray())
            _AnchorIndex = anchorIndex
        End Sub

        Friend ReadOnly Property Mode As DRAVOLIOVirtualizationSelectionMode
            Get
                Return _Mode
            End Get
        End Property

        Friend ReadOnly Property SelectedIndexes As IReadOnlyList(Of Integer)
            Get
                Return _selectedIndexes
            End Get
        End Property

        Friend ReadOnly Property AnchorIndex As Integer?
            Get
                Return _AnchorIndex
            End Get
        End Property

        Friend ReadOnly Property SelectedCount As Integer
            Get
                Return _selectedIndexes.Count
            End Get
        End Property

        ''' <summary>
        ''' The mode defaults to Multiple, with no anchor.
        ''' </summary>
        Friend Shared Function Empty(Optional mode As DRAVOLIOVirtualizationSelectionMode = DRAVOLIOVirtualizationSelectionMode.Multiple) As DRAVOLIOVirtualizationSelectionState
            Return New DRAVOLIOVirtualizationSelectionState(mode, Array.Empty(Of Integer)(), Nothing)
        End Function

        Friend Function SelectSingle(index As Integer) As DRAVOLIOVirtualizationSelectionState
            ' An ignored request returns this instance unchanged rather than a copy.
            If Mode = DRAVOLIOVirtualizationSelectionMode.None OrElse index < 0 Then
                Return Me
            End If

            Return New DRAVOLIOVirtualizationSelectionState(Mode, {index}, index)
        End Function

        Friend Function Toggle(index As Integer) As DRAVOLIOVirtualizationSelectionState
            If Mode = DRAVOLIOVirtualizationSelectionMode.None OrElse index < 0 Then
                Return Me
            End If

            If Mode = DRAVOLIOVirtualizationSelectionMode.SingleItem Then
                ' In SingleItem mode, toggling the selected index clears both the selection and
                ' the anchor, and toggling any other index replaces the selection.
                Return If(Contains(index), Empty(Mode), SelectSingle(index))
            End If

            Dim selected = New HashSet(Of Integer)(_selectedIndexes)
            ' Add fails when the index is already present, so the index is removed instead. For
            ' example, {2, 5} toggled at 5 gives {2}, and the anchor still moves to 5.
            If Not selected.Add(index) Then selected.Remove(index)
            Return New DRAVOLIOVirtualizationSelectionState(Mode, selected, index)
        End Function

        Friend Function SelectRange(firstIndex As Integer, lastIndex As Integer) As DRAVOLIOVirtualizationSelectionState
            ' The request is ignored only when both ends are negative. A single negative end is
            ' clamped to 0, so (-2, 4) selects 0 through 4.
            If Mode = DRAVOLIOVirtualizationSelectionMode.None OrElse (firstIndex < 0 AndAlso lastIndex < 0) Then
                Return Me
            End If

            ' The ends may come in either order: (7, 3) selects 3 through 7 and sets the anchor to
            ' 3.
            Dim normalizedFirst = Math.Max(0, Math.Min(firstIndex, lastIndex))
            Dim normalizedLast = Math.Max(0, Math.Max(firstIndex, lastIndex))
            If Mode = DRAVOLIOVirtualizationSelectionMode.SingleItem Then
                ' SingleItem mode keeps only the larger end.
                Return SelectSingle(normalizedLast)
            End If

            Dim items As New List(Of Integer)()
            ' Every index in the span is added to the list, so work and memory grow with the width
            ' of the range.
            For index = normalizedFirst To normalizedLast
                items.Add(index)
            Next
            Return New DRAVOLIOVirtualizationSelectionState(Mode, items, normalizedFirst)
        End Function

        Friend Function Contains(index As Integer) As Boolean
            ' This is a linear scan of the sorted list.
            Return _selectedIndexes.Contains(index)
        End Function
    End Class
End Namespace
