' Paints a rounded acrylic-style surface with SkiaSharp. The surface is a vertical five-stop body
' gradient with optional glow, sheen and highlight layers, a bottom vignette, gloss, edge fade,
' grain, inner shade and border strokes on top. Rect-plus-context callers go through
' DrawCoolAcrylicCore_NoShadow, which resolves the base rect, corner radius, theme palette and
' per-family tunings. It then calls the BaseRect DrawCoolAcrylicBody and stacks more overlays in a
' fixed order. One instance keeps reusable SKPaint slots, body and shine shaders cached by size,
' dpi, family and colors, and a grain bitmap cached by dpi and tile size. Dispose frees these, and
' the drawing entry points then return without painting.
Imports SkiaSharp
Imports ZenleNor.Values
Imports ZenleNor.Values.CommonEnums

Namespace ZenleNor.Rendering
    ''' <summary>
    ''' Semi-private acrylic-effect paint service shared by large DRAVOLIO surfaces.
    '''
    ''' It is intentionally NOT exposed as a general palette engine. It consumes
    ''' tokenized colors like Top/Mid/Bot/Wash/Border and paints cool [neutral]
    ''' acrylic with shared shader/rim/grain plumbing.
    '''
    ''' It does not own control layout, colors, or state semantics.
    '''
    ''' IMPORTANT:
    ''' - This painter draws BODY + RIMS only.
    ''' - It does NOT draw shadows.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAcrylicEffectPainter
        Implements IDisposable

#Region "Section: Core Identity And State"
        ' - Private reusable paint slots and cache fields live here.

        Private _disposed As Boolean

        ''' <summary>
        ''' Paint slots are reused on every draw, and each pass sets its own shader, color and blend
        ''' mode. Calls on one instance therefore share mutable paint state and must not overlap.
        ''' _hairline serves the top micro highlight and both rim strokes.
        ''' </summary>
        Private ReadOnly _hairline As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke}
        ''' <summary>
        ''' _fill is used by the body pass and by most overlays (gloss, edge fade, grain, inner
        ''' shade, top edge highlight), so each of them puts Shader back to Nothing and BlendMode
        ''' back to SrcOver when it finishes.
        ''' </summary>
        Private ReadOnly _fill As New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Fill}

        ''' <summary>
        ''' Used only by the top sheen pass, which carries the cached _shineShader.
        ''' </summary>
        Private ReadOnly _shine As New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Fill}

        ''' <summary>
        ''' The outer and inner border strokes of the border hierarchy each keep a separate paint,
        ''' so setting the inner color never disturbs the outer stroke's settings.
        ''' </summary>
        Private ReadOnly _strokeOuter As New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Stroke}
        Private ReadOnly _strokeInner As New SKPaint() With {.IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Stroke}

        ''' <summary>
        ''' Used only by the body glow pass, which draws with Screen and restores SrcOver
        ''' afterwards.
        ''' </summary>
        Private ReadOnly _glow As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}

        ''' <summary>
        ''' Per-family constants that shape the body gradient colors and the cached shine gradient.
        ''' ResolveAcrylicFamilyRecipe returns one of these for each SurfaceFamily.
        ''' </summary>
        Private Structure AcrylicFamilyRecipe
            ''' <summary>
            ''' Five offsets in 0..1 for the colors top1, top2, mid, bot2 and bot1, in that order,
            ''' along the body gradient's height.
            ''' </summary>
            Friend BodyStops As Single()
            ''' <summary>
            ''' Three offsets for the shine gradient's high color, mid color and transparent end.
            ''' </summary>
            Friend ShineStops As Single()
            ''' <summary>
            ''' A negative value (-1) makes ResolveTop1Color blend topCol toward white instead of
            ''' toward wash.
            ''' </summary>
            Friend TopToWashMix As Single
            Friend TopToMidMix As Single
            Friend MidToBotMix As Single
            ''' <summary>
            ''' A negative value (-1) makes ResolveBot1Color blend botCol toward black instead of
            ''' back toward midCol.
            ''' </summary>
            Friend BotReturnMix As Single
            ''' <summary>
            ''' Multiplied by TopBandEmphasis to give the white-lift weight for top1. The next field
            ''' does the same for top2.
            ''' </summary>
            Friend TopLiftWhiteMul As Single
            Friend TopLiftMidWhiteMul As Single
            ''' <summary>
            ''' Multiplied by BottomAnchorStrength to give how far bot2 and bot1 move toward their
            ''' darkened versions.
            ''' </summary>
            Friend BottomDarkBot2Mul As Single
            Friend BottomDarkBot1Mul As Single
            Friend ShineHiWashMix As Single
            Friend ShineMidWashMix As Single
            ''' <summary>
            ''' Shine alpha is Base plus Mul times SheenStrength, clamped to 0..255. For example, 18
            ''' + 20 × 0.5 gives 28 for the high stop.
            ''' </summary>
            Friend ShineHiBaseA As Single
            Friend ShineHiMulA As Single
            Friend ShineMidBaseA As Single
            Friend ShineMidMulA As Single
        End Structure

        ' ---------------- Cache [Shared Render Plumbing] ----------------
        Private _lastW As Integer = -1
        ''' <summary>
        ''' -1 is a sentinel size that no real key matches. The shaders also start as Nothing, so
        ''' the first EnsureCoolAcrylicShaders call always builds them.
        ''' </summary>
        Private _lastH As Integer = -1
        Private _lastDpi100 As Integer = -1

        ''' <summary>
        ''' The last top1, mid, bot1 and wash colors the cached shaders were built from. top2 and
        ''' bot2 are not part of the key.
        ''' </summary>
        Private _lastTop As SKColor = Nothing
        Private _lastMid As SKColor = Nothing
        Private _lastBot As SKColor = Nothing
        Private _lastWash As SKColor = Nothing

        ''' <summary>
        ''' Owned by this instance. They are rebuilt and the old ones disposed when the size, dpi,
        ''' family or color key changes, and they are released in Dispose.
        ''' </summary>
        Private _bodyShader As SKShader = Nothing
        Private _shineShader As SKShader = Nothing
        ''' <summary>
        ''' Starts at -1 cast to SurfaceFamily, so the first comparison against a real family
        ''' differs.
        ''' </summary>
        Private _lastFam As SurfaceFamily = CType(-1, SurfaceFamily)

        ' ---------------- Grain [Shared Render Plumbing] ----------------
        Private _grainBmp As SKBitmap
        ''' <summary>
        ''' The grain shader tiles _grainBmp. The two are always rebuilt together when the dpi or
        ''' tile size key changes.
        ''' </summary>
        Private _grainShader As SKShader
        Private _grainLastDpi100 As Integer = -1
        ''' <summary>
        ''' Tile size in pixels times 100, rounded to an integer. This lets fractional tile sizes be
        ''' compared without floating-point equality.
        ''' </summary>
        Private _grainLastTilePx100 As Integer = -1

#End Region

