' Public view of the items and the selection. Items is a read-only wrapper over the live list, so
' it reflects later changes. SelectedIndex normalizes any out-of-range value to -1. Only a real
' change scrolls the selection into view, repaints and raises SelectionChanged.
Option Strict On
Option Explicit On

Imports System.Linq

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOListBox

        Public ReadOnly Property Items As IReadOnlyList(Of String)
            Get
                Return Me._itemsView
            End Get
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return Me._items.Count
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return Me._selectedIndex
            End Get
            Set(value As Integer)
                ' With 3 items, setting 7 or -5 both mean no selection, and setting -1 when
                ' nothing is selected changes nothing.
                Dim normalized = Me.NormalizeIndex(value)
                If Me._selectedIndex = normalized Then
                    Return
                End If

                Me._selectedIndex = normalized
                Me.EnsureSelectionVisible()
                Me.InvalidateVisual()
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End Set
        End Property

        Public ReadOnly Property SelectedItem As String
            Get
                ' Returns an empty string, never Nothing, when nothing is selected.
                If Me._selectedIndex >= 0 AndAlso Me._selectedIndex < Me._items.Count Then
                    Return If(Me._items(Me._selectedIndex), String.Empty)
                End If

                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property SelectedText As String
            Get
                Return Me.SelectedItem
            End Get
        End Property
    End Class
End Namespace
