' Builds the list theme recipe from a fourteen-color shell surface, a row surface and row text.
' The shell colors use the same formulas and constants as RenleVelFrameSurfaceThemeFactory.Create.
' For one foundation, a list shell and a frame surface therefore get identical colors, and editing
' one factory without the other makes them diverge.
Imports SkiaSharp

Imports ZenleNor.Values

Namespace ZenleNor.Theming

    Friend NotInheritable Class RenleVelListThemeRecipeFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Throws ArgumentNullException for a null foundation. It throws InvalidOperationException
        ''' for the first missing Brand, Neutrals, TextColors or Surface.
        ''' </summary>
        Friend Shared Function Create(ByVal foundation As IJalriRexFoundation) As ListThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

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

            ' Each shell color is a Mix, a TowardPerceptualLch shift, or both, clamped by
            ' ConstrainPerceptual. Example: the top is Surface0 mixed with BrandSilverSoft at
            ' 0.34, moved 0.18 toward MaterialWash, then held within 0.9–0.965 and 0.01–0.026.
            Dim surfaceTop As SKColor = ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(ColorMath.Mix(neutrals.Surface0, brand.BrandSilverSoft, 0.34F), surface.MaterialWash, 0.18F), 0.9F, 0.965F, 0.01F, 0.026F)
            Dim topLift As SKColor = ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.22F), surface.BackgroundColdTint, 0.12F), 0.92F, 0.975F, 0.01F, 0.024F)
            Dim surfaceMid As SKColor = ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceMid, neutrals.MetallicSoft, 0.18F), brand.BrandSilverSoft, 0.1F), 0.87F, 0.94F, 0.012F, 0.028F)
            Dim surfaceBottom As SKColor = ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.SurfaceBot, brand.BrandSilver, 0.18F), brand.BrandPrimarySoft, 0.04F), 0.83F, 0.91F, 0.012F, 0.028F)
            ' Strip, edge, border, accent and glow colors get fixed alphas after clamping. In
            ' declaration order these are 92, 58, 82, 52, 96, 48, 56, 74 and 28.
            Dim verticalHighlight As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(surface.MaterialWash, brand.BrandSilverSoft, 0.16F), 0.9F, 0.96F, 0.01F, 0.024F), 92F)
            Dim verticalShadow As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(surface.BackgroundColdTint, brand.BrandPrimarySoft, 0.08F), 0.9F, 0.97F, 0.012F, 0.03F), 58F)
            Dim shellEdgeHighlight As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.BorderOuter, neutrals.MetallicEdge, 0.22F), brand.BrandSilver, 0.12F), 0.7F, 0.82F, 0.016F, 0.034F), 82F)
            Dim shellEdgeShadow As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(ColorMath.Mix(surface.BorderInner, brand.BrandHighlight, 0.14F), surface.SurfaceTop, 0.06F), 0.86F, 0.94F, 0.012F, 0.024F), 52F)
            Dim outerBorder As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.08F), 0.7F, 0.8F, 0.012F, 0.026F), 96F)
            Dim innerHighlight As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.1F), 0.72F, 0.84F, 0.014F, 0.03F), 48F)
            Dim orbAccent As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimarySoft, 0.18F), 0.8F, 0.9F, 0.016F, 0.038F), 56F)
            ' bottomAnchor blends the clamped topLift computed above, so this line must stay after
            ' topLift.
            Dim bottomAnchor As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(topLift, brand.BrandSilverSoft, 0.22F), 0.94F, 0.985F, 0.008F, 0.022F), 74F)
            Dim duskGlow As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(neutrals.MetallicEdge, surface.ShadowBase, 0.18F), 0.54F, 0.72F, 0.014F, 0.03F), 28F)

            ' Arguments are positional and follow the same order as the frame theme, not the order
            ' of computation. ShadowBase is passed straight from the foundation.
            Dim surface_ As DRAVOLIOListSurfaceTheme = New DRAVOLIOListSurfaceTheme(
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
                duskGlow)

            ' Both row surface colors are fully transparent.
            Dim row_ As DRAVOLIOListRowSurfaceTheme = New DRAVOLIOListRowSurfaceTheme(SKColors.Transparent, SKColors.Transparent)
            ' Row text uses primary and disabled text from TextColors unchanged.
            Dim text As DRAVOLIOListRowTextTheme = New DRAVOLIOListRowTextTheme(textColors.PrimaryText, textColors.DisabledText)

            Return New ListThemeRecipe(surface_, row_, text)
        End Function

    End Class

End Namespace
