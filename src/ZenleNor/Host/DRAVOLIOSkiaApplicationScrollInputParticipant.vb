' Adapts the top-level application scroll bridge to the routing participant contract, turning each
' pointer event into a bridge call plus a routing result. The bridge owns capture:
' HasPointerCapture reads its IsCaptured, and Capabilities is recomputed from it on each read, so
' this participant blocks lower priorities only while a drag is live. A left-button press the
' bridge accepts also sets Control-level mouse capture on the SKGLControl, and pointer-up, leave,
' release and focus loss end the bridge interaction and drop that capture.
Option Strict On
Option Explicit On

Imports SkiaSharp.Views.Desktop
Imports System.Windows.Forms

Namespace ZenleNor.Host

    Friend NotInheritable Class DRAVOLIOSkiaApplicationScrollInputParticipant
        Inherits DRAVOLIOSkiaInputParticipantBase

        ''' <summary>
        ''' Receives every translated event; its IsCaptured is the single source of capture state
        ''' for this participant.
        ''' </summary>
        Private ReadOnly _bridge As DRAVOLIOSkiaApplicationScrollInputBridge
        Private ReadOnly _sk As SKGLControl

        Friend Sub New(bridge As DRAVOLIOSkiaApplicationScrollInputBridge, sk As SKGLControl)
            If bridge Is Nothing Then Throw New ArgumentNullException(NameOf(bridge))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            _bridge = bridge
            _sk = sk
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "ApplicationScroll"
            End Get
        End Property

        Public Overrides ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
            Get
                Return DRAVOLIOInputRoutingPriority.ApplicationScroll
            End Get
        End Property

        Public Overrides ReadOnly Property HasPointerCapture As Boolean
            Get
                Return _bridge.IsCaptured
            End Get
        End Property

        ''' <summary>
        ''' Built anew on each read so the flags follow capture: captured means blocking and hover
        ''' sync with wheel fallback off, uncaptured means the reverse, and the wheel is accepted
        ''' either way.
        ''' </summary>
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

        Public Overrides Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean
            Return _bridge.WantsPointer(xPx, yPx)
        End Function

        Public Overrides Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If args Is Nothing Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            ' Without capture, moves outside the bridge's area pass straight through; with
            ' capture, every move reaches the bridge even after the pointer leaves that area, so a
            ' drag keeps following the pointer.
            If Not HasPointerCapture AndAlso Not _bridge.WantsPointer(args.XPx, args.YPx) Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            ' When the bridge consumes the move, lower hover is cleared only during a drag, so
            ' plain hovering leaves lower participants' hover untouched.
            If _bridge.PointerMove(args.XPx, args.YPx) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(
                    True,
                    True,
                    False,
                    HasPointerCapture,
                    False)
            End If

            ' A captured move that the bridge did not consume still stops routing, so moves during
            ' a drag never reach lower participants.
            If HasPointerCapture Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, True, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If args Is Nothing Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            ' Only the left button can start an interaction; other buttons go on to lower
            ' participants.
            If args.Button <> MouseButtons.Left Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            If _bridge.PointerDown(args.XPx, args.YPx, args.Button) Then
                ' 中文说明：
                ' 顶层 ApplicationScroll 拖拽条也依赖 Control 级鼠标捕获保证拖拽稳定性。
                SetMouseCapture(True)
                ' Starting a drag also releases lower participants' captures and clears their
                ' hover, since this participant now owns the pointer.
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, True, True, False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If args Is Nothing Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            ' An up with no live drag does not belong here and passes on; with a drag, the up is
            ' always reported handled whatever the bridge does with it.
            If Not HasPointerCapture Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            _bridge.PointerUp(args.XPx, args.YPx, args.Button)
            SetMouseCapture(False)
            Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, True, False)
        End Function

        Public Overrides Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            If args Is Nothing Then Return DRAVOLIOInputRoutingResult.ContinueRouting()
            ' The wheel is offered to the bridge whether or not a drag is live; if the bridge
            ' declines it, routing continues.
            If _bridge.PointerWheel(args.XPx, args.YPx, args.WheelDelta) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
            End If
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerLeave() As DRAVOLIOInputRoutingResult
            ' Leaving the control mid-drag cancels the interaction instead of completing it, then
            ' frees the mouse capture.
            If Not HasPointerCapture Then Return DRAVOLIOInputRoutingResult.ContinueRouting()

            _bridge.PointerCancel()
            SetMouseCapture(False)
            Return DRAVOLIOInputRoutingResult.HandledResult(True, True, False, False, False)
        End Function

        Public Overrides Sub ReleasePointerCapture()
            ' The Finally drops Control capture even if the cancel throws; that exception still
            ' propagates to the caller.
            Try
                _bridge.PointerCancel()
            Finally
                SetMouseCapture(False)
            End Try
        End Sub

        Public Overrides Sub ClearPointerHover()
            Try
                _bridge.PointerLeave()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ApplicationScroll.ClearHover", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "ClearPointerHover")
            End Try
        End Sub

        ''' <summary>
        ''' Release runs before hover clearing; ClearPointerHover swallows its own errors, but an
        ''' exception from the cancel inside ReleasePointerCapture leaves this method before hover
        ''' is cleared.
        ''' </summary>
        Public Overrides Sub HostLostFocus()
            ReleasePointerCapture()
            ClearPointerHover()
        End Sub

        ''' <summary>
        ''' Any exception from setting Capture is swallowed as a diagnostic, so callers still return
        ''' their routing result.
        ''' </summary>
        Private Sub SetMouseCapture(enable As Boolean)
            Try
                _sk.Capture = enable
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "RootInput.ApplicationScroll.SetMouseCapture", ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "SetMouseCapture")
            End Try
        End Sub

    End Class

End Namespace
