' Paints a form as a per-pixel-alpha layered window: a callback draws with SkiaSharp straight into
' a GDI DIB section, and UpdateLayeredWindow then hands that bitmap to the window. Render creates
' a screen DC and a memory DC and selects a top-down 32-bit DIB into the memory DC. It wraps the
' DIB's pixels in a Skia surface and either runs the callback on that surface or on a larger
' supersampled surface that is then scaled down into it. The bitmap has a padding border that the
' final update crops away. Each GDI object made in a call is released in that call's Finally
' block.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports SkiaSharp

Namespace ZenleNor.Application
Friend NotInheritable Class DRAVOLIOLayeredWindowPresenter

    ''' <summary>
    ''' The callback gets a canvas already offset by the padding, and scaled when supersampling,
    ''' plus the form's client size in logical pixels.
    ''' </summary>
    Friend Delegate Sub LayeredDrawCallback(
        canvas As SKCanvas,
        width As Integer,
        height As Integer)

    Private ReadOnly _owner As Form

    ''' <summary>
    ''' Extra pixels added on every side of the bitmap; drawing can reach them, but sourcePoint and
    ''' bitmapSize crop them away in the window update.
    ''' </summary>
    Private _renderPadding As Integer
    Private _supersampleScale As Integer

    ''' <summary>
    ''' Mitchell cubic resampling, shared by all instances, is used when the supersampled image is
    ''' drawn down to the final size.
    ''' </summary>
    Private Shared ReadOnly _imageSampling As New SKSamplingOptions(
        SKCubicResampler.Mitchell)

    Friend Sub New(
        owner As Form,
        Optional renderPadding As Integer = 2,
        Optional supersampleScale As Integer = 2)

        If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))

        _owner = owner
        ' The padding is clamped to zero or more and the supersample scale to at least 1; the
        ' property setters apply the same limits.
        _renderPadding = Math.Max(0, renderPadding)
        _supersampleScale = Math.Max(1, supersampleScale)

    End Sub

    Friend Property RenderPadding As Integer
        Get
            Return _renderPadding
        End Get
        Set(value As Integer)
            _renderPadding = Math.Max(0, value)
        End Set
    End Property

    Friend Property SupersampleScale As Integer
        Get
            Return _supersampleScale
        End Get
        Set(value As Integer)
            _supersampleScale = Math.Max(1, value)
        End Set
    End Property

    Friend Sub Render(drawCallback As LayeredDrawCallback)

        If drawCallback Is Nothing Then
            Throw New ArgumentNullException(NameOf(drawCallback))
        End If

        ' A form with no handle or a disposed form is skipped silently, since UpdateLayeredWindow
        ' needs a live handle.
        If _owner.IsDisposed OrElse Not _owner.IsHandleCreated Then Return

        Dim logicalWidth As Integer = _owner.ClientSize.Width
        If logicalWidth <= 0 Then Return

        Dim logicalHeight As Integer = _owner.ClientSize.Height
        If logicalHeight <= 0 Then Return

        ' Example: a 300x200 client area with padding 2 and scale 2 gives a 304x204 bitmap, a
        ' 1216-byte stride and a 608x408 supersampled surface.
        Dim bitmapWidth As Integer = logicalWidth + (_renderPadding * 2)
        Dim bitmapHeight As Integer = logicalHeight + (_renderPadding * 2)
        ' Four bytes per BGRA pixel, so rows are already 4-byte aligned and Skia's row stride
        ' matches the DIB's.
        Dim bitmapStride As Integer = bitmapWidth * 4

        Dim supersampledWidth As Integer = bitmapWidth * _supersampleScale
        Dim supersampledHeight As Integer = bitmapHeight * _supersampleScale

        ' A top-down layout puts row 0 at the top of memory, which is the order Skia writes.
        Dim bitmapInfo As DRAVOLIOLayeredWindowNativeMethods.BITMAPINFO =
            DRAVOLIOLayeredWindowNativeMethods.CreateTopDown32BitBitmapInfo(
                bitmapWidth,
                bitmapHeight)

        Dim screenDc As IntPtr = IntPtr.Zero
        Dim memoryDc As IntPtr = IntPtr.Zero
        Dim dibSectionHandle As IntPtr = IntPtr.Zero
        Dim previousBitmapHandle As IntPtr = IntPtr.Zero
        Dim bitsHandle As IntPtr = IntPtr.Zero

        Try

            ' The screen DC serves both as the target DC for UpdateLayeredWindow and as the
            ' template for the compatible memory DC.
            screenDc = DRAVOLIOLayeredWindowNativeMethods.GetDC(IntPtr.Zero)
            If screenDc = IntPtr.Zero Then
                Throw New InvalidOperationException("GetDC failed.")
            End If

            memoryDc = DRAVOLIOLayeredWindowNativeMethods.CreateCompatibleDC(screenDc)
            If memoryDc = IntPtr.Zero Then
                Throw New InvalidOperationException("CreateCompatibleDC failed.")
            End If

            ' CreateDIBSection returns a pointer to the DIB's own pixel memory in bitsHandle; the
            ' Skia surface below wraps that pointer, so drawing writes straight into the bitmap.
            dibSectionHandle = DRAVOLIOLayeredWindowNativeMethods.CreateDIBSection(
            memoryDc,
            bitmapInfo,
            0UI,
            bitsHandle,
            IntPtr.Zero,
            0UI)

            If Not DRAVOLIOLayeredWindowNativeMethods.IsValidGdiHandle(dibSectionHandle) OrElse
           bitsHandle = IntPtr.Zero Then

                Throw New InvalidOperationException("CreateDIBSection failed.")
            End If

            ' The DIB must be selected into the memory DC for UpdateLayeredWindow to read it; the
            ' previous bitmap is kept so it can be selected back before the DIB is deleted.
            previousBitmapHandle = DRAVOLIOLayeredWindowNativeMethods.SelectObject(memoryDc, dibSectionHandle)
            If DRAVOLIOLayeredWindowNativeMethods.IsNullOrInvalidGdiHandle(previousBitmapHandle) Then
                Throw New InvalidOperationException("SelectObject failed.")
            End If

            ' Premultiplied BGRA is the pixel format that per-pixel alpha blending with ULW_ALPHA
            ' expects.
            Using finalSurface As SKSurface = SKSurface.Create(
                New SKImageInfo(
                    bitmapWidth,
                    bitmapHeight,
                    SKColorType.Bgra8888,
                    SKAlphaType.Premul),
                bitsHandle,
                bitmapStride)

                If finalSurface Is Nothing Then
                    Throw New InvalidOperationException("Final surface creation failed.")
                End If

                Dim finalCanvas As SKCanvas = finalSurface.Canvas
                finalCanvas.Clear(SKColors.Transparent)

                If _supersampleScale <= 1 Then
                    finalCanvas.Save()
                    finalCanvas.Translate(CSng(_renderPadding), CSng(_renderPadding))

                    drawCallback.Invoke(
                        finalCanvas,
                        logicalWidth,
                        logicalHeight)

                    finalCanvas.Restore()
                    finalCanvas.Flush()
                    finalSurface.Flush()

                Else

                    ' The surface is scaled before translating, so the padding offset is also
                    ' multiplied by the scale and maps back to exactly the padding once it is
                    ' drawn down.
                    Using highResSurface As SKSurface = SKSurface.Create(
                    New SKImageInfo(
                        supersampledWidth,
                        supersampledHeight,
                        SKColorType.Bgra8888,
                        SKAlphaType.Premul))

                        If highResSurface Is Nothing Then
                            Throw New InvalidOperationException("Supersampled surface creation failed.")
                        End If

                        Dim highResCanvas As SKCanvas = highResSurface.Canvas
                        highResCanvas.Clear(SKColors.Transparent)

                        highResCanvas.Save()
                        highResCanvas.Scale(CSng(_supersampleScale), CSng(_supersampleScale))
                        highResCanvas.Translate(CSng(_renderPadding), CSng(_renderPadding))

                        drawCallback.Invoke(
                            highResCanvas,
                            logicalWidth,
                            logicalHeight)

                        highResCanvas.Restore()
                        highResCanvas.Flush()
                        highResSurface.Flush()

                        ' Drawing the whole supersampled image into the full bitmap rect shrinks
                        ' it by the scale factor in one pass.
                        Using fullRenderImage As SKImage = highResSurface.Snapshot()
                            If fullRenderImage Is Nothing Then
                                Throw New InvalidOperationException("Snapshot failed.")
                            End If

                            Dim fullRectangle As New SKRect(
                            0.0F,
                            0.0F,
                            CSng(bitmapWidth),
                            CSng(bitmapHeight))

                            Using downscalePaint As New SKPaint()
                                downscalePaint.IsAntialias = True
                                downscalePaint.IsDither = True

                                finalCanvas.DrawImage(
                                fullRenderImage,
                                fullRectangle,
                                _imageSampling,
                                downscalePaint)
                            End Using
                        End Using
                    End Using

                    ' Flushing before the window update makes sure all Skia drawing has reached
                    ' the DIB memory that GDI reads.
                    finalCanvas.Flush()
                    finalSurface.Flush()

                End If
            End Using

            ' The form's current screen position is used as the destination, so updating the image
            ' does not move the window.
            Dim destinationPoint As New DRAVOLIOLayeredWindowNativeMethods.POINT(
            _owner.Left,
            _owner.Top)

            ' Starting the source at the padding offset and copying only the logical size drops
            ' the padding border.
            Dim sourcePoint As New DRAVOLIOLayeredWindowNativeMethods.POINT(
            _renderPadding,
            _renderPadding)

            Dim bitmapSize As DRAVOLIOLayeredWindowNativeMethods.SIZE =
                DRAVOLIOLayeredWindowNativeMethods.CreateWindowSize(
                    logicalWidth,
                    logicalHeight)

            ' A constant alpha of 255 adds no overall fade on top of the per-pixel alpha.
            Dim blendFunction As DRAVOLIOLayeredWindowNativeMethods.BLENDFUNCTION =
                DRAVOLIOLayeredWindowNativeMethods.BLENDFUNCTION.CreatePerPixel(255)

            If Not DRAVOLIOLayeredWindowNativeMethods.UpdateLayeredWindow(
            _owner.Handle,
            screenDc,
            destinationPoint,
            bitmapSize,
            memoryDc,
            sourcePoint,
            0,
            blendFunction,
            DRAVOLIOLayeredWindowNativeMethods.ULW_ALPHA) Then

                Throw New Win32Exception(Marshal.GetLastWin32Error())
            End If

        Finally

            ' Cleanup runs in reverse order of creation: restore the old bitmap, delete the DIB,
            ' delete the memory DC, release the screen DC. Each step is guarded, so a failure
            ' partway through frees only what was made.
            If memoryDc <> IntPtr.Zero AndAlso
           DRAVOLIOLayeredWindowNativeMethods.IsValidGdiHandle(previousBitmapHandle) Then

                DRAVOLIOLayeredWindowNativeMethods.SelectObject(memoryDc, previousBitmapHandle)
            End If

            If DRAVOLIOLayeredWindowNativeMethods.IsValidGdiHandle(dibSectionHandle) Then
                DRAVOLIOLayeredWindowNativeMethods.DeleteObject(dibSectionHandle)
            End If

            If memoryDc <> IntPtr.Zero Then
                DRAVOLIOLayeredWindowNativeMethods.DeleteDC(memoryDc)
            End If

            If screenDc <> IntPtr.Zero Then
                DRAVOLIOLayeredWindowNativeMethods.ReleaseDC(IntPtr.Zero, screenDc)
            End If

        End Try

    End Sub

End Class
End Namespace
