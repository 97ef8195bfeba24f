' Draws a layered premium border over a card's rounded rectangle. Draw snaps the incoming rect
' once, converts the spec's unscaled sizes to pixels through ScaleSpec, then strokes up to four
' round-rects in fixed order: blurred glow, outer stroke, top-lit inner rim and hairline, each
' later layer painting over the earlier ones. Inset layers share InsetRect and ResolveInsetRadius
' so that nested corners stay concentric with the base radius. Every paint, shader and filter is
' created and disposed within one Draw call, and the disposed flag is the only instance state.
Imports SkiaSharp
Imports JalriRex.Values

Namespace JalriRex.Rendering
    Friend NotInheritable Class CardPremiumOverlayPainter
        Implements IDisposable

        ''' <summary>
        ''' Set by Dispose; once true, Draw returns without drawing anything.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New()
        End Sub

        Public Sub Draw(canvas As SKCanvas,
                        baseRect As SKRect,
                        baseRadiusPx As Single,
                        dpi As Single,
                        spec As CardPremiumOverlaySpec)
            If _disposed OrElse canvas Is Nothing Then Return
            ' Rects of one pixel or less in either dimension are skipped, and the same limit is
            ' applied again after snapping and to every inset layer.
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return

            ' Pixel snapping for crisp, shimmer-free overlay borders
            dpi = General.PixelSnap.SafeDpi(dpi)
            baseRadiusPx = General.PixelSnap.SafeRadius(baseRadiusPx)

            ' Compute metrics to get snapped base rect
            Dim metrics = General.SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim snappedRect = General.SurfaceRing.SnapBaseRect(baseRect, metrics)

            If snappedRect.Width <= 1.0F OrElse snappedRect.Height <= 1.0F Then Return

            ' With the resolver defaults at dpi 1.5, the outer stroke goes from 1.2 to 1.8 px, the
            ' inner inset from 1.6 to 2.4 px and the glow blur sigma from 1.2 to 1.8 px.
            Dim scaled = ScaleSpec(spec, dpi)

            ' The glow needs its flag, a nonzero GlowAlpha and a nonzero GlowColor alpha; a zero
            ' in any one of them skips the layer.
            If scaled.DrawGlow AndAlso scaled.GlowAlpha > 0 AndAlso scaled.GlowColor.Alpha > 0 Then
                DrawGlow(canvas, snappedRect, baseRadiusPx, scaled)
            End If

            If scaled.DrawOuter AndAlso scaled.OuterColor.Alpha > 0 Then
                DrawStroke(canvas, snappedRect, baseRadiusPx, Math.Max(1.0F, scaled.OuterStrokePx), scaled.OuterColor)
            End If

            If scaled.DrawInner AndAlso scaled.InnerColor.Alpha > 0 Then
                Dim innerInset As Single = Math.Max(0.5F, scaled.InnerInsetPx)
                Dim innerRect = InsetRect(snappedRect, innerInset)
                If innerRect.Width > 1.0F AndAlso innerRect.Height > 1.0F Then
                    ' The radius shrinks by the inset so the inner rim follows the outer curve;
                    ' for example, a 12 px base radius with a 2.4 px inset gives 9.6 px.
                    Dim innerRadius As Single = ResolveInsetRadius(baseRadiusPx, innerInset)
                    ' The vertical gradient makes the inner rim brightest along the top edge: a
                    ' whitened InnerColor at the top, plain InnerColor at 42% of the height, and
                    ' fully transparent at the bottom.
                    Dim topColor = ColorMath.WithAlpha(ColorMath.Mix(scaled.InnerColor, SKColors.White, 0.35F), 70.0F)
                    Dim midColor = ColorMath.WithAlpha(scaled.InnerColor, 28.0F)
                    Using shader = SKShader.CreateLinearGradient(
                        New SKPoint(innerRect.Left, innerRect.Top),
                        New SKPoint(innerRect.Left, innerRect.Bottom),
                        New SKColor() {topColor, midColor, SKColors.Transparent},
                        New Single() {0.0F, 0.42F, 1.0F},
                        SKShaderTileMode.Clamp)
                        Using paint As New SKPaint() With {
                            .IsAntialias = True,
                            .IsDither = True,
                            .Style = SKPaintStyle.Stroke,
                            .StrokeWidth = Math.Max(1.0F, scaled.InnerStrokePx),
                            .Shader = shader
                        }
                            canvas.DrawRoundRect(innerRect, innerRadius, innerRadius, paint)
                        End Using
                    End Using
                End If
            End If

            If scaled.DrawHairline AndAlso scaled.HairlineAlpha > 0 AndAlso scaled.HairlineColor.Alpha > 0 Then
                ' The hairline sits between the outer stroke and the inner rim. At dpi 1.5 with a
                ' 2.4 px inner inset, half the inset is 1.2 and 0.75 * dpi is 1.125, so the
                ' hairline inset is 1.2 px.
                Dim hairlineInset As Single = Math.Max(0.5F, Math.Max(scaled.InnerInsetPx * 0.5F, 0.75F * dpi))
                Dim hairlineRect = InsetRect(snappedRect, hairlineInset)
                If hairlineRect.Width > 1.0F AndAlso hairlineRect.Height > 1.0F Then
                    Dim hairlineRadius As Single = ResolveInsetRadius(baseRadiusPx, hairlineInset)
                    Dim hairlineColor = ColorMath.WithAlpha(scaled.HairlineColor, scaled.HairlineAlpha)
                    DrawStroke(canvas, hairlineRect, hairlineRadius, Math.Max(1.0F, scaled.HairlineStrokePx), hairlineColor)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Multiplies each stroke width by dpi with a 1 px floor, the inner inset with a 0.5 px
        ''' floor and the blur sigma with a 0 floor; colors, alphas and flags are returned as they
        ''' came in.
        ''' </summary>
        Private Shared Function ScaleSpec(spec As CardPremiumOverlaySpec, dpi As Single) As CardPremiumOverlaySpec
            spec.OuterStrokePx = Math.Max(1.0F, spec.OuterStrokePx * dpi)
            spec.InnerStrokePx = Math.Max(1.0F, spec.InnerStrokePx * dpi)
            spec.HairlineStrokePx = Math.Max(1.0F, spec.HairlineStrokePx * dpi)
            spec.GlowStrokePx = Math.Max(1.0F, spec.GlowStrokePx * dpi)
            spec.InnerInsetPx = Math.Max(0.5F, spec.InnerInsetPx * dpi)
            spec.GlowBlurSigmaPx = Math.Max(0.0F, spec.GlowBlurSigmaPx * dpi)
            Return spec
        End Function

        Private Shared Sub DrawGlow(canvas As SKCanvas,
                                    rect As SKRect,
                                    radiusPx As Single,
                                    spec As CardPremiumOverlaySpec)
            If canvas Is Nothing Then Return
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            ' The glow inset is 0.5 px at every dpi, which keeps the blurred stroke just inside
            ' the snapped edge.
            Dim glowInset As Single = Math.Max(0.5F, 0.35F)
            Dim glowRect = InsetRect(rect, glowInset)
            If glowRect.Width <= 1.0F OrElse glowRect.Height <= 1.0F Then Return

            Dim glowRadius As Single = ResolveInsetRadius(radiusPx, glowInset)
            Dim glowColor = ColorMath.WithAlpha(spec.GlowColor, spec.GlowAlpha)
            Dim blurFilter As SKImageFilter = Nothing

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, spec.GlowStrokePx),
                .Color = glowColor
            }
                ' A blur is attached only when sigma exceeds 0.01 px; otherwise the glow is a
                ' plain translucent stroke.
                If spec.GlowBlurSigmaPx > 0.01F Then
                    blurFilter = SKImageFilter.CreateBlur(spec.GlowBlurSigmaPx, spec.GlowBlurSigmaPx)
                    paint.ImageFilter = blurFilter
                End If
                canvas.DrawRoundRect(glowRect, glowRadius, glowRadius, paint)
            End Using
            ' The filter is disposed only after the paint that references it has been disposed.
            blurFilter?.Dispose()
        End Sub

        Private Shared Sub DrawStroke(canvas As SKCanvas,
                                      rect As SKRect,
                                      radiusPx As Single,
                                      strokePx As Single,
                                      color As SKColor)
            If canvas Is Nothing Then Return
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            If color.Alpha = 0 Then Return

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, strokePx),
                .Color = color
            }
                canvas.DrawRoundRect(rect, radiusPx, radiusPx, paint)
            End Using
        End Sub

        Private Shared Function InsetRect(r As SKRect, inset As Single) As SKRect
            Return New SKRect(r.Left + inset, r.Top + inset, r.Right - inset, r.Bottom - inset)
        End Function

        ''' <summary>
        ''' Subtracts the inset from the base radius and floors the result at 1 px before
        ''' SafeRadius; a 1 px base radius therefore stays at 1 px for any inset.
        ''' </summary>
        Private Shared Function ResolveInsetRadius(baseRadiusPx As Single, insetPx As Single) As Single
            Return General.PixelSnap.SafeRadius(Math.Max(1.0F, baseRadiusPx - insetPx))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
        End Sub
    End Class
End Namespace