#Region "Section: Public Painter API"

        ''' <summary>
        ''' Safe to call more than once: the flag is set before anything is released, so a second
        ''' call returns at once. The public drawing methods also check the flag, which makes later
        ''' draws do nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            ' Each paint is released through a helper that logs and swallows a failing Dispose, so
            ' one failure cannot stop the others from being freed.
            SafeDisposePaint(_fill)
            SafeDisposePaint(_shine)
            SafeDisposePaint(_strokeOuter)
            SafeDisposePaint(_strokeInner)
            SafeDisposePaint(_glow)
            SafeDisposePaint(_hairline)

            ' The cached shaders are disposed after the paints. SafeDisposeBitmap takes _grainBmp
            ' ByRef and also sets the field to Nothing.
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_bodyShader)
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_shineShader)
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_grainShader)
            SafeDisposeBitmap(_grainBmp)
        End Sub

        ''' <summary>
        ''' Paints the body + rims ONLY (no shadows).
        ''' </summary>
        Friend Sub DrawCoolAcrylicBody(canvas As SKCanvas,
                                   ctx As Theming.JalriRexContext,
                                   r As SKRect,
                                   dpi As Single,
                                   contract As Architecture.DRAVOLIOResolvedComponentContract)

            ' drawRims True lets the core path pass borderInner through and draw the final rim
            ' pass.
            DrawCoolAcrylicCore_NoShadow(canvas, ctx, r, dpi, contract, True)

        End Sub


        ''' <summary>
        ''' Paints the body ONLY (no shadows, no rims).
        ''' This front-end adapts rect-based callers to the BaseRect API.
        ''' The real body pipeline below consumes the fixed BaseRect contract.
        ''' </summary>
        Friend Sub DrawCoolAcrylicBody_NoShadow(canvas As SKCanvas,
                                               ctx As Theming.JalriRexContext,
                                               r As SKRect,
                                               dpi As Single,
                                               contract As Architecture.DRAVOLIOResolvedComponentContract)

            ' drawRims False makes the core pass a transparent inner border, which the border
            ' hierarchy skips, and skips DrawCoolAcrylicRims. The outer border stroke from the
            ' hierarchy is still drawn.
            DrawCoolAcrylicCore_NoShadow(canvas, ctx, r, dpi, contract, False)

        End Sub

        ''' <summary>
        ''' BaseRect-consuming alias for the canonical acrylic pass.
        ''' </summary>
        Friend Sub DrawCoolAcrylicBody(ByVal canvas As SKCanvas,
                               ByVal baseRect As SKRect,
                               ByVal radius As Single,
                               ByVal dpi As Single,
                               ByVal fam As SurfaceFamily,
                               ByVal topCol As SKColor,
                               ByVal midCol As SKColor,
                               ByVal botCol As SKColor,
                               ByVal wash As SKColor,
                               ByVal borderOuter As SKColor,
                               ByVal borderInner As SKColor)

            ' Returns silently on a disposed painter, a null canvas, or a rect 1 px or less on
            ' either side.
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Exit Sub

            ' Dpi and radius go through PixelSnap helpers before any geometry or shader uses them.
            dpi = General.PixelSnap.SafeDpi(dpi)
            radius = General.PixelSnap.SafeRadius(radius)

            ' The intensity profile is looked up by family. The glow, sheen, highlight, vignette
            ' and border strengths below all come from it.
            Dim intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile = Values.DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(fam)

            ' Must run before the callback below, which assigns _bodyShader. This call builds the
            ' shader or reuses it for the current size, dpi, family and colors.
            EnsureCoolAcrylicShaders(baseRect, dpi, fam, topCol, midCol, botCol, wash)

            ' The cached body and shine shaders are laid out from y = 0 using only the rect's
            ' size. For that reason every body layer draws against the lr handed to this callback,
            ' not against baseRect.
            DRAVOLIOVisualPrimitivesPainter.WithTranslatedLocalRect(
        canvas,
        baseRect,
        Sub(lr As SKRect)
            ' _fill.Shader is cleared right after the fill, because the later overlays reuse _fill
            ' and would otherwise paint with the body gradient.
            _fill.Shader = _bodyShader
            _fill.BlendMode = SKBlendMode.SrcOver
            canvas.DrawRoundRect(lr, radius, radius, _fill)
            _fill.Shader = Nothing

            ' Each optional layer needs both its flag and a positive strength. A profile with
            ' UseBodyGlow True but strength 0 draws no glow.
            If intensity.UseBodyGlow AndAlso intensity.BodyGlowStrength > 0.0F Then
                DrawCoolAcrylicBodyGlow(canvas, lr, radius, intensity)
            End If

            If intensity.UseTopSheen AndAlso intensity.SheenStrength > 0.0F Then
                DrawCoolAcrylicTopSheen(canvas, lr, radius, dpi, intensity)
            End If

            ' These two passes check TopBandEmphasis and BottomAnchorStrength themselves. The
            ' border hierarchy always tries the outer stroke and draws the inner stroke only when
            ' borderInner has nonzero alpha.
            DrawCoolAcrylicTopEdgeMicroHighlight(canvas, lr, radius, dpi, midCol, intensity)
            DrawCoolAcrylicInnerBottomVignette(canvas, lr, radius, botCol, intensity)
            DrawCoolAcrylicBorderHierarchy(canvas, lr, radius, dpi, borderOuter, borderInner, intensity.OuterBorderStrength, intensity.InnerBorderStrength)
        End Sub)

        End Sub

        ''' <summary>
        ''' Optional BaseRect-consuming alias when no explicit border pair is supplied.
        ''' </summary>
        Friend Sub DrawCoolAcrylicBody_NoShadow(ByVal canvas As SKCanvas,
                               ByVal baseRect As SKRect,
                               ByVal radius As Single,
                               ByVal dpi As Single,
                               ByVal fam As SurfaceFamily,
                               ByVal topCol As SKColor,
                               ByVal midCol As SKColor,
                               ByVal botCol As SKColor,
                               ByVal wash As SKColor)

            ' With both borders Transparent, the outer border stroke gets alpha 0 (any multiple of
            ' 0) and the inner stroke is skipped. Only the body layers show.
            DrawCoolAcrylicBody(
        canvas,
        baseRect,
        radius,
        dpi,
        fam,
        topCol,
        midCol,
        botCol,
        wash,
        SKColors.Transparent,
        SKColors.Transparent)

        End Sub

#End Region

