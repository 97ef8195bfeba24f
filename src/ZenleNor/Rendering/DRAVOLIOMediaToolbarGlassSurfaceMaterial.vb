' Paints a toolbar glass strip with the fewest layers of these materials. It draws a rounded
' three-stop gradient fill with the middle stop at 54%, then one clipped top highlight that fades
' over 46% of the height, then an unclipped line along the bottom edge. The palette is resolved by
' this material's Id, and the line width follows Dpi with a minimum of 1.
Imports SkiaSharp

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Quiet toolbar glass material for media workspaces.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaToolbarGlassSurfaceMaterial
        Implements IMASSurfaceMaterial

        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return "surface.material.media-toolbar-glass"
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
                New Single() {0.0F, 0.54F, 1.0F},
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

            ' The highlight ends at 46% of the height, with a floor of 1 px; for height 40 it
            ' fades from alpha 18 at the top to 0 at top + 18.4. Clamp keeps the alpha-0 end
            ' colour below that.
            Using highlightShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top),
                New SKPoint(bounds.Left, bounds.Top + Math.Max(1.0F, bounds.Height * 0.46F)),
                New SKColor() {
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 18),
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

            ' Pops the clip, so the bottom line runs the full width, across the corners.
            canvas.Restore()

            Using linePaint As New SKPaint With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeWidth,
                .Color = DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Line, 26)
            }
                ' The line's centre sits half a stroke above the bottom, so it fills bottom −
                ' strokeWidth to bottom. It is drawn without antialiasing, with 26 passed to
                ' WithAlpha.
                canvas.DrawLine(bounds.Left, bounds.Bottom - 0.5F * strokeWidth, bounds.Right, bounds.Bottom - 0.5F * strokeWidth, linePaint)
            End Using
        End Sub
    End Class

End Namespace
