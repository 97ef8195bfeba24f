' Converts between client pixels and logical units for the drawing surface, taking the DPI scale
' from one callback and the surface pixel size from another. Each conversion reads the scale at
' call time through SafeDpi, so a changed scale applies at once and an invalid one falls back to
' 1.0.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Host

    ' =========================================================
    ' DRAVOLIOSkiaHostViewportCoordinator.vb
    ' 作用：
    ' 1) 隔離 Host 的 surface/viewport/DPI/coordinate transform 選路
    ' 2) 座標語意：client px -> logical point、logical/px rect
    '    轉換、screen point -> client px point
    ' =========================================================
    Friend NotInheritable Class DRAVOLIOSkiaHostViewportCoordinator

        Private ReadOnly _sk As SKGLControl
        Private ReadOnly _getSurfaceSizePx As Func(Of SKSizeI)
        Private ReadOnly _getDpi As Func(Of Single)

        Friend Sub New(sk As SKGLControl,
                       getSurfaceSizePx As Func(Of SKSizeI),
                       getDpi As Func(Of Single))
            If sk Is Nothing Then
                Throw New ArgumentNullException(NameOf(sk))
            End If

            _sk = sk
            _getSurfaceSizePx = If(getSurfaceSizePx, Function() SKSizeI.Empty)
            ' Missing callbacks default to an empty surface size and a scale of 1.0.
            _getDpi = If(getDpi, Function() 1.0F)
        End Sub

        Friend Function GetSurfaceViewportPx(Optional topInsetLogical As Single = 0.0F) As SKRect
            Dim dpi As Single = SafeDpi()
            ' Negative insets are clamped to zero before scaling, so an inset of 24 logical units
            ' at a scale of 1.25 becomes 30 pixels.
            Dim topInsetPx As Single = Math.Max(0.0F, topInsetLogical) * dpi

            Return DRAVOLIOSkiaViewportTools.SurfaceViewportPx(_sk, _getSurfaceSizePx.Invoke(), topInsetPx)
        End Function

        Friend Function LogicalToPx(boundsLogical As SKRect) As SKRect
            Return DRAVOLIOSkiaViewportTools.LogicalToPx(boundsLogical, SafeDpi())
        End Function

        Friend Function PxToLogical(boundsPx As SKRect) As SKRect
            Return DRAVOLIOSkiaViewportTools.PxToLogical(boundsPx, SafeDpi())
        End Function

        Friend Function ClientPxToLogical(clientX As Single, clientY As Single) As SKPoint
            Dim dpi As Single = SafeDpi()
            ' Each coordinate is divided by the scale, so client (250, 100) at 1.25 gives logical
            ' (200, 80).
            Return New SKPoint(clientX / dpi, clientY / dpi)
        End Function

        Friend Function ScreenToClientPx(screenPoint As Point) As Point
            ' A disposed control yields Point.Empty instead of throwing.
            If _sk Is Nothing OrElse _sk.IsDisposed Then Return Point.Empty
            Return _sk.PointToClient(screenPoint)
        End Function

        Private Function SafeDpi() As Single
            Dim value As Single = _getDpi.Invoke()
            ' NaN, infinite, zero and negative scales all become 1.0, so the divisions in
            ' ClientPxToLogical never divide by zero or produce NaN.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return 1.0F
            End If

            Return value
        End Function

    End Class

End Namespace
