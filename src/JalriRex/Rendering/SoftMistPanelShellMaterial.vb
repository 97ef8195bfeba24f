' Draws a rounded panel as a vertical three-stop gradient from the resolved palette. It then
' paints a radial glow over the same shape that fades from the palette's glow colour to
' transparent. Both passes fill the same SKRoundRect, so the glow needs no separate clip. Draw
' returns early when the canvas or context is missing, or when a side is half a pixel or less.
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Vertical pale mist with a large radial light bloom.
    ''' </summary>
    Friend NotInheritable Class SoftMistPanelShellMaterial
        Implements IPanelShellSurfaceMaterial

        Public ReadOnly Property Id As String _
            Implements IPanelShellSurfaceMaterial.Id
            Get
                Return "material.soft-mist"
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

            ' The Mid stop sits at 58% of the height.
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
                                               0.58F,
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

            ' The glow centre is 18% in from the left and 5% down from the top; for a 300×200 rect
            ' at the origin that is (54, 10).
            Dim center As New SKPoint(rectPx.Left + (rectPx.Width * 0.18F),
                                      rectPx.Top + (rectPx.Height * 0.05F))
            ' The radius is 0.78 × the longer side, which is 234 px in that example. Beyond it,
            ' Clamp keeps the zero-alpha end colour, so farther areas show only the base gradient.
            ' The bottom-right corner, about 311 px from the centre, is one of those areas.
            Dim radius As Single =
                Math.Max(rectPx.Width, rectPx.Height) * 0.78F
            Using shader As SKShader = SKShader.CreateRadialGradient(
                                           center,
                                           radius,
                                           New SKColor() {
                                               palette.Glow,
                                               PanelShellMaterialPaintUtils.WithAlpha(palette.Glow,
                                                                                      0)
                                           },
                                           New Single() {
                                               0.0F,
                                               1.0F
                                           },
                                           SKShaderTileMode.Clamp)
                Using paint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = shader
                      }
                    ' Filling the round rect itself keeps the glow within the panel shape.
                    canvas.DrawRoundRect(roundRect, paint)
                End Using
            End Using

        End Sub

    End Class

End Namespace
