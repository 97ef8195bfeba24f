' Paints two optional overlays over a rectangle: a flat colour tint and a tiled fractal-noise
' grain, both driven by the current background theme and the selected palette. Render resolves the
' theme and palette on each call that passes its checks, then calls DrawTint before DrawGrain, so
' the grain is soft-lit over the tint. The noise shader is kept across calls and rebuilt only when
' the tile size, dpi, frequency or octave count recorded in the _last* fields change. The two
' paints are reused between calls and owned by the instance until Dispose.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.General

Namespace ZenleNor.Components
    Friend NotInheritable Class BackgroundEffectsPainter
        Implements IDisposable

        ''' <summary>
        ''' Selects which theme palette, Default or Secondary, GetPalette returns; BackgroundPainter
        ''' copies its own Palette here before each rebuild.
        ''' </summary>
        Friend Property Palette As DRAVOLIOBackgroundPalette = DRAVOLIOBackgroundPalette.Default

        ''' <summary>
        ''' Key for the cached noise shader. The tile is clamped to at least 32 and NearlyEqual
        ''' treats NaN as unequal, so these sentinels make the first DrawGrain build the shader.
        ''' </summary>
        Private _lastTileW As Integer = -1
        Private _lastTileH As Integer = -1
        Private _lastDpi100 As Integer = -1
        Private _lastNoiseFreq As Single = Single.NaN
        Private _lastNoiseOct As Integer = -1
        Private _noiseShader As SKShader = Nothing
        Private ReadOnly _tintPaint As New SKPaint With {.IsAntialias = True, .IsDither = True}
        Private ReadOnly _grainPaint As New SKPaint With {.IsAntialias = True, .IsDither = True}
        Private _disposed As Boolean

        Friend Sub Render(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single)
            ' Rects of one pixel or less, and any call after Dispose, draw nothing.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing _
               OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            Dim bg = BackgroundThemeSupport.ResolveBackgroundTheme(ctx)
            Dim pal = BackgroundThemeSupport.GetPalette(ctx, Palette)

            Dim tint = BackgroundThemeSupport.Clamp01(bg.OverlayTintStrength)
            ' Strengths at or below 0.0001 skip the draw instead of painting an almost invisible
            ' rect.
            If tint > 0.0001F Then
                DrawTint(canvas, rect, pal, bg, tint)
            End If

            If bg.OverlayGrainAlpha > 0 Then
                DrawGrain(canvas, rect, dpi, pal, bg)
            End If
        End Sub

        Private Sub DrawTint(canvas As SKCanvas,
                     rect As SKRect,
                     pal As BackgroundThemeSupport.BgPalette,
                     bg As IMASBackgroundTheme,
                     tintStrength As Single)

            ' Strength maps linearly to alpha: 0.35 gives 255 × 0.35 = 89.25, rounded to 89; the
            ' clamp keeps the value within a byte.
            Dim alpha = CByte(Math.Max(0, Math.Min(255, CInt(Math.Round(255.0F * tintStrength)))))
            Dim mixValue = BackgroundThemeSupport.Clamp01(bg.OverlayTintMix)
            ' OverlayTintMix places the colour between the palette base (0) and the cold tint (1).
            Dim tint = ZenleNor.Values.ColorMath.Mix(pal.BaseBg, pal.ColdTint, mixValue).WithAlpha(alpha)

            ' SrcOver — no blend mode darkening; colour is tint over base at given alpha.
            _tintPaint.Color = tint
            _tintPaint.BlendMode = SKBlendMode.SrcOver
            _tintPaint.Shader = Nothing

            canvas.DrawRect(rect, _tintPaint)
        End Sub

        Private Sub DrawGrain(canvas As SKCanvas,
                      rect As SKRect,
                      dpi As Single,
                      pal As BackgroundThemeSupport.BgPalette,
                      bg As IMASBackgroundTheme)

            Dim dpi100 = CInt(Math.Round(dpi * 100.0F))

            Dim grainScale As Single = 0.6F
            Dim baseTile As Integer = 72
            ' Tile edge grows with grain scale and dpi, never using a scale below 0.6: scale 1 at
            ' dpi 2 gives 72 × 1 × 2 = 144 px; scale 0.5 at dpi 1 gives 72 × 0.6 = 43.2, rounded
            ' to 43; scale 1 at dpi 4 gives 288, clamped to 220.
            Dim tile = CInt(Math.Round(baseTile * Math.Max(grainScale, bg.OverlayGrainScale) * dpi))
            tile = Math.Max(32, Math.Min(220, tile))
            Dim tw = tile
            Dim th = tile
            Dim noiseFreq = bg.OverlayNoiseFrequency
            Dim noiseOct = Math.Max(1, bg.OverlayNoiseOctaves)

            ' dpi is compared as rounded hundredths, so 1.25 and 1.251 share a key; frequency is
            ' compared within the cache epsilon.
            If _noiseShader Is Nothing OrElse
               tw <> _lastTileW OrElse th <> _lastTileH OrElse dpi100 <> _lastDpi100 OrElse
               Not BackgroundThemeSupport.NearlyEqual(noiseFreq, _lastNoiseFreq, Values.BackgroundTokens.CacheEpsFloat) OrElse
               noiseOct <> _lastNoiseOct Then

                RebuildNoiseShader(tw, th, noiseFreq, noiseOct)
                _lastTileW = tw
                _lastTileH = th
                _lastDpi100 = dpi100
                _lastNoiseFreq = noiseFreq
                _lastNoiseOct = noiseOct
            End If

            ' The colour's alpha sets the grain strength; SoftLight lightens or darkens the pixels
            ' underneath depending on the noise value.
            _grainPaint.Color = pal.VignetteBase.WithAlpha(bg.OverlayGrainAlpha)
            _grainPaint.BlendMode = SKBlendMode.SoftLight
            _grainPaint.Shader = _noiseShader

            canvas.DrawRect(rect, _grainPaint)
            ' Detaching the shader stops the paint from holding the cached shader between calls.
            _grainPaint.Shader = Nothing
        End Sub

        Private Sub RebuildNoiseShader(tw As Integer, th As Integer, freq As Single, oct As Integer)
            If _noiseShader IsNot Nothing Then _noiseShader.Dispose() : _noiseShader = Nothing

            ' A frequency of zero or less falls back to 0.9, and so does NaN, because NaN > 0 is
            ' false.
            Dim f = If(freq > 0.0F, freq, 0.9F)
            Dim o = Math.Max(1, oct)
            Dim tileSize = New SKSizeI(tw, th)
            ' Passing the tile size makes the noise stitch at the tile edges, so it repeats
            ' without visible seams.
            _noiseShader = SKShader.CreatePerlinNoiseFractalNoise(f, f, o, 0.0F, tileSize)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second Dispose call does nothing; Render checks _disposed before it uses the
            ' disposed paints.
            If _disposed Then Return
            _disposed = True
            If _noiseShader IsNot Nothing Then _noiseShader.Dispose() : _noiseShader = Nothing
            _tintPaint.Dispose()
            _grainPaint.Dispose()
        End Sub
    End Class

End Namespace
