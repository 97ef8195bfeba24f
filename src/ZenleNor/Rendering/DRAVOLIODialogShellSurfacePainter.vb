' Paints the body of a dialog shell as a stack of translucent layers; buttons, text and backdrop
' are drawn elsewhere. Draw checks its inputs, passes dpi through PixelSnap.SafeDpi, snaps the
' rectangle and derives one pixel corner radius. It then hands that rectangle and radius to the
' owned shadow painter and to five shared helpers in a fixed order. The order matters because the
' bloom, wash and settle layers blend with Screen, SoftLight and Multiply, so each one only
' changes what earlier layers already put down. The only instance state is the shadow painter and
' the disposed flag, and after Dispose, Draw returns without drawing.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports ZenleNor.General

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' 弹窗壳层基底（不含按钮、文本与 Backdrop）。
    ''' <para/>
    ''' 本类不负责 Blur / 文字排版，只按 <see cref="Draw"/> 的参数画一整帧壳层主体。
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODialogShellSurfacePainter
        Implements IDisposable
        ''' <summary>
        ''' Set once by Dispose; Draw checks it before anything else, so a disposed painter silently
        ''' draws nothing.
        ''' </summary>
        Private _disposed As Boolean
        ''' <summary>
        ''' Created in the constructor and reused for every frame; it is owned by this painter and
        ''' released only through Dispose.
        ''' </summary>
        Private ReadOnly _shadow As DRAVOLIOShadowPainter

        Public Sub New()
            _shadow = New DRAVOLIOShadowPainter()
        End Sub

        ''' <summary>
        ''' 画一整帧弹窗壳层：阴影 -> 半透明底 -> 顶部亮带 -> 内侧渐层 -> 底部沉积 -> 描边。
        ''' </summary>
        ''' <param name="rectPx">壳层整体像素矩形（DIP 已应用）。</param>
        Friend Sub Draw(canvas As SKCanvas, rectPx As SKRect, dpi As Single, Optional cornerRadiusDip As Single = 11)
            If Me._disposed OrElse canvas Is Nothing Then Return
            ' A rectangle 1 px or narrower in either direction leaves no room for the layers, so
            ' the frame is skipped; the test runs on the rectangle before snapping.
            If rectPx.IsEmpty OrElse rectPx.Width <= 1 OrElse rectPx.Height <= 1 Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            ' Snapping once here means the shadow, fills and strokes below all start from the same
            ' edges.
            rectPx = PixelSnap.SnapRectHalf(rectPx)

            ' The radius scales with dpi but never drops below 4 px: the default 11 DIP at dpi 1.5
            ' gives 16.5 px, while 2 DIP at dpi 1.5 gives 3 and is raised to 4.
            Dim radiusPx As Single = Math.Max(4.0F, cornerRadiusDip * dpi)

            ' ── 外阴影：向下略微偏移 ──
            Dim shadowRect As SKRect = New SKRect(
                rectPx.Left, rectPx.Top + 1.0F * dpi,
                rectPx.Right, rectPx.Bottom + 2.5F * dpi
            )
            ' The shadow rectangle sits 1 DIP lower at the top and 2.5 DIP lower at the bottom (at
            ' dpi 2 that is +2 px and +5 px), and its radius is 1 DIP larger. It is drawn first so
            ' the body covers all of it except the offset rim.
            _shadow.DrawShadow(canvas, shadowRect, radiusPx + 1 * dpi, dpi, New SKColor(10, 20, 32), DRAVOLIOAmbientSurfaceShadowProfiles.ResolveCoolDialogShell())
            ' The base body must come before the three blended layers, which only modulate the
            ' pixels already on the canvas; the borders come last so no fill covers them.
            DrawBaseBody(canvas, rectPx, radiusPx)
            DrawTopBloom(canvas, rectPx, radiusPx, dpi)
            DrawInnerWash(canvas, rectPx, radiusPx)
            DrawBottomSettle(canvas, rectPx, radiusPx)
            DrawBorders(canvas, rectPx, radiusPx, dpi)
        End Sub

        ' ── 半透明基底：上浅下深的冷色渐变 ──
        Private Shared Sub DrawBaseBody(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single)
            ' Both stops are partly transparent (alpha 210 and 200), so whatever lies beneath the
            ' shell still shows faintly through the body.
            Dim topColor As SKColor = New SKColor(245, 250, 255, 210)
            Dim botColor As SKColor = New SKColor(230, 240, 250, 200)

            Using shader As SKShader = SKShader.CreateLinearGradient(
                new SKPoint(rectPx.Left, rectPx.Top),
                new SKPoint(rectPx.Left, rectPx.Bottom),
                new SKColor() {topColor, botColor},
                new Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp)


                Using fill As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader
                        }
                    canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, fill)
                End Using
            End Using
        End Sub


        ' ── 顶部亮带 ──
        ' 白 α 70 -> 白 α 12 -> Transparent，Screen 叠加。
        Private Shared Sub DrawTopBloom(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            ' The band covers 18% of the shell height but at least 10 DIP: a 200 px shell at dpi 1
            ' gets a 36 px band, while a 40 px shell gets 10 px instead of 7.2.
            Dim bandHeight As Single = Math.Max(10.0F * dpi, rectPx.Height * 0.18F)
            Dim bandRect As SKRect = New SKRect(
                rectPx.Left, rectPx.Top,
                rectPx.Right, rectPx.Top + bandHeight
            )

            ' Clamp mode keeps the last stop (Transparent) beyond the band end, so the glow fades
            ' out fully inside bandRect.
            Using shader As SKShader = SKShader.CreateLinearGradient(
                new SKPoint(bandRect.Left, bandRect.Top),
                new SKPoint(bandRect.Left, bandRect.Bottom),
                new SKColor() {
                    New SKColor(255, 255, 255, 70),
                    New SKColor(255, 255, 255, 12),
                    SKColors.Transparent
                },
                new Single() {0.0F, 0.35F, 1.0F},
                SKShaderTileMode.Clamp)

                Using fill As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader,
                .BlendMode = SKBlendMode.Screen
                        }
                    canvas.Save()
                    ' bandRect has square corners, so the rounded clip trims it to the shell
                    ' outline; Save and Restore confine the clip to this one draw.
                    canvas.ClipRoundRect(new SKRoundRect(rectPx, radiusPx, radiusPx), SKClipOperation.Intersect, True)
                    canvas.DrawRect(bandRect, fill)
                    canvas.Restore()
                End Using
            End Using
        End Sub

        ' ── 内侧渐层：内缩 1px，上到下逐渐变淡，SoftLight 叠加 ──
        Private Shared Sub DrawInnerWash(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single)
            ' Shrinking by 1 px on every side and reducing the radius by 1 (floored at 0) keeps
            ' the wash just inside the outer edge and roughly parallel to its corners.
            Dim inset As SKRect = InsetRect(rectPx, 1.0F, 1.0F)
            Using shader As SKShader = SKShader.CreateLinearGradient(
                new SKPoint(inset.Left, inset.Top),
                new SKPoint(inset.Left, inset.Bottom),
                new SKColor() {
                    New SKColor(250, 252, 255, 40),
                    New SKColor(230, 240, 250, 20),
                    New SKColor(215, 228, 240, 12)
                },
                new Single() {0.0F, 0.55F, 1.0F},
                SKShaderTileMode.Clamp)

                Using fill As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader,
                    .BlendMode = SKBlendMode.SoftLight
                        }
                    ' SoftLight lightens or darkens the body depending on the colours beneath, and
                    ' the low alphas (40 down to 12) keep the change subtle.
                    canvas.DrawRoundRect(inset, Math.Max(0.0F, radiusPx - 1), Math.Max(0.0F, radiusPx - 1), fill)
                End Using
            End Using
        End Sub

        ' ── 底部沉积：下面 40 % 用低 α 的 Multiply 略微压暗 ──
        Private Shared Sub DrawBottomSettle(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single)
            ' The settle area starts 60% of the way down: for a shell with Top 0 and Height 200 it
            ' spans y 120 to 200.
            Dim settleRect As SKRect = New SKRect(
                rectPx.Left, rectPx.Top + rectPx.Height * 0.6F,
                rectPx.Right, rectPx.Bottom
            )

            Using shader As SKShader = SKShader.CreateLinearGradient(
                new SKPoint(settleRect.Left, settleRect.Top),
                new SKPoint(settleRect.Left, settleRect.Bottom),
                new SKColor() { SKColors.Transparent, New SKColor(160, 180, 200, 18), New SKColor(130, 150, 170, 22) },
                new Single() {0.0F, 0.55F, 1.0F},
                SKShaderTileMode.Clamp)

                Using fill As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader,
                .BlendMode = SKBlendMode.Multiply
                        }
                    canvas.Save()
                    ' The same rounded clip as the top band, so the square settle rectangle does
                    ' not darken the pixels outside the bottom corners.
                    canvas.ClipRoundRect(new SKRoundRect(rectPx, radiusPx, radiusPx), SKClipOperation.Intersect, True)
                    canvas.DrawRect(settleRect, fill)
                    canvas.Restore()
                End Using
            End Using
        End Sub

        ' ── 描边 ──
        ' 外描边 + 内缩 1px 的内描边 + 上缘亮线。
        Private Shared Sub DrawBorders(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            ' Both strokes are 1 DIP wide but at least 1 px: dpi 0.75 still gets 1 px, and dpi 2
            ' gets 2 px.
            Dim outerStroke As Single = Math.Max(1.0F, 1.0F * dpi)
            Dim innerStroke As Single = Math.Max(1.0F, 1.0F * dpi)

            ' 外描边：冷灰色 α 130
            Using strokePaint As SKPaint = New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = outerStroke,
            .Color = New SKColor(150, 165, 185, 130)
            }
                ' A stroke is centred on the path, so half of the outer line lies outside rectPx.
                canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, strokePaint)
            End Using

            ' 内描边：白 α 90
            Dim strokeRect As SKRect = InsetRect(rectPx, 1.0F, 1.0F)
            Using strokePaint As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = innerStroke,
                .Color = New SKColor(255, 255, 255, 90)
                        }
                ' Like the inner wash, the inner line is inset 1 px with the radius reduced by 1,
                ' so it runs just inside the outer line.
                canvas.DrawRoundRect(strokeRect, Math.Max(0.0F, radiusPx - 1), Math.Max(0.0F, radiusPx - 1), strokePaint)
            End Using

            ' 顶部亮线：白 α 80 -> 白 α 18，高度至少 2px（随 dpi 放大）。
            Dim topInner As SKRect = New SKRect(
                rectPx.Left + 1.0F, rectPx.Top + 1.0F,
                rectPx.Right - 1, rectPx.Top + Math.Max(2.0F, 2.0F * dpi)
            )
            ' topInner starts 1 px inside the top edge and ends at Top + max(2, 2·dpi). At dpi 1
            ' the line is 1 px tall, and at dpi 2 it is 3 px tall.
            Using shader As SKShader = SKShader.CreateLinearGradient(
                new SKPoint(topInner.Left, topInner.Top),
                new SKPoint(topInner.Left, topInner.Bottom),
                new SKColor() {
                    New SKColor(255, 255, 255, 80),
                    New SKColor(255, 255, 255, 18)
                },
                new Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp)

                Using fill As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader
                        }
                    canvas.Save()
                    ' The clip keeps the square highlight strip from showing past the rounded top
                    ' corners.
                    canvas.ClipRoundRect(new SKRoundRect(rectPx, radiusPx, radiusPx), SKClipOperation.Intersect, True)
                    canvas.DrawRect(topInner, fill)
                    canvas.Restore()
                End Using
            End Using
        End Sub

        Private Shared Function InsetRect(r As SKRect, dx As Single, dy As Single) As SKRect
            ' Moves each edge inward by the given amounts, so the width shrinks by 2·dx and the
            ' height by 2·dy.
            Return New SKRect(r.Left + dx, r.Top + dy, r.Right - dx, r.Bottom - dy)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated Dispose calls are harmless; only the first releases the shadow painter.
            If _disposed Then Return
            _disposed = True
            SafeDisposeShadow(_shadow)
        End Sub

        Private Shared Sub SafeDisposeShadow(shadow As DRAVOLIOShadowPainter)
            If shadow Is Nothing Then Return
            ' Any exception from the shadow painter's Dispose is handed to SwallowRenderFallback
            ' instead of escaping from this Dispose.
            Try
                shadow.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "SafeDisposeShadow", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Visual\Surface\Shell\Painting\DRAVOLIODialogShellSurfacePainter.vb", 284)
            End Try
        End Sub
    End Class

End Namespace
