' Takes mouse, keyboard, focus and IME input from one SKGLControl and routes it through a
' DRAVOLIOSkiaInputRoutingPipeline that holds float, top-bar, composition, application-scroll and
' controls participants. Each participant wraps a bridge, and the outside attaches routers, the
' top bar and the float runtime to these bridges through this class. Each pointer entry point
' follows the same steps. It first raises its own event to outside subscribers, then routes a
' pointer argument object through the pipeline, then resyncs the horizontal resize cursor.
' Disposing the control disposes this coordinator, which releases capture, unhooks the control and
' clears the bridges.
Imports System.ComponentModel
Imports Microsoft.VisualBasic.CompilerServices
Imports ZenleNor
Imports ZenleNor.Components
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Theming
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports System.Windows.Forms
Namespace ZenleNor.Host
''' <summary>
''' After Dispose, every Friend entry point that checks _disposed returns at once, and the Boolean
''' ones return False, so late input or attach calls from the host are ignored instead of reaching
''' cleared bridges.
''' </summary>
Friend NotInheritable Class DRAVOLIOSkiaRootInputCoordinator
    Implements IDisposable

    ''' <summary>
    ''' These events fire before the pipeline sees the input. Subscriber exceptions are caught, so a
    ''' failing subscriber never stops routing.
    ''' </summary>
    Friend Event PointerMoved(clientX As Single, clientY As Single)
    Friend Event PointerDown(clientX As Single, clientY As Single, button As MouseButtons)
    Friend Event PointerUp(clientX As Single, clientY As Single, button As MouseButtons)
    Friend Event PointerWheel(clientX As Single, clientY As Single, delta As Integer)
    Friend Event PointerLeft()
    Friend Event HostFocusLost()

    Private ReadOnly _sk As SKGLControl
    Private ReadOnly _host As ThemeHost
    Private ReadOnly _topBarInput As DRAVOLIOSkiaTopBarInputBridge
    Private ReadOnly _floatInput As DRAVOLIOSkiaFloatInputBridge
    Private ReadOnly _compositionInput As DRAVOLIOSkiaCompositionInputBridge
    Private ReadOnly _applicationScrollInput As DRAVOLIOSkiaApplicationScrollInputBridge
    Private ReadOnly _pipeline As DRAVOLIOSkiaInputRoutingPipeline
    Private ReadOnly _invalidate As Action
    Private _disposed As Boolean
    ''' <summary>
    ''' Set only by Hook and cleared only by Unhook, so attaching twice cannot subscribe the
    ''' control's events twice.
    ''' </summary>
    Private _hooked As Boolean
    ''' <summary>
    ''' Non-Nothing only between AttachNativeInput and DetachNativeInput. It forwards Win32 messages
    ''' from _sk to ProcessWin32ImeMessage.
    ''' </summary>
    Private _imeMessageSink As DRAVOLIOWin32MessageSink
    Private _mouseDown As Boolean

    ''' <summary>
    ''' Throws for a null control, host or controls layer. resizePulseProvider is passed to the
    ''' pipeline unchecked. With autoHookInput False, nothing listens to the control until
    ''' AttachNativeInput is called.
    ''' </summary>
    Friend Sub New(sk As SKGLControl, host As ThemeHost, controls As DRAVOLIOSkiaWinFormsControlsLayer, resizePulseProvider As Func(Of Boolean), invalidate As Action, Optional autoHookInput As Boolean = True)
        If sk Is Nothing Then
            Throw New ArgumentNullException(NameOf(sk))
        End If
        If host Is Nothing Then
            Throw New ArgumentNullException(NameOf(host))
        End If
        If controls Is Nothing Then
            Throw New ArgumentNullException(NameOf(controls))
        End If

        _sk = sk
        _host = host
        _topBarInput = New DRAVOLIOSkiaTopBarInputBridge(_sk, _host)
        _floatInput = New DRAVOLIOSkiaFloatInputBridge(_host)
        _compositionInput = New DRAVOLIOSkiaCompositionInputBridge()
        _applicationScrollInput = New DRAVOLIOSkiaApplicationScrollInputBridge()
        ' A null invalidate callback becomes an empty lambda, so RequestInvalidate and the
        ' pipeline can always call it without a null check.
        _invalidate = If(invalidate, Sub()
                                     End Sub)
        ' The pipeline is built after the bridges and before any participant is registered,
        ' because RegisterDefaultParticipants needs it.
        _pipeline = New DRAVOLIOSkiaInputRoutingPipeline(_sk, resizePulseProvider, _invalidate)
        RegisterDefaultParticipants(controls)
        If autoHookInput Then
            AttachNativeInput()
        End If
    End Sub

    ''' <summary>
    ''' The pipeline receives the five participants in this call order: float, top bar, composition,
    ''' application scroll, then the controls layer. Keep this sequence in mind when inserting a new
    ''' participant.
    ''' </summary>
    Private Sub RegisterDefaultParticipants(controls As DRAVOLIOSkiaWinFormsControlsLayer)
        _pipeline.Register(New DRAVOLIOSkiaFloatInputParticipant(_floatInput, _sk))
        _pipeline.Register(New DRAVOLIOSkiaTopBarInputParticipant(_topBarInput))
        _pipeline.Register(New DRAVOLIOSkiaCompositionInputParticipant(_compositionInput, _sk))
        _pipeline.Register(New DRAVOLIOSkiaApplicationScrollInputParticipant(_applicationScrollInput, _sk))
        _pipeline.Register(New DRAVOLIOSkiaControlsInputParticipant(_sk, _host, controls))
    End Sub

    ''' <summary>
    ''' Hands the six composition delegates to the composition bridge. They take integer client
    ''' coordinates and return Boolean.
    ''' </summary>
    Friend Sub AttachCompositionPointerRouter(pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean),
                                              pointerMove As Func(Of Integer, Integer, Boolean),
                                              pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean),
                                              pointerWheel As Func(Of Integer, Integer, Integer, Boolean),
                                              pointerLeave As Func(Of Boolean),
                                              pointerCancel As Func(Of Boolean))
        If _disposed Then
            Return
        End If
        _compositionInput.AttachRouter(pointerDown, pointerMove, pointerUp, pointerWheel, pointerLeave, pointerCancel)
    End Sub

    ''' <summary>
    ''' The owner object is stored with the delegates so that ClearApplicationScrollPointerRouter
    ''' can be called with the same owner. wantsPointer and hasCapture are extra to this router and
    ''' are not part of the composition router.
    ''' </summary>
    Friend Sub AttachApplicationScrollPointerRouter(owner As Object,
                                                    pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean),
                                                    pointerMove As Func(Of Integer, Integer, Boolean),
                                                    pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean),
                                                    pointerWheel As Func(Of Integer, Integer, Integer, Boolean),
                                                    pointerLeave As Func(Of Boolean),
                                                    pointerCancel As Func(Of Boolean),
                                                    wantsPointer As Func(Of Integer, Integer, Boolean),
                                                    hasCapture As Func(Of Boolean))
        If _disposed Then
            Return
        End If
        _applicationScrollInput.AttachRouter(owner, pointerDown, pointerMove, pointerUp, pointerWheel, pointerLeave, pointerCancel, wantsPointer, hasCapture)
    End Sub

    ''' <summary>
    ''' Forwards the owner to the bridge. What happens when the owner differs from the attached one
    ''' is decided there.
    ''' </summary>
    Friend Sub ClearApplicationScrollPointerRouter(owner As Object)
        If _disposed Then
            Return
        End If
        _applicationScrollInput.ClearRouter(owner)
    End Sub

    ''' <summary>
    ''' Binds the top bar and its logical-rect provider to the top-bar bridge, then requests a
    ''' repaint so the new bar is drawn.
    ''' </summary>
    Friend Sub AttachTopBar(topBar As DRAVOLIOTopBarComponent, getTopBarLogicalRect As Func(Of SKRect))
        If _disposed Then
            Return
        End If
        _topBarInput.Attach(topBar, getTopBarLogicalRect)
        RequestInvalidate()
    End Sub

    Friend Sub DetachTopBar(topBar As DRAVOLIOTopBarComponent)
        If _disposed Then
            Return
        End If
        _topBarInput.Detach(topBar)
        RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Both steps are idempotent. Handlers are added only when _hooked is False, and a sink is
    ''' created only when none exists, so repeated calls are harmless.
    ''' </summary>
    Friend Sub AttachNativeInput()
        If _disposed Then
            Return
        End If

        If Not _hooked Then
            Hook()
        End If
        If _imeMessageSink Is Nothing Then
            _imeMessageSink = New DRAVOLIOWin32MessageSink(_sk, AddressOf ProcessWin32ImeMessage)
        End If
    End Sub

    ''' <summary>
    ''' Not guarded by _disposed, because Dispose calls it before setting the flag. It also still
    ''' works after Dispose. The sink field is cleared even if its Dispose throws, so a later
    ''' AttachNativeInput creates a fresh sink.
    ''' </summary>
    Friend Sub DetachNativeInput()
        If _imeMessageSink IsNot Nothing Then
            Try
                _imeMessageSink.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try
            _imeMessageSink = Nothing
        End If
        Unhook()
    End Sub

    ''' <summary>
    ''' Subscribes thirteen control events. Disposed is among them, so the coordinator's lifetime
    ''' follows the control's lifetime.
    ''' </summary>
    Private Sub Hook()
        If _hooked Then
            Return
        End If

        AddHandler _sk.MouseMove, AddressOf OnSkMouseMove
        AddHandler _sk.MouseDown, AddressOf OnSkMouseDown
        AddHandler _sk.MouseUp, AddressOf OnSkMouseUp
        AddHandler _sk.MouseWheel, AddressOf OnSkMouseWheel
        AddHandler _sk.MouseEnter, AddressOf OnSkMouseEnter
        AddHandler _sk.MouseLeave, AddressOf OnSkMouseLeave
        AddHandler _sk.GotFocus, AddressOf OnSkGotFocus
        AddHandler _sk.VisibleChanged, AddressOf OnSkVisibleChanged
        AddHandler _sk.KeyDown, AddressOf OnSkKeyDown
        AddHandler _sk.KeyUp, AddressOf OnSkKeyUp
        AddHandler _sk.KeyPress, AddressOf OnSkKeyPress
        AddHandler _sk.LostFocus, AddressOf OnSkLostFocus
        AddHandler _sk.Disposed, AddressOf OnSkDisposed
        _hooked = True
    End Sub

    ''' <summary>
    ''' Removals sit in separate Try blocks so one failure does not leave the rest subscribed. Where
    ''' two or three removals share a block, an exception in the first skips the others in that
    ''' block. _hooked is cleared at the end in every case.
    ''' </summary>
    Private Sub Unhook()
        If Not _hooked Then
            Return
        End If

        Try
            RemoveHandler _sk.MouseMove, AddressOf OnSkMouseMove
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
        End Try
        Try
            RemoveHandler _sk.MouseDown, AddressOf OnSkMouseDown
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
        End Try
        Try
            RemoveHandler _sk.MouseUp, AddressOf OnSkMouseUp
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
        End Try
        Try
            RemoveHandler _sk.MouseWheel, AddressOf OnSkMouseWheel
            RemoveHandler _sk.MouseEnter, AddressOf OnSkMouseEnter
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
        End Try
        Try
            RemoveHandler _sk.MouseLeave, AddressOf OnSkMouseLeave
            RemoveHandler _sk.GotFocus, AddressOf OnSkGotFocus
            RemoveHandler _sk.VisibleChanged, AddressOf OnSkVisibleChanged
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
        End Try
        Try
            RemoveHandler _sk.KeyDown, AddressOf OnSkKeyDown
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
        End Try
        Try
            RemoveHandler _sk.KeyUp, AddressOf OnSkKeyUp
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
        End Try
        Try
            RemoveHandler _sk.KeyPress, AddressOf OnSkKeyPress
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
        End Try
        Try
            RemoveHandler _sk.LostFocus, AddressOf OnSkLostFocus
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
        End Try
        Try
            RemoveHandler _sk.Disposed, AddressOf OnSkDisposed
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
        End Try
        _hooked = False
    End Sub

    Private Sub OnSkMouseMove(sender As Object, e As MouseEventArgs)
        MouseMove(e)
    End Sub

    Private Sub OnSkMouseDown(sender As Object, e As MouseEventArgs)
        MouseDown(e)
    End Sub

    Private Sub OnSkMouseUp(sender As Object, e As MouseEventArgs)
        MouseUp(e)
    End Sub

    Private Sub OnSkMouseWheel(sender As Object, e As MouseEventArgs)
        MouseWheel(e)
    End Sub

    ''' <summary>
    ''' Entering, gaining focus and becoming visible all force a resync from the real cursor
    ''' position, because the pipeline may hold a stale pointer state from while the control was not
    ''' receiving mouse messages.
    ''' </summary>
    Private Sub OnSkMouseEnter(sender As Object, e As EventArgs)
        SyncMouseFromCursor(True)
    End Sub

    Private Sub OnSkGotFocus(sender As Object, e As EventArgs)
        SyncMouseFromCursor(True)
    End Sub

    Private Sub OnSkVisibleChanged(sender As Object, e As EventArgs)
        ' Only a change to visible triggers a resync; hiding the control does nothing here.
        If _sk IsNot Nothing AndAlso _sk.Visible Then SyncMouseFromCursor(True)
    End Sub

    Private Sub OnSkMouseLeave(sender As Object, e As EventArgs)
        MouseLeave()
    End Sub

    Private Sub OnSkKeyDown(sender As Object, e As KeyEventArgs)
        KeyDown(e)
    End Sub

    Private Sub OnSkKeyUp(sender As Object, e As KeyEventArgs)
        KeyUp(e)
    End Sub

    Private Sub OnSkKeyPress(sender As Object, e As KeyPressEventArgs)
        KeyPress(e)
    End Sub

    Private Sub OnSkLostFocus(sender As Object, e As EventArgs)
        HostLostFocus()
    End Sub

    ''' <summary>
    ''' Runs when the control itself is disposed. Dispose then unhooks, which removes this handler
    ''' too.
    ''' </summary>
    Private Sub OnSkDisposed(sender As Object, e As EventArgs)
        Dispose()
    End Sub

    Friend Sub AttachFloatRuntime(runtime As DRAVOLIOFloatRuntime)
        If _disposed Then
            Return
        End If
        _floatInput.AttachRuntime(runtime)
        RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Clears the local button-down flag before asking the pipeline to drop every capture, then
    ''' refreshes the resize cursor.
    ''' </summary>
    Friend Sub ForceReleaseAllCapture()
        If _disposed Then
            Return
        End If
        _mouseDown = False
        _pipeline.ForceReleaseAllCapture()
        SyncResizeCursorIntent()
    End Sub

    ''' <summary>
    ''' Defaults to an unforced sync. The enter, focus and visible handlers pass True.
    ''' </summary>
    Friend Sub SyncMouseFromCursor(Optional force As Boolean = False)
        If _disposed Then
            Return
        End If
        _pipeline.SyncMouseFromCursor(force)
        SyncResizeCursorIntent()
    End Sub

    ''' <summary>
    ''' Movement is not filtered by button. The event gets the raw client X and Y, while the
    ''' pipeline gets those plus the screen cursor position.
    ''' </summary>
    Friend Sub MouseMove(e As MouseEventArgs)
        If _disposed OrElse e Is Nothing Then
            Return
        End If
        RaisePointerMoved(e.X, e.Y)
        _pipeline.RoutePointerMove(CreatePointerArgs(e))
        SyncResizeCursorIntent()
    End Sub

    ''' <summary>
    ''' Buttons other than Left, Right and Middle, such as XButton1, are dropped before any event is
    ''' raised. Focus is taken before routing, so the surface already has keyboard focus when
    ''' participants see the press.
    ''' </summary>
    Friend Sub MouseDown(e As MouseEventArgs)
        If _disposed OrElse e Is Nothing OrElse Not IsSupportedPointerButton(e.Button) Then
            Return
        End If
        RaisePointerDown(e.X, e.Y, e.Button)
        _mouseDown = True
        FocusSurface()
        _pipeline.RoutePointerDown(CreatePointerArgs(e))
        SyncResizeCursorIntent()
    End Sub

    ''' <summary>
    ''' Uses the same button filter as MouseDown, so a press and release with an unsupported button
    ''' never reach subscribers or the pipeline.
    ''' </summary>
    Friend Sub MouseUp(e As MouseEventArgs)
        If _disposed OrElse e Is Nothing OrElse Not IsSupportedPointerButton(e.Button) Then
            Return
        End If
        RaisePointerUp(e.X, e.Y, e.Button)
        _mouseDown = False
        _pipeline.RoutePointerUp(CreatePointerArgs(e))
        SyncResizeCursorIntent()
    End Sub

    ''' <summary>
    ''' Has no button filter. Delta is passed through unchanged, for example 120 or -120 for one
    ''' standard notch in WinForms.
    ''' </summary>
    Friend Sub MouseWheel(e As MouseEventArgs)
        If _disposed OrElse e Is Nothing Then
            Return
        End If
        RaisePointerWheel(e.X, e.Y, e.Delta)
        _pipeline.RoutePointerWheel(CreatePointerArgs(e))
        SyncResizeCursorIntent()
    End Sub

    ''' <summary>
    ''' Tells subscribers and then the pipeline that the pointer left the control.
    ''' </summary>
    Friend Sub MouseLeave()
        If _disposed Then
            Return
        End If
        RaisePointerLeft()
        _pipeline.RoutePointerLeave()
        SyncResizeCursorIntent()
    End Sub

    ''' <summary>
    ''' Reached from the control's LostFocus handler. It clears the button-down flag so a press is
    ''' not considered held across focus loss.
    ''' </summary>
    Friend Sub HostLostFocus()
        If _disposed Then
            Return
        End If
        RaiseHostFocusLost()
        _mouseDown = False
        _pipeline.HostLostFocus()
        SyncResizeCursorIntent()
    End Sub

    ''' <summary>
    ''' Returns the pipeline's routed result. The control's KeyDown handler discards it, so only
    ''' direct callers can act on the Boolean.
    ''' </summary>
    Friend Function KeyDown(e As KeyEventArgs) As Boolean
        If _disposed OrElse e Is Nothing Then
            Return False
        End If
        Dim routed = _pipeline.RouteKeyDown(e)
        SyncResizeCursorIntent()
        Return routed
    End Function

    Friend Function KeyUp(e As KeyEventArgs) As Boolean
        If _disposed OrElse e Is Nothing Then
            Return False
        End If
        Dim routed = _pipeline.RouteKeyUp(e)
        SyncResizeCursorIntent()
        Return routed
    End Function

    ''' <summary>
    ''' Character input goes to RouteTextInput, while key down and up use their own routes.
    ''' </summary>
    Friend Function KeyPress(e As KeyPressEventArgs) As Boolean
        If _disposed OrElse e Is Nothing Then
            Return False
        End If
        Dim routed = _pipeline.RouteTextInput(e)
        SyncResizeCursorIntent()
        Return routed
    End Function

    ''' <summary>
    ''' Message is a structure, so it has no null check. The result is returned to the message sink
    ''' that called this method.
    ''' </summary>
    Friend Function ProcessWin32ImeMessage(m As Message) As Boolean
        If _disposed Then
            Return False
        End If
        Dim routed = _pipeline.RouteWin32ImeMessage(m)
        SyncResizeCursorIntent()
        Return routed
    End Function

    ''' <summary>
    ''' The exception is logged with a label such as
    ''' "DRAVOLIOSkiaRootInputCoordinator.PointerMoved". Subscribers after the throwing one in the
    ''' multicast list do not run for that event.
    ''' </summary>
    Private Sub RaisePointerMoved(clientX As Single, clientY As Single)
        Try
            RaiseEvent PointerMoved(clientX, clientY)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOSkiaRootInputCoordinator) & "." & NameOf(PointerMoved))
        End Try
    End Sub

    Private Sub RaisePointerDown(clientX As Single, clientY As Single, button As MouseButtons)
        Try
            RaiseEvent PointerDown(clientX, clientY, button)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOSkiaRootInputCoordinator) & "." & NameOf(PointerDown))
        End Try
    End Sub

    Private Sub RaisePointerUp(clientX As Single, clientY As Single, button As MouseButtons)
        Try
            RaiseEvent PointerUp(clientX, clientY, button)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOSkiaRootInputCoordinator) & "." & NameOf(PointerUp))
        End Try
    End Sub

    Private Sub RaisePointerWheel(clientX As Single, clientY As Single, delta As Integer)
        Try
            RaiseEvent PointerWheel(clientX, clientY, delta)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOSkiaRootInputCoordinator) & "." & NameOf(PointerWheel))
        End Try
    End Sub

    Private Sub RaisePointerLeft()
        Try
            RaiseEvent PointerLeft()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOSkiaRootInputCoordinator) & "." & NameOf(PointerLeft))
        End Try
    End Sub

    Private Sub RaiseHostFocusLost()
        Try
            RaiseEvent HostFocusLost()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOSkiaRootInputCoordinator) & "." & NameOf(HostFocusLost))
        End Try
    End Sub

    ''' <summary>
    ''' The coordinates are not used. The answer depends only on whether the float bridge reports
    ''' any blocking float, so every point gets the same result.
    ''' </summary>
    Friend Function IsPointerBlockedByModalFloat(clientX As Single, clientY As Single) As Boolean
        If _disposed Then
            Return False
        End If
        Return _floatInput.HasBlockingFloat()
    End Function

    ''' <summary>
    ''' Unlike the modal check, this passes the client point to the float bridge as an SKPoint, so
    ''' the result can differ per position.
    ''' </summary>
    Friend Function IsPointerBlockedByFloat(clientX As Single, clientY As Single) As Boolean
        If _disposed Then
            Return False
        End If
        Return _floatInput.IsPointerOwnedByFloat(New SKPoint(clientX, clientY))
    End Function

    ''' <summary>
    ''' Passes straight through to the top-bar bridge with no disposed check.
    ''' </summary>
    Friend Property UseMouseCaptureForTopBar As Boolean
        Get
            Return _topBarInput.UseMouseCapture
        End Get
        Set(value As Boolean)
            _topBarInput.UseMouseCapture = value
        End Set
    End Property

    Friend Property UseSmartTopBarMove As Boolean
        Get
            Return _topBarInput.UseSmartMove
        End Get
        Set(value As Boolean)
            _topBarInput.UseSmartMove = value
        End Set
    End Property

    ''' <summary>
    ''' Has no disposed check. It passes through to the top-bar bridge, which Dispose detaches.
    ''' </summary>
    Friend ReadOnly Property HasTopBar As Boolean
        Get
            Return _topBarInput.HasTopBar
        End Get
    End Property

    ''' <summary>
    ''' Reflects only the control event subscriptions, not whether the IME sink exists.
    ''' </summary>
    Friend ReadOnly Property IsNativeInputAttached As Boolean
        Get
            Return _hooked
        End Get
    End Property

    ''' <summary>
    ''' Compares exact values, so a combined value such as Left Or Right, or None, is not supported.
    ''' </summary>
    Private Shared Function IsSupportedPointerButton(button As MouseButtons) As Boolean
        Select Case button
            Case MouseButtons.Left, MouseButtons.Right, MouseButtons.Middle
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Cursor.Position is read when the arguments are built, not when the message was posted. If
    ''' the mouse keeps moving, it can therefore differ from e.X and e.Y translated to screen space.
    ''' </summary>
    Private Shared Function CreatePointerArgs(e As MouseEventArgs) As DRAVOLIOSkiaPointerInputArgs
        Return New DRAVOLIOSkiaPointerInputArgs(e.X, e.Y, e.Button, e.Delta, Cursor.Position)
    End Function

    Private Sub FocusSurface()
        Try
            _sk.Focus()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Swallows exceptions from the host's invalidate callback, so an attach call still completes
    ''' if the repaint request fails.
    ''' </summary>
    Private Sub RequestInvalidate()
        Try
            _invalidate()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after every routed input, capture release and resync, so the cursor reflects the state
    ''' the pipeline has just reached. Failures are logged under the ".ResizeCursorIntent" label.
    ''' </summary>
    Private Sub SyncResizeCursorIntent()
        Try
            DRAVOLIOResizeInteractionPolicy.SyncHorizontalResizeCursor(_sk)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOSkiaRootInputCoordinator) & ".ResizeCursorIntent")
        End Try
    End Sub

    ''' <summary>
    ''' The order matters. ForceReleaseAllCapture returns early once _disposed is True, so it must
    ''' run while the flag is still False. DetachNativeInput runs next, then the flag is set. A
    ''' second call does nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _disposed Then
            Try
                ForceReleaseAllCapture()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try
            Try
                DetachNativeInput()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try
            _disposed = True
            ' The bridges are cleared only after the flag is set, so no attach method, which
            ' checks _disposed, can bind a top bar or runtime again.
            _topBarInput.Detach(Nothing)
            _floatInput.ClearRuntime()
        End If
    End Sub
End Class
End Namespace
