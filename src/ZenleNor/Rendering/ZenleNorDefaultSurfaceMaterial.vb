' Paints the platform-default surface material: a vertical three-stop body gradient fills the
' rounded bounds, then a radial glow near the top-left is blended over it with SoftLight when the
' palette's glow color has any alpha. Colors come from DRAVOLIOSurfaceMaterialThemeResolver for
' this material's Id and the context, and the interface Draw forwards to the Friend Draw.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend NotInheritable Class ZenleNorDefaultSurfaceMaterial
        Implements IMASSurfaceMaterial

        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return "surface.material.platform-default"
            End Get
        End Property

        Friend Sub Draw(canvas As SKCanvas, context As DRAVOLIOSurfaceMaterialContext)
            If canvas Is Nothing Then
                Return
            End If

            If context Is Nothing Then
                Return
            End If

            Dim r As SKRect = context.BoundsPx
            Dim radius As Single = context.CornerRadiusPx

            ' Surfaces half a pixel or less in either dimension draw nothing.
            If r.Width <= 0.5F OrElse r.Height <= 0.5F Then
                Return
            End If

            Dim palette As DRAVOLIOSurfaceMaterialPalette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(Id, context)
            Dim rr As SKRoundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(r, radius)

            ' The Mid color sits at 48% of the height, a little above centre.
            Using bodyShader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top),
                New SKPoint(r.Left, r.Bottom),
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
                SKShaderTileMode.Clamp
            )
                Using bodyPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = bodyShader
                }
                    canvas.DrawRoundRect(rr, bodyPaint)
                End Using
            End Using

            ' A fully transparent glow would change nothing, so the glow pass and its shader are
            ' skipped; because Alpha is a byte, this returns only when it is 0.
            If palette.Glow.Alpha <= 0 Then
                Return
            End If

            ' The centre sits at 16% across and 8% down. A 300×150 rect at the origin gives centre
            ' (48, 12) and radius 0.7 × 300 = 210, fading from Glow to the same color at zero
            ' alpha.
            Using glowShader As SKShader = SKShader.CreateRadialGradient(
                New SKPoint(r.Left + r.Width * 0.16F,
                            r.Top + r.Height * 0.08F),
                Math.Max(r.Width, r.Height) * 0.7F,
                New SKColor() {
                    palette.Glow,
                    DRAVOLIOSurfaceMaterialPaintUtils.WithAlpha(palette.Glow, 0)
                },
                New Single() {
                    0.0F,
                    1.0F
                },
                SKShaderTileMode.Clamp
            )
                ' SoftLight lets the glow lighten or darken the body tones beneath it, unlike the
                ' soft-mist material, whose glow is painted over the body with default blending.
                Using glowPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = glowShader,
                    .BlendMode = SKBlendMode.SoftLight
                }
                    canvas.DrawRoundRect(rr, glowPaint)
                End Using
            End Using
        End Sub

        Private Sub IMASSurfaceMaterial_Draw(canvas As SKCanvas, context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
            Draw(canvas, context)
        End Sub

    End Class
End Namespace
