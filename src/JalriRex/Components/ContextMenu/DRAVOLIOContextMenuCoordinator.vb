' Opens a context menu from pointer events delivered by the input coordinator. A right-button
' press over a registered scope arms a pending open and stores the press point. The next
' right-button release shows the popup service's menu at that point, built by that scope's
' delegate. Commands picked in the menu return through ExecuteCommand and are raised as
' CommandInvoked. Leaving the host drops an armed open, and losing host focus also closes the
' menu. After Dispose, every public method and handler returns without acting.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports JalriRex.FloatRuntime
Imports JalriRex.Host
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Components.ContextMenu

Friend NotInheritable Class DRAVOLIOContextMenuCoordinator
    Implements IDisposable

    ''' <summary>
    ''' Used by NormalizeOwnerKey when the caller passes no key or only whitespace.
    ''' </summary>
    Private Const DefaultContextMenuOwnerKey As String = "DRAVOLIO.ContextMenu.Coordinator"

    Private ReadOnly _input As DRAVOLIOSkiaRootInputCoordinator
    Private ReadOnly _runtime As DRAVOLIOFloatRuntime
    Private ReadOnly _getContext As Func(Of ThemeContext)
    Private ReadOnly _getViewportBoundsPx As Func(Of SKRect)
    Private ReadOnly _menuService As Components.DropDownMenu.DropDownMenuPopupService
    Private ReadOnly _invalidate As Action
    Private ReadOnly _ownerKey As String
    Private ReadOnly _scopes As New DRAVOLIOContextMenuScopeCollection()

    ''' <summary>
    ''' Set by a right press over a scope and consumed by the next right release. Any press, a
    ''' pointer leave, focus loss or Dispose clears it, and the stored point is in client
    ''' coordinates.
    ''' </summary>
    Private _pendingOpen As Boolean
    Private _pendingX As Single
    Private _pendingY As Single
    Private _disposed As Boolean

    Public Event CommandInvoked As EventHandler(Of DRAVOLIOContextMenuCommandEventArgs)

    Public Sub New(input As DRAVOLIOSkiaRootInputCoordinator,
                   runtime As DRAVOLIOFloatRuntime,
                   getContext As Func(Of ThemeContext),
                   getViewportBoundsPx As Func(Of SKRect),
                   Optional invalidate As Action = Nothing,
                   Optional ownerKey As String = Nothing)

        If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))
        If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
        If getContext Is Nothing Then Throw New ArgumentNullException(NameOf(getContext))
        If getViewportBoundsPx Is Nothing Then Throw New ArgumentNullException(NameOf(getViewportBoundsPx))

        _input = input
        _runtime = runtime
        _getContext = getContext
        _getViewportBoundsPx = getViewportBoundsPx
        ' An empty lambda replaces a missing callback, so RequestInvalidate needs no null check.
        _invalidate = If(invalidate, Sub()
                                     End Sub)
        _ownerKey = NormalizeOwnerKey(ownerKey)

        _menuService = New Components.DropDownMenu.DropDownMenuPopupService(runtime, getContext, getViewportBoundsPx, _ownerKey, "DRAVOLIO.ContextMenu")

        AddHandler _input.PointerDown, AddressOf OnPointerDown
        AddHandler _input.PointerUp, AddressOf OnPointerUp
        AddHandler _input.PointerLeft, AddressOf OnPointerLeft
        AddHandler _input.HostFocusLost, AddressOf OnHostFocusLost
    End Sub

    Public ReadOnly Property Scopes As DRAVOLIOContextMenuScopeCollection
        Get
            Return _scopes
        End Get
    End Property

    Public Function AddScope(key As String,
                             regionLogical As SKRect,
                             buildMenu As Action(Of Components.DropDownMenu.DropDownMenuBuilder)) As DRAVOLIOContextMenuCoordinator
        If _disposed Then Return Me
        _scopes.Add(key, regionLogical, buildMenu)
        Return Me
    End Function

    ''' <summary>
    ''' Only the three values are copied into a new scope inside the collection, so later WithRegion
    ''' or WithMenu calls on the passed instance change nothing that is registered. A scope with no
    ''' BuildMenu makes the collection throw ArgumentNullException, and this method does not catch
    ''' it.
    ''' </summary>
    Public Function AddScope(scope As DRAVOLIOContextMenuScope) As DRAVOLIOContextMenuCoordinator
        If _disposed Then Return Me
        If scope Is Nothing Then Return Me
        _scopes.Add(scope.Key, scope.RegionLogical, scope.BuildMenu)
        Return Me
    End Function

    Public Function ClearScopes() As DRAVOLIOContextMenuCoordinator
        If _disposed Then Return Me
        _scopes.Clear()
        Return Me
    End Function

    Public Function OnCommandInvoked(handler As EventHandler(Of DRAVOLIOContextMenuCommandEventArgs)) As DRAVOLIOContextMenuCoordinator
        If _disposed Then Return Me
        If handler IsNot Nothing Then AddHandler CommandInvoked, handler
        Return Me
    End Function

    ''' <summary>
    ''' The wrapper passes this coordinator and the already trimmed command id, and it skips null
    ''' event args.
    ''' </summary>
    Public Function OnCommandInvoked(action As Action(Of DRAVOLIOContextMenuCoordinator, String)) As DRAVOLIOContextMenuCoordinator
        If _disposed Then Return Me
        If action Is Nothing Then Return Me

        AddHandler CommandInvoked, Sub(sender, e)
                                       If e Is Nothing Then Return
                                       action(Me, e.CommandId)
                                   End Sub

        Return Me
    End Function

    Public Function CloseMenu() As DRAVOLIOContextMenuCoordinator
        Close()
        Return Me
    End Function

    Public Sub Close()
        If _disposed Then Return

        ' Errors from closing go to DRAVOLIOExceptionSilencer.Swallow and are not rethrown, so the
        ' repaint request still runs.
        Try
            _menuService.Close()
        Catch ex As Exception
            JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Close), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\ContextMenu\DRAVOLIOContextMenuCoordinator.vb", 155)
            'ignore
        End Try

        RequestInvalidate()
    End Sub

    Private Sub OnPointerDown(clientX As Single, clientY As Single, button As Windows.Forms.MouseButtons)
        If _disposed Then Return

        ' Any press first drops an armed open, so a left press between a right press and its
        ' release cancels the menu.
        _pendingOpen = False

        If button <> MouseButtons.Right Then Return

        Dim scope As DRAVOLIOContextMenuScope = Nothing
        If Not TryResolveScope(clientX, clientY, scope) Then Return

        _pendingOpen = True
        _pendingX = clientX
        _pendingY = clientY
    End Sub

    Private Sub OnPointerUp(clientX As Single, clientY As Single, button As Windows.Forms.MouseButtons)
        If _disposed Then Return
        ' Releases of other buttons leave an armed open in place, and only a right release
        ' consumes it. The menu then opens at the press point, not the release point.
        If button <> MouseButtons.Right Then Return
        If Not _pendingOpen Then Return

        _pendingOpen = False
        ShowAt(_pendingX, _pendingY)
    End Sub

    Private Sub OnPointerLeft()
        If _disposed Then Return
        _pendingOpen = False
    End Sub

    Private Sub OnHostFocusLost()
        If _disposed Then Return
        _pendingOpen = False
        Close()
    End Sub

    Private Sub ShowAt(clientX As Single, clientY As Single)
        If _disposed Then Return

        ' The scope is resolved again here, so if scopes are cleared or moved between press and
        ' release, no menu opens or a different scope is used.
        Dim scope As DRAVOLIOContextMenuScope = Nothing
        If Not TryResolveScope(clientX, clientY, scope) Then Return
        If scope Is Nothing OrElse scope.BuildMenu Is Nothing Then Return

        Dim ctx = SafeGetContext()
        If ctx Is Nothing Then Return

        ' The client point is multiplied by the value from PixelSnap.SafeDpi to get pixels. If
        ' that value is 1.5, a press at (100, 40) gives an anchor from (150, 60) to (153, 63),
        ' because the side is Max(2, 2 × 1.5) = 3. For values below 1 the side stays at 2.
        Dim dpi = JalriRex.General.PixelSnap.SafeDpi(ctx.Dpi)
        Dim xPx = clientX * dpi
        Dim yPx = clientY * dpi
        Dim sizePx = Math.Max(2.0F, 2.0F * dpi)
        Dim anchorArea As New SKRect(xPx, yPx, xPx + sizePx, yPx + sizePx)

        If _menuService.IsOpen Then
            _menuService.Close()
        End If

        ' The scope's delegate is handed over uncalled, and ExecuteCommand receives the id of the
        ' chosen command.
        _menuService.Show(
            anchorArea,
            scope.BuildMenu,
            AddressOf ExecuteCommand,
            Nothing
        )

        RequestInvalidate()
    End Sub

    Private Function TryResolveScope(clientX As Single,
                                     clientY As Single,
                                     ByRef scope As DRAVOLIOContextMenuScope) As Boolean
        ' scope is reset before any early return, so callers never keep a value from an earlier
        ' call.
        scope = Nothing
        If _disposed Then Return False
        If _scopes.Count <= 0 Then Return False

        Return _scopes.TryResolve(New SKPoint(clientX, clientY), scope)
    End Function

    Private Sub ExecuteCommand(commandId As String)
        If _disposed Then Return

        ' Null becomes empty and surrounding spaces are trimmed; a blank id raises no event.
        Dim commandValue = If(commandId, "").Trim()
        If commandValue.Length = 0 Then Return

        RaiseEvent CommandInvoked(Me, New DRAVOLIOContextMenuCommandEventArgs(commandValue))
        RequestInvalidate()
    End Sub

    ''' <summary>
    ''' A throwing context delegate yields Nothing, which makes ShowAt return without opening a
    ''' menu.
    ''' </summary>
    Private Function SafeGetContext() As ThemeContext
        Try
            Return _getContext.Invoke()
        Catch ex As Exception
            JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(SafeGetContext), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\ContextMenu\DRAVOLIOContextMenuCoordinator.vb", 261)
            'ignore
        End Try
        Return Nothing
    End Function

    Private Sub RequestInvalidate()
        Try
            _invalidate.Invoke()
        Catch ex As Exception
            JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(RequestInvalidate), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\ContextMenu\DRAVOLIOContextMenuCoordinator.vb", 270)
            'ignore
        End Try
    End Sub

    ''' <summary>
    ''' "  grid " becomes "grid", while Nothing or "   " becomes DefaultContextMenuOwnerKey.
    ''' </summary>
    Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
        Dim value = If(ownerKey, "").Trim()
        If value.Length = 0 Then Return DefaultContextMenuOwnerKey
        Return value
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' The flag is set before cleanup so that a second Dispose returns at once. Each
        ' RemoveHandler has its own Try, so one failure does not skip the rest.
        _disposed = True

        Try
            RemoveHandler _input.PointerDown, AddressOf OnPointerDown
        Catch ex As Exception
            JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\ContextMenu\DRAVOLIOContextMenuCoordinator.vb", 291)
            'ignore
        End Try

        Try
            RemoveHandler _input.PointerUp, AddressOf OnPointerUp
        Catch ex As Exception
            JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\ContextMenu\DRAVOLIOContextMenuCoordinator.vb", 297)
            'ignore
        End Try

        Try
            RemoveHandler _input.PointerLeft, AddressOf OnPointerLeft
        Catch ex As Exception
            JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\ContextMenu\DRAVOLIOContextMenuCoordinator.vb", 303)
            'ignore
        End Try

        Try
            RemoveHandler _input.HostFocusLost, AddressOf OnHostFocusLost
        Catch ex As Exception
            JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\ContextMenu\DRAVOLIOContextMenuCoordinator.vb", 309)
            'ignore
        End Try

        Try
            ' The service is closed directly because Close() returns early once _disposed is set,
            ' and no repaint is requested here.
            _menuService.Close()
        Catch ex As Exception
            JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\ContextMenu\DRAVOLIOContextMenuCoordinator.vb", 315)
            'ignore
        End Try

        _pendingOpen = False
        _scopes.Clear()
    End Sub

End Class

End Namespace
