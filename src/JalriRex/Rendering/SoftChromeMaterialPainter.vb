' Paints a soft, glossy rounded-rectangle material in SkiaSharp from a color spec, plus a separate
' highlight-and-shadow effect pass for bar shapes. DrawSoftChromeMaterial builds one rounded path
' and layers onto it, in order: a vertical base gradient, an optional radial glow, a wash, a top
' sheen, a thin top highlight, a multiplied bottom shade and two faint border strokes.
' MorphSoftChromeSpecByState derives hover, pressed and focused variants of a spec, for the caller
' to pass into the draw method. Both draw methods do nothing after Dispose, when the canvas is
' Nothing, or when the rectangle is 1 pixel or less in either dimension.
Imports JalriRex.General
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Задача класса простая, чтобы SoftChrome оставался единым семейством материалов, а не отдельной рисовалкой.
    ''' </summary>
    Friend NotInheritable Class SoftChromeMaterialPainter
        Implements IDisposable

        ''' <summary>
        ''' Set by Dispose and checked at the start of both draw methods, which then return without
        ''' drawing. No other resources are held.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Input colors for DrawSoftChromeMaterial. Each color's own alpha acts as an intensity
        ''' that the painter scales down by a per-layer factor, and alpha 0 skips the optional
        ''' layers. FillTop and FillBottom also tint the glow and sheen blends.
        ''' </summary>
        Friend Structure SoftChromeMaterialSpec
            Public FillTop As SKColor
            Public FillBottom As SKColor
            Public BorderOuter As SKColor
            Public BorderInner As SKColor
            Public InnerHighlight As SKColor
            Public InnerShade As SKColor
            Public MaterialWash As SKColor
            Public BodyGlow As SKColor
            Public TopSheen As SKColor
        End Structure

        ''' <summary>
        ''' Parameters for DrawSoftChromeBarFx. Fields ending in Dip are multiplied by dpi to get
        ''' pixels, and the Byte fields replace the alpha channels of TopLift, Sheen and ShadowBase.
        ''' </summary>
        Friend Structure SoftChromeBarFxSpec
            Public TopLift As SKColor
            Public Sheen As SKColor
            Public [Base] As SKColor
            Public BottomShade As SKColor
            Public InnerHighlightBase As SKColor
            Public InnerShadowBase As SKColor
            Public ShadowBase As SKColor
            Public BulgeAlpha As Byte
            Public SpecularAlpha As Byte
            Public ShadowAlpha As Byte
            Public SpecularBandHDip As Single
            Public SpecularTopPadDip As Single
            Public ShadowDyDip As Single
            Public ShadowSigmaDip As Single
            Public ShadowCasterHDip As Single
        End Structure

        ''' <summary>
        ''' Only sets the flag, so repeated calls are no-ops.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True
        End Sub

        Friend Sub DrawSoftChromeMaterial(
            canvas As SKCanvas,
            baseRect As SKRect,
            radius As Single,
            dpi As Single,
            spec As SoftChromeMaterialSpec)

            ' A width or height of 1 px or less means nothing is drawn.
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Exit Sub

            ' Radius and dpi are normalized through PixelSnap first, because dpi later scales
            ' stroke widths and the minimum sheen height.
            radius = PixelSnap.SafeRadius(radius)
            dpi = PixelSnap.SafeDpi(dpi)

            ' The path is built once and reused for every layer except the sheen rectangle and the
            ' two strokes, so those layers share the same rounded outline.
            Using path As New SKPath()
                path.AddRoundRect(baseRect, radius, radius)

                ' The stored fill colors are not used as-is. The top stop is FillTop mixed toward
                ' FillBottom by 0.18, the middle stop is mixed by 0.48, and the bottom is
                ' FillBottom mixed toward black by 0.04.
                Dim fillTopSoft As SKColor = ColorMath.MixLinear(spec.FillTop, spec.FillBottom, 0.18F)
                Dim fillMidSoft As SKColor = ColorMath.MixLinear(spec.FillTop, spec.FillBottom, 0.48F)
                Dim fillBottomSoft As SKColor = ColorMath.MixLinear(spec.FillBottom, SKColors.Black, 0.04F)

                ' База material fill
                Using fillShader As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(baseRect.Left, baseRect.Top),
                        New SKPoint(baseRect.Left, baseRect.Bottom),
                        New SKColor() {fillTopSoft, fillMidSoft, fillBottomSoft},
                        New Single() {0.0F, 0.55F, 1.0F},
                        SKShaderTileMode.Clamp)

                    Using fillPaint As New SKPaint With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = fillShader
                    }
                        canvas.DrawPath(path, fillPaint)
                    End Using
                End Using

                ' Мягкое локальное свечение
                If spec.BodyGlow.Alpha <> 0 Then
                    ' The glow centers horizontally at 58% of the height, with a radius of 0.9
                    ' times the larger side. On a 200x40 rect that gives a 180 px radius fading to
                    ' transparent, and the path bounds what is painted.
                    Dim glowCx As Single = baseRect.MidX
                    Dim glowCy As Single = baseRect.Top + baseRect.Height * 0.58F
                    Dim glowR As Single = Math.Max(baseRect.Width, baseRect.Height) * 0.9F

                    ' The glow color blends BodyGlow toward FillTop by 0.60 and takes 32% of
                    ' BodyGlow's alpha. Alpha 200 gives 64, and the Min/Max pair keeps every such
                    ' CByte conversion in range.
                    Dim glowColor As SKColor = ColorMath.WithAlpha(
                        ColorMath.MixLinear(spec.BodyGlow, spec.FillTop, 0.60F),
                        CByte(Math.Max(0, Math.Min(255, CInt(spec.BodyGlow.Alpha * 0.32F)))))

                    Using glowShader As SKShader = SKShader.CreateRadialGradient(
                            New SKPoint(glowCx, glowCy),
                            glowR,
                            New SKColor() {glowColor, SKColors.Transparent},
                            New Single() {0.0F, 1.0F},
                            SKShaderTileMode.Clamp)

                        Using glowPaint As New SKPaint With {
                            .IsAntialias = True,
                            .IsDither = True,
                            .Shader = glowShader
                        }
                            canvas.DrawPath(path, glowPaint)
                        End Using
                    End Using
                End If

                ' Общий material wash
                If spec.MaterialWash.Alpha <> 0 Then
                    ' The wash fades from 10% of MaterialWash's alpha at the top, to 6% at
                    ' mid-height, to transparent at the bottom. Alpha 200 gives stops of 20 and
                    ' 12.
                    Using washShader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(baseRect.Left, baseRect.Top),
                            New SKPoint(baseRect.Left, baseRect.Bottom),
                            New SKColor() {
                                ColorMath.WithAlpha(spec.MaterialWash, CByte(Math.Max(0, Math.Min(255, CInt(spec.MaterialWash.Alpha * 0.10F))))),
                                ColorMath.WithAlpha(spec.MaterialWash, CByte(Math.Max(0, Math.Min(255, CInt(spec.MaterialWash.Alpha * 0.06F))))),
                                SKColors.Transparent
                            },
                            New Single() {0.0F, 0.5F, 1.0F},
                            SKShaderTileMode.Clamp)

                        Using washPaint As New SKPaint With {
                            .IsAntialias = True,
                            .IsDither = True,
                            .Shader = washShader
                        }
                            canvas.DrawPath(path, washPaint)
                        End Using
                    End Using
                End If

                ' Верхний мягкий sheen
                If spec.TopSheen.Alpha <> 0 Then
                    ' The sheen is 20% of the height, but at least 2 times dpi. At dpi 1.5 and
                    ' height 40 that is max(3, 8) = 8. It is painted with DrawRect over the top
                    ' band, not through the rounded path.
                    Dim sheenH As Single = Math.Max(2.0F * dpi, baseRect.Height * 0.20F)
                    Dim sheenRect As New SKRect(baseRect.Left, baseRect.Top, baseRect.Right, baseRect.Top + sheenH)

                    Dim topSheenColor As SKColor = ColorMath.WithAlpha(
                        ColorMath.MixLinear(spec.TopSheen, spec.FillTop, 0.68F),
                        CByte(Math.Max(0, Math.Min(255, CInt(spec.TopSheen.Alpha * 0.12F)))))

                    Using sheenShader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(sheenRect.Left, sheenRect.Top),
                            New SKPoint(sheenRect.Left, sheenRect.Bottom),
                            New SKColor() {topSheenColor, SKColors.Transparent},
                            New Single() {0.0F, 1.0F},
                            SKShaderTileMode.Clamp)

                        Using sheenPaint As New SKPaint With {
                            .IsAntialias = True,
                            .IsDither = True,
                            .Shader = sheenShader
                        }
                            canvas.DrawRect(sheenRect, sheenPaint)
                        End Using
                    End Using
                End If

                ' Очень тонкий top inner highlight
                If spec.InnerHighlight.Alpha <> 0 Then
                    ' The highlight gradient ends at 10% of the height. Clamp mode keeps the rest
                    ' of the path transparent for this layer.
                    Dim hiH As Single = baseRect.Height * 0.10F

                    Using hiShader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(baseRect.Left, baseRect.Top),
                            New SKPoint(baseRect.Left, baseRect.Top + hiH),
                            New SKColor() {
                                ColorMath.WithAlpha(spec.InnerHighlight, CByte(Math.Max(0, Math.Min(255, CInt(spec.InnerHighlight.Alpha * 0.10F))))),
                                SKColors.Transparent
                            },
                            New Single() {0.0F, 1.0F},
                            SKShaderTileMode.Clamp)

                        Using hiPaint As New SKPaint With {
                            .IsAntialias = True,
                            .IsDither = True,
                            .Shader = hiShader
                        }
                            canvas.DrawPath(path, hiPaint)
                        End Using
                    End Using
                End If

                ' Низовая тонировка / инерция
                If spec.InnerShade.Alpha <> 0 Then
                    ' The shade is transparent down to 60% of the height, then rises to 44% of
                    ' InnerShade's alpha at 85% and 72% at the bottom edge.
                    Using shadeShader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(baseRect.Left, baseRect.Top),
                            New SKPoint(baseRect.Left, baseRect.Bottom),
                            New SKColor() {
                                SKColors.Transparent,
                                ColorMath.WithAlpha(spec.InnerShade, CByte(Math.Max(0, Math.Min(255, CInt(spec.InnerShade.Alpha * 0.44F))))),
                                ColorMath.WithAlpha(spec.InnerShade, CByte(Math.Max(0, Math.Min(255, CInt(spec.InnerShade.Alpha * 0.72F)))))
                            },
                            New Single() {0.60F, 0.85F, 1.0F},
                            SKShaderTileMode.Clamp)

                        ' Multiply blending darkens the layers already drawn, instead of laying a
                        ' flat tint over them.
                        Using shadePaint As New SKPaint With {
                            .IsAntialias = True,
                            .IsDither = True,
                            .BlendMode = SKBlendMode.Multiply,
                            .Shader = shadeShader
                        }
                            canvas.DrawPath(path, shadePaint)
                        End Using
                    End Using
                End If

                ' The border strokes use 18% and 8% of their spec alphas, so a BorderOuter alpha
                ' of 200 becomes 36.
                Dim strokeOuter As SKColor = ColorMath.WithAlpha(
                    spec.BorderOuter,
                    CByte(Math.Max(0, Math.Min(255, CInt(spec.BorderOuter.Alpha * 0.18F)))))

                Dim strokeInner As SKColor = ColorMath.WithAlpha(
                    spec.BorderInner,
                    CByte(Math.Max(0, Math.Min(255, CInt(spec.BorderInner.Alpha * 0.08F)))))

                ' Skia centers the stroke on the rectangle edge, so half of its width falls
                ' outside baseRect.
                Using outerPen As New SKPaint With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, dpi),
                    .Color = strokeOuter
                }
                    canvas.DrawRoundRect(baseRect, radius, radius, outerPen)
                End Using

                ' The inner ring is inset by max(1, dpi) and gets its corner radius from
                ' CornerRadii for that inset. It is skipped when the inset rectangle is 2 px or
                ' smaller in either dimension.
                Dim inset As Single = Math.Max(1.0F, dpi)
                Dim ri As SKRect = PixelSnap.InsetAll(baseRect, inset)
                If ri.Width > 2.0F AndAlso ri.Height > 2.0F Then
                    Dim rInner As Single = CornerRadii.ResolveInsetRadiusPx(radius, inset)

                    Using innerPen As New SKPaint With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(0.8F, dpi * 0.8F),
                        .Color = strokeInner
                    }
                        canvas.DrawRoundRect(ri, rInner, rInner, innerPen)
                    End Using
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Works on a copy because the structure is passed and assigned by value, so the caller's
        ''' spec is unchanged. Hover lightens the fills and strengthens glow and sheen while
        ''' softening the shade. Pressed darkens the fills and reverses those alpha changes. Focused
        ''' lightens only the top and raises the glow slightly. Any other state returns the spec as
        ''' given.
        ''' </summary>
        Friend Shared Function MorphSoftChromeSpecByState(baseSpec As SoftChromeMaterialSpec, [state] As InteractionState) As SoftChromeMaterialSpec
            Dim r As SoftChromeMaterialSpec = baseSpec

            Select Case state
                Case InteractionState.Hover
                    r.FillTop = ColorMath.MixLinear(r.FillTop, SKColors.White, 0.06F)
                    r.FillBottom = ColorMath.MixLinear(r.FillBottom, SKColors.White, 0.04F)
                    ' Scaled alphas are clamped before CByte, so a glow alpha of 240 times 1.25
                    ' (300) is stored as 255.
                    r.BodyGlow = ColorMath.WithAlpha(r.BodyGlow, CByte(Math.Max(0, Math.Min(255, CInt(r.BodyGlow.Alpha * 1.25F)))))
                    r.TopSheen = ColorMath.WithAlpha(r.TopSheen, CByte(Math.Max(0, Math.Min(255, CInt(r.TopSheen.Alpha * 1.15F)))))
                    r.InnerShade = ColorMath.WithAlpha(r.InnerShade, CByte(Math.Max(0, Math.Min(255, CInt(r.InnerShade.Alpha * 0.75F)))))

                Case InteractionState.Pressed
                    r.FillTop = ColorMath.MixLinear(r.FillTop, SKColors.Black, 0.08F)
                    r.FillBottom = ColorMath.MixLinear(r.FillBottom, SKColors.Black, 0.12F)
                    r.BodyGlow = ColorMath.WithAlpha(r.BodyGlow, CByte(Math.Max(0, Math.Min(255, CInt(r.BodyGlow.Alpha * 0.6F)))))
                    r.TopSheen = ColorMath.WithAlpha(r.TopSheen, CByte(Math.Max(0, Math.Min(255, CInt(r.TopSheen.Alpha * 0.5F)))))
                    r.InnerShade = ColorMath.WithAlpha(r.InnerShade, CByte(Math.Max(0, Math.Min(255, CInt(r.InnerShade.Alpha * 1.4F)))))

                Case InteractionState.Focused
                    r.FillTop = ColorMath.MixLinear(r.FillTop, SKColors.White, 0.03F)
                    r.BodyGlow = ColorMath.WithAlpha(r.BodyGlow, CByte(Math.Max(0, Math.Min(255, CInt(r.BodyGlow.Alpha * 1.1F)))))
            End Select

            Return r
        End Function

        ''' <summary>
        ''' Draws two top highlight bands inside a clip, then a blurred shadow near the bottom edge
        ''' and two faint outline strokes.
        ''' </summary>
        Friend Sub DrawSoftChromeBarFx(
            canvas As SKCanvas,
            r As SKRect,
            radiusPx As Single,
            dpi As Single,
            spec As SoftChromeBarFxSpec)

            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)

            ' Only the two top bands are drawn inside the lambda given to WithClipRoundRect with r
            ' and radiusPx. The shadow and the strokes that follow are drawn outside that call.
            SurfacePrimitivesPainter.WithClipRoundRect(
                canvas,
                r,
                radiusPx,
                Sub()

                    ' The band height is SpecularBandHDip times dpi, with a minimum of 1 px. Its
                    ' gradient runs from BulgeAlpha, to a third of it at 55%, to transparent, so a
                    ' BulgeAlpha of 60 gives a middle stop of 20.
                    Dim bandH As Single = Math.Max(1.0F, spec.SpecularBandHDip * dpi)
                    Dim topRect As New SKRect(r.Left, r.Top, r.Right, r.Top + bandH)

                    Using topShader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(topRect.Left, topRect.Top),
                            New SKPoint(topRect.Left, topRect.Bottom),
                            New SKColor() {
                                ColorMath.WithAlpha(spec.TopLift, spec.BulgeAlpha),
                                ColorMath.WithAlpha(spec.TopLift, CByte(Math.Max(0, spec.BulgeAlpha \ 3))),
                                SKColors.Transparent
                            },
                            New Single() {0.0F, 0.55F, 1.0F},
                            SKShaderTileMode.Clamp)

                        Using topPaint As New SKPaint With {
                            .IsAntialias = True,
                            .IsDither = True,
                            .Shader = topShader
                        }
                            canvas.DrawRect(topRect, topPaint)
                        End Using
                    End Using

                    ' The specular strip starts topPad below the top and is inset 1 px on each
                    ' side. Its height is 65% of the band height, with a minimum of 1 px. Its
                    ' alpha falls from SpecularAlpha to a quarter of it by 35% of the strip, so 80
                    ' drops to 20.
                    Dim topPad As Single = Math.Max(0.0F, spec.SpecularTopPadDip * dpi)
                    Dim topStroke As New SKRect(r.Left + 1.0F, r.Top + topPad, r.Right - 1.0F, r.Top + topPad + Math.Max(1.0F, bandH * 0.65F))

                    Using topStrokeShader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(topStroke.Left, topStroke.Top),
                            New SKPoint(topStroke.Left, topStroke.Bottom),
                            New SKColor() {
                                ColorMath.WithAlpha(spec.Sheen, spec.SpecularAlpha),
                                ColorMath.WithAlpha(spec.Sheen, CByte(Math.Max(0, spec.SpecularAlpha \ 4))),
                                SKColors.Transparent
                            },
                            New Single() {0.0F, 0.35F, 1.0F},
                            SKShaderTileMode.Clamp)

                        Using topStrokePaint As New SKPaint With {
                            .IsAntialias = True,
                            .IsDither = True,
                            .Shader = topStrokeShader
                        }
                            canvas.DrawRect(topStroke, topStrokePaint)
                        End Using
                    End Using
                End Sub)

            ' The shadow caster is a strip ShadowCasterHDip times dpi tall (at least 1 px),
            ' sitting 1 px inside the bottom and side edges. It is then moved down by ShadowDyDip
            ' times dpi, which is floored at 0.
            Dim casterH As Single = Math.Max(1.0F, spec.ShadowCasterHDip * dpi)

            Dim casterRect As New SKRect(
                r.Left + 1.0F,
                r.Bottom - casterH - 1.0F,
                r.Right - 1.0F,
                r.Bottom - 1.0F)

            Dim shadowDy As Single = Math.Max(0.0F, spec.ShadowDyDip * dpi)

            Dim casterMoved As New SKRect(
                casterRect.Left,
                casterRect.Top + shadowDy,
                casterRect.Right,
                casterRect.Bottom + shadowDy)

            ' Sigma is floored at 0.01 so the blur filter always receives a positive value, even
            ' when ShadowSigmaDip is 0.
            Dim sigma As Single = Math.Max(0.01F, spec.ShadowSigmaDip * dpi)

            Using blurFilter As SKImageFilter = SKImageFilter.CreateBlur(sigma, sigma)
            Using shadowPaint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = ColorMath.WithAlpha(spec.ShadowBase, spec.ShadowAlpha),
                .ImageFilter = blurFilter
            }
                ' The corner radius is radiusPx minus 1, floored at 0, which is the same 1 px the
                ' caster is inset by.
                canvas.DrawRoundRect(casterMoved, Math.Max(0.0F, radiusPx - 1.0F), Math.Max(0.0F, radiusPx - 1.0F), shadowPaint)
            End Using
            End Using

            ' The inner highlight ring uses InnerHighlightBase with a fixed alpha argument of 18.
            ' It is inset by max(1, dpi), takes its radius from CornerRadii, and is skipped when
            ' the inset rectangle is 2 px or less.
            Using innerStroke As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi * 0.9F),
                .Color = ColorMath.WithAlpha(spec.InnerHighlightBase, 18.0F)
            }
                Dim ri As SKRect = PixelSnap.InsetAll(r, Math.Max(1.0F, dpi))
                If ri.Width > 2.0F AndAlso ri.Height > 2.0F Then
                    canvas.DrawRoundRect(ri, CornerRadii.ResolveInsetRadiusPx(radiusPx, Math.Max(1.0F, dpi)), CornerRadii.ResolveInsetRadiusPx(radiusPx, Math.Max(1.0F, dpi)), innerStroke)
                End If
            End Using

            ' The final stroke traces r itself in InnerShadowBase with a fixed alpha argument of
            ' 22, on top of everything drawn before it.
            Using dk As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = ColorMath.WithAlpha(spec.InnerShadowBase, 22.0F)
            }
                canvas.DrawRoundRect(r, radiusPx, radiusPx, dk)
            End Using
        End Sub

    End Class
End Namespace
