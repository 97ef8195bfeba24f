' Changes the item list and keeps selection, hover, press and cached layout consistent with it.
' Every change bumps the collection revision, so virtualization re-evaluates on the next Render,
' and requests a repaint. Nothing items are stored as empty strings. SelectionChanged is raised
' only after all state is updated, and only when the selected index moved or was cleared.
Option Strict On
Option Explicit On

Imports System.Linq

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOListBox

        Public Sub AddItem(text As String)
            _items.Add(If(text, String.Empty))
            MarkItemCollectionChanged()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' A Nothing sequence is ignored. The revision is bumped once for the whole batch, even
        ''' when the sequence is empty.
        ''' </summary>
        Public Sub AddItems(items As IEnumerable(Of String))
            If items Is Nothing Then
                Return
            End If

            For Each item In items
                _items.Add(If(item, String.Empty))
            Next

            MarkItemCollectionChanged()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Cached rects and the realization plan are dropped, so hit testing returns -1 until the
        ''' next Render rebuilds them. Any in-flight adapter interaction is cancelled.
        ''' </summary>
        Public Sub ClearItems()
            Dim shouldRaiseSelectionChanged = Me._selectedIndex <> -1
            Me._items.Clear()
            MarkItemCollectionChanged()

            Me._hoverIndex = -1
            Me._pressedIndex = -1
            Me._selectedIndex = -1
            Me._isOverScrollbar = False
            _lastHost = SkiaSharp.SKRect.Empty
            _lastContent = SkiaSharp.SKRect.Empty
            _lastVirtualizationPlan = Nothing

            If Me._scroll IsNot Nothing Then
                Me._scroll.CancelInteraction()
            End If

            Me.InvalidateVisual()

            If shouldRaiseSelectionChanged Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Public Function RemoveAt(index As Integer) As Boolean
            ' An out-of-range index returns False and changes nothing.
            If index < 0 OrElse index >= Me._items.Count Then
                Return False
            End If

            Dim selectionWasChanged As Boolean = False

            Me._items.RemoveAt(index)
            MarkItemCollectionChanged()

            ' Indices after the removed one shift down. Removing row 1 while row 3 is selected
            ' leaves selection 2, which still raises SelectionChanged even though the same item
            ' stays selected.
            If Me._selectedIndex = index Then
                Me._selectedIndex = -1
                selectionWasChanged = True
            ElseIf Me._selectedIndex > index Then
                Me._selectedIndex -= 1
                selectionWasChanged = True
            End If

            If Me._hoverIndex = index Then
                Me._hoverIndex = -1
            ElseIf Me._hoverIndex > index Then
                Me._hoverIndex -= 1
            End If

            If Me._pressedIndex = index Then
                Me._pressedIndex = -1
            ElseIf Me._pressedIndex > index Then
                Me._pressedIndex -= 1
            End If

            ' Runs after re-indexing, so the scroll-into-view target uses the shifted selection.
            EnsureSelectionVisible()

            Me.InvalidateVisual()

            If selectionWasChanged Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If

            Return True
        End Function

        Public Sub SelectFirst()
            ' On an empty list, setting -1 raises SelectionChanged only if a selection was still
            ' set.
            If Me._items.Count <= 0 Then
                Me.SelectedIndex = -1
                Return
            End If

            Me.SelectedIndex = 0
        End Sub

        Public Sub SelectNone()
            Me.SelectedIndex = -1
        End Sub
    End Class
End Namespace
