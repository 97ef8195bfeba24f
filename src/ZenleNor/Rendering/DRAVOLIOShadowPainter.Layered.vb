' Paints a two-layer blurred shadow around a rounded rectangle from a layered spec. It uses a
' bitmap cache separate from the card and outer caches, so one painter can serve all three kinds
' without them evicting each other. LayeredSpec_FromThemeIdle derives a second, tighter layer from
' a theme's idle values. DrawLayeredShadow cleans the color, EnsureLayeredCache compares keys
' scaled to hundredths, and RebuildLayered renders both layers with blur and offset padding.
' ComputeLayeredShadowPadPx gives layout the matching overhang, and the flow mirrors the card path
' apart from the spec type, the fields used and a saturation cap of 0.13.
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
        ''' Builds a spec from the idle theme values: layer A copies them, and layer B is derived
        ''' from A as a tighter, closer, fainter layer. Example: sigma 10 dip, offset 4 dip and
        ''' alpha 40 give B a sigma of 4.2, an offset of 1.52 and an alpha of CInt(31.2) = 31. A
        ''' null theme yields all-zero layers, which DrawLayeredShadow and ComputeLayeredShadowPadPx
        ''' treat as nothing to draw.
        ''' </summary>
        Friend Shared Function LayeredSpec_FromThemeIdle(t As IMASLayeredShadowTheme,
                                                         Optional padMinPx As Integer = 10,
                                                         Optional padSigmaMul As Single = 3.1F) As DRAVOLIOLayeredShadowSpec

            If t Is Nothing Then
                Return New DRAVOLIOLayeredShadowSpec() With {
                    .SigmaA_Dip = 0.0F, .AlphaA = 0, .OffY_A_Dip = 0.0F,
                    .SigmaB_Dip = 0.0F, .AlphaB = 0, .OffY_B_Dip = 0.0F,
                    .PadMinPx = padMinPx, .PadSigmaMul = padSigmaMul
                }
            End If

            Dim sigA As Single = t.SigmaDipIdle
            Dim offA As Single = t.OffsetDipIdle
            Dim alA As Byte = t.AlphaIdle

            ' B's sigma is floored at 1 dip, so a theme with zero idle sigma but nonzero alpha
            ' still draws layer B.
            Dim sigB As Single = Math.Max(1.0F, sigA * 0.42F)
            Dim offB As Single = Math.Max(0.0F, offA * 0.38F)
            ' Byte times Single widens to Single, and CInt rounds to nearest before the byte
            ' conversion.
            Dim alBInt As Integer = CInt(alA * 0.78F)
            If alBInt > 255 Then alBInt = 255
            Dim alB As Byte = CByte(alBInt)

            Return New DRAVOLIOLayeredShadowSpec() With {
                .SigmaA_Dip = sigA, .AlphaA = alA, .OffY_A_Dip = offA,
                .SigmaB_Dip = sigB, .AlphaB = alB, .OffY_B_Dip = offB,
                .PadMinPx = padMinPx, .PadSigmaMul = padSigmaMul
            }
        End Function

        ''' <summary>
        ''' Follows the pixel DrawCardShadow step for step: early exits, dpi and radius sanitizing,
        ''' color cleaning, cache check, then one DrawImage shifted by the padding.
        ''' </summary>
        Friend Sub DrawLayeredShadow(canvas As SKCanvas,
                                     r As SKRect,
                                     radiusPx As Single,
                                     dpi As Single,
                                     shadowBase As SKColor,
                                     spec As DRAVOLIOLayeredShadowSpec)

            If _disposed OrElse canvas Is Nothing OrElse
               r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)

            If spec.AlphaA = 0 AndAlso spec.AlphaB = 0 Then Exit Sub
            If spec.SigmaA_Dip <= 0.001F AndAlso spec.SigmaB_Dip <= 0.001F Then Exit Sub

            ' The saturation cap here is 0.13, against 0.12 for cards, and the cleaned color is
            ' the one the cache keys on.
            shadowBase = CleanShadowColor(shadowBase, 0.13F)

            EnsureLayeredCache(r, radiusPx, dpi, shadowBase, spec)

            If _layerImg Is Nothing Then Exit Sub
            ' The bitmap holds the shape at (pad, pad), so subtracting _layerPad aligns it with r.
            ' Layer offsets are baked into the bitmap, which leaves _layerOffsetY at 0.
            canvas.DrawImage(_layerImg, r.Left - _layerPad, r.Top - _layerPad + _layerOffsetY, CType(Nothing, SKPaint))
        End Sub

        ''' <summary>
        ''' Overhang for layout: max(PadMinPx, ceil(largest pixel sigma × PadSigmaMul) + 3), plus
        ''' ceil(largest offset, floored at 0) + 1. Example at dpi 1: sigmas 8 and 3.36, offsets 4
        ''' and 1.52, multiplier 3.1 and PadMinPx 10 give max(10, 25 + 3) + 5 = 33. It returns 0
        ''' whenever DrawLayeredShadow would draw nothing.
        ''' </summary>
        Friend Shared Function ComputeLayeredShadowPadPx(dpi As Single, spec As DRAVOLIOLayeredShadowSpec) As Single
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
        ''' Resolves the layered spec from a validated contract and defers to the overload above; a
        ''' null contract throws.
        ''' </summary>
        Friend Shared Function ComputeLayeredShadowPadPx(contract As DRAVOLIOResolvedComponentContract,
                                                         dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Dim spec As DRAVOLIOLayeredShadowSpec = ZenleNor.Architecture.DRAVOLIOShadowResolver.ResolveLayered(contract)
            Return ComputeLayeredShadowPadPx(dpi, spec)
        End Function

        ''' <summary>
        ''' Cache check keyed on the rounded integer size and on hundredths of dpi, radius, each
        ''' layer's pixel sigma and offset, plus the color and both alphas. PadMinPx and PadSigmaMul
        ''' are not keys. A null image forces a rebuild, and the keys are stored only after
        ''' RebuildLayered returns.
        ''' </summary>
        Private Sub EnsureLayeredCache(r As SKRect, radiusPx As Single, dpi As Single,
                                       shadowBase As SKColor, spec As DRAVOLIOLayeredShadowSpec)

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

            Dim dirty As Boolean =
                (_layerImg Is Nothing) OrElse
                (w <> _layerLastW) OrElse (h <> _layerLastH) OrElse
                (dpi100 <> _layerLastDpi100) OrElse (rad100 <> _layerLastRadius100) OrElse
                (_layerLastBase <> shadowBase) OrElse
                (sigA100 <> _layerLastSigA100) OrElse (offA100 <> _layerLastOffA100) OrElse
                (_layerLastAlA <> spec.AlphaA) OrElse
                (sigB100 <> _layerLastSigB100) OrElse (offB100 <> _layerLastOffB100) OrElse
                (_layerLastAlB <> spec.AlphaB)

            If dirty Then
                RebuildLayered(w, h, radiusPx, dpi, shadowBase, spec)

                _layerLastW = w
                _layerLastH = h
                _layerLastDpi100 = dpi100
                _layerLastRadius100 = rad100
                _layerLastBase = shadowBase
                _layerLastSigA100 = sigA100
                _layerLastOffA100 = offA100
                _layerLastAlA = spec.AlphaA
                _layerLastSigB100 = sigB100
                _layerLastOffB100 = offB100
                _layerLastAlB = spec.AlphaB
            End If
        End Sub

        ''' <summary>
        ''' Releases the old bitmap, then renders A and then B onto a transparent surface w + 2·pad
        ''' wide and h + 2·pad + ceil(largest offset) + 3 high. A layer is skipped when its alpha is
        ''' zero or its pixel sigma is 0.001 or less.
        ''' </summary>
        Private Sub RebuildLayered(w As Integer, h As Integer, radiusPx As Single, dpi As Single,
                                   shadowBase As SKColor, s As DRAVOLIOLayeredShadowSpec)

            SafeDisposeImage(_layerImg)

            Dim sigA As Single = s.SigmaA_Dip * dpi
            Dim offA As Single = s.OffY_A_Dip * dpi

            Dim sigB As Single = s.SigmaB_Dip * dpi
            Dim offB As Single = s.OffY_B_Dip * dpi

            Dim sigMax As Single = Math.Max(sigA, sigB)
            Dim offMax As Single = Math.Max(offA, offB)

            ' Example: sigma 8 dip at dpi 1 with multiplier 3.1 gives ceil(24.8) + 3 = 28 px per
            ' side, unless PadMinPx is larger.
            Dim padPx As Integer =
                Math.Max(s.PadMinPx, CInt(Math.Ceiling(sigMax * s.PadSigmaMul)) + 3)

            Dim outW As Integer = w + padPx * 2
            Dim outH As Integer = h + padPx * 2 + CInt(Math.Ceiling(offMax)) + 3

            Using ss As SKSurface = SKSurface.Create(New SKImageInfo(outW, outH))
                Dim c As SKCanvas = ss.Canvas
                c.Clear(ZenleNor.Values.Color.Core.Transparent)

                If s.AlphaA <> 0 AndAlso sigA > 0.001F Then
                    _tmpFill.BlendMode = SKBlendMode.SrcOver
                    _tmpFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, s.AlphaA)
                    Dim mfA As SKMaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigA)
                    _tmpFill.MaskFilter = mfA

                    Dim rrA As SKRect = PixelSnap.SnapRectHalf(
                        New SKRect(padPx, padPx + offA,
                                   padPx + w, padPx + offA + h))

                    c.DrawRoundRect(rrA, radiusPx, radiusPx, _tmpFill)
                    ' Detached before disposal because _tmpFill is shared with the card rebuild.
                    _tmpFill.MaskFilter = Nothing
                    mfA.Dispose()
                End If

                If s.AlphaB <> 0 AndAlso sigB > 0.001F Then
                    _tmpFill.BlendMode = SKBlendMode.SrcOver
                    _tmpFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, s.AlphaB)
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
                ' The snapshot keeps the pixels after the surface is disposed at End Using.
                _layerImg = ss.Snapshot()
            End Using

            ' _layerPad tells DrawLayeredShadow where the shape sits inside the bitmap.
            _layerPad = padPx
            _layerOffsetY = 0
        End Sub

    End Class


End Namespace
