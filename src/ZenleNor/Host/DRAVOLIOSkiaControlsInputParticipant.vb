' Feeds mouse, keyboard, text and IME input from the Skia GL surface into a WinForms-style
' controls layer and reports each outcome as a routing result. Move, press, release and leave
' events are always reported as handled. Wheel, key, text and IME input fall back to
' ContinueRouting when the layer declines them. A left press sets _captured and turns on mouse
' capture for the surface. The matching release, ReleasePointerCapture or HostLostFocus clears
' both. While captured, PointerLeave leaves hover state untouched.
Imports System
Imports System.Windows.Forms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports ZenleNor.Theming

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOSkiaControlsInputParticipant
        Inherits DRAVOLIOSkiaInputParticipantBase

        ''' <summary>
        ''' _sk is used here only to toggle WinForms mouse capture through its Control base.
        ''' </summary>
        Private ReadOnly _sk As SKGLControl
        ''' <summary>
        ''' _host supplies the theming context, which only Win32ImeMessage needs.
        ''' </summary>
        Private ReadOnly _host As ThemeHost
        Private ReadOnly _controls As DRAVOLIOSkiaWinFormsControlsLayer
        ''' <summary>
        ''' True from a left press until its release or a forced release. It drives
        ''' HasPointerCapture, the second Capabilities flag and the PointerLeave guard.
        ''' </summary>
        Private _captured As Boolean

        Friend Sub New(sk As SKGLControl, host As ThemeHost, controls As DRAVOLIOSkiaWinFormsControlsLayer)
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))
            If controls Is Nothing Then Throw New ArgumentNullException(NameOf(controls))

            _sk = sk
            _host = host
            _controls = controls
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Controls"
            End Get
        End Property

        Public Overrides ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
            Get
                Return DRAVOLIOInputRoutingPriority.Controls
            End Get
        End Property

        Public Overrides ReadOnly Property HasPointerCapture As Boolean
            Get
                Return _captured
            End Get
        End Property

        Public Overrides ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities
            Get
                ' Only the second flag varies, mirroring _captured; the other four are fixed for
                ' this participant.
                Return New DRAVOLIOInputParticipantCapabilities(
                    True,
                    _captured,
                    False,
                    True,
                    False)
            End Get
        End Property

        Public Overrides Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            Dim changed As Boolean = _controls.ProcessMouseMove(args.XPx, args.YPx)
            ' The move is reported handled even when nothing changed; changed only sets the second
            ' result flag.
            Return DRAVOLIOInputRoutingResult.HandledResult(True, changed, False, False, False)
        End Function

        Public Overrides Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' The layer receives every button as its integer enum value, but only the left button
            ' starts capture. Other buttons leave _captured False, so PointerLeave still clears
            ' hover.
            Dim changed As Boolean = _controls.ProcessMouseDown(args.XPx, args.YPx, CInt(args.Button))
            If args.Button = MouseButtons.Left Then
                _captured = True
                SetMouseCapture(True)
            End If
            Return DRAVOLIOInputRoutingResult.HandledResult(True, changed, False, False, False)
        End Function

        Public Overrides Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            Dim changed As Boolean = _controls.ProcessMouseUp(args.XPx, args.YPx, CInt(args.Button))
            ' Releasing the left button ends the capture that a left press started. ProcessMouseMove
            ' is then replayed at the release point so hover reflects what is under the pointer now,
            ' not the control that was pressed. It sits left of OrElse, so it always runs.
            If _captured AndAlso args.Button = MouseButtons.Left Then
                ReleasePointerCapture()
                changed = _controls.ProcessMouseMove(args.XPx, args.YPx) OrElse changed
            End If
            Return DRAVOLIOInputRoutingResult.HandledResult(True, changed, False, False, False)
        End Function

        Public Overrides Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' The wheel is claimed only if the layer consumes it; otherwise routing continues so
            ' another participant can take it.
            If _controls.ProcessMouseWheel(args.XPx, args.YPx, args.WheelDelta) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerLeave() As DRAVOLIOInputRoutingResult
            ' While a left drag holds capture, leaving the surface is reported handled without
            ' calling ProcessMouseLeave. The pressed control keeps its state until PointerUp
            ' replays the move.
            If _captured Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, False, False, False, False)
            End If

            Dim changed As Boolean = _controls.ProcessMouseLeave()
            Return DRAVOLIOInputRoutingResult.HandledResult(True, changed, False, False, False)
        End Function

        Public Overrides Function KeyDown(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
            If e Is Nothing Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            ' A consumed key sets SuppressKeyPress, so WinForms raises no KeyPress for it and
            ' TextInput does not see the same keystroke again.
            If _controls.ProcessKeyDown(e.KeyCode) Then
                e.Handled = True
                e.SuppressKeyPress = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function KeyUp(e As KeyEventArgs) As DRAVOLIOInputRoutingResult
            If e Is Nothing Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            ' KeyUp mirrors KeyDown, and releases the layer does not consume keep routing.
            If _controls.ProcessKeyUp(e.KeyCode) Then
                e.Handled = True
                e.SuppressKeyPress = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function TextInput(e As KeyPressEventArgs, text As String) As DRAVOLIOInputRoutingResult
            If e Is Nothing Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            ' A Nothing text is passed on as an empty string, so the layer never receives Nothing.
            If _controls.ProcessTextInput(If(text, String.Empty)) Then
                e.Handled = True
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function Win32ImeMessage(m As Message) As DRAVOLIOInputRoutingResult
            If _controls Is Nothing OrElse _controls.Layer Is Nothing Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            Dim ctx As Theming.JalriRexContext = Nothing
            Try
                ' The context is fetched on each message. A lookup that throws or returns Nothing
                ' leaves the IME message to other participants.
                ctx = _host.TryGetContext()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Controls.TryGetContext",
                    ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                ctx = Nothing
            End Try
            If ctx Is Nothing Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            Dim handled As Boolean = False
            Try
                ' Any exception from the layer is logged as diagnostic-only and treated as
                ' unhandled, so the message continues routing.
                handled = _controls.Layer.Win32ImeMessage(ctx, m.HWnd, m.Msg, m.WParam, m.LParam)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Controls.Win32ImeMessage",
                    ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                handled = False
            End Try

            Return If(handled, DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False), DRAVOLIOInputRoutingResult.ContinueRouting())
        End Function

        Public Overrides Sub ReleasePointerCapture()
            ' The _captured guard means repeated calls, such as PointerUp followed by
            ' HostLostFocus, turn capture off only once.
            If Not _captured Then Return
            _captured = False
            SetMouseCapture(False)
        End Sub

        Public Overrides Sub ClearPointerHover()
            ' The changed flag is discarded because this call returns no routing result.
            _controls.ProcessMouseLeave()
        End Sub

        Public Overrides Sub HostLostFocus()
            ' This replaces the base sequence: capture is released first, then the layer is told
            ' about the focus loss. ClearPointerHover is not called here.
            ReleasePointerCapture()
            Try
                _controls.ProcessHostLostFocus()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Controls.HostLostFocus",
                    ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Private Sub SetMouseCapture(enable As Boolean)
            Try
                ' Capture is set on the surface control. A failure is swallowed as
                ' diagnostic-only, so the input handler that asked for it still completes.
                CType(_sk, Control).Capture = enable
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.Controls.SetMouseCapture",
                    ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub
    End Class
End Namespace
