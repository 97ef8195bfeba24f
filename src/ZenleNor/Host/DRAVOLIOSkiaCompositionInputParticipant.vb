' Adapts the composition bridge to the routing participant contract. Unlike the scroll
' participant, it takes moves only while the bridge holds capture, so uncaptured hovering never
' reaches it; a left-button press the bridge accepts starts capture on both the bridge and the
' SKGLControl. Release and focus loss both finish with the bridge's ClearCapture followed by
' dropping Control capture, whether or not the cancel step succeeds.
Option Strict On
Option Explicit On

Imports SkiaSharp.Views.Desktop
Imports System.Windows.Forms

Namespace ZenleNor.Host

    Friend NotInheritable Class DRAVOLIOSkiaCompositionInputParticipant
        Inherits DRAVOLIOSkiaInputParticipantBase

        Private ReadOnly _bridge As DRAVOLIOSkiaCompositionInputBridge
        Private ReadOnly _sk As SKGLControl

        Friend Sub New(bridge As DRAVOLIOSkiaCompositionInputBridge, sk As SKGLControl)
            If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            _bridge = bridge
            _sk = sk
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Composition"
            End Get
        End Property

        Public Overrides ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
            Get
                Return DRAVOLIOInputRoutingPriority.Composition
            End Get
        End Property

        ''' <summary>
        ''' Capture state comes only from the bridge; Capabilities below is rebuilt from it on each
        ''' read.
        ''' </summary>
        Public Overrides ReadOnly Property HasPointerCapture As Boolean
            Get
                Return _bridge.IsCaptured
            End Get
        End Property

        Public Overrides ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities
            Get
                Return New DRAVOLIOInputParticipantCapabilities(
                    acceptsWheel:=True,
                    hasCapture:=HasPointerCapture,
                    blocksLowerPriority:=HasPointerCapture,
                    wantsHoverSync:=HasPointerCapture,
                    wheelFallbackOnly:=Not HasPointerCapture)
            End Get
        End Property

        Public Overrides Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' Moves matter only during a captured interaction; every captured move is reported
            ' handled, stops routing and clears lower participants' hover.
            If Not HasPointerCapture Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            _bridge.PointerMove(args.XPx, args.YPx)
            Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, True, False)
        End Function

        Public Overrides Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' Only the left button can begin a capture, matching PointerUp, which ends capture
            ' only on a left-button release.
            If args.Button <> MouseButtons.Left Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            If _bridge.PointerDown(args.XPx, args.YPx, args.Button) Then
                ' 中文说明：
                ' Composition 捕获与鼠标捕获必须同进同退，
                ' 否则会出现“Bridge 仍在 Capture，但宿主 Control 已丢失鼠标捕获”的假死态。
                SetMouseCapture(True)
                ' Starting capture also releases lower participants' captures and clears their
                ' hover.
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, True, True, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' Releasing another button during a left drag passes through and keeps capture, so the
            ' drag ends only on the left-button up.
            If Not HasPointerCapture OrElse args.Button <> MouseButtons.Left Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            _bridge.PointerUp(args.XPx, args.YPx, args.Button)
            SetMouseCapture(False)
            Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, True, False)
        End Function

        Public Overrides Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' The wheel is offered to the bridge whether or not it is captured; a declined wheel
            ' continues routing.
            If _bridge.PointerWheel(args.XPx, args.YPx, args.WheelDelta) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerLeave() As DRAVOLIOInputRoutingResult
            If Not HasPointerCapture Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            ' Leaving the control mid-drag cancels the interaction and drops Control capture;
            ' without capture, leave events pass through.
            _bridge.PointerCancel()
            SetMouseCapture(False)
            Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
        End Function

        ''' <summary>
        ''' An exception from PointerCancel still propagates once the Finally block has run; unlike
        ''' HostLostFocus, this method does not swallow it.
        ''' </summary>
        Public Overrides Sub ReleasePointerCapture()
            Try
                _bridge.PointerCancel()
            Finally
                ' 中文说明：
                ' Cancel 只作为兜底对象内 mouse-up 的最佳努力路径；
                ' 无论 Cancel 是否异常，都必须清掉宿主 Control 上残留的鼠标捕获，
                ' 否则一次中断就会让 Composition 失去释放机会。
                _bridge.ClearCapture()
                SetMouseCapture(False)
            End Try
        End Sub

        ''' <summary>
        ''' Same clean-up as ReleasePointerCapture, except that a failing cancel is swallowed as a
        ''' diagnostic and does not escape this method.
        ''' </summary>
        Public Overrides Sub HostLostFocus()
            Try
                _bridge.PointerCancel()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Composition.HostLostFocus", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "HostLostFocus")
            Finally
                ' 中文说明：
                ' 宿主丢焦点是兜底释放场景，不能依赖 Cancel 内部是否继续向下传播。
                ' 这里必须先清桥内 Capture，再清 Control 级鼠标捕获，
                ' 避免离开当前窗口后 Composition 继续残留鼠标按下态。
                _bridge.ClearCapture()
                SetMouseCapture(False)
            End Try
        End Sub

        ''' <summary>
        ''' Exceptions from setting Capture are swallowed and logged as diagnostics, so routing
        ''' results are still returned.
        ''' </summary>
        Private Sub SetMouseCapture(enable As Boolean)
            Try
                _sk.Capture = enable
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.Composition.SetMouseCapture", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "SetMouseCapture")
            End Try
        End Sub

    End Class

End Namespace
