' Paints the frame's border ring onto a SkiaSharp canvas from a spec that the factory has already
' resolved and the frame painter has already scaled by dpi. Draw snaps the rectangle to the
' interaction-ring grid and then stacks up to four round-rect strokes in a fixed order: a blurred
' glow, the outer stroke on the snapped edge, the inner stroke inset by InnerInsetPx, and the
' hairline inset by a dpi-based amount. Each inset layer shrinks its corner radius by its inset.
' The painter holds no drawing resources, and disposal only sets a flag that turns Draw into a
' no-op.
Imports ZenleNor.Values
Imports ZenleNor.General

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' Draws only the frame border layer. This keeps inheritance as the
    ''' replacement for raw duplicated drop-shadow painting.
    '''
    ''' <para><b>STRENGTH:</b> Determined</para>
    ''' <para>
    ''' Border strength levels are governed by subtokens, not creative
    ''' ratios. Strength changes are not authorized by painter convenience.
    ''' </para>
    '''
    ''' <para><b>THEME WARNING:</b></para>
    ''' <para>
    ''' This border layer is determined by theme subtokens. Do not invent,
    ''' clear, skip, or improvise replacement values in Draw or its helpers.
    ''' </para>
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceFrameBorderPainter
        Implements IDisposable

        ''' <summary>
        ''' Set once by Dispose; Draw checks it first and returns without drawing afterwards.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New()
        End Sub

        Friend Sub Draw(
            canvas As SkiaSharp.SKCanvas,
            baseRect As SkiaSharp.SKRect,
            baseRadiusPx As Single,
            dpi As Single,
            spec As DRAVOLIOSurfaceFrameBorderSpec
        )
            ' The same 1px size check runs again below on the snapped rect, which is the one all
            ' layers are drawn from.
            If _disposed OrElse canvas Is Nothing OrElse baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return
            ' Dpi and radius go through PixelSnap before any inset or stroke math uses them.
            dpi = PixelSnap.SafeDpi(dpi)
            baseRadiusPx = PixelSnap.SafeRadius(baseRadiusPx)

            Dim grid As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1, -1, -1, -1)
            Dim r As SkiaSharp.SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(baseRect, grid)
            If r.Width <= 1 OrElse r.Height <= 1 Then Return

            ' GLOW is drawn first so crisp border layers remain on top.
            If spec.DrawGlow AndAlso spec.GlowAlpha > 0 AndAlso spec.GlowColor.Alpha > 0 Then
                DrawGlow(canvas, r, baseRadiusPx, dpi, spec)
            End If

            ' The outer stroke sits on the snapped edge itself, and its effective minimum width is
            ' 1px, because Draw raises it to 1 before DrawStroke's own 0.5 floor applies.
            If spec.DrawOuter AndAlso spec.OuterColor.Alpha > 0 Then
                DrawStroke(canvas, r, baseRadiusPx, Math.Max(1.0F, spec.OuterStrokePx), spec.OuterColor)
            End If

            If spec.DrawInner AndAlso spec.InnerColor.Alpha > 0 Then
                ' The inset is at least 0.5px; if insetting both sides leaves 1px or less, the
                ' inner layer is skipped.
                Dim inset As Single = Math.Max(0.5F, spec.InnerInsetPx)
                Dim ir As SkiaSharp.SKRect = InsetRect(r, inset)
                If ir.Width > 1 AndAlso ir.Height > 1 Then
                    ' Inner radius is reduced by the inset to keep the corners concentric.
                    Dim irRadius As Single = ResolveInsetRadius(baseRadiusPx, inset)
                    DrawStroke(canvas, ir, irRadius, Math.Max(1.0F, spec.InnerStrokePx), spec.InnerColor)
                End If
            End If

            If spec.DrawHairline AndAlso spec.HairlineAlpha > 0 AndAlso spec.HairlineColor.Alpha > 0 Then
                ' Hairline inset is the largest of 0.5, half of InnerInsetPx and 0.75 times dpi:
                ' at dpi 1.5 with Level5's inset scaled to 1.68 that is max(0.5, 0.84, 1.125) =
                ' 1.125, so a base radius of 8 gives a hairline radius of 6.875 before SafeRadius.
                Dim hairlineInset As Single = Math.Max(0.5F, Math.Max(spec.InnerInsetPx * 0.5F, 0.75F * dpi))
                Dim mr As SkiaSharp.SKRect = InsetRect(r, hairlineInset)
                If mr.Width > 1 AndAlso mr.Height > 1 Then
                    Dim mrRadius As Single = ResolveInsetRadius(baseRadiusPx, hairlineInset)
                    ' The hairline's alpha comes from spec.HairlineAlpha, which carries the
                    ' factory's per-strength alpha floor, applied through ColorMath.WithAlpha.
                    Dim hairlineColor As SkiaSharp.SKColor = ColorMath.WithAlpha(spec.HairlineColor, spec.HairlineAlpha)
                    DrawStroke(canvas, mr, mrRadius, Math.Max(1.0F, spec.HairlineStrokePx), hairlineColor)
                End If
            End If
        End Sub

        ' ── Glow ─────────────────────────────────────────────────────────────

        Private Shared Sub DrawGlow(
            canvas As SkiaSharp.SKCanvas,
            rect As SkiaSharp.SKRect,
            radiusPx As Single,
            dpi As Single,
            spec As DRAVOLIOSurfaceFrameBorderSpec
        )
            If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            ' Glow sits slightly inside the base edge.
            Dim glowInset As Single = Math.Max(0.5F, 0.35F * dpi)
            ' Glow inset is max(0.5, 0.35 times dpi), for example 0.525px at dpi 1.5, and the
            ' corner radius is reduced by the same amount.
            Dim gr As SkiaSharp.SKRect = InsetRect(rect, glowInset)
            If gr.Width <= 1.0F OrElse gr.Height <= 1.0F Then Return
            Dim glowRadius As Single = ResolveInsetRadius(radiusPx, glowInset)
            ' Glow alpha is the fixed per-level GlowAlpha; the glow color's own alpha only gates,
            ' in Draw, whether the glow is drawn at all.
            Dim glowColor As SkiaSharp.SKColor = ColorMath.WithAlpha(spec.GlowColor, spec.GlowAlpha)

            Using p As New SkiaSharp.SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SkiaSharp.SKPaintStyle.Stroke,
        .StrokeWidth = Math.Max(0.5F, spec.GlowStrokePx),
        .Color = glowColor}
                ' A blur filter is created only when sigma exceeds 0.01; otherwise the paint gets
                ' Nothing and the glow is a plain stroke. The filter is disposed right after the
                ' single DrawRoundRect call that uses it.
                Using blur As SkiaSharp.SKImageFilter = If(spec.GlowBlurSigmaPx > 0.01F, SkiaSharp.SKImageFilter.CreateBlur(spec.GlowBlurSigmaPx, spec.GlowBlurSigmaPx), Nothing)
                    p.ImageFilter = blur
                    canvas.DrawRoundRect(gr, glowRadius, glowRadius, p)
                End Using
            End Using
        End Sub

        ' ── Stroke ───────────────────────────────────────────────────────────

        Private Shared Sub DrawStroke(
            canvas As SkiaSharp.SKCanvas,
            rect As SkiaSharp.SKRect,
            radiusPx As Single,
            strokePx As Single,
            color As SkiaSharp.SKColor
        )
            If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            ' Fully transparent colors return before any paint is allocated.
            If color.Alpha = 0 Then Return

            Using p As New SkiaSharp.SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SkiaSharp.SKPaintStyle.Stroke,
        .StrokeWidth = Math.Max(0.5F, strokePx),
        .Color = color}
                canvas.DrawRoundRect(rect, radiusPx, radiusPx, p)
            End Using
        End Sub

        ' ── Shared geometry helpers ──────────────────────────────────────────

        Private Shared Function InsetRect(r As SkiaSharp.SKRect, inset As Single) As SkiaSharp.SKRect
            ' No normalization happens here: an inset larger than half the width or height yields
            ' a negative-size rect, which every caller rejects through its greater-than-1 check.
            Return New SkiaSharp.SKRect(r.Left + inset, r.Top + inset, r.Right - inset, r.Bottom - inset)
        End Function

        ''' <summary>
        ''' The radius never drops below 1px: base 3 with inset 2.5 gives max(1, 0.5) = 1 before
        ''' SafeRadius.
        ''' </summary>
        Private Shared Function ResolveInsetRadius(baseRadiusPx As Single, insetPx As Single) As Single
            ' Keeps the inset border visually concentric with the base shape.
            Return PixelSnap.SafeRadius(Math.Max(1.0F, baseRadiusPx - insetPx))
        End Function

        ''' <summary>
        ''' Only flips the flag, since nothing is held to release; repeated calls return at once.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
        End Sub

    End Class

End Namespace
