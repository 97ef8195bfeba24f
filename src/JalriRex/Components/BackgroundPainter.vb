' Rasterizes a layered depth background into an offscreen image and keeps drawing that image until
' an input changes. Render converts the rectangle to integer width and height, and asks
' NeedsRebuild whether size, DPI, palette or any background or palette token differs from the last
' snapshot. It calls Rebuild only when something does. Rebuild first copies every input into the
' _cached fields. It then paints base fill, gradient, top glow, vignette, base noise and finally
' the tint/grain overlay, and the draw helpers read those snapshot fields rather than the theme.
' InvalidateCache resets the snapshot to sentinels and drops the image.
Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Theming
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Components

    ''' <summary>
    ''' Paints a depth background (base gradient → top glow → vignette → noise).
    ''' </summary>
    ''' <remarks>
    ''' Stateful painter (caches the rendered background image).
    ''' Implements <see cref="IDisposable"/> because it owns an <see cref="SKImage"/>.
    ''' Callers MUST dispose via <c>Using</c> or explicit <see cref="Dispose"/>.
    ''' </remarks>
    Friend NotInheritable Class BackgroundPainter
        Implements IDisposable

        ''' <summary>Background palette (Default/Secondary).</summary>
        Public Property Palette As DRAVOLIOBackgroundPalette = DRAVOLIOBackgroundPalette.Default

        ''' <summary>
        ''' The overlay output is baked into the cached image, so overlay tokens are part of the
        ''' snapshot. This painter's noise-shader cache persists across rebuilds.
        ''' </summary>
        Private ReadOnly _overlay As New BackgroundOverlayPainter()

        ' Render cache (rasterized background image).
        Private _cachedW As Integer = -1
        Private _cachedH As Integer = -1
        Private _cachedDpi As Single = Single.NaN
        ''' <summary>
        ''' A -1 sentinel so the palette comparison fails after construction or invalidation.
        ''' </summary>
        Private _cachedPalette As DRAVOLIOBackgroundPalette = CType(-1, DRAVOLIOBackgroundPalette)

        ' Last-rendered theme snapshot (used for invalidation and drawing).
        Private _cachedTopLift As Single = Single.NaN
        Private _cachedBottomCool As Single = Single.NaN
        ''' <summary>
        ''' Byte, Boolean and color fields start at zero values rather than sentinels. A rebuild is
        ''' still forced because the image is missing and the NaN fields fail NearlyEqual.
        ''' </summary>
        Private _cachedVignetteAlpha As Byte = 0
        Private _cachedNoiseEnabled As Boolean
        Private _cachedNoiseAlpha As Byte = 0
        Private _cachedNoiseFreq As Single = Single.NaN
        Private _cachedNoiseOct As Integer = -1

        Private _cachedOverlayTintStrength As Single = Single.NaN
        Private _cachedOverlayTintMix As Single = Single.NaN
        Private _cachedOverlayGrainAlpha As Byte = 0
        Private _cachedOverlayGrainScale As Single = Single.NaN
        Private _cachedOverlayNoiseFreq As Single = Single.NaN
        ''' <summary>
        ''' Overlay noise tokens only trigger a rebuild here. The overlay painter reads them itself
        ''' when drawing.
        ''' </summary>
        Private _cachedOverlayNoiseOct As Integer = -1

        ' Last-rendered palette snapshot (used for invalidation and drawing).
        Private _cachedBaseBg As SKColor
        Private _cachedColdTint As SKColor
        Private _cachedWashBase As SKColor
        Private _cachedVignetteBase As SKColor
        ''' <summary>
        ''' The transparent color is snapshotted and compared like the palette colors, so a change
        ''' to it also rebuilds.
        ''' </summary>
        Private _cachedTransparent As SKColor

        ' Last-rendered layout snapshot (used for invalidation and drawing).
        Private _cachedVignetteRadiusFactor As Single = Single.NaN
        Private _cachedTopGlowHeightBias As Single = Single.NaN
        Private _cachedVignetteCenterLiftMul As Single = Single.NaN
        Private _cachedVignetteInnerStopBase As Single = Single.NaN
        Private _cachedVignetteInnerStopLiftMul As Single = Single.NaN
        ''' <summary>
        ''' Layout factors for glow height and vignette geometry. They are compared with the same
        ''' 0.0001 tolerance as other float tokens.
        ''' </summary>
        Private _cachedVignetteInnerStopMax As Single = Single.NaN

        ''' <summary>
        ''' The cached rendered background, sized to the last integer width and height. It is
        ''' disposed on rebuild, invalidation and Dispose.
        ''' </summary>
        Private _bgImage As SKImage = Nothing
        Private _disposed As Boolean

        ''' <summary>
        ''' Renders the background for the given rectangle.
        ''' </summary>
        ''' <param name="canvas">Skia canvas.</param>
        ''' <param name="ctx">Theme context.</param>
        ''' <param name="rect">Destination rectangle.</param>
        ''' <param name="dpi">DPI scaling factor.</param>
        Public Sub Render(canvas As SKCanvas,
                          ctx As ThemeContext,
                          rect As SKRect,
                          dpi As Single)

            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If rect.Width <= 1 OrElse rect.Height <= 1 Then Return

            dpi = JalriRex.General.PixelSnap.SafeDpi(dpi)

            ' Render cache uses integer dimensions (cache key).
            Dim w As Integer = Math.Max(1, CInt(rect.Width))
            ' Example: a width of 100.6 rounds to 101. Sizes under 1 are raised to 1, although the
            ' guard above already rejects them.
            Dim h As Integer = Math.Max(1, CInt(rect.Height))

            ' The short-circuit skips NeedsRebuild when there is no image, so the first call and
            ' any call after InvalidateCache always rebuild.
            If _bgImage Is Nothing OrElse NeedsRebuild(ctx, w, h, dpi) Then
                Rebuild(ctx, w, h, dpi)
            End If

            If _bgImage IsNot Nothing Then
                ' The image is drawn unscaled at the rectangle's top-left, so a fractional rect
                ' size can differ by up to half a pixel from the image.
                canvas.DrawImage(_bgImage, rect.Left, rect.Top, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Disposing the image alone would already force a rebuild. The snapshot is also reset so
        ''' no stale value can match later.
        ''' </summary>
        Public Sub InvalidateCache()
            _cachedW = -1
            _cachedH = -1
            _cachedDpi = Single.NaN

            _cachedPalette = CType(-1, DRAVOLIOBackgroundPalette)

            _cachedTopLift = Single.NaN
            _cachedBottomCool = Single.NaN
            _cachedVignetteAlpha = 0

            _cachedNoiseEnabled = False
            _cachedNoiseAlpha = 0
            _cachedNoiseFreq = Single.NaN
            _cachedNoiseOct = -1

            _cachedOverlayTintStrength = Single.NaN
            _cachedOverlayTintMix = Single.NaN
            _cachedOverlayGrainAlpha = 0
            _cachedOverlayGrainScale = Single.NaN
            _cachedOverlayNoiseFreq = Single.NaN
            _cachedOverlayNoiseOct = -1

            _cachedBaseBg = Nothing
            _cachedColdTint = Nothing
            _cachedWashBase = Nothing
            _cachedVignetteBase = Nothing
            _cachedTransparent = Nothing

            _cachedVignetteRadiusFactor = Single.NaN
            _cachedTopGlowHeightBias = Single.NaN
            _cachedVignetteCenterLiftMul = Single.NaN
            _cachedVignetteInnerStopBase = Single.NaN
            _cachedVignetteInnerStopLiftMul = Single.NaN
            _cachedVignetteInnerStopMax = Single.NaN

            If _bgImage IsNot Nothing Then
                _bgImage.Dispose() : _bgImage = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The cheap integer, DPI and palette keys are checked before the theme is resolved.
        ''' Resolving may throw if the context lacks a background theme.
        ''' </summary>
        Private Function NeedsRebuild(ctx As ThemeContext,
                                      w As Integer,
                                      h As Integer,
                                      dpi As Single) As Boolean

            If w <> _cachedW OrElse h <> _cachedH Then Return True
            ' DPI uses a looser 0.001 tolerance. The cached NaN never compares equal, so the first
            ' check after invalidation returns True.
            If Not BackgroundThemeSupport.NearlyEqual(dpi, _cachedDpi, 0.001F) Then Return True
            If _cachedPalette <> Palette Then Return True

            Dim bg = BackgroundThemeSupport.ResolveBackgroundTheme(ctx)
            Dim pal = BackgroundThemeSupport.GetPalette(ctx, Palette)

            ' Float tokens are compared within 0.0001. Bytes, integers and the noise flag must
            ' match exactly.
            If Not BackgroundThemeSupport.NearlyEqual(bg.TopLift, _cachedTopLift, 0.0001F) OrElse
               Not BackgroundThemeSupport.NearlyEqual(bg.BottomCool, _cachedBottomCool, 0.0001F) OrElse
               bg.VignetteAlpha <> _cachedVignetteAlpha OrElse
               bg.NoiseEnabled <> _cachedNoiseEnabled OrElse
               bg.NoiseAlpha <> _cachedNoiseAlpha OrElse
               Not BackgroundThemeSupport.NearlyEqual(bg.NoiseFrequency, _cachedNoiseFreq, 0.0001F) OrElse
               bg.NoiseOctaves <> _cachedNoiseOct OrElse
               Not BackgroundThemeSupport.NearlyEqual(bg.OverlayTintStrength, _cachedOverlayTintStrength, 0.0001F) OrElse
               Not BackgroundThemeSupport.NearlyEqual(bg.OverlayTintMix, _cachedOverlayTintMix, 0.0001F) OrElse
               bg.OverlayGrainAlpha <> _cachedOverlayGrainAlpha OrElse
               Not BackgroundThemeSupport.NearlyEqual(bg.OverlayGrainScale, _cachedOverlayGrainScale, 0.0001F) OrElse
               Not BackgroundThemeSupport.NearlyEqual(bg.OverlayNoiseFrequency, _cachedOverlayNoiseFreq, 0.0001F) OrElse
               bg.OverlayNoiseOctaves <> _cachedOverlayNoiseOct Then

                Return True
            End If

            ' Colors must match exactly, channel for channel.
            If pal.BaseBg <> _cachedBaseBg OrElse
               pal.ColdTint <> _cachedColdTint OrElse
               pal.WashBase <> _cachedWashBase OrElse
               pal.VignetteBase <> _cachedVignetteBase OrElse
               Color.Core.Transparent <> _cachedTransparent Then

                Return True
            End If

            If Not BackgroundThemeSupport.NearlyEqual(bg.VignetteRadiusFactor, _cachedVignetteRadiusFactor, 0.0001F) OrElse
               Not BackgroundThemeSupport.NearlyEqual(bg.TopGlowHeightBias, _cachedTopGlowHeightBias, 0.0001F) OrElse
               Not BackgroundThemeSupport.NearlyEqual(bg.VignetteCenterLiftMul, _cachedVignetteCenterLiftMul, 0.0001F) OrElse
               Not BackgroundThemeSupport.NearlyEqual(bg.VignetteInnerStopBase, _cachedVignetteInnerStopBase, 0.0001F) OrElse
               Not BackgroundThemeSupport.NearlyEqual(bg.VignetteInnerStopLiftMul, _cachedVignetteInnerStopLiftMul, 0.0001F) OrElse
               Not BackgroundThemeSupport.NearlyEqual(bg.VignetteInnerStopMax, _cachedVignetteInnerStopMax, 0.0001F) Then

                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Rebuild snapshots all inputs before drawing, because the draw helpers read the _cached
        ''' fields and not the theme.
        ''' </summary>
        Private Sub Rebuild(ctx As ThemeContext,
                            w As Integer,
                            h As Integer,
                            dpi As Single)

            ' Releases the old image first, so a failure below leaves no stale image.
            _bgImage?.Dispose() : _bgImage = Nothing

            Dim bg = BackgroundThemeSupport.ResolveBackgroundTheme(ctx)
            Dim pal = BackgroundThemeSupport.GetPalette(ctx, Palette)

            ' Snapshot key inputs for change detection.
            _cachedW = w : _cachedH = h : _cachedDpi = dpi
            _cachedPalette = Palette

            _cachedTopLift = bg.TopLift
            _cachedBottomCool = bg.BottomCool
            _cachedVignetteAlpha = bg.VignetteAlpha

            _cachedNoiseEnabled = bg.NoiseEnabled
            _cachedNoiseAlpha = bg.NoiseAlpha
            _cachedNoiseFreq = bg.NoiseFrequency
            _cachedNoiseOct = bg.NoiseOctaves

            _cachedOverlayTintStrength = bg.OverlayTintStrength
            _cachedOverlayTintMix = bg.OverlayTintMix
            _cachedOverlayGrainAlpha = bg.OverlayGrainAlpha
            _cachedOverlayGrainScale = bg.OverlayGrainScale
            _cachedOverlayNoiseFreq = bg.OverlayNoiseFrequency
            _cachedOverlayNoiseOct = bg.OverlayNoiseOctaves

            _cachedBaseBg = pal.BaseBg
            _cachedColdTint = pal.ColdTint
            _cachedWashBase = pal.WashBase
            _cachedVignetteBase = pal.VignetteBase
            _cachedTransparent = Color.Core.Transparent

            _cachedVignetteRadiusFactor = bg.VignetteRadiusFactor
            _cachedTopGlowHeightBias = bg.TopGlowHeightBias
            _cachedVignetteCenterLiftMul = bg.VignetteCenterLiftMul
            _cachedVignetteInnerStopBase = bg.VignetteInnerStopBase
            _cachedVignetteInnerStopLiftMul = bg.VignetteInnerStopLiftMul
            _cachedVignetteInnerStopMax = bg.VignetteInnerStopMax

            ' Keeps the overlay palette in step with this painter's palette before the overlay
            ' renders.
            _overlay.Palette = Palette

            ' An offscreen premultiplied RGBA surface matching the cache key. Drawing uses local
            ' coordinates from the origin, and Render applies the rect offset later.
            Using surf = SKSurface.Create(New SKImageInfo(w, h, SKColorType.Rgba8888, SKAlphaType.Premul))
                With surf.Canvas
                    Dim r As New SKRect(0, 0, w, h)

                    ' Seed surface with base background.
                    .Clear(_cachedBaseBg)

                    DrawBaseGradient(surf.Canvas, r)
                    DrawTopGlow(surf.Canvas, r, bg)
                    DrawVignette(surf.Canvas, r, bg)
                    DrawBaseNoise(surf.Canvas, r)

                    ' Overlay (tint/grain) is applied on top of the depth background.
                    _overlay.Render(surf.Canvas, ctx, r, dpi)

                    ' Freezes the surface into an immutable image that survives the Using block.
                    _bgImage = surf.Snapshot()
                End With
            End Using
        End Sub

        ' -------------------- Draw helpers --------------------

        Private Sub DrawBaseGradient(canvas As SKCanvas, r As SKRect)
            ' Base gradient: top→bottom, lifting the top toward the wash tone
            ' and cooling the bottom toward the configured cold tint.
            Dim litTop As SKColor = ColorMath.Mix(_cachedBaseBg, _cachedWashBase, _cachedTopLift)
            ' TopLift and BottomCool are mix factors: 0 leaves that edge at the base color, and 1
            ' moves it fully to the wash or cold color.
            Dim coolBot As SKColor = ColorMath.Mix(_cachedBaseBg, _cachedColdTint, _cachedBottomCool)

            Using p As New SKPaint() With {.IsAntialias = True, .IsDither = True}
                Using sh As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(r.MidX, r.Top),
                        New SKPoint(r.MidX, r.Bottom),
                        New SKColor() {litTop, coolBot},
                        New Single() {0.0F, 1.0F},
                        SKShaderTileMode.Clamp)

                    p.Shader = sh
                    canvas.DrawRect(r, p)
                    p.Shader = Nothing
                End Using
            End Using
        End Sub

        Private Sub DrawTopGlow(canvas As SKCanvas,
                                r As SKRect,
                                bg As IBackgroundTheme)

            Using p As New SKPaint() With {
                .IsAntialias = True, .IsDither = True,
                .BlendMode = SKBlendMode.SoftLight
            }

                ' Glow height is h × (1 − radius factor + height bias). Example: h 400, radius
                ' 0.8, bias 0.1 gives 400 × 0.3 = 120.
                Dim glowH As Single = r.Height * (1.0F - _cachedVignetteRadiusFactor + _cachedTopGlowHeightBias)
                Dim top As New SKRect(r.Left, r.Top, r.Right, r.Top + glowH)

                ' Top glow color.
                ' Reuse overlay tokens as a stable "global" source:
                ' - tintStrength -> glow alpha
                ' - tintMix -> blend toward cold tint
                Dim mix = BackgroundThemeSupport.Clamp01(bg.OverlayTintMix)
                ' Example: tint strength 0.25 gives alpha 64. Unlike the overlay, this value is
                ' not clamped to 0..1 before scaling.
                Dim glowA As Byte = CByte(Math.Max(0, Math.Min(255, CInt(bg.OverlayTintStrength * 255.0F))))
                ' The color fades from the glow color at the top edge to transparent at the glow's
                ' bottom edge.
                Dim glowC As SKColor = ColorMath.Mix(_cachedWashBase, _cachedColdTint, mix).WithAlpha(glowA)

                Using sh As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(top.Left, top.Top),
                        New SKPoint(top.Left, top.Bottom),
                        New SKColor() {glowC, SKColors.Transparent},
                        New Single() {0.0F, 1.0F},
                        SKShaderTileMode.Clamp)

                    p.Shader = sh
                    canvas.DrawRect(top, p)
                    p.Shader = Nothing
                End Using
            End Using
        End Sub

        Private Sub DrawVignette(canvas As SKCanvas,
                                 r As SKRect,
                                 bg As IBackgroundTheme)

            ' The alpha is a Byte, so this skips the layer only when it is 0.
            If _cachedVignetteAlpha <= 0 Then Return

            Using p As New SKPaint() With {
                .IsAntialias = True,
                .BlendMode = SKBlendMode.Multiply
            }

                ' The center rises by h × TopLift × CenterLiftMul. Example: h 400, lift 0.2,
                ' multiplier 0.5 moves it 40 px above the middle.
                Dim c As New SKPoint(r.MidX, r.MidY - (r.Height * (_cachedTopLift * _cachedVignetteCenterLiftMul)))
                ' The radius scales with width only.
                Dim rad As Single = r.Width * _cachedVignetteRadiusFactor

                Dim innerStop As Single = _cachedVignetteInnerStopBase + (_cachedTopLift * _cachedVignetteInnerStopLiftMul)
                ' Example: base 0.4 + 0.2 × 0.5 = 0.5, then clamped to 0..VignetteInnerStopMax.
                innerStop = Math.Max(0.0F, Math.Min(_cachedVignetteInnerStopMax, innerStop))

                ' Transparent inside innerStop, rising to vignette color at the radius. Clamp mode
                ' keeps full vignette color beyond it, and Multiply darkens the corners.
                Using sh As SKShader = SKShader.CreateRadialGradient(
                        c, rad,
                        New SKColor() {_cachedTransparent, _cachedVignetteBase.WithAlpha(_cachedVignetteAlpha)},
                        New Single() {innerStop, 1.0F},
                        SKShaderTileMode.Clamp)

                    p.Shader = sh
                    canvas.DrawRect(r, p)
                    p.Shader = Nothing
                End Using
            End Using
        End Sub

        Private Sub DrawBaseNoise(canvas As SKCanvas,
                                  r As SKRect)

            ' Skipped when noise is disabled or its alpha is zero.
            If Not _cachedNoiseEnabled OrElse _cachedNoiseAlpha <= 0 Then Return

            Using p As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .BlendMode = SKBlendMode.SoftLight,
                .Color = _cachedWashBase.WithAlpha(_cachedNoiseAlpha)
            }

                ' Frequency is floored at 0.2, and octaves at 1 below.
                Dim freq As Single = Math.Max(0.2F, _cachedNoiseFreq)

                ' No tile size is given, so this noise is not stitched. It is created fresh on
                ' each rebuild, unlike the overlay's cached shader.
                Using sh As SKShader = SKShader.CreatePerlinNoiseFractalNoise(freq, freq, Math.Max(1, _cachedNoiseOct), 0.0F)
                    p.Shader = sh
                    canvas.DrawRect(r, p)
                    p.Shader = Nothing
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Exceptions from disposing the overlay go to Swallow, so Dispose always completes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            _bgImage?.Dispose() : _bgImage = Nothing

            Try
                _overlay.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing,
                                                         NameOf(BackgroundPainter) & "." & NameOf(Dispose))
            End Try
        End Sub
    End Class
End Namespace
