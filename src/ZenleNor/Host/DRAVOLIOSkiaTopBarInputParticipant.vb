' Adapts a top-bar input bridge to the shared input-participant contract by turning each pointer
' event into bridge calls and a routing result. Capture and hot state live only in the bridge;
' this class reads them through IsCaptured and IsHot to decide whether to consume an event or
' continue routing. Moves and the left release go to the bridge's captured handlers only while it
' reports capture. Hover is cleared whenever a press or a leave is passed on to other
' participants.
Imports System.Windows.Forms

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOSkiaTopBarInputParticipant
        Inherits DRAVOLIOSkiaInputParticipantBase

        ''' <summary>
        ''' Holds all the state behind every property and decision here, so it must not be null, as
        ''' the constructor enforces.
        ''' </summary>
        Private ReadOnly _bridge As DRAVOLIOSkiaTopBarInputBridge

        Friend Sub New(bridge As DRAVOLIOSkiaTopBarInputBridge)
            If bridge Is Nothing Then
                Throw New ArgumentNullException(NameOf(bridge))
            End If

            _bridge = bridge
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "TopBar"
            End Get
        End Property

        Public Overrides ReadOnly Property Priority As DRAVOLIOInputRoutingPriority
            Get
                Return DRAVOLIOInputRoutingPriority.TopBar
            End Get
        End Property

        Public Overrides ReadOnly Property HasPointerCapture As Boolean
            Get
                Return _bridge.IsCaptured
            End Get
        End Property

        Friend ReadOnly Property IsPointerHot As Boolean
            Get
                Return _bridge.IsHot
            End Get
        End Property

        Public Overrides ReadOnly Property Capabilities As DRAVOLIOInputParticipantCapabilities
            Get
                ' The second flag follows capture and the third follows capture or hover, and the
                ' object is rebuilt on every read, so it always reflects the bridge's current
                ' state.
                Return New DRAVOLIOInputParticipantCapabilities(
                    True,
                    HasPointerCapture,
                    HasPointerCapture OrElse IsPointerHot,
                    True,
                    False)
            End Get
        End Property

        Friend Function IsInTopBar(xPx As Integer, yPx As Integer) As Boolean
            Return _bridge.IsInTopBar(xPx, yPx)
        End Function

        Public Overrides Function WantsPointer(xPx As Integer, yPx As Integer) As Boolean
            ' Hot state alone is enough to claim the pointer, so once the bridge marks something
            ' hot, the top bar keeps taking events outside its area until that state is cleared.
            Return _bridge.WantsPoint(xPx, yPx) OrElse _bridge.IsInTopBar(xPx, yPx) OrElse _bridge.IsHot
        End Function

        Public Overrides Function PointerMove(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' While captured, every move goes to the captured handler and is consumed wherever it
            ' lands, so a drag that leaves the bar still reaches the bridge.
            If HasPointerCapture Then
                _bridge.PointerMoveCaptured(args.XPx, args.YPx, args.ScreenPoint)
                Return DRAVOLIOInputRoutingResult.HandledResult(
                    True,
                    False,
                    False,
                    True,
                    False)
            End If

            ' The bridge sees each uncaptured move before WantsPointer is checked. That order lets
            ' a move that sets the hot state be consumed in the same call.
            _bridge.RouteNormalMove(args.XPx, args.YPx, args.ScreenPoint)
            If WantsPointer(args.XPx, args.YPx) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(
                    True,
                    False,
                    False,
                    True,
                    False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerDown(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' Only a left press is offered to the bridge; AndAlso short-circuits, so other buttons
            ' never reach TryRoutePointerDown.
            If args.Button = MouseButtons.Left AndAlso _bridge.TryRoutePointerDown(args.XPx, args.YPx, args.ScreenPoint) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(
                    True,
                    True,
                    True,
                    True,
                    False)
            End If

            ' An unclaimed press drops top-bar hover before routing goes on, so a lower
            ' participant taking the press does not leave the bar looking hot.
            ClearPointerHover()
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerUp(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' Only a left release that ends a top-bar capture is consumed.
            If Not HasPointerCapture OrElse args.Button <> MouseButtons.Left Then
                Return DRAVOLIOInputRoutingResult.ContinueRouting()
            End If

            _bridge.PointerUpCaptured(args.XPx, args.YPx, args.ScreenPoint)
            ' Unlike the move results, this one sets the fifth flag, which marks the end of the
            ' captured sequence.
            Return DRAVOLIOInputRoutingResult.HandledResult(
                True,
                True,
                False,
                False,
                True)
        End Function

        Public Overrides Function PointerWheel(args As DRAVOLIOSkiaPointerInputArgs) As DRAVOLIOInputRoutingResult
            ' Wheel input is consumed but never forwarded to the bridge, so scrolling over the bar
            ' is swallowed rather than reaching participants beneath it.
            If HasPointerCapture OrElse WantsPointer(args.XPx, args.YPx) Then
                Return DRAVOLIOInputRoutingResult.HandledResult(
                    True,
                    True,
                    False,
                    False,
                    False)
            End If

            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        Public Overrides Function PointerLeave() As DRAVOLIOInputRoutingResult
            ' Leaving while captured keeps the hover and is consumed, so a drag outside the
            ' control is not cut short.
            If HasPointerCapture Then
                Return DRAVOLIOInputRoutingResult.HandledResult(
                    True,
                    True,
                    False,
                    False,
                    False)
            End If

            ClearPointerHover()
            Return DRAVOLIOInputRoutingResult.ContinueRouting()
        End Function

        ''' <summary>
        ''' Both resets go straight to the bridge, which owns the capture and hot state these hooks
        ''' clear.
        ''' </summary>
        Public Overrides Sub ReleasePointerCapture()
            _bridge.ReleaseCapture()
        End Sub

        Public Overrides Sub ClearPointerHover()
            _bridge.ClearHotState()
        End Sub
    End Class
End Namespace
