' Routes surface input to floating runtime content through a bridge. It claims the events the
' bridge handles and, while a blocking float exists, swallows the rest so nothing beneath reacts.
' Each input handler first checks HasInteractiveInput and continues routing when no interactive
' float is present. Pointer coordinates are turned into SKPoint values for the bridge.
' _pointerWasOwnedByFloat detects the first move onto a float, so the lower hover is cleared only
' once. _captured pairs a handled left press with its release, and that release is forced even
' when the bridge throws.
Imports System
Imports System.Windows.Forms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports ZenleNor.FloatRuntime

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOSkiaFloatInputParticipant
        Inherits DRAVOLIOSkiaInputParticipantBase

        Private ReadOnly _bridge As DRAVOLIOSkiaFloatInputBridge
        Private ReadOnly _sk As SKGLControl
        ''' <summary>
        ''' True after a move the float claimed, whether handled or blocked. It resets when a move
        ''' passes through, when no interactive float exists, or when focus is lost.
        ''' </summary>
        Private _pointerWasOwnedByFloat As Boolean
        Private _captured As Boolean

        Friend Sub New(bridge As DRAVOLIOSkiaFloatInputBridge, sk As SKGLControl)
            If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            _bridge = bridge
            _sk = sk
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "FloatRuntime"
            End Get
        End Property

        Public Overrides ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
            Get
                Return DRAVOLIOInputRoutingPriority.FloatRuntime
            End Get
        End Property

        Friend ReadOnly Property HasInteractiveInput As Boolean
            Get
                Return _bridge.HasInteractiveFloat()
            End Get
        End Property

        Friend ReadOnly Property HasBlockingInput As Boolean
            Get
                Return _bridge.HasBlockingFloat()
            End Get
        End Property

        Public Overrides ReadOnly Property HasPointerCapture As Boolean
            Get
                Return _captured
            End Get
        End Property

        Public Overrides ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities
            Get
                ' Each flag is read once, so all Capabilities arguments come from the same pair of
                ' bridge queries.
                Dim interactive As Boolean = HasInteractiveInput
                Dim blocking As Boolean = HasBlockingInput
                ' An interactive float, a blocking float or an active capture sets the third flag.
                ' Interactive or captured sets the fourth, and the second mirrors _captured.
                Return New DRAVOLIOInputParticipantCapabilities(
                    interactive,
                    _captured,
                    interactive OrElse blocking OrElse _captured,
                    interactive OrElse _captured,
                    False)
            End Get
        End Property

        Public Overrides Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean
            ' The bridge decides ownership for the point given in surface pixels.
            Return _bridge.IsPointerOwnedByFloat(ToSurfacePointPx(xPx, yPx))
        End Function

        Public Overrides Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If Not HasInteractiveInput Then
                _pointerWasOwnedByFloat = False
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If
            Dim floatMove As DRAVOLIOFloatPointerMoveRoutingResult = _bridge.RoutePointerMove(ToSurfacePointPx(args.XPx, args.YPx))
            If floatMove.Handled Then
                ' The first claimed move after lower content had the pointer sets
                ' transitionedToFloat True, so the surface invalidates and lower hover is cleared.
                ' The next claimed move gets False and invalidates only if VisualChanged.
                Dim transitionedToFloat As Boolean = Not _pointerWasOwnedByFloat
                _pointerWasOwnedByFloat = True
                Return OwnsSurfaceResult(requiresInvalidate:=(floatMove.VisualChanged OrElse transitionedToFloat), clearLowerPointerHover:=transitionedToFloat)
            End If
            ' A blocking float owns the pointer even where it does not handle the move, so lower
            ' layers get no hover. Redraw and hover clearing happen only when entering this state.
            If HasBlockingInput Then
                Dim transitionedToBlockingFloat As Boolean = Not _pointerWasOwnedByFloat
                _pointerWasOwnedByFloat = True
                Return OwnsSurfaceResult(requiresInvalidate:=transitionedToBlockingFloat, clearLowerPointerHover:=transitionedToBlockingFloat)
            End If
            ' Passing through resets the flag, so the next claimed move counts as a fresh
            ' transition.
            _pointerWasOwnedByFloat = False
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If Not HasInteractiveInput Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            If _bridge.RoutePointerDown(ToSurfacePointPx(args.XPx, args.YPx), args.Button) Then
                ' Only a handled left press captures. A press the bridge declines never captures,
                ' even over a blocking float.
                If args.Button = MouseButtons.Left Then
                    _captured = True
                    SetMouseCapture(True)
                End If
                Return OwnsSurfaceResult()
            End If
            If HasBlockingInput Then Return OwnsSurfaceResult()
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If Not HasInteractiveInput Then
                ' Capture is released even with no interactive float, so a float removed between
                ' press and release does not leave the surface captured.
                ReleasePointerCapture()
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If
            Dim handledUp As Boolean
            Try
                handledUp = _bridge.RoutePointerUp(ToSurfacePointPx(args.XPx, args.YPx), args.Button)
            Finally
                If args.Button = MouseButtons.Left Then
                    ReleasePointerCapture()
                End If
            End Try
            If handledUp Then
                Return OwnsSurfaceResult()
            End If
            ' With a blocking float, an unhandled release is still owned, so lower layers see no
            ' stray up without its down.
            If HasBlockingInput Then Return OwnsSurfaceResult()
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If Not HasInteractiveInput Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            If _bridge.RoutePointerWheel(ToSurfacePointPx(args.XPx, args.YPx), args.WheelDelta) Then Return OwnsSurfaceResult()
            If HasBlockingInput Then Return OwnsSurfaceResult()
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function KeyDown(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
            If e Is Nothing OrElse Not HasInteractiveInput Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            If _bridge.RouteKeyDown(e.KeyCode) Then
                e.Handled = True
                ' A key the bridge consumes suppresses the KeyPress that would follow it.
                e.SuppressKeyPress = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If
            If HasBlockingInput Then
                e.Handled = True
                ' Under a blocking float the unclaimed key is swallowed, but KeyPress still fires.
                ' TextInput then offers the character to the bridge and swallows it if the bridge
                ' declines.
                e.SuppressKeyPress = False
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function KeyUp(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
            If e Is Nothing OrElse Not HasInteractiveInput Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            If _bridge.RouteKeyUp(e.KeyCode) Then
                e.Handled = True
                e.SuppressKeyPress = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If
            If HasBlockingInput Then
                e.Handled = True
                e.SuppressKeyPress = False
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function TextInput(e As KeyPressEventArgs, text As String) As DRAVOLIOInputRoutingResult
            If e Is Nothing OrElse Not HasInteractiveInput Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            If _bridge.RouteTextInput(If(text, String.Empty)) Then
                e.Handled = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If
            If HasBlockingInput Then
                e.Handled = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function Win32ImeMessage(m As Message) As DRAVOLIOInputRoutingResult
            If Not HasInteractiveInput Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            ' If the bridge handles the message it is claimed. Otherwise a blocking float still
            ' claims it, and only without one does routing continue.
            Return If(_bridge.RouteWin32ImeMessage(m), DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False), If(HasBlockingInput, DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False), DRAVOLIOInputRoutingResult.ContinueRouting()))
        End Function

        Public Overrides Sub ReleasePointerCapture()
            If Not _captured Then Return
            _captured = False
            SetMouseCapture(False)
        End Sub

        Public Overrides Sub HostLostFocus()
            ' Ownership is cleared first, and Finally releases capture even if the bridge throws.
            ' Unlike the base, ClearPointerHover is not called.
            _pointerWasOwnedByFloat = False
            Try
                _bridge.HostLostFocus()
            Finally
                ReleasePointerCapture()
            End Try
        End Sub

        Private Sub SetMouseCapture(enable As Boolean)
            Try
                CType(_sk, Control).Capture = enable
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex, "RootInput.Float.SetMouseCapture",
                    Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Private Shared Function OwnsSurfaceResult(Optional requiresInvalidate As Boolean = True, Optional clearLowerPointerHover As Boolean = True) As DRAVOLIOInputRoutingResult
            ' requiresInvalidate fills the second argument and clearLowerPointerHover the fourth,
            ' and the third is always True. Both default to True, so a bare call invalidates and
            ' clears lower hover.
            Return DRAVOLIOInputRoutingResult.HandledResult(True, requiresInvalidate, True, clearLowerPointerHover, False)
        End Function

        Private Shared Function ToSurfacePointPx(xPx As Integer, yPx As Integer) As SKPoint
            ' No scaling is applied: (12, 30) becomes SKPoint(12.0, 30.0).
            Return New SKPoint(CSng(xPx), CSng(yPx))
        End Function
    End Class
End Namespace
