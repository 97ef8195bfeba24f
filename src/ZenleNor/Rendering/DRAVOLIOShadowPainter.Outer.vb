' Entry points for contract-driven shadow painting, plus the single-layer outer shadow and the
' inner halo. Each contract-driven paint follows the same chain. The theme overload resolves a
' base color with ResolveShadowBase and a spec from the resolver. The middle overload derives the
' base rect and pixel radius from the contract. The pixel overload does the drawing. The outer
' shadow keeps its own cached bitmap in _img and the _last* keys, rebuilt by RebuildOuter with
' _buildFill, while the halo is drawn straight to the canvas on every call with _haloPaint.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Theming
Imports ZenleNor.General
Imports ZenleNor.Values.Color

Namespace ZenleNor.Rendering
    Partial Friend NotInheritable Class DRAVOLIOShadowPainter
        Implements IDisposable

        ''' <summary>
        ''' Theme overload: it throws on a null contract before checking disposal, then resolves the
        ''' color and spec and hands off. A null surfaceTheme falls back to the default shadow base.
        ''' </summary>
        Friend Sub DrawShadow(canvas As SKCanvas,
                              r As SKRect,
                              contract As DRAVOLIOResolvedComponentContract,
                              dpi As Single,
                              surfaceTheme As IMASFoundationSurfaceTheme)

            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Dim shadowBase As SKColor = ResolveShadowBase(surfaceTheme)
            Dim spec As DRAVOLIOShadowSpec =
                ZenleNor.Architecture.DRAVOLIOShadowResolver.ResolveOuter(contract)

            DrawShadow(canvas, r, contract, dpi, shadowBase, spec)
        End Sub

        Friend Sub DrawShadow(canvas As SKCanvas,
                              r As SKRect,
                              contract As DRAVOLIOResolvedComponentContract,
                              dpi As Single,
                              shadowBase As SKColor,
                              spec As DRAVOLIOShadowSpec)

            ' The order matters: a disposed painter or a null canvas exits quietly even when the
            ' contract is null, and a null contract throws only once those checks pass.
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)

            Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics
            Dim baseRect As SKRect
            ' When TryResolveBaseRect fails nothing is drawn; metrics only receives an output and
            ' is not used here.
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, metrics, baseRect) Then Exit Sub

            ' The radius is resolved from the contract against the base rect rather than r, and
            ' the pixel overload then draws around that base rect.
            Dim radiusPx As Single = ZenleNor.Architecture.DRAVOLIORadiusResolver.ResolveShadowPx(contract, baseRect, dpi)
            DrawShadow(canvas, baseRect, radiusPx, dpi, shadowBase, spec)
        End Sub

        ''' <summary>
        ''' Layered counterpart of the theme DrawShadow overload, resolving a
        ''' DRAVOLIOLayeredShadowSpec from the contract.
        ''' </summary>
        Friend Sub DrawLayeredShadow(canvas As SKCanvas,
                                     r As SKRect,
                                     contract As DRAVOLIOResolvedComponentContract,
                                     dpi As Single,
                                     surfaceTheme As IMASFoundationSurfaceTheme)

            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Dim shadowBase As SKColor = ResolveShadowBase(surfaceTheme)
            Dim spec As DRAVOLIOLayeredShadowSpec =
                ZenleNor.Architecture.DRAVOLIOShadowResolver.ResolveLayered(contract)

            DrawLayeredShadow(canvas, r, contract, dpi, shadowBase, spec)
        End Sub

        ''' <summary>
        ''' Same validation and geometry chain as the contract DrawShadow, ending in the pixel
        ''' DrawLayeredShadow.
        ''' </summary>
        Friend Sub DrawLayeredShadow(canvas As SKCanvas,
                                     r As SKRect,
                                     contract As DRAVOLIOResolvedComponentContract,
                                     dpi As Single,
                                     shadowBase As SKColor,
                                     spec As DRAVOLIOLayeredShadowSpec)

            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)

            Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics
            Dim baseRect As SKRect
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, metrics, baseRect) Then Exit Sub

            Dim radiusPx As Single = ZenleNor.Architecture.DRAVOLIORadiusResolver.ResolveShadowPx(contract, baseRect, dpi)
            DrawLayeredShadow(canvas, baseRect, radiusPx, dpi, shadowBase, spec)
        End Sub

        ''' <summary>
        ''' Card counterpart; secondary selects which card spec the resolver returns.
        ''' </summary>
        Friend Sub DrawCardShadow(canvas As SKCanvas,
                                  r As SKRect,
                                  contract As DRAVOLIOResolvedComponentContract,
                                  dpi As Single,
                                  surfaceTheme As IMASFoundationSurfaceTheme,
                                  Optional secondary As Boolean = False)

            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Dim shadowBase As SKColor = ResolveShadowBase(surfaceTheme)
            Dim spec As DRAVOLIOCardShadowSpec =
                ZenleNor.Architecture.DRAVOLIOShadowResolver.ResolveCard(contract, secondary)

            DrawCardShadow(canvas, r, contract, dpi, shadowBase, spec)
        End Sub

        ''' <summary>
        ''' Same chain as the other contract overloads, ending in the pixel DrawCardShadow.
        ''' </summary>
        Friend Sub DrawCardShadow(canvas As SKCanvas,
                                  r As SKRect,
                                  contract As DRAVOLIOResolvedComponentContract,
                                  dpi As Single,
                                  shadowBase As SKColor,
                                  spec As DRAVOLIOCardShadowSpec)

            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)

            Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics
            Dim baseRect As SKRect
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, metrics, baseRect) Then Exit Sub

            Dim radiusPx As Single = ZenleNor.Architecture.DRAVOLIORadiusResolver.ResolveShadowPx(contract, baseRect, dpi)
            DrawCardShadow(canvas, baseRect, radiusPx, dpi, shadowBase, spec)
        End Sub

        ''' <summary>
        ''' Single-layer outer shadow whose cache check is inline rather than in a separate Ensure
        ''' method. It exits after disposal, for a null canvas, for a rect 1 px or narrower, for
        ''' zero alpha, or for a sigma of 0.001 dip or less.
        ''' </summary>
        Friend Sub DrawShadow(canvas As SKCanvas,
                              r As SKRect,
                              radiusPx As Single,
                              dpi As Single,
                              shadowBase As SKColor,
                              spec As DRAVOLIOShadowSpec)

            If _disposed OrElse canvas Is Nothing OrElse
               r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)

            If spec.Alpha = 0 OrElse spec.SigmaDip <= 0.001F Then Exit Sub

            Dim w As Integer = Math.Max(1, CInt(r.Width))
            Dim h As Integer = Math.Max(1, CInt(r.Height))

            ' Floats are keyed in hundredths after CInt rounding; e.g. a 6 dip sigma at dpi 1.25
            ' is 7.5 px, which keys as 750.
            Dim dpi100 As Integer = CInt(dpi * 100.0F)
            Dim rad100 As Integer = CInt(radiusPx * 100.0F)

            Dim sigmaPx As Single = spec.SigmaDip * dpi
            Dim offYPx As Single = spec.OffsetYDip * dpi

            Dim sig100 As Integer = CInt(sigmaPx * 100.0F)
            Dim off100 As Integer = CInt(offYPx * 100.0F)

            Dim a As Integer = spec.Alpha
            ' The color is cleaned with a saturation cap of 0.14 before the comparison, so two
            ' inputs that clean to the same color share one bitmap.
            Dim cleanBase As SKColor = CleanShadowColor(shadowBase, 0.14F)

            Dim dirty As Boolean =
                (_img Is Nothing) OrElse
                (w <> _lastW) OrElse (h <> _lastH) OrElse
                (dpi100 <> _lastDpi100) OrElse (rad100 <> _lastRadius100) OrElse
                (_lastBase <> cleanBase) OrElse
                (sig100 <> _lastSigma100) OrElse (off100 <> _lastOffY100) OrElse
                (_lastAlpha <> a)

            ' Keys are saved only after RebuildOuter returns, and the -1 initial keys plus a null
            ' _img force the first build. PadMinPx and PadSigmaMul are not keys.
            If dirty Then
                RebuildOuter(w, h, radiusPx, dpi, cleanBase, spec)

                _lastW = w
                _lastH = h
                _lastDpi100 = dpi100
                _lastRadius100 = rad100
                _lastBase = cleanBase
                _lastSigma100 = sig100
                _lastOffY100 = off100
                _lastAlpha = a
            End If

            If _img Is Nothing Then Exit Sub
            ' The bitmap holds the shape at (pad, pad) with the offset baked in, so shifting by
            ' _pad aligns it with r and _offsetY stays 0.
            canvas.DrawImage(_img, r.Left - _pad, r.Top - _pad + _offsetY, CType(Nothing, SKPaint))
        End Sub

        ''' <summary>
        ''' Overhang for layout that matches RebuildOuter's padding, plus ceil(offset, floored at 0)
        ''' + 1. Example: sigma 6 dip and offset 3 dip at dpi 1, with multiplier 3.1 and PadMinPx
        ''' 10, give max(10, 19 + 3) + 4 = 26. It returns 0 for zero alpha or a negligible sigma.
        ''' </summary>
        Friend Shared Function ComputeOuterShadowPadPx(dpi As Single, spec As DRAVOLIOShadowSpec) As Single
            dpi = PixelSnap.SafeDpi(dpi)

            If spec.SigmaDip <= 0.001F OrElse spec.Alpha = 0 Then Return 0.0F

            Dim sigmaPx As Single = spec.SigmaDip * dpi
            Dim offYPx As Single = spec.OffsetYDip * dpi
            Return Math.Max(spec.PadMinPx, CSng(Math.Ceiling(sigmaPx * spec.PadSigmaMul)) + 3.0F) +
                   (CSng(Math.Ceiling(Math.Max(0.0F, offYPx))) + 1.0F)
        End Function

        ''' <summary>
        ''' Resolves the outer spec from a validated contract and defers to the overload above; a
        ''' null contract throws.
        ''' </summary>
        Friend Shared Function ComputeOuterShadowPadPx(contract As DRAVOLIOResolvedComponentContract,
                                                       dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Dim spec As DRAVOLIOShadowSpec = ZenleNor.Architecture.DRAVOLIOShadowResolver.ResolveOuter(contract)
            Return ComputeOuterShadowPadPx(dpi, spec)
        End Function

        ''' <summary>
        ''' Draws a soft stroked ring just inside r, directly on the canvas with no cache. The
        ''' stroke is at least 1 px and the inset at least 0.5 px, while the blur sigma is sigmaDip
        ''' × dpi with no floor. Example with the defaults at dpi 2: stroke 1.9 px, inset 2.3 px,
        ''' sigma 6 px, alpha 12. Rects 2 px or smaller are skipped both before and after the inset.
        ''' </summary>
        Friend Sub DrawInnerHalo(canvas As SKCanvas,
                                 r As SKRect,
                                 radiusPx As Single,
                                 dpi As Single,
                                 shadowBase As SKColor,
                                 Optional alpha As Byte = 12,
                                 Optional sigmaDip As Single = 3.0F,
                                 Optional strokeDip As Single = 0.95F,
                                 Optional insetDip As Single = 1.15F)

            If _disposed OrElse canvas Is Nothing OrElse
               r.Width <= 2.0F OrElse r.Height <= 2.0F Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)

            ' Only the cleaned RGB is used; the alpha argument replaces the color's alpha.
            Dim haloColor As SKColor = CleanShadowColor(shadowBase, 0.12F)
            Dim strokePx As Single = Math.Max(1.0F, strokeDip * dpi)
            Dim insetPx As Single = Math.Max(0.5F, insetDip * dpi)

            Dim rr As SKRect = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(r, insetPx))
            If rr.Width <= 2.0F OrElse rr.Height <= 2.0F Then Exit Sub

            ' The corner radius is recomputed for the inset distance through
            ' CornerRadii.ResolveInsetRadiusPx rather than reusing radiusPx unchanged.
            Dim haloRadiusPx As Single = CornerRadii.ResolveInsetRadiusPx(radiusPx, insetPx)

            _haloPaint.StrokeWidth = strokePx
            _haloPaint.BlendMode = SKBlendMode.SrcOver

            _haloPaint.Color = New SKColor(haloColor.Red, haloColor.Green, haloColor.Blue, alpha)
            Using haloBlur As SKMaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigmaDip * dpi)
                _haloPaint.MaskFilter = haloBlur

                canvas.DrawRoundRect(rr, haloRadiusPx, haloRadiusPx, _haloPaint)

                ' The mask filter is detached before the Using disposes it, so the shared
                ' _haloPaint never keeps a disposed filter.
                _haloPaint.MaskFilter = Nothing
            End Using
            _haloPaint.BlendMode = SKBlendMode.SrcOver
        End Sub

        ''' <summary>
        ''' Contract overload: it validates like the other contract overloads but with a 2 px size
        ''' threshold. It resolves the base rect, radius and shadow base, and forwards all tuning
        ''' arguments unchanged.
        ''' </summary>
        Friend Sub DrawInnerHalo(canvas As SKCanvas,
                                 r As SKRect,
                                 contract As DRAVOLIOResolvedComponentContract,
                                 dpi As Single,
                                 surfaceTheme As IMASFoundationSurfaceTheme,
                                 Optional alpha As Byte = 12,
                                 Optional sigmaDip As Single = 3.0F,
                                 Optional strokeDip As Single = 0.95F,
                                 Optional insetDip As Single = 1.15F)

            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 2.0F OrElse r.Height <= 2.0F Then Exit Sub

            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)

            Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics
            Dim baseRect As SKRect
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, metrics, baseRect) Then Exit Sub

            Dim radiusPx As Single = ZenleNor.Architecture.DRAVOLIORadiusResolver.ResolveShadowPx(contract, baseRect, dpi)
            Dim shadowBase As SKColor = ResolveShadowBase(surfaceTheme)
            DrawInnerHalo(canvas, baseRect, radiusPx, dpi, shadowBase, alpha, sigmaDip, strokeDip, insetDip)
        End Sub

        ''' <summary>
        ''' Renders the single blurred shape into a new bitmap. Padding per side is max(PadMinPx,
        ''' ceil(sigma px × PadSigmaMul) + 3), and the height also gains the downward offset
        ''' (negative counts as 0) plus 3.
        ''' </summary>
        Private Sub RebuildOuter(w As Integer, h As Integer, radiusPx As Single, dpi As Single,
                         shadowBase As SKColor, s As DRAVOLIOShadowSpec)

            SafeDisposeImage(_img)

            Dim sigmaPx As Single = s.SigmaDip * dpi
            Dim offYPx As Single = s.OffsetYDip * dpi
            Dim shadowA As Byte = s.Alpha

            Dim padPx As Integer =
                Math.Max(s.PadMinPx, CInt(Math.Ceiling(sigmaPx * s.PadSigmaMul)) + 3)

            Dim outW As Integer = w + padPx * 2
            ' Example: a 100 × 40 rect with sigma 6 px, multiplier 3.1 and offset 3 px gives pad
            ' 22 and an image of 144 × (40 + 44 + 3 + 3) = 144 × 90.
            Dim outH As Integer = h + padPx * 2 + CInt(Math.Ceiling(Math.Max(0.0F, offYPx))) + 3

            Using ss As SKSurface = SKSurface.Create(New SKImageInfo(outW, outH))
                Dim c As SKCanvas = ss.Canvas

                c.Clear(ZenleNor.Values.Color.Core.Transparent)

                _buildFill.BlendMode = SKBlendMode.SrcOver
                _buildFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, shadowA)
                Using buildBlur As SKMaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigmaPx)
                    _buildFill.MaskFilter = buildBlur

                    ' The shape's top-left sits at (pad, pad + offset), so a negative offset moves
                    ' it up into the top padding.
                    Dim rr As SKRect = PixelSnap.SnapRectHalf(
                        New SKRect(padPx, padPx + offYPx,
                                   padPx + w, padPx + offYPx + h))

                    c.DrawRoundRect(rr, radiusPx, radiusPx, _buildFill)

                    _buildFill.MaskFilter = Nothing
                End Using
                _buildFill.BlendMode = SKBlendMode.SrcOver

                ' The snapshot stays usable after the surface is disposed at End Using.
                _img = ss.Snapshot()
            End Using

            _pad = padPx
            ' _offsetY stays 0 because the offset is drawn into the bitmap itself.
            _offsetY = 0
        End Sub

    End Class


End Namespace
