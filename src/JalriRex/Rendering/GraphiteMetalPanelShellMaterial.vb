' Fills a rounded panel with a vertical three-stop gradient from the resolved palette. It then
' covers the fill with thin horizontal lines in the palette's line colour, clipped to the rounded
' shape. The SKRoundRect is held in a Using block, so it is disposed once both the fill and the
' line pass are done with it. A missing canvas or context, or a side of half a pixel or less, ends
' Draw before anything is drawn.
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Dark graphite surface with low-alpha horizontal metal fibers.
    ''' </summary>
    Friend NotInheritable Class GraphiteMetalPanelShellMaterial
        Implements IPanelShellSurfaceMaterial

        Public ReadOnly Property Id As String _
            Implements IPanelShellSurfaceMaterial.Id
            Get
                Return "material.graphite-metal"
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
            Using roundRect As SKRoundRect =
                PanelShellMaterialPaintUtils.RoundRect(rectPx,
                                                       radiusPx)

            ' The Mid colour lands 45% of the way down.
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
                                               0.45F,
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
                ' Square caps extend each line half a stroke past its ends; the clip trims that
                ' overhang at the rounded sides.
                Using linePaint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, context.Dpi),
                        .StrokeCap = SKStrokeCap.Square,
                        .Color = palette.Line
                      }
                    ' The gap is at least 4 × Dpi, or height / 34 when that is larger; a 340 px
                    ' tall rect at Dpi 1 gives max(4, 10) = 10 px.
                    Dim lineGap As Single =
                        Math.Max(4.0F * context.Dpi,
                                 rectPx.Height / 34.0F)
                    ' The first line sits 3 × Dpi below the top, and lines repeat while they start
                    ' above Bottom. In the 340 px example they fall at Top + 3 through Top + 333,
                    ' which makes 34 lines.
                    Dim virtualY As Single =
                        rectPx.Top + (3.0F * context.Dpi)
                    Do While virtualY < rectPx.Bottom
                        canvas.DrawLine(rectPx.Left,
                                        virtualY,
                                        rectPx.Right,
                                        virtualY,
                                        linePaint)
                        virtualY += lineGap
                    Loop
                End Using
            Finally
                ' Restores the canvas in Finally, which drops the clip even if a line draw throws.
                canvas.Restore()
            End Try
            End Using

        End Sub

    End Class

End Namespace
