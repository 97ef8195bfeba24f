' Paints a soft-mist surface material onto a SkiaSharp canvas in two passes over the same rounded
' rectangle. The first pass is a vertical three-stop body gradient, and the second is a radial
' glow laid over it with default blending. Both passes take their colors from the palette that
' DRAVOLIOSurfaceMaterialThemeResolver returns for this material's Id and the given context. Their
' geometry comes from the context's bounds and corner radius. The interface Draw forwards to the
' Friend Draw, so both entry points run the same code.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSoftMistSurfaceMaterial
        Implements IMASSurfaceMaterial

        ''' <summary>
        ''' This string is passed to DRAVOLIOSurfaceMaterialThemeResolver.Resolve as the material key.
        ''' </summary>
        Public ReadOnly Property Id As String Implements IMASSurfaceMaterial.Id
            Get
                Return "surface.material.soft-mist"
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

            ' Surfaces half a pixel or less in either dimension draw nothing; a context built
            ' without bounds holds an all-zero SKRect and also stops here.
            If r.Width <= 0.5F OrElse r.Height <= 0.5F Then
                Return
            End If

            Dim palette As DRAVOLIOSurfaceMaterialPalette = DRAVOLIOSurfaceMaterialThemeResolver.Resolve(Id, context)
            ' RoundRect limits the radius to half the shorter side, so an oversized CornerRadiusPx
            ' produces fully rounded ends instead of overlapping corners.
            Dim rr As SKRoundRect = DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(r, radius)

            ' The Mid stop sits at 0.58, so on a 100 px tall surface the top-to-mid blend covers
            ' the first 58 px and the mid-to-bottom blend the last 42 px.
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
                    0.58F,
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

            ' The glow centre sits near the top-left: a 200×100 rect at the origin gives centre
            ' (36, 5) and radius 0.78 × 200 = 156, fading from Glow to the same color at zero
            ' alpha, and Clamp keeps pixels beyond the radius transparent.
            Using glowShader As SKShader = SKShader.CreateRadialGradient(
                New SKPoint(r.Left + r.Width * 0.18F,
                            r.Top + r.Height * 0.05F),
                Math.Max(r.Width, r.Height) * 0.78F,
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
                Using glowPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = glowShader
                }
                    canvas.DrawRoundRect(rr, glowPaint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The private explicit implementation lets callers through IMASSurfaceMaterial reach the
        ''' same drawing as direct Friend callers.
        ''' </summary>
        Private Sub IMASSurfaceMaterial_Draw(canvas As SKCanvas, context As DRAVOLIOSurfaceMaterialContext) Implements IMASSurfaceMaterial.Draw
            Draw(canvas, context)
        End Sub

    End Class
End Namespace
