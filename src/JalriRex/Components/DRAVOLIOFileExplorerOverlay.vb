' Hosts a file explorer view inside an interactive overlay, plus a view-mode menu controller and a
' file picker result type. DRAVOLIOFileExplorerOverlayService clears any child popup and
' interactive overlay already open, wraps the explorer in DRAVOLIOFileExplorerOverlayContent, and
' hands that content to OverlayService with the overlay bounds. The content turns surface-pixel
' pointer positions into logical ones by dividing by DPI and forwards them to a ControlsLayer that
' holds the explorer. A drag controller can take over pointer input to move the explorer's pixel
' rectangle. The explorer's CloseRequested event goes to the owner overlay's
' CloseInteractiveOverlay, and OnClose then runs the caller's onClosed callback.
Option Strict On
Option Explicit On

Imports JalriRex.Overlay
Imports JalriRex.Theming



Namespace JalriRex.Components
''' <summary>
''' Every input and lifecycle entry point returns early once _disposed or _isClosing is set, so
''' nothing reaches the explorer after closing has begun.
''' </summary>
Friend NotInheritable Class DRAVOLIOFileExplorerOverlayContent
    Implements OverlayContent
    Implements IOverlayInputPolicy
    Implements IOverlayKeyboardHandler
    Implements IOverlayTextInputHandler
    Implements IOverlayOwnerAware
    Implements IDisposable

    Private Shared ReadOnly _contract As Architecture.DRAVOLIOResolvedComponentContract =
            Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFileExplorerOverlayContent))

    Private ReadOnly _explorer As DRAVOLIOFileExplorerView
    Private ReadOnly _host As ThemeHost
    ''' <summary>
    ''' Never Nothing: the constructor puts a no-op in its place, so RequestInvalidate can call it
    ''' without a check.
    ''' </summary>
    Private ReadOnly _invalidate As Action
    Private ReadOnly _onClosed As Action

    Private ReadOnly _layer As Controls.ControlsLayer

    ''' <summary>
    ''' Stays Nothing until SetOverlayOwner runs, and until then a close request from the explorer
    ''' does nothing.
    ''' </summary>
    Private _ownerOverlay As OverlayService

    ''' <summary>
    ''' Overlay bounds snapped on each Render. Mouse moves pass them to the drag controller, and
    ''' MouseWheel uses their centre as a fallback point.
    ''' </summary>
    Private _boundsPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
    Private _lastPointerPx As SkiaSharp.SKPoint = SkiaSharp.SKPoint.Empty

    ''' <summary>
    ''' Explorer rectangle in surface pixels. While it is empty, the next Render sets it to the full
    ''' overlay bounds.
    ''' </summary>
    Private _explorerBoundsPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
    Private _disposed As Boolean
    Private _isClosing As Boolean

    ''' <summary>
    ''' While a drag is active, pointer moves and releases reposition the explorer and never reach
    ''' the layer.
    ''' </summary>
    Private ReadOnly _drag As New Rendering.DRAVOLIOPanelShellDragController()


    Public Sub New(explorer As DRAVOLIOFileExplorerView,
                   host As ThemeHost,
                   invalidate As Action,
                   Optional onClosed As Action = Nothing)

        MyBase.New()

        If explorer Is Nothing Then
            Throw New ArgumentNullException(NameOf(explorer))
        End If
        If host Is Nothing Then
            Throw New ArgumentNullException(NameOf(host))
        End If

        _explorer = explorer
        _host = host
        ' Falls back to an empty lambda so a missing callback never causes a null call.
        _invalidate = If(invalidate, Sub()
                                     End Sub)
        _onClosed = onClosed

        ' The layer's repaint requests go through RequestInvalidate, so an exception from the host
        ' callback is swallowed there.
        _layer = New Controls.ControlsLayer(AddressOf RequestInvalidate)
        _layer.SetHost(_host)

        ' The explorer lives in the layer for rendering and input. Its close button is turned on,
        ' and its close request goes to OnExplorerCloseRequested.
        _layer.Add(_explorer)
        _explorer.ShowCloseButton = True
        AddHandler _explorer.CloseRequested, AddressOf OnExplorerCloseRequested
    End Sub

    ''' <summary>
    ''' Stored unsnapped; Render snaps it on every frame. ShowExplorer calls this before showing the
    ''' overlay, so the first frame does not fall back to the full overlay bounds.
    ''' </summary>
    Public Sub SetExplorerBoundsPx(boundsPx As SkiaSharp.SKRect)
        If _disposed OrElse _isClosing Then Exit Sub
        _explorerBoundsPx = boundsPx
    End Sub

    Private Sub OnExplorerCloseRequested(sender As Object, e As EventArgs)
        If _disposed OrElse _isClosing Then Exit Sub

        Try
            ' The close goes through the owner overlay rather than straight to OnClose.
            _ownerOverlay?.CloseInteractiveOverlay()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Passes the same owner to the layer and the explorer; OnOpen assigns it to the layer again.
    ''' </summary>
    Public Sub SetOverlayOwner(owner As OverlayService) Implements IOverlayOwnerAware.SetOverlayOwner
        If _disposed Then Exit Sub

        _ownerOverlay = owner
        _layer.Overlay = owner
        _explorer.SetOverlayService(owner)
    End Sub

    ''' <summary>
    ''' Taken together with the properties below, an outside click neither closes the overlay nor
    ''' reaches content behind it.
    ''' </summary>
    Public ReadOnly Property Kind As OverlayKind Implements IOverlayInputPolicy.Kind
        Get
            Return OverlayKind.Blocking
        End Get
    End Property

    Public ReadOnly Property BlocksInputBehind As Boolean Implements IOverlayInputPolicy.BlocksInputBehind
        Get
            Return True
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
            Return False
        End Get
    End Property

    Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IOverlayInputPolicy.SwallowOutsidePointer
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Asks for outside pointer capture only during a drag, so the drag keeps getting moves after
    ''' the pointer leaves the overlay.
    ''' </summary>
    Public ReadOnly Property WantsPointerCaptureOutside As Boolean Implements IOverlayInputPolicy.WantsPointerCaptureOutside
        Get
            If _disposed OrElse _isClosing Then Return False
            If _drag.IsDragging Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property RequiresPreciseHitTest As Boolean Implements IOverlayInputPolicy.RequiresPreciseHitTest
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Host and overlay are set on the layer again before the explorer gets focus, so keyboard and
    ''' text input are routed to it.
    ''' </summary>
    Public Sub OnOpen() Implements OverlayContent.OnOpen
        If _disposed OrElse _isClosing Then Exit Sub
        _layer.SetHost(_host)
        _layer.Overlay = _ownerOverlay
        _layer.FocusControl(_explorer)
        RequestInvalidate()
    End Sub

    Public Sub OnClose() Implements OverlayContent.OnClose
        If _disposed OrElse _isClosing Then Exit Sub
        ' Set before the callbacks below, so a re-entrant close request or input event during
        ' closing returns at once.
        _isClosing = True

        Dim ctx As ThemeContext = TryGetContext()
        If ctx IsNot Nothing Then
            Try
                _layer.HostLostFocus(ctx)
            Catch ex As Exception
            End Try
        End If

        Try
            ' When the service creates this content, this callback also invalidates after running
            ' the caller's own callback.
            _onClosed?.Invoke()
        Catch ex As Exception
        End Try

        RequestInvalidate()
    End Sub

    Public Sub Render(canvas As SkiaSharp.SKCanvas, bounds As SkiaSharp.SKRect, dpi As Single) Implements OverlayContent.Render
        If _disposed OrElse _isClosing OrElse canvas Is Nothing Then Exit Sub
        ' A surface of 1 pixel or less in either direction is not drawn at all.
        If bounds.Width <= 1 OrElse bounds.Height <= 1 Then Exit Sub

        Dim ctx As ThemeContext = TryGetContext()
        If ctx Is Nothing Then Exit Sub

        dpi = General.PixelSnap.SafeDpi(dpi)

        _boundsPx = General.PixelSnap.SnapRectHalf(bounds)

        ' With overlay bounds 0,0,800,600 and no explorer bounds set, the explorer fills those 800
        ' by 600 pixels.
        If _explorerBoundsPx.IsEmpty Then
            _explorerBoundsPx = General.PixelSnap.SnapRectHalf(bounds)
        End If

        Dim explorerPx As SkiaSharp.SKRect = General.PixelSnap.SnapRectHalf(_explorerBoundsPx)

        ' Logical bounds are pixels divided by dpi. For example, explorer pixels 150,75,1350,975
        ' at dpi 1.5 become 100,50,900,650.
        _explorer.BoundsLogical = New SkiaSharp.SKRect(explorerPx.Left / dpi,
                          explorerPx.Top / dpi,
                          explorerPx.Right / dpi,
                          explorerPx.Bottom / dpi)

        ' Save and RestoreToCount around the clip keep it from affecting later drawing on the
        ' canvas, even if the layer's render throws.
        Dim saveCount As Integer = canvas.Save()
        Try
            canvas.ClipRect(_boundsPx, SkiaSharp.SKClipOperation.Intersect, antialias:=True)
            _layer.Render(canvas, ctx)
        Finally
            canvas.RestoreToCount(saveCount)
        End Try
    End Sub

    Public Sub MouseMove(pt As SkiaSharp.SKPoint) Implements OverlayContent.MouseMove
        If _disposed OrElse _isClosing Then Exit Sub

        ' Remembered because MouseWheel carries no position.
        _lastPointerPx = pt

        If _drag.IsDragging Then
            ' The drag controller returns the explorer's new pixel rectangle from the pointer and
            ' the overlay bounds. The layer gets no move while dragging.
            _explorerBoundsPx = _drag.DragTo(pt, _boundsPx)
            RequestInvalidate()
            Exit Sub
        End If

        Dim ctx As ThemeContext = TryGetContext()
        If ctx Is Nothing Then Exit Sub

        Try
            _layer.MouseMove(ctx, ToLogicalPoint(ctx, pt))
        Catch ex As Exception
        End Try

        RequestInvalidate()
    End Sub

    Public Function MouseDown(pt As SkiaSharp.SKPoint, button As Windows.Forms.MouseButtons) As Boolean Implements OverlayContent.MouseDown
        If _disposed OrElse _isClosing Then Return False

        _lastPointerPx = pt

        ' A press inside the explorer rectangle is first offered to the drag controller, together
        ' with the explorer's LastShellResult and the mouse button. If a drag begins, the press
        ' counts as consumed and the layer never sees it.
        If Not _explorerBoundsPx.IsEmpty AndAlso _explorerBoundsPx.Contains(pt.X, pt.Y) Then
            If _drag.BeginDrag(pt, _explorer.LastShellResult, _explorerBoundsPx, button) Then
                Return True
            End If
        End If

        Dim ctx As ThemeContext = TryGetContext()
        If ctx Is Nothing Then Return False

        Try
            _layer.MouseDown(ctx, ToLogicalPoint(ctx, pt), CInt(button))
        Catch ex As Exception
        End Try

        RequestInvalidate()
        ' Returns False even when the layer handled the press; only the start of a drag reports
        ' True.
        Return False
    End Function

    Public Sub MouseUp(pt As SkiaSharp.SKPoint, button As Windows.Forms.MouseButtons) Implements OverlayContent.MouseUp
        If _disposed OrElse _isClosing Then Exit Sub

        _lastPointerPx = pt

        If _drag.IsDragging Then
            ' The release that ends a drag is not forwarded to the layer.
            _drag.EndDrag()
            RequestInvalidate()
            Exit Sub
        End If

        Dim ctx As ThemeContext = TryGetContext()
        If ctx Is Nothing Then Exit Sub

        Try
            _layer.MouseUp(ctx, ToLogicalPoint(ctx, pt), CInt(button))
        Catch ex As Exception
        End Try

        RequestInvalidate()
    End Sub

    Public Sub MouseWheel(delta As Integer) Implements OverlayContent.MouseWheel
        If _disposed OrElse _isClosing Then Exit Sub

        Dim ctx As ThemeContext = TryGetContext()
        If ctx Is Nothing Then Exit Sub

        Dim pt As SkiaSharp.SKPoint = _lastPointerPx
        ' A NaN point, or 0,0 once bounds are known (also the starting value), is treated as no
        ' pointer seen yet. For example, bounds 0,0,800,600 give the point 400,300.
        If Single.IsNaN(pt.X) OrElse Single.IsNaN(pt.Y) _
           OrElse (pt.X = 0 AndAlso pt.Y = 0 AndAlso Not _boundsPx.IsEmpty) Then
            pt = New SkiaSharp.SKPoint(_boundsPx.MidX, _boundsPx.MidY)
        End If

        Try
            _layer.MouseWheel(ctx, ToLogicalPoint(ctx, pt), delta)
        Catch ex As Exception
        End Try

        RequestInvalidate()
    End Sub

    Public Sub MouseLeave() Implements OverlayContent.MouseLeave
        ' A leave during a drag is ignored, because the drag keeps receiving moves through outside
        ' capture.
        If _disposed OrElse _isClosing OrElse _drag.IsDragging Then Exit Sub
        Dim ctx As ThemeContext = TryGetContext()
        If ctx Is Nothing Then Exit Sub

        Try
            _layer.MouseLeave(ctx)
        Catch ex As Exception
        End Try

        RequestInvalidate()
    End Sub

    Public Sub CancelInteraction() Implements OverlayContent.CancelInteraction
        If _disposed OrElse _isClosing Then Exit Sub

        ' The drag is cancelled before the context check, so it is cancelled even when no theme
        ' context is available.
        _drag.Cancel()

        Dim ctx As ThemeContext = TryGetContext()
        If ctx Is Nothing Then Exit Sub

        Try
            _layer.HostLostFocus(ctx)
        Catch ex As Exception
        End Try

        RequestInvalidate()
    End Sub

    Public Function KeyDown(keyCode As Windows.Forms.Keys) As Boolean Implements IOverlayKeyboardHandler.KeyDown
        If _disposed OrElse _isClosing Then Return False

        Dim ctx As ThemeContext = TryGetContext()
        If ctx Is Nothing Then Return False

        ' An exception from the layer counts as unhandled, so the key can fall through to the
        ' caller. Invalidation happens only for handled keys.
        Dim handled As Boolean = False
        Try
            handled = _layer.KeyDown(ctx, keyCode)
        Catch ex As Exception
            handled = False
        End Try

        If handled Then RequestInvalidate()
        Return handled
    End Function

    Public Function KeyUp(keyCode As Windows.Forms.Keys) As Boolean Implements IOverlayKeyboardHandler.KeyUp
        If _disposed OrElse _isClosing Then Return False

        Dim ctx As ThemeContext = TryGetContext()
        If ctx Is Nothing Then Return False

        Dim handled As Boolean = False
        Try
            handled = _layer.KeyUp(ctx, keyCode)
        Catch ex As Exception
            handled = False
        End Try

        If handled Then RequestInvalidate()
        Return handled
    End Function

    Public Function TextInput(text As String) As Boolean Implements IOverlayTextInputHandler.TextInput
        If _disposed OrElse _isClosing Then Return False
        ' Null or empty text is reported as unhandled without reaching the layer.
        If String.IsNullOrEmpty(text) Then Return False

        Dim ctx As ThemeContext = TryGetContext()
        If ctx Is Nothing Then Return False

        Dim handled As Boolean = False
        Try
            handled = _layer.TextInput(ctx, text)
        Catch ex As Exception
            handled = False
        End Try

        If handled Then RequestInvalidate()
        Return handled
    End Function

    ''' <summary>
    ''' Any failure in the host lookup becomes Nothing, and every caller skips its work for that
    ''' event.
    ''' </summary>
    Private Function TryGetContext() As ThemeContext
        Try
            Return _host.TryGetContext()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' With no context, dpi stays 1 and the point is unchanged. Otherwise, for example, pixel point
    ''' 300,150 at dpi 1.5 becomes 200,100.
    ''' </summary>
    Private Shared Function ToLogicalPoint(ctx As ThemeContext, surfacePointPx As SkiaSharp.SKPoint) As SkiaSharp.SKPoint
        Dim dpi As Single = 1.0F
        If ctx IsNot Nothing Then dpi = General.PixelSnap.SafeDpi(ctx.Dpi)
        Return New SkiaSharp.SKPoint(surfacePointPx.X / dpi, surfacePointPx.Y / dpi)
    End Function

    Private Sub RequestInvalidate()
        Try
            _invalidate()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' _disposed is set first so every entry point returns from here on. The explorer given to the
    ''' constructor is disposed too, so this content owns it. Each step has its own Try, so one
    ''' failure does not skip the rest.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Exit Sub
        _disposed = True

        Dim ctx As ThemeContext = TryGetContext()
        If ctx IsNot Nothing Then
            Try
                _layer.HostLostFocus(ctx)
            Catch ex As Exception
            End Try
        End If

        Try
            ' Unhooked before the explorer is disposed so no close request arrives after teardown.
            RemoveHandler _explorer.CloseRequested, AddressOf OnExplorerCloseRequested
        Catch ex As Exception
        End Try

        Try
            _layer.Dispose()
        Catch ex As Exception
        End Try

        Try
            _explorer.Dispose()
        Catch ex As Exception
        End Try

        _drag.Cancel()
        _ownerOverlay = Nothing
    End Sub


End Class

''' <summary>
''' Shows one explorer at a time on a shared OverlayService, closing whatever child popup or
''' interactive overlay is already there.
''' </summary>
Public NotInheritable Class DRAVOLIOFileExplorerOverlayService

    Private ReadOnly _overlay As OverlayService
    Private ReadOnly _host As ThemeHost
    Private ReadOnly _invalidate As Action

    Public Sub New(overlay As OverlayService,
                   host As ThemeHost,
                   invalidate As Action)

        If overlay Is Nothing Then
            Throw New ArgumentNullException(NameOf(overlay))
        End If
        If host Is Nothing Then
            Throw New ArgumentNullException(NameOf(host))
        End If

        _overlay = overlay
        _host = host
        ' Replaced by a no-op when Nothing.
        _invalidate = If(invalidate, Sub()
                                     End Sub)
    End Sub

    ''' <summary>
    ''' Returns the new view even when ShowExplorer exits early because of too-small bounds; in that
    ''' case nothing is shown or disposed.
    ''' </summary>
    Public Function ShowDefaultComputerRoot(explorerBoundsPx As SkiaSharp.SKRect,
                                            overlayBoundsPx As SkiaSharp.SKRect,
                                            Optional onClosed As Action = Nothing,
                                            Optional transition As OverlayTransitionOptions = Nothing) As DRAVOLIOFileExplorerView

        Dim explorer As New DRAVOLIOFileExplorerView()
        explorer.LoadDefaultComputerRoot()
        ShowExplorer(explorer, explorerBoundsPx, overlayBoundsPx, onClosed, transition)
        Return explorer
    End Function

    Public Sub ShowExplorer(explorer As DRAVOLIOFileExplorerView,
                            explorerBoundsPx As SkiaSharp.SKRect,
                            overlayBoundsPx As SkiaSharp.SKRect,
                            Optional onClosed As Action = Nothing,
                            Optional transition As OverlayTransitionOptions = Nothing)

        If explorer Is Nothing Then
            Throw New ArgumentNullException(NameOf(explorer))
        End If

        ' A rectangle that is empty, or 1 pixel or less in width or height, makes the call do
        ' nothing, and any overlay already open stays open.
        If explorerBoundsPx.IsEmpty OrElse explorerBoundsPx.Width <= 1 OrElse explorerBoundsPx.Height <= 1 Then Exit Sub
        If overlayBoundsPx.IsEmpty OrElse overlayBoundsPx.Width <= 1 OrElse overlayBoundsPx.Height <= 1 Then Exit Sub

        ' Clears the previous overlay before the new content is built, so an earlier explorer does
        ' not stay open underneath.
        CloseExistingExplorerSlot()

        Dim overlayContent As New DRAVOLIOFileExplorerOverlayContent(
            explorer,
            _host,
            _invalidate,
            Sub()
                ' Finally makes the repaint run even if the caller's callback throws. The
                ' exception then reaches OnClose, which swallows it.
                Try
                    If onClosed IsNot Nothing Then onClosed()
                Finally
                    _invalidate()
                End Try
            End Sub)

        overlayContent.SetExplorerBoundsPx(explorerBoundsPx)

        ' The transition may be Nothing; it is passed on unchanged.
        _overlay.ShowInteractiveOverlay(overlayContent, overlayBoundsPx, transition)
        _invalidate()

    End Sub

    Public Sub Close()
        ' The same teardown used before showing a new explorer, followed by a repaint.
        CloseExistingExplorerSlot()
        _invalidate()
    End Sub

    Private Shared Function InflatePx(r As SkiaSharp.SKRect, padPx As Single) As SkiaSharp.SKRect
        If r.IsEmpty OrElse r.Width <= 1 OrElse r.Height <= 1 Then Return SkiaSharp.SKRect.Empty
        Return New SkiaSharp.SKRect(r.Left - padPx, r.Top - padPx, r.Right + padPx, r.Bottom + padPx)
    End Function

    ''' <summary>
    ''' The child popup is closed before the interactive overlay. Each call has its own Try, so a
    ''' failure in the first still lets the second run.
    ''' </summary>
    Private Sub CloseExistingExplorerSlot()
        Try
            If _overlay.HasChildPopupOverlay Then
                _overlay.CloseChildPopupOverlay()
            End If
        Catch ex As Exception
        End Try

        Try
            If _overlay.HasInteractiveOverlay Then
                _overlay.CloseInteractiveOverlay()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class



''' <summary>
''' Drives a drop-down menu anchored under the command bar's view button. The menu sets the list's
''' view mode and reports a real change through navigationStateChanged.
''' </summary>
Friend NotInheritable Class DRAVOLIOFileExplorerViewModeMenuController
    Implements IDisposable

    Private ReadOnly _getOverlay As Func(Of OverlayService)
    Private ReadOnly _getContext As Func(Of ThemeContext)
    Private ReadOnly _getViewportPx As Func(Of ThemeContext, SkiaSharp.SKRect)
    Private ReadOnly _commandBar As DRAVOLIOFileExplorerNavigationBar
    Private ReadOnly _list As DRAVOLIOListView
    Private ReadOnly _invalidate As Action
    Private ReadOnly _navigationStateChanged As Action

    ''' <summary>
    ''' Created on first use, because the overlay getter may not return an overlay yet. It stays
    ''' Nothing, and each Toggle tries again, until the getter returns one.
    ''' </summary>
    Private _menuService As Components.DropDownMenu.DropDownMenuPopupService
    Private _disposed As Boolean

    Public Sub New(getOverlay As Func(Of OverlayService),
                   getContext As Func(Of ThemeContext),
                   getViewportPx As Func(Of ThemeContext, SkiaSharp.SKRect),
                   commandBar As DRAVOLIOFileExplorerNavigationBar,
                   list As DRAVOLIOListView,
                   invalidate As Action,
                   navigationStateChanged As Action)

        If getOverlay Is Nothing Then Throw New ArgumentNullException(NameOf(getOverlay))
        If getContext Is Nothing Then Throw New ArgumentNullException(NameOf(getContext))
        If getViewportPx Is Nothing Then Throw New ArgumentNullException(NameOf(getViewportPx))
        If commandBar Is Nothing Then Throw New ArgumentNullException(NameOf(commandBar))
        If list Is Nothing Then Throw New ArgumentNullException(NameOf(list))

        _getOverlay = getOverlay
        _getContext = getContext
        _getViewportPx = getViewportPx
        _commandBar = commandBar
        _list = list
        _invalidate = If(invalidate, Sub()
                                     End Sub)
        ' Like _invalidate, replaced by a no-op so a mode change can always call it.
        _navigationStateChanged = If(navigationStateChanged, Sub()
                                                             End Sub)
    End Sub

    Public Sub Toggle()
        If _disposed Then Exit Sub

        Dim menuService As Components.DropDownMenu.DropDownMenuPopupService = EnsureMenuService()
        If menuService Is Nothing Then Exit Sub

        ' A second Toggle while the menu is open closes it instead of opening another.
        If menuService.IsOpen Then
            menuService.Close()
            RequestInvalidate()
            Exit Sub
        End If

        Dim ctx As ThemeContext = SafeGetContext()
        If ctx Is Nothing Then Exit Sub

        Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
        Dim anchorRectPx As SkiaSharp.SKRect = ResolveViewButtonAnchorRectPx(dpi)
        ' Without a usable view button rectangle, no menu is shown.
        If anchorRectPx.IsEmpty Then Exit Sub

        menuService.Show(
            anchorRectPx,
            Sub(m As Components.DropDownMenu.DropDownMenuBuilder)
                ' The fourth argument is True only for the item that matches the list's current
                ' view mode. The command ids here must match the cases in ExecuteViewModeCommand.
                m.Action("Details", "view.details", Nothing, (_list.ViewMode = DRAVOLIOListViewMode.Details), True, "", Components.DropDownMenu.DropDownMenuItemIntent.Default)
                m.Action("List", "view.list", Nothing, (_list.ViewMode = DRAVOLIOListViewMode.List), True, "", Components.DropDownMenu.DropDownMenuItemIntent.Default)
                m.Action("Tiles", "view.tiles", Nothing, (_list.ViewMode = DRAVOLIOListViewMode.Tiles), True, "", Components.DropDownMenu.DropDownMenuItemIntent.Default)
                m.Action("Large icons", "view.large_icons", Nothing, (_list.ViewMode = DRAVOLIOListViewMode.LargeIcon), True, "", Components.DropDownMenu.DropDownMenuItemIntent.Default)
            End Sub,
            AddressOf ExecuteViewModeCommand,
            Nothing)

        RequestInvalidate()
    End Sub

    Public Sub Close()
        ' Does nothing before the menu service exists or after Dispose.
        If _disposed OrElse _menuService Is Nothing Then Exit Sub

        Try
            _menuService.Close()
        Catch ex As Exception
        End Try

        RequestInvalidate()
    End Sub

    Private Function EnsureMenuService() As Components.DropDownMenu.DropDownMenuPopupService
        If _disposed Then Return Nothing
        If _menuService IsNot Nothing Then Return _menuService

        Dim overlay As OverlayService = Nothing
        Try
            ' A getter that throws is treated like one that returns Nothing, and no service is
            ' created.
            overlay = _getOverlay()
        Catch ex As Exception
            overlay = Nothing
        End Try

        If overlay Is Nothing Then Return Nothing

        ' The service gets functions, not values, so the context and viewport are read again each
        ' time it needs them. A failure gives Nothing or an empty rectangle.
        _menuService = New Components.DropDownMenu.DropDownMenuPopupService(
            overlay,
            Function()
                Return SafeGetContext()
            End Function,
            Function()
                Dim ctx As ThemeContext = SafeGetContext()
                If ctx Is Nothing Then Return SkiaSharp.SKRect.Empty

                Try
                    Return _getViewportPx(ctx)
                Catch ex As Exception
                    Return SkiaSharp.SKRect.Empty
                End Try
            End Function)

        Return _menuService
    End Function

    Private Function SafeGetContext() As ThemeContext
        Try
            Return _getContext()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub ExecuteViewModeCommand(commandId As String)
        If _disposed Then Exit Sub

        ' A null id becomes an empty string and surrounding spaces are trimmed, so " view.tiles "
        ' selects Tiles. Unknown ids leave without a repaint.
        Dim safeCommand As String = If(commandId, String.Empty).Trim()
        Dim targetMode As DRAVOLIOListViewMode = _list.ViewMode

        Select Case safeCommand
            Case "view.details"
                targetMode = DRAVOLIOListViewMode.Details
            Case "view.list"
                targetMode = DRAVOLIOListViewMode.List
            Case "view.tiles"
                targetMode = DRAVOLIOListViewMode.Tiles
            Case "view.large_icons"
                targetMode = DRAVOLIOListViewMode.LargeIcon
            Case Else
                Exit Sub
        End Select

        ' navigationStateChanged runs only when the mode actually changes; choosing the current
        ' mode only repaints.
        If _list.ViewMode <> targetMode Then
            _list.ViewMode = targetMode
            _navigationStateChanged()
        End If

        RequestInvalidate()
    End Sub

    Private Function ResolveViewButtonAnchorRectPx(dpi As Single) As SkiaSharp.SKRect
        dpi = General.PixelSnap.SafeDpi(dpi)

        If _commandBar.ViewButton Is Nothing Then Return SkiaSharp.SKRect.Empty

        ' Logical bounds are scaled by dpi. For example, 10,4,42,28 at dpi 2 becomes 20,8,84,56
        ' before half-pixel snapping.
        Dim b As SkiaSharp.SKRect = _commandBar.ViewButton.BoundsLogical
        If b.IsEmpty OrElse b.Width <= 1 OrElse b.Height <= 1 Then Return SkiaSharp.SKRect.Empty

        Return General.PixelSnap.SnapRectHalf(New SkiaSharp.SKRect(
            b.Left * dpi,
            b.Top * dpi,
            b.Right * dpi,
            b.Bottom * dpi))
    End Function

    Private Sub RequestInvalidate()
        Try
            _invalidate()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The menu is closed and dropped. With _disposed set, Toggle, Close and commands do nothing
    ''' from then on.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Exit Sub
        _disposed = True

        Try
            If _menuService IsNot Nothing Then _menuService.Close()
        Catch ex As Exception
        End Try

        _menuService = Nothing
    End Sub
End Class


Public NotInheritable Class FilePickerOverlayResultEventArgs
    Inherits EventArgs

    Public ReadOnly Property Mode As FileSystem.FilePickerMode
    Public ReadOnly Property Result As FileSystem.FilePickerResult

    Public Sub New(mode As FileSystem.FilePickerMode,
                   result As FileSystem.FilePickerResult)

        Me.Mode = mode
        ' Result is never Nothing; a missing result is replaced by a new FilePickerResult.
        Me.Result = If(result, New FileSystem.FilePickerResult())

    End Sub

End Class

End Namespace
