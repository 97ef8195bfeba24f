' Draws a translucent tint fill and then a soft-light fractal-noise grain over a rectangle, using
' background theme tokens and the palette chosen by Palette. Render checks its inputs, resolves
' theme and palette through BackgroundThemeSupport, and calls DrawTint and DrawGrain only when
' their strengths are above zero. DrawGrain keeps one noise shader across calls and rebuilds it
' through RebuildNoiseShader only when tile size, DPI, frequency or octave count change. Both
' paints are reused on every call, and Dispose releases them with the cached shader.
Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Theming
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Components

    ''' <summary>
    ''' Renders subtle overlay effects on top of a theme background:
    ''' tint, then grain.
    ''' </summary>
    ''' <remarks>
    ''' Stateful painter (caches *cheap* shaders such as noise tiles).
    ''' Callers MUST dispose via <c>Using</c> or explicit <see cref="Dispose"/>.
    ''' </remarks>
    Friend NotInheritable Class BackgroundOverlayPainter
        Implements IDisposable

        ''' <summary>Palette selector for tint/grain tokens.</summary>
        Public Property Palette As DRAVOLIOBackgroundPalette = DRAVOLIOBackgroundPalette.Default

        ' Small noise tile cache (cheap; created lazily).
        Private _lastTileW As Integer = -1
        Private _lastTileH As Integer = -1
        Private _lastDpi100 As Integer = -1
        Private _lastNoiseFreq As Single = Single.NaN
        Private _lastNoiseOct As Integer = -1
        ''' <summary>
        ''' This shader is owned here. The -1 and NaN defaults above never match a real key, and NaN
        ''' fails NearlyEqual, so the first grain draw always builds it.
        ''' </summary>
        Private _noiseShader As SKShader = Nothing

        ' Reused paints (created once; Color/Shader/BlendMode updated per call).
        Private ReadOnly _tintPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True}
        ''' <summary>
        ''' DrawGrain attaches the cached shader only for the draw and clears it afterwards, so this
        ''' paint never holds a shader that a rebuild or Dispose has released.
        ''' </summary>
        Private ReadOnly _grainPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True}

        Private _disposed As Boolean

        ''' <summary>Renders the tint/grain overlay.</summary>
        Public Sub Render(canvas As SKCanvas,
                          ctx As ThemeContext,
                          rect As SKRect,
                          dpi As Single)

            ' A null canvas or context, or a disposed painter, is a silent no-op. A context with a
            ' missing Theme or Background still throws InvalidOperationException from
            ' ResolveBackgroundTheme.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If rect.Width <= 1 OrElse rect.Height <= 1 Then Return

            dpi = JalriRex.General.PixelSnap.SafeDpi(dpi)

            Dim bg = BackgroundThemeSupport.ResolveBackgroundTheme(ctx)
            Dim pal = BackgroundThemeSupport.GetPalette(ctx, Palette)

            ' Guard against NaN, Infinity, and out-of-range values introduced by
            ' invalid theme provider data.
            Dim tintStrength As Single = BackgroundThemeSupport.Clamp01(bg.OverlayTintStrength)

            ' A NaN or negative strength clamps to 0 and falls under this epsilon, so no tint draw
            ' is issued.
            If tintStrength > 0.0001F Then
                DrawTint(canvas, rect, pal, bg, tintStrength)
            End If

            ' Grain is drawn after the tint, so it modulates the tinted result. A zero grain alpha
            ' skips it and leaves the cached shader untouched.
            If bg.OverlayGrainAlpha > 0 Then
                DrawGrain(canvas, rect, dpi, pal, bg)
            End If
        End Sub

        Private Sub DrawTint(canvas As SKCanvas,
                             rect As SKRect,
                             pal As BackgroundThemeSupport.BgPalette,
                             bg As IBackgroundTheme,
                             tintStrength As Single)

            ' Example: strength 0.25 gives 255 × 0.25 = 63.75, which CInt rounds to 64. The clamp
            ' keeps the Byte cast in range.
            Dim a As Byte = CByte(Math.Max(0, Math.Min(255, CInt(255.0F * tintStrength))))
            Dim mix = BackgroundThemeSupport.Clamp01(bg.OverlayTintMix)
            Dim col = ColorMath.Mix(pal.BaseBg, pal.ColdTint, mix).WithAlpha(a)

            With _tintPaint
                .Color = col
                .BlendMode = SKBlendMode.SrcOver
                .Shader = Nothing
                canvas.DrawRect(rect, _tintPaint)
            End With
        End Sub

        Private Sub DrawGrain(canvas As SKCanvas,
                              rect As SKRect,
                              dpi As Single,
                              pal As BackgroundThemeSupport.BgPalette,
                              bg As IBackgroundTheme)

            ' Integer DPI key. For example, 1.25 becomes 125.
            Dim dpi100 As Integer = CInt(dpi * 100.0F)

            Dim baseTilePx As Single = 0.6F
            ' Tile edge is 72 × max(0.6, grain scale) × dpi. Scale 1.0 at dpi 1.5 gives 108. Scale
            ' 0.3 at dpi 1.0 uses the 0.6 floor, giving 43.2, which rounds to 43.
            Dim area As Integer = CInt(72.0F * Math.Max(baseTilePx, bg.OverlayGrainScale) * dpi)
            ' Clamped to 32..220, so scale 1.0 at dpi 4 (288) becomes 220.
            area = Math.Max(32, Math.Min(220, area))

            Dim tw As Integer = area
            Dim th As Integer = area

            Dim freq As Single = bg.OverlayNoiseFrequency
            Dim oct As Integer = Math.Max(1, bg.OverlayNoiseOctaves)

            ' Frequency is compared with a tolerance. Every other key must match exactly.
            If _noiseShader Is Nothing OrElse tw <> _lastTileW OrElse th <> _lastTileH OrElse
               dpi100 <> _lastDpi100 OrElse
               Not BackgroundThemeSupport.NearlyEqual(freq, _lastNoiseFreq, 0.0001F) OrElse
               oct <> _lastNoiseOct Then

                RebuildNoiseShader(tw, th, freq, oct)
                _lastTileW = tw
                _lastTileH = th
                _lastDpi100 = dpi100
                _lastNoiseFreq = freq
                _lastNoiseOct = oct
            End If

            With _grainPaint
                ' Fractal noise is centered around 0.5 gray.
                ' SoftLight keeps the noise neutral at its center:
                '   src=0.5 (noise center) → no change
                '   src>0.5               → lightening
                '   src<0.5               → mild darkening
                '
                ' Source color: VignetteBase tinted with grain alpha.
                .Color = pal.VignetteBase.WithAlpha(bg.OverlayGrainAlpha)
                .BlendMode = SKBlendMode.SoftLight
                .Shader = _noiseShader
                canvas.DrawRect(rect, _grainPaint)
                .Shader = Nothing
            End With
        End Sub

        Private Sub RebuildNoiseShader(tw As Integer,
                                       th As Integer,
                                       freq As Single,
                                       oct As Integer)

            ' Releases the previous shader before it is replaced.
            _noiseShader?.Dispose()
            _noiseShader = Nothing

            ' Zero or negative frequency falls back to 0.9.
            Dim baseFreq As Single = If(freq > 0.0F, freq, 0.9F)
            Dim octaves As Integer = Math.Max(1, oct)
            Dim tile = New SKSizeI(tw, th)

            ' The tile size makes Skia stitch the noise so it repeats every tw × th pixels.
            ' Because the seed is fixed at 0, equal keys give the same pattern.
            _noiseShader = SKShader.CreatePerlinNoiseFractalNoise(baseFreq, baseFreq, octaves, 0.0F, tile)
        End Sub

        ''' <summary>
        ''' Repeated calls do nothing. After the first call, Render returns at once.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            _noiseShader?.Dispose() : _noiseShader = Nothing
            _tintPaint.Dispose()
            _grainPaint.Dispose()
        End Sub
    End Class
End Namespace
