' Tracks a multi-selection of item indices: the set of selected indices, a primary index (the most
' recent target) and an anchor index that stays fixed as one end of range selections, with -1
' meaning none. Each changing method takes the current item count and an isEnabled predicate,
' clamps the requested index into range, skips disabled indices, and returns True only if the
' state actually changed. NormalizeAfterItemsChanged drops indices that fall outside a new count
' and repairs primary and anchor so that they point into the set or are -1.
Option Strict On
Option Explicit On
Option Infer Off

Namespace JalriRex.Components

    Friend NotInheritable Class DRAVOLIOListViewSelectionState
        ''' <summary>
        ''' The set keeps no order, so a replacement primary is chosen as the highest remaining
        ''' index.
        ''' </summary>
        Private ReadOnly _selected As New HashSet(Of Integer)()
        Private _primaryIndex As Integer = -1
        Private _anchorIndex As Integer = -1

        Public ReadOnly Property PrimaryIndex As Integer
            Get
                Return _primaryIndex
            End Get
        End Property

        Public ReadOnly Property AnchorIndex As Integer
            Get
                Return _anchorIndex
            End Get
        End Property

        ''' <summary>
        ''' This returns the live set itself, so it reflects later changes.
        ''' </summary>
        Public ReadOnly Property SelectedIndices As IReadOnlyCollection(Of Integer)
            Get
                Return _selected
            End Get
        End Property

        Public Function IsSelected(index As Integer) As Boolean
            Return _selected.Contains(index)
        End Function

        Public Function Clear() As Boolean
            ' An already empty state reports False, so calling Clear again reports no change.
            If _selected.Count = 0 AndAlso _primaryIndex = -1 AndAlso _anchorIndex = -1 Then Return False

            _selected.Clear()
            _primaryIndex = -1
            _anchorIndex = -1
            Return True
        End Function

        Public Function SetSingle(
            index As Integer,
            itemCount As Integer,
            isEnabled As Func(Of Integer, Boolean)
        ) As Boolean

            ' An index past the end is clamped to the last item, for example index 9 with 5 items
            ' gives 4, while a negative index or an empty list gives -1.
            Dim target As Integer = NormalizeIndex(index, itemCount)

            ' Targeting an invalid or disabled index clears the selection instead of leaving it as
            ' it was.
            If target < 0 OrElse Not isEnabled(target) Then
                Return Clear()
            End If

            ' Reselecting the item that is already the only selection reports no change.
            If _selected.Count = 1 AndAlso _selected.Contains(target) AndAlso
               _primaryIndex = target AndAlso _anchorIndex = target Then
                Return False
            End If

            _selected.Clear()
            _selected.Add(target)
            _primaryIndex = target
            _anchorIndex = target
            Return True
        End Function

        Public Function Toggle(
            index As Integer,
            itemCount As Integer,
            isEnabled As Func(Of Integer, Boolean)
        ) As Boolean

            Dim target As Integer = NormalizeIndex(index, itemCount)

            ' Unlike SetSingle, an invalid or disabled target leaves the selection untouched.
            If target < 0 OrElse Not isEnabled(target) Then Return False

            If _selected.Contains(target) Then
                _selected.Remove(target)

                If _selected.Count = 0 Then
                    _primaryIndex = -1
                    _anchorIndex = -1
                    Return True
                End If

                ' For example, {2,5,7} with primary 7: toggling 7 leaves {2,5} with primary 5, and
                ' the anchor also moves to 5 if it was 7.
                If _primaryIndex = target OrElse _primaryIndex < 0 OrElse Not _selected.Contains(_primaryIndex) Then
                    _primaryIndex = _selected.Max()
                End If

                If _anchorIndex = target OrElse _anchorIndex < 0 OrElse Not _selected.Contains(_anchorIndex) Then
                    _anchorIndex = _primaryIndex
                End If

                Return True
            End If

            ' A newly added index becomes both primary and anchor, so a later range selection
            ' starts from it.
            _selected.Add(target)
            _primaryIndex = target
            _anchorIndex = target
            Return True
        End Function

        Public Function SelectRange(
            toIndex As Integer,
            itemCount As Integer,
            isEnabled As Func(Of Integer, Boolean)
        ) As Boolean

            Dim toNormalized As Integer = NormalizeIndex(toIndex, itemCount)

            If toNormalized < 0 OrElse Not isEnabled(toNormalized) Then Return False

            ' Without a usable anchor this acts as a single selection, which also sets the anchor.
            If _anchorIndex < 0 OrElse _anchorIndex >= itemCount OrElse Not isEnabled(_anchorIndex) Then
                Return SetSingle(toNormalized, itemCount, isEnabled)
            End If

            ' The range covers both ends in either direction and replaces the earlier selection,
            ' and the anchor stays put. For example, anchor 3, target 1 and a disabled index 2
            ' give {1,3} with primary 1.
            Dim lo As Integer = Math.Min(_anchorIndex, toNormalized)
            Dim hi As Integer = Math.Max(_anchorIndex, toNormalized)

            Dim desired As New HashSet(Of Integer)()

            For i As Integer = lo To hi
                If isEnabled(i) Then
                    desired.Add(i)
                End If
            Next

            ' The change is measured before the set is replaced, and a moved primary alone counts
            ' as a change.
            Dim changed As Boolean = (Not _selected.SetEquals(desired)) OrElse (_primaryIndex <> toNormalized)

            _selected.Clear()

            For Each index As Integer In desired
                _selected.Add(index)
            Next

            _primaryIndex = toNormalized
            Return changed
        End Function

        Public Function SelectAllEnabled(
            itemCount As Integer,
            isEnabled As Func(Of Integer, Boolean)
        ) As Boolean

            If itemCount <= 0 Then Return Clear()

            Dim desired As New HashSet(Of Integer)()

            For i As Integer = 0 To itemCount - 1
                If isEnabled(i) Then desired.Add(i)
            Next

            If desired.Count = 0 Then Return Clear()

            ' After select-all, primary and anchor are both the highest enabled index.
            Dim primary As Integer = desired.Max()
            Dim anchor As Integer = primary

            If _selected.SetEquals(desired) AndAlso _primaryIndex = primary AndAlso _anchorIndex = anchor Then
                Return False
            End If

            _selected.Clear()

            For Each index As Integer In desired
                _selected.Add(index)
            Next

            _primaryIndex = primary
            _anchorIndex = anchor
            Return True
        End Function

        ''' <summary>
        ''' For example, if the count drops to 4 with {1,3,6} and primary 6, the set becomes {1,3}
        ''' with primary 3, and an anchor of 6 becomes 3.
        ''' </summary>
        Public Sub NormalizeAfterItemsChanged(itemCount As Integer)
            Dim filtered As New HashSet(Of Integer)()

            For Each index As Integer In _selected
                If index >= 0 AndAlso index < itemCount Then
                    filtered.Add(index)
                End If
            Next

            _selected.Clear()

            For Each index As Integer In filtered
                _selected.Add(index)
            Next

            If _primaryIndex < 0 OrElse _primaryIndex >= itemCount OrElse Not _selected.Contains(_primaryIndex) Then
                _primaryIndex = If(_selected.Count > 0, _selected.Max(), -1)
            End If

            ' The anchor falls back to the primary, which is -1 if nothing remains selected.
            If _anchorIndex < 0 OrElse _anchorIndex >= itemCount OrElse
               (_anchorIndex >= 0 AndAlso Not _selected.Contains(_anchorIndex)) Then
                _anchorIndex = _primaryIndex
            End If
        End Sub

        Private Shared Function NormalizeIndex(index As Integer, itemCount As Integer) As Integer
            If itemCount <= 0 Then Return -1
            If index < 0 Then Return -1
            If index >= itemCount Then Return itemCount - 1
            Return index
        End Function

    End Class

End Namespace
