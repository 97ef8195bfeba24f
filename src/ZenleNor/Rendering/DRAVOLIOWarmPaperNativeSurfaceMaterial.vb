' Fills a rounded rectangle with a warm paper look: first a three-stop vertical gradient whose
' alphas rise with the surface strength level, then faint, slightly slanted horizontal grain lines
' clipped to the same rounded shape. Id names this material to the surface material system. Draw
' reads the bounds, corner radius, strength level and dpi from the context.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOWarmPaperNativeSurfaceMaterial
        Implements IMASSurfaceMaterial

        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return "surface.material.warm-paper.native"
            End Get
        End Property

        Friend Sub Draw(canvas As SKCanvas, context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
            If canvas Is Nothing OrElse context Is Nothing Then Return

            Dim bounds As SKRect = context.BoundsPx
            Dim radius As Single = context.CornerRadiusPx
            If bounds.Width <= 0.5F OrElse bounds.Height <= 0.5F Then Return

            Dim rr As SKRoundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(bounds, radius)
            ' The factor is computed once and drives all four alphas: each gains factor × 8. At a
            ' factor of 1, for example, the top alpha goes from 242 to 250 and the grain alpha
            ' from 14 to 22.
            Dim surfaceFactor As Single = DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor(context.SurfaceStrengthLevel, 0.0F, 1.0F)

            Dim topColor As New SKColor(255, 251, 240, CByte(242 + CInt(surfaceFactor * 8.0F)))
            Dim midColor As New SKColor(249, 241, 223, CByte(238 + CInt(surfaceFactor * 8.0F)))
            Dim bottomColor As New SKColor(239, 225, 202, CByte(236 + CInt(surfaceFactor * 8.0F)))

            Using shader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top),
                New SKPoint(bounds.Left, bounds.Bottom),
                {topColor, midColor, bottomColor},
                {0.0F, 0.55F, 1.0F},
                SKShaderTileMode.Clamp)

                Using p As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = shader
                    }
                    canvas.DrawRoundRect(rr, p)
                End Using
            End Using

            ' Confines the grain lines to the rounded surface; the Restore after the loop removes
            ' the clip again.
            canvas.Save()
            canvas.ClipRoundRect(rr, SKClipOperation.Intersect, True)

            Using grainPaint As New SKPaint With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, context.Dpi),
                    .Color = New SKColor(140, 108, 64, CByte(14 + CInt(surfaceFactor * 8.0F)))
                }
                Dim y As Single = bounds.Top + 7.0F * context.Dpi
                ' Lines start 7 px × dpi below the top and repeat every 9 px × dpi or one
                ' eighteenth of the height, whichever is larger. A box 180 px tall at dpi 1 gets a
                ' 10 px gap, giving lines at 7, 17, … 177. Each line is inset 12 px × dpi at both
                ' ends and slopes down by 0.8 px × dpi.
                Dim gap As Single = Math.Max(9.0F * context.Dpi, bounds.Height / 18.0F)
                While y < bounds.Bottom
                    canvas.DrawLine(bounds.Left + 12.0F * context.Dpi, y, bounds.Right - 12.0F * context.Dpi, y + 0.8F * context.Dpi, grainPaint)
                    y += gap
                End While
            End Using

            canvas.Restore()
            rr.Dispose()
        End Sub
    End Class

End Namespace
