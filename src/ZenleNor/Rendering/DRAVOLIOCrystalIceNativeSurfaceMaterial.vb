' Draws a rounded rectangle with a cool-blue vertical gradient, then thin diagonal white strokes
' clipped to the same shape, using SkiaSharp. The RGB values are fixed, and the surface strength
' level changes only the alpha of the gradient stops and strokes. The explicit interface method
' forwards to the Friend Draw, so interface callers and callers holding the concrete type take the
' same path. Canvas state is saved before the clip and restored after the strokes, so the clip
' does not leak to later drawing.
Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOCrystalIceNativeSurfaceMaterial
        Implements IMASSurfaceMaterial

        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return "surface.material.crystal-ice.native"
            End Get
        End Property

        Friend Sub Draw(canvas As SKCanvas, context As DRAVOLIOSurfaceMaterialContext)
            If canvas Is Nothing OrElse context Is Nothing Then
                Return
            End If

            Dim rect = context.BoundsPx
            Dim radius = context.CornerRadiusPx
            ' Bounds of half a pixel or less in either direction draw nothing.
            If rect.Width <= 0.5F OrElse rect.Height <= 0.5F Then
                Return
            End If

            Dim roundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(rect, radius)
            ' The factor scales each alpha below. For example, with a factor of 0.5 the top stop's
            ' alpha is 222 + CInt(6.0) = 228.
            Dim factor = DRAVOLIOSurfaceMaterialPaintUtils.LevelFactor(context.SurfaceStrengthLevel, 0.0F, 1.0F)

            Dim top = New SKColor(CByte(236), CByte(250), CByte(255), CByte(222 + CInt(factor * 12.0F)))
            Dim middle = New SKColor(CByte(205), CByte(234), CByte(255), CByte(204 + CInt(factor * 8.0F)))
            Dim bottom = New SKColor(CByte(170), CByte(205), CByte(236), CByte(210 + CInt(factor * 10.0F)))

            Using shader = SKShader.CreateLinearGradient(
                New SKPoint(rect.Left, rect.Top),
                New SKPoint(rect.Left, rect.Bottom),
                {top, middle, bottom},
                {0.0F, 0.42F, 1.0F},
                SKShaderTileMode.Clamp)
                Using fill = New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader
                }
                    canvas.DrawRoundRect(roundRect, fill)
                End Using
            End Using

            ' The save must come before the clip so that the Restore below removes it. Without the
            ' pair, later drawing on this canvas would stay clipped to the round rect.
            canvas.Save()
            canvas.ClipRoundRect(roundRect, SKClipOperation.Intersect, True)

            Using facet = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, context.Dpi),
                .Color = New SKColor(CByte(255), CByte(255), CByte(255), CByte(34 + CInt(factor * 14.0F)))
            }
                ' The gap between strokes is at least ten DPI-scaled units and at least a twelfth
                ' of the width. For example, a width of 240 at Dpi 1 gives Max(10, 20) = 20.
                Dim spacing = Math.Max(10.0F * context.Dpi, rect.Width / 12.0F)
                ' Each stroke climbs one full height to the right. Starting one height left of the
                ' bounds and stopping one height past them lets the slanted lines cover both
                ' bottom-left and top-right corners.
                Dim x = rect.Left - rect.Height
                While x < rect.Right + rect.Height
                    canvas.DrawLine(x, rect.Bottom, x + rect.Height, rect.Top, facet)
                    x += spacing
                End While
            End Using

            canvas.Restore()
        End Sub

        Private Sub IMASSurfaceMaterial_Draw(canvas As SKCanvas, context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
            Me.Draw(canvas, context)
        End Sub
    End Class
End Namespace
