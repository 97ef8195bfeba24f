' Paints a footer strip. It starts with a rounded three-stop gradient fill whose middle stop is at
' 56% of the height. Inside a rounded clip, it adds a faint top highlight and a darker bottom
' band. It ends with one unclipped line along the bottom edge. The palette is resolved by this
' material's Id, and the line width follows Dpi with a minimum of 1. No top edge line is drawn.
Imports SkiaSharp

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOMediaFooterChromeSurfaceMaterial
        Implements IMASSurfaceMaterial

        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return "surface.material.media-footer-chrome"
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

            ' The highlight covers 26% of the height, with a floor of 1 px. For height 30 it fades
            ' out by top + 7.8, and Clamp holds alpha 0 below that.
            Using highlightShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top),
                New SKPoint(bounds.Left, bounds.Top + Math.Max(1.0F, bounds.Height * 0.26F)),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 16),
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 0)
                },
                Nothing,
                SKShaderTileMode.Clamp)

                Using highlightPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = highlightShader
                }
                    ' The clip trims this full-bounds fill to the rounded corners.
                    canvas.DrawRect(bounds, highlightPaint)
                End Using
            End Using

            ' This band covers the lower 44% of the height; for height 30 it runs from bottom −
            ' 13.2 to the bottom. Together with the 26% highlight, it leaves the middle 30% of the
            ' strip to the base fill alone.
            Using bottomShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Bottom - Math.Max(1.0F, bounds.Height * 0.44F)),
                New SKPoint(bounds.Left, bounds.Bottom),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Bottom, 0),
                    DRAVOLIOSurfaceMaterialPaintUtils.Mix(palette.Bottom, SKColors.Black, 0.03F, 24)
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

            ' Pops the clip, so the bottom line spans the full width.
            canvas.Restore()

            Using linePaint As New SKPaint With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeWidth,
                .Color = DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Line, 32)
            }
                ' Centred half a stroke above the bottom edge, the line occupies bottom −
                ' strokeWidth to bottom. It is drawn without antialiasing.
                canvas.DrawLine(bounds.Left, bounds.Bottom - 0.5F * strokeWidth, bounds.Right, bounds.Bottom - 0.5F * strokeWidth, linePaint)
            End Using
        End Sub
    End Class

End Namespace
