' Keeps the Skia GL surface white while the control is created or resized by clearing the GL
' buffer and presenting it directly, outside the normal paint cycle. Windows background erasing is
' switched off in two places: OnPaintBackground does nothing, and WM_ERASEBKGND is answered as
' already done. Every pixel is therefore left to GL drawing.
Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports OpenTK.Graphics.OpenGL
Imports SkiaSharp.Views.Desktop
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Host
    Friend NotInheritable Class DRAVOLIOSkiaHostSurfaceControl
        Inherits SKGLControl

        ''' <summary>
        ''' Windows message for background erasing, intercepted in WndProc.
        ''' </summary>
        Private Const WM_ERASEBKGND As Integer = &H14

        Friend Sub New()
            ' Opaque and AllPaintingInWmPaint make WinForms skip its own background painting, and
            ' ResizeRedraw repaints on every resize.
            SetStyle(ControlStyles.Opaque Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint, True)
            UpdateStyles()
            BackColor = Color.White
        End Sub

        Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
            MyBase.OnHandleCreated(e)
            PrimeTransientResizeFrame()
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            PrimeTransientResizeFrame()
        End Sub

        Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
            MyBase.OnSizeChanged(e)
            PrimeTransientResizeFrame()
        End Sub

        ''' <summary>
        ''' Called after handle creation, resize and size change. It exits when there is no handle
        ''' or the client area has no width or height, since there is then no surface to clear.
        ''' </summary>
        Friend Sub PrimeTransientResizeFrame()
            If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
            If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Exit Sub

            Try
                ' MakeCurrent must come first so the GL calls below target this control's context.
                MakeCurrent()
                GL.Viewport(0, 0, Math.Max(1, ClientSize.Width), Math.Max(1, ClientSize.Height))
                GL.ClearColor(1.0F, 1.0F, 1.0F, 1.0F)
                GL.Clear(ClearBufferMask.ColorBufferBit Or ClearBufferMask.DepthBufferBit Or ClearBufferMask.StencilBufferBit)
                SwapBuffers()
            Catch ex As Exception
                ' Any GL failure goes to DRAVOLIOExceptionSilencer instead of escaping from resize
                ' or handle events.
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                    "HostSurface.PrimeTransientResizeFrame",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "PrimeTransientResizeFrame")
            End Try
        End Sub

        Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            If m.Msg = WM_ERASEBKGND Then
                ' A nonzero result tells Windows the background is erased, so the base procedure
                ' never paints it.
                m.Result = New IntPtr(1)
                Return
            End If

            MyBase.WndProc(m)
        End Sub

    End Class
End Namespace
