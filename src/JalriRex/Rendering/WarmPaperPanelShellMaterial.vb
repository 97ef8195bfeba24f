' Paints a rounded panel as a vertical three-stop gradient from the resolved palette. It then
' rules the panel with near-horizontal lines inset from both sides, clipped to the rounded shape.
' One rounded shape serves the fill, the clip and the line pass, and it is disposed in the Finally
' block after the canvas is restored. Draw does nothing for a missing canvas or context, or for a
' side of half a pixel or less.
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Warm paper surface with subtle horizontal document lines.
    ''' </summary>
    Friend NotInheritable Class WarmPaperPanelShellMaterial
        Implements IPanelShellSurfaceMaterial

        Public ReadOnly Property Id As String _
            Implements IPanelShellSurfaceMaterial.Id
            Get
                Return "material.warm-paper"
            End Get
        End Property

        Public ReadOnly Property Features As PanelShellMaterialFeatures _
            Implements IPanelShellSurfaceMaterial.Features
            Get
                Return PanelShellMaterialFeatures.SurfaceOnly
            End Get
        End Property

        Public Sub Draw(canvas As SKCanvas,
                        rectPx As SKRect,
                        radiusPx As Single,
                        context As PanelShellMaterialContext) _
            Implements IPanelShellSurfaceMaterial.Draw
            If canvas Is Nothing OrElse context Is Nothing Then Return
            If rectPx.Width <= 0.5F OrElse rectPx.Height <= 0.5F Then Return

            Dim palette As PanelShellMaterialPalette =
                PanelShellMaterialThemeResolver.Resolve(Id, context)
            Dim roundRect As SKRoundRect =
                PanelShellMaterialPaintUtils.RoundRect(rectPx,
                                                       radiusPx)

            ' The Mid colour sits at 55% of the height.
            Using shader As SKShader = SKShader.CreateLinearGradient(
                                           New SKPoint(rectPx.Left, rectPx.Top),
                                           New SKPoint(rectPx.Left, rectPx.Bottom),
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
                                           SKShaderTileMode.Clamp)
                Using paint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = shader
                      }
                    canvas.DrawRoundRect(roundRect, paint)
                End Using
            End Using

            canvas.Save()
            Try
                canvas.ClipRoundRect(roundRect,
                                     SKClipOperation.Intersect,
                                     True)
                Using linePaint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, context.Dpi),
                        .StrokeCap = SKStrokeCap.Round,
                        .Color = palette.Line
                      }
                    ' The gap is at least 9 × Dpi, or height / 18 when that is larger; a 180 px
                    ' tall rect at Dpi 1 gives max(9, 10) = 10 px.
                    Dim lineGap As Single =
                        Math.Max(9.0F * context.Dpi,
                                 rectPx.Height / 18.0F)
                    ' The first line sits 7 × Dpi below the top, and lines continue while they
                    ' start above Bottom. The 180 px example draws lines at Top + 7 through Top +
                    ' 177, which makes 18 lines.
                    Dim virtualY As Single =
                        rectPx.Top + (7.0F * context.Dpi)
                    Do While virtualY < rectPx.Bottom
                        ' Each line is inset 12 × Dpi from both sides and drops 0.8 × Dpi over its
                        ' length, so it has a slight slope rather than being exactly level.
                        canvas.DrawLine(rectPx.Left + (12.0F * context.Dpi),
                                        virtualY,
                                        rectPx.Right - (12.0F * context.Dpi),
                                        virtualY + (0.8F * context.Dpi),
                                        linePaint)
                        virtualY += lineGap
                    Loop
                End Using
            Finally
                ' Both steps run even if a line draw throws, so on every path through the Try the
                ' clip is dropped and the shape released.
                canvas.Restore()
                roundRect.Dispose()
            End Try
        End Sub

    End Class

End Namespace
