' Paints a translucent, frosted-looking rounded panel onto a SkiaSharp canvas as a stack of
' layers. Draw validates its input, passes the DPI through PixelSnap.SafeDpi and the rect through
' PixelSnap.SnapRectHalf, and derives one corner radius in pixels. It then hands the same rect,
' radius and DPI to nine Shared layer routines in a fixed order, and each routine composites onto
' what the earlier ones left. No layer keeps state between calls; the only instance state is a
' disposed flag that turns Draw into a no-op.
Option Strict On
Option Explicit On
Imports System
Imports SkiaSharp
Imports ZenleNor.General

Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Holds no drawing resources between calls, because every shader and paint is created and
    ''' released inside the layer routine that uses it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWovenSlateTexturePainter
        Implements IDisposable

        ''' <summary>
        ''' Set only by Dispose; once True, every later Draw call returns before touching the
        ''' canvas.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' The layer order carries meaning: the Screen, SoftLight and Multiply layers blend against
        ''' the base body drawn first, and the borders and top hairline come last so no texture or
        ''' glow covers them. The dpi argument acts as a pixels-per-DIP factor, as the corner radius
        ''' shows.
        ''' </summary>
        Friend Sub Draw(canvas As SKCanvas, rectPx As SKRect, dpi As Single, Optional cornerRadiusDip As Single = 11.0F)
            ' Rects at most 1 pixel wide or tall are skipped as well as empty ones, so every layer
            ' can assume at least a little positive area.
            If _disposed OrElse canvas Is Nothing OrElse rectPx.IsEmpty OrElse rectPx.Width <= 1.0F OrElse rectPx.Height <= 1.0F Then
                Return
            End If

            ' The DPI is passed through SafeDpi before the radius is computed, so the radius and
            ' every later dpi-scaled length use the same value.
            dpi = PixelSnap.SafeDpi(dpi)
            ' Every layer receives this one adjusted rect, so the body, the clips and the borders
            ' all line up on the same edges.
            rectPx = PixelSnap.SnapRectHalf(rectPx)

            ' The radius has a 4-pixel floor: the default 11 DIP at dpi 1.5 gives 16.5 px, while 2
            ' DIP at dpi 1 gives 2 and is raised to 4.
            Dim radiusPx As Single = Math.Max(4.0F, cornerRadiusDip * dpi)

            DrawBaseBody(canvas, rectPx, radiusPx)
            DrawTopGlassSheen(canvas, rectPx, radiusPx, dpi)
            DrawEdgeFade(canvas, rectPx, radiusPx, dpi)
            DrawInnerWash(canvas, rectPx, radiusPx, dpi)
            DrawWovenTexture(canvas, rectPx, radiusPx, dpi)
            DrawCenterGlow(canvas, rectPx, radiusPx, dpi)
            DrawBottomAnchor(canvas, rectPx, radiusPx, dpi)
            DrawBorders(canvas, rectPx, radiusPx, dpi)
            DrawTopHairlineLift(canvas, rectPx, radiusPx, dpi)
        End Sub

        ''' <summary>
        ''' Lays down the opaque-leaning base fill that the later blend-mode layers act on. The
        ''' alpha values of 204–222 still let some of the background show through.
        ''' </summary>
        Private Shared Sub DrawBaseBody(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single)
            Dim topColor As New SKColor(247, 251, 255, 222)
            Dim midColor As New SKColor(239, 246, 253, 214)
            Dim lowerColor As New SKColor(231, 239, 248, 208)
            Dim bottomColor As New SKColor(223, 232, 242, 204)

            ' The stops are uneven, so most of the change happens in the upper part: on a 100 px
            ' tall rect the mid colour sits 18 px down and the lower colour 58 px down.
            Using bodyShader = SKShader.CreateLinearGradient(
                    New SKPoint(rectPx.Left, rectPx.Top),
                    New SKPoint(rectPx.Left, rectPx.Bottom),
                    New SKColor() {topColor, midColor, lowerColor, bottomColor},
                    New Single() {0.0F, 0.18F, 0.58F, 1.0F},
                    SKShaderTileMode.Clamp)

                Using paint As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = bodyShader
                    }
                    canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, paint)
                End Using
            End Using
        End Sub

        Private Shared Sub DrawTopGlassSheen(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            ' The sheen is at least 10 DIP tall and otherwise 17% of the height. A 200 px rect at
            ' dpi 1 gets 34 px, and a 40 px rect gets 10 px because 6.8 is below the floor.
            Dim sheenHeight = Math.Max(10.0F * dpi, rectPx.Height * 0.17F)
            Dim sheenRectPx As New SKRect(rectPx.Left, rectPx.Top, rectPx.Right, rectPx.Top + sheenHeight)

            Using sheenShader = SKShader.CreateLinearGradient(
                    New SKPoint(sheenRectPx.Left, sheenRectPx.Top),
                    New SKPoint(sheenRectPx.Left, sheenRectPx.Bottom),
                    New SKColor() {
                        New SKColor(255, 255, 255, 74),
                        New SKColor(250, 252, 255, 26),
                        SKColors.Transparent
                    },
                    New Single() {0.0F, 0.3F, 1.0F},
                    SKShaderTileMode.Clamp)

                Using paint As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = sheenShader,
                        .BlendMode = SKBlendMode.Screen
                    }
                    ' The sheen is a square-cornered rect, so it is clipped to the rounded body to
                    ' keep it off the corners. Save and Restore keep that clip from reaching later
                    ' layers.
                    canvas.Save()
                    canvas.ClipRoundRect(New SKRoundRect(rectPx, radiusPx, radiusPx), SKClipOperation.Intersect, True)
                    canvas.DrawRect(sheenRectPx, paint)
                    canvas.Restore()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Adds faint Screen-blended bands along the top, left and right edges, each fading from a
        ''' little white at the edge to transparent at the inset depth.
        ''' </summary>
        Private Shared Sub DrawEdgeFade(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            ' The inset depth is at least 8 DIP and otherwise 12% of the height.
            Dim edgeInsetPx = Math.Max(8.0F * dpi, rectPx.Height * 0.12F)
            ' The whole layer is skipped when two insets would fill the width or height. At dpi 1
            ' a 20 px tall rect draws (16 < 20), but a 16 px tall one does not (16 >= 16).
            If edgeInsetPx * 2.0F >= rectPx.Width OrElse edgeInsetPx * 2.0F >= rectPx.Height Then
                Return
            End If

            ' One clip covers all three bands, so the Restore at the end must stay paired with
            ' this Save.
            canvas.Save()
            canvas.ClipRoundRect(New SKRoundRect(rectPx, radiusPx, radiusPx), SKClipOperation.Intersect, True)

            Using topFadeShader = SKShader.CreateLinearGradient(
                    New SKPoint(rectPx.Left, rectPx.Top),
                    New SKPoint(rectPx.Left, rectPx.Top + edgeInsetPx),
                    New SKColor() {
                        New SKColor(255, 255, 255, 20),
                        SKColors.Transparent
                    },
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)

                Using paint As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = topFadeShader,
                        .BlendMode = SKBlendMode.Screen
                    }
                    canvas.DrawRect(New SKRect(rectPx.Left, rectPx.Top, rectPx.Right, rectPx.Top + edgeInsetPx), paint)
                End Using
            End Using

            Using leftFadeShader = SKShader.CreateLinearGradient(
                    New SKPoint(rectPx.Left, rectPx.Top),
                    New SKPoint(rectPx.Left + edgeInsetPx, rectPx.Top),
                    New SKColor() {
                        New SKColor(255, 255, 255, 10),
                        SKColors.Transparent
                    },
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)

                Using paint As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = leftFadeShader,
                        .BlendMode = SKBlendMode.Screen
                    }
                    canvas.DrawRect(New SKRect(rectPx.Left, rectPx.Top, rectPx.Left + edgeInsetPx, rectPx.Bottom), paint)
                End Using
            End Using

            ' This gradient runs the other way from the left band, so the opaque end stays at the
            ' outer right edge.
            Using rightFadeShader = SKShader.CreateLinearGradient(
                    New SKPoint(rectPx.Right - edgeInsetPx, rectPx.Top),
                    New SKPoint(rectPx.Right, rectPx.Top),
                    New SKColor() {
                        SKColors.Transparent,
                        New SKColor(255, 255, 255, 8)
                    },
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)

                Using paint As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = rightFadeShader,
                        .BlendMode = SKBlendMode.Screen
                    }
                    canvas.DrawRect(New SKRect(rectPx.Right - edgeInsetPx, rectPx.Top, rectPx.Right, rectPx.Bottom), paint)
                End Using
            End Using

            canvas.Restore()
        End Sub

        ''' <summary>
        ''' Brightens the top of the panel and leaves the bottom nearly unchanged, using a SoftLight
        ''' blend over a rect inset by 1 pixel.
        ''' </summary>
        Private Shared Sub DrawInnerWash(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            Dim innerRectPx = InsetRect(rectPx, 1.0F, 1.0F)

            Using washShader = SKShader.CreateLinearGradient(
                    New SKPoint(innerRectPx.Left, innerRectPx.Top),
                    New SKPoint(innerRectPx.Left, innerRectPx.Bottom),
                    New SKColor() {
                        New SKColor(252, 253, 255, 38),
                        New SKColor(239, 244, 252, 18),
                        New SKColor(216, 228, 240, 10)
                    },
                    New Single() {0.0F, 0.5F, 1.0F},
                    SKShaderTileMode.Clamp)

                Using paint As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = washShader,
                        .BlendMode = SKBlendMode.SoftLight
                    }
                    ' Taking 1 px off the radius keeps the corners of the inset shape concentric
                    ' with the body, and Max keeps the radius from going below zero.
                    canvas.DrawRoundRect(innerRectPx, Math.Max(0.0F, radiusPx - 1.0F), Math.Max(0.0F, radiusPx - 1.0F), paint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Builds the woven texture from three line sets: bright 45° diagonals, darker diagonals
        ''' leaning the other way, and sparse vertical threads. All of them are clipped to the
        ''' rounded body.
        ''' </summary>
        Private Shared Sub DrawWovenTexture(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            ' The steps are in pixels with a 6 px floor; at dpi 1.5 the main step is 9 px and the
            ' secondary step is 9 × 1.35 = 12.15 px, so the two sets never fall on the same
            ' positions.
            Dim weaveStepPx As Single = Math.Max(6.0F, 6.0F * dpi)
            Dim secondaryStepPx As Single = weaveStepPx * 1.35F

            canvas.Save()
            ' The diagonal lines run well past the rect, so this clip trims them to the rounded
            ' outline.
            canvas.ClipRoundRect(New SKRoundRect(rectPx, radiusPx, radiusPx), SKClipOperation.Intersect, True)

            Using weaveStrokePaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(0.7F, 0.7F * dpi),
                    .Color = New SKColor(255, 255, 255, 18)
                }
                ' Each line drops Height pixels over Height pixels across, which makes a 45° line.
                ' Starting one Height to the left lets the first lines' lower ends reach the left
                ' edge. For a 100×40 rect at dpi 1, x runs from Left−40 in steps of 6 and gives 24
                ' lines.
                Dim x As Single = rectPx.Left - rectPx.Height
                Do While x < rectPx.Right
                    canvas.DrawLine(x, rectPx.Top, x + rectPx.Height, rectPx.Bottom, weaveStrokePaint)
                    x += weaveStepPx
                Loop
            End Using

            Using shadowWeavePaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(0.5F, 0.5F * dpi),
                    .Color = New SKColor(82, 102, 122, 10)
                }
                ' These lines lean left, so the loop carries on to Right + Height until their
                ' lower ends have crossed the right edge.
                Dim x As Single = rectPx.Left
                Do While x < rectPx.Right + rectPx.Height
                    canvas.DrawLine(x, rectPx.Top, x - rectPx.Height, rectPx.Bottom, shadowWeavePaint)
                    x += secondaryStepPx
                Loop
            End Using

            Using microThreadPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(0.35F, 0.35F * dpi),
                    .Color = New SKColor(255, 255, 255, 5)
                }
                ' Vertical threads start 2 DIP in from the left and repeat every 10 DIP, with a
                ' 10-pixel floor on the spacing.
                Dim x As Single = rectPx.Left + 2.0F * dpi
                Do While x < rectPx.Right
                    canvas.DrawLine(x, rectPx.Top, x, rectPx.Bottom, microThreadPaint)
                    x += Math.Max(10.0F, 10.0F * dpi)
                Loop
            End Using

            canvas.Restore()
        End Sub

        ''' <summary>
        ''' Adds a soft radial highlight above the middle of the panel with a Screen blend.
        ''' </summary>
        Private Shared Sub DrawCenterGlow(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            ' For a 300×100 rect the centre lies at the horizontal middle, 34 px below the top,
            ' and the radius is 0.72 × 300 = 216 px, so the fade reaches past the nearer edges.
            Dim glowCenterPx As New SKPoint(rectPx.MidX, rectPx.Top + rectPx.Height * 0.34F)
            Dim glowRadiusPx = Math.Max(rectPx.Width, rectPx.Height) * 0.72F

            Using glowShader = SKShader.CreateRadialGradient(
                    glowCenterPx,
                    glowRadiusPx,
                    New SKColor() {
                        New SKColor(255, 255, 255, 14),
                        New SKColor(245, 250, 255, 5),
                        SKColors.Transparent
                    },
                    New Single() {0.0F, 0.4F, 1.0F},
                    SKShaderTileMode.Clamp)

                Using paint As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .BlendMode = SKBlendMode.Screen,
                        .Shader = glowShader
                    }
                    ' Filling the rounded rect itself bounds the glow to the panel shape, so no
                    ' clip is needed.
                    canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, paint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Darkens the lowest 28% of the panel with a Multiply blend. On a 100 px tall rect the
        ''' band starts 72 px down, and its transparent first stop keeps the band's top edge from
        ''' showing.
        ''' </summary>
        Private Shared Sub DrawBottomAnchor(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            Dim anchorRectPx As New SKRect(rectPx.Left, rectPx.Top + rectPx.Height * 0.72F, rectPx.Right, rectPx.Bottom)

            Using bottomShader = SKShader.CreateLinearGradient(
                    New SKPoint(anchorRectPx.Left, anchorRectPx.Top),
                    New SKPoint(anchorRectPx.Left, anchorRectPx.Bottom),
                    New SKColor() {
                        SKColors.Transparent,
                        New SKColor(142, 160, 180, 10),
                        New SKColor(112, 130, 150, 16)
                    },
                    New Single() {0.0F, 0.6F, 1.0F},
                    SKShaderTileMode.Clamp)

                Using paint As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = bottomShader,
                        .BlendMode = SKBlendMode.Multiply
                    }
                    canvas.Save()
                    canvas.ClipRoundRect(New SKRoundRect(rectPx, radiusPx, radiusPx), SKClipOperation.Intersect, True)
                    canvas.DrawRect(anchorRectPx, paint)
                    canvas.Restore()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws up to three nested outlines: a grey outer stroke, a white stroke 1 px inside it,
        ''' and a gradient stroke 2 px inside. Each inner radius is reduced by its inset so the
        ''' corners stay concentric.
        ''' </summary>
        Private Shared Sub DrawBorders(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            Using outerBorderPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                    .Color = New SKColor(148, 165, 184, 128)
                }
                ' The stroke is centred on the rect outline, so about half of its width falls
                ' outside rectPx.
                canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, outerBorderPaint)
            End Using

            Dim innerBorderRectPx = InsetRect(rectPx, 1.0F, 1.0F)
            Using innerBorderPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                    .Color = New SKColor(255, 255, 255, 68)
                }
                canvas.DrawRoundRect(innerBorderRectPx, Math.Max(0.0F, radiusPx - 1.0F), Math.Max(0.0F, radiusPx - 1.0F), innerBorderPaint)
            End Using

            Dim finePreciseRectPx = InsetRect(rectPx, 2.0F, 2.0F)
            ' The innermost outline is drawn only if the twice-inset rect still has more than 2
            ' pixels each way. A 5×5 rect becomes 1×1 and stops here.
            If Not (finePreciseRectPx.Width > 2.0F AndAlso finePreciseRectPx.Height > 2.0F) Then
                Return
            End If

            ' The stroke fades to transparent at the bottom, so this line shows mostly along the
            ' top and the upper sides.
            Using finePreciseShader = SKShader.CreateLinearGradient(
                    New SKPoint(finePreciseRectPx.Left, finePreciseRectPx.Top),
                    New SKPoint(finePreciseRectPx.Left, finePreciseRectPx.Bottom),
                    New SKColor() {
                        New SKColor(255, 255, 255, 18),
                        New SKColor(210, 225, 240, 10),
                        SKColors.Transparent
                    },
                    New Single() {0.0F, 0.42F, 1.0F},
                    SKShaderTileMode.Clamp)

                Using finePreciseBorderPaint As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, 0.8F * dpi),
                        .Shader = finePreciseShader
                    }
                    canvas.DrawRoundRect(finePreciseRectPx, Math.Max(0.0F, radiusPx - 2.0F), Math.Max(0.0F, radiusPx - 2.0F), finePreciseBorderPaint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws the last highlight: a bright band just under the top edge, painted with normal
        ''' blending so it sits over the borders.
        ''' </summary>
        Private Shared Sub DrawTopHairlineLift(canvas As SKCanvas, rectPx As SKRect, radiusPx As Single, dpi As Single)
            ' At dpi 1 the band runs from Top+1 to Top+2, a single pixel. At dpi 2 it runs to
            ' Top+4, three pixels.
            Dim upperLiftHeightPx = Math.Max(2.0F, 2.0F * dpi)
            Dim topHairlineRectPx As New SKRect(rectPx.Left + 1.0F, rectPx.Top + 1.0F, rectPx.Right - 1.0F, rectPx.Top + upperLiftHeightPx)

            Using topHairlineShader = SKShader.CreateLinearGradient(
                    New SKPoint(topHairlineRectPx.Left, topHairlineRectPx.Top),
                    New SKPoint(topHairlineRectPx.Left, topHairlineRectPx.Bottom),
                    New SKColor() {
                        New SKColor(255, 255, 255, 84),
                        New SKColor(255, 255, 255, 16)
                    },
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)

                Using paint As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = topHairlineShader
                    }
                    canvas.Save()
                    ' The band is inset 1 px at each side but still has square ends, so it is
                    ' clipped to the rounded body to stay inside the top corners.
                    canvas.ClipRoundRect(New SKRoundRect(rectPx, radiusPx, radiusPx), SKClipOperation.Intersect, True)
                    canvas.DrawRect(topHairlineRectPx, paint)
                    canvas.Restore()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Moves each side inward by the given amounts and does no clamping. An inset larger than
        ''' half the size gives a rect whose Left is greater than its Right; only the innermost
        ''' border checks the size before using the result.
        ''' </summary>
        Private Shared Function InsetRect(r As SKRect, dx As Single, dy As Single) As SKRect
            Return New SKRect(r.Left + dx, r.Top + dy, r.Right - dx, r.Bottom - dy)
        End Function

        ''' <summary>
        ''' Sets only the flag, because no unmanaged objects are held across calls; calling it again
        ''' has no further effect.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True
        End Sub
    End Class
End Namespace
