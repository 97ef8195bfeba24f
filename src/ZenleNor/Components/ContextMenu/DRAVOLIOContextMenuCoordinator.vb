' Turns right-clicks on a Skia-drawn host into popup context menus. The constructor subscribes to
' the input coordinator's pointer and focus events. A right-button press inside a registered scope
' arms a pending open, and the next right-button release shows that scope's menu through a
' DropDownMenuPopupService. Scope regions are in logical units, so client pixels are divided by
' the DPI scale before hit-testing. Chosen commands are trimmed and raised through CommandInvoked.
' After Dispose, the event handlers and fluent methods return without acting.
Imports System
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Host
Imports ZenleNor.Theming
Imports ZenleNor.General
Imports ZenleNor.Diagnostics
Imports ZenleNor.Components.DropDownMenu

Namespace ZenleNor.Components.ContextMenu

    ''' <summary>
    ''' Coordinates reusable ContextMenu behavior for DRAVOLIO inputs, labels, and components.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOContextMenuCoordinator
        Implements IDisposable

        ''' <summary>
        ''' Used as the owner key whenever the caller passes Nothing, an empty string or only
        ''' whitespace; see NormalizeOwnerKey.
        ''' </summary>
        Private Const DefaultContextMenuOwnerKey As String = "DRAVOLIO.ContextMenu.Coordinator"

        Private ReadOnly _input As DRAVOLIOSkiaRootInputCoordinator
        Private ReadOnly _runtime As DRAVOLIOFloatRuntime
        ''' <summary>
        ''' Called on every hit-test and show rather than cached, so a DPI change applies to the
        ''' next click; if this callback throws, the exception is swallowed and treated as having no
        ''' context.
        ''' </summary>
        Private ReadOnly _getContext As Func(Of JalriRexContext)
        Private ReadOnly _getViewportBoundsPx As Func(Of SKRect)
        Private ReadOnly _menuService As DropDownMenuPopupService
        Private ReadOnly _invalidate As Action
        Private ReadOnly _ownerKey As String
        Private ReadOnly _scopes As New DRAVOLIOContextMenuScopeCollection()

        ''' <summary>
        ''' Set by a right-button press inside a scope and consumed by the next right-button
        ''' release. Any other press, the pointer leaving or host focus loss clears it, so a release
        ''' without an in-scope press never opens a menu.
        ''' </summary>
        Private _pendingOpen As Boolean
        ''' <summary>
        ''' Client pixel position of the press that armed the pending open; the menu opens here, not
        ''' where the button is released.
        ''' </summary>
        Private _pendingX As Single
        Private _pendingY As Single
        Private _disposed As Boolean

        Friend Event CommandInvoked As EventHandler(Of DRAVOLIOContextMenuCommandEventArgs)

        Friend Sub New(
            input As DRAVOLIOSkiaRootInputCoordinator,
            runtime As DRAVOLIOFloatRuntime,
            getContext As Func(Of JalriRexContext),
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
            ' A no-op lambda stands in for a missing callback, so RequestInvalidate can always
            ' call it.
            _invalidate = If(invalidate, Sub() Return)
            _ownerKey = NormalizeOwnerKey(ownerKey)
            _menuService = New DropDownMenuPopupService(runtime, getContext, getViewportBoundsPx, _ownerKey, "DRAVOLIO.ContextMenu")

            ' These four subscriptions are the coordinator's only input, and Dispose removes each
            ' of them.
            AddHandler _input.PointerDown, AddressOf OnPointerDown
            AddHandler _input.PointerUp, AddressOf OnPointerUp
            AddHandler _input.PointerLeft, AddressOf OnPointerLeft
            AddHandler _input.HostFocusLost, AddressOf OnHostFocusLost
        End Sub

        ''' <summary>
        ''' Exposes the live collection, so scopes added or cleared through it take effect on the
        ''' next press, just as with AddScope and ClearScopes.
        ''' </summary>
        Friend ReadOnly Property Scopes As DRAVOLIOContextMenuScopeCollection
            Get
                Return _scopes
            End Get
        End Property

        Friend Function AddScope(key As String, regionLogical As SKRect, buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOContextMenuCoordinator
            If _disposed Then Return Me
            _scopes.Add(key, regionLogical, buildMenu)
            Return Me
        End Function

        ''' <summary>
        ''' Copies the key, region and builder into a new scope, so later WithRegion or WithMenu
        ''' calls on the passed object do not change the registered one. A scope whose BuildMenu is
        ''' Nothing makes the collection throw ArgumentNullException.
        ''' </summary>
        Friend Function AddScope(scope As DRAVOLIOContextMenuScope) As DRAVOLIOContextMenuCoordinator
            If _disposed Then Return Me
            If scope Is Nothing Then Return Me
            _scopes.Add(scope.Key, scope.RegionLogical, scope.BuildMenu)
            Return Me
        End Function

        Friend Function ClearScopes() As DRAVOLIOContextMenuCoordinator
            If _disposed Then Return Me
            _scopes.Clear()
            Return Me
        End Function

        Friend Function OnCommandInvoked(handler As EventHandler(Of DRAVOLIOContextMenuCommandEventArgs)) As DRAVOLIOContextMenuCoordinator
            If _disposed Then Return Me
            If handler IsNot Nothing Then AddHandler CommandInvoked, handler
            Return Me
        End Function

        ''' <summary>
        ''' The wrapping lambda is not stored, so this subscription cannot later be removed with
        ''' RemoveHandler; it stays attached for the coordinator's lifetime.
        ''' </summary>
        Friend Function OnCommandInvoked(action As Action(Of DRAVOLIOContextMenuCoordinator, String)) As DRAVOLIOContextMenuCoordinator
            If _disposed OrElse action Is Nothing Then Return Me
            AddHandler CommandInvoked, Sub(sender As Object, e As DRAVOLIOContextMenuCommandEventArgs)
                                           If e IsNot Nothing Then action(Me, e.CommandId)
                                       End Sub
            Return Me
        End Function

        Friend Function CloseMenu() As DRAVOLIOContextMenuCoordinator
            Close()
            Return Me
        End Function

        ''' <summary>
        ''' Popup service failures are swallowed as recoverable, so closing does not throw to the
        ''' caller, and a repaint is still requested.
        ''' </summary>
        Friend Sub Close()
            If _disposed Then Return
            Try
                _menuService.Close()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing)
            End Try
            RequestInvalidate()
        End Sub

        Private Sub OnPointerDown(clientX As Single, clientY As Single, button As MouseButtons)
            If _disposed Then Return
            ' Every press clears any earlier pending open before the button is checked, so
            ' pressing another button while the right one is held cancels the menu.
            _pendingOpen = False
            If button <> MouseButtons.Right Then Return

            Dim scope As DRAVOLIOContextMenuScope = Nothing
            ' Arms the open only if a scope is hit at press time. ShowAt resolves the scope again
            ' at release, so a scope removed or moved in between keeps the menu from opening.
            If TryResolveScope(clientX, clientY, scope) Then
                _pendingOpen = True
                _pendingX = clientX
                _pendingY = clientY
            End If
        End Sub

        Private Sub OnPointerUp(clientX As Single, clientY As Single, button As MouseButtons)
            If _disposed OrElse button <> MouseButtons.Right OrElse Not _pendingOpen Then Return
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
            ' Unlike leaving the pointer, losing focus also closes a menu that is already open.
            Close()
        End Sub

        Private Sub ShowAt(clientX As Single, clientY As Single)
            If _disposed Then Return
            Dim scope As DRAVOLIOContextMenuScope = Nothing
            If Not TryResolveScope(clientX, clientY, scope) OrElse scope Is Nothing OrElse scope.BuildMenu Is Nothing Then Return

            Dim context = SafeGetContext()
            If context Is Nothing Then Return

            ' The anchor is a small square at the pointer, at least 2 px: at DPI scale 1.5 it is 3
            ' x 3 px, from (clientX, clientY) to (clientX + 3, clientY + 3).
            Dim scale = PixelSnap.SafeDpi(context.Dpi)
            Dim size = Math.Max(2.0F, 2.0F * scale)
            Dim rect As New SKRect(clientX, clientY, clientX + size, clientY + size)

            ' Closing any open popup first keeps one menu on screen; the scope's builder and
            ' ExecuteCommand go to the service as the menu content and the command callback.
            If _menuService.IsOpen Then _menuService.Close()
            _menuService.Show(rect, scope.BuildMenu, AddressOf ExecuteCommand, Nothing)
            RequestInvalidate()
        End Sub

        Private Function TryResolveScope(clientX As Single, clientY As Single, ByRef scope As DRAVOLIOContextMenuScope) As Boolean
            scope = Nothing
            ' With no scopes registered, nothing can match and no context is fetched.
            If _disposed OrElse _scopes.Count <= 0 Then Return False

            Dim context = SafeGetContext()
            Dim scale As Single = 1.0F
            ' Without a context the scale stays 1. For example, a press at client (150, 30) with a
            ' DPI scale of 1.5 is tested at logical (100, 20).
            If context IsNot Nothing Then scale = PixelSnap.SafeDpi(context.Dpi)

            Dim p As New SKPoint(clientX / scale, clientY / scale)
            Return _scopes.TryResolve(p, scope)
        End Function

        Private Sub ExecuteCommand(commandId As String)
            If _disposed Then Return

            ' Nothing, empty or whitespace-only ids are dropped; " copy " is raised as "copy".
            Dim command = (If(commandId, String.Empty)).Trim()
            If command.Length = 0 Then Return

            RaiseEvent CommandInvoked(Me, New DRAVOLIOContextMenuCommandEventArgs(command))
            RequestInvalidate()
        End Sub

        Private Function SafeGetContext() As JalriRexContext
            Try
                Return _getContext()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A throwing repaint callback is swallowed so that it cannot break menu handling.
        ''' </summary>
        Private Sub RequestInvalidate()
            Try
                _invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing)
            End Try
        End Sub

        Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
            Dim value = (If(ownerKey, String.Empty)).Trim()
            Return If(value.Length = 0, DefaultContextMenuOwnerKey, value)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' _disposed is set before cleanup so that callbacks arriving meanwhile return early.
            ' Each RemoveHandler and the final Close has its own Try, so one failure does not skip
            ' the rest.
            If _disposed Then Return
            _disposed = True
            Try
                RemoveHandler _input.PointerDown, AddressOf OnPointerDown
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
            Try
                RemoveHandler _input.PointerUp, AddressOf OnPointerUp
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
            Try
                RemoveHandler _input.PointerLeft, AddressOf OnPointerLeft
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
            Try
                RemoveHandler _input.HostFocusLost, AddressOf OnHostFocusLost
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
            Try
                _menuService.Close()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
            _pendingOpen = False
            _scopes.Clear()
        End Sub

    End Class

    ''' <summary>
    ''' A keyed rectangle in logical units, paired with the menu builder to run when a right-click
    ''' resolves to it; its region and builder can be changed after creation.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOContextMenuScope

        Friend Sub New(key As String, regionLogical As SKRect, buildMenu As Action(Of DRAVOLIODropDownMenuBuilder))
            ' Nothing becomes an empty key; keys are not checked for uniqueness anywhere.
            _Key = If(key, String.Empty)
            Me.RegionLogical = regionLogical
            Me.BuildMenu = buildMenu
        End Sub

        Friend ReadOnly Property Key As String

        Friend Property RegionLogical As SKRect

        Friend Property BuildMenu As Action(Of DRAVOLIODropDownMenuBuilder)

        Friend Function Contains(clientPt As SKPoint) As Boolean
            ' Empty regions, or regions 1 unit or less wide or tall, never match. A 100 x 20
            ' region at the origin matches (50, 10), while a 100 x 1 strip matches nothing.
            If RegionLogical.IsEmpty Then Return False
            If RegionLogical.Width <= 1.0F OrElse RegionLogical.Height <= 1.0F Then Return False
            Return RegionLogical.Contains(clientPt.X, clientPt.Y)
        End Function

        Friend Shared Function Create(key As String, regionLogical As SKRect, buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOContextMenuScope
            Return New DRAVOLIOContextMenuScope(key, regionLogical, buildMenu)
        End Function

        Friend Function WithRegion(regionLogical As SKRect) As DRAVOLIOContextMenuScope
            Me.RegionLogical = regionLogical
            Return Me
        End Function

        Friend Function WithMenu(buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOContextMenuScope
            Me.BuildMenu = buildMenu
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' An ordered list of scopes in which order decides overlaps.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOContextMenuScopeCollection
        Private ReadOnly _items As New List(Of DRAVOLIOContextMenuScope)()

        Friend ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Friend Sub Clear()
            _items.Clear()
        End Sub

        Friend Sub Add(key As String, regionLogical As SKRect, buildMenu As Action(Of DRAVOLIODropDownMenuBuilder))
            ' Null builders are rejected here, so every stored scope has a menu. Keys are not
            ' compared, so two scopes with the same key are both kept.
            If buildMenu Is Nothing Then Throw New ArgumentNullException(NameOf(buildMenu))
            _items.Add(New DRAVOLIOContextMenuScope(key, regionLogical, buildMenu))
        End Sub

        Friend Function AddScope(key As String, regionLogical As SKRect, buildMenu As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOContextMenuScopeCollection
            Add(key, regionLogical, buildMenu)
            Return Me
        End Function

        Friend Function ClearScopes() As DRAVOLIOContextMenuScopeCollection
            Clear()
            Return Me
        End Function

        Friend Function TryResolve(clientPt As SKPoint, ByRef scope As DRAVOLIOContextMenuScope) As Boolean
            scope = Nothing
            ' Walks from the newest entry to the oldest, so where regions overlap, the scope added
            ' last wins.
            For i As Integer = _items.Count - 1 To 0 Step -1
                Dim item = _items(i)
                If item IsNot Nothing AndAlso item.Contains(clientPt) Then
                    scope = item
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

End Namespace
