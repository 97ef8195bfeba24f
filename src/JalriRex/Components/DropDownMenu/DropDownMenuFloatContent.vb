' Shows a drop-down menu as floating content: it draws the menu, routes pointer and keyboard input
' through it, and runs the chosen item's command once the float is closed. Rendering and every
' input handler first refresh layout from the last known bounds through the controller, then read
' or change the hover and open paths that the renderer draws. Choosing an item only stores its
' command and asks the session to close. The command runs later, from DetachSession, or directly
' when no session is attached. Dispose clears that pending command, so a later detach runs
' nothing.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.FloatRuntime
Imports JalriRex.Components.DropDownMenu
Namespace JalriRex.Components.DropDownMenu

Friend NotInheritable Class DropDownMenuFloatContent
    Implements IMASFloatContent,
               IMASFloatInputPolicy,
               IMASFloatRenderableContent,
               IMASFloatRoutedInputContent,
               IDisposable

    ''' <summary>
    ''' Optional source of the current theme context. ResolveContext falls back to _fallbackCtx when
    ''' it is missing, throws or returns Nothing.
    ''' </summary>
    Private ReadOnly _contextProvider As Func(Of ThemeContext)
    Private ReadOnly _fallbackCtx As ThemeContext
    Private ReadOnly _model As DropDownMenuModel
    ''' <summary>
    ''' Called at most once per pending command, from CommitPendingCommand, after the menu has
    ''' marked itself closed.
    ''' </summary>
    Private ReadOnly _executeCommand As Action(Of String)
    Private ReadOnly _renderer As DropDownMenuRenderer
    Private ReadOnly _controller As New DropDownMenuController()
    Private ReadOnly _m As New DropDownMenuState()

    Private _session As IMASFloatSession
    ''' <summary>
    ''' Trimmed command id waiting for the close to finish. Empty means there is nothing to run.
    ''' </summary>
    Private _pendingCommand As String = String.Empty
    Private _anchorRectPx As SKRect
    ''' <summary>
    ''' Bounds from the last usable render. Input handlers reuse them so that layout and hit tests
    ''' match what was drawn.
    ''' </summary>
    Private _lastBoundsPx As SKRect = SKRect.Empty
    Private _dpi As Single = 1.0F
    Private _disposed As Boolean
    ''' <summary>
    ''' Set when the session detaches or a close completes without a session. Every handler treats
    ''' the menu as dead once it is set.
    ''' </summary>
    Private _closed As Boolean

    Friend Sub New(ctx As ThemeContext,
                   model As DropDownMenuModel,
                   anchorRectPx As SKRect,
                   executeCommand As Action(Of String),
                   Optional contextProvider As Func(Of ThemeContext) = Nothing)

        ' The content provider is optional, but the three arguments checked here are dereferenced
        ' without further checks later on.
        If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))
        If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
        If executeCommand Is Nothing Then Throw New ArgumentNullException(NameOf(executeCommand))

        _fallbackCtx = ctx
        _contextProvider = contextProvider
        _model = model
        _anchorRectPx = anchorRectPx
        _executeCommand = executeCommand
        _renderer = New DropDownMenuRenderer()

        ' The menu starts open at construction, so hit tests and keyboard handling work even
        ' before the first session is attached.
        _dpi = PixelSnap.SafeDpi(ctx.Dpi)
        _m.Enabled = True
        _m.IsOpen = True
        _m.Model = _model
        _m.AnchorRectPx = _anchorRectPx
    End Sub

    Public ReadOnly Property Name As String Implements IMASFloatContent.Name
        Get
            Return NameOf(DropDownMenuFloatContent)
        End Get
    End Property

    Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
        ' Reattaching clears the closed flag and both paths, so a reused instance opens with no
        ' hover and no open submenus.
        If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
        _session = session
        _closed = False
        _m.IsOpen = True
        _m.HoverPath.Clear()
        _m.OpenPath.Clear()
    End Sub

    Public Sub DetachSession() Implements IMASFloatContent.DetachSession
        ' After Dispose only the session reference is dropped; the pending command was already
        ' cleared, so nothing runs.
        If _disposed Then
            _session = Nothing
            Return
        End If

        ' Order matters: the state is marked closed and the session is released before the command
        ' runs. A command that reopens or closes menus then cannot re-enter RequestClose, because
        ' _closed is already True.
        CancelInteraction()
        _m.IsOpen = False
        _closed = True
        _session = Nothing
        CommitPendingCommand()
    End Sub

    ''' <summary>
    ''' The policy takes pointer and key input but no text input, and it closes on outside clicks
    ''' and on Escape.
    ''' </summary>
    Public ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property AcceptsTextInput As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' KeyDownFloat also handles Escape itself, by requesting a close with the EscapeKey reason.
    ''' </summary>
    Public ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
        Get
            Return True
        End Get
    End Property

    Public Sub RenderFloat(canvas As SKCanvas,
                           ctx As ThemeContext,
                           boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat

        ' Drawing is skipped when the model has no root. A degenerate target of 1 px or less is
        ' also skipped, so _lastBoundsPx keeps the last usable size.
        If _disposed OrElse _closed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse _model Is Nothing OrElse _model.Root Is Nothing Then Return
        If boundsPx.IsEmpty OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

        ' The stored bounds let later input handlers lay out the menu again without a canvas.
        _lastBoundsPx = boundsPx
        _dpi = PixelSnap.SafeDpi(ctx.Dpi)
        _m.AnchorRectPx = _anchorRectPx
        ' Layout is refreshed with the current DPI before every draw, so the panel rectangles that
        ' the hit tests use match the frame.
        NormalizePaths()
        _controller.UpdateLayout(_m, boundsPx, _dpi)
        _renderer.Render(canvas, ctx, _dpi, _m)
    End Sub

    Friend Function HitTestFloat(ctx As ThemeContext,
                                 boundsPx As SKRect,
                                 ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat

        If _disposed OrElse _closed Then Return False
        If Not _m.IsOpen Then Return False
        If boundsPx.IsEmpty OrElse boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then Return False
        If Not boundsPx.Contains(ptPx.X, ptPx.Y) Then Return False

        ' Before the first render there are no stored bounds. The routed bounds are used instead,
        ' so EnsureLayout has something to lay out against.
        If _lastBoundsPx.IsEmpty OrElse _lastBoundsPx.Width <= 1.0F OrElse _lastBoundsPx.Height <= 1.0F Then
            _lastBoundsPx = boundsPx
        End If

        EnsureLayout(ctx)
        ' A point counts as inside when it lies on any panel or on a submenu bridge area, even
        ' though it is inside the float's bounds.
        If _m.HitTestAnyPanel(ptPx) Then Return True
        If _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi) Then Return True

        Return False
    End Function

    Friend Sub PointerMoveFloat(ctx As ThemeContext, ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat
        If _disposed OrElse _closed OrElse Not _m.IsOpen Then Return

        EnsureLayout(ctx)
        NormalizePaths()

        ' A non-negative result is a level index. Any other negative result clears both paths, but
        ' -2 leaves them as they are.
        Dim hit As Integer = _controller.HitTestLevelOrBridge(_m, ptPx, _dpi)
        If hit >= 0 Then
            HandlePanelMove(hit, ptPx)
            Return
        End If

        If hit <> -2 Then
            _m.HoverPath.Clear()
            _m.OpenPath.Clear()
        End If
    End Sub

    Friend Function PointerDownFloat(ctx As ThemeContext,
                                     ptPx As SKPoint,
                                     button As Windows.Forms.MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat

        ' The press is reported as handled even when the menu is already closed or disposed.
        If _disposed OrElse _closed OrElse Not _m.IsOpen Then Return True

        EnsureLayout(ctx)
        NormalizePaths()

        Dim inPanel As Boolean = _m.HitTestAnyPanel(ptPx)
        Dim inBridge As Boolean = _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi)
        ' A press outside every panel and bridge closes the menu with the OutsidePointer reason
        ' and is consumed.
        If Not inPanel AndAlso Not inBridge Then
            RequestClose(DRAVOLIOFloatCloseReason.OutsidePointer)
            Return True
        End If

        ' Only the left button picks items. Other buttons inside the menu are swallowed without
        ' any effect.
        If button <> Windows.Forms.MouseButtons.Left Then Return True

        Dim level As Integer = _controller.HitTestLevel(_m, ptPx)
        If level < 0 Then Return True
        Dim idx As Integer = _controller.HitTestRowAtLevel(_m, level, ptPx, _dpi)
        If level < 0 OrElse level >= _m.LevelRows.Count Then Return True

        Dim rows As List(Of DropDownMenuNode) = _m.LevelRows(level)
        If rows Is Nothing OrElse idx < 0 OrElse idx >= rows.Count Then Return True

        Dim n As DropDownMenuNode = rows(idx)
        If n Is Nothing Then Return True
        If Not n.Enabled Then Return True

        ' The pressed row becomes the hover at its level, and deeper hover entries are dropped.
        ' For example, HoverPath [2,5,1] with a press at level 1, row 3, becomes [2,3].
        EnsureListSize(_m.HoverPath, level + 1, -1)
        _m.HoverPath(level) = idx
        TrimList(_m.HoverPath, level + 1)

        ' An action item ends the menu. A submenu item only opens its child level. Separators and
        ' other kinds are consumed without effect.
        If n.Kind = DropDownMenuNode.NodeKind.ActionItem Then
            FireCommandAndClose(n.CommandId)
            Return True
        End If

        If n.Kind = DropDownMenuNode.NodeKind.SubMenu Then
            OpenSubMenuAt(level, idx)
            Return True
        End If

        Return True
    End Function

    Friend Function PointerUpFloat(ctx As ThemeContext,
                                   ptPx As SKPoint,
                                   button As Windows.Forms.MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat

        If _disposed OrElse _closed OrElse Not _m.IsOpen Then Return True

        EnsureLayout(ctx)

        Dim inPanel As Boolean = _m.HitTestAnyPanel(ptPx)
        Dim inBridge As Boolean = _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi)
        ' Releases never trigger items, because selection happens on press. Both branches report
        ' the release as handled.
        If Not inPanel AndAlso Not inBridge Then Return True

        Return True
    End Function

    Friend Function PointerWheelFloat(ctx As ThemeContext,
                                      ptPx As SKPoint,
                                      delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat

        If _disposed OrElse _closed OrElse Not _m.IsOpen Then Return True

        EnsureLayout(ctx)

        Dim inPanel As Boolean = _m.HitTestAnyPanel(ptPx)
        Dim inBridge As Boolean = _controller.IsPointInsideAnySubMenuBridge(_m, ptPx, _dpi)
        ' Wheel input over the menu is consumed. Elsewhere it returns False, so the event is
        ' reported as not handled.
        If inPanel OrElse inBridge Then Return True

        Return False
    End Function

    Friend Function KeyDownFloat(ctx As ThemeContext,
                                 keyCode As Windows.Forms.Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat

        If _disposed OrElse _closed OrElse Not _m.IsOpen Then Return False

        EnsureLayout(ctx)

        ' Keyboard navigation always works on the deepest laid-out level, which is LevelRows.Count
        ' - 1.
        Select Case keyCode
            Case Windows.Forms.Keys.Escape
                RequestClose(DRAVOLIOFloatCloseReason.EscapeKey)
                Return True

            Case Windows.Forms.Keys.Down
                MoveHover(1)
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
                ' Left reports False when no submenu is open, so the key counts as not handled.
                Return CloseCurrentSubMenu()

            Case Windows.Forms.Keys.Enter, Windows.Forms.Keys.Space
                Return InvokeHovered()

            Case Else
                Return False
        End Select
    End Function

    Friend Function KeyUpFloat(ctx As ThemeContext,
                               keyCode As Windows.Forms.Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat
        Return False
    End Function

    Friend Function TextInputFloat(ctx As ThemeContext,
                                   text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat
        Return False
    End Function

    Friend Function Win32ImeMessageFloat(ctx As ThemeContext,
                                         hwnd As IntPtr,
                                         message As Integer,
                                         wParam As IntPtr,
                                         lParam As IntPtr) As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
        Return False
    End Function

#Region "State / layout / interaction"

    ''' <summary>
    ''' Does nothing until some bounds are known. Without an explicit context it tries the provider
    ''' and then the fallback.
    ''' </summary>
    Private Sub EnsureLayout(ctx As ThemeContext)
        If _disposed OrElse _closed Then Return
        If ctx Is Nothing Then ctx = ResolveContext()
        If ctx Is Nothing Then Return
        If _lastBoundsPx.IsEmpty OrElse _lastBoundsPx.Width <= 1.0F OrElse _lastBoundsPx.Height <= 1.0F Then Return

        _dpi = PixelSnap.SafeDpi(ctx.Dpi)
        _m.AnchorRectPx = _anchorRectPx
        _controller.UpdateLayout(_m, _lastBoundsPx, _dpi)
    End Sub

    Private Function ResolveContext() As ThemeContext
        If _contextProvider IsNot Nothing Then
            Try
                Dim ctx As ThemeContext = _contextProvider()
                If ctx IsNot Nothing Then Return ctx
            Catch ex As Exception
                ' A failing provider is logged and ignored, and the constructor's context is used
                ' instead.
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "ResolveContext")
            End Try
        End If

        Return _fallbackCtx
    End Function

    ''' <summary>
    ''' Skipped after Dispose. Otherwise it clears the hover and submenu state before the session
    ''' detaches.
    ''' </summary>
    Private Sub CancelInteraction()
        If _disposed Then Return

        _m.HoverPath.Clear()
        _m.OpenPath.Clear()
    End Sub

    Private Sub HandlePanelMove(levelHit As Integer, pt As SKPoint)
        ' idx can be negative when the point is between rows. It is stored as-is, so that level
        ' shows no hover.
        Dim idx As Integer = _controller.HitTestRowAtLevel(_m, levelHit, pt, _dpi)
        EnsureListSize(_m.HoverPath, levelHit + 1, -1)
        _m.HoverPath(levelHit) = idx
        TrimList(_m.HoverPath, levelHit + 1)

        Dim rows As List(Of DropDownMenuNode) = Nothing
        If levelHit >= 0 AndAlso levelHit < _m.LevelRows.Count Then rows = _m.LevelRows(levelHit)
        Dim n As DropDownMenuNode = Nothing
        If rows IsNot Nothing AndAlso idx >= 0 AndAlso idx < rows.Count Then n = rows(idx)
        ' Hovering an enabled submenu row opens it at once. Any other row trims OpenPath to
        ' levelHit, which closes submenus opened from this level or deeper. For example, OpenPath
        ' [1,4] at level 1 becomes [1].
        If n IsNot Nothing AndAlso n.Enabled AndAlso n.Kind = DropDownMenuNode.NodeKind.SubMenu Then
            OpenSubMenuAt(levelHit, idx)
            Return
        End If

        If _m.OpenPath.Count > levelHit Then TrimList(_m.OpenPath, levelHit)
    End Sub

    Private Sub MoveHover(direction As Integer)
        ' Math.Max keeps the level at 0 when there are no levels, and the range check below then
        ' returns.
        Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)
        If level < 0 OrElse level >= _m.LevelRows.Count Then Return
        Dim rows As List(Of DropDownMenuNode) = _m.LevelRows(level)
        If rows Is Nothing OrElse rows.Count = 0 Then Return

        EnsureListSize(_m.HoverPath, level + 1, -1)
        Dim current As Integer = _m.HoverPath(level)
        Dim idx As Integer = FindNextAction(rows, current, direction)
        ' When there is no further selectable row, the hover wraps. Down from the last selectable
        ' row goes to the first one, found by searching forward from -1, and Up from the first
        ' goes to the last, searching back from Count.
        If idx < 0 Then idx = If(direction >= 0, FindNextAction(rows, -1, 1), FindNextAction(rows, rows.Count, -1))
        If idx < 0 Then Return

        _m.HoverPath(level) = idx
        TrimList(_m.HoverPath, level + 1)
        ' Moving the hover closes any submenu opened from this level. For example, OpenPath [0,2]
        ' at level 1 becomes [0].
        If _m.OpenPath.Count > level Then
            TrimList(_m.OpenPath, level)
        End If
    End Sub

    Private Sub MoveHoverToBoundary(first As Boolean)
        Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)
        If level < 0 OrElse level >= _m.LevelRows.Count Then Return
        Dim rows As List(Of DropDownMenuNode) = _m.LevelRows(level)
        If rows Is Nothing OrElse rows.Count = 0 Then Return

        ' Home and End pick the first or last enabled, non-separator row. Open submenus are left
        ' unchanged.
        Dim idx As Integer = If(first, FindNextAction(rows, -1, 1), FindNextAction(rows, rows.Count, -1))
        If idx < 0 Then Return
        EnsureListSize(_m.HoverPath, level + 1, -1)
        _m.HoverPath(level) = idx
        TrimList(_m.HoverPath, level + 1)
    End Sub

    Private Sub OpenHoveredSubMenu()
        Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)
        ' Returns when nothing is hovered at the deepest level yet, so Right does nothing until
        ' Up, Down, Home or End sets a hover there.
        If level < 0 OrElse level >= _m.LevelRows.Count OrElse level >= _m.HoverPath.Count Then Return
        Dim idx As Integer = _m.HoverPath(level)
        Dim rows As List(Of DropDownMenuNode) = _m.LevelRows(level)
        If rows Is Nothing OrElse idx < 0 OrElse idx >= rows.Count Then Return

        Dim n As DropDownMenuNode = rows(idx)
        If n Is Nothing OrElse Not n.Enabled OrElse n.Kind <> DropDownMenuNode.NodeKind.SubMenu Then Return
        OpenSubMenuAt(level, idx)
    End Sub

    ''' <summary>
    ''' Grows OpenPath with -1 up to the level, sets the entry, and drops deeper entries. For
    ''' example, [3] with level 1, idx 2, becomes [3,2].
    ''' </summary>
    Private Sub OpenSubMenuAt(level As Integer, idx As Integer)
        EnsureListSize(_m.OpenPath, level + 1, -1)
        _m.OpenPath(level) = idx
        TrimList(_m.OpenPath, level + 1)
    End Sub

    Private Function CloseCurrentSubMenu() As Boolean
        If _m.OpenPath.Count <= 0 Then Return False
        ' Closes the deepest open submenu and keeps one more hover entry than open entries. For
        ' example, OpenPath [1,3] with HoverPath [1,3,0] becomes [1] and [1,3]. OpenPath [4]
        ' becomes empty, with HoverPath trimmed to 1 entry.
        Dim level As Integer = Math.Max(0, _m.OpenPath.Count - 1)
        TrimList(_m.OpenPath, level)
        TrimList(_m.HoverPath, Math.Max(1, level + 1))
        Return True
    End Function

    Private Function InvokeHovered() As Boolean
        Dim level As Integer = Math.Max(0, _m.LevelRows.Count - 1)
        If level < 0 OrElse level >= _m.LevelRows.Count OrElse level >= _m.HoverPath.Count Then Return False
        Dim idx As Integer = _m.HoverPath(level)
        Dim rows As List(Of DropDownMenuNode) = _m.LevelRows(level)
        If rows Is Nothing OrElse idx < 0 OrElse idx >= rows.Count Then Return False

        Dim n As DropDownMenuNode = rows(idx)
        If n Is Nothing Then Return False
        ' A disabled hovered row consumes Enter or Space without acting. When nothing is hovered
        ' the key is reported as not handled.
        If Not n.Enabled Then Return True

        If n.Kind = DropDownMenuNode.NodeKind.ActionItem Then
            FireCommandAndClose(n.CommandId)
            Return True
        End If

        If n.Kind = DropDownMenuNode.NodeKind.SubMenu Then
            OpenSubMenuAt(level, idx)
            Return True
        End If

        Return False
    End Function

    Private Shared Function FindNextAction(rows As List(Of DropDownMenuNode),
                                           startIndex As Integer,
                                           direction As Integer) As Integer
        ' Returns the first index after startIndex, stepping by direction, that is neither
        ' Nothing, a separator, nor disabled. For example, rows [A, separator, B disabled, C] from
        ' 0 going down skips 1 and 2 and returns 3. The result is -1 when the search runs off
        ' either end.
        If rows Is Nothing OrElse rows.Count = 0 Then Return -1
        If direction = 0 Then Return -1

        Dim i As Integer = startIndex
        While True
            i += direction
            If i < 0 OrElse i >= rows.Count Then Exit While
            Dim n As DropDownMenuNode = rows(i)
            If n Is Nothing Then Continue While
            If n.Kind = DropDownMenuNode.NodeKind.Separator Then Continue While
            If n.Enabled Then Return i
        End While

        Return -1
    End Function

    Private Sub FireCommandAndClose(commandId As String)
        ' A blank or missing command id leaves the menu open, and nothing is stored or closed.
        Dim cmd As String = If(commandId, String.Empty).Trim()
        If cmd.Length = 0 Then Return

        _pendingCommand = cmd
        RequestClose(DRAVOLIOFloatCloseReason.Programmatic)
    End Sub

    Private Sub RequestClose(reason As DRAVOLIOFloatCloseReason)
        ' Skipped once the menu is closed, so repeated close requests do nothing.
        If _closed Then Return
        Dim session As IMASFloatSession = _session
        ' Without a session there is no detach to wait for, so the menu closes itself and runs the
        ' pending command here.
        If session Is Nothing Then
            _closed = True
            CommitPendingCommand()
            Return
        End If
        Try
            ' Errors from the session are swallowed. _closed stays False until DetachSession, so a
            ' failed close leaves the menu usable.
            session.Close(reason)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "RequestClose")
        End Try
    End Sub

    Private Sub CommitPendingCommand()
        Dim cmd As String = If(_pendingCommand, String.Empty).Trim()
        ' The pending command is cleared before running, so it runs at most once even if the
        ' callback closes the menu again.
        _pendingCommand = String.Empty
        If cmd.Length > 0 Then
            Try
                _executeCommand(cmd)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "CommitPendingCommand")
            End Try
        End If
    End Sub

    Private Sub NormalizePaths()
        ' Paths are cleared only while the menu is not open. While it is open they are left for
        ' the layout and renderer to use.
        If _m.IsOpen Then Return
        _m.HoverPath.Clear()
        _m.OpenPath.Clear()
    End Sub

    ''' <summary>
    ''' Pads with fillValue (-1 here, meaning no row) until the list has at least size entries.
    ''' Longer lists are left unchanged.
    ''' </summary>
    Private Shared Sub EnsureListSize(list As List(Of Integer), size As Integer, fillValue As Integer)
        If list Is Nothing Then Return
        While list.Count < size
            list.Add(fillValue)
        End While
    End Sub

    ''' <summary>
    ''' Removes entries from the end until at most size remain. A negative size empties the list.
    ''' </summary>
    Private Shared Sub TrimList(list As List(Of Integer), size As Integer)
        If list Is Nothing Then Return
        If size < 0 Then size = 0
        While list.Count > size
            list.RemoveAt(list.Count - 1)
        End While
    End Sub

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' Clearing the pending command here means a later DetachSession, which returns early once
        ' disposed, never runs a command.
        _disposed = True
        _session = Nothing
        _pendingCommand = String.Empty

        Try
            _renderer.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
        End Try
    End Sub

End Class

End Namespace
