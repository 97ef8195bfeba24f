' Renders the full background into a cached bitmap and draws that bitmap on each frame. Render
' rebuilds only when NeedsRebuild finds a changed size, dpi, palette or theme value compared with
' the values Rebuild recorded; InvalidateCache clears those records so the next Render rebuilds.
' Rebuild paints an offscreen surface in layers: a clear in the base colour, a vertical base
' gradient, a soft-light top glow, a radial vignette, optional base noise, and last the overlays
' from BackgroundEffectsPainter. It then snapshots the result. The drawing helpers read the
' _cached* fields, so they only work after Rebuild has filled them.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Values
Imports ZenleNor.Values.Color
Imports ZenleNor.Theming
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components
    Friend NotInheritable Class BackgroundPainter
        Implements IDisposable

        ''' <summary>
        ''' Values the current _bgImage was built from, each compared against the live theme by
        ''' NeedsRebuild. The -1 and NaN sentinels never match, because NearlyEqual reports NaN as
        ''' unequal.
        ''' </summary>
        Private _cachedW As Integer = -1
        Private _cachedH As Integer = -1
        Private _cachedDpi As Single = Single.NaN
        Private _cachedPalette As DRAVOLIOBackgroundPalette = CType(-1, DRAVOLIOBackgroundPalette)
        Private _cachedTopLift As Single = Single.NaN
        Private _cachedBottomCool As Single = Single.NaN
        Private _cachedVignetteAlpha As Byte = 0
        Private _cachedNoiseEnabled As Boolean = False
        Private _cachedNoiseAlpha As Byte = 0
        Private _cachedNoiseFreq As Single = Single.NaN
        Private _cachedNoiseOct As Integer = -1
        Private _cachedOverlayTintStrength As Single = Single.NaN
        Private _cachedOverlayTintMix As Single = Single.NaN
        Private _cachedOverlayGrainAlpha As Byte = 0
        Private _cachedOverlayGrainScale As Single = Single.NaN
        Private _cachedOverlayNoiseFreq As Single = Single.NaN
        Private _cachedOverlayNoiseOct As Integer = -1
        Private _cachedBaseBg As SKColor
        Private _cachedColdTint As SKColor
        Private _cachedWashBase As SKColor
        Private _cachedVignetteBase As SKColor
        Private _cachedTransparent As SKColor
        Private _cachedVignetteRadiusFactor As Single = Single.NaN
        Private _cachedTopGlowHeightBias As Single = Single.NaN
        Private _cachedVignetteCenterLiftMul As Single = Single.NaN
        Private _cachedVignetteInnerStopBase As Single = Single.NaN
        Private _cachedVignetteInnerStopLiftMul As Single = Single.NaN
        Private _cachedVignetteInnerStopMax As Single = Single.NaN
        ''' <summary>
        ''' Snapshot from the last rebuild, drawn at native size at the target rect's top-left.
        ''' </summary>
        Private _bgImage As SKImage = Nothing
        ''' <summary>
        ''' Overlay painter owned by this instance; it keeps its own noise-shader cache and is
        ''' disposed along with this one.
        ''' </summary>
        Private ReadOnly _effects As New BackgroundEffectsPainter()
        Private _disposed As Boolean

        Friend Property Palette As DRAVOLIOBackgroundPalette = DRAVOLIOBackgroundPalette.Default

        Friend Sub Render(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single)

            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing _
            OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            ' CInt rounds to the nearest integer, so a rect 100.6 px wide caches a 101 px image.
            ' The image is drawn unscaled, not stretched to fit.
            Dim w = Math.Max(1, CInt(rect.Width))
            Dim h = Math.Max(1, CInt(rect.Height))

            ' After InvalidateCache the missing image alone forces a rebuild, so NeedsRebuild only
            ' runs once an image exists.
            If _bgImage Is Nothing OrElse NeedsRebuild(ctx, w, h, dpi) Then
                Rebuild(ctx, w, h, dpi)
            End If

            If _bgImage IsNot Nothing Then
                canvas.DrawImage(_bgImage, rect.Left, rect.Top)
            End If
        End Sub

        ''' <summary>
        ''' Clearing every key and disposing the image makes the next Render rebuild, even if the
        ''' theme looks unchanged.
        ''' </summary>
        Friend Sub InvalidateCache()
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
                _bgImage.Dispose()
                _bgImage = Nothing
            End If
        End Sub

        Private Function NeedsRebuild(ctx As JalriRexContext, w As Integer, h As Integer, dpi As Single) As Boolean

            ' Size, dpi and palette are checked first because they need no theme lookup. The
            ' checks after them resolve the theme, which throws if the context has no background
            ' theme.
            If w <> _cachedW OrElse h <> _cachedH Then Return True
            ' dpi uses its own tolerance, CacheEpsDpi; the other floats use the default
            ' CacheEpsFloat.
            If Not BackgroundThemeSupport.NearlyEqual(dpi, _cachedDpi, BackgroundTokens.CacheEpsDpi) Then Return True
            If _cachedPalette <> Palette Then Return True

            Dim bg = BackgroundThemeSupport.ResolveBackgroundTheme(ctx)
            Dim pal = BackgroundThemeSupport.GetPalette(ctx, Palette)

            If Not BackgroundThemeSupport.NearlyEqual(bg.TopLift, _cachedTopLift) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.BottomCool, _cachedBottomCool) Then Return True
            If bg.VignetteAlpha <> _cachedVignetteAlpha Then Return True
            If bg.NoiseEnabled <> _cachedNoiseEnabled Then Return True
            If bg.NoiseAlpha <> _cachedNoiseAlpha Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.NoiseFrequency, _cachedNoiseFreq) Then Return True
            If bg.NoiseOctaves <> _cachedNoiseOct Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.OverlayTintStrength, _cachedOverlayTintStrength) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.OverlayTintMix, _cachedOverlayTintMix) Then Return True
            ' Overlay settings are part of the key because the overlays are baked into the cached
            ' image rather than drawn on each frame.
            If bg.OverlayGrainAlpha <> _cachedOverlayGrainAlpha Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.OverlayGrainScale, _cachedOverlayGrainScale) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.OverlayNoiseFrequency, _cachedOverlayNoiseFreq) Then Return True
            If bg.OverlayNoiseOctaves <> _cachedOverlayNoiseOct Then Return True

            If pal.BaseBg <> _cachedBaseBg Then Return True
            If pal.ColdTint <> _cachedColdTint Then Return True
            If pal.WashBase <> _cachedWashBase Then Return True
            If pal.VignetteBase <> _cachedVignetteBase Then Return True
            ' The shared transparent colour is keyed too, because the vignette's centre stop draws
            ' with the cached copy.
            If ZenleNor.Values.Color.Core.Transparent <> _cachedTransparent Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.VignetteRadiusFactor, _cachedVignetteRadiusFactor) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.TopGlowHeightBias, _cachedTopGlowHeightBias) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.VignetteCenterLiftMul, _cachedVignetteCenterLiftMul) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.VignetteInnerStopBase, _cachedVignetteInnerStopBase) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.VignetteInnerStopLiftMul, _cachedVignetteInnerStopLiftMul) Then Return True
            If Not BackgroundThemeSupport.NearlyEqual(bg.VignetteInnerStopMax, _cachedVignetteInnerStopMax) Then Return True

            Return False
        End Function

        Private Sub Rebuild(ctx As JalriRexContext, w As Integer, h As Integer, dpi As Single)

            ' The old image is released before the new one is built, so only one snapshot is held
            ' at a time.
            If _bgImage IsNot Nothing Then
                _bgImage.Dispose()
                _bgImage = Nothing
            End If

            Dim bg = BackgroundThemeSupport.ResolveBackgroundTheme(ctx)
            Dim pal = BackgroundThemeSupport.GetPalette(ctx, Palette)

            ' Every key is recorded before drawing, and the drawing helpers read these fields
            ' rather than the theme, so the image and its keys describe the same state.
            _cachedW = w
            _cachedH = h
            _cachedDpi = dpi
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
            _cachedTransparent = ZenleNor.Values.Color.Core.Transparent
            _cachedVignetteRadiusFactor = bg.VignetteRadiusFactor
            _cachedTopGlowHeightBias = bg.TopGlowHeightBias
            _cachedVignetteCenterLiftMul = bg.VignetteCenterLiftMul
            _cachedVignetteInnerStopBase = bg.VignetteInnerStopBase
            _cachedVignetteInnerStopLiftMul = bg.VignetteInnerStopLiftMul
            _cachedVignetteInnerStopMax = bg.VignetteInnerStopMax

            ' Keeps the overlay painter on the same palette as the base layers.
            _effects.Palette = Palette

            ' Premultiplied BGRA surface sized to the cached width and height; the snapshot taken
            ' below remains usable after the surface is disposed at the end of the Using block.
            Using surf = SKSurface.Create(New SKImageInfo(w, h, SKColorType.Bgra8888, SKAlphaType.Premul))
                Dim c = surf.Canvas
                Dim r = New SKRect(0, 0, w, h)

                ' Layer order matters: each later layer blends over the earlier ones, and the
                ' soft-light glow and noise change only what is already beneath them.
                c.Clear(_cachedBaseBg)
                DrawBaseGradient(c, r)
                DrawTopGlow(c, r, bg)
                DrawVignette(c, r, bg)
                DrawBaseNoise(c, r)
                _effects.Render(c, ctx, r, dpi)

                _bgImage = surf.Snapshot()
            End Using
        End Sub

        Private Sub DrawBaseGradient(canvas As SKCanvas, r As SKRect)
            ' TopLift and BottomCool act as mix fractions: with TopLift 0.2 the top colour lies 20
            ' % of the way from the base colour towards the wash colour.
            Dim topColor = ColorMath.Mix(_cachedBaseBg, _cachedWashBase, _cachedTopLift)
            Dim bottomColor = ColorMath.Mix(_cachedBaseBg, _cachedColdTint, _cachedBottomCool)

            Using paint As New SKPaint With {.IsAntialias = True, .IsDither = True}
                Using sh = SKShader.CreateLinearGradient(
                    New SKPoint(r.MidX, r.Top),
                    New SKPoint(r.MidX, r.Bottom),
                    New SKColor() {topColor, bottomColor},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)

                    paint.Shader = sh
                    canvas.DrawRect(r, paint)
                    paint.Shader = Nothing
                End Using
            End Using
        End Sub

        Private Sub DrawTopGlow(canvas As SKCanvas, r As SKRect, bg As IMASBackgroundTheme)
            Using paint As New SKPaint With {.IsAntialias = True, .IsDither = True, .BlendMode = SKBlendMode.SoftLight}
                ' Glow height is a fraction of the rect: height 600, radius factor 0.9 and bias
                ' 0.1 give 600 × (1 − 0.9 + 0.1) = 120 px.
                Dim glowH = r.Height * (1.0F - _cachedVignetteRadiusFactor + _cachedTopGlowHeightBias)
                Dim gr = New SKRect(r.Left, r.Top, r.Right, r.Top + glowH)
                Dim mixValue = BackgroundThemeSupport.Clamp01(bg.OverlayTintMix)
                ' Uses the same tint strength and mix as the tint overlay, rounded to an alpha
                ' from 0 to 255, and fades to transparent at the bottom edge of the glow.
                Dim glowAlpha = CByte(Math.Max(0, Math.Min(255, CInt(Math.Round(bg.OverlayTintStrength * 255.0F)))))
                Dim glowColor = ColorMath.Mix(_cachedWashBase, _cachedColdTint, mixValue).WithAlpha(glowAlpha)

                Using sh = SKShader.CreateLinearGradient(
                    New SKPoint(gr.Left, gr.Top),
                    New SKPoint(gr.Left, gr.Bottom),
                    New SKColor() {glowColor, SKColors.Transparent},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)

                    paint.Shader = sh
                    canvas.DrawRect(gr, paint)
                    paint.Shader = Nothing
                End Using
            End Using
        End Sub

        Private Sub DrawVignette(canvas As SKCanvas, r As SKRect, bg As IMASBackgroundTheme)
            ' A vignette alpha of zero skips the pass entirely.
            If _cachedVignetteAlpha <= 0 Then Return

            Using paint As New SKPaint With {.IsAntialias = True, .BlendMode = SKBlendMode.SrcOver}
                ' The centre moves up by height × TopLift × lift multiplier: 600 × 0.1 × 0.5 = 30
                ' px above the middle.
                Dim center = New SKPoint(r.MidX, r.MidY - r.Height * (_cachedTopLift * _cachedVignetteCenterLiftMul))
                ' The radius follows the width only, so on a tall rect the corners can lie beyond
                ' it; Clamp gives them the full outer colour.
                Dim rr = r.Width * _cachedVignetteRadiusFactor
                ' The inner stop marks where the transparent centre begins to fade: base 0.4 plus
                ' TopLift 0.1 × multiplier 1.0 gives 0.5, which is then clamped to the range
                ' 0..VignetteInnerStopMax.
                Dim inner = _cachedVignetteInnerStopBase + _cachedTopLift * _cachedVignetteInnerStopLiftMul
                inner = Math.Max(0.0F, Math.Min(_cachedVignetteInnerStopMax, inner))

                Using sh = SKShader.CreateRadialGradient(
                    center, rr,
                    New SKColor() {_cachedTransparent, _cachedVignetteBase.WithAlpha(_cachedVignetteAlpha)},
                    New Single() {inner, 1.0F},
                    SKShaderTileMode.Clamp)

                    paint.Shader = sh
                    canvas.DrawRect(r, paint)
                    paint.Shader = Nothing
                End Using
            End Using
        End Sub

        Private Sub DrawBaseNoise(canvas As SKCanvas, r As SKRect)
            ' Noise is drawn only when the enable flag is set and the alpha is above zero.
            If Not _cachedNoiseEnabled OrElse _cachedNoiseAlpha <= 0 Then Return

            Using paint As New SKPaint With {.IsAntialias = True, .IsDither = True, .BlendMode = SKBlendMode.SoftLight}
                paint.Color = _cachedWashBase.WithAlpha(_cachedNoiseAlpha)

                ' Frequency is floored at NoiseFreqMin. No tile size is passed, so unlike the
                ' overlay grain this noise is not stitched into a repeating tile.
                Dim f = Math.Max(BackgroundTokens.NoiseFreqMin, _cachedNoiseFreq)
                Using sh = SKShader.CreatePerlinNoiseFractalNoise(f, f, Math.Max(1, _cachedNoiseOct), 0.0F)
                    paint.Shader = sh
                    canvas.DrawRect(r, paint)
                    paint.Shader = Nothing
                End Using
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            ' The image is released first. Any exception from the overlay painter's Dispose is
            ' caught and passed to SwallowDisposeCleanup.
            If _bgImage IsNot Nothing Then _bgImage.Dispose() : _bgImage = Nothing
            Try
                _effects.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End Sub

    End Class

End Namespace
