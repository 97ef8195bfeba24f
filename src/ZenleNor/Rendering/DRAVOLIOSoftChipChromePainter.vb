' Paints a rounded chip surface with SkiaSharp in layered passes. The body is a vertical gradient,
' or a material body drawn by a gateway. On top come sheen, vignette, edge highlight, inner shade,
' a top bevel line and optional wash and gloss tints. Gradient shaders are kept in two caches, one
' for the body gradient and one for the effect shaders; each is rebuilt only when the size-and-dpi
' key or the spec values it depends on change. Callers build a spec with a BuildSoftChipChromeSpec
' overload, then call DrawSoftChipChromeBody and/or DrawSoftChipChromeFx, and each of these
' ensures its caches before drawing. The instance owns its reusable paints and cached shaders and
' frees them in Dispose.
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.General
Imports SkiaSharp

Namespace ZenleNor.Rendering
    ''' <summary>
    ''' One instance owns its paints and cached shaders. After Dispose, every draw entry point
    ''' returns without drawing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSoftChipChromePainter
        Implements IDisposable

#Region "============================== Soft chip chrome cache =============================="

        ''' <summary>
        ''' Inputs of the last body-shader build, compared in EnsureSoftChipChromeCache. MidT is
        ''' stored as an integer times 1000, so float differences below that resolution don't
        ''' trigger a rebuild.
        ''' </summary>
        Private _chipLastW As Integer = -1
        Private _chipLastH As Integer = -1
        Private _chipLastDpi100 As Integer = -1
        Private _chipLastTop As SKColor = Nothing
        Private _chipLastBot As SKColor = Nothing
        Private _chipLastMidT1000 As Integer = -1
        Private _chipLastTopA As Integer = -1
        Private _chipLastMidA As Integer = -1
        Private _chipLastBotA As Integer = -1

        ''' <summary>
        ''' Paint for the body gradient. Its shader is set for each draw and detached right after,
        ''' so the paint never keeps a cached shader between calls.
        ''' </summary>
        Private ReadOnly _chipFill As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = False,
            .Style = SKPaintStyle.Fill
        }

        ''' <summary>
        ''' Shared by every effect pass. Each pass sets the shader and blend mode it needs and
        ''' restores no shader with SrcOver afterwards. Dithering is on to smooth banding in the
        ''' faint, low-alpha gradients.
        ''' </summary>
        Private ReadOnly _chipFx As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }

        ''' <summary>
        ''' Stroke paint for the top micro bevel. Round caps soften the line ends, and width and
        ''' color are set on each draw from dpi.
        ''' </summary>
        Private ReadOnly _chipBevel As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeCap = SKStrokeCap.Round
        }

        ''' <summary>
        ''' Three-stop vertical gradient from (0,0) to (0,H). It is valid only for the key and spec
        ''' stored in the _chipLast* fields.
        ''' </summary>
        Private _chipBodyShader As SKShader = Nothing
#End Region

        ''' <summary>
        ''' Set once by Dispose. Every draw entry point checks it and returns early when it is set.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Both belong to the fx cache but are also drawn by the body path. The sheen shader is
        ''' Nothing when the recipe's SheenA is 0, and the vignette is Nothing when VignetteA is 0.
        ''' </summary>
        Private _sheenShader As SKShader
        Private _vignetteShader As SKShader


#Region "============================== Soft chip chrome fx cache =============================="

        ''' <summary>
        ''' The fx cache key holds only size, dpi and the spec's Top and Bot colors. The spec alphas
        ''' and MidT don't affect these shaders.
        ''' </summary>
        Private _fxLastW As Integer = -1
        Private _fxLastH As Integer = -1
        Private _fxLastDpi100 As Integer = -1
        Private _fxLastTop As SKColor
        Private _fxLastBot As SKColor
        Private _edgeHighlightShader As SKShader
        Private _innerShadeShader As SKShader
#End Region

        ''' <summary>
        ''' A second call returns at once. Paints go through SafeDisposePaint, so one failing
        ''' Dispose is reported and the remaining objects are still released.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            SafeDisposePaint(_chipFill)
            SafeDisposePaint(_chipFx)
            SafeDisposePaint(_chipBevel)
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_chipBodyShader)
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_sheenShader)
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_vignetteShader)
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_edgeHighlightShader)
            DRAVOLIOVisualPrimitivesPainter.DisposeShader(_innerShadeShader)
        End Sub

