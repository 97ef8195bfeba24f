' Paints a rounded panel in two passes. The first is a diagonal three-stop gradient from the
' material's resolved palette. The second is a translucent glow across the upper part, drawn as an
' oversized oval clipped to the panel shape. Both passes use the SKRoundRect built by
' PanelShellMaterialPaintUtils.RoundRect, so the glow stays inside the corners of the fill. Draw
' returns without painting when the canvas or context is missing, or when either side of the
' rectangle is half a pixel or less.
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' A simple no-blur frosted glass effect:
    ''' theme surface gradient plus a large translucent light bloom.
    ''' </summary>
    Friend NotInheritable Class FrostedGlassPanelShellMaterial
        Implements IPanelShellSurfaceMaterial

        Public ReadOnly Property Id As String _
            Implements IPanelShellSurfaceMaterial.Id
            Get
                Return "material.frosted-glass"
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

            ' The gradient runs from the top-left to the bottom-right corner, with the Mid colour
            ' at 48% along that diagonal.
            Using shader As SKShader = SKShader.CreateLinearGradient(
                                           New SKPoint(rectPx.Left, rectPx.Top),
                                           New SKPoint(rectPx.Right, rectPx.Bottom),
                                           New SKColor() {
                                               palette.Top,
                                               palette.Mid,
                                               palette.Bottom
                                           },
                                           New Single() {
                                               0.0F,
                                               0.48F,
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

            ' The glow band lies between 12% and 34% of the height; for a 200×100 rect at the
            ' origin that is y = 12 to y = 34.
            Dim bloomTop As Single = rectPx.Top + (rectPx.Height * 0.12F)
            Dim bloomBottom As Single = rectPx.Top + (rectPx.Height * 0.34F)
            ' The glow fades to the same colour at zero alpha between the two band points. With no
            ' stop positions given, the two colours are spread evenly. Clamp keeps full glow
            ' before the start point and full transparency past the end.
            Using shader As SKShader = SKShader.CreateLinearGradient(
                                           New SKPoint(rectPx.Left, bloomTop),
                                           New SKPoint(rectPx.Right, bloomBottom),
                                           New SKColor() {
                                               palette.Glow,
                                               PanelShellMaterialPaintUtils.WithAlpha(palette.Glow,
                                                                                      0)
                                           },
                                           Nothing,
                                           SKShaderTileMode.Clamp)
                Using paint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = shader
                      }
                    ' Save and Restore bracket the clip so it affects only the oval.
                    canvas.Save()
                    canvas.ClipRoundRect(roundRect,
                                         SKClipOperation.Intersect,
                                         True)
                    ' The oval overhangs the panel by 20% of the width on the left and 30% on the
                    ' right. It reaches from 13% of the height above the top down to 64% of the
                    ' height. In the 200×100 example it is (−40, −13, 260, 64), so inside the clip
                    ' mainly its curved lower edge shows.
                    canvas.DrawOval(
                        New SKRect(rectPx.Left - (rectPx.Width * 0.20F),
                                   bloomTop - (rectPx.Height * 0.25F),
                                   rectPx.Right + (rectPx.Width * 0.30F),
                                   bloomBottom + (rectPx.Height * 0.30F)),
                        paint)
                    canvas.Restore()
                End Using
            End Using

        End Sub

    End Class

End Namespace
