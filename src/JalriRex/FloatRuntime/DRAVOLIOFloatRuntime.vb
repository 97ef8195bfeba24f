' Builds and wires the float subsystem and exposes it through one object. The coordinator receives
' the registry, state, policy engine, host, transition engine and focus manager, and the input
' router receives the coordinator, state, host and focus manager, so they share the same
' instances. Show, Close, CloseByOwner and IsOpen go to the coordinator; pointer, key, text, IME,
' focus-loss and outside-click routing, plus the float-presence queries, go to the input router.
' Render hands the host to the presenter, and the host's Invalidated event is raised again as this
' class's Invalidated.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports SkiaSharp
Imports JalriRex.Diagnostics
Imports JalriRex.Theming

Namespace JalriRex.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatRuntime

        Private ReadOnly _registry As DRAVOLIOFloatRegistry
        Private ReadOnly _state As DRAVOLIOFloatRuntimeState
        Private ReadOnly _policy As DRAVOLIOFloatPolicyEngine
        Private ReadOnly _host As DRAVOLIOFloatHost
        Private ReadOnly _transitionEngine As DRAVOLIOFloatTransitionEngine
        Private ReadOnly _focusManager As DRAVOLIOFloatFocusManager
        Private ReadOnly _coordinator As DRAVOLIOFloatCoordinator
        Private ReadOnly _inputRouter As DRAVOLIOFloatInputRouter
        Private ReadOnly _presenter As DRAVOLIOFloatHostPresenter

        ''' <summary>
        ''' Raised each time the host raises its own Invalidated event, through OnHostInvalidated.
        ''' </summary>
        Friend Event Invalidated As EventHandler

        ''' <summary>
        ''' The order matters: every collaborator the coordinator takes is built before it, and the
        ''' input router is built after the coordinator it needs. The host handler is attached last,
        ''' once every field is set.
        ''' </summary>
        Public Sub New()
            _registry = New DRAVOLIOFloatRegistry()
            _state = New DRAVOLIOFloatRuntimeState()
            _policy = New DRAVOLIOFloatPolicyEngine()
            _host = New DRAVOLIOFloatHost()
            _presenter = New DRAVOLIOFloatHostPresenter()
            _transitionEngine = New DRAVOLIOFloatTransitionEngine()
            _focusManager = New DRAVOLIOFloatFocusManager()

            _coordinator = New DRAVOLIOFloatCoordinator(
            _registry,
            _state,
            _policy,
            _host,
            _transitionEngine,
            _focusManager
        )

            _inputRouter = New DRAVOLIOFloatInputRouter(
            _coordinator,
            _state,
            _host,
            _focusManager
        )

            AddHandler _host.Invalidated, AddressOf OnHostInvalidated
        End Sub

        ''' <summary>
        ''' Exposes the live registry, so callers can register floats on it directly as well as
        ''' through RegisterDefaultFloats.
        ''' </summary>
        Friend ReadOnly Property Registry As DRAVOLIOFloatRegistry
            Get
                Return _registry
            End Get
        End Property

        ''' <summary>
        ''' Read from the host on each access; SetAvailableBoundsPx is the way to change it.
        ''' </summary>
        Public ReadOnly Property AvailableBoundsPx As SKRect
            Get
                Return _host.AvailableBoundsPx
            End Get
        End Property

        Friend ReadOnly Property InputRouter As DRAVOLIOFloatInputRouter
            Get
                Return _inputRouter
            End Get
        End Property

        Friend ReadOnly Property Host As DRAVOLIOFloatHost
            Get
                Return _host
            End Get
        End Property

        Friend ReadOnly Property FocusManager As DRAVOLIOFloatFocusManager
            Get
                Return _focusManager
            End Get
        End Property

        Public Sub SetAvailableBoundsPx(availableBoundsPx As SKRect)
            _host.SetAvailableBoundsPx(availableBoundsPx)
        End Sub

        ''' <summary>
        ''' Default floats are not registered by the constructor; this must be called to register
        ''' them.
        ''' </summary>
        Friend Sub RegisterDefaultFloats()
            DRAVOLIOFloatBootstrap.RegisterDefaultFloats(_registry)
        End Sub

        Friend Function Show(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
            Return _coordinator.Show(request)
        End Function

        ''' <summary>
        ''' Forwards to the coordinator with False as its third argument; the close reason defaults
        ''' to Programmatic.
        ''' </summary>
        Friend Function Close(
        handle As DRAVOLIOFloatHandle,
        Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic
    ) As Boolean
            Return _coordinator.Close(handle, reason, False)
        End Function

        ''' <summary>
        ''' Returns the coordinator's count for the owner key as it stands.
        ''' </summary>
        Friend Function CloseByOwner(
        ownerKey As String,
        Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic
    ) As Integer
            Return _coordinator.CloseByOwner(ownerKey, reason)
        End Function

        Friend Function IsOpen(handle As DRAVOLIOFloatHandle) As Boolean
            Return _coordinator.IsOpen(handle)
        End Function

        ''' <summary>
        ''' The presenter draws the host's current contents onto the given canvas using the theme
        ''' context.
        ''' </summary>
        Friend Sub Render(canvas As SKCanvas, ctx As ThemeContext)
            _presenter.Render(_host, canvas, ctx)
        End Sub

        ''' <summary>
        ''' These three queries are answered by the input router, not by the coordinator.
        ''' </summary>
        Public Function HasAnyFloatVisual() As Boolean
            Return _inputRouter.HasAnyFloatVisual()
        End Function

        Public Function HasInteractiveFloat() As Boolean
            Return _inputRouter.HasInteractiveFloat()
        End Function

        Public Function HasBlockingFloat() As Boolean
            Return _inputRouter.HasBlockingFloat()
        End Function

        ''' <summary>
        ''' Each Route method returns the input router's Boolean unchanged; the caller decides from
        ''' it what to do with the input.
        ''' </summary>
        Friend Function RoutePointerMove(ctx As ThemeContext, ptPx As SKPoint) As Boolean
            Return _inputRouter.RoutePointerMove(ctx, ptPx)
        End Function

        Friend Function RoutePointerDown(ctx As ThemeContext, ptPx As SKPoint, button As MouseButtons) As Boolean
            Return _inputRouter.RoutePointerDown(ctx, ptPx, button)
        End Function

        Friend Function RoutePointerUp(ctx As ThemeContext, ptPx As SKPoint, button As MouseButtons) As Boolean
            Return _inputRouter.RoutePointerUp(ctx, ptPx, button)
        End Function

        Friend Function RoutePointerWheel(ctx As ThemeContext, ptPx As SKPoint, delta As Integer) As Boolean
            Return _inputRouter.RoutePointerWheel(ctx, ptPx, delta)
        End Function

        Friend Function RouteKeyDown(ctx As ThemeContext, keyCode As Keys) As Boolean
            Return _inputRouter.RouteKeyDown(ctx, keyCode)
        End Function

        Friend Function RouteKeyUp(ctx As ThemeContext, keyCode As Keys) As Boolean
            Return _inputRouter.RouteKeyUp(ctx, keyCode)
        End Function

        Friend Function RouteTextInput(ctx As ThemeContext, text As String) As Boolean
            Return _inputRouter.RouteTextInput(ctx, text)
        End Function

        ''' <summary>
        ''' The Win32 IME message arrives as raw handle, message and parameter values and is
        ''' forwarded to the router unchanged.
        ''' </summary>
        Friend Function RouteWin32ImeMessage(
        ctx As ThemeContext,
        hwnd As IntPtr,
        message As Integer,
        wParam As IntPtr,
        lParam As IntPtr
    ) As Boolean
            Return _inputRouter.RouteWin32ImeMessage(ctx, hwnd, message, wParam, lParam)
        End Function

        Friend Sub HostLostFocus()
            _inputRouter.HostLostFocus()
        End Sub

        ''' <summary>
        ''' Unlike the other Route methods, escape handling takes no theme context.
        ''' </summary>
        Friend Function RouteEscapeKey() As Boolean
            Return _inputRouter.RouteEscapeKey()
        End Function

        ''' <summary>
        ''' Outside-pointer routing can target either a whole slot or one float handle.
        ''' </summary>
        Friend Function RouteOutsidePointerForSlot(slot As DRAVOLIOFloatSlot) As Boolean
            Return _inputRouter.RouteOutsidePointerForSlot(slot)
        End Function

        Friend Function RouteOutsidePointerToHandle(handle As DRAVOLIOFloatHandle) As Boolean
            Return _inputRouter.RouteOutsidePointerToHandle(handle)
        End Function

        ''' <summary>
        ''' A subscriber exception is passed to DRAVOLIOExceptionSilencer.Swallow, so it does not
        ''' propagate back into the host's raise of its own Invalidated event.
        ''' </summary>
        Private Sub OnHostInvalidated(sender As Object, e As EventArgs)
            ' RaiseEvent does nothing when there are no subscribers.
            Try
                RaiseEvent Invalidated(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, "DRAVOLIOFloatRuntime.Invalidated", "OnHostInvalidated")
            End Try
        End Sub

    End Class

End Namespace
