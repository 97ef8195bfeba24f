' Builds the segmented control recipe: a track, a selection indicator, and normal and selected
' text colors. The foundation's brand, neutral, text and surface sub-themes are all checked first.
' Every color is then a blend of foundation tones.
Option Strict On

Imports SkiaSharp
Imports ZenleNor.Values

Namespace ZenleNor.Theming
Friend NotInheritable Class RenleVelSegmentedControlThemeRecipeFactory
    Friend Shared Function Create(ByVal foundation As IJalriRexFoundation) As SegmentedControlThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim brand As IMASBrandTheme = foundation.Brand
        Dim neutrals As IMASNeutralTheme = foundation.Neutrals
        Dim texts As IMASTextColorTheme = foundation.TextColors
        Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

        If brand Is Nothing Then
            Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        End If
        If neutrals Is Nothing Then
            Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        End If
        If texts Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If
        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        Dim trackTop As SKColor = ColorMath.Mix(surface.SurfaceTop, brand.BrandHighlight, 0.18F)
        Dim trackBottom As SKColor = ColorMath.Mix(surface.SurfaceBot, brand.BrandPrimarySoft, 0.12F)
        ' The track border keeps only alpha 35, about 14% of 255, so it is mostly transparent.
        Dim trackBorder As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderOuter, neutrals.BorderDefault, 0.12F), 35)
        Dim trackGloss As SKColor = ColorMath.Mix(surface.MaterialWash, brand.BrandHighlight, 0.22F)

        ' The arguments have the same shape as the menu item surface and selector chip
        ' constructors: four colors, an integer, a color, an integer and three Single factors. The
        ' constructor defines what the numbers mean.
        Dim trackTheme As DRAVOLIOSegmentedControlTrackTheme = New DRAVOLIOSegmentedControlTrackTheme(
            trackTop,
            trackBottom,
            trackBorder,
            trackGloss,
            22,
            ColorMath.Mix(SKColors.White, brand.BrandHighlight, 0.12F),
            18,
            0.34F,
            0.07F,
            0.84F)

        ' The indicator runs from BrandPrimary blended with the highlight to BrandPrimaryStrong
        ' with a little SurfaceMid mixed in.
        Dim indicatorTop As SKColor = ColorMath.Mix(brand.BrandPrimary, brand.BrandHighlight, 0.22F)
        Dim indicatorBottom As SKColor = ColorMath.Mix(brand.BrandPrimaryStrong, surface.SurfaceMid, 0.08F)

        Dim indicatorTheme As DRAVOLIOSegmentedControlIndicatorTheme = New DRAVOLIOSegmentedControlIndicatorTheme(
            indicatorTop,
            indicatorBottom)

        ' Normal text gets alpha 196, about 77%. Selected text is the foundation's text color for
        ' strong brand primary backgrounds, which matches the indicator's bottom tone.
        Dim textNormal As SKColor = ColorMath.WithAlpha(ColorMath.Mix(texts.PrimaryText, brand.BrandPrimary, 0.08F), 196)
        Dim textSelected As SKColor = texts.OnBrandPrimaryStrongText

        Dim textTheme As DRAVOLIOSegmentedControlTextTheme = New DRAVOLIOSegmentedControlTextTheme(
            textNormal,
            textSelected)

        Return New SegmentedControlThemeRecipe(
            trackTheme,
            indicatorTheme,
            textTheme)
    End Function

End Class
End Namespace
