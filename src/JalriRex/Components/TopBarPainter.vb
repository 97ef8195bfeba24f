' Paints the top bar onto a SkiaSharp canvas in fixed back-to-front layers: a layered drop shadow,
' the surface bar effects, a vertical glaze, a top accent strip, a sheen veil, inner edge lines
' and a bottom separator, then either the logo or the title. An acrylic intensity profile,
' resolved from the contract's surface family, scales the alphas, heights and mix amounts of most
' layers. The bar rect is snapped through SurfaceRing metrics so that lines land on the snap step.
' Colours come from the theme's TopBar section. One stroke paint is shared by the line-drawing
' layers, and Dispose releases the paint and the shadow and logo painters but not the primitives
' painter passed in.
Imports SkiaSharp
Imports JalriRex.Branding
Imports JalriRex.TopBar.Theming
Imports JalriRex.Values
Imports JalriRex.General
Imports JalriRex.Rendering

Namespace JalriRex.Components
    Friend NotInheritable Class TopBarPainter
        Implements IDisposable

        ''' <summary>
        ''' Supplied by the caller and therefore not disposed in Dispose; it draws the main surface
        ''' bar effects.
        ''' </summary>
        Private ReadOnly _p As SurfacePrimitivesPainter
        Private ReadOnly _shadow As New SurfaceShadowPainter
        Private ReadOnly _logo As New DravolioFalconLogoPainter
        ''' <summary>
        ''' Shared by DrawArchitecturalInnerEdge and DrawBottomSeparator; each sets StrokeWidth and
        ''' Color right before drawing, so no setting carries over from one line to the next.
        ''' </summary>
        Private ReadOnly _strokePaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeCap = SKStrokeCap.Round}
        Private _disposed As Boolean

        Public Sub New(primitives As SurfacePrimitivesPainter)
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            _p = primitives
        End Sub

        ''' <summary>
        ''' Draws nothing, without any error, when the painter is disposed, when any argument is
        ''' null, when the item is disabled, when the bar is 1 px or smaller in either dimension, or
        ''' when the theme or its TopBar section is missing.
        ''' </summary>
        Public Sub Render(canvas As SKCanvas, ctx As Theming.ThemeContext,
                          contract As Architecture.DRAVOLIOResolvedComponentContract,
                          item As TopBarItem, dpi As Single,
                          Optional timeSeconds As Single = 0.0F)

            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing OrElse item Is Nothing Then Exit Sub
            ' This runs before the enabled and size checks, so it also runs for frames that then
            ' draw nothing.
            Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of TopBarComponent)(
                "TopBarPainter",
                contract,
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text).RequireAnyLayer(
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text)

            If Not item.Enabled Then Exit Sub
            If item.BarRectPx.Width <= 1.0F OrElse item.BarRectPx.Height <= 1.0F Then Exit Sub

            ' The normalised dpi is multiplied into the DIP-named sizes in the helpers below.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim theme As Theming.IAppTheme = ctx.Theme
            If theme Is Nothing Then Exit Sub

            Dim tbTheme As ITopBarTheme = theme.TopBar
            If tbTheme Is Nothing Then Exit Sub
            ' This profile drives the alpha and size formulas below; for example, TopBandEmphasis
            ' 0.5 raises the top lift's mix toward white from 0.028 to 0.047.
            Dim acrylicIntensity As Values.SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile =
                Values.SurfaceIntensityProfiles.ResolveAcrylic(contract.SurfaceFamily)

            Dim ringM As SurfaceRing.Metrics = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            ' Snapping can shrink the rect, so the size check is repeated on the snapped result.
            Dim barRect As SKRect = SurfaceRing.SnapBaseRect(item.BarRectPx, ringM)
            If barRect.Width <= 1.0F OrElse barRect.Height <= 1.0F Then Exit Sub

            Dim softPx As Single = 0.0F
            Dim shadowSpec As SurfaceShadowPainter.LayeredShadowSpec =
                Architecture.DRAVOLIOShadowResolver.ResolveLayered(contract)
            ' Drawn first, so every later layer paints over the shadow.
            _shadow.DrawLayeredShadow(canvas, barRect, softPx, dpi, tbTheme.ShadowBase, shadowSpec)

            Dim fx As New SurfacePrimitivesPainter.SurfaceBarFxSpec()
            ' The mix amounts grow with the profile: TopBandEmphasis, SheenStrength and
            ' BottomAnchorStrength each push their band further toward white, toward the inner
            ' highlight or toward a darker shade.
            fx.TopLift = ColorMath.Mix(tbTheme.BarTopLift, SKColors.White, 0.028F + (acrylicIntensity.TopBandEmphasis * 0.038F))
            fx.Sheen = ColorMath.Mix(tbTheme.BarSheen, tbTheme.InnerHighlightBase, 0.06F + (acrylicIntensity.SheenStrength * 0.06F))
            fx.Base = tbTheme.BarBase
            ' The bottom shade is mixed toward a copy of itself that is 12% closer to black; for
            ' example, BottomAnchorStrength 0.5 gives a mix of 0.13.
            fx.BottomShade = ColorMath.Mix(tbTheme.BarBottomShade, ColorMath.TowardBlack(tbTheme.BarBottomShade, 0.12F), 0.06F + (acrylicIntensity.BottomAnchorStrength * 0.14F))
            fx.InnerHighlightBase = tbTheme.InnerHighlightBase
            fx.InnerShadowBase = tbTheme.InnerShadowBase
            fx.ShadowBase = tbTheme.ShadowBase
            fx.BulgeAlpha = ResolveBulgeAlpha(acrylicIntensity)
            fx.SpecularAlpha = ResolveSpecularAlpha(acrylicIntensity)
            fx.ShadowAlpha = ResolveShadowAlpha(acrylicIntensity)
            fx.SpecularBandHDip = ResolveSpecularBandDip(acrylicIntensity)
            fx.SpecularTopPadDip = ResolveSpecularTopPadDip(acrylicIntensity)
            fx.ShadowDyDip = 2.6F
            fx.ShadowSigmaDip = 4.4F
            fx.ShadowCasterHDip = 1.7F
            ' From here on the order matters: each helper paints over the one before it, so moving
            ' a call changes which effect shows on top.
            _p.DrawSurfaceBarFx(canvas, barRect, dpi, contract, fx, 0.0F)

            DrawVerticalGlaze(canvas, barRect, tbTheme)
            DrawTopAccentStrip(canvas, barRect, ringM, dpi, tbTheme, acrylicIntensity)
            DrawSheenVeil(canvas, barRect, tbTheme, acrylicIntensity)
            DrawArchitecturalInnerEdge(canvas, barRect, ringM, dpi, tbTheme, acrylicIntensity)
            DrawBottomSeparator(canvas, barRect, ringM, dpi, tbTheme, acrylicIntensity)

            ' Logo and title exclude each other: when ShowLogo is set, the title is never drawn.
            If item.ShowLogo Then
                DrawCenteredLogo(canvas, item, ringM)
                Exit Sub
            End If

            DrawTitle(canvas, ctx, item, ringM, dpi, tbTheme, acrylicIntensity)
        End Sub

        ''' <summary>
        ''' Draws only when the item's logo rect is wider and taller than 1 px both before and after
        ''' snapping.
        ''' </summary>
        Private Sub DrawCenteredLogo(canvas As SKCanvas, item As TopBarItem, ringM As SurfaceRing.Metrics)

            If canvas Is Nothing OrElse item Is Nothing Then Exit Sub

            Dim logoRect As SKRect = item.LogoRectPx
            If logoRect.Width <= 1.0F OrElse logoRect.Height <= 1.0F Then Exit Sub

            Dim snapped As SKRect = SurfaceRing.SnapBaseRect(logoRect, ringM)
            If snapped.Width <= 1.0F OrElse snapped.Height <= 1.0F Then Exit Sub

            _logo.Draw(canvas, snapped)

        End Sub

        ''' <summary>
        ''' Fills the whole bar with a three-stop gradient: a slightly whitened top lift at the top,
        ''' the base colour at mid-height and a shadow-tinted bottom. The alpha of these colours
        ''' decides how much of the surface effects shows through.
        ''' </summary>
        Private Sub DrawVerticalGlaze(canvas As SKCanvas,
                                      barRect As SKRect,
                                      tbTheme As ITopBarTheme)

            If canvas Is Nothing Then Exit Sub
            If barRect.Width <= 1.0F OrElse barRect.Height <= 1.0F Then Exit Sub

            Using gradPaint As New SKPaint()
                gradPaint.IsAntialias = True
                gradPaint.IsDither = True

                Dim cTop As SKColor = ColorMath.Mix(tbTheme.BarTopLift, SKColors.White, 0.06F)
                Dim cMid As SKColor = tbTheme.BarBase
                Dim cBottom As SKColor = ColorMath.Mix(tbTheme.BarBottomShade, tbTheme.ShadowBase, 0.08F)

                ' Both gradient points use x = 0 and run from the bar's top to its bottom, so the
                ' colour changes only vertically; Clamp holds the end colours past the bar edges.
                Using gradShader As SKShader =
                SKShader.CreateLinearGradient(
                    New SKPoint(0.0F, barRect.Top),
                    New SKPoint(0.0F, barRect.Bottom),
                    New SKColor() {cTop, cMid, cBottom},
                    New Single() {0.0F, 0.5F, 1.0F},
                    SKShaderTileMode.Clamp
                )

                gradPaint.Shader = gradShader
                canvas.DrawRect(barRect, gradPaint)
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Solid strip starting at the bar top and at least 1 px tall, with height (1.1 + 0.9 ×
        ''' TopBandEmphasis) × dpi; for example, emphasis 0.5 at dpi 1.5 gives 2.325 px before the
        ''' bottom edge is snapped.
        ''' </summary>
        Private Sub DrawTopAccentStrip(canvas As SKCanvas,
                                       barRect As SKRect,
                                       ringM As SurfaceRing.Metrics,
                                       dpi As Single,
                                       tbTheme As ITopBarTheme,
                                       intensity As Values.SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile)

            If canvas Is Nothing Then Exit Sub
            If barRect.Width <= 1.0F OrElse barRect.Height <= 1.0F Then Exit Sub

            Dim accentHeightPx As Single = Math.Max(1.0F, (1.1F + (intensity.TopBandEmphasis * 0.9F)) * dpi)
            Dim yTop As Single = barRect.Top
            Dim yBottom As Single = PixelSnap.Snap(barRect.Top + accentHeightPx, ringM.SnapStepPx)
            ' The alpha is fixed at 150 whatever the profile; only the strip's height follows the
            ' intensity.
            Dim accentColor As SKColor = ColorMath.Mix(tbTheme.BarSheen, SKColors.White, 0.22F).WithAlpha(150)

            Using accentPaint As New SKPaint()
                accentPaint.IsAntialias = True
                accentPaint.Color = accentColor
                canvas.DrawRect(New SKRect(barRect.Left, yTop, barRect.Right, yBottom), accentPaint)
            End Using

        End Sub

        ''' <summary>
        ''' Fades from the sheen colour at alpha 102 to transparent over the upper part of the bar.
        ''' The height is Height × (0.34 + 0.06 × SheenStrength) and never less than 6 px; for
        ''' example, a 40 px bar with strength 0.5 gets a 14.8 px veil.
        ''' </summary>
        Private Sub DrawSheenVeil(canvas As SKCanvas,
                                  barRect As SKRect,
                                  tbTheme As ITopBarTheme,
                                  intensity As Values.SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile)

            If canvas Is Nothing Then Exit Sub
            If barRect.Width <= 1.0F OrElse barRect.Height <= 1.0F Then Exit Sub

            Dim veilHeightPx As Single = Math.Max(6.0F, barRect.Height * (0.34F + (intensity.SheenStrength * 0.06F)))
            Dim topColor As SKColor = ColorMath.Mix(tbTheme.BarSheen, SKColors.White, 0.08F).WithAlpha(102)
            Dim bottomColor As SKColor = SKColors.Transparent

            Using veilPaint As New SKPaint()
                veilPaint.IsAntialias = True
                veilPaint.IsDither = True
                Using veilShader As SKShader =
                    SKShader.CreateLinearGradient(
                        New SKPoint(0.0F, barRect.Top),
                        New SKPoint(0.0F, barRect.Top + veilHeightPx),
                        New SKColor() {topColor, bottomColor},
                        New Single() {0.0F, 1.0F},
                        SKShaderTileMode.Clamp
                    )
                veilPaint.Shader = veilShader
                canvas.DrawRect(New SKRect(barRect.Left, barRect.Top, barRect.Right, barRect.Top + veilHeightPx), veilPaint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws two hairlines inside the bar, a highlight just below the top and a shadow just
        ''' above the bottom; each is at least 1 px wide and snapped to the ring's step.
        ''' </summary>
        Private Sub DrawArchitecturalInnerEdge(canvas As SKCanvas,
                                               barRect As SKRect,
                                               ringM As SurfaceRing.Metrics,
                                               dpi As Single,
                                               tbTheme As ITopBarTheme,
                                               intensity As Values.SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile)

            If canvas Is Nothing Then Exit Sub
            If barRect.Width <= 1.0F OrElse barRect.Height <= 1.0F Then Exit Sub

            ' Top inner edge stays close to the physical top edge to avoid a card-like silhouette.
            Dim topInsetPx As Single = ResolveInnerEdgeInsetDip(intensity) * dpi
            Dim yTop As Single = PixelSnap.Snap(barRect.Top + topInsetPx, ringM.SnapStepPx)
            ' For example, TopBandEmphasis 0.5 and SheenStrength 0.5 give 14 + 4 + 3 = 21; the
            ' clamp keeps CByte from overflowing when profile values are extreme.
            Dim topAlpha As Integer = CInt(14.0F + (intensity.TopBandEmphasis * 8.0F) + (intensity.SheenStrength * 6.0F))
            topAlpha = Math.Max(0, Math.Min(255, topAlpha))
            If topAlpha > 0 Then
                _strokePaint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                _strokePaint.Color = ColorMath.Mix(tbTheme.InnerHighlightBase, SKColors.White, 0.12F).WithAlpha(CByte(topAlpha))
                canvas.DrawLine(barRect.Left, yTop, barRect.Right, yTop, _strokePaint)
            End If

            ' Bottom inner shadow terminates the form and preserves weight without drawing a footer once more.
            Dim bottomInsetPx As Single = Math.Max(1.2F * dpi, 1.0F)
            Dim yBottom As Single = PixelSnap.Snap(barRect.Bottom - bottomInsetPx, ringM.SnapStepPx)
            ' For example, BottomAnchorStrength 0.5 gives 13 + 4 = 17.
            Dim bottomAlpha As Integer = CInt(13.0F + (intensity.BottomAnchorStrength * 8.0F))
            bottomAlpha = Math.Max(0, Math.Min(255, bottomAlpha))
            If bottomAlpha > 0 Then
                _strokePaint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                _strokePaint.Color = ColorMath.Mix(tbTheme.InnerShadowBase, tbTheme.ShadowBase, 0.18F).WithAlpha(CByte(bottomAlpha))
                canvas.DrawLine(barRect.Left, yBottom, barRect.Right, yBottom, _strokePaint)
            End If

        End Sub

        ''' <summary>
        ''' Draws a hairline along the bar's very bottom edge; it is drawn after the inner shadow
        ''' line, so it sits on top of it.
        ''' </summary>
        Private Sub DrawBottomSeparator(canvas As SKCanvas,
                                        barRect As SKRect,
                                        ringM As SurfaceRing.Metrics,
                                        dpi As Single,
                                        tbTheme As ITopBarTheme,
                                        intensity As Values.SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile)

            If canvas Is Nothing Then Exit Sub

            If barRect.Width <= 1.0F OrElse barRect.Height <= 1.0F Then Exit Sub

            Dim separatorAlpha As Integer = 44
            ' The base alpha of 44 is scaled by the profile; for example, InnerBorderStrength 0.5
            ' and BottomAnchorStrength 0.5 give 44 × 1.05 = 46.2, which rounds to 46.
            separatorAlpha = CInt(separatorAlpha * (0.9F + (intensity.InnerBorderStrength * 0.22F) + (intensity.BottomAnchorStrength * 0.08F)))
            separatorAlpha = Math.Max(0, Math.Min(255, separatorAlpha))
            If separatorAlpha = 0 Then Exit Sub

            Dim strokePx As Single = Math.Max(1.0F, 1.0F * dpi)
            ' At dpi 1 with InnerBorderStrength 0.5, the stroke is 1.02 px wide.
            strokePx *= (0.98F + (intensity.InnerBorderStrength * 0.08F))
            ' Centring the stroke half its width above Bottom keeps the whole line inside the bar
            ' before snapping.
            Dim separatorY As Single = barRect.Bottom - (strokePx / 2.0F)
            separatorY = PixelSnap.Snap(separatorY, ringM.SnapStepPx)

            _strokePaint.StrokeWidth = strokePx
            _strokePaint.Color = ColorMath.Mix(tbTheme.BottomSeparator, tbTheme.ShadowBase, 0.05F).WithAlpha(CByte(separatorAlpha))
            ' Always 0, so the line spans the full width of the bar.
            Dim inset As Single = Math.Max(0.0F, 0.0F * dpi)
            canvas.DrawLine(barRect.Left + inset, separatorY, barRect.Right - inset, separatorY, _strokePaint)

        End Sub

        ''' <summary>
        ''' Draws the trimmed title on one line, left-aligned, with a soft shadow and an ink that
        ''' blends from top to bottom. A null, empty or whitespace-only title, or a snapped rect of
        ''' 2 px or less in either dimension, draws nothing.
        ''' </summary>
        Private Sub DrawTitle(canvas As SKCanvas, ctx As Theming.ThemeContext, item As TopBarItem, ringM As SurfaceRing.Metrics, dpi As Single, tbTheme As ITopBarTheme, intensity As Values.SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile)
            Dim titleRect As SKRect = item.TitleRectPx
            If titleRect.Width <= 1.0F OrElse titleRect.Height <= 1.0F Then Exit Sub

            Dim title As String = If(item.Title, String.Empty)
            title = title.Trim()
            If title.Length = 0 Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)
            Dim snapped As SKRect = SurfaceRing.SnapBaseRect(titleRect, ringM)
            If snapped.Width <= 2.0F OrElse snapped.Height <= 2.0F Then Exit Sub

            Dim textAlpha As Integer = 252
            ' The product can exceed 255, so the clamp below caps it; for example, emphasis 1
            ' gives 257.04, and at emphasis 0.5 CInt rounds 254.52 up to 255.
            textAlpha = CInt(textAlpha * (1.0F + (intensity.TopBandEmphasis * 0.02F)))
            textAlpha = Math.Max(0, Math.Min(255, textAlpha))
            Dim color As SKColor = ColorMath.Mix(tbTheme.TitleText, tbTheme.InnerHighlightBase, 0.03F).WithAlpha(CByte(textAlpha))
            Dim shadowAlpha As Integer = 22
            ' The base shadow alpha of 22 is scaled by the profile; for example, both strengths at
            ' 0.5 give 22 × 0.9 = 19.8, which rounds to 20.
            shadowAlpha = CInt(shadowAlpha * (0.8F + (intensity.TopBandEmphasis * 0.16F) + (intensity.BottomAnchorStrength * 0.04F)))
            shadowAlpha = Math.Max(0, Math.Min(255, shadowAlpha))
            ' inkTop leans toward the inner highlight and inkBottom toward the shadow base, each
            ' by about half; for example, inkTop's mix is 0.55 at TopBandEmphasis 0.5.
            Dim inkTop As SKColor = ColorMath.Mix(tbTheme.TitleText, tbTheme.InnerHighlightBase, 0.52F + (intensity.TopBandEmphasis * 0.06F))
            Dim inkBottom As SKColor = ColorMath.Mix(tbTheme.TitleText, tbTheme.ShadowBase, 0.54F + (intensity.BottomAnchorStrength * 0.06F))
            Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                title,
                snapped,
                dpi,
                Values.Typography.TextStyle.BodyStrong,
                color,
                Values.TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(shadowAlpha),
                0.55F,
                inkTop,
                inkBottom
                )

        End Sub

        ''' <summary>
        ''' Each Resolve helper maps one profile field linearly onto an alpha or a DIP size, and the
        ''' Byte versions clamp to 0..255 first; for example, BodyGlowStrength 1 gives 84 and 0
        ''' gives 54.
        ''' </summary>
        Private Shared Function ResolveBulgeAlpha(intensity As Values.SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile) As Byte
            Dim value As Integer = CInt(54.0F + (intensity.BodyGlowStrength * 30.0F))
            Return CByte(Math.Max(0, Math.Min(255, value)))
        End Function

        Private Shared Function ResolveSpecularAlpha(intensity As Values.SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile) As Byte
            Dim value As Integer = CInt(44.0F + (intensity.SheenStrength * 34.0F))
            Return CByte(Math.Max(0, Math.Min(255, value)))
        End Function

        Private Shared Function ResolveShadowAlpha(intensity As Values.SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile) As Byte
            Dim value As Integer = CInt(24.0F + (intensity.BottomAnchorStrength * 14.0F))
            Return CByte(Math.Max(0, Math.Min(255, value)))
        End Function

        ''' <summary>
        ''' For example, SheenHeightMul 1 gives a specular band of 15 DIP.
        ''' </summary>
        Private Shared Function ResolveSpecularBandDip(intensity As Values.SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile) As Single
            Return 12.2F + (intensity.SheenHeightMul * 2.8F)
        End Function

        ''' <summary>
        ''' Has the same shape as ResolveInnerEdgeInsetDip but uses 0.65 instead of 0.55; for
        ''' example, emphasis 1 gives 1.65 DIP here and 1.55 DIP there.
        ''' </summary>
        Private Shared Function ResolveSpecularTopPadDip(intensity As Values.SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile) As Single
            Return 1.0F + (intensity.TopBandEmphasis * 0.65F)
        End Function

        Private Shared Function ResolveInnerEdgeInsetDip(intensity As Values.SurfaceIntensityProfiles.AcrylicSurfaceIntensityProfile) As Single
            Return 1.0F + (intensity.TopBandEmphasis * 0.55F)
        End Function

        ''' <summary>
        ''' Sets the flag first, so Render does nothing even if one of the disposals throws; each
        ''' member is disposed in its own Try so that one failure does not skip the rest.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub

            _disposed = True

            Try
                _strokePaint.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarPainter.vb", 445)
            End Try
            Try
                _shadow.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarPainter.vb", 450)
            End Try
            Try
                _logo.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\TopBar\TopBarPainter.vb", 455)
            End Try

        End Sub

    End Class

End Namespace
