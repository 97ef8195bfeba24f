' Computes the fourteen colors of the frame surface theme from the foundation's brand, neutral and
' surface palettes. Each derived color is built with Mix, TowardPerceptualLch or both, then
' clamped by ConstrainPerceptual with two fixed ranges. Strip, edge, border, accent and glow
' colors then get a fixed alpha. Only ShadowBase passes through untouched.
Imports SkiaSharp

Imports ZenleNor.Values

Namespace ZenleNor.Theming

    Friend NotInheritable Class RenleVelFrameSurfaceThemeFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Throws ArgumentNullException for a null foundation. It throws InvalidOperationException
        ''' for a missing Brand, Neutrals or Surface, checked in that order.
        ''' </summary>
        Friend Shared Function Create(ByVal foundation As IJalriRexFoundation) As DRAVOLIOFrameSurfaceTheme
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

            If brand Is Nothing Then
                Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            End If
            If neutrals Is Nothing Then
                Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            End If
            If surface Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If

            ' The first ConstrainPerceptual range drops from 0.9–0.965 for the top to 0.87–0.94
            ' for the middle and 0.83–0.91 for the bottom, with the lift at 0.92–0.975. Example:
            ' the top is Surface0 mixed with BrandSilverSoft at 0.34, then moved 0.18 toward
            ' MaterialWash.
            Dim surfaceTop As SKColor = ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(ColorMath.Mix(neutrals.Surface0, brand.BrandSilverSoft, 0.34F), surface.MaterialWash, 0.18F), 0.9F, 0.965F, 0.01F, 0.026F)
            Dim topLift As SKColor = ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.22F), surface.BackgroundColdTint, 0.12F), 0.92F, 0.975F, 0.01F, 0.024F)
            Dim surfaceMid As SKColor = ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceMid, neutrals.MetallicSoft, 0.18F), brand.BrandSilverSoft, 0.1F), 0.87F, 0.94F, 0.012F, 0.028F)
            Dim surfaceBottom As SKColor = ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceBot, brand.BrandSilver, 0.18F), brand.BrandPrimarySoft, 0.04F), 0.83F, 0.91F, 0.012F, 0.028F)
            ' The vertical highlight and shadow skip the initial Mix. They are shifted directly
            ' toward a brand color, clamped, and then given alphas 92 and 58.
            Dim verticalHighlight As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(surface.MaterialWash, brand.BrandSilverSoft, 0.16F), 0.9F, 0.96F, 0.01F, 0.024F), 92F)
            Dim verticalShadow As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(surface.BackgroundColdTint, brand.BrandPrimarySoft, 0.08F), 0.9F, 0.97F, 0.012F, 0.03F), 58F)
            ' The shell edge highlight is clamped to 0.7–0.82 after a 0.12 shift toward
            ' BrandSilver, with alpha 82. The edge shadow is shifted 0.06 toward SurfaceTop and
            ' gets alpha 52.
            Dim shellEdgeHighlight As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.BorderOuter, neutrals.MetallicEdge, 0.22F), brand.BrandSilver, 0.12F), 0.7F, 0.82F, 0.016F, 0.034F), 82F)
            Dim shellEdgeShadow As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.BorderInner, brand.BrandHighlight, 0.14F), surface.SurfaceTop, 0.06F), 0.86F, 0.94F, 0.012F, 0.024F), 52F)
            Dim outerBorder As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.08F), 0.7F, 0.8F, 0.012F, 0.026F), 96F)
            Dim innerHighlight As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.1F), 0.72F, 0.84F, 0.014F, 0.03F), 48F)
            Dim orbAccent As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimarySoft, 0.18F), 0.8F, 0.9F, 0.016F, 0.038F), 56F)
            ' bottomAnchor is blended from the clamped topLift computed above, not from a
            ' foundation color. This line must stay after topLift, and any change to topLift
            ' carries into the anchor.
            Dim bottomAnchor As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(topLift, brand.BrandSilverSoft, 0.22F), 0.94F, 0.985F, 0.008F, 0.022F), 74F)
            Dim duskGlow As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(neutrals.MetallicEdge, surface.ShadowBase, 0.18F), 0.54F, 0.72F, 0.014F, 0.03F), 28F)

            ' Colors are passed positionally in an order different from the one they are computed
            ' in. All arguments are SKColor, so a swapped argument compiles and only shows up when
            ' drawn.
            Return New DRAVOLIOFrameSurfaceTheme(
                surfaceTop,
                outerBorder,
                innerHighlight,
                topLift,
                surfaceMid,
                surfaceBottom,
                verticalHighlight,
                verticalShadow,
                shellEdgeHighlight,
                shellEdgeShadow,
                surface.ShadowBase,
                orbAccent,
                bottomAnchor,
                duskGlow
            )
        End Function

    End Class

End Namespace
