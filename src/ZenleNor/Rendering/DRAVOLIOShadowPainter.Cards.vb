' Paints a two-layer blurred drop shadow under a rounded card and caches the result as a bitmap,
' so repeated paints cost one DrawImage. DrawCardShadow validates its input and cleans the color.
' It then asks EnsureCardCache whether any key has changed; keys are floats rounded to hundredths.
' Only on a change does RebuildCard render both layers into an offscreen surface padded for blur
' spread and vertical offset. ComputeCardShadowPadPx gives layout the overhang to reserve without
' painting, and the Shared helpers at the end draw uncached one-off shadows straight to a canvas
' without touching instance state.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Theming
Imports ZenleNor.General
Imports ZenleNor.Values.Color

Namespace ZenleNor.Rendering
    Partial Friend NotInheritable Class DRAVOLIOShadowPainter
        Implements IDisposable

        ''' <summary>
        ''' Draws the cached card shadow so its unblurred shape lines up with r. It exits without
        ''' drawing after disposal, for a null canvas, or for a rect 1 px or narrower in either
        ''' direction. It also exits when both layer alphas are zero, or when both sigmas are at or
        ''' below 0.001 dip. The dpi value acts as a multiplier from dip to pixels throughout.
        ''' </summary>
        Friend Sub DrawCardShadow(canvas As SKCanvas,
                                  r As SKRect,
                                  radiusPx As Single,
                                  dpi As Single,
                                  shadowBase As SKColor,
                                  spec As DRAVOLIOCardShadowSpec)

            If _disposed OrElse canvas Is Nothing OrElse
               r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)

            If spec.AlphaA = 0 AndAlso spec.AlphaB = 0 Then Exit Sub
            If spec.SigmaA_Dip <= 0.001F AndAlso spec.SigmaB_Dip <= 0.001F Then Exit Sub

            ' The color becomes a dark, opaque, low-saturation tone with saturation capped at
            ' 0.12. Only its RGB is used later, because each layer supplies its own alpha. The
            ' cleaned color is also what the cache compares.
            shadowBase = CleanShadowColor(shadowBase, 0.12F)

            EnsureCardCache(r, radiusPx, dpi, shadowBase, spec)

            If _cardImg Is Nothing Then Exit Sub
            ' The bitmap holds the card shape at (pad, pad), so shifting back by _cardPad places
            ' it on r; e.g. r.Left 100 with pad 41 draws at x 59. Layer offsets are baked into the
            ' bitmap, which leaves _cardOffsetY at 0. The Nothing paint selects the overload that
            ' draws the image unmodified.
            canvas.DrawImage(_cardImg, r.Left - _cardPad, r.Top - _cardPad + _cardOffsetY, CType(Nothing, SKPaint))
        End Sub

        ''' <summary>
        ''' Decides whether the cached bitmap still matches the request. Float inputs are compared
        ''' as integers scaled by 100, so dpi 1.25 and 1.2504 both key as 125 and share one bitmap.
        ''' PadMinPx and PadSigmaMul are not part of the key, so a spec differing only in those
        ''' reuses the old bitmap.
        ''' </summary>
        Private Sub EnsureCardCache(r As SKRect, radiusPx As Single, dpi As Single,
                                    shadowBase As SKColor, spec As DRAVOLIOCardShadowSpec)

            ' CInt rounds to nearest with ties to even, so a 120.5 px wide rect gives a 120 px
            ' bitmap width and 121.5 gives 122; the result is never below 1.
            Dim w As Integer = Math.Max(1, CInt(r.Width))
            Dim h As Integer = Math.Max(1, CInt(r.Height))

            Dim dpi100 As Integer = CInt(dpi * 100.0F)
            Dim rad100 As Integer = CInt(radiusPx * 100.0F)

            Dim sigA As Single = spec.SigmaA_Dip * dpi
            Dim offA As Single = spec.OffY_A_Dip * dpi
            Dim sigB As Single = spec.SigmaB_Dip * dpi
            Dim offB As Single = spec.OffY_B_Dip * dpi

            Dim sigA100 As Integer = CInt(sigA * 100.0F)
            Dim offA100 As Integer = CInt(offA * 100.0F)
            Dim sigB100 As Integer = CInt(sigB * 100.0F)
            Dim offB100 As Integer = CInt(offB * 100.0F)

            ' A null image forces a rebuild regardless of the stored keys. This covers the first
            ' call, since the keys start at -1, and any call after SafeDisposeImage cleared the
            ' field.
            Dim dirty As Boolean =
                (_cardImg Is Nothing) OrElse
                (w <> _cardLastW) OrElse (h <> _cardLastH) OrElse
                (dpi100 <> _cardLastDpi100) OrElse (rad100 <> _cardLastRadius100) OrElse
                (_cardLastBase <> shadowBase) OrElse
                (sigA100 <> _cardLastSigA100) OrElse (offA100 <> _cardLastOffA100) OrElse
                (_cardLastAlA <> spec.AlphaA) OrElse
                (sigB100 <> _cardLastSigB100) OrElse (offB100 <> _cardLastOffB100) OrElse
                (_cardLastAlB <> spec.AlphaB)

            ' Keys are written only after RebuildCard returns. If it throws, the keys stay as they
            ' were and _cardImg is already cleared, so the next call tries again.
            If dirty Then
                RebuildCard(w, h, radiusPx, dpi, shadowBase, spec)

                _cardLastW = w
                _cardLastH = h
                _cardLastDpi100 = dpi100
                _cardLastRadius100 = rad100
                _cardLastBase = shadowBase
                _cardLastSigA100 = sigA100
                _cardLastOffA100 = offA100
                _cardLastAlA = spec.AlphaA
                _cardLastSigB100 = sigB100
                _cardLastOffB100 = offB100
                _cardLastAlB = spec.AlphaB
            End If
        End Sub

        ''' <summary>
        ''' Renders both layers into a new transparent bitmap sized for blur spread and downward
        ''' offset. The old image is released first, and the field stays null until Snapshot
        ''' succeeds.
        ''' </summary>
        Private Sub RebuildCard(w As Integer, h As Integer, radiusPx As Single, dpi As Single,
                                shadowBase As SKColor, spec As DRAVOLIOCardShadowSpec)

            SafeDisposeImage(_cardImg)

            Dim sigA As Single = spec.SigmaA_Dip * dpi
            Dim offA As Single = spec.OffY_A_Dip * dpi

            Dim sigB As Single = spec.SigmaB_Dip * dpi
            Dim offB As Single = spec.OffY_B_Dip * dpi

            Dim sigMax As Single = Math.Max(sigA, sigB)
            Dim offMax As Single = Math.Max(offA, offB)

            ' Padding on every side covers the blur tail: ceil(largest pixel sigma × PadSigmaMul)
            ' + 3, never below PadMinPx. Example: SigmaA 8 dip at dpi 1.5 is 12 px; with
            ' multiplier 3.1 that is ceil(37.2) + 3 = 41, which beats a PadMinPx of 10.
            Dim padPx As Integer = Math.Max(spec.PadMinPx, CInt(Math.Ceiling(sigMax * spec.PadSigmaMul)) + 3)

            Dim outW As Integer = w + padPx * 2
            ' Height also gains the larger layer offset plus 3 px, so a shape pushed 6 px down
            ' keeps its full blur room below. With pad 41 and a 6 px offset the height is h + 82 +
            ' 6 + 3.
            Dim outH As Integer = h + padPx * 2 + CInt(Math.Ceiling(offMax)) + 3

            Using ss As SKSurface = SKSurface.Create(New SKImageInfo(outW, outH))
                Dim c As SKCanvas = ss.Canvas
                c.Clear(ZenleNor.Values.Color.Core.Transparent)

                ' Layer A is painted first and layer B is composited over it with SrcOver. A layer
                ' is skipped when its alpha is zero or its pixel sigma is at or below 0.001, so a
                ' spec can use a single layer.
                If spec.AlphaA <> 0 AndAlso sigA > 0.001F Then
                    _tmpFill.BlendMode = SKBlendMode.SrcOver
                    ' Alpha comes from the spec; shadowBase contributes only its RGB.
                    _tmpFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, spec.AlphaA)
                    Dim mfA As SKMaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigA)
                    _tmpFill.MaskFilter = mfA

                    ' Each shape starts at the padding origin, moved down by its own layer offset,
                    ' and passes through PixelSnap.SnapRectHalf before the blurred fill.
                    Dim rrA As SKRect = PixelSnap.SnapRectHalf(
                        New SKRect(padPx, padPx + offA,
                                   padPx + w, padPx + offA + h))

                    c.DrawRoundRect(rrA, radiusPx, radiusPx, _tmpFill)
                    ' The mask filter is detached from the shared _tmpFill before it is disposed,
                    ' so the paint, which the layered rebuild also uses, never keeps a disposed
                    ' filter.
                    _tmpFill.MaskFilter = Nothing
                    mfA.Dispose()
                End If

                If spec.AlphaB <> 0 AndAlso sigB > 0.001F Then
                    _tmpFill.BlendMode = SKBlendMode.SrcOver
                    _tmpFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, spec.AlphaB)
                    Dim mfB As SKMaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigB)
                    _tmpFill.MaskFilter = mfB

                    Dim rrB As SKRect = PixelSnap.SnapRectHalf(
                        New SKRect(padPx, padPx + offB,
                                   padPx + w, padPx + offB + h))

                    c.DrawRoundRect(rrB, radiusPx, radiusPx, _tmpFill)
                    _tmpFill.MaskFilter = Nothing
                    mfB.Dispose()
                End If

                _tmpFill.BlendMode = SKBlendMode.SrcOver
                ' Snapshot captures the surface pixels as an image that remains usable after End
                ' Using disposes the surface.
                _cardImg = ss.Snapshot()
            End Using

            _cardPad = padPx
            ' The offset stays 0 because both layer offsets are already drawn into the bitmap.
            _cardOffsetY = 0
        End Sub

        ''' <summary>
        ''' Returns how far the card shadow can reach beyond the card, so layout can leave room
        ''' without creating a bitmap. It uses RebuildCard's padding formula and adds ceil(largest
        ''' offset, floored at 0) + 1. Example: sigmas 8 and 4 dip, offsets 4 and 2 dip, dpi 1.5,
        ''' multiplier 3.1, PadMinPx 10 give max(10, 38 + 3) + (6 + 1) = 48. It returns 0 for zero
        ''' alphas or negligible sigmas, the same cases in which DrawCardShadow draws nothing.
        ''' </summary>
        Friend Shared Function ComputeCardShadowPadPx(dpi As Single, spec As DRAVOLIOCardShadowSpec) As Single
            dpi = PixelSnap.SafeDpi(dpi)

            If spec.AlphaA = 0 AndAlso spec.AlphaB = 0 Then Return 0.0F
            If spec.SigmaA_Dip <= 0.001F AndAlso spec.SigmaB_Dip <= 0.001F Then Return 0.0F

            Dim sigA As Single = spec.SigmaA_Dip * dpi
            Dim sigB As Single = spec.SigmaB_Dip * dpi
            Dim offA As Single = spec.OffY_A_Dip * dpi
            Dim offB As Single = spec.OffY_B_Dip * dpi

            Dim sigMax As Single = Math.Max(sigA, sigB)
            Dim offMax As Single = Math.Max(offA, offB)

            Return Math.Max(spec.PadMinPx, CSng(Math.Ceiling(sigMax * spec.PadSigmaMul)) + 3.0F) +
                   (CSng(Math.Ceiling(Math.Max(0.0F, offMax))) + 1.0F)
        End Function

        ''' <summary>
        ''' Contract overload: it throws on a null contract and lets AssertConsumable validate it.
        ''' It then resolves the primary or secondary card spec the same way the contract-based
        ''' DrawCardShadow does.
        ''' </summary>
        Friend Shared Function ComputeCardShadowPadPx(contract As DRAVOLIOResolvedComponentContract,
                                              dpi As Single,
                                              Optional secondary As Boolean = False) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Dim spec As DRAVOLIOCardShadowSpec = ZenleNor.Architecture.DRAVOLIOShadowResolver.ResolveCard(contract, secondary)
            Return ComputeCardShadowPadPx(dpi, spec)
        End Function

        ' ============================================================
        '  STATIC BLUR SHADOW  (Contract-less utility)
        ' ============================================================

        Friend Shared Sub DrawImmediateBlurredRoundRectShadow(canvas As SKCanvas,
                                                              rectPx As SKRect,
                                                              radiusPx As Single,
                                                              sigmaPx As Single,
                                                              color As SKColor)
            ' Uncached: every call creates and disposes a new blur filter and paint.
            If canvas Is Nothing Then Exit Sub
            If rectPx.Width <= 1.0F OrElse rectPx.Height <= 1.0F Then Exit Sub
            If color.Alpha = 0 Then Exit Sub

            radiusPx = PixelSnap.SafeRadius(radiusPx)
            ' Sigma is floored at 0.01 px, so a zero or negative request still gives the blur
            ' filter a positive value.
            sigmaPx = Math.Max(0.01F, sigmaPx)

            ' An image filter blurs the painted result here, with equal horizontal and vertical
            ' sigma, instead of the mask filter the cached paths use. The color's own alpha is
            ' used as given.
            Using filter As SKImageFilter = SKImageFilter.CreateBlur(sigmaPx, sigmaPx)
                Using p As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = color,
                .ImageFilter = filter
            }
                    canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, p)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws an unblurred, antialiased rounded rectangle, with the same early exits as the
        ''' blurred helper.
        ''' </summary>
        Friend Shared Sub DrawFlatRoundRectShadow(canvas As SKCanvas,
                                          rectPx As SKRect,
                                          radiusPx As Single,
                                          color As SKColor)
            If canvas Is Nothing Then Exit Sub
            If rectPx.Width <= 1.0F OrElse rectPx.Height <= 1.0F Then Exit Sub
            If color.Alpha = 0 Then Exit Sub

            radiusPx = PixelSnap.SafeRadius(radiusPx)

            Using p As New SKPaint
                p.IsAntialias = True
                p.Style = SKPaintStyle.Fill
                p.Color = color

                canvas.DrawRoundRect(rectPx, radiusPx, radiusPx, p)
            End Using
        End Sub

        ''' <summary>
        ''' Unlike the other helpers, this one accepts any positive size and fills without
        ''' antialiasing, so edge pixels are either fully covered or left untouched.
        ''' </summary>
        Friend Shared Sub DrawFlatRectShadow(canvas As SKCanvas,
                                     rectPx As SKRect,
                                     color As SKColor)
            If canvas Is Nothing Then Exit Sub
            If rectPx.Width <= 0.0F OrElse rectPx.Height <= 0.0F Then Exit Sub
            If color.Alpha = 0 Then Exit Sub

            Using p As New SKPaint
                p.IsAntialias = False
                p.Style = SKPaintStyle.Fill
                p.Color = color

                canvas.DrawRect(rectPx, p)
            End Using
        End Sub

        ''' <summary>
        ''' Fills the antialiased ellipse inscribed in rectPx, with the same early exits as the
        ''' rounded-rect helpers.
        ''' </summary>
        Friend Shared Sub DrawFlatOvalShadow(canvas As SKCanvas,
                                     rectPx As SKRect,
                                     color As SKColor)
            If canvas Is Nothing Then Exit Sub
            If rectPx.Width <= 1.0F OrElse rectPx.Height <= 1.0F Then Exit Sub
            If color.Alpha = 0 Then Exit Sub

            Using p As New SKPaint
                p.IsAntialias = True
                p.Style = SKPaintStyle.Fill
                p.Color = color

                canvas.DrawOval(rectPx, p)
            End Using
        End Sub

    End Class


End Namespace
