' Fills a rounded panel rectangle with a three-stop vertical gradient, using the palette that
' PanelShellMaterialThemeResolver returns for this material's Id. It then strokes evenly spaced
' diagonal lines over the fill, clipped to the same rounded shape. Draw does nothing when the
' canvas or context is missing, or when either side of the rectangle is half a pixel or less. The
' clip is pushed with Save and popped in Finally, so the caller's canvas state comes back as it
' was.
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Pale crystalline surface with sparse fracture lines.
    ''' </summary>
    Friend NotInheritable Class CrystalIcePanelShellMaterial
        Implements IPanelShellSurfaceMaterial

        Public ReadOnly Property Id As String _
            Implements IPanelShellSurfaceMaterial.Id
            Get
                ' Key passed to PanelShellMaterialThemeResolver.Resolve to pick this material's
                ' palette.
                Return "material.crystal-ice"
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

            ' Stops at 0, 0.42 and 1 place the Mid colour 42% of the way down, and Clamp holds the
            ' end colours beyond the gradient's endpoints.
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
                                               0.42F,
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
                ' Without this clip the diagonal strokes would spill past the rounded corners and
                ' the rectangle's edges.
                canvas.ClipRoundRect(roundRect,
                                     SKClipOperation.Intersect,
                                     True)
                ' Stroke width follows context.Dpi but never drops below one pixel.
                Using linePaint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, context.Dpi),
                        .StrokeCap = SKStrokeCap.Round,
                        .Color = palette.Line
                      }
                    ' Spacing is at least 10 × Dpi and grows with width; a 240×100 px rect at Dpi
                    ' 1 gives max(10, 20) = 20 px.
                    Dim lineGap As Single =
                        Math.Max(10.0F * context.Dpi,
                                 rectPx.Width / 12.0F)
                    ' Each stroke runs from (x, Bottom) to (x + Height, Top), so starting one
                    ' height left of the rect lets the first stroke reach the top-left corner.
                    ' Running on to Right + Height overshoots, and the clip hides the overshoot.
                    ' In the 240×100 example x goes from Left − 100 to Left + 320, which gives 22
                    ' strokes.
                    Dim virtualX As Single =
                        rectPx.Left - rectPx.Height
                    Do While virtualX < rectPx.Right + rectPx.Height
                        canvas.DrawLine(virtualX,
                                        rectPx.Bottom,
                                        virtualX + rectPx.Height,
                                        rectPx.Top,
                                        linePaint)
                        virtualX += lineGap
                    Loop
                End Using
            Finally
                ' Runs even if a draw throws, which removes the clip.
                canvas.Restore()
            End Try

        End Sub

    End Class

End Namespace
