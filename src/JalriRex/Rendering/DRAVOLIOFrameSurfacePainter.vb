' Paints a rounded frame surface onto a SkiaSharp canvas in three passes over the same
' pixel-snapped rectangle: a gradient body with an optional wash and cold tint, a soft top "lift"
' highlight, and then the border layers drawn by a FrameSurfaceBorderPainter that this class owns.
' The theme-based Draw overloads turn the theme and strength levels into a FrameSurfaceSpec
' through FrameSurfaceFactory and then call the spec-based Draw. Border sizes in the spec are
' DPI-independent and get multiplied by the dpi factor just before the border pass. After Dispose,
' every Draw call returns without painting.
Option Strict On
Option Explicit On

Imports JalriRex.Diagnostics
Imports JalriRex.Theming
Imports JalriRex.General
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Holds one border painter for its whole lifetime, so it must be disposed for the border
    ''' painter to be disposed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFrameSurfacePainter
        Implements IDisposable

        Private ReadOnly _borderPainter As New FrameSurfaceBorderPainter()

        Private _disposed As Boolean

        Public Sub Draw(canvas As SKCanvas,
                        r As SKRect,
                        radius As Single,
                        dpi As Single,
                        surfaceTheme As IFrameSurfaceTheme,
                        Optional surfaceStrength As FrameSurfaceStrength = FrameSurfaceStrength.Level5,
                        Optional borderStrength As FrameSurfaceStrength = FrameSurfaceStrength.Level5)

            ' Forwards with full opacity (1.0) to the overload that builds the spec.
            Draw(canvas, r, radius, dpi, surfaceTheme, surfaceStrength, borderStrength, 1.0F)

        End Sub

        Public Sub Draw(canvas As SKCanvas,
                        r As SKRect,
                        radius As Single,
                        dpi As Single,
                        surfaceTheme As IFrameSurfaceTheme,
                        surfaceStrength As FrameSurfaceStrength,
                        borderStrength As FrameSurfaceStrength,
                        opacity As Single)

            ' A null theme is rejected here, before the factory is called with it.
            If _disposed OrElse canvas Is Nothing OrElse surfaceTheme Is Nothing Then Exit Sub
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            Dim spec = FrameSurfaceFactory.Build(surfaceTheme, surfaceStrength, borderStrength, opacity)

            Draw(canvas, r, radius, dpi, spec)
        End Sub

        Public Sub Draw(canvas As SKCanvas,
                        r As SKRect,
                        radius As Single,
                        dpi As Single,
                        spec As FrameSurfaceSpec)

            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            ' Radius is floored at zero before SafeRadius, so a negative radius cannot reach the
            ' round-rect calls.
            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(Math.Max(0.0F, radius))

            ' The same metrics and snapping are used by the border painter, so the body, lift and
            ' border all line up on the same snapped rectangle.
            Dim m = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim snapped = SurfaceRing.SnapBaseRect(r, m)
            ' Snapping can shrink a rectangle that passed the first size check, so the size is
            ' checked again.
            If snapped.Width <= 1.0F OrElse snapped.Height <= 1.0F Then Exit Sub

            ' Later passes paint over earlier ones, so the lift sits on the body and the border
            ' sits on top of both.
            DrawBody(canvas, snapped, radius, dpi, spec.Body)
            DrawLift(canvas, snapped, radius, dpi, spec.Lift)
            _borderPainter.Draw(canvas, snapped, radius, dpi, ScaleBorderSpec(spec.Border, dpi))
        End Sub

        ''' <summary>
        ''' Multiplies each border size by dpi and then applies a per-field minimum. For example,
        ''' OuterStrokePx 0.5 becomes 0.75 at dpi 1.5 but 0.55 at dpi 1.0, because the floor wins
        ''' there.
        ''' </summary>
        Friend Shared Function ScaleBorderSpec(spec As FrameSurfaceBorderSpec,
                                               dpi As Single) As FrameSurfaceBorderSpec
            dpi = PixelSnap.SafeDpi(dpi)

            ' The border strength table stores DPI-independent values calibrated at 100%.
            ' Scale drawing thickness and inset by DPI here.
            spec.OuterStrokePx = Math.Max(0.55F, spec.OuterStrokePx * dpi)
            spec.InnerStrokePx = Math.Max(0.5F, spec.InnerStrokePx * dpi)
            spec.HairlineStrokePx = Math.Max(0.6F, spec.HairlineStrokePx * dpi)
            spec.GlowStrokePx = Math.Max(0.55F, spec.GlowStrokePx * dpi)
            spec.InnerInsetPx = Math.Max(0.5F, spec.InnerInsetPx * dpi)
            ' A blur sigma of zero stays zero, which lets the border painter skip creating a blur
            ' filter.
            spec.GlowBlurSigmaPx = Math.Max(0.0F, spec.GlowBlurSigmaPx * dpi)
            Return spec
        End Function

        Private Shared Sub DrawBody(canvas As SKCanvas,
                                    r As SKRect,
                                    radius As Single,
                                    dpi As Single,
                                    spec As FrameSurfaceBodySpec)

            If canvas Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            Using paint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill
            }
                ' Vertical three-stop gradient from top to bottom edge, with the mid color placed
                ' at 46% of the height rather than the center.
                paint.Shader = SKShader.CreateLinearGradient(
                    New SKPoint(r.Left, r.Top),
                    New SKPoint(r.Left, r.Bottom),
                    New SKColor() {spec.TopColor, spec.MidColor, spec.BottomColor},
                    New Single() {0.0F, 0.46F, 1.0F},
                    SKShaderTileMode.Clamp)

                canvas.DrawRoundRect(r, radius, radius, paint)
            End Using

            ' The wash runs diagonally from the top-left to the bottom-right corner, fading to
            ' transparent, and is blended with SoftLight so it tints the body instead of covering
            ' it.
            If spec.WashColor.Alpha > 0 Then
                Using washPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .BlendMode = SKBlendMode.SoftLight
                }
                    washPaint.Shader = SKShader.CreateLinearGradient(
                        New SKPoint(r.Left, r.Top),
                        New SKPoint(r.Right, r.Bottom),
                        New SKColor() {spec.WashColor, SKColors.Transparent},
                        New Single() {0.0F, 1.0F},
                        SKShaderTileMode.Clamp)

                    canvas.DrawRoundRect(r, radius, radius, washPaint)
                End Using
            End If

            ' All three conditions must hold, so a tint color or tint alpha of zero turns the pass
            ' off even when DrawColdTint is set.
            If spec.DrawColdTint AndAlso spec.ColdTintColor.Alpha > 0 AndAlso spec.ColdTintAlpha > 0 Then
                Using tintPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .BlendMode = SKBlendMode.Screen,
                    .Color = ColorMath.WithAlpha(spec.ColdTintColor, spec.ColdTintAlpha)
                }
                    ' The band covers the larger of 8·dpi and 42% of the height. For a rect 100
                    ' high at dpi 1 that is max(8, 42) = 42.
                    Dim tintBand As New SKRect(r.Left,
                                                r.Top,
                                                r.Right,
                                                r.Top + Math.Max(8.0F * dpi, r.Height * 0.42F))

                    ' The band has square-ish corners that could stick out past the body's rounded
                    ' corners, so drawing is clipped to the body shape; Restore removes the clip
                    ' again.
                    canvas.Save()
                    Using clip As New SKPath()
                        clip.AddRoundRect(r, radius, radius, SKPathDirection.Clockwise)
                        canvas.ClipPath(clip, SKClipOperation.Intersect, True)

                        ' Caps the band's corner radius at 35% of the band height, with a minimum
                        ' of 1. A 42-high band with radius 20 gets min(20, 14.7) = 14.7.
                        Dim tintRadius = Math.Max(1.0F, Math.Min(radius, tintBand.Height * 0.35F))
                        canvas.DrawRoundRect(tintBand, tintRadius, tintRadius, tintPaint)
                    End Using
                    canvas.Restore()
                End Using
            End If
        End Sub

        Private Shared Sub DrawLift(canvas As SKCanvas,
                                    r As SKRect,
                                    radius As Single,
                                    dpi As Single,
                                    spec As FrameSurfaceLiftSpec)

            If canvas Is Nothing OrElse Not spec.Draw Then Exit Sub
            If spec.TopColor.Alpha = 0 AndAlso spec.MidColor.Alpha = 0 Then Exit Sub
            ' Rects of 8 pixels or less in either direction get no lift, because the insets below
            ' would leave almost nothing.
            If r.Width <= 8.0F OrElse r.Height <= 8.0F Then Exit Sub

            ' Horizontal inset is at least 5 px and top inset is at least 2 px, whatever the spec
            ' says.
            Dim topInsetPx = Math.Max(spec.InsetXPx * dpi, 5.0F)
            Dim topInsetY = Math.Max(spec.InsetTopPx * dpi, 2.0F)

            Dim topHeight As Single
            If spec.HeightPx > 0.0F Then
                topHeight = spec.HeightPx * dpi
            Else
                ' With no explicit height, the lift is at least 8·dpi, but 18% of the rect height
                ' caps it. At height 200 and dpi 1 this gives 24. At height 40 and dpi 1.5 the
                ' floor of 12 is cut to 7.2 by the cap.
                topHeight = Math.Max(8.0F * dpi, r.Height * 0.12F)
                topHeight = Math.Min(topHeight, r.Height * 0.18F)
            End If

            Dim topRect As New SKRect(
                r.Left + topInsetPx,
                r.Top + topInsetY,
                r.Right - topInsetPx,
                r.Top + topInsetY + topHeight)

            If topRect.Width <= 4.0F OrElse topRect.Height <= 2.0F Then Exit Sub

            ' Integer division reduces the lift alpha to a third at the top and a quarter at the
            ' mid stop. An alpha of 180 becomes 60, and a mid alpha of 200 becomes 50.
            Dim topLightColor = ColorMath.WithAlpha(spec.TopColor, CByte(Math.Min(255, Math.Max(0, spec.TopColor.Alpha \ 3))))
            Dim topMidColor = ColorMath.WithAlpha(spec.MidColor, CByte(Math.Min(255, Math.Max(0, spec.MidColor.Alpha \ 4))))

            Using liftPaint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill
            }
                liftPaint.Shader = SKShader.CreateLinearGradient(
                    New SKPoint(topRect.Left, topRect.Top),
                    New SKPoint(topRect.Left, topRect.Bottom),
                    New SKColor() {topLightColor, topMidColor, SKColors.Transparent},
                    New Single() {0.0F, 0.42F, 1.0F},
                    SKShaderTileMode.Clamp)

                ' The lift is clipped to the body's rounded shape so that its own rounded rect
                ' never draws outside the frame corners.
                canvas.Save()
                Using clip As New SKPath()
                    clip.AddRoundRect(r, radius, radius, SKPathDirection.Clockwise)
                    canvas.ClipPath(clip, SKClipOperation.Intersect, True)

                    ' Corner radius is 72% of the body radius, but no more than 45% of the lift
                    ' height and no less than 1.
                    Dim tileRadius = Math.Max(1.0F, Math.Min(radius * 0.72F, topRect.Height * 0.45F))
                    canvas.DrawRoundRect(topRect, tileRadius, tileRadius, liftPaint)
                End Using
                canvas.Restore()
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            ' Any exception from the border painter's Dispose is passed to the silencer so that
            ' disposal itself does not throw; the disposed flag is already set at this point.
            Try
                _borderPainter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
            End Try
        End Sub
    End Class

End Namespace
