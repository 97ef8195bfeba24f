' Stand-in for SkiaSharp.Views.Desktop (package SkiaSharp.Views.WindowsForms, not served here).
' Both controls paint on a raster SKSurface laid over a GDI+ bitmap and raise PaintSurface on
' each paint. There is no GL context: SKGLControl.MakeCurrent throws NotSupportedException.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Namespace SkiaSharp.Views.Desktop

    Public Class SKPaintSurfaceEventArgs
        Inherits EventArgs

        Public Sub New(surface As SKSurface, info As SKImageInfo)
            Me.Surface = surface
            Me.Info = info
        End Sub

        Public ReadOnly Property Surface As SKSurface
        Public ReadOnly Property Info As SKImageInfo
    End Class

    Public Class SKPaintGLSurfaceEventArgs
        Inherits SKPaintSurfaceEventArgs

        Public Sub New(surface As SKSurface, info As SKImageInfo)
            MyBase.New(surface, info)
        End Sub
    End Class

    Friend Module RasterPainter
        ''' <summary>Runs draw on a surface over a premultiplied GDI+ bitmap, then shows the bitmap.</summary>
        Friend Sub Paint(control As Control, g As Graphics, draw As Action(Of SKSurface, SKImageInfo))
            Dim w As Integer = control.ClientSize.Width
            Dim h As Integer = control.ClientSize.Height
            If w <= 0 OrElse h <= 0 Then Return
            Dim info As New SKImageInfo(w, h, SKColorType.Bgra8888, SKAlphaType.Premul)
            Using bmp As New Bitmap(w, h, PixelFormat.Format32bppPArgb)
                Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadWrite, bmp.PixelFormat)
                Try
                    Using surface As SKSurface = SKSurface.Create(info, data.Scan0, data.Stride)
                        draw(surface, info)
                        surface.Canvas.Flush()
                    End Using
                Finally
                    bmp.UnlockBits(data)
                End Try
                g.DrawImageUnscaled(bmp, 0, 0)
            End Using
        End Sub
    End Module

    Public Class SKControl
        Inherits Control

        Public Event PaintSurface As EventHandler(Of SKPaintSurfaceEventArgs)

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            RasterPainter.Paint(Me, e.Graphics, Sub(s, i) OnPaintSurface(New SKPaintSurfaceEventArgs(s, i)))
            MyBase.OnPaint(e)
        End Sub

        Protected Overridable Sub OnPaintSurface(e As SKPaintSurfaceEventArgs)
            RaiseEvent PaintSurface(Me, e)
        End Sub
    End Class

    Public Class SKGLControl
        Inherits Control

        Public Event PaintSurface As EventHandler(Of SKPaintGLSurfaceEventArgs)

        Public Sub MakeCurrent()
            Throw New NotSupportedException("This stand-in has no GL context.")
        End Sub

        ''' <summary>
        ''' This does nothing in the stub, while the real SKGLControl presents the rendered GL back
        ''' buffer.
        ''' </summary>
        Public Sub SwapBuffers()
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            ' The real SKGLControl draws on a GPU-backed surface, but this stub paints through the
            ' same raster bitmap path as SKControl.
            RasterPainter.Paint(Me, e.Graphics, Sub(s, i) OnPaintSurface(New SKPaintGLSurfaceEventArgs(s, i)))
            MyBase.OnPaint(e)
        End Sub

        Protected Overridable Sub OnPaintSurface(e As SKPaintGLSurfaceEventArgs)
            RaiseEvent PaintSurface(Me, e)
        End Sub
    End Class

End Namespace
