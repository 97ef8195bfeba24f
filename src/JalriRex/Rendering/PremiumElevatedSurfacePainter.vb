' Paints a rounded card shell onto a SkiaSharp canvas in layers: a vertical gradient body, a
' screen-blended top lift band and a multiply-blended bottom vignette, all clipped to the rounded
' rect, followed by a border drawn outside that clip. DrawElevatedSurface validates its input,
' snaps the rect, fetches a palette cached against the theme's identity, derives three body
' colours and then paints the layers in that order. For the Secondary style the border is handed
' to an owned FrameSurfaceBorderPainter with a DPI-scaled spec; every other style gets an outer
' stroke plus a gradient inner stroke. Palettes come from the cards theme when one exists,
' otherwise from the theme's surface, otherwise from fixed token colours. The reused paints and
' the border painter are released by Dispose, after which drawing returns immediately.
Imports SkiaSharp
Imports JalriRex.Values
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Values.CommonEnums

Namespace JalriRex.Rendering
    ''' <summary>
    ''' <b>PremiumElevatedSurfacePainter</b> (Material / Cards family)
    ''' ----------------------------------------------------------
    ''' Responsibility:
    ''' - Draws the premium elevated surface treatment for the Card visual branches.
    ''' - Reads surface colors, border colors, sheen, inner shade, and related values
    '''   from the app theme palette when available.
    ''' - Falls back to the theme surface, then to token-based surface ink, when no App palette exists.
    '''
    ''' Default branch identity:
    ''' - Surface body gradient with smooth 5-stop transition.
    ''' - Outer edge + inner edge border hierarchy.
    '''
    ''' Secondary branch identity:
    ''' - Same shape and geometry as Default.
    ''' - Surface body gradient with an even smoother 5-stop transition
    '''   to avoid multi-level color-intensity jumps.
    ''' - Main body color stays nearly uniform, with only subtle bottom depth.
    ''' - Border drawn by the frame surface border painter from one app-owned spec.
    '''
    ''' Layering contract (frozen):
    ''' 1) SurfaceBase      - gradient fill (self-contained)
    ''' 2) SurfaceFx        - top lift band, bottom anchor vignette
    ''' 3) BorderSystem     - outer edge + inner edge (resting)
    ''' 4) Caller            - hover / pressed / focus may follow after this painter
    '''
    ''' IMPORTANT OWNERSHIP NOTE:
    ''' - This painter is an EXTERNAL shell painter, not a card background painter.
    ''' - Its only job is to draw the premium card shell directly onto the canvas
    '''   before content so Task View/live preview snapshots naturally capture the
    '''   nicer surface style.
    ''' - The painter does not own SKPicture reuse/cache for the surface body.
    ''' </summary>
    Friend NotInheritable Class PremiumElevatedSurfacePainter
        Implements IDisposable

        ''' <summary>
        ''' Set once by Dispose; DrawElevatedSurface checks it first, so the released paints and
        ''' border painter are not touched after disposal.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Shared by both base-gradient methods; each assigns its own shader for a single draw and
        ''' sets it back to Nothing before the Using block disposes that shader.
        ''' </summary>
        Private ReadOnly _fill As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }

        Private ReadOnly _fx As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }

        ''' <summary>
        ''' Shared outer-border paint; DrawBorderHierarchy sets every property it relies on before
        ''' each draw, so no state from an earlier call carries over.
        ''' </summary>
        Private ReadOnly _strokeOuter As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke
        }

        ''' <summary>
        ''' Shared inner-border paint; it is painted through a per-call gradient shader that is
        ''' attached around one draw and detached afterwards.
        ''' </summary>
        Private ReadOnly _strokeInner As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke
        }

        ''' <summary>
        ''' Full colour set for one visual style. AccentTopT, AccentMidT and AccentBotT are mix
        ''' weights of AccentTint into the three surface stops, and when all three are 0
        ''' ResolveSurfaceColors skips the accent step.
        ''' </summary>
        Private Structure ElevatedPalette
            Public SurfaceTop As SKColor
            Public SurfaceMid As SKColor
            Public SurfaceBot As SKColor
            Public Sheen As SKColor
            Public InnerShade As SKColor
            Public NoiseTint As SKColor

            Public BorderOuter As SKColor
            Public BorderInner As SKColor

            Public ShadowBase As SKColor
            Public ColdTint As SKColor

            Public AccentTint As SKColor
            Public AccentTopT As Single
            Public AccentMidT As Single
            Public AccentBotT As Single
        End Structure

        ''' <summary>
        ''' Body colours after accent and intensity-profile mixing; only the base-gradient methods
        ''' read them, while the fx layers and borders read the palette directly.
        ''' </summary>
        Private Structure ElevatedSurfaceColors
            Public Top As SKColor
            Public Mid As SKColor
            Public Bot As SKColor
        End Structure

        ''' <summary>
        ''' Effect values derived from the card intensity profile. Alphas are bytes already clamped
        ''' to 0..255, while the ratio and multiplier fields scale the rect's height or size.
        ''' </summary>
        Private Structure ElevatedSurfaceFxRecipe
            Public LiftAlpha As Byte
            Public LiftMixT As Single
            Public LiftHeightRatio As Single

            Public UseSheen As Boolean
            Public SheenAlpha As Byte
            Public SheenHeightMul As Single

            Public VignetteAlpha As Byte
            Public VignetteMixT As Single
            Public VignetteInnerStop As Single
            Public VignetteRadiusMul As Single
        End Structure

        ''' <summary>
        ''' Cache key for the two palettes below. Because _palThemeRef starts as Nothing, the first
        ''' call to GetPalette resolves both palettes whatever the initial stamp is.
        ''' </summary>
        Private _palStamp As Integer = -1
        Private _palDefault As ElevatedPalette
        Private _palSecondary As ElevatedPalette

        Private _palThemeRef As IAppTheme = Nothing
        Private _palThemeId As String = Nothing
        Private _palThemeVersion As Integer = Integer.MinValue

        ''' <summary>
        ''' Owned by this painter and disposed with it; it is used only on the Secondary branch.
        ''' </summary>
        Private ReadOnly _frameBorder As New FrameSurfaceBorderPainter()

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Idempotent. Each paint goes through SafeDispose so that a failure on one does not stop
        ''' the rest from being released, and a failure in the border painter is swallowed the same
        ''' way.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            SafeDispose(_fill)
            SafeDispose(_fx)
            SafeDispose(_strokeOuter)
            SafeDispose(_strokeInner)

            Try
                _frameBorder.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex,
                                                         Nothing,
                                                         "Dispose",
                                                         "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\ThemeSystem\Rendering\Painting\Material\PremiumElevatedSurfacePainter.vb",
                                                         100)
            End Try
        End Sub

        ''' <summary>
        ''' Tolerates Nothing; any exception from Dispose is passed to the exception silencer and is
        ''' not rethrown.
        ''' </summary>
        Private Shared Sub SafeDispose(p As SKPaint)
            If p Is Nothing Then Return
            Try
                p.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex,
                                                         Nothing,
                                                         "SafeDispose",
                                                         "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\ThemeSystem\Rendering\Painting\Material\PremiumElevatedSurfacePainter.vb",
                                                         109)
            End Try
        End Sub

        ''' <summary>
        ''' Primary entry point for the shell painter.
        ''' Syntax intentionally preserved:
        ''' - Default -> premium multi-layer shell
        ''' - Secondary -> smoother gradient body, app-owned frame border only
        ''' </summary>
        Public Sub DrawElevatedSurface(
    canvas As SKCanvas,
    ctx As ThemeContext,
    r As SKRect,
    radius As Single,
    dpi As Single,
    visualStyle As CardVisualStyle
)

            ' A disposed painter, a missing canvas or a missing theme context all make the call
            ' draw nothing.
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return

            ' Rects one pixel or less in either dimension are skipped, and the test is repeated
            ' after snapping because snapping can shrink the rect.
            If r.Width <= 1 OrElse r.Height <= 1 Then Return

            ' DPI and radius are normalised through PixelSnap before anything is derived from
            ' them.
            dpi = General.PixelSnap.SafeDpi(dpi)
            radius = General.PixelSnap.SafeRadius(radius)

            ' The snapping metrics depend on DPI, and every later layer uses the snapped baseRect
            ' rather than r.
            Dim m As SurfaceRing.Metrics = SurfaceRing.GetMetrics(dpi)
            Dim baseRect As SKRect = SurfaceRing.SnapBaseRect(r, m)

            If baseRect.Width <= 1 OrElse baseRect.Height <= 1 Then Return

            ' Palette and body colours are resolved before the clip callback, so the lambda only
            ' draws.
            Dim pal As ElevatedPalette = GetPalette(ctx, visualStyle)
            Dim col As ElevatedSurfaceColors = ResolveSurfaceColors(ctx, pal, visualStyle)

            ' The body and both fx layers run inside the clip that WithClipRoundRect sets up, so
            ' the screen and multiply blends stay within the rounded corners; the borders are
            ' drawn after this call returns.
            SurfacePrimitivesPainter.WithClipRoundRect(canvas, baseRect, radius,
            Sub()
                If visualStyle = Theming.CardVisualStyle.Secondary Then
                    DrawBaseGradientSecondary(canvas, baseRect, radius, dpi, pal, col)
                Else
                    DrawBaseGradient(canvas, baseRect, radius, col)
                End If
                ' Both fx layers run for every style and come after the body because they blend
                ' over it: screen only lightens and multiply only darkens.
                DrawTopLiftBandFx(canvas, baseRect, radius, dpi, pal)
                DrawBottomAnchorFx(canvas, baseRect, radius, dpi, pal)
            End Sub)

            ' Secondary uses strength Level6 from the app resolver, scales the spec's lengths to
            ' device pixels and returns early, so DrawBorderHierarchy never runs for this style.
            If visualStyle = Theming.CardVisualStyle.Secondary Then
                ' Secondary card quality contract end-to-end:
                '   1) Default-clone shell rendering for the base surface.
                '   2) ONE app-owned border spec only.
                '   3) FrameSurfaceBorderPainter as the sole painter.
                Dim sbSpec As FrameSurfaceBorderSpec = CardSecondaryFrameBorderResolver.Resolve(ctx, FrameSurfaceStrength.Level6)
                sbSpec = ScaleBorderSpec(sbSpec, dpi)
                _frameBorder.Draw(canvas, baseRect, radius, dpi, sbSpec)
                Return
            End If

            ' Reached by every style other than Secondary.
            DrawBorderHierarchy(canvas, baseRect, radius, dpi, pal)

        End Sub

        ''' <summary>
        ''' Multiplies each length in the spec by DPI and applies a minimum. For example,
        ''' OuterStrokePx 0.4 gives 0.4 at DPI 1, which is raised to 0.55, and 0.8 at DPI 2, which
        ''' is kept. Blur sigma is only kept from going negative.
        ''' </summary>
        Private Shared Function ScaleBorderSpec(spec As FrameSurfaceBorderSpec, dpi As Single) As FrameSurfaceBorderSpec
            dpi = General.PixelSnap.SafeDpi(dpi)
            spec.OuterStrokePx = Math.Max(0.55F, spec.OuterStrokePx * dpi)
            spec.InnerStrokePx = Math.Max(0.5F, spec.InnerStrokePx * dpi)
            spec.HairlineStrokePx = Math.Max(0.6F, spec.HairlineStrokePx * dpi)
            spec.GlowStrokePx = Math.Max(0.55F, spec.GlowStrokePx * dpi)
            spec.InnerInsetPx = Math.Max(0.5F, spec.InnerInsetPx * dpi)
            spec.GlowBlurSigmaPx = Math.Max(0.0F, spec.GlowBlurSigmaPx * dpi)
            Return spec
        End Function

        ''' <summary>
        ''' Both palettes are re-resolved together whenever the theme reference, ThemeStamp, theme
        ''' Id or Version differs from the cached key. When the theme is Nothing, _palThemeRef is
        ''' stored as Nothing, so the first condition forces a re-resolve on every call.
        ''' </summary>
        Private Function GetPalette(ctx As ThemeContext, visualStyle As CardVisualStyle) As ElevatedPalette
            Dim stamp As Integer = If(ctx Is Nothing, Integer.MinValue, ctx.ThemeStamp)

            Dim th As IAppTheme = If(ctx Is Nothing, Nothing, ctx.Theme)

            Dim thId As String = Nothing
            Dim thVer As Integer = Integer.MinValue

            If th IsNot Nothing Then
                ' A null Id is stored as an empty string, so a theme with a null Id and one with
                ' an empty Id produce the same key part.
                thId = If(th.Id, String.Empty)
                thVer = th.Version
            End If

            If _palThemeRef Is Nothing OrElse
               Not Object.ReferenceEquals(_palThemeRef, th) OrElse
               _palStamp <> stamp OrElse
               Not String.Equals(_palThemeId, thId, StringComparison.Ordinal) OrElse
               _palThemeVersion <> thVer Then

                _palDefault = ResolvePalette(ctx, CardVisualStyle.Default)
                _palSecondary = ResolvePalette(ctx, CardVisualStyle.Secondary)
                _palStamp = stamp

                _palThemeRef = th
                _palThemeId = thId
                _palThemeVersion = thVer
            End If

            ' Any style that is not Secondary receives the Default palette.
            If visualStyle = CardVisualStyle.Secondary Then
                Return _palSecondary
            End If

            Return _palDefault
        End Function

        ''' <summary>
        ''' Three tiers: the app cards palette, then the theme's acrylic surface, then fixed token
        ''' colours. All accent weights are 0 in the last two tiers, so no accent is mixed in.
        ''' </summary>
        Private Shared Function ResolvePalette(ctx As ThemeContext, visualStyle As CardVisualStyle) As ElevatedPalette
            Dim appPal As ElevatedPalette = Nothing
            If TryGetAppPalette(ctx, visualStyle, appPal) Then
                Return appPal
            End If

            Dim pal As ElevatedPalette = Nothing
            Dim s As IAcrylicSurfaceTheme = Nothing
            If ctx IsNot Nothing AndAlso ctx.Theme IsNot Nothing Then
                s = ctx.Theme.Surface
            End If

            ' Token fallback used when there is no theme or it has no surface. Its Sheen uses
            ' alpha 30 rather than the 28 used by the surface tier, and ColdTint reuses the top
            ' surface colour.
            If s Is Nothing Then
                pal.SurfaceTop = Color.Surfaces.Type.Default.SurfaceTop
                pal.SurfaceMid = Color.Surfaces.Type.Default.SurfaceMid
                pal.SurfaceBot = Color.Surfaces.Type.Default.SurfaceBot

                pal.BorderOuter = ColorMath.WithAlpha(Color.Core.Ink, 52.0F)
                pal.BorderInner = ColorMath.WithAlpha(SKColors.White, 36.0F)

                pal.Sheen = SKColors.White.WithAlpha(30)
                pal.InnerShade = ColorMath.WithAlpha(SKColors.Black, 18.0F)
                pal.NoiseTint = SKColors.White.WithAlpha(10)

                pal.ShadowBase = ColorMath.WithAlpha(SKColors.Black, 40.0F)

                pal.ColdTint = Color.Surfaces.Type.Default.SurfaceTop
                pal.AccentTint = SKColors.Transparent
                pal.AccentTopT = 0.0F
                pal.AccentMidT = 0.0F
                pal.AccentBotT = 0.0F

                Return pal
            End If

            pal.SurfaceTop = s.SurfaceTop
            pal.SurfaceMid = s.SurfaceMid
            pal.SurfaceBot = s.SurfaceBot

            ' A fully transparent surface border counts as unset and is replaced by the same token
            ' defaults used in the fallback tier.
            pal.BorderOuter = If(s.BorderOuter.Alpha = 0,
                            ColorMath.WithAlpha(Color.Core.Ink, 52.0F),
                            s.BorderOuter)

            pal.BorderInner = If(s.BorderInner.Alpha = 0,
                            ColorMath.WithAlpha(SKColors.White, 36.0F),
                            s.BorderInner)

            pal.Sheen = SKColors.White.WithAlpha(28)
            pal.InnerShade = ColorMath.WithAlpha(SKColors.Black, 18.0F)
            pal.NoiseTint = SKColors.White.WithAlpha(10)

            pal.ShadowBase = ColorMath.WithAlpha(SKColors.Black, 40.0F)

            ' The cold tint comes from the surface's background cold tint; it later tints the body
            ' middle and the outer border.
            pal.ColdTint = s.BackgroundColdTint
            pal.AccentTint = SKColors.Transparent
            pal.AccentTopT = 0.0F
            pal.AccentMidT = 0.0F
            pal.AccentBotT = 0.0F

            Return pal
        End Function

        ''' <summary>
        ''' Succeeds whenever the context has a cards theme and copies every field of the style's
        ''' palette unchanged, so zero-alpha colours from the app are used as given. Non-Secondary
        ''' styles read DefaultPalette.
        ''' </summary>
        Private Shared Function TryGetAppPalette(
                    ctx As ThemeContext,
                    visualStyle As CardVisualStyle,
                    ByRef outPal As ElevatedPalette) As Boolean

            If ctx Is Nothing Then Return False

            Dim sets As ICardsTheme = ctx.CardsTheme
            If sets Is Nothing Then Return False

            Dim v As CardsVisualSet = sets.Visuals
            Dim vp As CardVisualPalette = If(visualStyle = CardVisualStyle.Secondary,
                                     v.SecondaryPalette,
                                     v.DefaultPalette)

            outPal = New ElevatedPalette() With {
                .SurfaceTop = vp.SurfaceTop,
                .SurfaceMid = vp.SurfaceMid,
                .SurfaceBot = vp.SurfaceBot,
                .Sheen = vp.Sheen,
                .InnerShade = vp.InnerShade,
                .NoiseTint = vp.NoiseTint,
                .BorderOuter = vp.BorderOuter,
                .BorderInner = vp.BorderInner,
                .ShadowBase = vp.ShadowBase,
                .ColdTint = vp.ColdTint,
                .AccentTint = vp.AccentTint,
                .AccentTopT = vp.AccentTopT,
                .AccentMidT = vp.AccentMidT,
                .AccentBotT = vp.AccentBotT
            }

            Return True
        End Function

        Private Shared Function ResolveSurfaceColors(
            ctx As ThemeContext,
            p As ElevatedPalette,
            visualStyle As CardVisualStyle) As ElevatedSurfaceColors


            ' The same card intensity profile drives these mix weights, the fx recipe and the
            ' border strengths.
            Dim profile As SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile =
                SurfaceIntensityProfiles.ResolveAcrylic(SurfaceFamily.Card)

            Dim topColor As SKColor = p.SurfaceTop
            Dim midColor As SKColor = p.SurfaceMid
            Dim botColor As SKColor = p.SurfaceBot

            ' The accent is mixed in only if some weight is above 0 and the tint is not
            ' transparent black (all four channels 0).
            If (p.AccentTopT > 0.0F) OrElse (p.AccentMidT > 0.0F) OrElse (p.AccentBotT > 0.0F) Then
                Dim accent As SKColor = p.AccentTint
                If (accent.Alpha <> 0) OrElse (accent.Red <> 0) OrElse (accent.Green <> 0) OrElse (accent.Blue <> 0) Then
                    topColor = ColorMath.Mix(topColor, accent, p.AccentTopT)
                    midColor = ColorMath.Mix(midColor, accent, p.AccentMidT)
                    botColor = ColorMath.Mix(botColor, accent, p.AccentBotT)
                End If
            End If

            ' Each stop is first given a target colour, for example the top blended 34% toward
            ' Sheen, and then moved only part of the way toward that target.
            Dim topTargetColor As SKColor = ColorMath.Mix(topColor, p.Sheen, 0.34F)
            Dim midTargetColor As SKColor = ColorMath.Mix(midColor, p.ColdTint, 0.14F)
            Dim botTargetColor As SKColor = ColorMath.Mix(botColor, p.InnerShade, 0.1F)

            ' With TopBandEmphasis 1 the top moves 0.075 + 0.035 = 0.11 toward its target, which
            ' amounts to about 0.11 × 0.34 ≈ 3.7% sheen in the final colour.
            topColor = ColorMath.Mix(topColor, topTargetColor, 0.075F + profile.TopBandEmphasis * 0.035F)
            midColor = ColorMath.Mix(midColor, midTargetColor, 0.03F + profile.TopBandEmphasis * 0.015F)
            botColor = ColorMath.Mix(botColor, botTargetColor, 0.065F + profile.BottomAnchorStrength * 0.04F)

            Return New ElevatedSurfaceColors() With {
                .Top = topColor,
                .Mid = midColor,
                .Bot = botColor
            }
        End Function

        ''' <summary>
        ''' Five-stop vertical gradient from the top to the bottom of the rect. The first stop is
        ''' already 12% toward the middle colour, the plain middle sits at 46% of the height and the
        ''' bottom colour is reached only at 100%.
        ''' </summary>
        Private Sub DrawBaseGradient(
            canvas As SKCanvas,
            r As SKRect,
            radius As Single,
            colors As ElevatedSurfaceColors)

            Dim prebandTopColor As SKColor = ColorMath.Mix(colors.Top, colors.Mid, 0.12F)
            Dim topInnerColor As SKColor = ColorMath.Mix(colors.Top, colors.Mid, 0.28F)
            Dim midColor As SKColor = colors.Mid
            Dim botInnerColor As SKColor = ColorMath.Mix(colors.Mid, colors.Bot, 0.22F)
            Dim botColor As SKColor = colors.Bot

            Using g As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top),
                New SKPoint(r.Left, r.Bottom),
                {prebandTopColor, topInnerColor, midColor, botInnerColor, botColor},
                {0.0F, 0.12F, 0.46F, 0.8F, 1.0F},
                SKShaderTileMode.Clamp)

                ' SrcOver is set explicitly because _fill is a reused paint.
                _fill.Shader = g
                _fill.BlendMode = SKBlendMode.SrcOver
                canvas.DrawRoundRect(r, radius, radius, _fill)
                _fill.Shader = Nothing
            End Using
        End Sub

        ''' <summary>
        ''' Pulls the top stops 34% and 46% toward the middle and moves the lower stops only 1.2%,
        ''' 4.5% and 0.5% toward their tints, so most of the body stays close to the middle colour
        ''' with slight depth at the bottom.
        ''' </summary>
        Private Sub DrawBaseGradientSecondary(
            canvas As SKCanvas,
            r As SKRect,
            radius As Single,
            dpi As Single,
            pal As ElevatedPalette,
            colors As ElevatedSurfaceColors)

            Dim prebandTopColor As SKColor = ColorMath.Mix(colors.Top, colors.Mid, 0.34F)
            Dim topInnerColor As SKColor = ColorMath.Mix(colors.Top, colors.Mid, 0.46F)
            Dim midColor As SKColor = ColorMath.Mix(colors.Mid, pal.ColdTint, 0.012F)
            Dim botInnerColor As SKColor = ColorMath.Mix(colors.Mid, colors.Bot, 0.045F)
            Dim botColor As SKColor = ColorMath.Mix(colors.Bot, pal.InnerShade, 0.005F)

            Using g As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top),
                New SKPoint(r.Left, r.Bottom),
                {prebandTopColor, topInnerColor, midColor, botInnerColor, botColor},
                {0.0F, 0.18F, 0.52F, 0.86F, 1.0F},
                SKShaderTileMode.Clamp)

                _fill.Shader = g
                _fill.BlendMode = SKBlendMode.SrcOver
                canvas.DrawRoundRect(r, radius, radius, _fill)
                _fill.Shader = Nothing
            End Using
        End Sub

        ''' <summary>
        ''' Recomputes the recipe on every call. The band height is the larger of 10 × DPI and the
        ''' height ratio; for example, a 200px-tall rect with TopBandEmphasis 0.5 gets ratio 0.205,
        ''' about 41px, and LiftAlpha 25. The band is built from the raw palette colours, not the
        ''' mixed body colours.
        ''' </summary>
        Private Sub DrawTopLiftBandFx(canvas As SKCanvas, baseRect As SKRect, radius As Single, dpi As Single, pal As ElevatedPalette)
            Dim recipe As ElevatedSurfaceFxRecipe = ResolveFxRecipe()

            If recipe.LiftAlpha = 0 Then Return

            Dim liftH As Single = Math.Max(10.0F * dpi, baseRect.Height * recipe.LiftHeightRatio)

            Dim liftTopColor As SKColor = ColorMath.Mix(pal.SurfaceTop, pal.Sheen, 0.72F)
            Dim liftMidColor As SKColor = ColorMath.Mix(pal.SurfaceMid, pal.Sheen, 0.44F)

            Using liftG As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(baseRect.Left, baseRect.Top),
                New SKPoint(baseRect.Left, baseRect.Top + liftH),
                {
                    ColorMath.WithAlpha(liftTopColor, recipe.LiftAlpha),
                    ColorMath.WithAlpha(liftMidColor, CByte(Math.Max(0, recipe.LiftAlpha - 10))),
                    SKColors.Transparent
                },
                {0.0F, 0.42F, 1.0F},
                SKShaderTileMode.Clamp)

                Using p As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .BlendMode = SKBlendMode.Screen,
                .Shader = liftG
            }
                    canvas.DrawRoundRect(baseRect, radius, radius, p)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Radial gradient centred 8% of the height below the middle, with radius 0.8 × the longer
        ''' side. For a 300×200 rect the radius is 240, the top corners lie about 190/240 ≈ 0.79
        ''' out, between the 0.7 and 0.9 stops, and the midpoints of the edges stay transparent.
        ''' </summary>
        Private Sub DrawBottomAnchorFx(canvas As SKCanvas, baseRect As SKRect, radius As Single, dpi As Single, pal As ElevatedPalette)
            Dim recipe As ElevatedSurfaceFxRecipe = ResolveFxRecipe()
            If recipe.VignetteAlpha = 0 Then Return


            Using vG As SKShader = SKShader.CreateRadialGradient(
            New SKPoint(baseRect.MidX, baseRect.MidY + baseRect.Height * 0.08F),
            Math.Max(baseRect.Width, baseRect.Height) * recipe.VignetteRadiusMul,
            {
                SKColors.Transparent,
                ColorMath.WithAlpha(ColorMath.Mix(pal.SurfaceBot, SKColors.Black, recipe.VignetteMixT), CByte(Math.Max(0, recipe.VignetteAlpha - 4))),
                ColorMath.WithAlpha(ColorMath.Mix(pal.InnerShade, SKColors.Black, 0.35F), recipe.VignetteAlpha)
            },
            {
                recipe.VignetteInnerStop,
                0.9F,
                1.0F
            },
            SKShaderTileMode.Clamp)

                Using p As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .BlendMode = SKBlendMode.Multiply,
                .Shader = vG
            }
                    canvas.DrawRoundRect(baseRect, radius, radius, p)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Maps the card profile onto effect values; every alpha is rounded with CInt and clamped
        ''' to 0..255. For example, TopBandEmphasis 1 gives LiftAlpha 16 + 18 = 34 and
        ''' LiftHeightRatio 0.23. The ratio fields are not clamped.
        ''' </summary>
        Private Shared Function ResolveFxRecipe() As ElevatedSurfaceFxRecipe
            Dim profile As SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile =
                SurfaceIntensityProfiles.ResolveAcrylic(SurfaceFamily.Card)

            Dim recipe As New ElevatedSurfaceFxRecipe()

            recipe.LiftAlpha = CByte(
                Math.Max(0, Math.Min(255,
                CInt(16.0F + profile.TopBandEmphasis * 18.0F))))
            recipe.LiftMixT = 0.045F + profile.TopBandEmphasis * 0.045F
            recipe.LiftHeightRatio = 0.18F + profile.TopBandEmphasis * 0.05F

            recipe.UseSheen = profile.UseTopSheen
            recipe.SheenAlpha = CByte(
                Math.Max(0, Math.Min(255,
                CInt(10.0F + profile.SheenStrength * 16.0F))))
            recipe.SheenHeightMul = Math.Max(0.28F, profile.SheenHeightMul)

            recipe.VignetteAlpha = CByte(
              Math.Max(0, Math.Min(255,
                  CInt(10.0F + profile.BottomAnchorStrength * 16.0F))))
            recipe.VignetteMixT = 0.08F + (profile.BottomAnchorStrength * 0.06F)
            recipe.VignetteInnerStop = 0.7F
            ' These two values are fixed and do not depend on the profile.
            recipe.VignetteRadiusMul = 0.8F

            Return recipe
        End Function


        ''' <summary>
        ''' Draws two concentric strokes: an outer one at inset 0 and at least 1px wide, and an
        ''' inner one inset by 1 × DPI and max(0.8, 0.72 × DPI) wide. A stroke whose info has no
        ''' value is skipped.
        ''' </summary>
        Private Sub DrawBorderHierarchy(
            canvas As SKCanvas,
            baseRect As SKRect,
            radius As Single,
            dpi As Single,
            pal As ElevatedPalette)

            If canvas Is Nothing Then Return
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return

            Dim profile As SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile =
                SurfaceIntensityProfiles.ResolveAcrylic(SurfaceFamily.Card)

            Dim outer As SurfacePrimitivesPainter.StrokeRoundRectInfo =
                SurfacePrimitivesPainter.BuildStrokeRoundRectInfo(baseRect, radius, dpi, 0.0F, Math.Max(1.05F * dpi, 1.0F))

            If outer.HasValue Then
                ' Outer strength is clamped to 0..1, so its alpha ranges from 22 to 48; strength
                ' 0.5 gives 35.
                Dim outerStrength As Single = Math.Max(0.0F, Math.Min(1.0F, profile.OuterBorderStrength))
                Dim outerColor As SKColor = ColorMath.Mix(pal.BorderOuter, pal.ColdTint, 0.16F)

                Dim outerAlpha As Integer = CInt(22.0F + outerStrength * 26.0F)
                If outerAlpha < 0 Then outerAlpha = 0
                If outerAlpha > 255 Then outerAlpha = 255

                ' Every property is reset because the paint is shared between calls.
                _strokeOuter.IsAntialias = True
                _strokeOuter.IsDither = False
                _strokeOuter.Style = SKPaintStyle.Stroke
                _strokeOuter.StrokeJoin = SKStrokeJoin.Round
                _strokeOuter.StrokeCap = SKStrokeCap.Round
                _strokeOuter.StrokeWidth = outer.StrokeWidth
                _strokeOuter.Color = ColorMath.WithAlpha(outerColor, CByte(outerAlpha))

                canvas.DrawRoundRect(outer.Rect, outer.Radius, outer.Radius, _strokeOuter)
            End If

            Dim innerBorder As SurfacePrimitivesPainter.StrokeRoundRectInfo =
                SurfacePrimitivesPainter.BuildStrokeRoundRectInfo(
        baseRect,
        radius,
        dpi,
        1.0F * dpi,
        Math.Max(0.8F, 0.72F * dpi))

            If innerBorder.HasValue Then
                Dim innerTopColor As SKColor = ColorMath.Mix(pal.SurfaceTop, pal.Sheen, 0.24F)
                Dim innerBotColor As SKColor = ColorMath.Mix(pal.SurfaceMid, pal.BorderInner, 0.18F)

                ' Inner strength is not clamped, but the resulting alphas are. With
                ' InnerBorderStrength 0.5 the strength is 1.0, giving alpha 28 at the top and 10
                ' at 38% of the height, fading to transparent at the bottom, so the lower part of
                ' the inner edge disappears.
                Dim innerStrength As Single = 0.72F + (profile.InnerBorderStrength * 0.56F)
                Dim innerTopAlpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(28.0F * innerStrength))))
                Dim innerBotAlpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(10.0F * innerStrength))))

                Using innerG As SKShader = SKShader.CreateLinearGradient(
            New SKPoint(innerBorder.Rect.Left, innerBorder.Rect.Top),
            New SKPoint(innerBorder.Rect.Left, innerBorder.Rect.Bottom),
            {
                ColorMath.WithAlpha(innerTopColor, innerTopAlpha),
                ColorMath.WithAlpha(innerBotColor, innerBotAlpha),
                SKColors.Transparent
            },
            {0.0F, 0.38F, 1.0F},
            SKShaderTileMode.Clamp)

                    _strokeInner.IsAntialias = True
                    _strokeInner.IsDither = False
                    _strokeInner.Style = SKPaintStyle.Stroke
                    _strokeInner.StrokeJoin = SKStrokeJoin.Round
                    _strokeInner.StrokeCap = SKStrokeCap.Round
                    _strokeInner.StrokeWidth = innerBorder.StrokeWidth
                    _strokeInner.Shader = innerG

                    canvas.DrawRoundRect(innerBorder.Rect, innerBorder.Radius, innerBorder.Radius, _strokeInner)
                    ' Detached before the Using block disposes the gradient, so the shared paint
                    ' does not keep a disposed shader.
                    _strokeInner.Shader = Nothing
                End Using
            End If
        End Sub
    End Class
End Namespace
