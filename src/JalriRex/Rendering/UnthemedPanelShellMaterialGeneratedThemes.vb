' Two surface-only panel materials paint a rounded panel with SkiaSharp: a cool crystal-ice finish
' and a warm paper finish. Each Draw first fills the rounded rect with a three-stop vertical
' gradient that mixes the shell theme's surface colors with fixed tints. It then clips to the same
' rounded shape and strokes a faint repeating line pattern sized by the context's DPI. Save and
' Restore bracket the clip, so the caller's clip is back in place afterwards. Their ids are not
' among the registry's seeded defaults, so they resolve by key only after Register.
Imports SkiaSharp

Namespace JalriRex.Rendering
    Friend NotInheritable Class UnthemedCrystalIcePanelShellMaterial
        Implements IPanelShellSurfaceMaterial

        Public ReadOnly Property Id As String Implements IPanelShellSurfaceMaterial.Id
            Get
                Return "material.unthemed-crystal-ice"
            End Get
        End Property

        Public ReadOnly Property Features As PanelShellMaterialFeatures Implements IPanelShellSurfaceMaterial.Features
            Get
                ' SurfaceOnly sets DrawsOwnBorder, DrawsOwnShadow and DrawsOwnGlow all to False.
                Return PanelShellMaterialFeatures.SurfaceOnly
            End Get
        End Property

        Public Sub Draw(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, context As PanelShellMaterialContext) Implements IPanelShellSurfaceMaterial.Draw
            ' Null inputs, or a rect of half a pixel or less in either dimension, draw nothing.
            If canvas Is Nothing OrElse context Is Nothing OrElse rectPx.Width <= 0.5F OrElse rectPx.Height <= 0.5F Then Return

            Dim roundRect As SKRoundRect = PanelShellMaterialPaintUtils.RoundRect(rectPx, radiusPx)
            Dim ice As SKColor = New SKColor(CByte(214), CByte(237), CByte(255), CByte(220))
            Dim accent As SKColor = PanelShellMaterialPaintUtils.Accent(context.ShellTheme)

            ' Top is the theme's top surface pushed toward white, mid is the ice tint with a small
            ' share of the accent, and bottom is a fixed blue-grey mixed with the theme's bottom
            ' surface.
            Dim top As SKColor = PanelShellMaterialPaintUtils.Mix(PanelShellMaterialPaintUtils.SurfaceTop(context.ShellTheme), SKColors.White, 0.46F, CByte(226))
            Dim mid As SKColor = PanelShellMaterialPaintUtils.Mix(ice, accent, 0.05F, CByte(206))
            Dim bottom As SKColor = PanelShellMaterialPaintUtils.Mix(New SKColor(CByte(170), CByte(203), CByte(231), CByte(220)), PanelShellMaterialPaintUtils.SurfaceBottom(context.ShellTheme), 0.22F, CByte(214))

            ' Both gradient points share x = Left, so color changes only vertically; the 0.42
            ' offset puts the mid color a little above center, and Clamp holds the end colors past
            ' the ends.
            Using shader As SKShader = SKShader.CreateLinearGradient(New SKPoint(rectPx.Left, rectPx.Top), New SKPoint(rectPx.Left, rectPx.Bottom), New SKColor() {top, mid, bottom}, New Single() {0F, 0.42F, 1F}, SKShaderTileMode.Clamp)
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
            ' The antialiased clip keeps the diagonal lines inside the rounded corners until
            ' Restore removes it.
            canvas.ClipRoundRect(roundRect, SKClipOperation.Intersect, True)
            Using crystalPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, context.Dpi),
                .Color = New SKColor(CByte(255), CByte(255), CByte(255), CByte(34))
            }
                ' Spacing is the larger of 10 px per DPI unit and a twelfth of the width; a 240 px
                ' wide panel at Dpi 1 gives max(10, 20) = 20.
                Dim spacing As Single = Math.Max(10.0F * context.Dpi, rectPx.Width / 12.0F)
                ' Each line climbs one Height to the right over one Height up, a 45-degree slope.
                ' Starting one Height left of the rect and stopping one Height past its right edge
                ' covers both corners, and the clip trims the excess.
                Dim offset As Single = rectPx.Left - rectPx.Height
                ' Ends because spacing is at least 10 * Dpi and the context keeps Dpi above zero.
                Do While offset < rectPx.Right + rectPx.Height
                    canvas.DrawLine(offset, rectPx.Bottom, offset + rectPx.Height, rectPx.Top, crystalPaint)
                    offset += spacing
                Loop
            End Using
            canvas.Restore()
        End Sub
    End Class

    Friend NotInheritable Class UnthemedWarmPaperPanelShellMaterial
        Implements IPanelShellSurfaceMaterial

        Public ReadOnly Property Id As String Implements IPanelShellSurfaceMaterial.Id
            Get
                Return "material.unthemed-warm-paper"
            End Get
        End Property

        Public ReadOnly Property Features As PanelShellMaterialFeatures Implements IPanelShellSurfaceMaterial.Features
            Get
                Return PanelShellMaterialFeatures.SurfaceOnly
            End Get
        End Property

        Public Sub Draw(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, context As PanelShellMaterialContext) Implements IPanelShellSurfaceMaterial.Draw
            If canvas Is Nothing OrElse context Is Nothing OrElse rectPx.Width <= 0.5F OrElse rectPx.Height <= 0.5F Then Return

            Dim roundRect As SKRoundRect = PanelShellMaterialPaintUtils.RoundRect(rectPx, radiusPx)
            Dim paper As SKColor = New SKColor(CByte(255), CByte(250), CByte(238), CByte(244))
            Dim paperEdge As SKColor = New SKColor(CByte(248), CByte(241), CByte(224), CByte(240))
            Dim paperShade As SKColor = New SKColor(CByte(236), CByte(226), CByte(204), CByte(238))

            ' Each stop blends a theme surface color with a fixed paper tint that goes from light
            ' at the top to shaded at the bottom; the 0.55 offset puts the mid stop just below
            ' center.
            Dim top As SKColor = PanelShellMaterialPaintUtils.Mix(PanelShellMaterialPaintUtils.SurfaceTop(context.ShellTheme), paper, 0.74F, CByte(244))
            Dim mid As SKColor = PanelShellMaterialPaintUtils.Mix(PanelShellMaterialPaintUtils.SurfaceMid(context.ShellTheme), paperEdge, 0.68F, CByte(240))
            Dim bottom As SKColor = PanelShellMaterialPaintUtils.Mix(PanelShellMaterialPaintUtils.SurfaceBottom(context.ShellTheme), paperShade, 0.62F, CByte(238))

            Using shader As SKShader = SKShader.CreateLinearGradient(New SKPoint(rectPx.Left, rectPx.Top), New SKPoint(rectPx.Left, rectPx.Bottom), New SKColor() {top, mid, bottom}, New Single() {0F, 0.55F, 1F}, SKShaderTileMode.Clamp)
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
            canvas.ClipRoundRect(roundRect, SKClipOperation.Intersect, True)
            Using grainPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, context.Dpi),
                .Color = New SKColor(CByte(140), CByte(108), CByte(64), CByte(16))
            }
                ' Grain lines start 7 px per DPI below the top, every max(9 * Dpi, Height / 18); a
                ' 360 px tall panel at Dpi 1 gives lines at 7, 27, 47 and so on while y stays
                ' above Bottom.
                Dim y As Single = rectPx.Top + 7.0F * context.Dpi
                Dim spacing As Single = Math.Max(9.0F * context.Dpi, rectPx.Height / 18.0F)
                Do While y < rectPx.Bottom
                    ' Each line is inset 12 px per DPI from both sides and drops 0.8 px per DPI at
                    ' its right end, giving a slight tilt.
                    canvas.DrawLine(rectPx.Left + 12.0F * context.Dpi, y, rectPx.Right - 12.0F * context.Dpi, y + 0.8F * context.Dpi, grainPaint)
                    y += spacing
                Loop
            End Using
            ' Pops the clip pushed by Save, so later drawing on the canvas is not confined to the
            ' panel.
            canvas.Restore()
        End Sub
    End Class
End Namespace
