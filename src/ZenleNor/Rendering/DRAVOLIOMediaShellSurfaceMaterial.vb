' Paints the outer shell panel. It starts with a rounded gradient fill whose middle stop is at
' 56%. Two overlays follow, both clipped to the rounded shape: a glow over the top 24% and a shade
' over the bottom 28%. Last comes an antialiased border stroked along the whole rounded outline,
' which follows the corners rather than running straight across the top or bottom. The palette is
' resolved by this material's Id, and the border width follows Dpi with a minimum of 1.
Imports SkiaSharp

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOMediaShellSurfaceMaterial
        Implements IMASSurfaceMaterial

        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return "surface.material.media-shell"
            End Get
        End Property

        Friend Sub Draw(canvas As SKCanvas,
                        context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
            If canvas Is Nothing OrElse context Is Nothing Then Return

            Dim bounds = context.BoundsPx
            Dim radius = context.CornerRadiusPx
            ' A box 0.5 px or thinner in either direction draws nothing, border included.
            If bounds.Width <= 0.5F OrElse bounds.Height <= 0.5F Then Return

            Dim palette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(Id, context)
            Dim roundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(bounds, radius)
            Dim strokeWidth = Math.Max(1.0F, context.Dpi)

            Using fillShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top),
                New SKPoint(bounds.Left, bounds.Bottom),
                New SKColor() {palette.Top, palette.Mid, palette.Bottom},
                New Single() {0.0F, 0.56F, 1.0F},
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

            ' The glow ends at 24% of the height, with a floor of 1 px; for height 100 it fades
            ' from the top to top + 24. Clamp keeps the alpha-0 end colour below that.
            Using glowShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top),
                New SKPoint(bounds.Left, bounds.Top + Math.Max(1.0F, bounds.Height * 0.24F)),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 50),
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 0)
                },
                Nothing,
                SKShaderTileMode.Clamp)

                Using glowPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = glowShader
                }
                    ' The active clip keeps this rectangle fill inside the rounded outline.
                    canvas.DrawRect(bounds, glowPaint)
                End Using
            End Using

            ' The shade starts 28% of the height above the bottom edge, with a floor of 1 px. It
            ' ends at the bottom with Mix's result, so it darkens toward the bottom.
            Using shadowShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Bottom - Math.Max(1.0F, bounds.Height * 0.28F)),
                New SKPoint(bounds.Left, bounds.Bottom),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Bottom, 0),
                    DRAVOLIOSurfaceMaterialPaintUtils.Mix(palette.Bottom, SKColors.Black, 0.035F, 34)
                },
                Nothing,
                SKShaderTileMode.Clamp)

                Using shadowPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shadowShader
                }
                    canvas.DrawRect(bounds, shadowPaint)
                End Using
            End Using

            ' The clip must be popped here so the border below is not cut.
            canvas.Restore()

            Using linePaint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeWidth,
                .Color = DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Line, 78)
            }
                ' The stroke is centred on the rounded outline, so half of its width lies outside
                ' the bounds; with strokeWidth 2, 1 px falls outside. Because this is drawn after
                ' Restore, that outer half is not clipped.
                canvas.DrawRoundRect(roundRect, linePaint)
            End Using
        End Sub
    End Class

End Namespace
