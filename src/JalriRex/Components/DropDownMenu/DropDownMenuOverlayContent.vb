' Hosts a drop-down menu, with nested submenus, inside an overlay: it turns pointer and keyboard
' input into changes to one shared menu state, and on each paint it has the controller lay that
' state out and the renderer draw it. Hovering and opening follow two per-level lists of row
' indices, HoverPath and OpenPath, which are padded with -1 and trimmed so deeper levels drop away
' whenever a shallower choice changes. Picking an action item does not run its command at once;
' the id is stored, a close is requested, and OnClose runs the command after the onClosed
' callback. Hit tests read the level rows built by the last Render, so input is judged against
' what was last drawn.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.General
Imports JalriRex.Overlay
Imports JalriRex.Theming

Namespace JalriRex.Components.DropDownMenu
    Friend NotInheritable Class DropDownMenuOverlayContent
        Implements OverlayContent
        Implements IOverlayInputPolicy
        Implements IOverlayKeyboardHandler
        Implements IDisposable

#Region "Contract"

        ''' <summary>
        ''' Shared and read-only, so it is resolved once for the type when the class is first used,
        ''' not per instance.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DropDownMenuOverlayContent))

#End Region

        Private ReadOnly _ctx As ThemeContext
        Private ReadOnly _model As DropDownMenuModel
        Private ReadOnly _executeCommand As Action(Of String)
        Private ReadOnly _renderer As DropDownMenuRenderer
        ''' <summary>
        ''' The controller keeps no reference to the state; every call passes _m along with the
        ''' point or bounds it needs.
        ''' </summary>
        Private ReadOnly _controller As New DropDownMenuController()
        ''' <summary>
        ''' The single mutable menu state that is read by the controller and the renderer and
        ''' changed by the input methods here.
        ''' </summary>
        Private ReadOnly _m As New DropDownMenuState()
        Private ReadOnly _kind As OverlayKind
        Private ReadOnly _onClosed As Action
        Private ReadOnly _onRequestClose As Action

        ''' <summary>
        ''' The command id waiting for OnClose; it stays empty unless an action item with a
        ''' non-blank id was picked.
        ''' </summary>
        Private _pendingCommand As String = String.Empty
        Private _anchorRectPx As SKRect
        Private _dpi As Single = 1.0F
        Private _disposed As Boolean

        Public Sub New(
                ctx As ThemeContext,
                model As DropDownMenuModel,
                anchorRectPx As SKRect,
                executeCommand As Action(Of String),
                Optional onClosed As Action = Nothing,
                Optional onRequestClose As Action = Nothing,
                Optional kind As OverlayKind = OverlayKind.Popup
            )
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))
            If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
            If executeCommand Is Nothing Then Throw New ArgumentNullException(NameOf(executeCommand))

            ' Only popup kinds are accepted; any other kind fails here, before a single field is
            ' assigned.
            Select Case kind
                Case OverlayKind.Popup, OverlayKind.ChildPopup
                    Exit Select
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(kind), "DropDownMenuOverlayContent accepts only Popup or ChildPopup overlay kinds.")
            End Select

            _ctx = ctx
            _model = model
            _anchorRectPx = anchorRectPx
            _executeCommand = executeCommand
            _kind = kind
            _renderer = New DropDownMenuRenderer()
            _onClosed = onClosed
            _onRequestClose = onRequestClose
            ' Set again on every Render from the dpi the overlay passes in, so this value only
            ' matters for input that arrives before the first paint.
            _dpi = PixelSnap.SafeDpi(ctx.Dpi)

            _m.Enabled = True
            _m.IsOpen = True
            _m.Model = _model
            _m.AnchorRectPx = _anchorRectPx
        End Sub

        Public ReadOnly Property Kind As OverlayKind Implements IOverlayInputPolicy.Kind
            Get
                Return _kind
            End Get
        End Property

        ''' <summary>
        ''' Input outside the menu still reaches content behind it, but the two settings below close
        ''' the menu on an outside press and consume that press.
        ''' </summary>
        Public ReadOnly Property BlocksInputBehind As Boolean Implements IOverlayInputPolicy.BlocksInputBehind
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IOverlayInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IOverlayInputPolicy.AcceptsKeyboardInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IOverlayInputPolicy.CloseOnOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IOverlayInputPolicy.SwallowOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property WantsPointerCaptureOutside As Boolean Implements IOverlayInputPolicy.WantsPointerCaptureOutside
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property RequiresPreciseHitTest As Boolean Implements IOverlayInputPolicy.RequiresPreciseHitTest
            Get
                Return False
            End Get
        End Property

        Public Sub OnOpen() Implements OverlayContent.OnOpen
            If _disposed Then Exit Sub
            _m.IsOpen = True
            ' Opening always starts with no hovered row and no open submenu, even when the overlay
            ' is reused after an earlier close.
            _m.HoverPath.Clear()
            _m.OpenPath.Clear()
        End Sub

        Public Sub OnClose() Implements OverlayContent.OnClose
            If _disposed Then Exit Sub

            CancelInteraction()
            _m.IsOpen = False

            ' The pending id is read and cleared before any callback runs, so a command can run no
            ' more than once even if OnClose is entered again.
            Dim deferred As String = If(_pendingCommand, String.Empty).Trim()
            _pendingCommand = String.Empty

            Try
                ' Exceptions from the onClosed callback are swallowed so that the deferred command
                ' still gets its chance to run.
                _onClosed?.Invoke()
            Catch

            End Try

            ' Only a non-blank command runs, and its exceptions are traced and not rethrown so a
            ' failing command cannot escape OnClose.
            If deferred.Length > 0 Then
                Try
                    _executeCommand.Invoke(deferred)
                Catch ex As Exception
                    System.Diagnostics.Trace.TraceError("DropDownMenu command '{0}' failed: {1}", deferred, ex)
                End Try
            End If
        End Sub

        Public Sub Render(canvas As SKCanvas, bounds As SKRect, dpi As Single) Implements OverlayContent.Render
            If _disposed Then Exit Sub
            If canvas Is Nothing Then Exit Sub
            If _model Is Nothing OrElse _model.Root Is Nothing Then Exit Sub

            _dpi = PixelSnap.SafeDpi(dpi)
            _m.AnchorRectPx = _anchorRectPx

            ' Layout must come before drawing, and it also rebuilds the LevelRows that later hit
            ' tests and keyboard moves depend on.
            NormalizePaths()
            _controller.UpdateLayout(_m, bounds, _dpi)
            _renderer.Render(canvas, _ctx, _dpi, _m)
        End Sub

        Public Sub MouseMove(pt As SKPoint) Implements OverlayContent.MouseMove
            If _disposed Then Exit Sub
            If Not _m.IsOpen Then Exit Sub

            NormalizePaths()

            ' A result of 0 or more is a panel level; -2 leaves both paths as they are, and any
            ' other negative result clears them.
            Dim levelHit As Integer = _controller.HitTestLevelOrBridge(_m, pt, _dpi)

            If levelHit >= 0 Then
                HandlePanelMove(levelHit, pt)
                Exit Sub
            End If

            If levelHit <> -2 Then
                _m.HoverPath.Clear()
                _m.OpenPath.Clear()
            End If
        End Sub

        Public Function MouseDown(pt As SKPoint, button As Windows.Forms.MouseButtons) As Boolean Implements OverlayContent.MouseDown
            If _disposed Then Return True
            If Not _m.IsOpen Then Return True
            ' Returning False for buttons other than Left marks the press as not handled by this
            ' menu.
            If button <> Windows.Forms.MouseButtons.Left Then Return False

            NormalizePaths()

            Dim insidePanels As Boolean = _m.HitTestAnyPanel(pt)
            Dim insideBridge As Boolean = _controller.IsPointInsideAnySubMenuBridge(_m, pt, _dpi)

            ' A press outside every panel and every submenu bridge asks for a close and is
            ' reported as handled.
            If Not insidePanels AndAlso Not insideBridge Then
                RequestClose()
                Return True
            End If

            Dim lvl As Integer = _controller.HitTestLevel(_m, pt)
            If lvl < 0 Then Return False

            Dim row As Integer = _controller.HitTestRowAtLevel(_m, lvl, pt, _dpi)

            If lvl < 0 OrElse lvl >= _m.LevelRows.Count Then Return False

            Dim rows As List(Of DropDownMenuNode) = _m.LevelRows(lvl)
            If rows Is Nothing Then Return False
            If row < 0 OrElse row >= rows.Count Then Return False

            Dim node As DropDownMenuNode = rows(row)
            If node Is Nothing Then Return False

            ' A press on a disabled row is consumed but changes neither hover nor open state.
            If Not node.Enabled Then Return True

            ' Hover at this level is set and every deeper level is dropped, e.g. HoverPath [2,4,1]
            ' after a press on level 0, row 5 becomes [5].
            EnsureListSize(_m.HoverPath, lvl + 1, -1)
            _m.HoverPath(lvl) = row
            TrimList(_m.HoverPath, lvl + 1)

            If node.Kind = DropDownMenuNode.NodeKind.ActionItem Then
                FireCommandAndClose(node.CommandId)
                Return True
            End If

            If node.Kind = DropDownMenuNode.NodeKind.SubMenu Then
                OpenSubMenuAt(lvl, row)
                Return True
            End If

            Return True
        End Function

        ''' <summary>
        ''' Actions are fired on the press itself, so releasing the button has nothing left to do.
        ''' </summary>
        Public Sub MouseUp(pt As SKPoint, button As Windows.Forms.MouseButtons) Implements OverlayContent.MouseUp
        End Sub

        Public Sub MouseWheel(delta As Integer) Implements OverlayContent.MouseWheel
        End Sub

        Public Sub MouseLeave() Implements OverlayContent.MouseLeave
            If _disposed Then Exit Sub
            ' Only hover is cleared; open submenus stay open when the pointer leaves.
            _m.HoverPath.Clear()
        End Sub

        Public Sub CancelInteraction() Implements OverlayContent.CancelInteraction
            If _disposed Then Exit Sub
            _m.HoverPath.Clear()
            _m.OpenPath.Clear()
        End Sub

        Public Function KeyDown(keyCode As Windows.Forms.Keys) As Boolean Implements IOverlayKeyboardHandler.KeyDown
            If _disposed Then Return False
            If Not _m.IsOpen Then Return False

            Select Case keyCode
                Case Windows.Forms.Keys.Escape
                    RequestClose()
                    Return True

                Case Windows.Forms.Keys.Down
                    MoveHover(+1)
                    Return True

                Case Windows.Forms.Keys.Up
                    MoveHover(-1)
                    Return True

                Case Windows.Forms.Keys.Home
                    MoveHoverToBoundary(first:=True)
                    Return True

                Case Windows.Forms.Keys.End
                    MoveHoverToBoundary(first:=False)
                    Return True

                Case Windows.Forms.Keys.Right
                    OpenHoveredSubMenu()
                    Return True

                Case Windows.Forms.Keys.Left
                    ' Left is reported as handled only when a submenu was actually closed, so with
                    ' nothing open the key is passed on.
                    Return CloseCurrentSubMenu()

                Case Windows.Forms.Keys.Enter, Windows.Forms.Keys.Space
                    Return InvokeHovered()
            End Select

            Return False
        End Function

        Public Function KeyUp(keyCode As Windows.Forms.Keys) As Boolean Implements IOverlayKeyboardHandler.KeyUp
            Return False
        End Function

        Private Sub HandlePanelMove(levelHit As Integer, pt As SKPoint)
            Dim row As Integer = _controller.HitTestRowAtLevel(_m, levelHit, pt, _dpi)

            ' Levels missing before levelHit are filled with -1 (no hover) so the index is valid;
            ' a row of -1 from a miss is stored the same way.
            EnsureListSize(_m.HoverPath, levelHit + 1, -1)
            _m.HoverPath(levelHit) = row
            TrimList(_m.HoverPath, levelHit + 1)

            Dim rowsForLevel As List(Of DropDownMenuNode) = Nothing
            If levelHit >= 0 AndAlso levelHit < _m.LevelRows.Count Then
                rowsForLevel = _m.LevelRows(levelHit)
            End If

            Dim hoveredNode As DropDownMenuNode = Nothing
            If rowsForLevel IsNot Nothing AndAlso row >= 0 AndAlso row < rowsForLevel.Count Then
                hoveredNode = rowsForLevel(row)
            End If

            ' Resting on an enabled submenu row opens it at once, with no delay and no keyboard
            ' step needed.
            If hoveredNode IsNot Nothing AndAlso hoveredNode.Enabled AndAlso hoveredNode.Kind = DropDownMenuNode.NodeKind.SubMenu Then
                OpenSubMenuAt(levelHit, row)
                Exit Sub
            End If

            ' Any other row closes submenus at this depth and below, e.g. levelHit 1 with OpenPath
            ' [3,2] leaves [3].
            If _m.OpenPath.Count > levelHit Then
                TrimList(_m.OpenPath, levelHit)
            End If
        End Sub

        Private Sub MoveHover(direction As Integer)
            ' The deepest laid-out level is the one keys act on; with no levels, the clamp to 0
            ' makes the range check below exit.
            Dim activeLevel As Integer = Math.Max(0, _m.LevelRows.Count - 1)
            If activeLevel < 0 OrElse activeLevel >= _m.LevelRows.Count Then Exit Sub

            Dim rows As List(Of DropDownMenuNode) = _m.LevelRows(activeLevel)
            If rows Is Nothing OrElse rows.Count = 0 Then Exit Sub

            EnsureListSize(_m.HoverPath, activeLevel + 1, -1)
            Dim current As Integer = _m.HoverPath(activeLevel)
            ' With no hover yet, current is -1, so moving down starts at row 0.
            Dim idx As Integer = FindNextAction(rows, current, direction)

            If idx < 0 Then
                ' Wraps around: running past the last selectable row with Down goes to the first
                ' one, and past the first with Up goes to the last.
                idx = If(direction >= 0, FindNextAction(rows, -1, +1), FindNextAction(rows, rows.Count, -1))
            End If

            If idx < 0 Then Exit Sub

            _m.HoverPath(activeLevel) = idx
            TrimList(_m.HoverPath, activeLevel + 1)

            ' Moving the hover closes any submenu that was opened from this level.
            If _m.OpenPath.Count > activeLevel Then
                TrimList(_m.OpenPath, activeLevel)
            End If
        End Sub

        Private Sub MoveHoverToBoundary(first As Boolean)
            Dim activeLevel As Integer = Math.Max(0, _m.LevelRows.Count - 1)
            If activeLevel < 0 OrElse activeLevel >= _m.LevelRows.Count Then Exit Sub

            Dim rows As List(Of DropDownMenuNode) = _m.LevelRows(activeLevel)
            If rows Is Nothing OrElse rows.Count = 0 Then Exit Sub

            ' Home searches forward from -1 and End searches back from Count, so each finds the
            ' first or last selectable row, skipping separators and disabled rows.
            Dim idx As Integer = If(first, FindNextAction(rows, -1, +1), FindNextAction(rows, rows.Count, -1))
            If idx < 0 Then Exit Sub

            EnsureListSize(_m.HoverPath, activeLevel + 1, -1)
            _m.HoverPath(activeLevel) = idx
            TrimList(_m.HoverPath, activeLevel + 1)
        End Sub

        Private Sub OpenHoveredSubMenu()
            Dim activeLevel As Integer = Math.Max(0, _m.LevelRows.Count - 1)
            If activeLevel < 0 OrElse activeLevel >= _m.LevelRows.Count Then Exit Sub
            If activeLevel >= _m.HoverPath.Count Then Exit Sub

            Dim row As Integer = _m.HoverPath(activeLevel)
            Dim rows As List(Of DropDownMenuNode) = _m.LevelRows(activeLevel)
            If rows Is Nothing OrElse row < 0 OrElse row >= rows.Count Then Exit Sub

            Dim node As DropDownMenuNode = rows(row)
            If node Is Nothing OrElse Not node.Enabled Then Exit Sub

            If node.Kind = DropDownMenuNode.NodeKind.SubMenu Then
                OpenSubMenuAt(activeLevel, row)
            End If
        End Sub

        Private Sub OpenSubMenuAt(level As Integer, idx As Integer)
            ' Records idx as the open row at this level and removes deeper entries, so a newly
            ' opened submenu never inherits a stale child.
            EnsureListSize(_m.OpenPath, level + 1, -1)
            _m.OpenPath(level) = idx
            TrimList(_m.OpenPath, level + 1)
        End Sub

        Private Function CloseCurrentSubMenu() As Boolean
            If _m.OpenPath.Count <= 0 Then Return False
            ' Example: OpenPath [3,2] gives lastOpenLevel 1, leaving OpenPath [3] and HoverPath
            ' cut to 2 entries; with OpenPath [3] the result is [] and HoverPath keeps only its
            ' root entry.
            Dim lastOpenLevel As Integer = Math.Max(0, _m.OpenPath.Count - 1)
            TrimList(_m.OpenPath, lastOpenLevel)
            TrimList(_m.HoverPath, Math.Max(1, lastOpenLevel + 1))
            Return True
        End Function

        Private Function InvokeHovered() As Boolean
            Dim activeLevel As Integer = Math.Max(0, _m.LevelRows.Count - 1)
            If activeLevel < 0 OrElse activeLevel >= _m.LevelRows.Count Then Return False
            If activeLevel >= _m.HoverPath.Count Then Return False

            Dim hoverIndex As Integer = _m.HoverPath(activeLevel)
            Dim rows As List(Of DropDownMenuNode) = _m.LevelRows(activeLevel)
            If rows Is Nothing OrElse hoverIndex < 0 OrElse hoverIndex >= rows.Count Then Return False

            Dim node As DropDownMenuNode = rows(hoverIndex)
            If node Is Nothing Then Return False
            ' A disabled hovered row consumes the key and does nothing; rows that are neither
            ' actions nor submenus return False so the key is passed on.
            If Not node.Enabled Then Return True

            If node.Kind = DropDownMenuNode.NodeKind.ActionItem Then
                FireCommandAndClose(node.CommandId)
                Return True
            End If

            If node.Kind = DropDownMenuNode.NodeKind.SubMenu Then
                OpenSubMenuAt(activeLevel, hoverIndex)
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Steps from startIndex, which is itself never returned, in the given direction, skipping
        ''' null, separator and disabled rows; returns -1 on reaching either end. Example: rows [A,
        ''' sep, B] with startIndex 0 and direction +1 returns 2.
        ''' </summary>
        Private Shared Function FindNextAction(rows As List(Of DropDownMenuNode), startIndex As Integer, direction As Integer) As Integer
            If rows Is Nothing OrElse rows.Count = 0 Then Return -1
            If direction = 0 Then Return -1

            Dim i As Integer = startIndex
            Do
                i += direction
                If i < 0 OrElse i >= rows.Count Then Exit Do

                Dim node As DropDownMenuNode = rows(i)
                If node Is Nothing Then Continue Do
                If node.Kind = DropDownMenuNode.NodeKind.Separator Then Continue Do
                If Not node.Enabled Then Continue Do

                Return i
            Loop

            Return -1
        End Function

        Private Sub FireCommandAndClose(commandId As String)
            Dim id As String = If(commandId, String.Empty).Trim()
            ' A blank or missing command id does nothing, and the menu stays open.
            If id.Length = 0 Then Exit Sub

            _pendingCommand = id
            ' The command runs later, in OnClose, so it never executes while this overlay is still
            ' handling input.
            RequestClose()
        End Sub

        Private Sub RequestClose()
            Try
                ' Closing is up to the owner; without an onRequestClose callback the menu stays
                ' open, and exceptions from the callback are swallowed.
                _onRequestClose?.Invoke()
            Catch
            End Try
        End Sub

        Private Sub NormalizePaths()
            ' Closed menus keep no hover or open state, so input or paint after OnClose starts
            ' from empty paths.
            If Not _m.IsOpen Then
                _m.HoverPath.Clear()
                _m.OpenPath.Clear()
            End If
        End Sub

        Private Shared Sub EnsureListSize(list As List(Of Integer), size As Integer, fillValue As Integer)
            If list Is Nothing Then Exit Sub
            While list.Count < size
                list.Add(fillValue)
            End While
        End Sub

        Private Shared Sub TrimList(list As List(Of Integer), size As Integer)
            If list Is Nothing Then Exit Sub
            ' A negative size is treated as 0 and clears the list; a list already at or below the
            ' size is left unchanged.
            If size < 0 Then size = 0
            While list.Count > size
                list.RemoveAt(list.Count - 1)
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            ' Set before the renderer is released, so a repeat call returns early; after disposal
            ' every input handler and Render return at once.
            _disposed = True

            Try
                _renderer.Dispose()
            Catch
            End Try
        End Sub

    End Class
End Namespace
