' Paints two kinds of rounded, glass-like background onto a SkiaSharp canvas. The dialog painter
' works from a dpi scale: it normalizes the dpi and snaps the rectangle through PixelSnap, turns
' the corner radius into pixels, then stacks shadow, gradient body, top highlight, inner wash,
' bottom darkening and borders in a fixed order, with later layers blending over the earlier ones.
' The panel painter takes pixel sizes directly and draws a shadow, an opaque gradient body inside
' a clip, and two stroked borders. Both painters build and release their paints and shaders on
' every call, and Dispose only sets a flag that makes Draw do nothing.
Imports SkiaSharp
Imports JalriRex.General

Namespace JalriRex.Rendering

    ''' <summary>
    ''' 负责绘制 【表单窗口】 的基础材质。
    ''' 1. 顶部高光采用柔和的渐变。
    ''' 2. 玻璃反射光泽 (Gloss)。
    ''' 3. 温和的过渡。
    ''' </summary>
    Friend NotInheritable Class CoolDialogShellMaterialPainter
        Implements IDisposable

        ''' <summary>
        ''' Set by Dispose. Once it is true, Draw returns without painting. The class holds no
        ''' drawing resources between calls.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The order of layers matters, because the bloom, wash and settle layers use Screen,
        ''' SoftLight and Multiply blending on pixels that are already painted. Moving a step
        ''' changes the final look.
        ''' </summary>
        Public Sub Draw(canvas As SKCanvas, rectPx As SKRect, dpi As Single, Optional cornerRadiusDip As Single = 11.0F)
            ' The painter draws nothing when it is disposed, when the canvas is missing, or when
            ' the rectangle is 1 px or less in either direction.
            If _disposed OrElse canvas Is Nothing OrElse rectPx.IsEmpty OrElse rectPx.Width <= 1 OrElse rectPx.Height <= 1 Then Exit Sub

            ' All later sizes are multiplied by this dpi, so it is normalized first, before any
            ' scaling.
            dpi = PixelSnap.SafeDpi(dpi)
            ' The rectangle is snapped once, here, and every layer works out its geometry from the
            ' snapped result, so all layers share the same edges.
            rectPx = PixelSnap.SnapRectHalf(rectPx)

            ' For example, the default 11 dip at dpi 1.5 gives 16.5 px, while at dpi 0.25 it gives
            ' 2.75 px, which is raised to the 4 px floor.
            Dim radiusPx As Single = Math.Max(4.0F, cornerRadiusDip * dpi)

            ' 1. 阴影
            DrawShadow(canvas, rectPx, radiusPx, dpi)

            ' 2. 主体背景 (Glass Body)
            DrawBaseBody(canvas, rectPx, radiusPx)

            ' 3. 顶部高光 (过渡拉长，透明度较低，不致过白)
            DrawTopBloom(canvas, rectPx, radiusPx, dpi)

            ' 4. 内部白雾
            DrawInnerWash(canvas, rectPx, radiusPx)

            ' 5. 底部回光
            DrawBottomSettle(canvas, rectPx, radiusPx)

            ' 6. 边框与光泽
            DrawBorders(canvas, rectPx, radiusPx, dpi)
        End Sub

        ''' <summary>
        ''' The shadow rectangle moves the top down by 1 dip and the bottom down by 2.5 dip, so more
        ''' of it shows below the dialog. At dpi 2 that is +2 px and +5 px, with a 20 px blur and a
        ''' corner radius 2 px larger than the body's.
        ''' </summary>
        Private Shared Sub DrawShadow(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            Dim shadowRect As New SKRect(rectPx.Left, rectPx.Top + 1.0F * dpi, rectPx.Right, rectPx.Bottom + 2.5F * dpi)
            Using paint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = New SKColor(10, 20, 32, 36),
                .ImageFilter = SKImageFilter.CreateBlur(10.0F * dpi, 10.0F * dpi)
            }
                canvas.DrawRoundRect(shadowRect, radiusPx + 1.0F * dpi, radiusPx + 1.0F * dpi, paint)
            End Using
        End Sub

        ''' <summary>
        ''' This is a vertical two-stop gradient. Both stops are partly transparent (alpha 210 at
        ''' the top, 200 at the bottom), so whatever lies underneath, including the shadow, stays
        ''' faintly visible.
        ''' </summary>
        Private Shared Sub DrawBaseBody(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single)
            ' 降低不透明度，避免"白得刺眼"，保持晶莹感
            Dim cTop As New SKColor(245, 250, 255, 210) ' 高通透
            Dim cBottom As New SKColor(230, 240, 250, 200)

            Using shader = SKShader.CreateLinearGradient(
                New SKPoint(rectPx.Left, rectPx.Top),
                New SKPoint(rectPx.Left, rectPx.Bottom),
                New SKColor() {cTop, cBottom},
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp
            )
                Using paint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader
                }
                    canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, paint)
                End Using
            End Using
        End Sub

        Private Shared Sub DrawTopBloom(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            ' 加长渐变过程，避免顶部瞬间溢出
            Dim bloomH As Single = Math.Max(10.0F * dpi, rectPx.Height * 0.18F)
            Dim bloomRect As New SKRect(rectPx.Left, rectPx.Top, rectPx.Right, rectPx.Top + bloomH)

            Using shader = SKShader.CreateLinearGradient(
                New SKPoint(bloomRect.Left, bloomRect.Top),
                New SKPoint(bloomRect.Left, bloomRect.Bottom),
                New SKColor() {
                    New SKColor(255, 255, 255, 70), ' 降低亮度
                    New SKColor(255, 255, 255, 12), ' 中段过渡
                    SKColors.Transparent
                },
                New Single() {0.0F, 0.35F, 1.0F},
                SKShaderTileMode.Clamp
            )
                Using paint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader,
                    .BlendMode = SKBlendMode.Screen
                }
                    ' bloomRect has square corners. Clipping to the rounded outline keeps its top
                    ' corners from spilling past the curve, and Save/Restore limits the clip to
                    ' this one draw.
                    canvas.Save()
                    canvas.ClipRoundRect(New SKRoundRect(rectPx, radiusPx, radiusPx), SKClipOperation.Intersect, True)
                    canvas.DrawRect(bloomRect, paint)
                    canvas.Restore()
                End Using
            End Using
        End Sub

        Private Shared Sub DrawInnerWash(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single)
            ' The inset is a fixed 1 px, not scaled by dpi. The radius shrinks by the same amount
            ' and is clamped at zero so it can never go negative.
            Dim innerRect = InsetRect(rectPx, 1.0F, 1.0F)
            Using washShader = SKShader.CreateLinearGradient(
                New SKPoint(innerRect.Left, innerRect.Top),
                New SKPoint(innerRect.Left, innerRect.Bottom),
                New SKColor() {
                    New SKColor(250, 252, 255, 40),
                    New SKColor(230, 240, 250, 20),
                    New SKColor(215, 228, 240, 12)
                },
                New Single() {0.0F, 0.55F, 1.0F},
                SKShaderTileMode.Clamp
            )
                Using paint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = washShader,
                    .BlendMode = SKBlendMode.SoftLight
                }
                    canvas.DrawRoundRect(innerRect, Math.Max(0.0F, radiusPx - 1.0F), Math.Max(0.0F, radiusPx - 1.0F), paint)
                End Using
            End Using
        End Sub

        Private Shared Sub DrawBottomSettle(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single)
            ' The darkening starts at 60% of the height. With top 0 and height 200, it spans y 120
            ' to 200, is transparent at 120, and reaches its first tint at about y 164 (the 0.55
            ' stop).
            Dim bottomStartY = rectPx.Top + rectPx.Height * 0.6F

            Dim settleRect As New SKRect(rectPx.Left, bottomStartY, rectPx.Right, rectPx.Bottom)
            Using settleShader = SKShader.CreateLinearGradient(
                New SKPoint(settleRect.Left, settleRect.Top),
                New SKPoint(settleRect.Left, settleRect.Bottom),
                New SKColor() {SKColors.Transparent, New SKColor(160, 180, 200, 18), New SKColor(130, 150, 170, 22)},
                New Single() {0.0F, 0.55F, 1.0F},
                SKShaderTileMode.Clamp
            )
                Using paint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = settleShader,
                    .BlendMode = SKBlendMode.Multiply
                }
                    canvas.Save()
                    ' This uses the same clipping as the bloom, so the square settle rectangle
                    ' stays inside the rounded corners at the bottom.
                    canvas.ClipRoundRect(New SKRoundRect(rectPx, radiusPx, radiusPx), SKClipOperation.Intersect, True)
                    canvas.DrawRect(settleRect, paint)
                    canvas.Restore()
                End Using
            End Using
        End Sub

        Private Shared Sub DrawBorders(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            ' Both strokes are 1 dip wide and never thinner than 1 device pixel.
            Dim outerStroke = Math.Max(1.0F, 1.0F * dpi)
            Dim innerStroke = Math.Max(1.0F, 1.0F * dpi)

            ' 1. 外边框
            Using borderPaint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = outerStroke,
                .Color = New SKColor(150, 165, 185, 130)
            }
                ' A stroke is centred on its path, so half of this outer border falls just outside
                ' rectPx.
                canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, borderPaint)
            End Using

            ' 2. 内边框
            Dim innerBorderRect = InsetRect(rectPx, 1.0F, 1.0F)
            Using innerBorderPaint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = innerStroke,
                .Color = New SKColor(255, 255, 255, 90)
            }
                canvas.DrawRoundRect(innerBorderRect, Math.Max(0.0F, radiusPx - 1.0F), Math.Max(0.0F, radiusPx - 1.0F), innerBorderPaint)
            End Using

            ' 3. 顶部光泽线 (Re-illumination)
            Dim glossRect As New SKRect(rectPx.Left + 1.0F, rectPx.Top + 1.0F, rectPx.Right - 1.0F, rectPx.Top + Math.Max(2.0F, 2.0F * dpi))
            Using glossShader = SKShader.CreateLinearGradient(
                New SKPoint(glossRect.Left, glossRect.Top),
                New SKPoint(glossRect.Left, glossRect.Bottom),
                New SKColor() {New SKColor(255, 255, 255, 80), New SKColor(255, 255, 255, 18)},
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp
            )
                Using glossPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = glossShader
                }
                    canvas.Save()
                    ' The strip is clipped to the outer rounded outline, so its ends follow the
                    ' corner curve.
                    canvas.ClipRoundRect(New SKRoundRect(rectPx, radiusPx, radiusPx), SKClipOperation.Intersect, True)
                    canvas.DrawRect(glossRect, glossPaint)
                    canvas.Restore()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' This shrinks the rectangle by dx on the left and right and by dy on the top and bottom.
        ''' It does not check whether the result turns inside out.
        ''' </summary>
        Private Shared Function InsetRect(ByVal r As SKRect, ByVal dx As Single, ByVal dy As Single) As SKRect
            Return New SKRect(r.Left + dx, r.Top + dy, r.Right - dx, r.Bottom - dy)
        End Function

        ''' <summary>
        ''' Dispose only sets the flag, and calling it again has no further effect.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
        End Sub
    End Class

    ''' <summary>
    ''' CoolPanel 的玻璃背景绘制器
    ''' </summary>
    Friend NotInheritable Class CoolPanelShellMaterialPainter
        Implements IDisposable

        ''' <summary>
        ''' Set by Dispose. Once it is true, Draw returns without painting.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' All sizes here are device pixels used as given: there is no dpi scaling and no snapping.
        ''' The body is painted inside a clip of the same rounded outline, and the borders are drawn
        ''' after Restore so they are not clipped.
        ''' </summary>
        Public Sub Draw(canvas As SKCanvas, rectPx As SKRect, cornerRadiusPx As Single)
            If _disposed OrElse canvas Is Nothing OrElse rectPx.IsEmpty Then Exit Sub
            If rectPx.Width <= 0F OrElse rectPx.Height <= 0F Then Exit Sub

            DrawShadow(canvas, rectPx, cornerRadiusPx)

            canvas.Save()
            Using clipPath As New SKPath()
                clipPath.AddRoundRect(rectPx, cornerRadiusPx, cornerRadiusPx, SKPathDirection.Clockwise)
                clipPath.Close()
                canvas.ClipPath(clipPath, SKClipOperation.Intersect, True)
                DrawBody(canvas, rectPx, cornerRadiusPx)
            End Using
            canvas.Restore()

            DrawBorders(canvas, rectPx, cornerRadiusPx)
        End Sub

        Private Shared Sub DrawShadow(canvas As SKCanvas, rect As SKRect, radius As Single)
            ' The offset (2 px) and blur (10 px) are fixed. Because the body drawn over it is
            ' fully opaque, only the parts that reach beyond the body stay visible.
            Dim shadowRect As New SKRect(rect.Left, rect.Top + 2.0F, rect.Right, rect.Bottom + 2.0F)
            Using shadowPaint As New SKPaint With {
                .IsAntialias = True,
                .Color = New SKColor(18, 24, 32, 34),
                .ImageFilter = SKImageFilter.CreateBlur(10.0F, 10.0F)
            }
                canvas.DrawRoundRect(shadowRect, radius, radius, shadowPaint)
            End Using
        End Sub

        Private Shared Sub DrawBody(canvas As SKCanvas, rect As SKRect, radius As Single)
            ' All three colours are opaque, so nothing drawn earlier inside the outline shows
            ' through. The middle colour sits at 48% of the height.
            Dim topColor As New SKColor(228, 235, 243, 255)
            Dim midColor As New SKColor(214, 223, 233, 255)
            Dim bottomColor As New SKColor(200, 211, 223, 255)

            Using mainShader = SKShader.CreateLinearGradient(
                New SKPoint(rect.Left, rect.Top),
                New SKPoint(rect.Left, rect.Bottom),
                New SKColor() {topColor, midColor, bottomColor},
                New Single() {0.0F, 0.48F, 1.0F},
                SKShaderTileMode.Clamp
            )
                Using mainPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Shader = mainShader
                }
                    canvas.DrawRoundRect(rect, radius, radius, mainPaint)
                End Using
            End Using
        End Sub

        Private Shared Sub DrawBorders(canvas As SKCanvas, rect As SKRect, radius As Single)
            ' Insetting by half a pixel puts the 1 px stroke fully inside rect. On integer
            ' coordinates it covers exactly the outermost row of pixels, and the radius shrinks by
            ' the same 0.5 so the curve follows the outline.
            Dim outerRect As New SKRect(rect.Left + 0.5F, rect.Top + 0.5F, rect.Right - 0.5F, rect.Bottom - 0.5F)
            Using outerPaint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = 1.0F,
                .Color = New SKColor(144, 158, 174, 132)
            }
                canvas.DrawRoundRect(outerRect, radius - 0.5F, radius - 0.5F, outerPaint)
            End Using

            ' Insetting by 1.5 px puts this faint white stroke on the second row of pixels, just
            ' inside the outer border.
            Dim innerRect As New SKRect(rect.Left + 1.5F, rect.Top + 1.5F, rect.Right - 1.5F, rect.Bottom - 1.5F)
            Using innerPaint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = 1.0F,
                .Color = New SKColor(255, 255, 255, 62)
            }
                canvas.DrawRoundRect(innerRect, radius - 1.5F, radius - 1.5F, innerPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Dispose only sets the flag, and calling it again has no further effect.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
        End Sub
    End Class

End Namespace
