' Paints a chrome strip in layers, in this order: a rounded three-stop gradient fill; a fading
' glow over the top 36% and a darkening band over the bottom 36%, both clipped to the rounded
' shape; then two unclipped lines along the top and bottom edges. The palette comes from the
' resolver, keyed by this material's Id. Stroke widths scale with Dpi but do not go below 1.
Imports SkiaSharp

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Unified chrome material for media workspace strips and scroll chrome.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaChromeSurfaceMaterial
        Implements IMASSurfaceMaterial

        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return "surface.material.media-chrome"
            End Get
        End Property

        Friend Sub Draw(canvas As SKCanvas,
                        context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
            If canvas Is Nothing OrElse context Is Nothing Then Return

            Dim bounds = context.BoundsPx
            ' A box 0.5 px or thinner in either direction draws nothing at all, not even the edge
            ' lines.
            If bounds.Width <= 0.5F OrElse bounds.Height <= 0.5F Then Return

            Dim palette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(Id, context)
            Dim roundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(bounds, context.CornerRadiusPx)
            ' Example: Dpi 1.25 gives a width of 1.25, and Dpi 0.8 gives 1.
            Dim strokeWidth = Math.Max(1.0F, context.Dpi)

            Using fillShader = SKShader.CreateLinearGradient(
            New SKPoint(bounds.Left, bounds.Top),
            New SKPoint(bounds.Left, bounds.Bottom),
            New SKColor() {palette.Top, palette.Mid, palette.Bottom},
            New Single() {0.0F, 0.52F, 1.0F},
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

            ' Save pairs with the Restore after the shadow. Between them, each rectangle fill is
            ' trimmed to the rounded shape.
            canvas.Save()
            canvas.ClipRoundRect(roundRect, SKClipOperation.Intersect, True)

            ' The glow ends at 36% of the height, with a floor of 1 px so the two gradient points
            ' never coincide on very thin strips. With height 40 it fades from the top to top +
            ' 14.4, and Clamp holds the end colour below that.
            Using glowShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top),
                New SKPoint(bounds.Left, bounds.Top + Math.Max(1.0F, bounds.Height * 0.36F)),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 62),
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
                    ' Filling the full bounds is enough here because the active clip cuts away the
                    ' corners.
                    canvas.DrawRect(bounds, glowPaint)
                End Using
            End Using

            ' This mirrors the glow: it starts 36% of the height above the bottom (at least 1 px)
            ' and ends at the bottom edge, where the colour is Mix's result.
            Using shadowShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Bottom - Math.Max(1.0F, bounds.Height * 0.36F)),
                New SKPoint(bounds.Left, bounds.Bottom),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Bottom, 0),
                    DRAVOLIOSurfaceMaterialPaintUtils.Mix(palette.Bottom, SKColors.Black, 0.032F, 36)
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

            ' Pops the clip, so the two edge lines below run the full width of the bounds, corners
            ' included.
            canvas.Restore()

            Using highlightPaint As New SKPaint With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeWidth,
                .Color = DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 78)
            }
                ' Placing the line's centre half a stroke below the top keeps the whole stroke
                ' inside the bounds. With strokeWidth 2, it covers top to top + 2. The line is
                ' drawn without antialiasing.
                canvas.DrawLine(bounds.Left, bounds.Top + 0.5F * strokeWidth, bounds.Right, bounds.Top + 0.5F * strokeWidth, highlightPaint)
            End Using

            Using linePaint As New SKPaint With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeWidth,
                .Color = DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Line, 64)
            }
                ' The same half-width offset, measured up from the bottom, puts this line between
                ' bottom − strokeWidth and bottom.
                canvas.DrawLine(bounds.Left, bounds.Bottom - 0.5F * strokeWidth, bounds.Right, bounds.Bottom - 0.5F * strokeWidth, linePaint)
            End Using
        End Sub
    End Class

End Namespace
