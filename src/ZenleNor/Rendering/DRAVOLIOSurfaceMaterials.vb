' Two surface materials paint a panel's rounded background onto a SkiaSharp canvas, each
' identified by a fixed Id string. Both skip drawing when the canvas or context is missing, or
' when the bounds are 0.5 px or less in either dimension. They then ask
' DRAVOLIOSurfaceMaterialThemeResolver for a palette keyed by that Id. The crystal-ice material
' hands all painting to a separate painter, while frosted glass draws a diagonal gradient fill and
' a clipped highlight itself.
Option Strict On

Imports SkiaSharp

Namespace ZenleNor.Rendering

Friend NotInheritable Class DRAVOLIOCrystalIceSurfaceMaterial
    Implements IMASSurfaceMaterial

    Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
        Get
            ' This Id is also what Draw passes to the palette resolver.
            Return "surface.material.crystal-ice"
        End Get
    End Property

    Friend Sub Draw(canvas As SKCanvas,
                    context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
        If canvas Is Nothing OrElse context Is Nothing Then
            Return
        End If

        Dim r = context.BoundsPx
        Dim rr = context.CornerRadiusPx

        ' Surfaces of half a pixel or less in width or height are not drawn.
        If r.Width <= 0.5F OrElse r.Height <= 0.5F Then Return
        Dim materialPalette As DRAVOLIOSurfaceMaterialPalette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(Id, context)
        ' The wash color comes from the surface theme rather than from the material palette.
        Dim washColor As SKColor = context.SurfaceTheme.Material.Wash
        DRAVOLIOCrystalIceSurfacePainter.DrawCrystalIceMaterialBody(
            canvas,
            r,
            rr,
            context.Dpi,
            materialPalette.Top,
            materialPalette.Mid,
            materialPalette.Bottom,
            washColor)
    End Sub

End Class

Friend NotInheritable Class DRAVOLIOFrostedGlassSurfaceMaterial
    Implements IMASSurfaceMaterial

    Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
        Get
            Return "surface.material.frosted-glass"
        End Get
    End Property

    Friend Sub Draw(canvas As SKCanvas,
                    context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
        If canvas Is Nothing OrElse context Is Nothing Then
            Return
        End If

        Dim r = context.BoundsPx
        Dim rr = context.CornerRadiusPx
        If r.Width <= 0.5F OrElse r.Height <= 0.5F Then Return

        Dim materialPalette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(Id, context)
        Dim roundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(r, rr)

        ' The fill runs from the top-left to the bottom-right corner, with the middle stop at 48%,
        ' slightly before the diagonal's midpoint.
        Using shader = SKShader.CreateLinearGradient(
            New SKPoint(r.Left, r.Top),
            New SKPoint(r.Right, r.Bottom),
            New SKColor() {materialPalette.Top, materialPalette.Mid, materialPalette.Bottom},
            New Single() {0.0F, 0.48F, 1.0F},
            SKShaderTileMode.Clamp)

            Using p As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader
            }
                canvas.DrawRoundRect(roundRect, p)
            End Using
        End Using

        ' The highlight band spans 12% to 34% of the height; for a rect with top 0 and a height of
        ' 100 px, that is y 12 to 34.
        Dim glowTop = r.Top + r.Height * 0.12F
        Dim glowBottom = r.Top + r.Height * 0.34F
        ' The highlight fades from the glow color to the same color at zero alpha between those
        ' two points; passing Nothing for positions spreads the two stops evenly.
        Using glowShader = SKShader.CreateLinearGradient(
            New SKPoint(r.Left, glowTop),
            New SKPoint(r.Right, glowBottom),
            New SKColor() {
                materialPalette.Glow,
                DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(materialPalette.Glow, 0)
            },
            Nothing,
            SKShaderTileMode.Clamp)

            Using glowPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = glowShader
            }
                ' Save and Restore bracket the clip so the round-rect clip does not outlive this
                ' draw.
                canvas.Save()
                canvas.ClipRoundRect(roundRect, SKClipOperation.Intersect, True)
                ' The oval overshoots the rect and the clip trims it to the rounded shape. It
                ' extends 20% of the width to the left, 30% to the right, 25% of the height above
                ' glowTop and 30% below glowBottom; in the 100 px example it spans y −13 to 64.
                canvas.DrawOval(
                    New SKRect(
                        r.Left - r.Width * 0.2F,
                        glowTop - r.Height * 0.25F,
                        r.Right + r.Width * 0.3F,
                        glowBottom + r.Height * 0.3F),
                    glowPaint)
                canvas.Restore()
            End Using
        End Using
    End Sub

End Class

End Namespace
