' Draws up to four border layers around a rounded rectangle, in this order: a glow stroke with
' optional blur, an outer stroke on the edge, an inner stroke inset by the spec, and a hairline
' with its own alpha. All of them use the same snapped rectangle that the frame painter uses.
' Stroke sizes in the spec are expected to be already scaled to device pixels, as ScaleBorderSpec
' does. Each inset layer shrinks its corner radius by its inset so the corners stay concentric
' with the base shape.
Option Strict On
Option Explicit On

Imports JalriRex.General
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Rendering

    Friend NotInheritable Class FrameSurfaceBorderPainter
        Implements IDisposable

        ''' <summary>
        ''' Once set, Draw paints nothing; the class holds no native resources between calls.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub Draw(canvas As SKCanvas,
                        baseRect As SKRect,
                        baseRadiusPx As Single,
                        dpi As Single,
                        spec As FrameSurfaceBorderSpec)

            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)
            baseRadiusPx = PixelSnap.SafeRadius(baseRadiusPx)

            Dim m = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim snapped = SurfaceRing.SnapBaseRect(baseRect, m)
            If snapped.Width <= 1.0F OrElse snapped.Height <= 1.0F Then Exit Sub

            ' Each layer is drawn only when its flag is set and its color, plus any separate
            ' alpha, is nonzero. Later layers paint over earlier ones.
            If spec.DrawGlow AndAlso spec.GlowAlpha > 0 AndAlso spec.GlowColor.Alpha > 0 Then
                DrawGlow(canvas, snapped, baseRadiusPx, dpi, spec)
            End If

            If spec.DrawOuter AndAlso spec.OuterColor.Alpha > 0 Then
                ' Strokes are centered on the path, so half of the outer stroke lies outside the
                ' snapped rectangle. Widths below 1 px are raised to 1.
                DrawStroke(canvas, snapped, baseRadiusPx, Math.Max(1.0F, spec.OuterStrokePx), spec.OuterColor)
            End If

            If spec.DrawInner AndAlso spec.InnerColor.Alpha > 0 Then
                ' The inner inset has a minimum of 0.5 px. If the inset rectangle collapses to 1
                ' px or less, the inner stroke is skipped.
                Dim innerInset = Math.Max(0.5F, spec.InnerInsetPx)
                Dim innerRect = InsetRect(snapped, innerInset)
                If innerRect.Width > 1.0F AndAlso innerRect.Height > 1.0F Then
                    Dim innerRadius = ResolveInsetRadius(baseRadiusPx, innerInset)
                    DrawStroke(canvas, innerRect, innerRadius, Math.Max(1.0F, spec.InnerStrokePx), spec.InnerColor)
                End If
            End If

            If spec.DrawHairline AndAlso spec.HairlineAlpha > 0 AndAlso spec.HairlineColor.Alpha > 0 Then
                ' Hairline inset is the larger of half the inner inset and 0.75·dpi, with a
                ' minimum of 0.5. For InnerInsetPx 2 and dpi 1.5 that gives max(1, 1.125) = 1.125.
                Dim hairInset = Math.Max(0.5F, Math.Max(spec.InnerInsetPx * 0.5F, 0.75F * dpi))
                Dim hairRect = InsetRect(snapped, hairInset)
                If hairRect.Width > 1.0F AndAlso hairRect.Height > 1.0F Then
                    Dim hairRadius = ResolveInsetRadius(baseRadiusPx, hairInset)
                    Dim hairColor = ColorMath.WithAlpha(spec.HairlineColor, spec.HairlineAlpha)
                    DrawStroke(canvas, hairRect, hairRadius, Math.Max(1.0F, spec.HairlineStrokePx), hairColor)
                End If
            End If
        End Sub

        Private Shared Sub DrawGlow(canvas As SKCanvas,
                                    rect As SKRect,
                                    radiusPx As Single,
                                    dpi As Single,
                                    spec As FrameSurfaceBorderSpec)

            If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Exit Sub

            ' The glow sits just inside the edge, inset by 0.35·dpi but at least 0.5 px.
            Dim inset = Math.Max(0.5F, 0.35F * dpi)
            Dim glowRect = InsetRect(rect, inset)
            If glowRect.Width <= 1.0F OrElse glowRect.Height <= 1.0F Then Exit Sub

            Dim radius = ResolveInsetRadius(radiusPx, inset)
            Dim color = ColorMath.WithAlpha(spec.GlowColor, spec.GlowAlpha)

            Using paint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(0.5F, spec.GlowStrokePx),
                .Color = color
            }
                ' A blur filter is created only for a sigma above 0.01; otherwise the glow is a
                ' plain stroke. Using accepts Nothing and disposes the filter after drawing.
                Using blur As SKImageFilter = If(spec.GlowBlurSigmaPx > 0.01F, SKImageFilter.CreateBlur(spec.GlowBlurSigmaPx, spec.GlowBlurSigmaPx), Nothing)
                    If blur IsNot Nothing Then
                        paint.ImageFilter = blur
                    End If

                    canvas.DrawRoundRect(glowRect, radius, radius, paint)
                End Using
            End Using
        End Sub

        Private Shared Sub DrawStroke(canvas As SKCanvas,
                                      rect As SKRect,
                                      radiusPx As Single,
                                      strokePx As Single,
                                      color As SKColor)

            If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Exit Sub
            If color.Alpha = 0 Then Exit Sub

            Using paint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(0.5F, strokePx),
                .Color = color
            }
                canvas.DrawRoundRect(rect, radiusPx, radiusPx, paint)
            End Using
        End Sub

        Private Shared Function InsetRect(r As SKRect, inset As Single) As SKRect
            Return New SKRect(r.Left + inset, r.Top + inset, r.Right - inset, r.Bottom - inset)
        End Function

        ''' <summary>
        ''' Subtracts the inset from the base radius so that inset outlines stay parallel to the
        ''' outer corner, with a minimum radius of 1. A base radius of 6 with inset 1.125 gives
        ''' 4.875.
        ''' </summary>
        Private Shared Function ResolveInsetRadius(baseRadiusPx As Single, insetPx As Single) As Single
            Return PixelSnap.SafeRadius(Math.Max(1.0F, baseRadiusPx - insetPx))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True
        End Sub
    End Class
End Namespace
