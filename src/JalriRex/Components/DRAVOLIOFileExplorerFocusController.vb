' Tracks which of three explorer regions (command bar, tree, list) is active inside an owner
' control, and moves keyboard focus between them on Tab and F6. The owner forwards its own focus
' gain and loss and its key presses, while each child reports when it receives focus directly, so
' the tracked area follows clicks as well as keys. Focus moves go through the requestFocus
' callback, and each change of area calls the invalidate callback so the owner can repaint. An
' area other than None is only set from the owner's side while hasKeyboardFocus reports true.
Imports JalriRex.Components
Imports JalriRex.Controls
Imports JalriRex.Diagnostics

Namespace JalriRex.Components
    Friend NotInheritable Class DRAVOLIOFileExplorerFocusController
        ''' <summary>
        ''' None means the owner has no keyboard focus or has not been entered yet.
        ''' OnOwnerGotKeyboardFocus relies on this to decide whether to send focus to the list.
        ''' </summary>
        Private Enum ExplorerActiveArea
            None
            CommandBar
            Tree
            List
        End Enum

        Private ReadOnly _commandBar As DRAVOLIOFileExplorerNavigationBar
        Private ReadOnly _tree As DRAVOLIOTreeView
        Private ReadOnly _list As DRAVOLIOListView
        ''' <summary>
        ''' Checked before any non-None area is set by SetActiveArea and before cycling. When it
        ''' returns false, the area is forced to None and keys are not consumed.
        ''' </summary>
        Private ReadOnly _hasKeyboardFocus As Func(Of Boolean)
        Private ReadOnly _requestFocus As Action(Of ControlsBase)
        ''' <summary>
        ''' The only optional callback. The constructor substitutes a no-op for Nothing, so
        ''' RequestInvalidate can call it without a null check.
        ''' </summary>
        Private ReadOnly _invalidate As Action
        ''' <summary>
        ''' Starts as None, so the first keyboard focus lands on the file list.
        ''' </summary>
        Private _activeArea As ExplorerActiveArea = ExplorerActiveArea.None

        Friend Sub New(commandBar As DRAVOLIOFileExplorerNavigationBar,
                       tree As DRAVOLIOTreeView,
                       list As DRAVOLIOListView,
                       hasKeyboardFocus As Func(Of Boolean),
                       requestFocus As Action(Of ControlsBase),
                       invalidate As Action)
            If commandBar Is Nothing Then Throw New ArgumentNullException(NameOf(commandBar))
            If tree Is Nothing Then Throw New ArgumentNullException(NameOf(tree))
            If list Is Nothing Then Throw New ArgumentNullException(NameOf(list))
            If hasKeyboardFocus Is Nothing Then Throw New ArgumentNullException(NameOf(hasKeyboardFocus))
            If requestFocus Is Nothing Then Throw New ArgumentNullException(NameOf(requestFocus))
            _commandBar = commandBar
            _tree = tree
            _list = list
            _hasKeyboardFocus = hasKeyboardFocus
            _requestFocus = requestFocus
            _invalidate = If(invalidate, Sub() ' do nothing
                             End Sub)
        End Sub

        ''' <summary>
        ''' Selects the list without moving focus. If the owner lacks keyboard focus at this moment,
        ''' SetActiveArea downgrades the area to None, so the next focus gain still lands on the
        ''' list.
        ''' </summary>
        Friend Sub Reset()
            SetActiveArea(ExplorerActiveArea.List, moveFocus:=False)
        End Sub

        Friend Sub OnOwnerGotKeyboardFocus()
            ' OnOwnerLostKeyboardFocus resets the area to None, so focus returning from outside
            ' always goes to the list. If a child already reported focus first, the area is set
            ' and nothing is forced.
            If _activeArea = ExplorerActiveArea.None Then
                SetActiveArea(ExplorerActiveArea.List, moveFocus:=True)
            End If
        End Sub

        Friend Sub OnOwnerLostKeyboardFocus()
            _activeArea = ExplorerActiveArea.None
        End Sub

        ''' <summary>
        ''' Returns True only when the key was consumed. Tab cycles Tree to List and back to Tree,
        ''' skipping the command bar. F6 cycles CommandBar to Tree to List to CommandBar. Other
        ''' keys, or any key while the owner lacks focus, return False so the caller can handle
        ''' them.
        ''' </summary>
        Friend Function HandleKeyDown(keyCode As Keys) As Boolean
            Select Case keyCode
                Case Keys.Tab
                    Return CycleActiveArea(includeCommandBar:=False)
                Case Keys.F6
                    Return CycleActiveArea(includeCommandBar:=True)
                Case Else
                    Return False
            End Select
        End Function

        Friend Sub NotifyCommandBarGotFocus()
            SetActiveAreaFromChild(ExplorerActiveArea.CommandBar)
        End Sub

        Friend Sub NotifyTreeGotFocus()
            SetActiveAreaFromChild(ExplorerActiveArea.Tree)
        End Sub

        Friend Sub NotifyListGotFocus()
            SetActiveAreaFromChild(ExplorerActiveArea.List)
        End Sub

        ''' <summary>
        ''' Does not consult hasKeyboardFocus and never requests focus, because the reporting child
        ''' already has it. It repaints only on an actual change.
        ''' </summary>
        Private Sub SetActiveAreaFromChild(area As ExplorerActiveArea)
            If _activeArea = area Then Return
            _activeArea = area
            RequestInvalidate()
        End Sub

        Private Sub SetActiveArea(area As ExplorerActiveArea, moveFocus As Boolean)
            If area <> ExplorerActiveArea.None AndAlso Not _hasKeyboardFocus() Then
                area = ExplorerActiveArea.None
            End If

            ' Even when the area is unchanged, focus is still requested if asked, so a child that
            ' lost focus gets it back. No repaint is needed because nothing visible changed.
            If _activeArea = area Then
                If moveFocus Then FocusArea(area)
                Return
            End If

            _activeArea = area
            If moveFocus Then FocusArea(area)
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' None requests no focus at all.
        ''' </summary>
        Private Sub FocusArea(area As ExplorerActiveArea)
            Select Case area
                Case ExplorerActiveArea.CommandBar
                    _requestFocus(_commandBar)
                Case ExplorerActiveArea.Tree
                    _requestFocus(_tree)
                Case ExplorerActiveArea.List
                    _requestFocus(_list)
            End Select
        End Sub

        Private Function CycleActiveArea(includeCommandBar As Boolean) As Boolean
            If Not _hasKeyboardFocus() Then Return False

            Select Case _activeArea
                Case ExplorerActiveArea.CommandBar
                    SetActiveArea(ExplorerActiveArea.Tree, moveFocus:=True)
                Case ExplorerActiveArea.Tree
                    SetActiveArea(ExplorerActiveArea.List, moveFocus:=True)
                Case ExplorerActiveArea.List
                    If includeCommandBar Then
                        SetActiveArea(ExplorerActiveArea.CommandBar, moveFocus:=True)
                    Else
                        SetActiveArea(ExplorerActiveArea.Tree, moveFocus:=True)
                    End If
                ' From None, both Tab and F6 start at the list.
                Case Else
                    SetActiveArea(ExplorerActiveArea.List, moveFocus:=True)
            End Select

            Return True
        End Function

        ''' <summary>
        ''' Exceptions from the owner's repaint callback go to the silencer instead of propagating,
        ''' so a failed repaint cannot undo a focus change already recorded in _activeArea.
        ''' </summary>
        Private Sub RequestInvalidate()
            Try
                _invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

    End Class
End Namespace
