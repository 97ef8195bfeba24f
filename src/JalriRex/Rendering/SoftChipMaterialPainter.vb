' Paints a rounded soft chip surface with SkiaSharp: a vertical three-stop body gradient plus
' layered sheen, vignette, edge-highlight, inner-shade, wash and gloss effects, each clipped to a
' round rect. The spec builders turn a theme or explicit colors into a SoftChipMaterialSpec, which
' the draw methods pass to two private caches that rebuild shaders only when the size/dpi key or
' the colors change. The body cache and the effect cache are independent, so each draw entry point
' ensures the caches it uses before drawing. Reusable paints and cached shaders belong to the
' instance and are released once by Dispose, after which drawing calls return without drawing.
Option Strict On
Option Explicit On

Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Rendering
Friend NotInheritable Class SoftChipMaterialPainter
    Implements IDisposable

    ''' <summary>
    ''' Body gradient input: Top and Bot give the end colors, MidT places the middle stop on a 0..1
    ''' scale, and the three alpha bytes replace the alpha of the top, middle and bottom stops.
    ''' </summary>
    Friend Structure SoftChipMaterialSpec
        Public Top As SKColor
        Public Bot As SKColor
        Public MidT As Single
        Public TopAlpha As Byte
        Public MidAlpha As Byte
        Public BotAlpha As Byte
    End Structure

    ''' <summary>
    ''' Optional extra passes for DrawSoftChipMaterialFx: a wash over the whole chip and a thin
    ''' gloss band at the top of an inset rect. A zero WashAlpha or InnerGlossAlpha turns its pass
    ''' off.
    ''' </summary>
    Friend Structure SoftChipMaterialFxSpec
        Public WashColor As SKColor
        Public WashAlpha As Byte

        Public InnerGlossColor As SKColor
        Public InnerGlossAlpha As Byte
        Public InnerGlossFadeT As Single
        Public InnerInsetMul As Single
        Public InnerRadMul As Single
    End Structure

    ''' <summary>
    ''' Set by the first Dispose call; every draw method checks it so that nothing draws with
    ''' released paints or shaders.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Reused paints for the body fill, the sheen and vignette layers and the top bevel stroke; the
    ''' draw helpers attach a shader before drawing and clear it afterwards.
    ''' </summary>
    Private ReadOnly _chipFill As SKPaint
    Private ReadOnly _chipFx As SKPaint
    Private ReadOnly _chipBevel As SKPaint

    ''' <summary>
    ''' Key of the current body shader. The -1 starting values cannot match a real key, and the null
    ''' shader check also forces the first build.
    ''' </summary>
    Private _chipLastW As Integer = -1
    Private _chipLastH As Integer = -1
    Private _chipLastDpi100 As Integer = -1
    Private _chipLastTop As SKColor
    Private _chipLastBot As SKColor
    ''' <summary>
    ''' MidT is stored as an integer in thousandths, so a change smaller than 0.001 does not
    ''' rebuild; for example MidT 0.55 is stored as 550.
    ''' </summary>
    Private _chipLastMidT1000 As Integer = -1
    Private _chipLastTopA As Integer = -1
    Private _chipLastMidA As Integer = -1
    Private _chipLastBotA As Integer = -1
    Private _chipBodyShader As SKShader = Nothing

    ''' <summary>
    ''' Key of the effect shaders, kept apart from the body key because the effect shaders depend
    ''' only on size, dpi and the two colors, not on MidT or the alphas.
    ''' </summary>
    Private _fxLastW As Integer = -1
    Private _fxLastH As Integer = -1
    Private _fxLastDpi100 As Integer = -1
    Private _fxLastTop As SKColor
    Private _fxLastBot As SKColor

    ''' <summary>
    ''' Effect shaders built by EnsureSoftChipFxCache. The sheen and vignette shaders stay Nothing
    ''' when the recipe gives them zero alpha, so every user checks for Nothing.
    ''' </summary>
    Private _sheenShader As SKShader
    Private _vignetteShader As SKShader
    Private _edgeHighlightShader As SKShader
    Private _innerShadeShader As SKShader

    ''' <summary>
    ''' Alphas, mix weights and gradient stop positions derived from the chip intensity profile in
    ''' ResolveSoftChipFxRecipe; they are used only while the effect shaders are being rebuilt.
    ''' </summary>
    Private Structure SoftChipFxRecipe
        Public EdgeHiA As Byte
        Public SheenA As Byte
        Public ShadeA As Byte
        Public VignetteA As Byte

        Public EdgeMixT As Single
        Public SheenMixT As Single
        Public ShadeMixT As Single

        Public EdgeFadeStop As Single
        Public SheenMid0 As Single
        Public SheenMid1 As Single
        Public SheenMid2 As Single
        Public ShadeStart As Single
        Public VignetteCenterYMul As Single
        Public VignetteRadiusMul As Single
    End Structure

    Public Sub New()
        ' Only the effect paint dithers, which helps low-alpha gradients; the body fill and the
        ' bevel stroke do not.
        _chipFill = New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Fill}
        _chipFx = New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        _chipBevel = New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Stroke, .StrokeCap = SKStrokeCap.Round}
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Repeated calls return here, so each paint and shader is released at most once.
        If _disposed Then Return
        _disposed = True

        SafeDisposePaint(_chipFill)
        SafeDisposePaint(_chipFx)
        SafeDisposePaint(_chipBevel)

        SurfacePrimitivesPainter.DisposeShader(_chipBodyShader)

        SurfacePrimitivesPainter.DisposeShader(_sheenShader)
        SurfacePrimitivesPainter.DisposeShader(_vignetteShader)
        SurfacePrimitivesPainter.DisposeShader(_edgeHighlightShader)
        SurfacePrimitivesPainter.DisposeShader(_innerShadeShader)
    End Sub

    ''' <summary>
    ''' Draws the full chip (body, sheen, vignette and top bevel) in that order inside one
    ''' round-rect clip, so each layer sits over the previous one. It does not draw the edge
    ''' highlight, the inner shade or the custom passes; those belong to DrawSoftChipMaterialFx.
    ''' </summary>
    Public Sub DrawSoftChipMaterial_NoShadow(canvas As SKCanvas,
                                             r As SKRect,
                                             radius As Single,
                                             dpi As Single,
                                             spec As SoftChipMaterialSpec)
        If _disposed OrElse canvas Is Nothing Then Return
        ' Chips of one pixel or less in either dimension are skipped entirely.
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

        dpi = PixelSnap.SafeDpi(dpi)
        radius = PixelSnap.SafeRadius(radius)

        ' Both caches must be current before drawing, because the body and sheen/vignette helpers
        ' read the cached shaders directly.
        EnsureSoftChipMaterialCache(r, dpi, spec)
        EnsureSoftChipFxCache(r, dpi, spec)

        SurfacePrimitivesPainter.WithTranslatedLocalRect(canvas, r, Sub(lr)
                                                                        SurfacePrimitivesPainter.WithClipRoundRect(canvas, lr, radius, Sub()
                                                                                                                                           DrawSoftChipBaseGradient(canvas, lr, radius)
                                                                                                                                           DrawSoftChipSheenFx(canvas, lr)
                                                                                                                                           DrawSoftChipVignetteFx(canvas, lr)
                                                                                                                                           ' The bevel receives the sanitized dpi, which sets
                                                                                                                                           ' its stroke width and its inset from the top edge.
                                                                                                                                           DrawSoftChipTopMicroBevel(canvas, lr, radius, dpi)
                                                                                                                                       End Sub)
                                                                    End Sub)
    End Sub

    ''' <summary>
    ''' Same drawing as DrawSoftChipMaterial_NoShadow, exposed under a second name.
    ''' </summary>
    Friend Sub DrawSoftChipBody_NoShadow(canvas As SKCanvas,
                                         r As SKRect,
                                         radius As Single,
                                         dpi As Single,
                                         spec As SoftChipMaterialSpec)
        DrawSoftChipMaterial_NoShadow(canvas, r, radius, dpi, spec)
    End Sub

    Friend Sub DrawSoftChipMaterialFx(canvas As SKCanvas,
                                      r As SKRect,
                                      radius As Single,
                                      dpi As Single,
                                      spec As SoftChipMaterialSpec)
        ' These defaults give zero alpha for both the wash and the inner gloss, so this overload
        ' draws only the cached edge highlight, sheen and inner shade layers.
        Dim fxSpec As New SoftChipMaterialFxSpec() With {.WashColor = SKColors.Transparent,
                                                         .WashAlpha = 0,
                                                         .InnerGlossColor = SKColors.White,
                                                         .InnerGlossAlpha = 0,
                                                         .InnerGlossFadeT = 0.42F,
                                                         .InnerInsetMul = 0.08F,
                                                         .InnerRadMul = 0.82F
                                                     }
        DrawSoftChipMaterialFx(canvas, r, radius, dpi, spec, fxSpec)
    End Sub

    ''' <summary>
    ''' Draws only the effect layers over an existing chip body: an edge highlight (SrcOver), a
    ''' sheen (Screen) and an inner shade (Multiply), then the optional wash and gloss passes from
    ''' fxSpec.
    ''' </summary>
    Friend Sub DrawSoftChipMaterialFx(canvas As SKCanvas,
                                      r As SKRect,
                                      radius As Single,
                                      dpi As Single,
                                      spec As SoftChipMaterialSpec,
                                      fxSpec As SoftChipMaterialFxSpec)
        If _disposed OrElse canvas Is Nothing Then Return
        ' Unlike the full draw, any non-empty rect is accepted here; the wash and gloss passes
        ' apply their own one-pixel minimum.
        If r.IsEmpty Then Return

        ' Negative radii are floored to zero before the shared radius sanitizer is applied.
        If radius < 0F Then radius = 0F

        dpi = PixelSnap.SafeDpi(dpi)
        radius = PixelSnap.SafeRadius(radius)

        EnsureSoftChipFxCache(r, dpi, spec)

        ' A paint local to this call is used rather than _chipFx, so this method never changes the
        ' state of the shared effect paint.
        Using fillPaint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Fill
    }
            ' Cached gradients run from y=0 to key.H in local space, so the layers draw inside a
            ' rect translated to the origin.
            SurfacePrimitivesPainter.WithTranslatedLocalRect(canvas, r, Sub(lr)
                                                                            SurfacePrimitivesPainter.WithClipRoundRect(canvas, lr, radius, Sub()
                                                                                                                                               fillPaint.BlendMode = SKBlendMode.SrcOver
                                                                                                                                               fillPaint.Shader = _edgeHighlightShader
                                                                                                                                               canvas.DrawRoundRect(lr, radius, radius, fillPaint)

                                                                                                                                               fillPaint.BlendMode = SKBlendMode.Screen
                                                                                                                                               fillPaint.Shader = _sheenShader
                                                                                                                                               If _sheenShader IsNot Nothing Then
                                                                                                                                                   canvas.DrawRoundRect(lr, radius, radius, fillPaint)
                                                                                                                                               End If

                                                                                                                                               fillPaint.BlendMode = SKBlendMode.Multiply
                                                                                                                                               fillPaint.Shader = _innerShadeShader
                                                                                                                                               canvas.DrawRoundRect(lr, radius, radius, fillPaint)

                                                                                                                                               ' Shader and blend mode are reset before the paint
                                                                                                                                               ' is disposed, so the cached shader is only borrowed
                                                                                                                                               ' by the paint.
                                                                                                                                               fillPaint.Shader = Nothing
                                                                                                                                               fillPaint.BlendMode = SKBlendMode.SrcOver
                                                                                                                                           End Sub)
                                                                        End Sub)
        End Using

        ' The wash and gloss passes run in the caller's untranslated coordinates with their own
        ' clips, outside the translated block above.
        DrawSoftChipCustomWashFx(canvas, r, radius, fxSpec)
        DrawSoftChipCustomInnerGlossFx(canvas, r, radius, fxSpec)
    End Sub

    Private Sub EnsureSoftChipMaterialCache(r As SKRect, dpi As Single, spec As SoftChipMaterialSpec)
        Dim key = SurfacePrimitivesPainter.BuildSizeDpiKey(r, dpi)
        ' MidT values that fail sanitizing fall back to 0.5, the same fallback the explicit spec
        ' builder uses.
        Dim midT = SurfacePrimitivesPainter.SanitizeUnitSingle(spec.MidT, 0.5F)
        Dim midT1000 = CInt(midT * 1000.0F)

        Dim cachedKey = New SurfacePrimitivesPainter.SizeDpiKey With {
            .W = _chipLastW,
            .H = _chipLastH,
            .Dpi100 = _chipLastDpi100
        }

        ' Any difference in size/dpi key, either color, the middle stop in thousandths or any of
        ' the three alphas rebuilds the body shader.
        Dim needRebuild =
            _chipBodyShader Is Nothing OrElse
            Not SurfacePrimitivesPainter.SizeDpiKeyEquals(key, cachedKey) OrElse
            spec.Top <> _chipLastTop OrElse
            spec.Bot <> _chipLastBot OrElse
            midT1000 <> _chipLastMidT1000 OrElse
            spec.TopAlpha <> _chipLastTopA OrElse
            spec.MidAlpha <> _chipLastMidA OrElse
            spec.BotAlpha <> _chipLastBotA

        If Not needRebuild Then Return

        SurfacePrimitivesPainter.DisposeShader(_chipBodyShader)

        ' The middle color is a blend of Top and Bot at weight midT, made opaque first so that
        ' only MidAlpha decides its final alpha.
        Dim midColor As SKColor = ColorMath.WithAlpha(ColorMath.Mix(spec.Top, spec.Bot, midT), 255.0F)
        Dim c0 As SKColor = SurfacePrimitivesPainter.WithAlphaByte(spec.Top, spec.TopAlpha)
        Dim cM As SKColor = SurfacePrimitivesPainter.WithAlphaByte(midColor, spec.MidAlpha)
        Dim c1 As SKColor = SurfacePrimitivesPainter.WithAlphaByte(spec.Bot, spec.BotAlpha)

        Dim gradientStart = New SKPoint(0, 0)
        ' The gradient runs down the cached height in local space; Clamp keeps the end colors past
        ' either end.
        Dim gradientEnd = New SKPoint(0, CSng(key.H))

        _chipBodyShader = SKShader.CreateLinearGradient(
        gradientStart,
        gradientEnd,
        New SKColor() {c0, cM, c1},
        New Single() {0.0F, midT, 1.0F},
        SKShaderTileMode.Clamp
    )

        ' The key is recorded only after a successful build, so a failed build leaves the old key
        ' and the next draw tries again.
        _chipLastW = key.W
        _chipLastH = key.H
        _chipLastDpi100 = key.Dpi100
        _chipLastTop = spec.Top
        _chipLastBot = spec.Bot
        _chipLastMidT1000 = midT1000
        _chipLastTopA = spec.TopAlpha
        _chipLastMidA = spec.MidAlpha
        _chipLastBotA = spec.BotAlpha
    End Sub

    Private Sub EnsureSoftChipFxCache(r As SKRect, dpi As Single, spec As SoftChipMaterialSpec)
        Dim key = SurfacePrimitivesPainter.BuildSizeDpiKey(r, dpi)

        Dim cachedKey = New SurfacePrimitivesPainter.SizeDpiKey With {
            .W = _fxLastW,
            .H = _fxLastH,
            .Dpi100 = _fxLastDpi100
        }

        ' Vignette is left out of this check because it can be Nothing by design when VignetteA is
        ' zero. Colors are compared in full, so a change to either color's alpha also rebuilds.
        Dim needRebuild =
            _sheenShader Is Nothing OrElse
            _edgeHighlightShader Is Nothing OrElse
            _innerShadeShader Is Nothing OrElse
            Not SurfacePrimitivesPainter.SizeDpiKeyEquals(key, cachedKey) OrElse
            spec.Top <> _fxLastTop OrElse
            spec.Bot <> _fxLastBot

        If Not needRebuild Then Return

        ' Vignette is cleared explicitly because it is only recreated when VignetteA is above
        ' zero; without this, a stale disposed shader could stay in the field.
        SurfacePrimitivesPainter.DisposeShader(_sheenShader)
        SurfacePrimitivesPainter.DisposeShader(_edgeHighlightShader)
        SurfacePrimitivesPainter.DisposeShader(_innerShadeShader)
        SurfacePrimitivesPainter.DisposeShader(_vignetteShader)
        _vignetteShader = Nothing

        ' The effect gradients use opaque versions of the spec colors, so the body alphas do not
        ' weaken the effect tints.
        Dim top As New SKColor(spec.Top.Red, spec.Top.Green, spec.Top.Blue, CByte(255))
        Dim bot As New SKColor(spec.Bot.Red, spec.Bot.Green, spec.Bot.Blue, CByte(255))
        ' The recipe is read only on rebuild and is not part of the cache key, so a profile change
        ' alone does not trigger a rebuild.
        Dim recipe = ResolveSoftChipFxRecipe()

        Dim pTop = New SKPoint(0, 0)
        Dim pBot = New SKPoint(0, CSng(key.H))

        ' White lightly tinted toward the top color at alpha EdgeHiA fades to transparent at
        ' EdgeFadeStop; with TopBandEmphasis 1 the stop is 0.22 of the height.
        _edgeHighlightShader = SKShader.CreateLinearGradient(
        pTop, pBot,
        New SKColor() {ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, top, recipe.EdgeMixT), recipe.EdgeHiA), SKColors.Transparent},
        New Single() {0.0F, recipe.EdgeFadeStop},
        SKShaderTileMode.Clamp
    )

        ' The second sheen stop uses a slightly larger tint and an alpha 10 lower, floored at
        ' zero; for example SheenA 27 gives 17.
        If recipe.SheenA > 0 Then
            _sheenShader = SKShader.CreateLinearGradient(
            pTop, pBot,
            New SKColor() {SKColors.Transparent, ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, top, recipe.SheenMixT + 0.02F), CByte(Math.Max(0, CInt(recipe.SheenA) - 10))), ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, top, recipe.SheenMixT), recipe.SheenA), SKColors.Transparent},
            New Single() {recipe.SheenMid0, recipe.SheenMid1, recipe.SheenMid2, 0.85F},
            SKShaderTileMode.Clamp
        )
        Else
            _sheenShader = Nothing
        End If

        ' Stays transparent down to ShadeStart, then darkens toward a blackened bottom color at
        ' ShadeA by the bottom edge.
        _innerShadeShader = SKShader.CreateLinearGradient(
        pTop, pBot,
        New SKColor() {SKColors.Transparent, ColorMath.WithAlpha(ColorMath.Mix(bot, SKColors.Black, recipe.ShadeMixT), recipe.ShadeA)},
        New Single() {recipe.ShadeStart, 1.0F},
        SKShaderTileMode.Clamp
    )

        If recipe.VignetteA > 0 Then
            ' Centered horizontally at 48% of the height with a radius of 80% of the longer side;
            ' for a 100 by 40 chip that is center (50, 19.2) and radius 80, transparent out to
            ' 57.6 before darkening toward the rim.
            _vignetteShader = SKShader.CreateRadialGradient(
            New SKPoint(CSng(key.W) * 0.5F, CSng(key.H) * recipe.VignetteCenterYMul),
            Math.Max(CSng(key.W), CSng(key.H)) * recipe.VignetteRadiusMul,
            New SKColor() {SKColors.Transparent, ColorMath.WithAlpha(ColorMath.Mix(bot, SKColors.Black, 0.08F + (recipe.ShadeMixT - 0.06F) * 0.8333333F), recipe.VignetteA)},
            New Single() {0.72F, 1.0F},
            SKShaderTileMode.Clamp
        )
        End If

        _fxLastW = key.W
        _fxLastH = key.H
        _fxLastDpi100 = key.Dpi100
        _fxLastTop = spec.Top
        _fxLastBot = spec.Bot
    End Sub

    ''' <summary>
    ''' Turns the chip intensity profile into fixed numbers. Worked with TopBandEmphasis,
    ''' SheenStrength and BottomAnchorStrength all 1: EdgeHiA 52, SheenA 42 (if sheen is enabled),
    ''' ShadeA 17, VignetteA 13.
    ''' </summary>
    Private Shared Function ResolveSoftChipFxRecipe() As SoftChipFxRecipe
        Dim profile = Values.SurfaceIntensityProfiles.ResolveAcrylic(Values.CommonEnums.SurfaceFamily.Chip)
        Dim recipe As New SoftChipFxRecipe()

        ' The two emphasis terms add up to 18 + 34 × emphasis; emphasis 0.5 gives 35. Every alpha
        ' is clamped into the byte range before conversion.
        recipe.EdgeHiA = CByte(Math.Max(0, Math.Min(255, CInt(Math.Round(18.0F + profile.TopBandEmphasis * 24.0F + profile.TopBandEmphasis * 10.0F)))))
        ' With UseTopSheen off, SheenA is 0, and the sheen shader is then never built.
        recipe.SheenA = If(profile.UseTopSheen,
                           CByte(Math.Max(0, Math.Min(255, CInt(Math.Round(12.0F + profile.SheenStrength * 30.0F))))),
                           CByte(0))
        recipe.ShadeA = CByte(Math.Max(0, Math.Min(255, CInt(Math.Round(5.0F + profile.BottomAnchorStrength * 12.0F)))))
        recipe.VignetteA = CByte(Math.Max(0, Math.Min(255, CInt(Math.Round(4.0F + profile.BottomAnchorStrength * 9.0F)))))

        recipe.EdgeMixT = 0.035F + profile.TopBandEmphasis * 0.05F
        recipe.SheenMixT = 0.03F + profile.SheenStrength * 0.045F
        recipe.ShadeMixT = 0.065F + profile.BottomAnchorStrength * 0.065F

        ' Stop positions are clamped into fixed bands, so extreme profile values cannot move a
        ' stop outside its band; for example ShadeStart ranges only from 0.68 to 0.9.
        recipe.EdgeFadeStop = Math.Max(0.1F, Math.Min(0.32F, 0.15F + profile.TopBandEmphasis * 0.07F))
        recipe.SheenMid0 = 0.08F
        recipe.SheenMid1 = Math.Max(0.22F, Math.Min(0.46F, 0.28F + (profile.SheenHeightMul - 0.78F) * 0.12F))
        recipe.SheenMid2 = 0.0F
        recipe.ShadeStart = Math.Max(0.68F, Math.Min(0.9F, 0.81F - profile.BottomAnchorStrength * 0.07F))
        recipe.VignetteCenterYMul = 0.48F
        recipe.VignetteRadiusMul = 0.8F

        Return recipe
    End Function

    Private Sub DrawSoftChipBaseGradient(canvas As SKCanvas, localRect As SKRect, radius As Single)
        ' The body shader is borrowed for this one draw and detached afterwards, so the shared
        ' paint never keeps a reference to it.
        _chipFill.Shader = _chipBodyShader
        _chipFill.BlendMode = SKBlendMode.SrcOver
        canvas.DrawRoundRect(localRect, radius, radius, _chipFill)
        _chipFill.Shader = Nothing
    End Sub

    ''' <summary>
    ''' In the full draw path the sheen uses SoftLight over a plain rect; the surrounding round-rect
    ''' clip gives it its rounded shape.
    ''' </summary>
    Private Sub DrawSoftChipSheenFx(canvas As SKCanvas, localRect As SKRect)
        If _sheenShader Is Nothing Then Return

        _chipFx.Shader = _sheenShader
        _chipFx.BlendMode = SKBlendMode.SoftLight
        canvas.DrawRect(localRect, _chipFx)
        _chipFx.Shader = Nothing
        _chipFx.BlendMode = SKBlendMode.SrcOver
    End Sub

    ''' <summary>
    ''' The vignette draws with normal SrcOver, so its darkened rim covers the body and sheen below
    ''' it.
    ''' </summary>
    Private Sub DrawSoftChipVignetteFx(canvas As SKCanvas, localRect As SKRect)
        If _vignetteShader Is Nothing Then Return

        _chipFx.Shader = _vignetteShader
        _chipFx.BlendMode = SKBlendMode.SrcOver
        canvas.DrawRect(localRect, _chipFx)
        _chipFx.Shader = Nothing
    End Sub

    ''' <summary>
    ''' Stroke width is 1.05 × dpi with a floor of 1, and the inset is at least the dpi. At dpi 1
    ''' this gives width 1.05 and inset 1; at dpi 2, width 2.1 and inset 2.
    ''' </summary>
    Private Sub DrawSoftChipTopMicroBevel(canvas As SKCanvas, localRect As SKRect, radius As Single, dpi As Single)
        Dim tw As Single = Math.Max(1.05F * dpi, 1.0F)
        Dim inset As Single = Math.Max(tw / 2.0F, dpi)
        _chipBevel.StrokeWidth = tw
        _chipBevel.Color = ColorMath.WithAlpha(SKColors.White, CByte(30))
        ' The line is drawn at y equal to the inset from the local origin, and each end is
        ' shortened by 55% of the radius so it stays clear of the rounded corners.
        canvas.DrawLine(localRect.Left + radius * 0.55F, inset, localRect.Right - radius * 0.55F, inset, _chipBevel)
    End Sub

    Private Sub DrawSoftChipCustomWashFx(canvas As SKCanvas, r As SKRect, radius As Single, fxSpec As SoftChipMaterialFxSpec)
        If canvas Is Nothing Then Return
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
        If fxSpec.WashAlpha = 0 Then Return
        ' A wash color with all four channels zero (transparent black) is treated as no wash.
        If fxSpec.WashColor.Alpha = 0 AndAlso
           fxSpec.WashColor.Red = 0 AndAlso
           fxSpec.WashColor.Green = 0 AndAlso
           fxSpec.WashColor.Blue = 0 Then Return

        ' The gradient runs from WashAlpha at the top to half that at 42% and to transparent at
        ' the bottom; WashAlpha 80 gives 80, 40, 0.
        Using p As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Fill,
        .BlendMode = SKBlendMode.SoftLight,
        .Shader = SKShader.CreateLinearGradient(
            New SKPoint(r.Left, r.Top),
            New SKPoint(r.Left, r.Bottom),
            New SKColor() {
                ColorMath.WithAlpha(fxSpec.WashColor, fxSpec.WashAlpha),
                ColorMath.WithAlpha(fxSpec.WashColor, CByte(Math.Max(0, CInt(fxSpec.WashAlpha) \ 2))),
                SKColors.Transparent
            },
            New Single() {0.0F, 0.42F, 1.0F},
            SKShaderTileMode.Clamp)
    }
            SurfacePrimitivesPainter.WithClipRoundRect(canvas, r, radius, Sub()
                                                                              canvas.DrawRoundRect(r, radius, radius, p)
                                                                          End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' Draws a short gloss band along the top of a rect inset from the chip, clipped to a smaller
    ''' round rect so the band follows the inner corners.
    ''' </summary>
    Private Sub DrawSoftChipCustomInnerGlossFx(canvas As SKCanvas,
                                               r As SKRect,
                                               radius As Single,
                                               fxSpec As SoftChipMaterialFxSpec)
        If canvas Is Nothing Then Return
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
        If fxSpec.InnerGlossAlpha = 0 Then Return

        Dim fadeT = SurfacePrimitivesPainter.Clamp01(fxSpec.InnerGlossFadeT)
        ' Fade values below 0.12 are raised to 0.12; the gradient later caps the stop at 0.22, so
        ' the default 0.42 ends up at 0.22.
        If fadeT < 0.12F Then fadeT = 0.12F

        Dim insetMul = Math.Max(0.0F, fxSpec.InnerInsetMul)
        Dim radMul = Math.Max(0.0F, fxSpec.InnerRadMul)
        ' The inset is radius × InnerInsetMul with a multiplier floor of 0.02 and a result of at
        ' least one pixel; radius 10 with 0.08 gives 0.8, raised to 1.
        Dim inset As Single = Math.Max(1.0F, radius * Math.Max(0.02F, insetMul))
        Dim inner As SKRect = PixelSnap.InsetAll(r, inset)
        ' Insets that leave two pixels or less in either dimension skip the gloss.
        If inner.Width <= 2.0F OrElse inner.Height <= 2.0F Then Return

        ' The inner radius cannot exceed half the inner height; radius 10 with InnerRadMul 0.82
        ' gives 8.2.
        Dim innerR As Single = Math.Max(0.0F, Math.Min(inner.Height / 2.0F, radius * Math.Max(0.1F, radMul)))
        innerR = PixelSnap.SafeRadius(innerR)

        ' The band is 14% of the inner height, kept between 1 and 4 pixels; an inner height of 40
        ' gives 5.6, capped at 4.
        Dim ih As Single = Math.Max(1.0F, Math.Min(inner.Height * 0.14F, 4.0F))
        Dim hr As SKRect = New SKRect(inner.Left, inner.Top, inner.Right, Math.Min(inner.Bottom, inner.Top + ih))

        Dim base As Integer = CInt(fxSpec.InnerGlossAlpha)
        ' The gradient starts at 38% of InnerGlossAlpha and its tail stop is 35% of that; alpha
        ' 100 gives 38 and 13.
        Dim midA As Byte = CByte(Math.Max(0, Math.Min(255, CInt(Math.Round(base * 0.38F)))))
        Dim tailA As Byte = CByte(Math.Max(0, Math.Min(255, CInt(Math.Round(midA * 0.35F)))))

        Using p As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Fill,
        .BlendMode = SKBlendMode.SoftLight,
        .Shader = SKShader.CreateLinearGradient(
            New SKPoint(hr.Left, hr.Top),
            New SKPoint(hr.Left, hr.Bottom),
             New SKColor() {
                 ColorMath.WithAlpha(fxSpec.InnerGlossColor, midA),
                 ColorMath.WithAlpha(fxSpec.InnerGlossColor, tailA),
                 SKColors.Transparent
             },
            New Single() {0.0F, Math.Min(0.22F, fadeT), 1.0F},
            SKShaderTileMode.Clamp
        )
    }
            SurfacePrimitivesPainter.WithClipRoundRect(canvas, inner, innerR, Sub()
                                                                                 canvas.DrawRect(hr, p)
                                                                             End Sub)
        End Using
    End Sub

    ''' <summary>
    ''' Exceptions raised while disposing are handed to DRAVOLIOExceptionSilencer.Swallow, so
    ''' Dispose continues with the remaining paints and shaders.
    ''' </summary>
    Private Shared Sub SafeDisposePaint(p As SKPaint)
        If p Is Nothing Then Return
        Try
            p.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "SafeDisposePaint")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a spec from a theme, preferring surfaceTheme and falling back to appTheme.Surface; it
    ''' throws InvalidOperationException when neither supplies one.
    ''' </summary>
    Friend Shared Function BuildSoftChipMaterialSpec(appTheme As JalriRex.Theming.IAppTheme,
                                                      surfaceTheme As JalriRex.Theming.IAcrylicSurfaceTheme,
                                                      Optional midT As Single = 0.55F,
                                                      Optional topA As Byte = 165,
                                                      Optional midA As Byte = 145,
                                                      Optional botA As Byte = 165) As SoftChipMaterialSpec
        Dim t = If(surfaceTheme, If(appTheme Is Nothing, Nothing, appTheme.Surface))
        If t Is Nothing Then
            Throw New InvalidOperationException("IAcrylicSurfaceTheme is required.")
        End If

        Dim profile = Values.SurfaceIntensityProfiles.ResolveAcrylic(Values.CommonEnums.SurfaceFamily.Chip)
        Dim resolvedTop As SKColor = t.SurfaceTop
        Dim neutralCore As SKColor = t.SurfaceMid
        Dim resolvedBot As SKColor = t.SurfaceBot

        ' Top emphasis mixes the top color toward white by 5.5% and the mid color by 2.4% per unit
        ' of emphasis.
        If profile.TopBandEmphasis > 0.0F Then
            resolvedTop = ColorMath.Mix(resolvedTop, SKColors.White, profile.TopBandEmphasis * 0.055F)
            neutralCore = ColorMath.Mix(neutralCore, SKColors.White, profile.TopBandEmphasis * 0.024F)
        End If

        If profile.BottomAnchorStrength > 0.0F Then
            ' Bottom anchoring mixes the bottom color toward a darker version of itself by 16% per
            ' unit of strength.
            resolvedBot = ColorMath.Mix(resolvedBot, ColorMath.TowardBlack(resolvedBot, 0.18F), profile.BottomAnchorStrength * 0.16F)
        End If

        Dim resolvedMidT As Single = SurfacePrimitivesPainter.SanitizeUnitSingle(midT, 0.55F)

        ' Both ends are pulled toward the neutral mid color, the top by 0.16 and the bottom by
        ' 0.1, which narrows the gradient's contrast.
        Return New SoftChipMaterialSpec() With {
            .Top = ColorMath.Mix(resolvedTop, neutralCore, 0.16F),
            .Bot = ColorMath.Mix(resolvedBot, neutralCore, 0.1F),
            .MidT = resolvedMidT,
            .TopAlpha = topA,
            .MidAlpha = midA,
            .BotAlpha = botA
        }
    End Function

    ''' <summary>
    ''' Builds a spec from explicit values; only midT is sanitized, and it falls back to 0.5 rather
    ''' than the theme overload's 0.55.
    ''' </summary>
    Friend Shared Function BuildSoftChipMaterialSpec(top As SKColor,
                                                      bot As SKColor,
                                                      midT As Single,
                                                      topA As Byte,
                                                      midA As Byte,
                                                      botA As Byte) As SoftChipMaterialSpec
        Dim safeMidT = SurfacePrimitivesPainter.SanitizeUnitSingle(midT, 0.5F)
        Return New SoftChipMaterialSpec() With {
            .Top = top,
            .Bot = bot,
            .MidT = safeMidT,
            .TopAlpha = topA,
            .MidAlpha = midA,
            .BotAlpha = botA
        }
    End Function

End Class
End Namespace
