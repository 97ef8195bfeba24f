' Declares the board's three notification events and raises each one through its own guarded
' helper. An exception thrown by any subscriber goes to the exception silencer instead of
' propagating back into the mutation or input handler that fired the event.
Imports System
Imports System.Windows.Forms
Imports ZenleNor.Controls
Imports ZenleNor.General
Imports ZenleNor.Values
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
Partial Public NotInheritable Class DRAVOLIOKanbanBoard

    ''' <summary>
    ''' Raised after AddColumn, AddCard, a MoveCard that changes column, and ClearBoard on a
    ''' non-empty board.
    ''' </summary>
    Public Event BoardChanged As EventHandler
    Public Event SelectedCardChanged As EventHandler
    ''' <summary>
    ''' Raised only by MoveCard when a card actually changes column. It is raised after BoardChanged
    ''' and before SelectedCardChanged.
    ''' </summary>
    Public Event CardMoved As EventHandler

    ''' <summary>
    ''' Each helper catches exceptions so that a failing handler cannot abort the caller's remaining
    ''' steps, such as later events or the return value.
    ''' </summary>
    Private Sub RaiseBoardChangedSafe()
        Try
            RaiseEvent BoardChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOKanbanBoard.BoardChanged", "RaiseBoardChangedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\KanbanBoard\DRAVOLIOKanbanBoard.Events.vb", 30)
        End Try
    End Sub

    Private Sub RaiseSelectedCardChangedSafe()
        Try
            RaiseEvent SelectedCardChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOKanbanBoard.SelectedCardChanged", "RaiseSelectedCardChangedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\KanbanBoard\DRAVOLIOKanbanBoard.Events.vb", 38)
        End Try
    End Sub

    Private Sub RaiseCardMovedSafe()
        Try
            RaiseEvent CardMoved(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOKanbanBoard.CardMoved", "RaiseCardMovedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\KanbanBoard\DRAVOLIOKanbanBoard.Events.vb", 46)
        End Try
    End Sub

End Class
End Namespace