#Region "Section: Cool Acrylic Pipeline"
        ' - Cool acrylic resolution, gradient composition, overlays, rims, and grain live here.

        ''' <summary>
        ''' Real rect-consuming implementation.
        ''' It uses the theme-token path, but internally converts
        ''' the incoming rect into a resolved BaseRect before the shared painter pipeline.
        ''' </summary>
        Private Sub DrawCoolAcrylicCore_NoShadow(canvas As SKCanvas,
                                           ctx As Theming.JalriRexContext,
                                           r As SKRect,
                                           dpi As Single,
                                           contract As Architecture.DRAVOLIOResolvedComponentContract,
                                           drawRims As Boolean)
            ' A disposed painter, null canvas or null context returns without painting. A missing
            ' contract throws instead, and so does one that fails AssertConsumable.
            If _disposed Then Exit Sub
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            ' Called before any contract member (SurfaceFamily, radius inputs) is read below.
            contract.AssertConsumable()

            dpi = General.PixelSnap.SafeDpi(dpi)

            Dim vm As General.DRAVOLIOSurfaceInteractionRing.Metrics = Nothing
            Dim baseRect As SKRect = Nothing
            ' If no base rect can be resolved from r and dpi, nothing is drawn. Every later pass
            ' uses baseRect, not r.
            If Not DRAVOLIOVisualEffectGeometry.TryResolveBaseRect(r, dpi, vm, baseRect) Then
                Exit Sub
            End If

            ' The corner radius comes from the contract and the resolved base rect, then goes
            ' through SafeRadius like the BaseRect overload does.
            Dim rr As Single = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseRect, dpi)
            rr = General.PixelSnap.SafeRadius(rr)

            Dim palette As Rendering.DRAVOLIOAcrylicEffectPaletteResolver.AcrylicPalette = Nothing
            ' If the theme palette cannot be resolved, nothing is painted.
            If Not Rendering.DRAVOLIOAcrylicEffectPaletteResolver.TryResolveThemePalette(ctx, contract, palette) Then Exit Sub

            Dim fam As SurfaceFamily = contract.SurfaceFamily

            ' at supplies the alpha gates for gloss, grain, bottom shade and rims. fx supplies
            ' edge fade sizing, grain tile size and rim stroke width. Both are keyed by the
            ' contract's family.
            Dim at As Values.DRAVOLIOAcrylicEffectTuningProfiles.AcrylicTuning = ResolveCoolAcrylicTuning(fam)
            Dim fx As Values.DRAVOLIOAcrylicEffectTuningProfiles.FensterFxTuning = ResolveCoolAcrylicFxTuning(fam)

            Dim topCol As SKColor = palette.Top
            Dim midCol As SKColor = palette.Mid
            Dim botCol As SKColor = palette.Bot
            ' The per-family wash adjustment happens only on this path. Callers of the BaseRect
            ' overload pass the wash they want to use.
            Dim wash As SKColor = ResolveCoolAcrylicWash(fam, palette.Wash)
            Dim borderOuter As SKColor = palette.BorderOuter
            Dim borderInner As SKColor = palette.BorderInner
            Dim intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile = Values.DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(fam)

            ' Body layers come first. Each overlay below composites over what was drawn before it,
            ' so the order of these calls sets what shows on top.
            DrawCoolAcrylicBody(
        canvas,
        baseRect,
        rr,
        dpi,
        fam,
        topCol,
        midCol,
        botCol,
        wash,
        borderOuter,
        If(drawRims, borderInner, SKColors.Transparent))

            ' Only the Menu family gets the extra top edge highlight band.
            If fam = SurfaceFamily.Menu Then
                DrawCoolAcrylicTopEdgeHighlight(canvas, baseRect, rr, dpi, midCol)
            End If

            ' ResolveCoolAcrylicTuning already sets GlossA to 0 when UseTopSheen is False. Here
            ' the alpha is rescaled by sheen strength and top band emphasis.
            If at.GlossA > 0 AndAlso intensity.UseTopSheen AndAlso intensity.SheenStrength > 0.0F Then
                DrawCoolAcrylicTopGlossBand(canvas, baseRect, rr, dpi, midCol, wash, ResolveTopGlossAlpha(at.GlossA, intensity), intensity)
            End If

            ' Edge fade needs both a nonzero alpha and a positive size. DrawCoolAcrylicEdgeFade
            ' also skips rects too small for two fade bands.
            If fx.EdgeFadeAlpha > 0 AndAlso fx.EdgeFadeSizeDip > 0.0F Then
                DrawCoolAcrylicEdgeFade(canvas, baseRect, rr, dpi, midCol, wash, fx.EdgeFadeAlpha, fx.EdgeFadeSizeDip, fx.EdgeFadeTopBoost)
            End If

            If at.GrainA > 0 AndAlso fx.GrainTileDip > 0.0F Then
                DrawCoolAcrylicGrain(canvas, baseRect, rr, dpi, at.GrainA, fx.GrainTileDip)
            End If

            If at.ShadeBotA > 0 Then
                DrawCoolAcrylicBottomInnerShade(canvas, baseRect, rr, dpi, midCol, at.ShadeBotA, intensity)
            End If

            ' The rim stroke is at least 1 px. For example, StrokeDip 1 at dpi 1.5 gives 1.5 px,
            ' and at dpi 0.8 it gives 1 px.
            If drawRims Then
                Dim strokeW As Single = Math.Max(1.0F, fx.StrokeDip * dpi)
                If strokeW >= 0.75F Then
                    DrawCoolAcrylicRims(canvas, baseRect, rr, dpi, midCol, borderOuter, borderInner, strokeW, at.RimA, intensity)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds or reuses the body and shine gradients. The colors are derived first, because the
        ''' cache key depends on the derived top1 and bot1, not on the raw palette. The shaders are
        ''' rebuilt only when one is missing, or when the family, size/dpi key or color key changed.
        ''' </summary>
        Private Sub EnsureCoolAcrylicShaders(ByVal baseRect As SKRect,
                                     ByVal dpi As Single,
                                     ByVal fam As SurfaceFamily,
                                     ByVal topCol As SKColor,
                                     ByVal midCol As SKColor,
                                     ByVal botCol As SKColor,
                                     ByVal wash As SKColor)

            ' The size key holds integer W, H and Dpi100 from BuildSizeDpiKey. The gradient
            ' geometry below uses sz.W and sz.H, not the float rect.
            Dim sz As DRAVOLIOVisualPrimitivesPainter.SizeDpiKey = DRAVOLIOVisualPrimitivesPainter.BuildSizeDpiKey(baseRect, dpi)
            Dim intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile = Values.DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(fam)
            Dim recipe As AcrylicFamilyRecipe = ResolveAcrylicFamilyRecipe(fam)

            ' These five colors are the body gradient's stops from top to bottom. midCol is used
            ' unchanged as the center stop.
            Dim top1 As SKColor = ResolveTop1Color(topCol, midCol, wash, intensity, recipe)
            Dim top2 As SKColor = ResolveTop2Color(topCol, midCol, intensity, recipe)
            Dim mid As SKColor = midCol
            Dim bot2 As SKColor = ResolveBot2Color(midCol, botCol, intensity, recipe)
            Dim bot1 As SKColor = ResolveBot1Color(botCol, midCol, intensity, recipe)
            Dim col As DRAVOLIOVisualPrimitivesPainter.AcrylicColorKey = DRAVOLIOVisualPrimitivesPainter.BuildAcrylicColorKey(top1, mid, bot1, wash)

            ' The stored last-build values are packed into the same key types, so the shared
            ' equality helpers can compare them.
            Dim cacheSize As DRAVOLIOVisualPrimitivesPainter.SizeDpiKey =
        New DRAVOLIOVisualPrimitivesPainter.SizeDpiKey() With {.W = _lastW, .H = _lastH, .Dpi100 = _lastDpi100}
            Dim cacheColors As DRAVOLIOVisualPrimitivesPainter.AcrylicColorKey =
        New DRAVOLIOVisualPrimitivesPainter.AcrylicColorKey() With {.Top = _lastTop, .Mid = _lastMid, .Bot = _lastBot, .Wash = _lastWash}

            Dim needs As Boolean =
        (_bodyShader Is Nothing OrElse _shineShader Is Nothing OrElse
         _lastFam <> fam OrElse
         Not DRAVOLIOVisualPrimitivesPainter.SizeDpiKeyEquals(sz, cacheSize) OrElse
         Not DRAVOLIOVisualPrimitivesPainter.AcrylicColorKeyEquals(col, cacheColors))

            If Not needs Then Exit Sub

            ' The old shaders are disposed before they are replaced, because this instance owns
            ' them.
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_bodyShader)
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_shineShader)

            ' The gradient runs vertically from y 0 to sz.H. With Fenster-family stops and H =
            ' 200, top1 sits at 0, top2 at 24, mid at 92, bot2 at 160 and bot1 at 200.
            _bodyShader = SKShader.CreateLinearGradient(
        New SKPoint(0, 0),
        New SKPoint(0, sz.H),
        New SKColor() {top1, top2, mid, bot2, bot1},
        recipe.BodyStops,
        SKShaderTileMode.Clamp)

            ' The shine covers the top part of the surface. For example, H = 200 and
            ' SheenHeightMul 1.2 give a bottom of 92 × 1.2 = 110.4, and dpi 1 gives an inset of 2,
            ' so the rect is (2, 2, W-2, 110.4).
            Dim inset As Single = 2.0F * dpi
            Dim shineBase As Single = sz.H * 0.46F
            Dim shineY As Single = shineBase * intensity.SheenHeightMul
            Dim shineR As New SKRect(inset, inset, sz.W - inset, shineY)
            Dim shineHi As SKColor = Values.ColorMath.Mix(wash, midCol, recipe.ShineHiWashMix)
            Dim shineMid As SKColor = Values.ColorMath.Mix(midCol, wash, recipe.ShineMidWashMix)

            ' When UseTopSheen is False, both alphas are 0. Otherwise they are recipe base plus
            ' multiplier times strength. For example, at strength 0.5 the mid stop is 7 + 5.5 =
            ' 12.5, which CInt rounds to even, giving 12.
            Dim shineHiA As Byte = If(intensity.UseTopSheen, CByte(Math.Max(0, Math.Min(255, CInt(recipe.ShineHiBaseA + recipe.ShineHiMulA * intensity.SheenStrength)))), CByte(0))
            Dim shineMidA As Byte = If(intensity.UseTopSheen, CByte(Math.Max(0, Math.Min(255, CInt(recipe.ShineMidBaseA + recipe.ShineMidMulA * intensity.SheenStrength)))), CByte(0))

            ' Three stops fade from the translucent high color through the mid color to
            ' transparent at the shine rect's bottom. The rect's width only sets the gradient's x
            ' anchor.
            _shineShader = SKShader.CreateLinearGradient(
        New SKPoint(shineR.Left, shineR.Top),
        New SKPoint(shineR.Left, shineR.Bottom),
        New SKColor() {Values.ColorMath.WithAlpha(shineHi, shineHiA),
                       Values.ColorMath.WithAlpha(shineMid, shineMidA),
                       Values.Color.Core.Transparent},
        recipe.ShineStops,
        SKShaderTileMode.Clamp)

            ' The key is recorded only after both shaders were created, so if creation throws, the
            ' next call tries again.
            _lastW = sz.W
            _lastH = sz.H
            _lastDpi100 = sz.Dpi100

            _lastFam = fam
            _lastTop = col.Top
            _lastMid = col.Mid
            _lastBot = col.Bot
            _lastWash = col.Wash
        End Sub

        ''' <summary>
        ''' Keeps one 64×64 grey noise bitmap and a repeating shader scaled to the requested tile
        ''' size. Both are rebuilt only when the dpi or tile key changes, or when either object is
        ''' missing.
        ''' </summary>
        Private Sub EnsureGrainCache(ByVal dpi As Single,
                             ByVal grainTileDip As Single)

            Dim dpi100 As Integer = Math.Max(1, DRAVOLIOVisualPrimitivesPainter.ToDpi100(dpi))
            Dim tilePx As Single = grainTileDip * dpi

            ' For example, grainTileDip 48 at dpi 1.5 gives tilePx 72 and tile100 7200. The Max
            ' keeps the key at 1 or more for zero or negative sizes.
            Dim tile100 As Integer = Math.Max(1, CInt(tilePx * 100.0F))

            Dim rebuild As Boolean =
        (_grainShader Is Nothing OrElse
         _grainBmp Is Nothing OrElse
         _grainLastDpi100 <> dpi100 OrElse
         _grainLastTilePx100 <> tile100)

            If Not rebuild Then Exit Sub

            ' The old shader and bitmap are released with failures swallowed, and the fields are
            ' nulled either way so a half-disposed object is never reused.
            Try
                If _grainShader IsNot Nothing Then _grainShader.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try
            _grainShader = Nothing

            Try
                If _grainBmp IsNot Nothing Then _grainBmp.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try
            _grainBmp = Nothing

            ' The key is stored before the rebuild. If building then fails, _grainShader stays
            ' Nothing and the rebuild test fires again on the next call.
            _grainLastDpi100 = dpi100
            _grainLastTilePx100 = tile100

            Dim sizePx As Integer = 64

            Dim w As Integer = sizePx
            Dim h As Integer = sizePx

            Dim bmp As New SKBitmap(w, h, SKColorType.Bgra8888, SKAlphaType.Premul)

            ' A fixed seed gives the same noise sequence on every rebuild, so the grain pattern
            ' does not change when dpi or tile size changes.
            Dim rng As New Random(1337)
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    ' Random.Next excludes its upper bound, so each opaque grey pixel lies in
                    ' 122..134, close to mid-grey.
                    Dim v As Integer = 128 + rng.Next(-6, 7)
                    If v < 0 Then v = 0
                    If v > 255 Then v = 255
                    bmp.SetPixel(x, y, New SKColor(CByte(v), CByte(v), CByte(v), 255))
                Next
            Next

            _grainBmp = bmp

            ' The bitmap is scaled so one 64 px tile spans tilePx. For example, 72 px gives a
            ' scale of 1.125. The scale never drops below 0.2, so a tile never shrinks under 12.8
            ' px.
            Dim sx As Single = tilePx / CSng(w)
            Dim sy As Single = tilePx / CSng(h)
            If sx < 0.2F Then sx = 0.2F
            If sy < 0.2F Then sy = 0.2F

            Dim m As SKMatrix = SKMatrix.CreateScale(sx, sy)

            ' The shader repeats in both directions, so one small bitmap covers a surface of any
            ' size.
            _grainShader = SKShader.CreateBitmap(
        _grainBmp,
        SKShaderTileMode.Repeat,
        SKShaderTileMode.Repeat,
        m)
        End Sub

#End Region

#Region "Section: Family Tuning And Local Helpers"
        ' - Cool acrylic tuning, palette tuning, local resource helpers, and small utility functions live here.

#Region "Local Utils"

        ''' <summary>
        ''' NaN and infinities map to 0 rather than to either bound.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' CInt rounds, and the result is clamped to 0..255. For example, 200 × 1.18 gives 236, and
        ''' 230 × 1.18 = 271.4 gives 255.
        ''' </summary>
        Private Shared Function ScaleByte(v As Byte, mul As Single) As Byte
            Dim i As Integer = CInt(v * mul)
            If i < 0 Then i = 0
            If i > 255 Then i = 255
            Return CByte(i)
        End Function

        ''' <summary>
        ''' Maps a strength in 0..1 to a multiplier in 0.76..1.18. For example, strength 0.5 gives
        ''' 0.97.
        ''' </summary>
        Private Shared Function StrengthToMul(v As Single) As Single
            v = Clamp01(v)
            Return 0.76F + (v * 0.42F)
        End Function

        ''' <summary>
        ''' Logs and swallows a failing Dispose, so teardown continues with the remaining resources.
        ''' </summary>
        Private Shared Sub SafeDisposePaint(p As SKPaint)
            If p Is Nothing Then Exit Sub
            Try
                p.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            End Try
        End Sub

        ''' <summary>
        ''' ByRef lets the Finally null the caller's field even when Dispose throws.
        ''' </summary>
        Private Shared Sub SafeDisposeBitmap(ByRef bmp As SKBitmap)
            If bmp Is Nothing Then Exit Sub
            Try
                bmp.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
            Finally
                bmp = Nothing
            End Try
        End Sub

#End Region
#Region "Cool Acrylic Family Tuning Boards"


        ''' <summary>
        ''' Cool acrylic tuning board.
        ''' Tune each DRAVOLIO family independently so topbar / menu / dropdown / panel
        ''' can each have its own crispness / paper-grain / loupe-glow recipe from
        ''' this same private painter service.
        ''' </summary>
        Private Shared Function ResolveCoolAcrylicTuning(ByVal fam As SurfaceFamily) As Values.DRAVOLIOAcrylicEffectTuningProfiles.AcrylicTuning
            ' The per-family base tuning is adjusted by that family's intensity profile, so both
            ' lookups must use the same fam.
            Dim baseTuning As Values.DRAVOLIOAcrylicEffectTuningProfiles.AcrylicTuning = Values.DRAVOLIOAcrylicEffectTuningProfiles.ResolveAcrylic(fam)
            Dim intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile = Values.DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(fam)

            ' Emphasis 0.18 and anchor 0.14 leave these values unchanged. For example,
            ' TopBandEmphasis 0.68 adds (0.5 × 0.14) = 0.07 to BaseMixT before the result is
            ' clamped to 0..1.
            baseTuning.BaseMixT = Clamp01(baseTuning.BaseMixT + ((intensity.TopBandEmphasis - 0.18F) * 0.14F))
            baseTuning.CoolBotT = Clamp01(baseTuning.CoolBotT + ((intensity.BottomAnchorStrength - 0.14F) * 0.1F))
            ' Border and rim alphas are scaled by StrengthToMul: 0.76 at strength 0, 0.97 at 0.5,
            ' 1.18 at 1, with the result clamped to 255.
            baseTuning.BorderA = ScaleByte(baseTuning.BorderA, StrengthToMul(intensity.OuterBorderStrength))
            baseTuning.RimA = ScaleByte(baseTuning.RimA, StrengthToMul(intensity.InnerBorderStrength))

            ' Turning sheen off removes the gloss band entirely. Otherwise GlossA is scaled by
            ' 0.58..1.0. For example, strength 0.5 gives 0.79, so 40 becomes 32.
            If intensity.UseTopSheen = False Then
                baseTuning.GlossA = 0
            Else
                baseTuning.GlossA = ScaleByte(baseTuning.GlossA, 0.58F + (intensity.SheenStrength * 0.42F))
            End If

            baseTuning.ShadeBotA = ScaleByte(baseTuning.ShadeBotA, StrengthToMul(intensity.BottomAnchorStrength))
            Return baseTuning
        End Function

        ''' <summary>
        ''' A direct pass-through to the effect tuning profiles, keyed by family.
        ''' </summary>
        Private Shared Function ResolveCoolAcrylicFxTuning(ByVal fam As SurfaceFamily) As Values.DRAVOLIOAcrylicEffectTuningProfiles.FensterFxTuning
            Return Values.DRAVOLIOAcrylicEffectTuningProfiles.ResolveFensterFx(fam)
        End Function

        ''' <summary>
        ''' Only on the rect-plus-context path. Menu mixes the wash toward transparent by 0.5 minus
        ''' TopBandEmphasis × 0.04 (0.48 at emphasis 0.5). Fenster, DropDown and ListBox use 0.34
        ''' minus emphasis × 0.03 (0.325 at emphasis 0.5). Other families get the wash unchanged.
        ''' </summary>
        Private Shared Function ResolveCoolAcrylicWash(ByVal fam As SurfaceFamily,
                                                   ByVal wash As SKColor) As SKColor
            Dim intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile = Values.DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(fam)

            Select Case fam
                Case SurfaceFamily.Menu
                    Return Values.ColorMath.Mix(wash, SKColors.Transparent, 0.5F - (intensity.TopBandEmphasis * 0.04F))

                Case SurfaceFamily.Fenster,
                 SurfaceFamily.DropDown,
                 SurfaceFamily.ListBox
                    Return Values.ColorMath.Mix(wash, SKColors.Transparent, 0.34F - (intensity.TopBandEmphasis * 0.03F))

                Case Else
                    Return wash
            End Select
        End Function

        ''' <summary>
        ''' Families fall into groups with their own stops and mix weights. All groups here share
        ''' the same darkening and shine constants. The Case Else recipe has the same values as the
        ''' ListSurface/Row/DataGrid group.
        ''' </summary>
        Private Shared Function ResolveAcrylicFamilyRecipe(ByVal fam As SurfaceFamily) As AcrylicFamilyRecipe
            Select Case fam
                Case SurfaceFamily.Fenster,
                 SurfaceFamily.DropDown,
                 SurfaceFamily.Menu,
                 SurfaceFamily.ListBox
                    Return New AcrylicFamilyRecipe With {
                .BodyStops = New Single() {0.0F, 0.12F, 0.46F, 0.8F, 1.0F},
                .ShineStops = New Single() {0.0F, 0.26F, 1.0F},
                .TopToWashMix = 0.18F,
                .TopToMidMix = 0.22F,
                .MidToBotMix = 0.52F,
                .BotReturnMix = 0.14F,
                .TopLiftWhiteMul = 0.095F,
                .TopLiftMidWhiteMul = 0.045F,
                .BottomDarkBot2Mul = 0.2F,
                .BottomDarkBot1Mul = 0.28F,
                .ShineHiWashMix = 0.38F,
                .ShineMidWashMix = 0.24F,
                .ShineHiBaseA = 18.0F,
                .ShineHiMulA = 20.0F,
                .ShineMidBaseA = 7.0F,
                .ShineMidMulA = 11.0F
                    }

                Case SurfaceFamily.ListSurface,
                 SurfaceFamily.Row,
                 SurfaceFamily.DataGrid
                    Return New AcrylicFamilyRecipe With {
                .BodyStops = New Single() {0.0F, 0.14F, 0.48F, 0.82F, 1.0F},
                .ShineStops = New Single() {0.0F, 0.3F, 1.0F},
                .TopToWashMix = 0.12F,
                .TopToMidMix = 0.26F,
                .MidToBotMix = 0.46F,
                .BotReturnMix = 0.22F,
                .TopLiftWhiteMul = 0.09F,
                .TopLiftMidWhiteMul = 0.045F,
                .BottomDarkBot2Mul = 0.2F,
                .BottomDarkBot1Mul = 0.28F,
                .ShineHiWashMix = 0.38F,
                .ShineMidWashMix = 0.24F,
                .ShineHiBaseA = 18.0F,
                .ShineHiMulA = 20.0F,
                .ShineMidBaseA = 7.0F,
                .ShineMidMulA = 11.0F
                    }

                ' The button, input/combo and chip recipes use -1 for TopToWashMix, so their top
                ' stop lifts toward white instead of toward the wash. Only the button recipe also
                ' uses -1 for BotReturnMix.
                Case SurfaceFamily.ButtonDravolio
                    Return New AcrylicFamilyRecipe With {
                .BodyStops = New Single() {0.0F, 0.16F, 0.5F, 0.84F, 1.0F},
                .ShineStops = New Single() {0.0F, 0.36F, 1.0F},
                .TopToWashMix = -1.0F,
                .TopToMidMix = 0.22F,
                .MidToBotMix = 0.42F,
                .BotReturnMix = -1.0F,
                .TopLiftWhiteMul = 0.1F,
                .TopLiftMidWhiteMul = 0.05F,
                .BottomDarkBot2Mul = 0.2F,
                .BottomDarkBot1Mul = 0.28F,
                .ShineHiWashMix = 0.38F,
                .ShineMidWashMix = 0.24F,
                .ShineHiBaseA = 18.0F,
                .ShineHiMulA = 20.0F,
                .ShineMidBaseA = 7.0F,
                .ShineMidMulA = 11.0F
                    }

                Case SurfaceFamily.Input,
                 SurfaceFamily.ComboBox
                    Return New AcrylicFamilyRecipe With {
                .BodyStops = New Single() {0.0F, 0.2F, 0.56F, 0.86F, 1.0F},
                .ShineStops = New Single() {0.0F, 0.42F, 1.0F},
                .TopToWashMix = -1.0F,
                .TopToMidMix = 0.34F,
                .MidToBotMix = 0.34F,
                .BotReturnMix = 0.16F,
                .TopLiftWhiteMul = 0.085F,
                .TopLiftMidWhiteMul = 0.042F,
                .BottomDarkBot2Mul = 0.2F,
                .BottomDarkBot1Mul = 0.28F,
                .ShineHiWashMix = 0.38F,
                .ShineMidWashMix = 0.24F,
                .ShineHiBaseA = 18.0F,
                .ShineHiMulA = 20.0F,
                .ShineMidBaseA = 7.0F,
                .ShineMidMulA = 11.0F
                    }

                Case SurfaceFamily.Chip
                    Return New AcrylicFamilyRecipe With {
                .BodyStops = New Single() {0.0F, 0.18F, 0.52F, 0.84F, 1.0F},
                .ShineStops = New Single() {0.0F, 0.4F, 1.0F},
                .TopToWashMix = -1.0F,
                .TopToMidMix = 0.28F,
                .MidToBotMix = 0.3F,
                .BotReturnMix = 0.14F,
                .TopLiftWhiteMul = 0.09F,
                .TopLiftMidWhiteMul = 0.045F,
                .BottomDarkBot2Mul = 0.2F,
                .BottomDarkBot1Mul = 0.28F,
                .ShineHiWashMix = 0.38F,
                .ShineMidWashMix = 0.24F,
                .ShineHiBaseA = 18.0F,
                .ShineHiMulA = 20.0F,
                .ShineMidBaseA = 7.0F,
                .ShineMidMulA = 11.0F
                    }

                Case Else
                    Return New AcrylicFamilyRecipe With {
                .BodyStops = New Single() {0.0F, 0.14F, 0.48F, 0.82F, 1.0F},
                .ShineStops = New Single() {0.0F, 0.3F, 1.0F},
                .TopToWashMix = 0.12F,
                .TopToMidMix = 0.26F,
                .MidToBotMix = 0.46F,
                .BotReturnMix = 0.22F,
                .TopLiftWhiteMul = 0.09F,
                .TopLiftMidWhiteMul = 0.045F,
                .BottomDarkBot2Mul = 0.2F,
                .BottomDarkBot1Mul = 0.28F,
                .ShineHiWashMix = 0.38F,
                .ShineMidWashMix = 0.24F,
                .ShineHiBaseA = 18.0F,
                .ShineHiMulA = 20.0F,
                .ShineMidBaseA = 7.0F,
                .ShineMidMulA = 11.0F
                    }
            End Select
        End Function

        ''' <summary>
        ''' For example, with TopToWashMix 0.18 and TopBandEmphasis 0.5, topCol is mixed with wash
        ''' at weight 0.20, then with white at weight 0.5 × 0.095 = 0.0475. With the -1 sentinel,
        ''' the first mix is with white at 0.06 + 0.025 = 0.085. midCol is not used.
        ''' </summary>
        Private Shared Function ResolveTop1Color(ByVal topCol As SKColor,
                                          ByVal midCol As SKColor,
                                          ByVal wash As SKColor,
                                          ByVal intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile,
                                          ByVal recipe As AcrylicFamilyRecipe) As SKColor
            Dim top1 As SKColor

            If recipe.TopToWashMix >= 0.0F Then
                top1 = Values.ColorMath.Mix(topCol, wash, recipe.TopToWashMix + (intensity.TopBandEmphasis * 0.04F))
            Else
                top1 = Values.ColorMath.Mix(topCol, SKColors.White, 0.06F + (intensity.TopBandEmphasis * 0.05F))
            End If

            If intensity.TopBandEmphasis > 0.0F Then
                top1 = Values.ColorMath.Mix(top1, SKColors.White, intensity.TopBandEmphasis * recipe.TopLiftWhiteMul)
            End If

            Return top1
        End Function

        ''' <summary>
        ''' The top2 stop mixes topCol with midCol at TopToMidMix plus emphasis × 0.04. For example,
        ''' 0.22 + 0.02 = 0.24 at emphasis 0.5. It then gets a smaller white lift, 0.5 × 0.045 =
        ''' 0.0225.
        ''' </summary>
        Private Shared Function ResolveTop2Color(ByVal topCol As SKColor,
                                          ByVal midCol As SKColor,
                                          ByVal intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile,
                                          ByVal recipe As AcrylicFamilyRecipe) As SKColor
            Dim top2 As SKColor = Values.ColorMath.Mix(topCol, midCol, recipe.TopToMidMix + (intensity.TopBandEmphasis * 0.04F))
            If intensity.TopBandEmphasis > 0.0F Then
                top2 = Values.ColorMath.Mix(top2, SKColors.White, intensity.TopBandEmphasis * recipe.TopLiftMidWhiteMul)
            End If
            Return top2
        End Function

        ''' <summary>
        ''' For example, with MidToBotMix 0.52 and BottomAnchorStrength 0.5, midCol is mixed with
        ''' botCol at 0.54. The result is then moved 0.5 × 0.2 = 0.1 of the way to its own
        ''' TowardBlack(…, 0.16) version. A strength of 0 skips the darkening.
        ''' </summary>
        Private Shared Function ResolveBot2Color(ByVal midCol As SKColor,
                                          ByVal botCol As SKColor,
                                          ByVal intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile,
                                          ByVal recipe As AcrylicFamilyRecipe) As SKColor
            Dim bot2 As SKColor = Values.ColorMath.Mix(midCol, botCol, recipe.MidToBotMix + (intensity.BottomAnchorStrength * 0.04F))
            If intensity.BottomAnchorStrength > 0.0F Then
                bot2 = Values.ColorMath.Mix(bot2,
                                    Values.ColorMath.TowardBlack(bot2, 0.16F),
                                    intensity.BottomAnchorStrength * recipe.BottomDarkBot2Mul)
            End If
            Return bot2
        End Function

        ''' <summary>
        ''' The bottom stop mixes botCol back toward midCol by BotReturnMix. With the -1 sentinel it
        ''' mixes toward black instead, at 0.06 + strength × 0.04. Then, like bot2, it is darkened,
        ''' here by strength × 0.28 toward TowardBlack(…, 0.2).
        ''' </summary>
        Private Shared Function ResolveBot1Color(ByVal botCol As SKColor,
                                          ByVal midCol As SKColor,
                                          ByVal intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile,
                                          ByVal recipe As AcrylicFamilyRecipe) As SKColor
            Dim bot1 As SKColor

            If recipe.BotReturnMix >= 0.0F Then
                bot1 = Values.ColorMath.Mix(botCol, midCol, recipe.BotReturnMix)
            Else
                bot1 = Values.ColorMath.Mix(botCol, SKColors.Black, 0.06F + (intensity.BottomAnchorStrength * 0.04F))
            End If

            If intensity.BottomAnchorStrength > 0.0F Then
                bot1 = Values.ColorMath.Mix(bot1,
                                    Values.ColorMath.TowardBlack(bot1, 0.2F),
                                    intensity.BottomAnchorStrength * recipe.BottomDarkBot1Mul)
            End If

            Return bot1
        End Function

        ''' <summary>
        ''' Draws a one-line white highlight near the top of the local rect and stays out when
        ''' TopBandEmphasis is zero or less. For example, at dpi 1.25 the line is at y 1.25, 1.1875
        ''' px thick. At emphasis 0.5 its alpha is 12 + 9 = 21.
        ''' </summary>
        Private Sub DrawCoolAcrylicTopEdgeMicroHighlight(ByVal canvas As SKCanvas,
                                                 ByVal lr As SKRect,
                                                 ByVal radius As Single,
                                                 ByVal dpi As Single,
                                                 ByVal midCol As SKColor,
                                                 ByVal intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)
            If canvas Is Nothing Then Exit Sub
            If lr.Width <= 1.0F OrElse lr.Height <= 1.0F Then Exit Sub
            If intensity.TopBandEmphasis <= 0.0F Then Exit Sub

            Dim yTop As Single = Math.Max(0.5F, dpi)
            Dim thick As Single = Math.Max(1.0F, 0.95F * dpi)
            Dim a As Byte = CByte(Math.Max(0, Math.Min(255, CInt(12.0F + (intensity.TopBandEmphasis * 18.0F)))))
            Dim col As SKColor = Values.ColorMath.WithAlpha(Values.ColorMath.Mix(SKColors.White, midCol, 0.06F), a)

            _hairline.StrokeWidth = thick
            _hairline.Color = col
            _hairline.Shader = Nothing

            ' Each end is inset by half the corner radius so the line stays off the rounded
            ' corners.
            canvas.DrawLine(lr.Left + (radius * 0.5F), yTop, lr.Right - (radius * 0.5F), yTop, _hairline)
        End Sub

        ''' <summary>
        ''' Darkens toward the bottom edge with a Multiply radial gradient. For example, W 300 and H
        ''' 100 give a center at (150, 96) and a radius of 270. The gradient is transparent up to
        ''' 64% of that radius. At BottomAnchorStrength 0.5 the outer alpha is 10 + 8 = 18.
        ''' </summary>
        Private Sub DrawCoolAcrylicInnerBottomVignette(ByVal canvas As SKCanvas,
                                               ByVal lr As SKRect,
                                               ByVal radius As Single,
                                               ByVal botCol As SKColor,
                                               ByVal intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)
            If canvas Is Nothing Then Exit Sub
            If lr.Width <= 1.0F OrElse lr.Height <= 1.0F Then Exit Sub
            If intensity.BottomAnchorStrength <= 0.0F Then Exit Sub

            Dim botDark As Byte = CByte(Math.Max(0, Math.Min(255, CInt(10.0F + (intensity.BottomAnchorStrength * 16.0F)))))

            Using botVigShader As SKShader = SKShader.CreateRadialGradient(
            New SKPoint(lr.MidX, lr.Top + (lr.Height * 0.96F)),
            Math.Max(lr.Width, lr.Height) * 0.9F,
            New SKColor() {SKColors.Transparent, Values.ColorMath.WithAlpha(Values.ColorMath.Mix(botCol, SKColors.Black, 0.12F), botDark)},
            New Single() {0.64F, 1.0F},
            SKShaderTileMode.Clamp)


                ' This pass makes its own short-lived paint instead of a shared slot. The Using
                ' blocks dispose both the paint and its shader after one draw.
                Dim botVig As SKPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .BlendMode = SKBlendMode.Multiply,
                .Shader = botVigShader
                }

                Using botVig
                    canvas.DrawRoundRect(lr, radius, radius, botVig)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Lightens the body with a white radial gradient in Screen mode. The center sits 36% down
        ''' at TopBandEmphasis 0 and 24% down at emphasis 1. At BodyGlowStrength 0.5 the radius is
        ''' 0.95 × max(W, H), the core alpha is 17 and the mid alpha is 6.5, which rounds to 6.
        ''' </summary>
        Private Sub DrawCoolAcrylicBodyGlow(ByVal canvas As SKCanvas,
                                    ByVal lr As SKRect,
                                    ByVal radius As Single,
                                    ByVal intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)

            Dim centerX As Single = lr.MidX
            Dim centerY As Single = lr.Top + (lr.Height * (0.24F + (0.12F * (1.0F - intensity.TopBandEmphasis))))
            Dim radiusFade As Single = Math.Max(lr.Width, lr.Height) * (0.88F + (0.14F * intensity.BodyGlowStrength))
            Dim coreAlpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(8.0F + (18.0F * intensity.BodyGlowStrength)))))
            Dim midAlpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(3.0F + (7.0F * intensity.BodyGlowStrength)))))

            Using glowShader As SKShader = SKShader.CreateRadialGradient(
            New SKPoint(centerX, centerY),
            radiusFade,
            New SKColor() {New SKColor(255, 255, 255, coreAlpha),
                       New SKColor(255, 255, 255, midAlpha),
                       SKColors.Transparent},
            New Single() {0.0F, 0.46F, 1.0F},
            SKShaderTileMode.Clamp)

                ' _glow goes back to no shader and SrcOver before the shader is disposed.
                _glow.Shader = glowShader
                _glow.BlendMode = SKBlendMode.Screen
                canvas.DrawRoundRect(lr, radius, radius, _glow)
                _glow.Shader = Nothing
                _glow.BlendMode = SKBlendMode.SrcOver
            End Using
        End Sub

        ''' <summary>
        ''' Draws the cached _shineShader over the top of the body. The band height is the larger of
        ''' 46% of the height and 12 × dpi, times SheenHeightMul, clamped to the rect bottom. For
        ''' example, H 40 at dpi 1 gives 18.4.
        ''' </summary>
        Private Sub DrawCoolAcrylicTopSheen(ByVal canvas As SKCanvas,
                                    ByVal lr As SKRect,
                                    ByVal radius As Single,
                                    ByVal dpi As Single,
                                    ByVal intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)

            Dim inset As Single = 2.0F * dpi
            Dim shineHeight As Single = Math.Max(lr.Height * 0.46F, 12.0F * dpi) * intensity.SheenHeightMul

            Dim shineR As New SKRect(
            lr.Left + inset,
            lr.Top + inset,
            lr.Right - inset,
            Math.Min(lr.Bottom, lr.Top + shineHeight))

            _shine.Shader = _shineShader
            _shine.BlendMode = SKBlendMode.Screen
            ' With a shader set, only the paint alpha takes effect, so SheenStrength 0.6 scales
            ' the shine by 153/255.
            _shine.Color = New SKColor(255, 255, 255, CByte(Math.Max(0, Math.Min(255, CInt(255.0F * intensity.SheenStrength)))))

            ' The sheen's corners are 2 × dpi tighter than the body's, but never under 2. For
            ' example, radius 8 at dpi 1 gives 6, and radius 3 gives 2.
            Dim intRad As Single = 2.0F * dpi
            Dim shineR2 As Single = Math.Max(2.0F, radius - intRad)

            canvas.DrawRoundRect(shineR, shineR2, shineR2, _shine)

            _shine.Shader = Nothing
            _shine.BlendMode = SKBlendMode.SrcOver
            _shine.Color = SKColors.White
        End Sub

        ''' <summary>
        ''' Draws an outer stroke and an optional inner stroke inside the body. Each takes its
        ''' color's own alpha times 0.72 + strength × 0.56. Strength 0.5 keeps the alpha as is, and
        ''' strength 1 turns alpha 120 into 154.
        ''' </summary>
        Private Sub DrawCoolAcrylicBorderHierarchy(ByVal canvas As SKCanvas,
                                           ByVal baseRect As SKRect,
                                           ByVal radius As Single,
                                           ByVal dpi As Single,
                                           ByVal borderOuter As SKColor,
                                           ByVal borderInner As SKColor,
                                           ByVal outerStrength As Single,
                                           ByVal innerStrength As Single)
            If canvas Is Nothing Then Exit Sub
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Exit Sub

            Dim thickOuter As Single = Math.Max(1.05F * dpi, 1.0F)
            ' BuildStrokeRoundRectInfo returns the stroke rect, radius and width. The outer stroke
            ' has inset 0; the inner one below uses the same width, inset by 1 × dpi.
            Dim strokeOuter As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo =
                DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(baseRect, radius, dpi, 0.0F, thickOuter)
            If strokeOuter.HasValue Then
                _strokeOuter.IsAntialias = True
                _strokeOuter.StrokeWidth = strokeOuter.StrokeWidth
                _strokeOuter.Color = Values.ColorMath.WithAlpha(borderOuter, CByte(Math.Max(0, Math.Min(255, CInt(borderOuter.Alpha * (0.72F + (outerStrength * 0.56F)))))))
                canvas.DrawRoundRect(strokeOuter.Rect, strokeOuter.Radius, strokeOuter.Radius, _strokeOuter)
            End If

            ' A transparent inner border skips the inner stroke. This is how the no-rims path and
            ' the border-free overload drop it.
            If borderInner.Alpha = 0 Then Exit Sub

            Dim strokeInner As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo =
                DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(baseRect, radius, dpi, 1.0F * dpi, thickOuter)
            If Not strokeInner.HasValue Then Exit Sub

            _strokeInner.IsAntialias = True
            _strokeInner.StrokeWidth = strokeInner.StrokeWidth
            _strokeInner.Color = Values.ColorMath.WithAlpha(borderInner, CByte(Math.Max(0, Math.Min(255, CInt(borderInner.Alpha * (0.72F + (innerStrength * 0.56F)))))))
            canvas.DrawRoundRect(strokeInner.Rect, strokeInner.Radius, strokeInner.Radius, _strokeInner)
        End Sub

        ''' <summary>
        ''' Scales the gloss alpha by 0.68 + SheenStrength × 0.34 + TopBandEmphasis × 0.08, clamped
        ''' to 255. For example, base 40 with strength 1 and emphasis 0.5 gives a multiplier of 1.06
        ''' and an alpha of 42.
        ''' </summary>
        Private Shared Function ResolveTopGlossAlpha(ByVal baseAlpha As Byte,
                                             ByVal intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile) As Byte
            Dim mul As Single = 0.68F + (intensity.SheenStrength * 0.34F) + (intensity.TopBandEmphasis * 0.08F)
            Return CByte(Math.Max(0, Math.Min(255, CInt(baseAlpha * mul))))
        End Function

        ''' <summary>
        ''' TOP GLOSS:
        ''' Cool-neutral only -> NO warm spill / NO warm ripple.
        ''' </summary>
        Private Sub DrawCoolAcrylicTopGlossBand(canvas As SKCanvas,
                                   r As SKRect,
                                   radiusPx As Single,
                                   dpi As Single,
                                   midCol As SKColor,
                                   wash As SKColor,
                                   topGlossAlpha As Byte,
                                   intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)
            ' Returns when the gloss alpha or sheen strength is zero, or when the band would be 1
            ' px or less.
            If topGlossAlpha = 0 Then Exit Sub

            If intensity.SheenStrength <= 0.0F Then Exit Sub

            ' The band height is the smaller of 46% of the height and 36 × dpi, scaled by 0.94 +
            ' (SheenHeightMul − 1) × 0.72. For example, H 100 at dpi 1 with multiplier 1 gives
            ' 33.84, and with multiplier 1.5 gives 46.8.
            Dim h As Single = Math.Min(r.Height * 0.46F, 36.0F * dpi) * (0.94F + ((intensity.SheenHeightMul - 1.0F) * 0.72F))
            If h <= 1.0F Then Exit Sub

            Dim br As New SKRect(r.Left, r.Top, r.Right, r.Top + h)

            Dim c0 As SKColor = Values.ColorMath.WithAlpha(
        Values.ColorMath.Mix(wash, midCol, 0.28F + (intensity.TopBandEmphasis * 0.04F)),
        topGlossAlpha)
            ' The second stop carries 52% of the gloss alpha. For example, 42 gives 22.
            Dim c1 As SKColor = Values.ColorMath.WithAlpha(
        Values.ColorMath.Mix(midCol, wash, 0.12F + (intensity.TopBandEmphasis * 0.03F)),
        CByte(Math.Max(0, Math.Min(255, CInt(topGlossAlpha * 0.52F)))))

            ' The band rect has square corners, so drawing happens inside a round-rect clip of the
            ' surface to keep it off the corners.
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, r, radiusPx,
        Sub()
            Using sh As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(br.Left, br.Top),
                New SKPoint(br.Left, br.Bottom),
                New SKColor() {c0, c1, SKColors.Transparent},
                New Single() {0.0F, 0.24F, 1.0F},
                SKShaderTileMode.Clamp)

                _fill.Shader = sh
                _fill.Color = SKColors.White
                _fill.BlendMode = SKBlendMode.Screen
                canvas.DrawRect(br, _fill)

                _fill.Shader = Nothing
                _fill.BlendMode = SKBlendMode.SrcOver
            End Using
        End Sub)
        End Sub


        ''' <summary>
        ''' EDGE FADE:
        ''' Cool-neutral only -> NO warm accent tint.
        ''' </summary>
        Private Sub DrawCoolAcrylicEdgeFade(canvas As SKCanvas,
                               r As SKRect,
                               radiusPx As Single,
                               dpi As Single,
                               midCol As SKColor,
                               wash As SKColor,
                               edgeFadeAlpha As Byte,
                               edgeFadeSizeDip As Single,
                               edgeFadeTopBoost As Byte)

            ' Four Screen-mode fade strips run along the inside of the edges. Strips would overlap
            ' if twice the size reached either dimension, so the pass is skipped then. For
            ' example, 6 DIP at dpi 1.5 gives 9 px and needs a rect larger than 18 px each way.
            Dim size As Single = edgeFadeSizeDip * dpi
            If size <= 1.0F Then Exit Sub
            If size * 2.0F >= r.Width OrElse size * 2.0F >= r.Height Then Exit Sub

            Dim baseA As Integer = edgeFadeAlpha
            If baseA <= 0 Then Exit Sub

            ' For example, base 20 with a boost of 10 gives top 30, left and right 20, and bottom
            ' 12. The bottom strip is drawn only when base − 8 is still positive.
            Dim topA As Integer = Math.Max(0, Math.Min(255, baseA))
            Dim topBoostA As Integer = Math.Max(0, Math.Min(255, baseA + edgeFadeTopBoost))
            Dim sideA As Integer = Math.Max(0, Math.Min(255, Math.Max(0, baseA - 8)))

            ' cool-neutral tint only (no warm accent)
            Dim tint As SKColor = Values.ColorMath.Mix(midCol, wash, 0.18F)

            ' All strips are drawn inside a clip of the rounded surface, so the rect strips follow
            ' the corners. Blend mode goes back to SrcOver after the last strip.
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, r, radiusPx,
        Sub()
            ' Left
            _fill.Shader = Nothing
            _fill.BlendMode = SKBlendMode.Screen
            _fill.Color = SKColors.White

            Using sh As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top),
                New SKPoint(r.Left + size, r.Top),
                New SKColor() {Values.ColorMath.WithAlpha(tint, CByte(topA)), SKColors.Transparent},
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp)

                _fill.Shader = sh
                canvas.DrawRect(New SKRect(r.Left, r.Top, r.Left + size, r.Bottom), _fill)
                _fill.Shader = Nothing
            End Using

            ' Right
            Using sh2 As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Right - size, r.Top),
                New SKPoint(r.Right, r.Top),
                New SKColor() {SKColors.Transparent, Values.ColorMath.WithAlpha(tint, CByte(topA))},
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp)

                _fill.Shader = sh2
                canvas.DrawRect(New SKRect(r.Right - size, r.Top, r.Right, r.Bottom), _fill)
                _fill.Shader = Nothing
            End Using

            ' Top
            Using sh3 As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top),
                New SKPoint(r.Left, r.Top + size),
                New SKColor() {Values.ColorMath.WithAlpha(tint, CByte(topBoostA)), SKColors.Transparent},
                New Single() {0.0F, 1.0F},
                SKShaderTileMode.Clamp)

                _fill.Shader = sh3
                canvas.DrawRect(New SKRect(r.Left, r.Top, r.Right, r.Top + size), _fill)
                _fill.Shader = Nothing
            End Using

            ' Bottom
            If sideA > 0 Then
                Using shB As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(r.Left, r.Bottom - size),
                    New SKPoint(r.Left, r.Bottom),
                    New SKColor() {SKColors.Transparent, Values.ColorMath.WithAlpha(tint, CByte(sideA))},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)

                    _fill.Shader = shB
                    canvas.DrawRect(New SKRect(r.Left, r.Bottom - size, r.Right, r.Bottom), _fill)
                    _fill.Shader = Nothing
                End Using
            End If

            _fill.BlendMode = SKBlendMode.SrcOver
        End Sub)
        End Sub

        ''' <summary>
        ''' INNER SHADE BOTTOM:
        ''' Cool-neutral only -> NO warm accent darkening.
        ''' </summary>
        Private Sub DrawCoolAcrylicBottomInnerShade(ByVal canvas As SKCanvas,
                                            ByVal r As SKRect,
                                            ByVal radiusPx As Single,
                                            ByVal dpi As Single,
                                            ByVal midCol As SKColor,
                                            ByVal innerShadeBottomAlpha As Byte,
                                            ByVal intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)
            ' Darkens only the bottom 5% of the height with Multiply, because the gradient stays
            ' transparent until 0.95. For example, a rect 200 px high gets a 10 px shade band.
            If innerShadeBottomAlpha = 0 Then Exit Sub

            ' The alpha is scaled by 0.58 + BottomAnchorStrength × 0.34. For example, alpha 40 at
            ' strength 0.5 gives 30. A result of 0 skips the pass.
            Dim a As Byte = CByte(Math.Max(0, Math.Min(255, CInt(innerShadeBottomAlpha * (0.58F + (intensity.BottomAnchorStrength * 0.34F))))))
            If a = 0 Then Exit Sub

            Dim dark As SKColor = Values.ColorMath.WithAlpha(Values.ColorMath.TowardBlack(midCol, 0.24F), a)

            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, r, radiusPx,
        Sub()
            Using sh As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top),
                New SKPoint(r.Left, r.Bottom),
                New SKColor() {SKColors.Transparent, dark},
                New Single() {0.95F, 1.0F},
                SKShaderTileMode.Clamp)

                _fill.Shader = sh
                _fill.Color = SKColors.White
                _fill.BlendMode = SKBlendMode.Multiply

                canvas.DrawRect(r, _fill)

                _fill.Shader = Nothing
                _fill.BlendMode = SKBlendMode.SrcOver
            End Using
        End Sub)
        End Sub

        Private Sub DrawCoolAcrylicGrain(canvas As SKCanvas,
                            r As SKRect,
                            radiusPx As Single,
                            dpi As Single,
                            grainAlpha As Byte,
                            grainTileDip As Single)

            ' The grain cache is ensured before use. If it could not be built the shader is
            ' Nothing and the pass is skipped.
            If grainAlpha = 0 Then Exit Sub
            EnsureGrainCache(dpi, grainTileDip)
            If _grainShader Is Nothing Then Exit Sub

            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, r, radiusPx,
        Sub()
            _fill.Shader = _grainShader
            ' With a shader set, only the paint alpha counts, so grainAlpha scales how strongly
            ' the noise tile mixes in through SoftLight.
            _fill.Color = New SKColor(255, 255, 255, grainAlpha)
            _fill.BlendMode = SKBlendMode.SoftLight

            canvas.DrawRect(r, _fill)

            _fill.Shader = Nothing
            _fill.BlendMode = SKBlendMode.SrcOver
            _fill.Color = SKColors.White
        End Sub)
        End Sub

        ''' <summary>
        ''' Draws the final outer and inner rim strokes with _hairline inside a canvas save/restore,
        ''' so the canvas state is restored even if a draw throws. A transparent outer border falls
        ''' back to a darkened midCol at alpha 88.
        ''' </summary>
        Private Sub DrawCoolAcrylicRims(ByVal canvas As SKCanvas,
                                ByVal r As SKRect,
                                ByVal radiusPx As Single,
                                ByVal dpi As Single,
                                ByVal midCol As SKColor,
                                ByVal borderOuter As SKColor,
                                ByVal borderInner As SKColor,
                                ByVal strokeW As Single,
                                ByVal innerRimAlpha As Byte,
                                ByVal intensity As Values.DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile)

            Dim outerRimCol As SKColor = borderOuter

            If outerRimCol.Alpha = 0 Then
                ' neutral fallback only
                outerRimCol = Values.ColorMath.WithAlpha(Values.ColorMath.TowardBlack(midCol, 0.28F), 88.0F)
            End If

            ' The outer alpha is multiplied by 0.62 + OuterBorderStrength × 0.38. For example, at
            ' strength 0.5 the fallback alpha 88 becomes 71.
            Dim outerMul As Single = 0.62F + (intensity.OuterBorderStrength * 0.38F)
            outerRimCol = Values.ColorMath.WithAlpha(
        outerRimCol,
        CByte(Math.Max(0, Math.Min(255, CInt(outerRimCol.Alpha * outerMul)))))

            Dim saveCount As Integer = canvas.Save()
            Try
                Dim outer As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo =
                    DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(r, radiusPx, dpi, 0.0F, strokeW)

                If outer.HasValue Then
                    _hairline.StrokeWidth = outer.StrokeWidth
                    _hairline.IsAntialias = True
                    _hairline.Color = outerRimCol
                    canvas.DrawRoundRect(outer.Rect, outer.Radius, outer.Radius, _hairline)
                End If

                ' The inner rim's alpha always comes from innerRimAlpha times 0.56 +
                ' InnerBorderStrength × 0.34, not from borderInner's own alpha. For example, 60 at
                ' strength 0.5 gives 44. A transparent borderInner is replaced by white.
                If innerRimAlpha > 0 Then
                    ' ---------------------------------------------------------
                    ' Inner rim réutilise la même géométrie de masque que l'outer rim.
                    ' Objectif: éviter la diffusion / l'apparition d'un 2e trait
                    ' "frais" découplé de l'outer dans certains contextes.
                    ' ---------------------------------------------------------
                    Dim inner As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo =
                        DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(r, radiusPx, dpi, Math.Max(0.0F * dpi, 1.0F), Math.Max(1.05F * dpi, 1.0F))

                    If inner.HasValue Then

                        Dim innerCol As SKColor = borderInner
                        Dim innerMul As Single = 0.56F + (intensity.InnerBorderStrength * 0.34F)

                        If innerCol.Alpha = 0 Then
                            innerCol = New SKColor(255, 255, 255, CByte(Math.Max(0, Math.Min(255, CInt(innerRimAlpha * innerMul)))))
                        Else
                            innerCol = Values.ColorMath.WithAlpha(innerCol, CByte(Math.Max(0, Math.Min(255, CInt(innerRimAlpha * innerMul)))))
                        End If

                        _hairline.StrokeWidth = inner.StrokeWidth
                        _hairline.Color = innerCol
                        canvas.DrawRoundRect(inner.Rect, inner.Radius, inner.Radius, _hairline)
                    End If
                End If
            Finally
                canvas.RestoreToCount(saveCount)
            End Try
        End Sub

#End Region
        ''' <summary>
        ''' Adds a fixed-alpha (30) near-white band fading down from the top edge in Screen mode.
        ''' The core calls it only for the Menu family. The band is the smaller of 8 × dpi and 22%
        ''' of the height. For example, at dpi 1 and H 30 it is 6.6 px, and at H 4 it is 0.88 px, so
        ''' it is skipped.
        ''' </summary>
        Friend Sub DrawCoolAcrylicTopEdgeHighlight(ByVal canvas As SKCanvas,
                                           ByVal r As SKRect,
                                           ByVal radiusPx As Single,
                                           ByVal dpi As Single,
                                           ByVal midCol As SKColor)
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

            Dim bandPx As Single = Math.Min(8.0F * dpi, r.Height * 0.22F)
            If bandPx <= 1.0F Then Exit Sub

            Dim hiCol As SKColor =
                Values.ColorMath.WithAlpha(Values.ColorMath.Mix(SKColors.White, midCol, 0.08F), CByte(30))

            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, r, radiusPx,
                Sub()
                    Using sh As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(r.Left, r.Top),
                    New SKPoint(r.Left, r.Top + bandPx),
                    New SKColor() {hiCol, SKColors.Transparent},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)

                        _fill.Shader = sh
                        _fill.Color = SKColors.White
                        _fill.BlendMode = SKBlendMode.Screen
                        canvas.DrawRect(New SKRect(r.Left, r.Top, r.Right, r.Top + bandPx), _fill)
                        ' Blend mode and shader are reset on the shared _fill before the gradient
                        ' is disposed.
                        _fill.BlendMode = SKBlendMode.SrcOver
                        _fill.Shader = Nothing
                    End Using
                End Sub)
        End Sub
#End Region

    End Class
End Namespace
