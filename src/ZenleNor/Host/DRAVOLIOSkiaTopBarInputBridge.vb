' Routes pointer input from a Skia GL control to an attached top bar component. The caller
' attaches the component along with a function returning its rectangle in logical units; hit tests
' scale that rectangle by the host context DPI and compare it with pixel coordinates. A pointer
' down is claimed when the component wants capture at that point or the point lies inside the bar,
' and may turn on mouse capture. Captured moves and the release then go straight to the component,
' and ordinary moves use hover tracking. Exceptions from the component or the host are swallowed
' as diagnostics, and failed hit tests count as misses.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports ZenleNor.Components
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Host

    Friend NotInheritable Class DRAVOLIOSkiaTopBarInputBridge

        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _host As ThemeHost

        ''' <summary>
        ''' Set together by Attach and cleared together by Detach; HasTopBar requires both.
        ''' </summary>
        Private _topBar As DRAVOLIOTopBarComponent
        Private _getTopBarLogicalRect As Func(Of SkiaSharp.SKRect)

        ''' <summary>
        ''' _captured is true between a claimed pointer down and ReleaseCapture. _hot marks the
        ''' pointer as last seen over the bar or pressed on it.
        ''' </summary>
        Private _captured As Boolean
        Private _hot As Boolean

        Friend Sub New(sk As SKGLControl, host As ThemeHost)
            If sk Is Nothing Then Throw New ArgumentNullException("sk")
            If host Is Nothing Then Throw New ArgumentNullException("host")

            _sk = sk
            _host = host
        End Sub

        ''' <summary>
        ''' When UseMouseCapture is False, _captured is still tracked but the control's Capture is
        ''' never touched.
        ''' </summary>
        Friend Property UseMouseCapture As Boolean = True
        ''' <summary>
        ''' When True, ordinary moves reach the component only while inside the bar or on the first
        ''' move after leaving it.
        ''' </summary>
        Friend Property UseSmartMove As Boolean = True

        Friend ReadOnly Property HasTopBar As Boolean
            Get
                Return _topBar IsNot Nothing AndAlso _getTopBarLogicalRect IsNot Nothing
            End Get
        End Property

        Friend ReadOnly Property IsCaptured As Boolean
            Get
                Return _captured
            End Get
        End Property

        Friend ReadOnly Property IsHot As Boolean
            Get
                Return _hot
            End Get
        End Property

        ''' <summary>
        ''' Attaching a different component first detaches the old one, which clears its hover and
        ''' capture. Re-attaching the same one only replaces the rectangle function.
        ''' </summary>
        Friend Sub Attach(topBar As DRAVOLIOTopBarComponent, getTopBarLogicalRect As Func(Of SkiaSharp.SKRect))
            If topBar Is Nothing Then Throw New ArgumentNullException("topBar")
            If getTopBarLogicalRect Is Nothing Then Throw New ArgumentNullException("getTopBarLogicalRect")

            If _topBar IsNot Nothing AndAlso Not Object.ReferenceEquals(_topBar, topBar) Then
                Detach(_topBar)
            End If

            _topBar = topBar
            _getTopBarLogicalRect = getTopBarLogicalRect
        End Sub

        Friend Sub Detach(topBar As DRAVOLIOTopBarComponent)
            If _topBar Is Nothing Then Exit Sub
            ' Nothing detaches whatever is attached; a component other than the current one is
            ' ignored.
            If topBar IsNot Nothing AndAlso Not Object.ReferenceEquals(_topBar, topBar) Then Exit Sub

            ' Hover is cleared before capture is released, while _topBar is still set, so the
            ' departing component gets PointerLeave.
            ClearHotState()
            ReleaseCapture()

            _topBar = Nothing
            _getTopBarLogicalRect = Nothing
        End Sub

        ''' <summary>
        ''' Asks the component directly with the pixel point, regardless of the bar rectangle; any
        ''' exception counts as not wanted.
        ''' </summary>
        Friend Function WantsPoint(xPx As Integer, yPx As Integer) As Boolean
            If Not HasTopBar Then Return False

            Try
                Return _topBar.WantsCaptureAt(ToSurfacePointPx(xPx, yPx))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.TopBar.WantsPoint",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "WantsPoint",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Host\Input\DRAVOLIOSkiaTopBarInputBridge.vb",
                    112
                )
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Edges are inclusive. Example: logical rect 0,0,400,32 at DPI 1.5 becomes 0,0,600,48.
        ''' Then (600,48) is inside and (601,10) is outside.
        ''' </summary>
        Friend Function IsInTopBar(xPx As Integer, yPx As Integer) As Boolean
            Dim rPx As New SkiaSharp.SKRect
            If Not TryGetTopBarRectPx(rPx) Then Return False

            Dim mouse As SkiaSharp.SKPoint = ToSurfacePointPx(xPx, yPx)
            Return mouse.X >= rPx.Left AndAlso mouse.X <= rPx.Right AndAlso
                   mouse.Y >= rPx.Top AndAlso mouse.Y <= rPx.Bottom
        End Function

        ''' <summary>
        ''' Returns True whenever the point is wanted or inside the bar, even if the component's
        ''' PointerDown returns False or throws, so the press is consumed either way. Capture is
        ''' taken up front when the component wants it; otherwise only if PointerDown returns True.
        ''' A False return or an exception releases it. _hot stays set until release or a later
        ''' move.
        ''' </summary>
        Friend Function TryRoutePointerDown(xPx As Integer, yPx As Integer, screenPoint As Point) As Boolean
            If Not HasTopBar Then Return False

            Dim wantsCapture As Boolean = WantsPoint(xPx, yPx)
            Dim inTopBar As Boolean = IsInTopBar(xPx, yPx)
            If Not wantsCapture AndAlso Not inTopBar Then Return False

            _hot = True

            If wantsCapture Then
                _captured = True
                SetMouseCapture(True)
            Else
                ReleaseCapture()
            End If

            Try
                If _topBar.PointerDown(
                ToSurfacePointPx(xPx, yPx),
                ToScreenPoint(screenPoint.X, screenPoint.Y)
            ) Then
                    If Not _captured Then
                        _captured = True
                        SetMouseCapture(True)
                    End If
                Else
                    ReleaseCapture()
                End If
            Catch ex As Exception
                ReleaseCapture()
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.TopBar.PointerDown",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "TryRoutePointerDown",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Host\Input\DRAVOLIOSkiaTopBarInputBridge.vb",
                    168
                )
            End Try

            Return True
        End Function

        Friend Sub PointerMoveCaptured(xPx As Integer, yPx As Integer, screenPoint As Point)
            ' Runs only while captured and attached; each move sends both the surface point and
            ' the screen point.
            If Not _captured OrElse _topBar Is Nothing Then Exit Sub

            Try
                _topBar.PointerMove(ToSurfacePointPx(xPx, yPx))
                _topBar.PointerMoveScreen(ToScreenPoint(screenPoint.X, screenPoint.Y))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.TopBar.PointerMoveCaptured",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "PointerMoveCaptured",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Host\Input\DRAVOLIOSkiaTopBarInputBridge.vb",
                    183
                )
            End Try
        End Sub

        Friend Sub PointerUpCaptured(xPx As Integer, yPx As Integer, screenPoint As Point)
            ' Does nothing without capture, so a press that was not captured gets no PointerUp
            ' here.
            If Not _captured Then Exit Sub

            Try
                If _topBar IsNot Nothing Then
                    _topBar.PointerUp(ToSurfacePointPx(xPx, yPx), ToScreenPoint(screenPoint.X, screenPoint.Y))
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.TopBar.PointerUpCaptured",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "PointerUpCaptured",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Host\Input\DRAVOLIOSkiaTopBarInputBridge.vb",
                    199
                )
            Finally
                ' Runs even if the component throws or has been detached, so capture and hover
                ' always end with the press.
                ReleaseCapture()
                _hot = False
            End Try
        End Sub

        Friend Sub RouteNormalMove(xPx As Integer, yPx As Integer, screenPoint As Point)
            ' Computed before the HasTopBar check; without a bar it is simply False.
            Dim inTopBar As Boolean = IsInTopBar(xPx, yPx)

            If Not HasTopBar Then
                _hot = False
                Exit Sub
            End If

            Try
                If UseSmartMove Then
                    ' Example: a move from inside to outside still reaches the component once
                    ' because _hot was True. _hot then becomes False, and later outside moves are
                    ' skipped. PointerLeave is not sent here; only ClearHotState sends it.
                    If inTopBar OrElse _hot Then
                        _topBar.PointerMove(ToSurfacePointPx(xPx, yPx))
                        _topBar.PointerMoveScreen(ToScreenPoint(screenPoint.X, screenPoint.Y))
                    End If
                    _hot = inTopBar
                Else
                    _topBar.PointerMove(ToSurfacePointPx(xPx, yPx))
                    _topBar.PointerMoveScreen(ToScreenPoint(screenPoint.X, screenPoint.Y))
                    _hot = inTopBar
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.TopBar.RouteNormalMove",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "RouteNormalMove",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Host\Input\DRAVOLIOSkiaTopBarInputBridge.vb",
                    226
                )
            End Try
        End Sub

        ''' <summary>
        ''' Resets the hover flag even when no component is attached; a failing PointerLeave is
        ''' swallowed.
        ''' </summary>
        Friend Sub ClearHotState()
            _hot = False

            Try
                If _topBar IsNot Nothing Then _topBar.PointerLeave()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.TopBar.PointerLeave",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "ClearHotState",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Host\Input\DRAVOLIOSkiaTopBarInputBridge.vb",
                    241
                )
            End Try
        End Sub

        Friend Sub ReleaseCapture()
            ' Repeated calls leave the control's Capture alone once capture has been released.
            If Not _captured Then Exit Sub

            _captured = False
            SetMouseCapture(False)
        End Sub

        Private Function TryGetTopBarRectPx(ByRef rPx As SkiaSharp.SKRect) As Boolean
            ' Set to Empty first, so every False return leaves the output empty.
            rPx = SkiaSharp.SKRect.Empty
            If Not HasTopBar Then Return False

            Dim ctx As JalriRexContext = Nothing

            Try
                ctx = _host.TryGetContext()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.TopBar.TryGetContext",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "TryGetTopBarRectPx",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Host\Input\DRAVOLIOSkiaTopBarInputBridge.vb",
                    266
                )
                ctx = Nothing
            End Try

            Dim dpi As Single = 1.0F
            If ctx IsNot Nothing Then
                dpi = ctx.Dpi
                ' A missing context, or a DPI that is non-positive, NaN or infinite, falls back to
                ' 1, i.e. logical units are used as pixels.
                If dpi <= 0 OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            End If

            Dim rLogical As SkiaSharp.SKRect

            Try
                rLogical = _getTopBarLogicalRect()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.TopBar.GetRect",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "TryGetTopBarRectPx",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Host\Input\DRAVOLIOSkiaTopBarInputBridge.vb",
                    288
                )
                Return False
            End Try

            ' A failed, empty or zero-sized rectangle reports no bar, so hit tests miss.
            If rLogical.IsEmpty OrElse rLogical.Width <= 0 OrElse rLogical.Height <= 0 Then
                Return False
            End If

            rPx = New SkiaSharp.SKRect(
            rLogical.Left * dpi,
            rLogical.Top * dpi,
            rLogical.Right * dpi,
            rLogical.Bottom * dpi
        )

            Return True
        End Function

        Private Sub SetMouseCapture(enable As Boolean)
            If Not UseMouseCapture Then Exit Sub

            Try
                ' Control.Capture keeps mouse messages coming to the control while the button is
                ' held outside it.
                _sk.Capture = enable
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "RootInput.TopBar.SetMouseCapture",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "SetMouseCapture",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Core\Framework\Host\Input\DRAVOLIOSkiaTopBarInputBridge.vb",
                    314
                )
            End Try
        End Sub

        ''' <summary>
        ''' Both converters only cast integers to Single with no offset or scaling; the screen point
        ''' comes straight from the caller's screenPoint.
        ''' </summary>
        Private Shared Function ToSurfacePointPx(xPx As Integer, yPx As Integer) As SkiaSharp.SKPoint
            Return New SkiaSharp.SKPoint(CSng(xPx), CSng(yPx))
        End Function

        Private Shared Function ToScreenPoint(xPx As Integer, yPx As Integer) As SkiaSharp.SKPoint
            Return New SkiaSharp.SKPoint(CSng(xPx), CSng(yPx))
        End Function

    End Class

End Namespace
