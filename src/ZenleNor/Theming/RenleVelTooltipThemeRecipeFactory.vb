Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace ZenleNor.Theming

    ''' <summary>
    ''' Builds the eleven tooltip bubble surface colours and the tooltip text colour.
    ''' </summary>
    Friend NotInheritable Class RenleVelTooltipThemeRecipeFactory

        ''' <summary>
        ''' The private constructor blocks instances; the class is only a holder for the shared
        ''' Create function.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a fresh TooltipThemeRecipe on each call: it validates the foundation, derives
        ''' eleven surface colours in dependency order, takes the text colour as given, and caches
        ''' nothing, so each call recomputes from the foundation's current values.
        ''' </summary>
        Friend Shared Function Create(foundation As IJalriRexFoundation) As TooltipThemeRecipe
            ' A missing foundation raises ArgumentNullException before any part is read.
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            ' Each foundation part is read once into a local, so the Nothing checks below and
            ' every later use see the same object.
            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

            ' All four parts are checked before any colour work begins, so a foundation with a
            ' missing part fails with InvalidOperationException naming that part and no partial
            ' recipe is built.
            If brand Is Nothing Then
                Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            End If

            If neutrals Is Nothing Then
                Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            End If

            If textColors Is Nothing Then
                Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            End If

            If surface Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If

            ' Top, base and bottom each mix a surface band with a neutral, pull the result toward
            ' a brand silver in LCh, then constrain it. Their first limit pairs run 0.92–0.98,
            ' 0.88–0.95 and 0.82–0.90.
            Dim bubbleTop As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ZenleNor.Values.ColorMath.TowardPerceptualLch(
                    ZenleNor.Values.ColorMath.Mix(surface.SurfaceTop, neutrals.Surface0, 0.22F),
                    brand.BrandSilverSoft,
                    0.08F
                ),
                0.92F,
                0.98F,
                0.006F,
                0.022F
            )

            ' Base follows the same recipe as top with its own surface band and neutral, a smaller
            ' mix weight (0.16 against 0.22), and a second limit pair of 0.008–0.024 instead of
            ' 0.006–0.022.
            Dim bubbleBase As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ZenleNor.Values.ColorMath.TowardPerceptualLch(
                    ZenleNor.Values.ColorMath.Mix(surface.SurfaceMid, neutrals.MetallicSoft, 0.16F),
                    brand.BrandSilverSoft,
                    0.08F
                ),
                0.88F,
                0.95F,
                0.008F,
                0.024F
            )

            ' Bottom pulls toward BrandSilver rather than BrandSilverSoft, and by 0.06 instead of
            ' 0.08, with the lowest mix weight of the three bands at 0.12.
            Dim bubbleBottom As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ZenleNor.Values.ColorMath.TowardPerceptualLch(
                    ZenleNor.Values.ColorMath.Mix(surface.SurfaceBot, neutrals.Surface2, 0.12F),
                    brand.BrandSilver,
                    0.06F
                ),
                0.82F,
                0.9F,
                0.008F,
                0.024F
            )

            ' Gloss skips the neutral mix: it starts from MaterialWash, pulls 0.1 toward
            ' BrandSilverSoft, is constrained, and only then gets its alpha of 14, so the alpha
            ' step runs outside the perceptual constraint.
            Dim bubbleGloss As SKColor = ZenleNor.Values.ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ZenleNor.Values.ColorMath.TowardPerceptualLch(
                        surface.MaterialWash,
                        brand.BrandSilverSoft,
                        0.1F
                    ),
                    0.9F,
                    0.965F,
                    0.004F,
                    0.018F
                ),
                14.0F
            )

            ' The stroke gets no LCh pull toward a brand colour; it mixes two border colours, is
            ' constrained within 0.68–0.80, the lowest first limit pair in this function, and then
            ' takes alpha 34.
            Dim bubbleStroke As SKColor = ZenleNor.Values.ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ZenleNor.Values.ColorMath.Mix(surface.BorderOuter, neutrals.BorderDefault, 0.18F),
                    0.68F,
                    0.8F,
                    0.01F,
                    0.028F
                ),
                34.0F
            )

            ' Built from bubbleTop, so it must stay after it. The caustic colour below depends on
            ' bubbleTop in the same way.
            Dim bubbleInner As SKColor = ZenleNor.Values.ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ZenleNor.Values.ColorMath.Mix(surface.BorderInner, bubbleTop, 0.14F),
                    0.84F,
                    0.94F,
                    0.004F,
                    0.018F
                ),
                12.0F
            )

            ' Highlight depends only on BorderInner and white, not on any other bubble colour, so
            ' it can move freely within the function.
            Dim bubbleHighlight As SKColor = ZenleNor.Values.ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ZenleNor.Values.ColorMath.Mix(surface.BorderInner, SKColors.White, 0.16F),
                    0.88F,
                    0.97F,
                    0.004F,
                    0.018F
                ),
                26.0F
            )

            ' Caustic gets the same alpha of 14 as the gloss but the highest first limit pair
            ' here, 0.94–0.99.
            Dim bubbleCaustic As SKColor = ZenleNor.Values.ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ZenleNor.Values.ColorMath.Mix(bubbleTop, SKColors.White, 0.12F),
                    0.94F,
                    0.99F,
                    0.004F,
                    0.018F
                ),
                14.0F
            )

            ' Built from bubbleBase. Depth is built from base and bottom, so all three bands must
            ' be computed before these.
            Dim bubbleInnerGlare As SKColor = ZenleNor.Values.ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ZenleNor.Values.ColorMath.Mix(bubbleBase, SKColors.White, 0.08F),
                    0.9F,
                    0.97F,
                    0.004F,
                    0.018F
                ),
                8.0F
            )

            ' Depth, like top, base and bottom, gets no WithAlpha; the other seven colours all
            ' have an alpha applied after constraining.
            Dim bubbleDepth As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ZenleNor.Values.ColorMath.Mix(bubbleBase, bubbleBottom, 0.18F),
                0.82F,
                0.93F,
                0.008F,
                0.024F
            )

            ' Takes bubbleStroke and bubbleInner as they stand, alpha included. It must therefore
            ' follow both, and retuning either of them also changes the arrow.
            Dim arrowStroke As SKColor = ZenleNor.Values.ColorMath.WithAlpha(
                ThemeColorStyling.ConstrainPerceptual(
                    ZenleNor.Values.ColorMath.Mix(bubbleStroke, bubbleInner, 0.4F),
                    0.7F,
                    0.88F,
                    0.006F,
                    0.02F
                ),
                60.0F
            )

            ' Eleven positional SKColor arguments; a swap compiles silently, so keep the
            ' constructor's order.
            Dim tooltipSurfaceTheme As New DRAVOLIOTooltipSurfaceTheme(
                bubbleTop,
                bubbleBase,
                bubbleBottom,
                bubbleGloss,
                bubbleStroke,
                bubbleInner,
                bubbleHighlight,
                bubbleCaustic,
                bubbleInnerGlare,
                bubbleDepth,
                arrowStroke
            )

            ' Only PrimaryText is used; tooltips have no separate disabled text colour here.
            Dim tooltipTextTheme As New DRAVOLIOTooltipTextTheme(
                textColors.PrimaryText
            )

            ' The recipe pairs the surface theme with the text theme; both are new objects built
            ' in this call.
            Return New TooltipThemeRecipe(
                tooltipSurfaceTheme,
                tooltipTextTheme
            )
        End Function

    End Class

End Namespace
