' Routes mouse, keyboard, text and IME input from an SKGLControl to receivers in a fixed priority:
' an interactive float runtime first, then an attached top bar, then an optional set of
' composition router callbacks, and finally the WinForms controls layer. A left-button press that
' a receiver claims sets a capture flag, so later moves and the matching button-up go straight to
' that receiver until it is released. While the resize-pulse provider reports True, hover is
' cleared and pointer input is not routed. SyncMouseFromCursor replays the current cursor position
' as a move when no mouse event arrives, and skips repeats at the same point and target. Dispose
' releases capture, disposes the IME sink and unhooks the control; the control's own Disposed
' event also calls it.
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports JalriRex.Components
Imports JalriRex.FloatRuntime
Imports JalriRex.Theming
Imports JalriRex.Diagnostics

Namespace JalriRex.Host
    ''' <summary>
    ''' 负责 Root 宿主的输入接线与命中后最终分发，但不直接管理视图树、不负责消息泵。
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaRootInputCoordinator
        Implements IDisposable

        ''' <summary>
        ''' Raised first on each raw mouse event, before any routing and whichever receiver then
        ''' handles it; the Raise helpers swallow subscriber exceptions so a faulty handler cannot
        ''' stop routing.
        ''' </summary>
        Public Event PointerMoved(clientX As Single, clientY As Single)
        Public Event PointerDown(clientX As Single, clientY As Single, button As MouseButtons)
        Public Event PointerUp(clientX As Single, clientY As Single, button As MouseButtons)
        Public Event PointerWheel(clientX As Single, clientY As Single, delta As Integer)
        Public Event PointerLeft()
        Public Event HostFocusLost()

        ''' <summary>
        ''' Classifies where the last cursor sync was sent. ShouldSkipMouseSync compares it together
        ''' with the point, so a sync at an unchanged point still runs when the target changes, such
        ''' as when a float becomes interactive.
        ''' </summary>
        Private Enum MouseSyncTarget
            None = 0
            ResizePulse = 1
            OutsideHost = 2
            FloatRuntime = 3
            TopBar = 4
            Controls = 5
        End Enum

        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _host As ThemeHost
        Private ReadOnly _controls As DRAVOLIOSkiaWinFormsControlsLayer
        ''' <summary>
        ''' Queried on each move and sync. The constructor replaces Nothing with a function
        ''' returning False, so this field is never null.
        ''' </summary>
        Private ReadOnly _resizePulseProvider As Func(Of Boolean)
        Private ReadOnly _invalidate As Action

        Private _topBar As TopBarComponent
        Private _getTopBarLogicalRect As Func(Of SKRect)
        Private _floatRuntime As DRAVOLIOFloatRuntime
        ''' <summary>
        ''' Optional callbacks that take client pixel coordinates and return True when they handle
        ''' the input. A handled pointer-down sets _compositionCaptured; any router left as Nothing
        ''' simply counts as not handled.
        ''' </summary>
        Private _compositionPointerDownRouter As Func(Of Integer, Integer, MouseButtons, Boolean)
        Private _compositionPointerMoveRouter As Func(Of Integer, Integer, Boolean)
        Private _compositionPointerUpRouter As Func(Of Integer, Integer, MouseButtons, Boolean)
        Private _compositionPointerWheelRouter As Func(Of Integer, Integer, Integer, Boolean)
        Private _compositionPointerLeaveRouter As Func(Of Boolean)

        Private _disposed As Boolean

        ''' <summary>
        ''' Set on a valid button-down and cleared on button-up and by ForceReleaseAllCapture.
        ''' </summary>
        Private _mouseDown As Boolean
        ''' <summary>
        ''' Set by a left press claimed by the top bar. While it is set, moves and the left up go
        ''' only to the top bar.
        ''' </summary>
        Private _topBarCaptured As Boolean
        ''' <summary>
        ''' Set by a left press that falls through to the controls layer. It is paired with
        ''' Control.Capture so that moves outside the control still reach the layer during a drag.
        ''' </summary>
        Private _controlsCaptured As Boolean
        ''' <summary>
        ''' Set when the composition pointer-down router handles a press. It is cleared only in
        ''' RouteCompositionPointerUp, RouteCompositionPointerLeave and ForceReleaseAllCapture.
        ''' </summary>
        Private _compositionCaptured As Boolean
        ''' <summary>
        ''' True while the pointer is over, or wanted by, the top bar. Smart move uses it to send
        ''' the top bar the one move that leaves it, and ResolveMouseSyncTarget uses it to keep
        ''' classifying the first sync after leaving as TopBar.
        ''' </summary>
        Private _topBarHot As Boolean
        ''' <summary>
        ''' Guards Hook and Unhook so that handlers are never added twice or removed when they are
        ''' absent.
        ''' </summary>
        Private _hooked As Boolean
        ''' <summary>
        ''' Created in the constructor after Hook. It forwards Win32 messages of the control to
        ''' ProcessWin32ImeMessage and is disposed in Dispose.
        ''' </summary>
        Private _imeMessageSink As DRAVOLIOWin32MessageSink

        ''' <summary>
        ''' False until the first MarkMouseSync, so the first cursor sync is never skipped.
        ''' </summary>
        Private _hasLastSyncedMousePoint As Boolean
        Private _lastSyncedMousePoint As Point
        Private _lastSyncedMouseTarget As MouseSyncTarget = MouseSyncTarget.None

        ''' <summary>
        ''' When False, a top-bar press still sets _topBarCaptured but leaves Control.Capture
        ''' untouched, so moves outside the control are not delivered during a top-bar drag.
        ''' </summary>
        Private _UseMouseCaptureForTopBar As Boolean = True
        Public Property UseMouseCaptureForTopBar As Boolean
            Get
                Return _UseMouseCaptureForTopBar
            End Get
            Set(Value As Boolean)
                _UseMouseCaptureForTopBar = Value
            End Set
        End Property

        ''' <summary>
        ''' When True, the top bar receives moves only while the pointer is inside it, plus the
        ''' single move that takes the pointer out. When False, it receives every uncaptured move.
        ''' </summary>
        Private _UseSmartTopBarMove As Boolean = True
        Public Property UseSmartTopBarMove As Boolean
            Get
                Return _UseSmartTopBarMove
            End Get
            Set(Value As Boolean)
                _UseSmartTopBarMove = Value
            End Set
        End Property

        ''' <summary>
        ''' Requires both the component and its rect provider. AttachTopBar sets both, and
        ''' DetachTopBar and Dispose clear both.
        ''' </summary>
        Public ReadOnly Property HasTopBar As Boolean
            Get
                Return _topBar IsNot Nothing AndAlso _getTopBarLogicalRect IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Throws for a null control, host or controls layer. A null resize provider or invalidate
        ''' action is replaced with a no-op so later calls need no null checks. Events are hooked
        ''' immediately, so input can arrive before a top bar, float runtime or composition routers
        ''' are attached; until then those routes are skipped.
        ''' </summary>
        Public Sub New(sk As SKGLControl,
                       host As ThemeHost,
                       controls As DRAVOLIOSkiaWinFormsControlsLayer,
                       resizePulseProvider As Func(Of Boolean),
                       invalidate As Action)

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
            _controls = controls

            If resizePulseProvider Is Nothing Then
                resizePulseProvider = Function() False
            End If
            If invalidate Is Nothing Then
                invalidate = Sub()
                             End Sub
            End If

            _resizePulseProvider = resizePulseProvider
            _invalidate = invalidate

            Hook()
            _imeMessageSink = New DRAVOLIOWin32MessageSink(_sk, AddressOf ProcessWin32ImeMessage)
        End Sub

        ''' <summary>
        ''' Replaces all five routers at once; passing Nothing for one disables only that route.
        ''' Ignored after dispose.
        ''' </summary>
        Friend Sub AttachCompositionPointerRouter(pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean),
                                                  pointerMove As Func(Of Integer, Integer, Boolean),
                                                  pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean),
                                                  pointerWheel As Func(Of Integer, Integer, Integer, Boolean),
                                                  pointerLeave As Func(Of Boolean))
            If _disposed Then Exit Sub
            _compositionPointerDownRouter = pointerDown
            _compositionPointerMoveRouter = pointerMove
            _compositionPointerUpRouter = pointerUp
            _compositionPointerWheelRouter = pointerWheel
            _compositionPointerLeaveRouter = pointerLeave
        End Sub

        ''' <summary>
        ''' Exceptions are swallowed and reported as not handled, so MouseDown falls through to the
        ''' controls layer. Capture is taken only when the router returns True.
        ''' </summary>
        Private Function RouteCompositionPointerDown(xPx As Integer,
                                                     yPx As Integer,
                                                     button As MouseButtons) As Boolean
            If _compositionPointerDownRouter Is Nothing Then Return False
            Try
                Dim handled As Boolean
                handled = _compositionPointerDownRouter(xPx, yPx, button)
                If handled Then _compositionCaptured = True
                Return handled
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
                Return False
            End Try
        End Function

        Private Function RouteCompositionPointerMove(xPx As Integer, yPx As Integer) As Boolean
            If _compositionPointerMoveRouter Is Nothing Then Return False
            Try
                Return _compositionPointerMoveRouter(xPx, yPx)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The Finally clears composition capture whatever the router returns or throws, so a left
        ''' up always ends the composition gesture.
        ''' </summary>
        Private Function RouteCompositionPointerUp(xPx As Integer,
                                                   yPx As Integer,
                                                   button As MouseButtons) As Boolean
            If _compositionPointerUpRouter Is Nothing Then Return False
            Try
                Return _compositionPointerUpRouter(xPx, yPx, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
                Return False
            Finally
                _compositionCaptured = False
            End Try
        End Function

        Private Function RouteCompositionPointerWheel(xPx As Integer,
                                                      yPx As Integer,
                                                      delta As Integer) As Boolean
            If _compositionPointerWheelRouter Is Nothing Then Return False
            Try
                Return _compositionPointerWheelRouter(xPx, yPx, delta)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' This also ends composition capture. It is called from MouseLeave while captured, and
        ''' unconditionally from HostLostFocus.
        ''' </summary>
        Private Function RouteCompositionPointerLeave() As Boolean
            If _compositionPointerLeaveRouter Is Nothing Then Return False
            Try
                Return _compositionPointerLeaveRouter()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
                Return False
            Finally
                _compositionCaptured = False
            End Try
        End Function

#Region "Top Bar"

        ''' <summary>
        ''' Attaching a different top bar first detaches the old one, which sends it PointerLeave
        ''' and releases any top-bar capture. Re-attaching the same instance only swaps the rect
        ''' provider.
        ''' </summary>
        Public Sub AttachTopBar(topBar As TopBarComponent, getTopBarLogicalRect As Func(Of SKRect))
            If _disposed Then Exit Sub

            If topBar Is Nothing Then
                Throw New ArgumentNullException(NameOf(topBar))
            End If
            If getTopBarLogicalRect Is Nothing Then
                Throw New ArgumentNullException(NameOf(getTopBarLogicalRect))
            End If

            If _topBar IsNot Nothing AndAlso Not ReferenceEquals(_topBar, topBar) Then
                DetachTopBar(_topBar)
            End If

            _topBar = topBar
            _getTopBarLogicalRect = getTopBarLogicalRect
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Passing Nothing detaches whatever bar is attached, and passing a different instance does
        ''' nothing. Hot state is cleared while _topBar is still set, so the outgoing bar receives
        ''' PointerLeave.
        ''' </summary>
        Public Sub DetachTopBar(topBar As TopBarComponent)
            If _disposed Then Exit Sub
            If _topBar Is Nothing Then Exit Sub
            If topBar IsNot Nothing AndAlso Not ReferenceEquals(_topBar, topBar) Then Exit Sub

            ClearTopBarHotState()
            _topBar = Nothing
            _getTopBarLogicalRect = Nothing
            ReleaseTopBarCapture()
            RequestInvalidate()
        End Sub

#End Region

        ''' <summary>
        ''' The Disposed handler ties this coordinator's lifetime to the control.
        ''' </summary>
        Private Sub Hook()
            If _hooked Then Exit Sub

            AddHandler _sk.MouseMove, AddressOf OnSkMouseMove
            AddHandler _sk.MouseDown, AddressOf OnSkMouseDown
            AddHandler _sk.MouseUp, AddressOf OnSkMouseUp
            AddHandler _sk.MouseWheel, AddressOf OnSkMouseWheel
            AddHandler _sk.MouseLeave, AddressOf OnSkMouseLeave

            AddHandler _sk.KeyDown, AddressOf OnSkKeyDown
            AddHandler _sk.KeyUp, AddressOf OnSkKeyUp
            AddHandler _sk.KeyPress, AddressOf OnSkKeyPress

            AddHandler _sk.LostFocus, AddressOf OnSkLostFocus
            AddHandler _sk.Disposed, AddressOf OnSkDisposed

            _hooked = True
        End Sub

        ''' <summary>
        ''' Each removal is wrapped separately, so one failure does not leave the remaining handlers
        ''' attached.
        ''' </summary>
        Private Sub Unhook()
            If Not _hooked Then Exit Sub

            Try : RemoveHandler _sk.MouseMove, AddressOf OnSkMouseMove : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
            Try : RemoveHandler _sk.MouseDown, AddressOf OnSkMouseDown : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
            Try : RemoveHandler _sk.MouseUp, AddressOf OnSkMouseUp : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
            Try : RemoveHandler _sk.MouseWheel, AddressOf OnSkMouseWheel : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
            Try : RemoveHandler _sk.MouseLeave, AddressOf OnSkMouseLeave : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try

            Try : RemoveHandler _sk.KeyDown, AddressOf OnSkKeyDown : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
            Try : RemoveHandler _sk.KeyUp, AddressOf OnSkKeyUp : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
            Try : RemoveHandler _sk.KeyPress, AddressOf OnSkKeyPress : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try

            Try : RemoveHandler _sk.LostFocus, AddressOf OnSkLostFocus : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try
            Try : RemoveHandler _sk.Disposed, AddressOf OnSkDisposed : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex) : End Try

            _hooked = False
        End Sub

        ''' <summary>
        ''' The OnSk handlers only adapt event signatures; the host may also call the public input
        ''' methods directly.
        ''' </summary>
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

        Private Sub OnSkDisposed(sender As Object, e As EventArgs)
            Dispose()
        End Sub

        ''' <summary>
        ''' Nothing is accepted and turns off all float routing, because every RouteFloat helper
        ''' checks for it.
        ''' </summary>
        Public Sub AttachFloatRuntime(runtime As DRAVOLIOFloatRuntime)
            If _disposed Then Exit Sub

            _floatRuntime = runtime
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Resets all gesture state and tells the top bar, float runtime and controls layer that
        ''' the pointer and focus are gone, with each notification isolated so one failure does not
        ''' skip the rest. Used by HostLostFocus and Dispose.
        ''' </summary>
        Public Sub ForceReleaseAllCapture()
            If _disposed Then Exit Sub

            ReleaseTopBarCapture()
            ReleaseControlsCapture()
            _compositionCaptured = False

            _mouseDown = False
            _topBarHot = False

            Try
                If _topBar IsNot Nothing Then
                    _topBar.PointerLeave()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                If _floatRuntime IsNot Nothing Then
                    _floatRuntime.HostLostFocus()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _controls.ProcessHostLostFocus()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Replays the cursor as a move without a mouse event. It does nothing while any capture is
        ''' active, so a sync never disturbs a drag in progress.
        ''' </summary>
        Public Sub SyncMouseFromCursor()
            If _disposed Then Exit Sub
            If _topBarCaptured OrElse _controlsCaptured OrElse _compositionCaptured Then Exit Sub

            Dim localPos As Point
            Try
                ' If the point cannot be mapped to client coordinates, the sync is abandoned
                ' without changing state.
                localPos = _sk.PointToClient(Cursor.Position)
            Catch
                Exit Sub
            End Try

            ' During a resize pulse, hover is cleared once per distinct point and the cursor is
            ' not routed anywhere.
            If IsResizePulseActive() Then
                If Not ShouldSkipMouseSync(localPos, MouseSyncTarget.ResizePulse) Then
                    ClearTopBarHotState()
                    _controls.ProcessMouseLeave()
                    MarkMouseSync(localPos, MouseSyncTarget.ResizePulse)
                    RequestInvalidate()
                End If
                Exit Sub
            End If

            ' The right and bottom bounds are exclusive: with a width of 800, X = 799 is inside
            ' and X = 800 is outside.
            Dim insideHost As Boolean =
                localPos.X >= 0 AndAlso
                localPos.Y >= 0 AndAlso
                localPos.X < _sk.ClientSize.Width AndAlso
                localPos.Y < _sk.ClientSize.Height

            ' Outside the control, hover is cleared the same way as for a real leave, and repeats
            ' at the same point are skipped.
            If Not insideHost Then
                If Not ShouldSkipMouseSync(localPos, MouseSyncTarget.OutsideHost) Then
                    ClearTopBarHotState()
                    _controls.ProcessMouseLeave()
                    MarkMouseSync(localPos, MouseSyncTarget.OutsideHost)
                    RequestInvalidate()
                End If
                Exit Sub
            End If

            ' Example: two syncs at (10,5) that both resolve to Controls; the second returns here
            ' without routing.
            Dim target As MouseSyncTarget = ResolveMouseSyncTarget(localPos.X, localPos.Y)
            If ShouldSkipMouseSync(localPos, target) Then Exit Sub

            ' If the float runtime declines the move, control falls through to normal routing, and
            ' the sync is still recorded with the FloatRuntime target.
            If target = MouseSyncTarget.FloatRuntime Then
                ReleaseTopBarCapture()
                ReleaseControlsCapture()
                ClearTopBarHotState()
                If RouteFloatPointerMove(localPos.X, localPos.Y) Then
                    MarkMouseSync(localPos, target)
                    RequestInvalidate()
                    Exit Sub
                End If
            End If

            RouteNormalMove(localPos.X, localPos.Y)
            MarkMouseSync(localPos, target)
            RequestInvalidate()
        End Sub

#Region "Root Input"

        ''' <summary>
        ''' Priority order: resize pulse, interactive float, top-bar capture, composition capture,
        ''' controls capture, then hit-based routing in RouteNormalMove.
        ''' </summary>
        Public Sub MouseMove(e As MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Exit Sub

            RaisePointerMoved(e.X, e.Y)

            If IsResizePulseActive() Then
                ClearTopBarHotState()
                _controls.ProcessMouseLeave()
                RequestInvalidate()
                Exit Sub
            End If

            ' An interactive float takes priority and breaks top-bar and controls capture before
            ' it is asked. If it declines, routing continues with those captures already released.
            If HasInteractiveFloat() Then
                ReleaseTopBarCapture()
                ReleaseControlsCapture()
                ClearTopBarHotState()
                If RouteFloatPointerMove(e.X, e.Y) Then
                    RequestInvalidate()
                    Exit Sub
                End If
            End If

            ' Cursor.Position is in screen coordinates and feeds PointerMoveScreen, while e.X and
            ' e.Y are client pixels.
            Dim cursorPos = Cursor.Position

            If _topBarCaptured Then
                If _topBar IsNot Nothing Then
                    _topBar.PointerMove(ToSurfacePointPx(e.X, e.Y))
                    _topBar.PointerMoveScreen(ToScreenPoint(cursorPos.X, cursorPos.Y))
                End If
                RequestInvalidate()
                Exit Sub
            End If

            If _compositionCaptured Then
                ClearTopBarHotState()
                RouteCompositionPointerMove(e.X, e.Y)
                RequestInvalidate()
                Exit Sub
            End If

            If _controlsCaptured Then
                ClearTopBarHotState()
                _controls.ProcessMouseMove(e.X, e.Y)
                RequestInvalidate()
                Exit Sub
            End If

            RouteNormalMove(e.X, e.Y)
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Only left, right and middle are processed. Other buttons return before PointerDown is
        ''' raised or _mouseDown is set.
        ''' </summary>
        Public Sub MouseDown(e As MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Exit Sub

            If e.Button <> MouseButtons.Left AndAlso
               e.Button <> MouseButtons.Right AndAlso
               e.Button <> MouseButtons.Middle Then
                Exit Sub
            End If

            RaisePointerDown(e.X, e.Y, e.Button)
            _mouseDown = True

            ' Focus is taken before routing, so keys after a click go to this control and reach
            ' KeyDown and KeyPress.
            FocusSurface()

            If HasInteractiveFloat() Then
                ReleaseTopBarCapture()
                ReleaseControlsCapture()
                ClearTopBarHotState()
                If RouteFloatPointerDown(e.X, e.Y, e.Button) Then
                    RequestInvalidate()
                    Exit Sub
                End If
            End If

            ' The top bar claims a left press either when WantsCaptureAt returns True or when the
            ' point lies in its rect.
            Dim wantsCapture As Boolean = TopBarWantsPoint(e.X, e.Y)
            Dim inTopBar As Boolean = IsInTopBarPx(e.X, e.Y)

            If HasTopBar AndAlso e.Button = MouseButtons.Left Then
                If wantsCapture OrElse inTopBar Then
                    ReleaseControlsCapture()

                    _topBarCaptured = True
                    _topBarHot = True
                    ' The controls layer gets a leave so its hover state does not remain while the
                    ' top bar owns the gesture.
                    SetMouseCaptureTopBar(True)
                    _controls.ProcessMouseLeave()

                    Dim cursorPos = Cursor.Position
                    If _topBar IsNot Nothing Then
                        _topBar.PointerDown(ToSurfacePointPx(e.X, e.Y),
                                            ToScreenPoint(cursorPos.X, cursorPos.Y))
                    End If
                    RequestInvalidate()
                    Exit Sub
                End If
            End If

            ' From here on the press is not the top bar's. Only the left button is offered to the
            ' composition router.
            ClearTopBarHotState()

            If e.Button = MouseButtons.Left AndAlso
               RouteCompositionPointerDown(e.X, e.Y, e.Button) Then
                ReleaseControlsCapture()
                RequestInvalidate()
                Exit Sub
            End If

            ' The controls layer receives left, right and middle presses, but only a left press
            ' starts controls capture and Control.Capture.
            _controls.ProcessMouseDown(e.X, e.Y, CInt(e.Button))

            If e.Button = MouseButtons.Left Then
                _controlsCaptured = True
                SetMouseCaptureAny(True)
            End If

            RequestInvalidate()
        End Sub

        Public Sub MouseUp(e As MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Exit Sub

            If e.Button <> MouseButtons.Left AndAlso
               e.Button <> MouseButtons.Right AndAlso
               e.Button <> MouseButtons.Middle Then
                Exit Sub
            End If

            ' MouseUp applies the same button filter as MouseDown, so ignored buttons never change
            ' _mouseDown.
            RaisePointerUp(e.X, e.Y, e.Button)
            _mouseDown = False

            ' The float runtime sees the up only while it is interactive. If it handles the up,
            ' any capture still held by others is dropped.
            If HasInteractiveFloat() AndAlso RouteFloatPointerUp(e.X, e.Y, e.Button) Then
                ReleaseControlsCapture()
                ReleaseTopBarCapture()
                RequestInvalidate()
                Exit Sub
            End If

            ' Only the left button ends top-bar capture. A right or middle up during a top-bar
            ' drag skips these branches and reaches ProcessMouseUp at the end.
            If _topBarCaptured AndAlso e.Button = MouseButtons.Left Then
                Dim cursorPos = Cursor.Position
                If _topBar IsNot Nothing Then
                    _topBar.PointerUp(ToSurfacePointPx(e.X, e.Y),
                                      ToScreenPoint(cursorPos.X, cursorPos.Y))
                End If

                ReleaseTopBarCapture()
                _topBarHot = False
                ' After a top-bar drag, the controls layer gets a move at the release point so its
                ' hover matches where the pointer ended.
                _controls.ProcessMouseMove(e.X, e.Y)

                RequestInvalidate()
                Exit Sub
            End If

            If _compositionCaptured AndAlso e.Button = MouseButtons.Left Then
                ClearTopBarHotState()
                RouteCompositionPointerUp(e.X, e.Y, e.Button)
                RequestInvalidate()
                Exit Sub
            End If

            ' The order is up, then release capture, then move, so the layer sees its gesture end
            ' before it recomputes hover at the same point.
            If _controlsCaptured AndAlso e.Button = MouseButtons.Left Then
                ClearTopBarHotState()
                _controls.ProcessMouseUp(e.X, e.Y, CInt(e.Button))
                ReleaseControlsCapture()
                _controls.ProcessMouseMove(e.X, e.Y)

                RequestInvalidate()
                Exit Sub
            End If

            ' Right and middle ups, and a left up with no capture, go to the controls layer at the
            ' pointer position.
            _controls.ProcessMouseUp(e.X, e.Y, CInt(e.Button))
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Order: interactive float, controls capture, top bar, composition router, controls layer.
        ''' </summary>
        Public Sub MouseWheel(e As MouseEventArgs)
            If _disposed OrElse e Is Nothing Then Exit Sub

            RaisePointerWheel(e.X, e.Y, e.Delta)

            If HasInteractiveFloat() Then
                ReleaseTopBarCapture()
                ReleaseControlsCapture()
                ClearTopBarHotState()
                If RouteFloatPointerWheel(e.X, e.Y, e.Delta) Then
                    RequestInvalidate()
                    Exit Sub
                End If
            End If

            If _controlsCaptured Then
                ClearTopBarHotState()
                _controls.ProcessMouseWheel(e.X, e.Y, e.Delta)
                RequestInvalidate()
                Exit Sub
            End If

            ' Wheel input over the top bar, or during a top-bar drag, is consumed here; it only
            ' triggers a repaint and is not forwarded.
            If _topBarCaptured OrElse TopBarWantsPoint(e.X, e.Y) Then
                RequestInvalidate()
                Exit Sub
            End If

            If RouteCompositionPointerWheel(e.X, e.Y, e.Delta) Then
                RequestInvalidate()
                Exit Sub
            End If

            _controls.ProcessMouseWheel(e.X, e.Y, e.Delta)
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Under capture, a leave does not clear receiver state, so a drag continues if the pointer
        ''' returns. Composition capture is the exception: its leave router ends that capture.
        ''' </summary>
        Public Sub MouseLeave()
            If _disposed Then Exit Sub

            RaisePointerLeft()

            If _compositionCaptured Then
                RouteCompositionPointerLeave()
                RequestInvalidate()
                Exit Sub
            End If

            If _topBarCaptured OrElse _controlsCaptured Then
                RequestInvalidate()
                Exit Sub
            End If

            ClearTopBarHotState()
            _controls.ProcessMouseLeave()
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' The composition leave is sent before ForceReleaseAllCapture clears _compositionCaptured,
        ''' so the router is notified of the loss either way.
        ''' </summary>
        Public Sub HostLostFocus()
            If _disposed Then Exit Sub

            RaiseHostFocusLost()
            RouteCompositionPointerLeave()
            ForceReleaseAllCapture()
        End Sub

        ''' <summary>
        ''' The float runtime is asked first, then the controls layer. A handled key also sets
        ''' SuppressKeyPress, so no KeyPress follows it. The return value reports whether either
        ''' receiver handled the key.
        ''' </summary>
        Public Function KeyDown(e As KeyEventArgs) As Boolean
            If _disposed OrElse e Is Nothing Then Return False

            If RouteFloatKeyDown(e.KeyCode) Then
                e.Handled = True
                e.SuppressKeyPress = True
                RequestInvalidate()
                Return True
            End If

            If _controls.ProcessKeyDown(e.KeyCode) Then
                e.Handled = True
                e.SuppressKeyPress = True
                RequestInvalidate()
                Return True
            End If

            Return False
        End Function

        Public Function KeyUp(e As KeyEventArgs) As Boolean
            If _disposed OrElse e Is Nothing Then Return False

            If RouteFloatKeyUp(e.KeyCode) Then
                e.Handled = True
                e.SuppressKeyPress = True
                RequestInvalidate()
                Return True
            End If

            If _controls.ProcessKeyUp(e.KeyCode) Then
                e.Handled = True
                e.SuppressKeyPress = True
                RequestInvalidate()
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Backspace, Tab, LF, CR and Escape are rejected first, then any other control character.
        ''' Only printable characters reach routing, each as a one-character string; for example 'a'
        ''' becomes "a".
        ''' </summary>
        Public Function KeyPress(e As KeyPressEventArgs) As Boolean
            If _disposed OrElse e Is Nothing Then Return False

            Select Case e.KeyChar
                Case ControlChars.Back, ControlChars.Tab, ControlChars.Lf,
                     ControlChars.Cr, ChrW(27)
                    Return False
            End Select

            If Char.IsControl(e.KeyChar) Then Return False

            Dim text = e.KeyChar.ToString()

            If RouteFloatTextInput(text) Then
                e.Handled = True
                RequestInvalidate()
                Return True
            End If

            If _controls.ProcessTextInput(text) Then
                e.Handled = True
                RequestInvalidate()
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Only the three listed IME messages are routed, first to the float runtime and then to
        ''' the controls layer's Layer with the current theme context. A missing layer or context,
        ''' or an exception, counts as not consumed. All other messages return False.
        ''' </summary>
        Public Function ProcessWin32ImeMessage(m As Message) As Boolean
            If _disposed Then Return False

            Select Case m.Msg
                Case &H10D, ' WM_IME_STARTCOMPOSITION
                     &H10F, ' WM_IME_COMPOSITION
                     &H10E  ' WM_IME_ENDCOMPOSITION
                    If RouteFloatWin32ImeMessage(m) Then
                        RequestInvalidate()
                        Return True
                    End If
                    If _controls Is Nothing OrElse _controls.Layer Is Nothing Then Return False

                    Dim ctx As ThemeContext = Nothing
                    Try
                        ctx = _host.TryGetContext()
                    Catch
                        ctx = Nothing
                    End Try
                    If ctx Is Nothing Then Return False

                    Dim consumed As Boolean = False
                    Try
                        consumed = _controls.Layer.Win32ImeMessage(ctx, m.HWnd, m.Msg, m.WParam, m.LParam)
                    Catch
                        consumed = False
                    End Try

                    If consumed Then RequestInvalidate()
                    Return consumed
            End Select

            Return False
        End Function

#End Region

#Region "Event Raising"

        ''' <summary>
        ''' Each Raise helper swallows handler exceptions under a tag naming its event.
        ''' </summary>
        Private Sub RaisePointerMoved(clientX As Single, clientY As Single)
            Try
                RaiseEvent PointerMoved(clientX, clientY)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOSkiaRootInputCoordinator.PointerMoved")
            End Try
        End Sub

        Private Sub RaisePointerDown(clientX As Single, clientY As Single, button As MouseButtons)
            Try
                RaiseEvent PointerDown(clientX, clientY, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOSkiaRootInputCoordinator.PointerDown")
            End Try
        End Sub

        Private Sub RaisePointerUp(clientX As Single, clientY As Single, button As MouseButtons)
            Try
                RaiseEvent PointerUp(clientX, clientY, button)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOSkiaRootInputCoordinator.PointerUp")
            End Try
        End Sub

        Private Sub RaisePointerWheel(clientX As Single, clientY As Single, delta As Integer)
            Try
                RaiseEvent PointerWheel(clientX, clientY, delta)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOSkiaRootInputCoordinator.PointerWheel")
            End Try
        End Sub

        Private Sub RaisePointerLeft()
            Try
                RaiseEvent PointerLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOSkiaRootInputCoordinator.PointerLeft")
            End Try
        End Sub

        Private Sub RaiseHostFocusLost()
            Try
                RaiseEvent HostFocusLost()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOSkiaRootInputCoordinator.HostFocusLost")
            End Try
        End Sub

        ''' <summary>
        ''' If the top bar wants the point, it gets the move and the controls layer gets a leave.
        ''' Otherwise the controls layer always gets the move, even inside the bar rect. Smart-move
        ''' example: the pointer goes from (5,5) inside the bar to (5,60) below it while hot; the
        ''' bar receives (5,60), hot becomes False, and later moves skip the bar.
        ''' </summary>
        Private Sub RouteNormalMove(xPx As Integer, yPx As Integer)
            Dim wantsCapture As Boolean = TopBarWantsPoint(xPx, yPx)
            Dim inTopBar As Boolean = IsInTopBarPx(xPx, yPx)
            Dim cursorPos = Cursor.Position

            If wantsCapture Then
                _topBarHot = True
                If _topBar IsNot Nothing Then
                    _topBar.PointerMove(ToSurfacePointPx(xPx, yPx))
                    _topBar.PointerMoveScreen(ToScreenPoint(cursorPos.X, cursorPos.Y))
                End If
                _controls.ProcessMouseLeave()
                Exit Sub
            End If

            If HasTopBar Then
                If UseSmartTopBarMove Then
                    If inTopBar OrElse _topBarHot Then
                        _topBar.PointerMove(ToSurfacePointPx(xPx, yPx))
                        _topBar.PointerMoveScreen(ToScreenPoint(cursorPos.X, cursorPos.Y))
                    End If
                    _topBarHot = inTopBar
                Else
                    _topBar.PointerMove(ToSurfacePointPx(xPx, yPx))
                    _topBar.PointerMoveScreen(ToScreenPoint(cursorPos.X, cursorPos.Y))
                    _topBarHot = inTopBar
                End If
            Else
                _topBarHot = False
            End If

            _controls.ProcessMouseMove(xPx, yPx)
        End Sub

        ''' <summary>
        ''' The float runtime wins whenever it is interactive. _topBarHot keeps the first sync after
        ''' leaving the bar classified as TopBar, so RouteNormalMove can deliver that leaving move.
        ''' </summary>
        Private Function ResolveMouseSyncTarget(xPx As Integer, yPx As Integer) As MouseSyncTarget
            If HasInteractiveFloat() Then Return MouseSyncTarget.FloatRuntime
            If TopBarWantsPoint(xPx, yPx) OrElse IsInTopBarPx(xPx, yPx) OrElse _topBarHot Then
                Return MouseSyncTarget.TopBar
            End If
            Return MouseSyncTarget.Controls
        End Function

        ''' <summary>
        ''' A sync is skipped only when a previous sync exists and both the target and the exact
        ''' pixel match it.
        ''' </summary>
        Private Function ShouldSkipMouseSync(pointPx As Point, target As MouseSyncTarget) As Boolean
            Return _hasLastSyncedMousePoint AndAlso
                   _lastSyncedMouseTarget = target AndAlso
                   SamePointPx(_lastSyncedMousePoint, pointPx)
        End Function

        Private Sub MarkMouseSync(pointPx As Point, target As MouseSyncTarget)
            _lastSyncedMousePoint = pointPx
            _lastSyncedMouseTarget = target
            _hasLastSyncedMousePoint = True
        End Sub

        Private Shared Function SamePointPx(left As Point, right As Point) As Boolean
            Return left.X = right.X AndAlso left.Y = right.Y
        End Function

#End Region

        ''' <summary>
        ''' Returns False without a top bar, and when WantsCaptureAt throws.
        ''' </summary>
        Private Function TopBarWantsPoint(xPx As Integer, yPx As Integer) As Boolean
            If Not HasTopBar Then Return False

            Try
                Return _topBar.WantsCaptureAt(ToSurfacePointPx(xPx, yPx))
            Catch
                Return False
            End Try
        End Function

        Private Function IsResizePulseActive() As Boolean
            Try
                Return _resizePulseProvider()
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Scales the logical rect by the context's Dpi, using 1 when there is no context or the
        ''' value is at most 0, NaN or infinite. Example: logical (0,0,800,32) at Dpi 1.5 gives
        ''' (0,0,1200,48). An empty rect, a zero-size rect, or a provider exception returns False.
        ''' </summary>
        Private Function TryGetTopBarRectPx(ByRef rPx As SKRect) As Boolean
            rPx = SKRect.Empty

            If Not HasTopBar Then Return False

            Dim ctx As ThemeContext = Nothing
            Try
                ctx = _host.TryGetContext()
            Catch
                ctx = Nothing
            End Try

            Dim scale As Single = 1.0F
            If ctx IsNot Nothing Then
                scale = ctx.Dpi
                If scale <= 0F OrElse Single.IsNaN(scale) OrElse Single.IsInfinity(scale) Then
                    scale = 1.0F
                End If
            End If

            Dim logicalRect As SKRect
            Try
                logicalRect = _getTopBarLogicalRect()
            Catch
                Return False
            End Try

            If logicalRect.IsEmpty OrElse logicalRect.Width <= 0F OrElse logicalRect.Height <= 0F Then
                Return False
            End If

            rPx = New SKRect(logicalRect.Left * scale,
                             logicalRect.Top * scale,
                             logicalRect.Right * scale,
                             logicalRect.Bottom * scale)
            Return True
        End Function

        ''' <summary>
        ''' All edges are inclusive, unlike the host bounds check: with a bottom of 48, Y = 48 still
        ''' counts as inside the bar.
        ''' </summary>
        Private Function IsInTopBarPx(xPx As Integer, yPx As Integer) As Boolean
            Dim rPx As SKRect
            If Not TryGetTopBarRectPx(rPx) Then Return False

            Dim p = ToSurfacePointPx(xPx, yPx)
            Return p.X >= rPx.Left AndAlso
                   p.X <= rPx.Right AndAlso
                   p.Y >= rPx.Top AndAlso
                   p.Y <= rPx.Bottom
        End Function

        ''' <summary>
        ''' Always sends PointerLeave when a bar is attached, even if it was not hot, because many
        ''' paths call this defensively.
        ''' </summary>
        Private Sub ClearTopBarHotState()
            _topBarHot = False

            Try
                If _topBar IsNot Nothing Then
                    _topBar.PointerLeave()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

#Region "Capture"

        ''' <summary>
        ''' Honours UseMouseCaptureForTopBar. SetMouseCaptureAny below always sets Control.Capture.
        ''' </summary>
        Private Sub SetMouseCaptureTopBar(enable As Boolean)
            If UseMouseCaptureForTopBar Then
                Try
                    _sk.Capture = enable
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If
        End Sub

        Private Sub SetMouseCaptureAny(enable As Boolean)
            Try
                _sk.Capture = enable
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing unless this receiver holds capture, so callers may invoke it freely without
        ''' dropping Control.Capture taken for controls.
        ''' </summary>
        Private Sub ReleaseTopBarCapture()
            If Not _topBarCaptured Then Exit Sub
            _topBarCaptured = False
            SetMouseCaptureTopBar(False)
        End Sub

        Private Sub ReleaseControlsCapture()
            If Not _controlsCaptured Then Exit Sub
            _controlsCaptured = False
            SetMouseCaptureAny(False)
        End Sub

#End Region

        Private Sub FocusSurface()
            Try
                _sk.Focus()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

#Region "Float Runtime Routing"

        ''' <summary>
        ''' Returns Nothing on exception. Each RouteFloat helper then returns False, so the input
        ''' falls through to the next receiver.
        ''' </summary>
        Private Function TryGetContext() As ThemeContext
            Try
                Return _host.TryGetContext()
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A throwing float runtime is treated as not interactive, so it never blocks routing.
        ''' </summary>
        Private Function HasInteractiveFloat() As Boolean
            Try
                Return _floatRuntime IsNot Nothing AndAlso _floatRuntime.HasInteractiveFloat()
            Catch
                Return False
            End Try
        End Function

        Private Function RouteFloatPointerMove(xPx As Integer, yPx As Integer) As Boolean
            If _floatRuntime Is Nothing Then Return False
            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _floatRuntime.RoutePointerMove(ctx, ToSurfacePointPx(xPx, yPx))
        End Function

        Private Function RouteFloatPointerDown(xPx As Integer, yPx As Integer,
                                               button As MouseButtons) As Boolean
            If _floatRuntime Is Nothing Then Return False
            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _floatRuntime.RoutePointerDown(ctx, ToSurfacePointPx(xPx, yPx), button)
        End Function

        Private Function RouteFloatPointerUp(xPx As Integer, yPx As Integer,
                                             button As MouseButtons) As Boolean
            If _floatRuntime Is Nothing Then Return False
            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _floatRuntime.RoutePointerUp(ctx, ToSurfacePointPx(xPx, yPx), button)
        End Function

        Private Function RouteFloatPointerWheel(xPx As Integer, yPx As Integer, delta As Integer) As Boolean
            If _floatRuntime Is Nothing Then Return False
            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _floatRuntime.RoutePointerWheel(ctx, ToSurfacePointPx(xPx, yPx), delta)
        End Function

        Private Function RouteFloatKeyDown(keyCode As Keys) As Boolean
            If _floatRuntime Is Nothing Then Return False
            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _floatRuntime.RouteKeyDown(ctx, keyCode)
        End Function

        Private Function RouteFloatKeyUp(keyCode As Keys) As Boolean
            If _floatRuntime Is Nothing Then Return False
            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _floatRuntime.RouteKeyUp(ctx, keyCode)
        End Function

        Private Function RouteFloatTextInput(text As String) As Boolean
            If _floatRuntime Is Nothing Then Return False
            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _floatRuntime.RouteTextInput(ctx, text)
        End Function

        Private Function RouteFloatWin32ImeMessage(m As Message) As Boolean
            If _floatRuntime Is Nothing Then Return False
            Dim ctx As ThemeContext = TryGetContext()
            If ctx Is Nothing Then Return False
            Return _floatRuntime.RouteWin32ImeMessage(ctx, m.HWnd, m.Msg, m.WParam, m.LParam)
        End Function

#End Region

        ''' <summary>
        ''' No scaling is applied: client pixels are used directly as surface pixels. ToScreenPoint
        ''' performs the same conversion for screen coordinates.
        ''' </summary>
        Private Shared Function ToSurfacePointPx(xPx As Integer, yPx As Integer) As SKPoint
            Return New SKPoint(xPx, yPx)
        End Function

        Private Shared Function ToScreenPoint(xPx As Integer, yPx As Integer) As SKPoint
            Return New SKPoint(xPx, yPx)
        End Function

        ''' <summary>
        ''' After dispose this does nothing, so late calls from receivers cannot reach the host.
        ''' </summary>
        Private Sub RequestInvalidate()
            If _disposed Then Exit Sub

            Try
                _invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' ForceReleaseAllCapture runs before _disposed is set, because it returns early once
        ''' disposed, and while the receiver references are still set, so each receiver is notified.
        ''' A second call, for example from the control's Disposed event, returns immediately.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub

            Try
                ForceReleaseAllCapture()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                If _imeMessageSink IsNot Nothing Then _imeMessageSink.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
            _imeMessageSink = Nothing

            Try
                Unhook()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            _disposed = True
            _topBar = Nothing
            _getTopBarLogicalRect = Nothing
            _floatRuntime = Nothing
        End Sub

    End Class

End Namespace
