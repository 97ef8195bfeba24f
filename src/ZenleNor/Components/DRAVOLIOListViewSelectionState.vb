' Holds a list view's selection as a set of item indices plus a primary index and an anchor index,
' and updates them for single selection, toggling, range extension, select-all and changes to the
' item list. Each mutator takes the item count and an isEnabled callback, skips disabled items,
' and returns True only when the set, primary or anchor changed. Toggle is the exception: it
' returns True for any valid enabled target. When the primary must be re-picked, it becomes the
' highest selected index, and the anchor then follows it.
Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOListViewSelectionState
    Private ReadOnly _selected As New HashSet(Of Integer)()

    Friend ReadOnly Property PrimaryIndex As Integer = -1
    Friend ReadOnly Property AnchorIndex As Integer = -1

    ''' <summary>
    ''' Returns the internal set itself through a read-only interface, so it reflects later changes
    ''' instead of being a snapshot.
    ''' </summary>
    Friend ReadOnly Property SelectedIndices As IReadOnlyCollection(Of Integer)
        Get
            Return _selected
        End Get
    End Property

    Friend Function IsSelected(index As Integer) As Boolean
        Return _selected.Contains(index)
    End Function

    Friend Function Clear() As Boolean
        If _selected.Count = 0 AndAlso PrimaryIndex = -1 AndAlso AnchorIndex = -1 Then Return False

        _selected.Clear()
        _PrimaryIndex = -1
        _AnchorIndex = -1
        Return True
    End Function

    ''' <summary>
    ''' A negative index, an empty list or a disabled target clears the whole selection. An index
    ''' past the end selects the last item, because NormalizeIndex clamps it.
    ''' </summary>
    Friend Function SetSingle(index As Integer,
                              itemCount As Integer,
                              isEnabled As Func(Of Integer, Boolean)) As Boolean
        Dim normalized = NormalizeIndex(index, itemCount)
        If normalized < 0 OrElse Not isEnabled.Invoke(normalized) Then Return Clear()
        If _selected.Count = 1 AndAlso _selected.Contains(normalized) AndAlso PrimaryIndex = normalized AndAlso AnchorIndex = normalized Then
            Return False
        End If

        _selected.Clear()
        _selected.Add(normalized)
        _PrimaryIndex = normalized
        _AnchorIndex = normalized
        Return True
    End Function

    ''' <summary>
    ''' Example: with {2,5,7} selected and 7 as primary and anchor, toggling 7 leaves {2,5} with 5
    ''' as both; the primary is re-picked before the anchor so the anchor can copy it. Toggling an
    ''' unselected index adds it and makes it primary and anchor.
    ''' </summary>
    Friend Function Toggle(index As Integer,
                           itemCount As Integer,
                           isEnabled As Func(Of Integer, Boolean)) As Boolean
        Dim normalized = NormalizeIndex(index, itemCount)
        If normalized < 0 OrElse Not isEnabled.Invoke(normalized) Then Return False

        If _selected.Contains(normalized) Then
            _selected.Remove(normalized)
            If _selected.Count = 0 Then
                _PrimaryIndex = -1
                _AnchorIndex = -1
            Else
                If PrimaryIndex = normalized OrElse PrimaryIndex < 0 OrElse Not _selected.Contains(PrimaryIndex) Then
                    _PrimaryIndex = _selected.Max()
                End If
                If AnchorIndex = normalized OrElse AnchorIndex < 0 OrElse Not _selected.Contains(AnchorIndex) Then
                    _AnchorIndex = PrimaryIndex
                End If
            End If
        Else
            _selected.Add(normalized)
            _PrimaryIndex = normalized
            _AnchorIndex = normalized
        End If

        Return True
    End Function

    ''' <summary>
    ''' Unlike SetSingle, a disabled target leaves the selection untouched and returns False.
    ''' Without a usable anchor it falls back to SetSingle, which makes the target the new anchor.
    ''' </summary>
    Friend Function SelectRange(toIndex As Integer,
                                itemCount As Integer,
                                isEnabled As Func(Of Integer, Boolean)) As Boolean
        Dim normalized = NormalizeIndex(toIndex, itemCount)
        If normalized < 0 OrElse Not isEnabled.Invoke(normalized) Then Return False
        If AnchorIndex < 0 OrElse AnchorIndex >= itemCount OrElse Not isEnabled.Invoke(AnchorIndex) Then
            Return SetSingle(normalized, itemCount, isEnabled)
        End If

        ' Example: anchor 3 and target 7 with item 5 disabled give {3,4,6,7} with primary 7 and
        ' anchor still 3; earlier selections outside the range are dropped.
        Dim low = Math.Min(AnchorIndex, normalized)
        Dim high = Math.Max(AnchorIndex, normalized)
        Dim newSelected As New HashSet(Of Integer)()
        For selectedIndex As Integer = low To high
            If isEnabled.Invoke(selectedIndex) Then newSelected.Add(selectedIndex)
        Next

        Dim changed = Not _selected.SetEquals(newSelected) OrElse PrimaryIndex <> normalized
        _selected.Clear()
        For Each selectedIndex In newSelected
            _selected.Add(selectedIndex)
        Next
        _PrimaryIndex = normalized
        Return changed
    End Function

    ''' <summary>
    ''' Primary and anchor both become the highest enabled index; no items, or no enabled items,
    ''' clears the selection.
    ''' </summary>
    Friend Function SelectAllEnabled(itemCount As Integer,
                                     isEnabled As Func(Of Integer, Boolean)) As Boolean
        If itemCount <= 0 Then Return Clear()

        Dim newSelected As New HashSet(Of Integer)()
        For selectedIndex As Integer = 0 To itemCount - 1
            If isEnabled.Invoke(selectedIndex) Then newSelected.Add(selectedIndex)
        Next
        If newSelected.Count = 0 Then Return Clear()

        Dim primary = newSelected.Max()
        Dim anchor = primary
        If _selected.SetEquals(newSelected) AndAlso PrimaryIndex = primary AndAlso AnchorIndex = anchor Then
            Return False
        End If

        _selected.Clear()
        For Each selectedIndex In newSelected
            _selected.Add(selectedIndex)
        Next
        _PrimaryIndex = primary
        _AnchorIndex = anchor
        Return True
    End Function

    ''' <summary>
    ''' Drops indices that are now out of range or disabled; a Nothing callback keeps every in-range
    ''' index. Example: shrinking from 10 to 5 items with {1,4,8}, primary 8 and anchor 1 leaves
    ''' {1,4}, primary 4 and anchor 1, and returns True.
    ''' </summary>
    Friend Function NormalizeAfterItemsChanged(itemCount As Integer,
                                               isEnabled As Func(Of Integer, Boolean)) As Boolean
        Dim oldPrimary = PrimaryIndex
        Dim oldAnchor = AnchorIndex
        ' The return value is computed against these copies, which are taken before anything is
        ' changed.
        Dim oldSelected As New HashSet(Of Integer)(_selected)
        Dim clamped As New HashSet(Of Integer)()
        For Each selectedIndex In _selected
            If selectedIndex < 0 OrElse selectedIndex >= itemCount Then Continue For
            If isEnabled Is Nothing OrElse isEnabled.Invoke(selectedIndex) Then clamped.Add(selectedIndex)
        Next

        _selected.Clear()
        For Each selectedIndex In clamped
            _selected.Add(selectedIndex)
        Next
        If PrimaryIndex < 0 OrElse PrimaryIndex >= itemCount OrElse Not _selected.Contains(PrimaryIndex) Then
            _PrimaryIndex = If(_selected.Count > 0, _selected.Max(), -1)
        End If
        If AnchorIndex < 0 OrElse AnchorIndex >= itemCount OrElse (AnchorIndex >= 0 AndAlso Not _selected.Contains(AnchorIndex)) Then
            _AnchorIndex = PrimaryIndex
        End If
        Return oldPrimary <> PrimaryIndex OrElse oldAnchor <> AnchorIndex OrElse Not oldSelected.SetEquals(_selected)
    End Function

    ''' <summary>
    ''' Example: with 5 items, 9 becomes 4 and -2 becomes -1; with 0 items every index becomes -1.
    ''' </summary>
    Private Shared Function NormalizeIndex(index As Integer, itemCount As Integer) As Integer
        If itemCount <= 0 Then Return -1
        If index < 0 Then Return -1
        If index >= itemCount Then Return itemCount - 1
        Return index
    End Function
End Class
End Namespace
