' Adds, replaces and clears the items owned by the list view. Each mutation attaches or detaches
' item ownership, bumps the item revision and requests a repaint. Clearing also resets hover,
' press, rename and scroll interaction state. It raises SelectedIndexChanged only when a selection
' was actually removed.
Imports System.Collections.Generic

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Item Management "

    ''' <summary>
    ''' Removes all items and clears hover/press/selection runtime state.
    ''' </summary>
    Public Sub ClearItems()
        ' The rename session must end before the items go, because it stores an item index.
        CancelInlineRename(False)
        DetachAllItems()

        _items.Clear()
        MarkItemCollectionChanged()

        _hoverIndex = -1
        _pressedIndex = -1
        ResetItemClickMemory()

        ' The event is held back until after the runtime state is reset and the repaint is
        ' requested.
        Dim changed As Boolean = _selection.Clear()
        If changed Then
            MarkSelectionSnapshotDirty()
        End If

        CancelScrollInteraction()
        _columnResize.CancelInteraction()
        ResetResizeCursor()
        InvalidateVisual()

        If changed Then
            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Adds an item and returns the created item model.
    ''' </summary>
    Public Function AddItem(text As String) As DRAVOLIOListViewItem
        Dim item As New DRAVOLIOListViewItem(text)

        AttachItemToThis(item)
        _items.Add(item)
        MarkItemCollectionChanged()
        InvalidateVisual()

        Return item
    End Function

    ''' <summary>
    ''' Adds an existing item.
    ''' </summary>
    Public Sub AddItem(item As DRAVOLIOListViewItem)
        If item Is Nothing Then
            Return
        End If

        AttachItemToThis(item)
        _items.Add(item)
        MarkItemCollectionChanged()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Replaces the current item collection with items and normalizes selection.
    ''' </summary>
    Public Sub SetItemsFrom(items As IEnumerable(Of DRAVOLIOListViewItem))
        ' Starts from an empty list. Null entries are skipped, and the selection is normalized
        ' against the new items, with a second SelectedIndexChanged only if normalization changes
        ' it.
        ClearItems()

        If items Is Nothing Then
            InvalidateVisual()
            Return
        End If

        For Each item As DRAVOLIOListViewItem In items
            If item Is Nothing Then
                Continue For
            End If

            AttachItemToThis(item)
            _items.Add(item)
        Next

        MarkItemCollectionChanged()

        Dim changed As Boolean = _selection.NormalizeAfterItemsChanged(_items.Count, AddressOf IsItemEnabled)
        If changed Then
            MarkSelectionSnapshotDirty()
        End If

        InvalidateVisual()

        If changed Then
            RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Returns the current item index or -1.
    ''' </summary>
    Public Function IndexOfItem(item As DRAVOLIOListViewItem) As Integer
        If item Is Nothing Then
            Return -1
        End If

        ' Returns -1 when the item is not in the list.
        Return _items.IndexOf(item)
    End Function

#End Region

End Class

End Namespace
