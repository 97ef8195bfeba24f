' Owns a composition host runtime built from the root host and exposes it to the rest of the host.
' The layout, page and screen facades are read straight from that runtime, scroll indicators are
' drawn through it, and rebuilds are forwarded to it. At construction it hands six pointer
' callbacks to the input coordinator. The four callbacks that carry a position convert client
' pixels to logical points through the viewport coordinator before calling the runtime. One
' disposed flag gates every forwarding method, so after Dispose, rendering, rebuilds and pointer
' routing all stop and report False where a result is expected.
Option Explicit On
Option Strict On

Imports System.Windows.Forms
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Host

    ' =========================================================
    ' DRAVOLIOSkiaHostCompositionCoordinator.vb
    ' 作用：
    ' 1) 隔離 Host 的 composition runtime ownership、layout/page/screen facade、
    '    scroll indicator overlay 與 composition pointer routing
    ' 2) pointer 座標由 viewport 轉為 logical point 後交給 runtime
    ' =========================================================
    Friend NotInheritable Class DRAVOLIOSkiaHostCompositionCoordinator
        Implements IDisposable

        ''' <summary>
        ''' Created in the constructor and disposed only by this class's Dispose; the facade
        ''' properties and every routing method go through it.
        ''' </summary>
        Private ReadOnly _runtime As DRAVOLIOCompositionHostRuntime
        ''' <summary>
        ''' Used only to turn client pixel coordinates into logical points before pointer events
        ''' reach the runtime.
        ''' </summary>
        Private ReadOnly _viewport As DRAVOLIOSkiaHostViewportCoordinator

        Private _disposed As Boolean

        ''' <summary>
        ''' All three arguments are required. A Nothing argument throws before any runtime is
        ''' created or any callback is attached, so a failed construction leaves the input
        ''' coordinator untouched.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost,
                       input As DRAVOLIOSkiaRootInputCoordinator,
                       viewport As DRAVOLIOSkiaHostViewportCoordinator)
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            If input Is Nothing Then
                Throw New ArgumentNullException(NameOf(input))
            End If

            If viewport Is Nothing Then
                Throw New ArgumentNullException(NameOf(viewport))
            End If

            _viewport = viewport
            _runtime = New DRAVOLIOCompositionHostRuntime(rootHost)

            ' The runtime is assigned before the callbacks are attached, so a pointer event
            ' delivered right after attachment already finds a runtime to route to.
            input.AttachCompositionPointerRouter(
                AddressOf RoutePointerDownPx,
                AddressOf RoutePointerMovePx,
                AddressOf RoutePointerUpPx,
                AddressOf RoutePointerWheelPx,
                AddressOf RoutePointerLeave,
                AddressOf RoutePointerCancel)
        End Sub

        Friend ReadOnly Property Runtime As DRAVOLIOCompositionHostRuntime
            Get
                Return _runtime
            End Get
        End Property

        ''' <summary>
        ''' The facade getters have no disposed check and keep returning the runtime's members after
        ''' Dispose.
        ''' </summary>
        Friend ReadOnly Property Layout As DRAVOLIOHostLayoutFacade
            Get
                Return _runtime.Layout
            End Get
        End Property

        Friend ReadOnly Property Page As DRAVOLIOHostPageFacade
            Get
                Return _runtime.Page
            End Get
        End Property

        Friend ReadOnly Property Screen As DRAVOLIOHostScreenFacade
            Get
                Return _runtime.Screen
            End Get
        End Property

        Friend Sub RenderScrollIndicators(canvas As SKCanvas, ctx As JalriRexContext)
            If _disposed Then Return
            If _runtime Is Nothing Then Return

            _runtime.RenderScrollIndicators(canvas, ctx)
        End Sub

        ''' <summary>
        ''' Returns False without calling the runtime once this coordinator is disposed; otherwise
        ''' it returns whatever the runtime's rebuild reports.
        ''' </summary>
        Friend Function RebuildCurrent() As Boolean
            If _disposed Then Return False
            If _runtime Is Nothing Then Return False

            Return _runtime.RebuildCurrent()
        End Function

        Private Function RoutePointerMovePx(clientX As Integer, clientY As Integer) As Boolean
            If _disposed OrElse _runtime Is Nothing Then Return False

            ' Client pixels are divided by the viewport's DPI scale, so at a scale of 1.5 a move
            ' at (300, 150) reaches the runtime as logical (200, 100).
            Dim logicalPoint As SKPoint = _viewport.ClientPxToLogical(clientX, clientY)
            Return _runtime.RoutePointerMove(logicalPoint)
        End Function

        Private Function RoutePointerDownPx(clientX As Integer,
                                            clientY As Integer,
                                            button As MouseButtons) As Boolean
            If _disposed OrElse _runtime Is Nothing Then Return False
            ' Only the left button is routed. Right, middle and extra buttons return False without
            ' converting coordinates or calling the runtime, and the up handler applies the same
            ' filter, so a non-left release is dropped just like its press.
            If button <> MouseButtons.Left Then Return False

            Dim logicalPoint As SKPoint = _viewport.ClientPxToLogical(clientX, clientY)
            Return _runtime.RoutePointerDown(logicalPoint)
        End Function

        Private Function RoutePointerUpPx(clientX As Integer,
                                          clientY As Integer,
                                          button As MouseButtons) As Boolean
            If _disposed OrElse _runtime Is Nothing Then Return False
            If button <> MouseButtons.Left Then Return False

            Dim logicalPoint As SKPoint = _viewport.ClientPxToLogical(clientX, clientY)
            Return _runtime.RoutePointerUp(logicalPoint)
        End Function

        Private Function RoutePointerWheelPx(clientX As Integer,
                                             clientY As Integer,
                                             delta As Integer) As Boolean
            If _disposed OrElse _runtime Is Nothing Then Return False

            Dim logicalPoint As SKPoint = _viewport.ClientPxToLogical(clientX, clientY)
            ' The wheel delta is passed through unscaled; only the position is converted to
            ' logical units.
            Return _runtime.RoutePointerWheel(logicalPoint, delta)
        End Function

        ''' <summary>
        ''' Leave and cancel carry no position, so no viewport conversion is involved.
        ''' </summary>
        Private Function RoutePointerLeave() As Boolean
            If _disposed OrElse _runtime Is Nothing Then Return False

            Return _runtime.RoutePointerLeave()
        End Function

        Private Function RoutePointerCancel() As Boolean
            If _disposed OrElse _runtime Is Nothing Then Return False

            Return _runtime.RoutePointerCancel()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return

            ' The flag is set before the runtime is disposed, so any routing callback invoked
            ' during or after teardown returns early instead of reaching a disposed runtime.
            _disposed = True

            Try
                If _runtime IsNot Nothing Then
                    _runtime.Dispose()
                End If

            Catch ex As Exception
                ' A failure while disposing the runtime goes to the silencer instead of
                ' propagating out of Dispose. The flag stays set, so a second Dispose call does
                ' not retry.
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, _
                    "HostComposition.Dispose", _
                    "Dispose")
            End Try
        End Sub

    End Class

End Namespace
