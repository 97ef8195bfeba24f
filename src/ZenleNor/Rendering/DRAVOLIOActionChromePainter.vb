' Paints layered chrome for action controls and bars with SkiaSharp, reusing one path and three
' paints that each step resets before drawing. DrawActionChrome first asks the surface-material
' gateway to draw the body and falls back to a vertical gradient if it declines. It then stacks
' glow, wash, sheen, highlight and multiply-shade layers, each skipped when its spec colour has
' zero alpha, and ends with two border strokes. MorphActionChromeSpecByState builds a per-state
' spec for DrawActionChrome. DrawBarChromeFx draws clipped top highlights, a blurred bottom shadow
' and two edge strokes, and both draw methods return without drawing once disposed.
Imports SkiaSharp

Namespace ZenleNor.Rendering
Friend NotInheritable Class DRAVOLIOActionChromePainter
    Implements IDisposable

    ''' <summary>
    ''' Colour inputs for DrawActionChrome: the fill pair feeds the fallback body and is blended
    ''' into glow and sheen, and each other colour drives one layer whose alpha both gates the layer
    ''' (zero skips it) and is scaled down before drawing.
    ''' </summary>
    Friend Structure DRAVOLIOActionChromeSpec
        Friend FillTop As SKColor
        Friend FillBottom As SKColor
        Friend BorderOuter As SKColor
        Friend BorderInner As SKColor
        Friend InnerHighlight As SKColor
        Friend InnerShade As SKColor
        Friend MaterialWash As SKColor
        Friend BodyGlow As SKColor
        Friend TopSheen As SKColor
    End Structure

    ''' <summary>
    ''' Inputs for DrawBarChromeFx: the Dip fields are multiplied by the dpi factor to get pixels,
    ''' while the Byte alphas are applied to their colours as given.
    ''' </summary>
    Friend Structure DRAVOLIOBarChromeFxSpec
        Friend TopLift As SKColor
        Friend Sheen As SKColor
        Friend Base As SKColor
        Friend BottomShade As SKColor
        Friend InnerHighlightBase As SKColor
        Friend InnerShadowBase As SKColor
        Friend ShadowBase As SKColor
        Friend BulgeAlpha As Byte
        Friend SpecularAlpha As Byte
        Friend ShadowAlpha As Byte
        Friend SpecularBandHDip As Single
        Friend SpecularTopPadDip As Single
        Friend ShadowDyDip As Single
        Friend ShadowSigmaDip As Single
        Friend ShadowCasterHDip As Single
    End Structure

    ''' <summary>
    ''' Set once by Dispose; both draw methods check it and return without drawing.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Rebuilt with Reset and AddRoundRect on each DrawActionChrome call, so the layers that use
    ''' DrawPath share one outline; overlapping calls on one instance would corrupt it.
    ''' </summary>
    Private ReadOnly _roundRectPath As New SKPath()
    Private ReadOnly _fillPaint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Fill
    }
    Private ReadOnly _strokePaint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeJoin = SKStrokeJoin.Round,
        .StrokeCap = SKStrokeCap.Round
    }
    Private ReadOnly _effectPaint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Fill
    }

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Setting the flag before releasing resources makes a second Dispose return at once
        ' instead of disposing the path and paints twice.
        If _disposed Then Return
        _disposed = True
        SafeDispose(_roundRectPath)
        SafeDispose(_fillPaint)
        SafeDispose(_strokePaint)
        SafeDispose(_effectPaint)
    End Sub

    Friend Sub DrawActionChrome(canvas As SKCanvas,
                                ctx As ZenleNor.Theming.JalriRexContext,
                                baseRect As SKRect,
                                radius As Single,
                                dpi As Single,
                                spec As DRAVOLIOActionChromeSpec)
        If _disposed OrElse canvas Is Nothing Then
            Return
        End If
        ' Rects of one pixel or less in either dimension are skipped before any path or shader is
        ' built.
        If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then
            Return
        End If

        radius = General.PixelSnap.SafeRadius(radius)
        dpi = General.PixelSnap.SafeDpi(dpi)

        ' Reset clears the previous call's outline; without it AddRoundRect would append a second
        ' contour to the path.
        _roundRectPath.Reset()
        _roundRectPath.AddRoundRect(baseRect, radius, radius)

        ' The gradient body is only a fallback: it is drawn when the gateway returns False, and
        ' the overlay layers below are drawn in both cases.
        If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawActionChromeMaterialBody(
                canvas,
                ctx,
                baseRect,
                "auto",
                dpi,
                radius,
                1.0F,
                3,
                DRAVOLIOSurfaceFrameStrength.Level3) Then
            ' The gradient starts at a mix of the two fill colours rather than at FillTop itself,
            ' and the bottom stop takes FillBottom with a small share of black mixed in.
            Dim bodyMid = ZenleNor.Values.ColorMath.MixLinear(spec.FillTop, spec.FillBottom, 0.18F)
            Dim bodyLower = ZenleNor.Values.ColorMath.MixLinear(spec.FillTop, spec.FillBottom, 0.48F)
            Dim bodyBottom = ZenleNor.Values.ColorMath.MixLinear(spec.FillBottom, SKColors.Black, 0.04F)

            ' Gradient stops sit at 0, 0.55 and 1 of the height, so the middle colour lands a
            ' little below centre.
            Using bodyShader = SKShader.CreateLinearGradient(
                        New SKPoint(baseRect.Left, baseRect.Top),
                        New SKPoint(baseRect.Left, baseRect.Bottom),
                        New SKColor() {bodyMid, bodyLower, bodyBottom},
                        New Single() {0.0F, 0.55F, 1.0F},
                        SKShaderTileMode.Clamp)
                PrepareFillPaint()
                _fillPaint.Shader = bodyShader
                canvas.DrawPath(_roundRectPath, _fillPaint)
                ' The shader is released at End Using, so clearing it here stops the shared paint
                ' from holding a disposed shader.
                _fillPaint.Shader = Nothing
            End Using
        End If

        If spec.BodyGlow.Alpha <> 0 Then
            Dim glowCx As Single = baseRect.MidX
            ' The glow centre sits at 58% of the height; its radius is 0.9 of the longer side, so
            ' on a 120x40 rect it reaches 108 px and covers the whole path.
            Dim glowCy As Single = baseRect.Top + baseRect.Height * 0.58F
            Dim glowRadius As Single = Math.Max(baseRect.Width, baseRect.Height) * 0.9F
            ' The glow alpha is scaled to 32% and clamped to 0..255, so a BodyGlow alpha of 200
            ' gives 64 at the centre, fading to transparent at the radius.
            Dim bodyGlowOuter = ZenleNor.Values.ColorMath.WithAlpha(ZenleNor.Values.ColorMath.MixLinear(spec.BodyGlow, spec.FillTop, 0.6F), CByte(Math.Max(0, Math.Min(255, spec.BodyGlow.Alpha * 0.32F))))
            Using glowShader = SKShader.CreateRadialGradient(
                        New SKPoint(glowCx, glowCy),
                        glowRadius,
                        New SKColor() {bodyGlowOuter, SKColors.Transparent},
                        New Single() {0.0F, 1.0F},
                        SKShaderTileMode.Clamp)
                PrepareFillPaint()
                _fillPaint.Shader = glowShader
                canvas.DrawPath(_roundRectPath, _fillPaint)
                _fillPaint.Shader = Nothing
            End Using
        End If

        ' The wash fades from 10% of the colour's alpha at the top to 6% at mid-height and to
        ' transparent at the bottom; an alpha of 250 gives 25 then 15.
        If spec.MaterialWash.Alpha <> 0 Then
            Using washShader = SKShader.CreateLinearGradient(
                        New SKPoint(baseRect.Left, baseRect.Top),
                        New SKPoint(baseRect.Left, baseRect.Bottom),
                        New SKColor() {
                            ZenleNor.Values.ColorMath.WithAlpha(spec.MaterialWash, CByte(Math.Max(0, Math.Min(255, spec.MaterialWash.Alpha * 0.1F)))),
                            ZenleNor.Values.ColorMath.WithAlpha(spec.MaterialWash, CByte(Math.Max(0, Math.Min(255, spec.MaterialWash.Alpha * 0.06F)))),
                            SKColors.Transparent
                        },
                        New Single() {0.0F, 0.5F, 1.0F},
                        SKShaderTileMode.Clamp)
                PrepareFillPaint()
                _fillPaint.Shader = washShader
                canvas.DrawPath(_roundRectPath, _fillPaint)
                _fillPaint.Shader = Nothing
            End Using
        End If

        If spec.TopSheen.Alpha <> 0 Then
            ' The sheen band is the larger of 2 px times dpi and 20% of the height, so at dpi 1.5
            ' a 40 px rect gets max(3, 8) = 8 px.
            Dim sheenBottom As Single = Math.Max(2.0F * dpi, baseRect.Height * 0.2F)
            Dim sheenRect = New SKRect(baseRect.Left, baseRect.Top, baseRect.Right, baseRect.Top + sheenBottom)
            Dim sheenInnerColor = ZenleNor.Values.ColorMath.WithAlpha(ZenleNor.Values.ColorMath.MixLinear(spec.TopSheen, spec.FillTop, 0.68F), CByte(Math.Max(0, Math.Min(255, spec.TopSheen.Alpha * 0.12F))))
            Using sheenShader = SKShader.CreateLinearGradient(
                        New SKPoint(sheenRect.Left, sheenRect.Top),
                        New SKPoint(sheenRect.Left, sheenRect.Bottom),
                        New SKColor() {sheenInnerColor, SKColors.Transparent},
                        New Single() {0.0F, 1.0F},
                        SKShaderTileMode.Clamp)
                PrepareFillPaint()
                _fillPaint.Shader = sheenShader
                ' DrawRect, not the rounded path, is used here, so the band's corners are not cut
                ' to the radius.
                canvas.DrawRect(sheenRect, _fillPaint)
                _fillPaint.Shader = Nothing
            End Using
        End If
        If spec.InnerHighlight.Alpha <> 0 Then
            ' The highlight covers the top 10% of the height; Clamp mode keeps the transparent end
            ' colour below it, so the rest of the path stays untouched.
            Dim innerHighlightBottom As Single = baseRect.Height * 0.1F
            Using innerHighlightShader = SKShader.CreateLinearGradient(
                        New SKPoint(baseRect.Left, baseRect.Top),
                        New SKPoint(baseRect.Left, baseRect.Top + innerHighlightBottom),
                        New SKColor() {
                            ZenleNor.Values.ColorMath.WithAlpha(spec.InnerHighlight, CByte(Math.Max(0, Math.Min(255, spec.InnerHighlight.Alpha * 0.1F)))),
                            SKColors.Transparent
                        },
                        New Single() {0.0F, 1.0F},
                        SKShaderTileMode.Clamp)
                PrepareFillPaint()
                _fillPaint.Shader = innerHighlightShader
                canvas.DrawPath(_roundRectPath, _fillPaint)
                _fillPaint.Shader = Nothing
            End Using
        End If

        If spec.InnerShade.Alpha <> 0 Then
            ' With stops at 0.6, 0.85 and 1, the top 60% stays transparent and the shade deepens
            ' to 44% and then 72% of the colour's alpha toward the bottom edge.
            Using innerShadeShader = SKShader.CreateLinearGradient(
                        New SKPoint(baseRect.Left, baseRect.Top),
                        New SKPoint(baseRect.Left, baseRect.Bottom),
                        New SKColor() {
                            SKColors.Transparent,
                            ZenleNor.Values.ColorMath.WithAlpha(spec.InnerShade, CByte(Math.Max(0, Math.Min(255, spec.InnerShade.Alpha * 0.44F)))),
                            ZenleNor.Values.ColorMath.WithAlpha(spec.InnerShade, CByte(Math.Max(0, Math.Min(255, spec.InnerShade.Alpha * 0.72F))))
                        },
                        New Single() {0.6F, 0.85F, 1.0F},
                        SKShaderTileMode.Clamp)
                PrepareFillPaint(SKBlendMode.Multiply)
                _fillPaint.Shader = innerShadeShader
                canvas.DrawPath(_roundRectPath, _fillPaint)
                _fillPaint.Shader = Nothing
                ' Multiply is undone here so the shared fill paint is left in SrcOver after the
                ' shade layer.
                _fillPaint.BlendMode = SKBlendMode.SrcOver
            End Using
        End If

        ' Both borders are drawn faintly, at 18% and 8% of their colour's alpha; a BorderOuter
        ' alpha of 255 gives 46.
        Dim finalOuterBorder = ZenleNor.Values.ColorMath.WithAlpha(spec.BorderOuter, CByte(Math.Max(0, Math.Min(255, spec.BorderOuter.Alpha * 0.18F))))
        Dim finalInnerBorder = ZenleNor.Values.ColorMath.WithAlpha(spec.BorderInner, CByte(Math.Max(0, Math.Min(255, spec.BorderInner.Alpha * 0.08F))))

        ' The stroke is centred on the rect edge, so half its width falls outside baseRect.
        PrepareStrokePaint(Math.Max(1.0F, dpi), finalOuterBorder)
        canvas.DrawRoundRect(baseRect, radius, radius, _strokePaint)
        Dim m = Math.Max(1.0F, dpi)
        Dim innerRect = General.PixelSnap.InsetAll(baseRect, m)
        ' The inner border is drawn only when the inset rect stays wider and taller than 2 px, so
        ' tiny controls keep just the outer stroke.
        If innerRect.Width > 2.0F AndAlso innerRect.Height > 2.0F Then
            Dim innerStrokeRadius As Single =
                General.CornerRadii.ResolveInsetRadiusPx(radius, m)
            ' The inner stroke is thinner, at 80% of dpi, with 0.8 px as its floor.
            PrepareStrokePaint(Math.Max(0.8F, dpi * 0.8F), finalInnerBorder)
            canvas.DrawRoundRect(innerRect, innerStrokeRadius, innerStrokeRadius, _strokePaint)
        End If
    End Sub

    Friend Shared Function MorphActionChromeSpecByState(baseSpec As DRAVOLIOActionChromeSpec,
                                                         state As General.DRAVOLIOVisualInteractionState) As DRAVOLIOActionChromeSpec
        ' The spec is a Structure, so this assignment copies it and baseSpec is left unchanged;
        ' any state not matched below returns that copy as is.
        Dim morphed = baseSpec

        Select Case state
            Case General.DRAVOLIOVisualInteractionState.Hover
                morphed.FillTop = ZenleNor.Values.ColorMath.MixLinear(morphed.FillTop, SKColors.White, 0.06F)
                morphed.FillBottom = ZenleNor.Values.ColorMath.MixLinear(morphed.FillBottom, SKColors.White, 0.04F)
                ' Scaled alphas are clamped to 255, so a BodyGlow alpha of 220 on hover becomes
                ' 220 x 1.25 = 275, stored as 255.
                morphed.BodyGlow = ZenleNor.Values.ColorMath.WithAlpha(morphed.BodyGlow, CByte(Math.Max(0, Math.Min(255, morphed.BodyGlow.Alpha * 1.25F))))
                morphed.TopSheen = ZenleNor.Values.ColorMath.WithAlpha(morphed.TopSheen, CByte(Math.Max(0, Math.Min(255, morphed.TopSheen.Alpha * 1.15F))))
                morphed.InnerShade = ZenleNor.Values.ColorMath.WithAlpha(morphed.InnerShade, CByte(Math.Max(0, Math.Min(255, morphed.InnerShade.Alpha * 0.75F))))

            ' Pressed darkens FillBottom more than FillTop and strengthens the inner shade while
            ' weakening glow and sheen.
            Case General.DRAVOLIOVisualInteractionState.Pressed
                morphed.FillTop = ZenleNor.Values.ColorMath.MixLinear(morphed.FillTop, SKColors.Black, 0.08F)
                morphed.FillBottom = ZenleNor.Values.ColorMath.MixLinear(morphed.FillBottom, SKColors.Black, 0.12F)
                morphed.BodyGlow = ZenleNor.Values.ColorMath.WithAlpha(morphed.BodyGlow, CByte(Math.Max(0, Math.Min(255, morphed.BodyGlow.Alpha * 0.6F))))
                morphed.TopSheen = ZenleNor.Values.ColorMath.WithAlpha(morphed.TopSheen, CByte(Math.Max(0, Math.Min(255, morphed.TopSheen.Alpha * 0.5F))))
                morphed.InnerShade = ZenleNor.Values.ColorMath.WithAlpha(morphed.InnerShade, CByte(Math.Max(0, Math.Min(255, morphed.InnerShade.Alpha * 1.4F))))

            ' Focused only lightens the top fill and raises the glow alpha a little; FillBottom,
            ' TopSheen and InnerShade keep their base values.
            Case General.DRAVOLIOVisualInteractionState.Focused
                morphed.FillTop = ZenleNor.Values.ColorMath.MixLinear(morphed.FillTop, SKColors.White, 0.03F)
                morphed.BodyGlow = ZenleNor.Values.ColorMath.WithAlpha(morphed.BodyGlow, CByte(Math.Max(0, Math.Min(255, morphed.BodyGlow.Alpha * 1.1F))))

        End Select

        Return morphed
    End Function

    Friend Sub DrawBarChromeFx(canvas As SKCanvas,
                                   r As SKRect,
                                   radiusPx As Single,
                                   dpi As Single,
                                   spec As DRAVOLIOBarChromeFxSpec)
        If _disposed OrElse canvas Is Nothing Then
            Return
        End If
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then
            Return
        End If

        dpi = General.PixelSnap.SafeDpi(dpi)
        radiusPx = General.PixelSnap.SafeRadius(radiusPx)

        ' Both highlight bands are drawn inside this callback so the round-rect clip trims them to
        ' the corners.
        DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(
                canvas,
                r,
                radiusPx,
                Sub()
                    ' With SpecularBandHDip 6 and dpi 1.5, the band is 9 px tall and fades from
                    ' BulgeAlpha, through BulgeAlpha \ 3 at 55% (90 gives 30), to transparent.
                    Dim specularBandH = Math.Max(1.0F, spec.SpecularBandHDip * dpi)
                    Dim specularRect = New SKRect(r.Left, r.Top, r.Right, r.Top + specularBandH)
                    Using bulgeShader As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(specularRect.Left, specularRect.Top),
                        New SKPoint(specularRect.Left, specularRect.Bottom),
                        New SKColor() {
                            ZenleNor.Values.ColorMath.WithAlpha(spec.TopLift, spec.BulgeAlpha),
                            ZenleNor.Values.ColorMath.WithAlpha(spec.TopLift, CByte(Math.Max(0, spec.BulgeAlpha \ 3))),
                            SKColors.Transparent
                        },
                        New Single() {0.0F, 0.55F, 1.0F},
                        SKShaderTileMode.Clamp)
                        PrepareEffectPaint()
                        _effectPaint.Shader = bulgeShader
                        canvas.DrawRect(specularRect, _effectPaint)
                        _effectPaint.Shader = Nothing
                    End Using

                    Dim specularPad = Math.Max(0.0F, spec.SpecularTopPadDip * dpi)
                    ' The specular line is inset 1 px on each side, starts SpecularTopPadDip down
                    ' and is 65% of the band height tall, so a 9 px band gives 5.85 px; its middle
                    ' stop uses SpecularAlpha \ 4.
                    Dim specularLineRect = New SKRect(r.Left + 1.0F, r.Top + specularPad, r.Right - 1.0F, r.Top + specularPad + Math.Max(1.0F, specularBandH * 0.65F))
                    Using specularShader As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(specularLineRect.Left, specularLineRect.Top),
                        New SKPoint(specularLineRect.Left, specularLineRect.Bottom),
                        New SKColor() {
                            ZenleNor.Values.ColorMath.WithAlpha(spec.Sheen, spec.SpecularAlpha),
                            ZenleNor.Values.ColorMath.WithAlpha(spec.Sheen, CByte(Math.Max(0, spec.SpecularAlpha \ 4))),
                            SKColors.Transparent
                        },
                        New Single() {0.0F, 0.35F, 1.0F},
                        SKShaderTileMode.Clamp)
                        PrepareEffectPaint()
                        _effectPaint.Shader = specularShader
                        canvas.DrawRect(specularLineRect, _effectPaint)
                        _effectPaint.Shader = Nothing
                    End Using
                End Sub)

        ' The shadow caster is a band of ShadowCasterHDip pixels along the bottom, inset 1 px on
        ' every side, then moved down by ShadowDyPx so the blur falls below the bar.
        Dim shadowH = Math.Max(1.0F, spec.ShadowCasterHDip * dpi)
        Dim shadowRect = New SKRect(r.Left + 1.0F, r.Bottom - shadowH - 1.0F, r.Right - 1.0F, r.Bottom - 1.0F)
        Dim shadowDyPx = Math.Max(0.0F, spec.ShadowDyDip * dpi)
        Dim shadowBlurRect = New SKRect(shadowRect.Left, shadowRect.Top + shadowDyPx, shadowRect.Right, shadowRect.Bottom + shadowDyPx)
        ' This runs after the clipped callback returns, so the shadow is not cut by the round-rect
        ' clip; the sigma floor of 0.01 keeps the blur sigma above zero.
        DRAVOLIOShadowPainter.DrawImmediateBlurredRoundRectShadow(
                canvas,
                shadowBlurRect,
                Math.Max(0.0F, radiusPx - 1.0F),
                Math.Max(0.01F, spec.ShadowSigmaDip * dpi),
                ZenleNor.Values.ColorMath.WithAlpha(spec.ShadowBase, spec.ShadowAlpha))

        PrepareStrokePaint(Math.Max(1.0F, dpi * 0.9F), ZenleNor.Values.ColorMath.WithAlpha(spec.InnerHighlightBase, 18.0F))

        ' The highlight ring is inset by the larger of 1 and dpi and drawn only while the inset
        ' rect stays wider and taller than 2 px; the shadow-coloured stroke that follows traces
        ' the outer edge.
        Dim m = Math.Max(1.0F, dpi)
        Dim highlightRect = General.PixelSnap.InsetAll(r, m)
        If highlightRect.Width > 2.0F AndAlso highlightRect.Height > 2.0F Then
            Dim highlightRadius As Single =
                General.CornerRadii.ResolveInsetRadiusPx(radiusPx, m)
            canvas.DrawRoundRect(highlightRect, highlightRadius, highlightRadius, _strokePaint)
        End If
        PrepareStrokePaint(Math.Max(1.0F, dpi), ZenleNor.Values.ColorMath.WithAlpha(spec.InnerShadowBase, 22.0F))
        canvas.DrawRoundRect(r, radiusPx, radiusPx, _strokePaint)
    End Sub

    ''' <summary>
    ''' Each step calls this before setting its shader, so a colour, shader, filter or blend mode
    ''' left by an earlier step cannot leak into the next; opaque white leaves shader colours
    ''' unmodulated.
    ''' </summary>
    Private Sub PrepareFillPaint(Optional blendMode As SKBlendMode = SKBlendMode.SrcOver)
        _fillPaint.IsAntialias = True
        _fillPaint.IsDither = True
        _fillPaint.Style = SKPaintStyle.Fill
        _fillPaint.Color = SKColors.White
        _fillPaint.Shader = Nothing
        _fillPaint.ImageFilter = Nothing
        _fillPaint.BlendMode = blendMode
    End Sub

    Private Sub PrepareEffectPaint(Optional blendMode As SKBlendMode = SKBlendMode.SrcOver)
        _effectPaint.IsAntialias = True
        _effectPaint.IsDither = True
        _effectPaint.Style = SKPaintStyle.Fill
        _effectPaint.Color = SKColors.White
        _effectPaint.Shader = Nothing
        _effectPaint.ImageFilter = Nothing
        _effectPaint.BlendMode = blendMode
    End Sub

    Private Sub PrepareStrokePaint(strokeWidth As Single, color As SKColor)
        _strokePaint.IsAntialias = True
        _strokePaint.IsDither = True
        _strokePaint.Style = SKPaintStyle.Stroke
        _strokePaint.StrokeJoin = SKStrokeJoin.Round
        _strokePaint.StrokeCap = SKStrokeCap.Round
        ' Widths are floored at 0.1 because in Skia a width of 0 draws a hairline rather than a
        ' scaled stroke.
        _strokePaint.StrokeWidth = Math.Max(0.1F, strokeWidth)
        _strokePaint.Color = color
        _strokePaint.Shader = Nothing
        _strokePaint.ImageFilter = Nothing
        _strokePaint.BlendMode = SKBlendMode.SrcOver
    End Sub

    ''' <summary>
    ''' Exceptions from one resource are passed to the silencer, so Dispose still reaches the
    ''' remaining resources.
    ''' </summary>
    Private Shared Sub SafeDispose(resource As IDisposable)
        If resource Is Nothing Then Return
        Try
            resource.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
        End Try
    End Sub

End Class
End Namespace