#Region "============================== Soft chip chrome structs =============================="

        ''' <summary>
        ''' Input for the body gradient: Top and Bot colors, MidT as the middle stop position
        ''' (sanitized to 0..1 when used), and one alpha byte per stop.
        ''' </summary>
        Friend Structure DRAVOLIOSoftChipChromeSpec

            Friend Top As SKColor
            Friend Bot As SKColor
            Friend MidT As Single
            Friend TopAlpha As Byte
            Friend MidAlpha As Byte
            Friend BotAlpha As Byte
        End Structure

        ''' <summary>
        ''' Optional extra tints for DrawSoftChipChromeFx. A WashAlpha or InnerGlossAlpha of zero
        ''' turns that pass off, which is what the five-argument overload passes.
        ''' </summary>
        Friend Structure DRAVOLIOSoftChipChromeFxSpec

            Friend WashColor As SKColor
            Friend WashAlpha As Byte
            Friend InnerGlossColor As SKColor
            Friend InnerGlossAlpha As Byte
            Friend InnerGlossFadeT As Single
            Friend InnerInsetMul As Single
            Friend InnerRadMul As Single
        End Structure

#End Region

#Region "============================== Soft chip chrome fx =============================="

        ''' <summary>
        ''' Derived effect parameters. The alphas are bytes, the *MixT fields are blend amounts
        ''' toward white or black, and the other Single fields are gradient stop positions or
        ''' multipliers of the shader size.
        ''' </summary>
        Private Structure SoftChipFxRecipe

            Friend EdgeHiA As Byte
            Friend SheenA As Byte
            Friend ShadeA As Byte
            Friend VignetteA As Byte
            Friend EdgeMixT As Single
            Friend SheenMixT As Single
            Friend ShadeMixT As Single
            Friend EdgeFadeStop As Single
            Friend SheenMid0 As Single
            Friend SheenMid1 As Single
            Friend SheenMid2 As Single
            Friend ShadeStart As Single
            Friend VignetteCenterYMul As Single
            Friend VignetteRadiusMul As Single
        End Structure

        ''' <summary>
        ''' Reads the chip acrylic profile on every call and turns it into effect parameters,
        ''' clamping each alpha to 0..255 before the byte conversion. Example with TopBandEmphasis
        ''' 0.5: EdgeHiA = 18 + 12 + 5 = 35, EdgeMixT = 0.06 and EdgeFadeStop = 0.185. When
        ''' UseTopSheen is false, SheenA is 0, and the fx cache then leaves _sheenShader Nothing.
        ''' </summary>
        Private Shared Function ResolveSoftChipFxRecipe() As SoftChipFxRecipe
            Dim profile = DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(CommonEnums.SurfaceFamily.Chip)

            ' ShadeStart moves up as BottomAnchorStrength grows: a strength of 1.0 gives 0.81 -
            ' 0.07 = 0.74, inside the 0.68..0.9 clamp. SheenMid1 is 0.28 at SheenHeightMul 0.78
            ' and is clamped to 0.22..0.46. That keeps it between SheenMid0 (0.08) and SheenMid2
            ' (0.56), so the sheen stops stay in ascending order.
            Return New SoftChipFxRecipe With {
                .EdgeHiA = CByte(Math.Max(0, Math.Min(255, CInt(18.0F + profile.TopBandEmphasis * 24.0F + profile.TopBandEmphasis * 10.0F)))),
                .SheenA = If(profile.UseTopSheen, CByte(Math.Max(0, Math.Min(255, CInt(12.0F + profile.SheenStrength * 30.0F)))), CByte(0)),
                .ShadeA = CByte(Math.Max(0, Math.Min(255, CInt(5.0F + profile.BottomAnchorStrength * 12.0F)))),
                .VignetteA = CByte(Math.Max(0, Math.Min(255, CInt(4.0F + profile.BottomAnchorStrength * 9.0F)))),
                .EdgeMixT = 0.035F + profile.TopBandEmphasis * 0.05F,
                .SheenMixT = 0.03F + profile.SheenStrength * 0.045F,
                .ShadeMixT = 0.065F + profile.BottomAnchorStrength * 0.065F,
                .EdgeFadeStop = Math.Max(0.1F, Math.Min(0.32F, 0.15F + profile.TopBandEmphasis * 0.07F)),
                .SheenMid0 = 0.08F,
                .SheenMid1 = Math.Max(0.22F, Math.Min(0.46F, 0.28F + (profile.SheenHeightMul - 0.78F) * 0.12F)),
                .SheenMid2 = 0.56F,
                .ShadeStart = Math.Max(0.68F, Math.Min(0.9F, 0.81F - profile.BottomAnchorStrength * 0.07F)),
                .VignetteCenterYMul = 0.48F,
                .VignetteRadiusMul = 0.8F
            }
        End Function

        ''' <summary>
        ''' Paints the body. It skips rects of 1 unit or less in either direction and ensures both
        ''' caches. It then lets the material gateway draw, and draws inside r's local space clipped
        ''' to the rounded rect: the base gradient only when the gateway drew nothing, then sheen,
        ''' vignette and the top bevel.
        ''' </summary>
        Friend Sub DrawSoftChipChromeBody(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            r As SKRect,
            radius As Single,
            dpi As Single,
            spec As DRAVOLIOSoftChipChromeSpec)


            If _disposed OrElse canvas Is Nothing Then Return
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(radius)

            ' Both caches must be ready before the lambdas run, since the passes read the cached
            ' shader fields directly. Sheen and vignette come from the fx cache, not the body
            ' cache.
            EnsureSoftChipChromeCache(r, dpi, spec)
            EnsureSoftChipFxCache(r, dpi, spec)

            ' The gateway's result only decides whether the cached body gradient is painted.
            ' Sheen, vignette and bevel are drawn in either case.
            Dim bodyMaterialDrawn As Boolean = DRAVOLIOSurfaceMaterialComponentGateway.TryDrawSelectorChromeMaterialBody(
                canvas,
                ctx,
                r,
                "auto",
                dpi,
                radius,
                1.0F,
                3,
                DRAVOLIOSurfaceFrameStrength.Level3)

            ' Cached shaders span (0,0) to the key's size, so drawing happens in a translated rect
            ' whose origin matches them.
            DRAVOLIOVisualPrimitivesPainter.WithTranslatedLocalRect(canvas, r,
                Sub(lr)
                    DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, lr, radius,
                        Sub()
                            If Not bodyMaterialDrawn Then
                                DrawSoftChipBaseGradient(canvas, lr, radius)
                            End If

                            DrawSoftChipSheenFx(canvas, lr)
                            DrawSoftChipVignetteFx(canvas, lr)
                            DrawSoftChipTopMicroBevel(canvas, lr, radius, dpi)
                        End Sub)
                End Sub)
        End Sub

        ''' <summary>
        ''' Effects with no custom tints. WashAlpha and InnerGlossAlpha are 0, so both custom passes
        ''' return at once and only the cached edge, sheen and shade passes draw.
        ''' </summary>
        Friend Sub DrawSoftChipChromeFx(
            canvas As SKCanvas,
            r As SKRect,
            radius As Single,
            dpi As Single,
            spec As DRAVOLIOSoftChipChromeSpec)

            DrawSoftChipChromeFx(canvas, r, radius, dpi, spec, New DRAVOLIOSoftChipChromeFxSpec With {
                .WashColor = SKColors.Transparent,
                .WashAlpha = 0,
                .InnerGlossColor = SKColors.White,
                .InnerGlossAlpha = 0,
                .InnerGlossFadeT = 0.42F,
                .InnerInsetMul = 0.08F,
                .InnerRadMul = 0.82F
            })
        End Sub

        ''' <summary>
        ''' Draws three passes from the fx cache in local space: edge highlight (Overlay), sheen
        ''' (SoftLight) and inner shade (Darken). It then draws the custom wash and inner gloss in
        ''' the caller's coordinates, because those gradients are built from r's own edges. It never
        ''' touches the body cache, so it can run after DrawSoftChipChromeBody or on its own.
        ''' </summary>
        Friend Sub DrawSoftChipChromeFx(
            canvas As SKCanvas,
            r As SKRect,
            radius As Single,
            dpi As Single,
            spec As DRAVOLIOSoftChipChromeSpec,
            fxSpec As DRAVOLIOSoftChipChromeFxSpec)

            If _disposed OrElse canvas Is Nothing Then Return
            If r.IsEmpty Then Return

            ' A negative radius is zeroed before SafeRadius runs.
            If radius < 0.0F Then
                radius = 0.0F
            End If

            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(radius)

            EnsureSoftChipFxCache(r, dpi, spec)

            ' The cached shaders start at (0,0), so the passes draw in r's local space.
            DRAVOLIOVisualPrimitivesPainter.WithTranslatedLocalRect(canvas, r, Sub(lr) DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, lr, radius,
                Sub()
                    ' Each pass resets the shared paint, so a blend mode or filter left by an
                    ' earlier pass can't leak into this one.
                    PrepareChipFxPaint(SKBlendMode.Overlay)
                    _chipFx.Shader = _edgeHighlightShader
                    canvas.DrawRoundRect(lr, radius, radius, _chipFx)

                    PrepareChipFxPaint(SKBlendMode.SoftLight)
                    _chipFx.Shader = _sheenShader
                    ' The shader is assigned even when it is Nothing, and only the draw is
                    ' skipped. The SoftLight mode set here is overwritten by the next pass.
                    If _sheenShader IsNot Nothing Then
                        canvas.DrawRoundRect(lr, radius, radius, _chipFx)
                    End If

                    PrepareChipFxPaint(SKBlendMode.Darken)
                    _chipFx.Shader = _innerShadeShader
                    canvas.DrawRoundRect(lr, radius, radius, _chipFx)

                    ' Restores the shared paint so later passes and the body path start from no
                    ' shader and SrcOver.
                    _chipFx.Shader = Nothing
                    _chipFx.BlendMode = SKBlendMode.SrcOver
                End Sub))


            ' The custom passes run outside the translation. Each applies its own clip and its own
            ' size check.
            DrawSoftChipCustomWashFx(canvas, r, radius, fxSpec)
            DrawSoftChipCustomInnerGlossFx(canvas, r, radius, fxSpec)
        End Sub

        ''' <summary>
        ''' Uses surfaceTheme if given, otherwise the foundation surface of appTheme, and throws
        ''' InvalidOperationException when neither yields one. The chip profile lifts top and mid
        ''' toward white and pushes bot darker. Top and Bot are then blended toward mid by 0.16 and
        ''' 0.1. Mid itself is not stored; the body cache rebuilds the middle stop from Top and Bot
        ''' at MidT.
        ''' </summary>
        Friend Shared Function BuildSoftChipChromeSpec(
            appTheme As IMASAppTheme,
            surfaceTheme As IMASFoundationSurfaceTheme,
            Optional midT As Single = 0.55F,
            Optional topA As Byte = 165,
            Optional midA As Byte = 145,
            Optional botA As Byte = 165) As DRAVOLIOSoftChipChromeSpec

            Dim resolvedSurface As IMASFoundationSurfaceTheme = If(surfaceTheme, If(appTheme Is Nothing, Nothing, DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface))
            If resolvedSurface Is Nothing Then
                Throw New InvalidOperationException("IMASFoundationSurfaceTheme is required.")
            End If

            Dim chipProfile = DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(CommonEnums.SurfaceFamily.Chip)
            Dim top As SKColor = resolvedSurface.SurfaceTop
            Dim mid As SKColor = resolvedSurface.SurfaceMid
            Dim bot As SKColor = resolvedSurface.SurfaceBot

            ' With TopBandEmphasis 0.5, top is mixed 0.0275 toward white and mid 0.012.
            If chipProfile.TopBandEmphasis > 0.0F Then
                top = ColorMath.Mix(top, SKColors.White, chipProfile.TopBandEmphasis * 0.055F)
                mid = ColorMath.Mix(mid, SKColors.White, chipProfile.TopBandEmphasis * 0.024F)
            End If

            If chipProfile.BottomAnchorStrength > 0.0F Then
                ' Bot is mixed toward TowardBlack(bot, 0.18) by BottomAnchorStrength × 0.16, for
                ' example 0.08 at a strength of 0.5.
                bot = ColorMath.Mix(bot, ColorMath.TowardBlack(bot, 0.18F), chipProfile.BottomAnchorStrength * 0.16F)
            End If

            ' An invalid midT falls back to 0.55 here. The color overload and the body cache use
            ' 0.5 instead.
            Dim safeMidT As Single = DRAVOLIOVisualPrimitivesPainter.SanitizeUnitSingle(midT, 0.55F)
            Return New DRAVOLIOSoftChipChromeSpec With {
                .Top = ColorMath.Mix(top, mid, 0.16F),
                .Bot = ColorMath.Mix(bot, mid, 0.1F),
                .MidT = safeMidT,
                .TopAlpha = topA,
                .MidAlpha = midA,
                .BotAlpha = botA
            }
        End Function

        ''' <summary>
        ''' Takes the colors and alphas as given. Only midT is sanitized, with fallback 0.5.
        ''' </summary>
        Friend Shared Function BuildSoftChipChromeSpec(
            top As SKColor,
            bot As SKColor,
            midT As Single,
            topA As Byte,
            midA As Byte,
            botA As Byte) As DRAVOLIOSoftChipChromeSpec

            Dim safeMidT As Single = DRAVOLIOVisualPrimitivesPainter.SanitizeUnitSingle(midT, 0.5F)
            Return New DRAVOLIOSoftChipChromeSpec With {
                .Top = top,
                .Bot = bot,
                .MidT = safeMidT,
                .TopAlpha = topA,
                .MidAlpha = midA,
                .BotAlpha = botA
            }
        End Function

        ''' <summary>
        ''' Rebuilds the body shader when it is missing or any input differs from the last build,
        ''' disposing the old one first. MidT is compared at 0.001 resolution: 0.5504 and 0.5496
        ''' both round to 550, so the shader is reused.
        ''' </summary>
        Private Sub EnsureSoftChipChromeCache(r As SKRect, dpi As Single, spec As DRAVOLIOSoftChipChromeSpec)
            Dim k = DRAVOLIOVisualPrimitivesPainter.BuildSizeDpiKey(r, dpi)
            Dim safeMidT As Single = DRAVOLIOVisualPrimitivesPainter.SanitizeUnitSingle(spec.MidT, 0.5F)
            Dim midT1000 = CInt(safeMidT * 1000.0F)

            Dim last As New DRAVOLIOVisualPrimitivesPainter.SizeDpiKey() With {
                .W = _chipLastW,
                .H = _chipLastH,
                .Dpi100 = _chipLastDpi100
            }

            If _chipBodyShader Is Nothing OrElse
                   Not DRAVOLIOVisualPrimitivesPainter.SizeDpiKeyEquals(k, last) OrElse
                   spec.Top <> _chipLastTop OrElse
                   spec.Bot <> _chipLastBot OrElse
                   midT1000 <> _chipLastMidT1000 OrElse
                   spec.TopAlpha <> _chipLastTopA OrElse
                   spec.MidAlpha <> _chipLastMidA OrElse
                   spec.BotAlpha <> _chipLastBotA Then

                DRAVOLIOVisualPrimitivesPainter.DisposeShader(_chipBodyShader)

                ' The middle stop is the Top/Bot blend at MidT, made opaque so that its final
                ' alpha comes from MidAlpha alone. c0 and c2 likewise take TopAlpha and BotAlpha.
                Dim midOpaque As SKColor = ColorMath.WithAlpha(ColorMath.Mix(spec.Top, spec.Bot, safeMidT), 255.0F)
                Dim c0 As SKColor = DRAVOLIOVisualPrimitivesPainter.WithAlphaByte(spec.Top, spec.TopAlpha)
                Dim c1 As SKColor = DRAVOLIOVisualPrimitivesPainter.WithAlphaByte(midOpaque, spec.MidAlpha)
                Dim c2 As SKColor = DRAVOLIOVisualPrimitivesPainter.WithAlphaByte(spec.Bot, spec.BotAlpha)

                ' Stops sit at 0, MidT and 1 across the key's height. Clamp extends the end colors
                ' beyond that span.
                _chipBodyShader = SKShader.CreateLinearGradient(
                    New SKPoint(0.0F, 0.0F),
                    New SKPoint(0.0F, CSng(k.H)),
                    New SKColor() {c0, c1, c2},
                    New Single() {0.0F, safeMidT, 1.0F},
                    SKShaderTileMode.Clamp)

                ' These fields are updated only after the new shader exists. The next call
                ' therefore compares against the inputs the current shader was built from.
                _chipLastW = k.W
                _chipLastH = k.H
                _chipLastDpi100 = k.Dpi100
                _chipLastTop = spec.Top
                _chipLastBot = spec.Bot
                _chipLastMidT1000 = midT1000
                _chipLastTopA = spec.TopAlpha
                _chipLastMidA = spec.MidAlpha
                _chipLastBotA = spec.BotAlpha
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds all effect shaders together when the sheen, edge or shade shader is missing, or
        ''' when the key or the Top/Bot colors changed. The vignette is disposed and reset as well,
        ''' so it is rebuilt with the others or left Nothing.
        ''' </summary>
        Private Sub EnsureSoftChipFxCache(r As SKRect, dpi As Single, spec As DRAVOLIOSoftChipChromeSpec)
            Dim k = DRAVOLIOVisualPrimitivesPainter.BuildSizeDpiKey(r, dpi)

            Dim last As New DRAVOLIOVisualPrimitivesPainter.SizeDpiKey() With {
                .W = _fxLastW,
                .H = _fxLastH,
                .Dpi100 = _fxLastDpi100
            }

            If _sheenShader Is Nothing OrElse
                   _edgeHighlightShader Is Nothing OrElse
                   _innerShadeShader Is Nothing OrElse
                   Not DRAVOLIOVisualPrimitivesPainter.SizeDpiKeyEquals(k, last) OrElse
                   spec.Top <> _fxLastTop OrElse
                   spec.Bot <> _fxLastBot Then

                DRAVOLIOVisualPrimitivesPainter.DisposeShader(_sheenShader)
                DRAVOLIOVisualPrimitivesPainter.DisposeShader(_edgeHighlightShader)
                DRAVOLIOVisualPrimitivesPainter.DisposeShader(_innerShadeShader)
                DRAVOLIOVisualPrimitivesPainter.DisposeShader(_vignetteShader)

                _vignetteShader = Nothing

                ' Alpha is dropped so the tints depend only on the RGB of Top and Bot, not on the
                ' spec's stop alphas.
                Dim flatTop As New SKColor(spec.Top.Red, spec.Top.Green, spec.Top.Blue, 255)
                Dim flatBot As New SKColor(spec.Bot.Red, spec.Bot.Green, spec.Bot.Blue, 255)
                Dim fxRecipe = ResolveSoftChipFxRecipe()

                ' The edge highlight is near-white tinted by Top at EdgeHiA and fades to
                ' transparent at EdgeFadeStop of the height. Below that point, Clamp keeps it
                ' transparent.
                _edgeHighlightShader = SKShader.CreateLinearGradient(
                    New SKPoint(0.0F, 0.0F),
                    New SKPoint(0.0F, CSng(k.H)),
                    New SKColor() {
                        ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, flatTop, fxRecipe.EdgeMixT), fxRecipe.EdgeHiA),
                        SKColors.Transparent},
                    New Single() {0.0F, fxRecipe.EdgeFadeStop},
                    SKShaderTileMode.Clamp)

                ' The sheen stays transparent down to SheenMid0. It reaches SheenA-10 at SheenMid1
                ' and SheenA at SheenMid2, then fades back to transparent at 0.85. With SheenA 12
                ' the first peak alpha is 2, and Max keeps that value from going negative.
                If fxRecipe.SheenA > 0 Then
                    _sheenShader = SKShader.CreateLinearGradient(
                        New SKPoint(0.0F, 0.0F),
                        New SKPoint(0.0F, CSng(k.H)),
                        New SKColor() {
                            SKColors.Transparent,
                            ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, flatTop, fxRecipe.SheenMixT + 0.02F), CByte(Math.Max(0, fxRecipe.SheenA - 10))),
                            ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, flatTop, fxRecipe.SheenMixT), fxRecipe.SheenA),
                            SKColors.Transparent},
                        New Single() {fxRecipe.SheenMid0, fxRecipe.SheenMid1, fxRecipe.SheenMid2, 0.85F},
                        SKShaderTileMode.Clamp)
                Else
                    _sheenShader = Nothing
                End If

                ' The inner shade is transparent down to ShadeStart. From there it ramps to Bot
                ' darkened by ShadeMixT at alpha ShadeA on the bottom edge.
                _innerShadeShader = SKShader.CreateLinearGradient(
                    New SKPoint(0.0F, 0.0F),
                    New SKPoint(0.0F, CSng(k.H)),
                    New SKColor() {
                        SKColors.Transparent,
                        ColorMath.WithAlpha(ColorMath.Mix(flatBot, SKColors.Black, fxRecipe.ShadeMixT), fxRecipe.ShadeA)},
                    New Single() {fxRecipe.ShadeStart, 1.0F},
                    SKShaderTileMode.Clamp)

                ' Radial vignette centred at half width and VignetteCenterYMul of the height, with
                ' a radius of 0.8 × the larger side; it is clear within 72% of that radius. Its
                ' darkening follows ShadeMixT: 0.065 gives 0.08 + 0.005 × 0.8333 ≈ 0.084.
                If fxRecipe.VignetteA > 0 Then
                    _vignetteShader = SKShader.CreateRadialGradient(
                        New SKPoint(k.W * 0.5F, k.H * fxRecipe.VignetteCenterYMul),
                        Math.Max(CSng(k.W), CSng(k.H)) * fxRecipe.VignetteRadiusMul,
                        New SKColor() {
                            SKColors.Transparent,
                            ColorMath.WithAlpha(ColorMath.Mix(flatBot, SKColors.Black, 0.08F + (fxRecipe.ShadeMixT - 0.06F) * 0.8333333F), fxRecipe.VignetteA)},
                        New Single() {0.72F, 1.0F},
                        SKShaderTileMode.Clamp)
                End If

                _fxLastW = k.W
                _fxLastH = k.H
                _fxLastDpi100 = k.Dpi100
                _fxLastTop = spec.Top
                _fxLastBot = spec.Bot
            End If
        End Sub

        ''' <summary>
        ''' Fills the rounded rect with the cached body gradient using SrcOver, then detaches the
        ''' shader from the paint.
        ''' </summary>
        Private Sub DrawSoftChipBaseGradient(canvas As SKCanvas, localRect As SKRect, radius As Single)
            _chipFill.Shader = _chipBodyShader
            _chipFill.BlendMode = SKBlendMode.SrcOver
            canvas.DrawRoundRect(localRect, radius, radius, _chipFill)
            _chipFill.Shader = Nothing
        End Sub

        ''' <summary>
        ''' SoftLight sheen drawn over the whole local rect. The caller's round-rect clip gives it
        ''' its shape.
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
        ''' Uses SrcOver, so the darkened ring is layered on top of everything drawn before it
        ''' within the clip.
        ''' </summary>
        Private Sub DrawSoftChipVignetteFx(canvas As SKCanvas, localRect As SKRect)
            If _vignetteShader Is Nothing Then Return

            _chipFx.Shader = _vignetteShader
            _chipFx.BlendMode = SKBlendMode.SrcOver
            canvas.DrawRect(localRect, _chipFx)
            _chipFx.Shader = Nothing
        End Sub

        ''' <summary>
        ''' Draws a faint white line near the top edge, shortened by 0.55 × radius at each end to
        ''' keep it off the rounded corners. yInset is measured from y = 0, the top of the
        ''' translated local rect. At dpi 1 the stroke is 1.05 and yInset 1; at dpi 2 they are 2.1
        ''' and 2. With radius 10 on a 100-wide rect, the line spans x 5.5 to 94.5.
        ''' </summary>
        Private Sub DrawSoftChipTopMicroBevel(canvas As SKCanvas, localRect As SKRect, radius As Single, dpi As Single)
            Dim stroke As Single = Math.Max(1.05F * dpi, 1.0F)
            Dim yInset As Single = Math.Max(stroke / 2.0F, dpi)
            _chipBevel.StrokeWidth = stroke
            _chipBevel.Color = ColorMath.WithAlpha(SKColors.White, CByte(30))

            canvas.DrawLine(
                localRect.Left + radius * 0.55F, yInset,
                localRect.Right - radius * 0.55F, yInset,
                _chipBevel)
        End Sub

        ''' <summary>
        ''' Builds a SoftLight wash from r's own coordinates on each call. The gradient runs from
        ''' WashAlpha at the top, to half of it at 42% (integer division, so 255 gives 127), to
        ''' transparent at the bottom. It returns early for a zero WashAlpha or a WashColor with all
        ''' channels zero, such as the default overload's SKColors.Transparent.
        ''' </summary>
        Private Sub DrawSoftChipCustomWashFx(canvas As SKCanvas, r As SKRect, radius As Single, fxSpec As DRAVOLIOSoftChipChromeFxSpec)
            If canvas Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            If fxSpec.WashAlpha = 0 Then Return

            If fxSpec.WashColor.Alpha = 0 AndAlso
                fxSpec.WashColor.Red = 0 AndAlso
                fxSpec.WashColor.Green = 0 AndAlso
                fxSpec.WashColor.Blue = 0 Then
                Return
            End If

            ' Created and disposed on each call, because the fxSpec values are not part of any
            ' cache key.
            Using shader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top),
                New SKPoint(r.Left, r.Bottom),
                New SKColor() {
                    ColorMath.WithAlpha(fxSpec.WashColor, fxSpec.WashAlpha),
                    ColorMath.WithAlpha(fxSpec.WashColor, CByte(Math.Max(0, fxSpec.WashAlpha \ 2))),
                    SKColors.Transparent},
                New Single() {0.0F, 0.42F, 1.0F},
                SKShaderTileMode.Clamp)

                PrepareChipFxPaint(SKBlendMode.SoftLight)
                _chipFx.Shader = shader

                DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, r, radius,
                Sub()
                    canvas.DrawRoundRect(r, radius, radius, _chipFx)
                End Sub)

                _chipFx.Shader = Nothing
                _chipFx.BlendMode = SKBlendMode.SrcOver
            End Using
        End Sub

        ''' <summary>
        ''' Draws a thin SoftLight gloss band at the top of an inset rect. fadeT is clamped to 0..1
        ''' and raised to at least 0.12, but the middle stop uses at most 0.22. Only values from
        ''' 0.12 to 0.22 therefore change the result; the default 0.42 acts as 0.22.
        ''' </summary>
        Private Sub DrawSoftChipCustomInnerGlossFx(canvas As SKCanvas, r As SKRect, radius As Single, fxSpec As DRAVOLIOSoftChipChromeFxSpec)
            If canvas Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            If fxSpec.InnerGlossAlpha = 0 Then Return

            Dim fadeT As Single = DRAVOLIOVisualPrimitivesPainter.Clamp01(fxSpec.InnerGlossFadeT)
            If fadeT < 0.12F Then
                fadeT = 0.12F
            End If

            Dim insetMul As Single = Math.Max(0.0F, fxSpec.InnerInsetMul)
            Dim radMul As Single = Math.Max(0.0F, fxSpec.InnerRadMul)

            ' Radius 10 with InnerInsetMul 0.08 gives 0.8, which is raised to the 1-unit minimum.
            ' The pass is skipped when the inset rect is 2 units or less in either direction.
            Dim inset As Single = Math.Max(1.0F, radius * Math.Max(0.02F, insetMul))
            Dim inner = PixelSnap.InsetAll(r, inset)
            If inner.Width <= 2.0F OrElse inner.Height <= 2.0F Then Return

            ' The inner radius is radius × RadMul (at least 0.1), capped at half the inner height.
            ' Radius 10, RadMul 0.82 and inner height 14 give min(7, 8.2) = 7.
            Dim innerRad As Single = Math.Max(0.0F, Math.Min(inner.Height / 2.0F, radius * Math.Max(0.1F, radMul)))
            innerRad = PixelSnap.SafeRadius(innerRad)

            ' The band is 14% of the inner height, kept within 1..4; an inner height of 14 gives
            ' 1.96.
            Dim headH As Single = Math.Max(1.0F, Math.Min(inner.Height * 0.14F, 4.0F))
            Dim headRect = New SKRect(inner.Left, inner.Top, inner.Right, Math.Min(inner.Bottom, inner.Top + headH))

            Dim baseA As Integer = fxSpec.InnerGlossAlpha
            ' With InnerGlossAlpha 200, c0 = 76 and c1 = CInt(26.6) = 27.
            Dim c0 = CByte(Math.Max(0, Math.Min(255, CInt(baseA * 0.38F))))
            Dim c1 = CByte(Math.Max(0, Math.Min(255, CInt(c0 * 0.35F))))

            Using shader = SKShader.CreateLinearGradient(
                New SKPoint(headRect.Left, headRect.Top),
                New SKPoint(headRect.Left, headRect.Bottom),
                New SKColor() {
                    ColorMath.WithAlpha(fxSpec.InnerGlossColor, c0),
                    ColorMath.WithAlpha(fxSpec.InnerGlossColor, c1),
                    SKColors.Transparent},
                New Single() {0.0F, Math.Min(0.22F, fadeT), 1.0F},
                SKShaderTileMode.Clamp)

                PrepareChipFxPaint(SKBlendMode.SoftLight)
                _chipFx.Shader = shader

                DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, inner, innerRad,
                Sub()
                    canvas.DrawRect(headRect, _chipFx)
                End Sub)

                _chipFx.Shader = Nothing
                _chipFx.BlendMode = SKBlendMode.SrcOver
            End Using
        End Sub

        ''' <summary>
        ''' Resets the shared fx paint to a plain opaque white fill with no shader or filter. Opaque
        ''' white means the paint's own alpha doesn't fade the shader output.
        ''' </summary>
        Private Sub PrepareChipFxPaint(Optional ByVal blendMode As SKBlendMode = SKBlendMode.SrcOver)
            _chipFx.IsAntialias = True
            _chipFx.IsDither = True
            _chipFx.Style = SKPaintStyle.Fill
            _chipFx.Color = SKColors.White
            _chipFx.Shader = Nothing
            _chipFx.ImageFilter = Nothing
            _chipFx.BlendMode = blendMode
        End Sub

        ''' <summary>
        ''' Catches any exception from Dispose and reports it through the silencer, so the class's
        ''' Dispose carries on with the remaining objects.
        ''' </summary>
        Private Shared Sub SafeDisposePaint(p As SKPaint)
            If p Is Nothing Then Return
            Try
                p.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "SafeDisposePaint")
            End Try
        End Sub

#End Region

    End Class
End Namespace
