' Paints a toolbar rail in layers. First comes a rounded three-stop gradient fill. Then come three
' overlays clipped to the rounded shape: a top glow, a soft band across the middle, and a faint
' tint at the bottom. Last come two unclipped edge lines. Every overlay colour is a palette colour
' passed through WithAlpha or used directly from the palette resolved for this Id, and each layer
' is painted over the ones before it. Line widths scale with Dpi, and the top highlight is
' shortened at both ends in proportion to the corner radius.
Imports SkiaSharp

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Command rail material for the media control toolbar.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaCommandRailSurfaceMaterial
        Implements IMASSurfaceMaterial

        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return "surface.material.media-command-rail"
            End Get
        End Property

        Friend Sub Draw(canvas As SKCanvas,
                        context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
            If canvas Is Nothing OrElse context Is Nothing Then Return

            Dim bounds = context.BoundsPx
            ' The radius shapes the rounded rectangle and also sets how far the top highlight is
            ' inset.
            Dim radius = context.CornerRadiusPx
            If bounds.Width <= 0.5F OrElse bounds.Height <= 0.5F Then Return

            Dim palette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(Id, context)
            Dim roundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(bounds, radius)
            Dim strokeWidth = Math.Max(1.0F, context.Dpi)

            Using fillShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top),
                New SKPoint(bounds.Left, bounds.Bottom),
                New SKColor() {palette.Top, palette.Mid, palette.Bottom},
                New Single() {0.0F, 0.46F, 1.0F},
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

            ' The glow's length is 42% of the height, with a floor of 1 px. It has three stops:
            ' alpha 78 at the top, 18 at 34% of the span, and 0 at the end. For height 50 the span
            ' is 21 px and the middle stop falls at top + 7.14.
            Using topGlowShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top),
                New SKPoint(bounds.Left, bounds.Top + Math.Max(1.0F, bounds.Height * 0.42F)),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 78),
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 18),
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 0)
                },
                New Single() {0.0F, 0.34F, 1.0F},
                SKShaderTileMode.Clamp)

                Using glowPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = topGlowShader
                }
                    canvas.DrawRect(bounds, glowPaint)
                End Using
            End Using

            ' The band spans 18% to 82% of the height; for height 50 that is top + 9 to top + 41.
            ' These ends are not floored at 1 px, but any height above 0.5 still keeps them apart.
            Dim suspendedTop = bounds.Top + bounds.Height * 0.18F
            Dim suspendedBottom = bounds.Top + bounds.Height * 0.82F
            ' There are four stops across the band. WithAlpha gets 0 at both ends, Glow peaks at
            ' 34%, and Accent sits at 72%. Clamp carries the end colours above and below the band.
            Using suspendedDepthShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, suspendedTop),
                New SKPoint(bounds.Left, suspendedBottom),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 0),
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 18),
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Accent, 10),
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 0)
                },
                New Single() {0.0F, 0.34F, 0.72F, 1.0F},
                SKShaderTileMode.Clamp)

                Using depthPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = suspendedDepthShader
                }
                    canvas.DrawRect(bounds, depthPaint)
                End Using
            End Using

            ' The tint covers the lowest 28% of the height (at least 1 px) and rises from alpha 0
            ' to 12 toward the bottom edge.
            Using bottomCoolShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Bottom - Math.Max(1.0F, bounds.Height * 0.28F)),
                New SKPoint(bounds.Left, bounds.Bottom),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Line, 0),
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Line, 12)
                },
                Nothing,
                SKShaderTileMode.Clamp)

                Using bottomPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = bottomCoolShader
                }
                    canvas.DrawRect(bounds, bottomPaint)
                End Using
            End Using

            ' Pops the clip. The two lines after this point are not trimmed by the rounded shape.
            canvas.Restore()

            ' This line is three quarters as wide as the base stroke, but never under 1 px. Dpi 2
            ' gives 1.5, and Dpi 1 gives 1.
            Using highlightPaint As New SKPaint With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 0.75F * strokeWidth),
                .Color = DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 52)
            }
                ' Each end is pulled in by 20% of the radius; a radius of 10 gives 2 px on each
                ' side. The line's centre sits at top + 0.85 × strokeWidth, which is top + 1.7
                ' when strokeWidth is 2.
                canvas.DrawLine(
                    bounds.Left + radius * 0.2F,
                    bounds.Top + 0.85F * strokeWidth,
                    bounds.Right - radius * 0.2F,
                    bounds.Top + 0.85F * strokeWidth,
                    highlightPaint)
            End Using

            Using bottomBorderPaint As New SKPaint With {
            .IsAntialias = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = strokeWidth,
            .Color = DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Line, 34)
        }
                ' Centred half a stroke above the bottom, this line fills the last strokeWidth
                ' pixels of the bounds.
                canvas.DrawLine(bounds.Left, bounds.Bottom - 0.5F * strokeWidth, bounds.Right, bounds.Bottom - 0.5F * strokeWidth, bottomBorderPaint)
            End Using
        End Sub
    End Class

End Namespace
