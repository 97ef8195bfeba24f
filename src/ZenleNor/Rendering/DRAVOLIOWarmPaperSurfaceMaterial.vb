' Paints a warm-paper surface material. A vertical three-stop body gradient fills the rounded
' bounds, then evenly spaced, slightly slanted horizontal lines in the palette's Line color are
' drawn inside that shape. Colors come from DRAVOLIOSurfaceMaterialThemeResolver for this Id and
' context, and spacing, insets and stroke width scale with the context's DPI. The canvas is saved
' before the clip and restored in a Finally block, so the clip does not outlive the call even when
' drawing throws.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOWarmPaperSurfaceMaterial
        Implements IMASSurfaceMaterial

        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return "surface.material.warm-paper"
            End Get
        End Property

        Friend Sub Draw(canvas As SKCanvas, context As DRAVOLIOSurfaceMaterialContext)
            If canvas Is Nothing Then
                Return
            End If

            If context Is Nothing Then
                Return
            End If

            Dim r As SKRect = context.BoundsPx
            Dim radius As Single = context.CornerRadiusPx

            ' Surfaces half a pixel or less in either dimension draw nothing.
            If r.Width <= 0.5F OrElse r.Height <= 0.5F Then
                Return
            End If

            If r.Width <= 0.5F OrElse r.Height <= 0.5F Then
                Return
            End If

            Dim palette As DRAVOLIOSurfaceMaterialPalette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(Id, context)
            Dim rr As SKRoundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(r, radius)

            ' The Mid color sits at 55% of the height.
            Using bodyShader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top),
                New SKPoint(r.Left, r.Bottom),
                New SKColor() {
                    palette.Top,
                    palette.Mid,
                    palette.Bottom
                },
                New Single() {
                    0.0F,
                    0.55F,
                    1.0F
                },
                SKShaderTileMode.Clamp
            )
                Using bodyPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = bodyShader
                }
                    canvas.DrawRoundRect(rr, bodyPaint)
                End Using
            End Using

            canvas.Save()

            Try
                ' Clipping to the rounded body keeps the lines and their round caps from crossing
                ' the corners.
                canvas.ClipRoundRect(rr, SKClipOperation.Intersect, True)

                ' Stroke width follows the DPI scale but is never thinner than 1 px.
                Using grainPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, context.Dpi),
                    .StrokeCap = SKStrokeCap.Round,
                    .Color = palette.Line
                }
                    ' Lines start 7 px × dpi below the top and are inset 12 px × dpi from each
                    ' side; each falls 0.8 px × dpi from its left end to its right end.
                    Dim y As Single = r.Top + 7.0F * context.Dpi
                    ' The gap is the larger of 9 px × dpi and one eighteenth of the height. At dpi
                    ' 1 a 360 px surface gets 20 px gaps from y = 7, giving lines at 7, 27 … 347,
                    ' 18 lines in all. A 90 px surface gets 9 px gaps.
                    Dim gap As Single = Math.Max(9.0F * context.Dpi, r.Height / 18.0F)

                    ' The loop ends because the gap is always positive, since the context's DPI is
                    ' above zero and the height above 0.5; the clip trims any part of a late line
                    ' outside the rounded shape.
                    While y < r.Bottom
                        canvas.DrawLine(
                            r.Left + 12.0F * context.Dpi,
                            y,
                            r.Right - 12.0F * context.Dpi,
                            y + 0.8F * context.Dpi,
                            grainPaint
                        )

                        y += gap
                    End While
                End Using
            Finally
                ' Restore runs even if drawing throws, which removes the clip; rr is disposed here
                ' after its last use.
                canvas.Restore()
                rr.Dispose()
            End Try
        End Sub

        Private Sub IMASSurfaceMaterial_Draw(canvas As SKCanvas, context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
            Draw(canvas, context)
        End Sub

    End Class
End Namespace
