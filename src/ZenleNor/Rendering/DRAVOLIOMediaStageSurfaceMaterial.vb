' Paints a stage backdrop that has no edge lines. It begins with a rounded three-stop fill whose
' middle stop is at 60% of the height. Three overlays follow, all clipped to the rounded shape.
' The first is a top band, starting from Mix of Line with black and fading out over 22% of the
' height. The second is a faint Glow wash from 12% of the height down to the bottom. The third is
' a shade over the lowest 20%. Because nothing is stroked, no stroke width is computed, and every
' layer lies inside the Save/Restore pair.
Imports SkiaSharp

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOMediaStageSurfaceMaterial
        Implements IMASSurfaceMaterial

        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return "surface.material.media-stage"
            End Get
        End Property

        Friend Sub Draw(canvas As SKCanvas,
                        context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
            If canvas Is Nothing OrElse context Is Nothing Then Return

            Dim bounds = context.BoundsPx
            Dim radius = context.CornerRadiusPx
            ' A box 0.5 px or thinner in either direction draws nothing.
            If bounds.Width <= 0.5F OrElse bounds.Height <= 0.5F Then Return

            Dim palette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(Id, context)
            Dim roundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(bounds, radius)

            Using fillShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top),
                New SKPoint(bounds.Left, bounds.Bottom),
                New SKColor() {palette.Top, palette.Mid, palette.Bottom},
                New Single() {0.0F, 0.6F, 1.0F},
                SKShaderTileMode.Clamp)

                Using fillPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = fillShader
                }
                    canvas.DrawRoundRect(roundRect, fillPaint)
                End Using
            End Using

            canvas.Save()
            canvas.ClipRoundRect(roundRect, SKClipOperation.Intersect, True)

            ' This band spans from the top edge to 22% of the height, with a floor of 1 px. For
            ' height 200 it fades out by top + 44.
            Using topAmbientShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top),
                New SKPoint(bounds.Left, bounds.Top + Math.Max(1.0F, bounds.Height * 0.22F)),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.Mix(palette.Line, SKColors.Black, 0.05F, 28),
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Line, 0)
                },
                Nothing,
                SKShaderTileMode.Clamp)

                Using topAmbientPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = topAmbientShader
                }
                    canvas.DrawRect(bounds, topAmbientPaint)
                End Using
            End Using

            ' The wash starts at 12% of the height (at least 1 px below the top) and fades to
            ' alpha 0 at the bottom edge. Clamp holds the alpha-12 start colour above that point,
            ' across the top band. For height 200 it runs from top + 24 to the bottom.
            Using bottomReflectionShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top + Math.Max(1.0F, bounds.Height * 0.12F)),
                New SKPoint(bounds.Left, bounds.Bottom),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 12),
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 0)
                },
                Nothing,
                SKShaderTileMode.Clamp)

                Using reflectionPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = bottomReflectionShader
                }
                    canvas.DrawRect(bounds, reflectionPaint)
                End Using
            End Using

            ' The shade covers the lowest 20% of the height, with a floor of 1 px; for height 200
            ' that is bottom − 40 to bottom. It is painted last, so it sits over the wash.
            Using bottomShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Bottom - Math.Max(1.0F, bounds.Height * 0.2F)),
                New SKPoint(bounds.Left, bounds.Bottom),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Bottom, 0),
                    DRAVOLIOSurfaceMaterialPaintUtils.Mix(palette.Bottom, SKColors.Black, 0.04F, 26)
                },
                Nothing,
                SKShaderTileMode.Clamp)

                Using shadowPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = bottomShader
                }
                    canvas.DrawRect(bounds, shadowPaint)
                End Using
            End Using

            ' Pops the clip. Nothing more is drawn after it, so the canvas leaves this method with
            ' the state it had on entry.
            canvas.Restore()
        End Sub
    End Class

End Namespace
