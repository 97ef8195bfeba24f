' Holds the painter's shared state: three reusable paints, one cached bitmap per shadow kind with
' its draw padding and last-build keys, and the disposal flag. The keys start at -1, so no real
' request matches them before the first build. Every instance Draw method checks _disposed, so
' nothing touches released paints or bitmaps after Dispose.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.Values.Color

Namespace ZenleNor.Rendering
    Partial Friend NotInheritable Class DRAVOLIOShadowPainter
        Implements IDisposable

        ''' <summary>
        ''' Set once by Dispose. Every instance draw method exits early when it is true, while the
        ''' Shared helpers never read it.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Fill used only by RebuildOuter; its color and mask filter are set and cleared around
        ''' each build.
        ''' </summary>
        Private ReadOnly _buildFill As New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        ''' <summary>
        ''' Stroke paint for DrawInnerHalo; stroke width, color and mask filter are set on every
        ''' call.
        ''' </summary>
        Private ReadOnly _haloPaint As New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round}
        ''' <summary>
        ''' Fill shared by the card and layered rebuilds, which set the color and blur for each
        ''' layer.
        ''' </summary>
        Private ReadOnly _tmpFill As New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}

        ' -------- outer shadow cache --------
        Private _img As SKImage = Nothing
        ''' <summary>
        ''' Distance from the bitmap origin to the shape's top-left, subtracted when drawing.
        ''' </summary>
        Private _pad As Integer = 0
        ''' <summary>
        ''' RebuildOuter keeps this at 0 because the offset lives inside the bitmap.
        ''' </summary>
        Private _offsetY As Integer = 0

        ''' <summary>
        ''' Last-build keys for the outer shadow; float values are stored ×100 as integers and
        ''' compared on every DrawShadow call.
        ''' </summary>
        Private _lastW As Integer = -1
        Private _lastH As Integer = -1
        Private _lastDpi100 As Integer = -1
        Private _lastRadius100 As Integer = -1
        Private _lastBase As SKColor = Nothing
        Private _lastSigma100 As Integer = -1
        Private _lastOffY100 As Integer = -1
        Private _lastAlpha As Integer = -1

        ' -------- layered shadow cache --------
        Private _layerImg As SKImage = Nothing
        Private _layerPad As Integer = 0
        Private _layerOffsetY As Integer = 0

        ''' <summary>
        ''' Same role as the outer keys, with a separate sigma, offset and alpha for each layer.
        ''' </summary>
        Private _layerLastW As Integer = -1
        Private _layerLastH As Integer = -1
        Private _layerLastDpi100 As Integer = -1
        Private _layerLastRadius100 As Integer = -1
        Private _layerLastBase As SKColor = Nothing
        Private _layerLastSigA100 As Integer = -1
        Private _layerLastOffA100 As Integer = -1
        Private _layerLastAlA As Integer = -1
        Private _layerLastSigB100 As Integer = -1
        Private _layerLastOffB100 As Integer = -1
        Private _layerLastAlB As Integer = -1

        ' -------- card shadow cache --------
        Private _cardImg As SKImage = Nothing
        Private _cardPad As Integer = 0
        Private _cardOffsetY As Integer = 0

        ''' <summary>
        ''' Card keys, laid out like the layered set.
        ''' </summary>
        Private _cardLastW As Integer = -1
        Private _cardLastH As Integer = -1
        Private _cardLastDpi100 As Integer = -1
        Private _cardLastRadius100 As Integer = -1
        Private _cardLastBase As SKColor = Nothing
        Private _cardLastSigA100 As Integer = -1
        Private _cardLastOffA100 As Integer = -1
        Private _cardLastAlA As Integer = -1
        Private _cardLastSigB100 As Integer = -1
        Private _cardLastOffB100 As Integer = -1
        Private _cardLastAlB As Integer = -1

        ' ============================================================
        '  Dispose
        ' ============================================================

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Calls after the first do nothing.
            If _disposed Then Exit Sub
            _disposed = True

            ' SafeDisposeImage nulls each cache field, and the bitmaps are released before any
            ' paint disposal is attempted.
            SafeDisposeImage(_img)
            SafeDisposeImage(_layerImg)
            SafeDisposeImage(_cardImg)

            ' Each paint is disposed in its own Try, so one failure does not skip the rest;
            ' failures go to the exception silencer.
            Try : _buildFill.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, , NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Visual\Shadow\Painting\DRAVOLIOShadowPainter.Resources.vb", 95) : End Try
            Try : _haloPaint.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, , NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Visual\Shadow\Painting\DRAVOLIOShadowPainter.Resources.vb", 100) : End Try
            Try : _tmpFill.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, , NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Visual\Shadow\Painting\DRAVOLIOShadowPainter.Resources.vb", 105) : End Try
        End Sub

    End Class
End Namespace
