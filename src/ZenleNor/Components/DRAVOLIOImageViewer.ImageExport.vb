' Renders the current image with the viewer's rotation and flips applied and writes the result to
' a file. CreateTransformedBitmap builds the rotated and flipped copy. ExportTransformedImage
' encodes that copy through the policy's format and quality mapping, then writes it.
' ExportRequested is raised before any work, and ImageExported is raised only after the write
' completes. Zoom and pan never reach the exported pixels.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Diagnostics
Imports SkiaSharp

Imports System.IO

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOImageViewer

    Public Function CreateTransformedBitmap() As SKBitmap
        If Not HasImage Then Return Nothing

        ' Any rotation that is not a multiple of 180 swaps the output size. For example, a 400x300
        ' image at 90 degrees produces a 300x400 bitmap.
        Dim swap As Boolean = _rotationDegrees Mod 180 <> 0
        Dim width As Integer = If(swap, _bitmap.Height, _bitmap.Width)
        Dim height As Integer = If(swap, _bitmap.Width, _bitmap.Height)
        If width <= 0 OrElse height <= 0 Then Return Nothing

        Dim result As New SKBitmap(width, height, False)
        Using canvas As New SKCanvas(result)
            canvas.Clear(SKColors.Transparent)
            ' Drawing centred on the origin makes the rotation and the negative-scale flips pivot
            ' on the image centre. The rotated image then lands exactly inside the swapped bounds.
            canvas.Translate(width / 2.0F, height / 2.0F)
            canvas.RotateDegrees(_rotationDegrees)
            canvas.Scale(If(_flippedHorizontal, -1.0F, 1.0F), If(_flippedVertical, -1.0F, 1.0F))

            Using imagePaint As New SKPaint() With {.IsAntialias = True, .FilterQuality = SKFilterQuality.High}
                Dim destination As New SKRect(-_bitmap.Width / 2.0F, -_bitmap.Height / 2.0F, _bitmap.Width / 2.0F, _bitmap.Height / 2.0F)
                canvas.DrawBitmap(_bitmap, destination, imagePaint)
            End Using
        End Using

        Return result
    End Function

    Public Function ExportTransformedImage(filePath As String, Optional format As DRAVOLIOImageExportFormat = DRAVOLIOImageExportFormat.Png, Optional quality As Integer = 100) As Boolean
        If String.IsNullOrWhiteSpace(filePath) OrElse Not HasImage Then Return False

        RaiseExportRequestedSafe()

        Try
            Using bitmap As SKBitmap = CreateTransformedBitmap()
                ' Each early Return False still disposes the objects the enclosing Using blocks
                ' have already created.
                If bitmap Is Nothing Then Return False
                Using image As SKImage = SKImage.FromBitmap(bitmap)
                    If image Is Nothing Then Return False
                    Using data As SKData = image.Encode(DRAVOLIOImageViewerVisualPolicy.MapExportFormat(format), DRAVOLIOImageViewerVisualPolicy.NormalizeExportQuality(quality))
                        If data Is Nothing Then Return False
                        Using stream As System.IO.FileStream = System.IO.File.Open(filePath, FileMode.Create, FileAccess.Write, FileShare.None)
                            data.SaveTo(stream)
                        End Using
                    End Using
                End Using
            End Using

            RaiseImageExportedSafe()
            Return True
        Catch ex As Exception
            ' Any failure while encoding, opening or writing the file is reported and turned into
            ' False. At that point ExportRequested has already fired and ImageExported has not.
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, NameOf(DRAVOLIOImageViewer) & ".ExportTransformedImage")
            Return False
        End Try
    End Function

End Class

End Namespace
