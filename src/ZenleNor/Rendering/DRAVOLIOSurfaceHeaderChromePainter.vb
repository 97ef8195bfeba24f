' Paints a surface header from a DRAVOLIOSurfaceHeaderChromePlan. DrawBackground fills the header
' rectangle with the plan's three-stop vertical gradient and can overlay a sheen; DrawSeparator
' strokes a line along the header bottom. Every fill and stroke is clipped to the rounded base
' rectangle through DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect, so the header's corners
' follow the outer surface shape rather than the header rectangle. Both entry points return
' without drawing for a Nothing canvas or an empty header rectangle.
Imports System
Imports SkiaSharp

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceHeaderChromePainter

        Private Sub New()
        End Sub

        Friend Shared Sub DrawBackground(canvas As SKCanvas, headerRectPx As SKRect, baseRectPx As SKRect, cornerRadiusPx As Single, plan As DRAVOLIOSurfaceHeaderChromePlan, shouldDrawGloss As Boolean)
            If canvas Is Nothing OrElse headerRectPx.IsEmpty Then Return

            ' Stops at 0, 0.5 and 1 place HeaderTop, HeaderMid and HeaderBottom at the header's
            ' top, middle and bottom. Clamp repeats the end colors outside that span.
            Using shader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(headerRectPx.Left, headerRectPx.Top),
                    New SKPoint(headerRectPx.Left, headerRectPx.Bottom),
                    New SKColor() {plan.HeaderTop, plan.HeaderMid, plan.HeaderBottom},
                    New Single() {0.0F, 0.5F, 1.0F},
                    SKShaderTileMode.Clamp)
                Using paint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader
                }
                    ' The whole header rect is filled and then clipped by the base round rect, so
                    ' only corners that meet the base shape come out rounded.
                    DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, baseRectPx, cornerRadiusPx,
                        Sub() canvas.DrawRect(headerRectPx, paint))
                End Using
            End Using

            ' The gloss is drawn after the fill because it blends with what is already on the
            ' canvas.
            If shouldDrawGloss Then
                DrawGloss(canvas, headerRectPx, baseRectPx, cornerRadiusPx, plan.HeaderSheen)
            End If
        End Sub

        Friend Shared Sub DrawSeparator(canvas As SKCanvas, headerRectPx As SKRect, baseRectPx As SKRect, cornerRadiusPx As Single, dpi As Single, plan As DRAVOLIOSurfaceHeaderChromePlan)
            If canvas Is Nothing OrElse headerRectPx.IsEmpty Then Return

            ' The line is placed half a pixel above the header bottom before PixelSnap.Snap, which
            ' keeps it inside the header rectangle.
            Dim y As Single = ZenleNor.General.PixelSnap.Snap(headerRectPx.Bottom - 0.5F, 0.5F)

            ' The stroke width is at least 1 whatever PixelSnap.SafeDpi returns. The square cap
            ' extends each end by half the width, and the round-rect clip trims anything past the
            ' base shape.
            Using paint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, ZenleNor.General.PixelSnap.SafeDpi(dpi)),
                .StrokeCap = SKStrokeCap.Square,
                .Color = plan.HeaderSeparator
            }
                DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, baseRectPx, cornerRadiusPx,
                    Sub() canvas.DrawLine(headerRectPx.Left, y, headerRectPx.Right, y, paint))
            End Using
        End Sub

        Private Shared Sub DrawGloss(canvas As SKCanvas, headerRectPx As SKRect, baseRectPx As SKRect, cornerRadiusPx As Single, sheenColor As SKColor)
            ' The sheen covers the top 42% of the header, with a minimum of 1 px. A 40 px header
            ' gives a 16.8 px band before SnapRectHalf.
            Dim glossH As Single = Math.Max(1.0F, headerRectPx.Height * 0.42F)
            Dim rect As SKRect = ZenleNor.General.PixelSnap.SnapRectHalf(New SKRect(headerRectPx.Left, headerRectPx.Top, headerRectPx.Right, headerRectPx.Top + glossH))

            Dim tint As SKColor = sheenColor

            ' Alpha fades from the sheen's own alpha to 35% of it at 55% of the band, then to
            ' transparent. An alpha of 200 gives 70 at the middle stop.
            Using shader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(rect.Left, rect.Top),
                    New SKPoint(rect.Left, rect.Bottom),
                    New SKColor() {
                        tint,
                        tint.WithAlpha(CByte(Math.Max(0, CInt(tint.Alpha * 0.35F)))),
                        SKColors.Transparent
                    },
                    New Single() {0.0F, 0.55F, 1.0F},
                    SKShaderTileMode.Clamp)
                ' SoftLight blending lets the sheen lighten or darken the gradient beneath it
                ' instead of painting over it.
                Using paint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader,
                    .BlendMode = SKBlendMode.SoftLight
                }
                    DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, baseRectPx, cornerRadiusPx,
                        Sub() canvas.DrawRect(rect, paint))
                End Using
            End Using
        End Sub

    End Class
End Namespace
