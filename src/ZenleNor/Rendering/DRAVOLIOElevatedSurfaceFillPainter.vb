' Fills a card or surface with a vertical base gradient plus two soft effect layers, all inside a
' rounded clip. DrawElevatedSurfaceFill snaps the rectangle to the interaction-ring geometry and
' takes a palette from a cache keyed on the current theme. It resolves the three base colours
' once, then, inside WithClipRoundRect, draws the primary or secondary gradient, a Screen-blended
' top lift band and a Multiply-blended bottom vignette. The band and vignette strengths come from
' ResolveFxRecipe, which converts the acrylic intensity profile for SurfaceFamily.Card into alphas
' and ratios. Two SKPaint objects live for the painter's lifetime and are released in Dispose,
' after which drawing is skipped.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Values.CommonEnums

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' 卡片/表面层 <b>基底渐变 + 垂直体积光</b>绘制（Fill）；不负责文字排版、不负责描边或 elevation 阴影。
    ''' <para/>
    ''' 壳层行为：
    ''' <list type="bullet">
    ''' <item><description>圆角裁剪：在调用方提供的矩形内再套一层圆角裁剪后画 <see cref="SKCanvas.DrawRoundRect"/>。</description></item>
    ''' <item><description>交互几何：使用 <see cref="DRAVOLIOSurfaceInteractionRing.SnapBaseRect"/> 与壳层边距一致，避免与 Ring、描边错位一像素。</description></item>
    ''' </list>
    ''' <para/>
    ''' 调用顺序建议：先由外层（如 DRAVOLIOCard）<b>清背景</b>，再调用本绘制；阴影可在基底前或后由阴影层单独绘制。
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOElevatedSurfaceFillPainter
        Implements IDisposable
        ''' <summary>
        ''' Set once by Dispose; DrawElevatedSurfaceFill tests it first, so it never touches the
        ''' disposed paints.
        ''' </summary>
        Private _disposed As Boolean
        ''' <summary>
        ''' Reused for both base gradients; each draw sets its shader and blend mode and clears the
        ''' shader afterwards, so settings never carry over between frames.
        ''' </summary>
        Private ReadOnly _fill As SKPaint
        ''' <summary>
        ''' A second long-lived paint, created and disposed together with _fill.
        ''' </summary>
        Private ReadOnly _fx As SKPaint

        ' ── 调色板缓存：主题不变时跳过重新解析（主题切换时失效）──
        Private _palStamp As Integer = -1
        ''' <summary>
        ''' Palettes for both visual styles are resolved together on every cache miss, so switching
        ''' style between calls never forces a re-resolve.
        ''' </summary>
        Private _palDefault As DRAVOLIOCardSurfaceVisualPalette
        Private _palSecondary As DRAVOLIOCardSurfaceVisualPalette
        ''' <summary>
        ''' Together with _palStamp, _palThemeId and _palThemeVersion, this forms the cache key
        ''' compared in GetPalette; a Nothing reference here always counts as a miss.
        ''' </summary>
        Private _palThemeRef As IMASAppTheme = Nothing
        Private _palThemeId As String = Nothing  ' 主题 Id；避免 Version 误伤跨主题缓存
        Private _palThemeVersion As Integer = Integer.MinValue

        Public Sub New()
            _fill = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill
            }
            _fx = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill
            }
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only the first call releases the paints, so repeated Dispose calls are harmless.
            If _disposed Then Return

            _disposed = True
            SafeDispose(_fill)
            SafeDispose(_fx)
        End Sub

        ''' <summary>
        ''' Exceptions from SKPaint.Dispose are routed to SwallowRenderFallback, so one failing
        ''' paint does not stop the other from being released.
        ''' </summary>
        Private Shared Sub SafeDispose(p As SKPaint)
            If p Is Nothing Then Return
            Try
                p.Dispose()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "SafeDispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Visual\Surface\Material\Painting\DRAVOLIOElevatedSurfaceFillPainter.vb", 76)
            End Try
        End Sub

        ''' <summary>
        ''' 在 <paramref name="r">r</paramref>（通常为带描边内缩的矩形）内、半径 <paramref name="radius"/> 处铺上壳层底色与柔和光泽层。
        ''' <paramref name="visualStyle"/> 为 Secondary 时使用次要面板层级色阶（与全局卡片表面色分开）。
        ''' </summary>
        Friend Sub DrawElevatedSurfaceFill(canvas As SKCanvas, ctx As JalriRexContext, _
                                           r As SKRect, radius As Single, dpi As Single, _
                                           visualStyle As DRAVOLIOCardVisualStyle)

            If Me._disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Sizes of 1 px or less are rejected here, and again after snapping, because the ring
            ' snap can shrink the rectangle.
            If r.Width <= 1 OrElse r.Height <= 1 Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            ' Both values go through PixelSnap before use, so the ring metrics and every radius
            ' below come from the adjusted numbers.
            radius = PixelSnap.SafeRadius(radius)

            Dim ring As DRAVOLIOSurfaceInteractionRing.Metrics = _
                DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
            ' Snapping with the same ring metrics as the interaction ring keeps this fill aligned
            ' with the ring and the borders.
            Dim baseRect As SKRect = _
                DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, ring)
            If baseRect.Width <= 1 OrElse baseRect.Height <= 1 Then Return

            Dim pal As DRAVOLIOCardSurfaceVisualPalette = GetPalette(ctx, visualStyle)

            '  色阶：先在 WithClipRoundRect 外解析 SurfaceColors；Action 只借用已解析的局部值，避免重复配色解析。
            Dim surfaceColors As ElevatedSurfaceColors = _
                ResolveSurfaceColors(ctx, pal, visualStyle)

            ' Everything drawn in the lambda shares one rounded clip. The lambda only reads the
            ' locals captured here (baseRect, pal, surfaceColors), so no colour work is repeated
            ' inside the clipped section.
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(
                canvas,
                baseRect,
                radius,
                Sub()
                    ' Only the Secondary style takes the alternative gradient; every other style
                    ' value uses the default gradient.
                    If visualStyle = DRAVOLIOCardVisualStyle.Secondary Then
                        DrawBaseGradientSecondary(canvas, baseRect, radius, dpi, pal, surfaceColors)
                    Else
                        DrawBaseGradient(canvas, baseRect, radius, surfaceColors)
                    End If

                    '  顶部提亮带，具体色阶写在 <see cref="ResolveFxRecipe"/>
                    DrawTopLiftBandFx(canvas, baseRect, radius, dpi, pal)

                    '  底部 Vignette 边界软化
                    DrawBottomAnchorFx(canvas, baseRect, radius, dpi, pal)
                End Sub)
        End Sub

        ' ══════════════════════════════════════════════════════
        ' Palette cache
        ' ══════════════════════════════════════════════════════

        ''' <summary>
        ''' 获取缓存的表面调色板。主题不变时命中缓存；换主题后自动失效。
        ''' </summary>
        Private Function GetPalette(
                        ctx As JalriRexContext,
                        visualStyle As DRAVOLIOCardVisualStyle) _
            As DRAVOLIOCardSurfaceVisualPalette

            ' Integer.MinValue stands for having no context or theme, so such calls get a key
            ' distinct from any real stamp or version.
            Dim stamp As Integer = If(ctx Is Nothing, Integer.MinValue, ctx.ThemeStamp)
            '  跨主题安全缓存：同时比较主题引用、Id 与 Version。
            Dim theme As IMASAppTheme = If(ctx Is Nothing, Nothing, ctx.Theme)
            ' A theme whose Id is Nothing is recorded as an empty string, so it stays distinct
            ' from having no theme at all, which stays Nothing.
            Dim themeId As String = If(
                theme Is Nothing, Nothing, If(theme.Id, String.Empty))
            Dim themeVersion As Integer = If(
                theme Is Nothing, Integer.MinValue, theme.Version)

            ' The cache is rebuilt if any key part differs. When the theme is Nothing,
            ' _palThemeRef is stored as Nothing, so every later call without a theme resolves
            ' again.
            If Me._palThemeRef Is Nothing OrElse
               Not Object.ReferenceEquals(Me._palThemeRef, theme) OrElse
               Me._palStamp <> stamp OrElse
               Not String.Equals(Me._palThemeId, themeId, StringComparison.Ordinal) OrElse
               Me._palThemeVersion <> themeVersion Then
                Me._palDefault = ResolvePalette(ctx, DRAVOLIOCardVisualStyle.Default)
                Me._palSecondary = ResolvePalette(ctx, DRAVOLIOCardVisualStyle.Secondary)
                Me._palStamp = stamp
                Me._palThemeRef = theme
                Me._palThemeId = themeId
                Me._palThemeVersion = themeVersion
            End If

            ' Both palettes are already current at this point, so the requested style is just
            ' picked from the two cached fields.
            Return If(visualStyle = DRAVOLIOCardVisualStyle.Secondary,
                      Me._palSecondary, Me._palDefault)
        End Function

        Private Shared Function ResolvePalette(
                        ctx As JalriRexContext,
                        visualStyle As DRAVOLIOCardVisualStyle) _
            As DRAVOLIOCardSurfaceVisualPalette

            Return DRAVOLIOCardSurfaceVisualPaletteResolver.Resolve(ctx, visualStyle)
        End Function

        ''' <summary>
        ''' The three gradient anchors shared by both base gradients; they are computed once per
        ''' draw by ResolveSurfaceColors.
        ''' </summary>
        Private Structure ElevatedSurfaceColors

            Friend Top As SKColor

            Friend Mid As SKColor

            Friend Bot As SKColor

        End Structure

        ''' <summary>
        ''' Base 面的三段 stop 计算：<see cref="DrawBaseGradient"/> 与 <see cref="DrawBaseGradientSecondary"/> 的起点色节奏不同，但 Sheen / ColdTint / InnerShade 与 Top/Mid/Bot 段的 MIX 权重相同——本方法在 <see cref="DrawElevatedSurfaceFill"/> 的 WithClipRoundRect 委托前只执行一次色解析，再把结果传给 Primary / Secondary 基底渐变函数，避免 Action 委托内外逻辑重复。
        ''' 把"top 略提亮、mid 略冷、bot 略深"的核心节奏集中在这里，便于统一换表和校准。
        ''' </summary>
        Private Shared Function ResolveSurfaceColors(ctx As JalriRexContext, p As DRAVOLIOCardSurfaceVisualPalette, visualStyle As DRAVOLIOCardVisualStyle) As ElevatedSurfaceColors
            ' Card intensity profile: TopBandEmphasis raises the top and mid weights below, and
            ' BottomAnchorStrength raises the bottom weight.
            Dim ae As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile = DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(SurfaceFamily.Card)


            Dim baseTop As SKColor = p.SurfaceTop
            Dim baseMid As SKColor = p.SurfaceMid
            Dim baseBot As SKColor = p.SurfaceBot


            '  强调色按 Top/Mid/Bot 各自权重混入底面色阶；AccentTint 全为 0 时跳过。
            If p.AccentTopT > 0F OrElse p.AccentMidT > 0F OrElse p.AccentBotT > 0F Then
                Dim tint As SKColor = p.AccentTint
                If tint.Alpha <> 0 OrElse tint.Red <> 0 OrElse tint.Green <> 0 OrElse tint.Blue <> 0 Then
                    baseTop = ColorMath.Mix(baseTop, tint, p.AccentTopT)
                    baseMid = ColorMath.Mix(baseMid, tint, p.AccentMidT)
                    baseBot = ColorMath.Mix(baseBot, tint, p.AccentBotT)
                End If
            End If


            ' Fixed first-pass targets: 34% toward Sheen for the top, 14% toward ColdTint for the
            ' middle and 10% toward InnerShade for the bottom.
            Dim topColor As SKColor = ColorMath.Mix(baseTop, p.Sheen, 0.34F)
            Dim midColor As SKColor = ColorMath.Mix(baseMid, p.ColdTint, 0.14F)
            Dim botColor As SKColor = ColorMath.Mix(baseBot, p.InnerShade, 0.1F)

            '  Base MIX 权重随 TopBandEmphasis / BottomAnchorStrength 增加。
            topColor = ColorMath.Mix(baseTop, topColor, 0.075F + ae.TopBandEmphasis * 0.035F)
            midColor = ColorMath.Mix(baseMid, midColor, 0.03F + ae.TopBandEmphasis * 0.015F)
            botColor = ColorMath.Mix(baseBot, botColor, 0.065F + ae.BottomAnchorStrength * 0.04F)

            Return New ElevatedSurfaceColors With { _
                .Top = topColor, _
                .Mid = midColor, _
                .Bot = botColor _
                }

        End Function

        Private Sub DrawBaseGradient(canvas As SKCanvas, r As SKRect, radius As Single, colors As ElevatedSurfaceColors)

            ' Five stops at 0, 0.12, 0.46, 0.8 and 1. The top stays close to colors.Top (12%
            ' toward Mid), the middle band is pure Mid, and the last fifth settles into Bot.
            Dim topLift As SKColor = ColorMath.Mix(colors.Top, colors.Mid, 0.12F)
            Dim upperBand As SKColor = ColorMath.Mix(colors.Top, colors.Mid, 0.28F)
            Dim lowerBand As SKColor = colors.Mid
            Dim settleBand As SKColor = ColorMath.Mix(colors.Mid, colors.Bot, 0.22F)

            Using shader As SKShader = SKShader.CreateLinearGradient(
                new SKPoint(r.Left, r.Top),
                new SKPoint(r.Left, r.Bottom),
                new SKColor() {topLift, upperBand, lowerBand, settleBand, colors.Bot},
                new Single() {0.0F, 0.12F, 0.46F, 0.8F, 1.0F},
                SKShaderTileMode.Clamp)

                ' The shader is only valid inside this Using block. Clearing it right after the
                ' draw keeps the shared paint from holding a disposed shader into the next call.
                _fill.Shader = shader
                _fill.BlendMode = SKBlendMode.SrcOver
                canvas.DrawRoundRect(r, radius, radius, _fill)
                _fill.Shader = Nothing

            End Using
        End Sub

        Private Sub DrawBaseGradientSecondary(canvas As SKCanvas, r As SKRect, radius As Single, dpi As Single, pal As DRAVOLIOCardSurfaceVisualPalette, colors As ElevatedSurfaceColors)

            ' Compared with the default gradient, the top is pulled harder toward Mid (34% and 46%
            ' against 12% and 28%), giving a flatter, less lifted start. The lower stops barely
            ' move off Mid and Bot.
            Dim topLift As SKColor = ColorMath.Mix(colors.Top, colors.Mid, 0.34F)
            Dim upperBand As SKColor = ColorMath.Mix(colors.Top, colors.Mid, 0.46F)
            Dim lowerBand As SKColor = ColorMath.Mix(colors.Mid, pal.ColdTint, 0.012F)
            Dim settleBand As SKColor = ColorMath.Mix(colors.Mid, colors.Bot, 0.045F)
            Dim bottomBand As SKColor = ColorMath.Mix(colors.Bot, pal.InnerShade, 0.005F)

            Using shm1 As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(r.Left, r.Top),
                        New SKPoint(r.Left, r.Bottom),
                        New SKColor() {
                            topLift,           ' 0.0
                            upperBand,         ' 0.18
                            lowerBand,         ' 0.52
                            settleBand,        ' 0.86
                            bottomBand         ' 1.0
                        },
                        New Single() {0.0F, 0.18F, 0.52F, 0.86F, 1.0F},
                        SKShaderTileMode.Clamp)


                _fill.Shader = shm1
                _fill.BlendMode = SKBlendMode.SrcOver
                canvas.DrawRoundRect(r, radius, radius, _fill)
                _fill.Shader = Nothing
            End Using
        End Sub

        Private Sub DrawTopLiftBandFx(canvas As SKCanvas, baseRect As SKRect, radius As Single, dpi As Single, pal As DRAVOLIOCardSurfaceVisualPalette)

            ' The recipe is rebuilt on each call from the current intensity profile, so profile
            ' changes apply on the next frame without any cache.
            Dim fx As ElevatedSurfaceFxRecipe = ResolveFxRecipe()
            ' A zero LiftAlpha skips the layer entirely. The formula 16 + 18·TopBandEmphasis
            ' reaches 0 only when the emphasis is about -0.9 or lower.
            If fx.LiftAlpha = 0 Then Return

            ' The band covers LiftHeightRatio of the height but at least 10 DIP: with emphasis 1.0
            ' the ratio is 0.23, so a 100 px card at dpi 1 gets a 23 px band.
            Dim liftHeightPx As Single = Math.Max(10.0F * dpi, baseRect.Height * fx.LiftHeightRatio)
            Dim liftStart As SKColor = ColorMath.Mix(pal.SurfaceTop, pal.Sheen, 0.72F)
            Dim liftMid As SKColor = ColorMath.Mix(pal.SurfaceMid, pal.Sheen, 0.44F)
            ' The gradient spans only the band height, and Clamp keeps Transparent beyond it.
            ' Filling the whole rounded rectangle therefore adds light only in the band.
            Using liftShader As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(baseRect.Left, baseRect.Top),
                        New SKPoint(baseRect.Left, baseRect.Top + liftHeightPx),
                        New SKColor() {
                            ColorMath.WithAlpha(liftStart, fx.LiftAlpha),
                            ColorMath.WithAlpha(liftMid, CByte(Math.Max(0, fx.LiftAlpha - 10))),
                            SKColors.Transparent
                        },
                        New Single() {0.0F, 0.42F, 1.0F},
                        SKShaderTileMode.Clamp)

                Using liftPaint As SKPaint = New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .BlendMode = SKBlendMode.Screen,
                        .Shader = liftShader
                }
                    canvas.DrawRoundRect(baseRect, radius, radius, liftPaint)
                End Using
            End Using


        End Sub


        Private Sub DrawBottomAnchorFx(canvas As SKCanvas, baseRect As SKRect, radius As Single, dpi As Single, pal As DRAVOLIOCardSurfaceVisualPalette)

            Dim fx As ElevatedSurfaceFxRecipe = ResolveFxRecipe()
            If fx.VignetteAlpha = 0 Then Return

            ' Worked example for a 100×100 card at the origin: the centre is (50, 58) and the
            ' radius is 80. The area stays clear out to 56 px (stop 0.7), darkens to 72 px (0.9)
            ' and is full at 80. The bottom corners are about 65 px away, so they get partial
            ' darkening.
            Using vignetteShader As SKShader = SKShader.CreateRadialGradient(
                      New SKPoint(baseRect.MidX, baseRect.MidY + baseRect.Height * 0.08F),
                      Math.Max(baseRect.Width, baseRect.Height) * fx.VignetteRadiusMul,
                      New SKColor() {
                          SKColors.Transparent,
                          ColorMath.WithAlpha(ColorMath.Mix(pal.SurfaceBot, SKColors.Black, fx.VignetteMixT), CByte(Math.Max(0, fx.VignetteAlpha - 4))),
                          ColorMath.WithAlpha(ColorMath.Mix(pal.InnerShade, SKColors.Black, 0.35F), fx.VignetteAlpha)
                      },
                      New Single() {fx.VignetteInnerStop, 0.9F, 1.0F},
                      SKShaderTileMode.Clamp)


                Dim vigPaint As SKPaint = New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .BlendMode = SKBlendMode.Multiply,
                        .Shader = vignetteShader
                    }
                ' Multiply can only darken, so the vignette deepens the edges without lifting any
                ' colour.
                Using vigPaint
                    canvas.DrawRoundRect(baseRect, radius, radius, vigPaint)

                End Using

            End Using


        End Sub


        ''' <summary>
        ''' 顶部 LiftBand + 底部 Vignette Multiply 两层 FX 的具体色阶配方。
        ''' <para/>
        ''' <b>调制建议</b>：强度由 <see cref="ResolveFxRecipe"/> 从 <see cref="DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic"/> 读取，再映射为下面几个数字。新卡片色阶 / 不同主题对比度粗调时，优先在 <see cref="ResolveFxRecipe"/> 调整。
        ''' </summary>
        Private Structure ElevatedSurfaceFxRecipe
            ''' <summary>
            ''' Alphas are clamped to the byte range in ResolveFxRecipe, so a profile value outside
            ''' the usual range cannot overflow the CByte conversion.
            ''' </summary>
            Friend LiftAlpha As Byte
            Friend LiftMixT As Single
            Friend LiftHeightRatio As Single

            Friend UseSheen As Boolean
            Friend SheenAlpha As Byte
            Friend SheenHeightMul As Single

            Friend VignetteAlpha As Byte
            Friend VignetteMixT As Single
            Friend VignetteInnerStop As Single
            Friend VignetteRadiusMul As Single
        End Structure

        ''' <summary>
        ''' 把 <see cref="DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic"/> 返回的「强度比例」翻译为本壳层 FX 所需的具体色阶配方。
        ''' </summary>
        Private Shared Function ResolveFxRecipe() As ElevatedSurfaceFxRecipe
            Dim ae As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile = DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(SurfaceFamily.Card)


            ' For example, TopBandEmphasis 0.5 gives LiftAlpha CInt(25) = 25, and
            ' BottomAnchorStrength 1.0 gives VignetteAlpha 26 with VignetteMixT 0.14. The inner
            ' stop and the radius multiplier are fixed at 0.7 and 0.8 whatever the profile.
            Return New ElevatedSurfaceFxRecipe() With { _
                .LiftAlpha = CByte(Math.Max(0, Math.Min(255, CInt(16 + ae.TopBandEmphasis * 18)))), _
                .LiftMixT = 0.045F + ae.TopBandEmphasis * 0.045F, _
                .LiftHeightRatio = 0.18F + ae.TopBandEmphasis * 0.05F, _
                .UseSheen = ae.UseTopSheen, _
                .SheenAlpha = CByte(Math.Max(0, Math.Min(255, CInt(10 + ae.SheenStrength * 16)))), _
                .SheenHeightMul = Math.Max(0.28F, ae.SheenHeightMul), _
                .VignetteAlpha = CByte(Math.Max(0, Math.Min(255, CInt(10 + ae.BottomAnchorStrength * 16)))), _
                .VignetteMixT = 0.08F + ae.BottomAnchorStrength * 0.06F, _
                .VignetteInnerStop = 0.7F, _
                .VignetteRadiusMul = 0.8F _
                }
        End Function
    End Class

End Namespace
