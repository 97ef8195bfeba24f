' Tracks which of three explorer regions (command bar, tree or list) is treated as active, and
' moves focus between them. The owner reports when it gains or loses keyboard focus and passes key
' presses to HandleKeyDown. Child controls report their own focus through the Notify methods,
' which only record the area and repaint. SetActiveArea drops to None whenever the owner has no
' keyboard focus, so an area is highlighted only while the owner is focused. Every area change
' except a focus loss requests a repaint through the injected invalidate callback.
Imports System
Imports System.Windows.Forms
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components

Friend NotInheritable Class DRAVOLIOFileExplorerFocusController

    ''' <summary>
    ''' None means no region is highlighted; it is also the state after the owner loses keyboard
    ''' focus.
    ''' </summary>
    Private Enum ExplorerActiveArea
        None = 0
        CommandBar = 1
        Tree = 2
        List = 3
    End Enum

    Private ReadOnly _commandBar As DRAVOLIOFileExplorerNavigationBar
    Private ReadOnly _tree As DRAVOLIOTreeView
    Private ReadOnly _list As DRAVOLIOListView
    Private ReadOnly _hasKeyboardFocus As Func(Of Boolean)
    Private ReadOnly _requestFocus As Action(Of DRAVOLIOControlBase)
    Private ReadOnly _invalidate As Action
    Private _activeArea As ExplorerActiveArea = ExplorerActiveArea.None

    Friend Sub New(ByVal commandBar As DRAVOLIOFileExplorerNavigationBar,
                   ByVal tree As DRAVOLIOTreeView,
                   ByVal list As DRAVOLIOListView,
                   ByVal hasKeyboardFocus As Func(Of Boolean),
                   ByVal requestFocus As Action(Of DRAVOLIOControlBase),
                   ByVal invalidate As Action)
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
        ' A null invalidate callback becomes an empty lambda, so RequestInvalidate can always call
        ' it without a null check.
        _invalidate = If(invalidate, Sub()
                                     End Sub)
    End Sub

    Friend Sub Reset()
        ' List is chosen without moving focus; if the owner is not focused at this point,
        ' SetActiveArea turns the request into None.
        SetActiveArea(ExplorerActiveArea.List, moveFocus:=False)
    End Sub

    Friend Sub OnOwnerGotKeyboardFocus()
        ' Only an unset area is replaced, so an area recorded by a child's Notify call that
        ' arrived first is kept.
        If _activeArea = ExplorerActiveArea.None Then
            SetActiveArea(ExplorerActiveArea.List, moveFocus:=True)
        End If
    End Sub

    Friend Sub OnOwnerLostKeyboardFocus()
        ' Cleared directly, with no repaint, so the next owner focus gain starts again from List.
        _activeArea = ExplorerActiveArea.None
    End Sub

    ''' <summary>
    ''' Returns True when the key was used to move focus, so the caller can stop further handling;
    ''' other keys and an unfocused owner give False.
    ''' </summary>
    Friend Function HandleKeyDown(ByVal keyCode As Keys) As Boolean
        Select Case keyCode
            Case Keys.Tab
                Return CycleActiveArea(includeCommandBar:=False)

            Case Keys.F6
                Return CycleActiveArea(includeCommandBar:=True)
        End Select

        Return False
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
    ''' The child already holds focus, so only the recorded area changes; a repeated notification
    ''' for the same area skips the repaint.
    ''' </summary>
    Private Sub SetActiveAreaFromChild(ByVal area As ExplorerActiveArea)
        If _activeArea = area Then Return
        _activeArea = area
        RequestInvalidate()
    End Sub

    Private Sub SetActiveArea(ByVal area As ExplorerActiveArea, ByVal moveFocus As Boolean)
        ' Any real area is downgraded to None while the owner lacks keyboard focus, which keeps
        ' the highlight tied to focus.
        If area <> ExplorerActiveArea.None AndAlso Not _hasKeyboardFocus() Then
            area = ExplorerActiveArea.None
        End If

        ' An unchanged area still re-requests focus when asked, but it does not repaint.
        If _activeArea = area Then
            If moveFocus Then FocusArea(area)
            Return
        End If

        _activeArea = area
        If moveFocus Then FocusArea(area)
        RequestInvalidate()
    End Sub

    Private Sub FocusArea(ByVal area As ExplorerActiveArea)
        Select Case area
            Case ExplorerActiveArea.CommandBar
                _requestFocus(_commandBar)

            Case ExplorerActiveArea.Tree
                _requestFocus(_tree)

            Case ExplorerActiveArea.List
                _requestFocus(_list)
        End Select
    End Sub

    ''' <summary>
    ''' Tab order is Tree → List → Tree; F6 order is CommandBar → Tree → List → CommandBar. Tab from
    ''' CommandBar also goes to Tree, and from None both keys go to List.
    ''' </summary>
    Private Function CycleActiveArea(ByVal includeCommandBar As Boolean) As Boolean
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

            Case Else
                SetActiveArea(ExplorerActiveArea.List, moveFocus:=True)
        End Select

        Return True
    End Function

    Private Sub RequestInvalidate()
        ' A failing invalidate callback is handed to the silencer, so the area bookkeeping already
        ' done stays in place.
        Try
            _invalidate()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                Nothing,
                NameOf(RequestInvalidate))
        End Try
    End Sub

End Class

End Namespace
