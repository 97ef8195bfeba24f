' Builds the selector item recipe and bundles four sub-themes: title, core, chip and badge. The
' foundation's brand, neutral, text and surface sub-themes are all checked before any color is
' computed. Every color is a blend of foundation tones, some with fixed alpha bytes. The chip also
' takes integers and factors in the same positional shape as the segmented track.
Option Strict On

Imports SkiaSharp
Imports ZenleNor.Values

Namespace ZenleNor.Theming
Friend NotInheritable Class RenleVelSelectorItemThemeRecipeFactory
    Friend Shared Function Create(ByVal foundation As IJalriRexFoundation) As SelectorItemThemeRecipe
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

        ' The title blends a large share of BrandPrimary (0.34) into the primary text. Its shadow
        ' gets alpha 78.
        Dim titleColor As SKColor = ColorMath.Mix(texts.PrimaryText, brand.BrandPrimary, 0.34F)
        Dim titleShadowColor As SKColor = ColorMath.WithAlpha(ColorMath.Mix(brand.BrandHighlight, neutrals.BorderDefault, 0.34F), 78)
        Dim itemTitleTheme As DRAVOLIOSelectorItemTitleTheme = New DRAVOLIOSelectorItemTitleTheme(titleColor, titleShadowColor)

        Dim coreDividerColor As SKColor = ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderSubtle, brand.BrandHighlight, 0.22F), 64)
        Dim coreGuideColor As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.ShadowBase, brand.BrandPrimaryStrong, 0.14F), 76)
        ' Hover subtitle text is the primary text unchanged. The pressed subtitle blends the
        ' secondary text with BrandPrimary at 0.58, the strongest blend factor in this method.
        Dim coreHoverSubtitleColor As SKColor = texts.PrimaryText
        Dim corePressedSubtitleColor As SKColor = ColorMath.Mix(texts.SecondaryText, brand.BrandPrimary, 0.58F)
        ' The leading tint is the highlight blended with white for the normal state and with
        ' BrandPrimarySoft for the pressed state.
        Dim coreLeadingTintColor As SKColor = ColorMath.Mix(brand.BrandHighlight, SKColors.White, 0.34F)
        Dim coreLeadingTintPressedColor As SKColor = ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimarySoft, 0.52F)
        Dim coreTrailingTintColor As SKColor = ColorMath.Mix(brand.BrandPrimaryStrong, brand.BrandHighlight, 0.34F)

        ' All seven arguments are SKColor, so swapping two of them compiles but silently swaps
        ' their roles.
        Dim itemCoreTheme As DRAVOLIOSelectorItemCoreTheme = New DRAVOLIOSelectorItemCoreTheme(
            coreDividerColor,
            coreGuideColor,
            coreHoverSubtitleColor,
            corePressedSubtitleColor,
            coreLeadingTintColor,
            coreLeadingTintPressedColor,
            coreTrailingTintColor)

        Dim chipTopColor As SKColor = ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.3F)
        Dim chipBottomColor As SKColor = ColorMath.Mix(surface.SurfaceMid, brand.BrandPrimarySoft, 0.18F)
        ' Only the chip border is translucent, with alpha 126 (about 49%); the chip fills keep the
        ' alpha their blends produce.
        Dim chipBorderColor As SKColor = ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderDefault, brand.BrandHighlight, 0.26F), 126)
        Dim chipHoverFillColor As SKColor = ColorMath.Mix(surface.MaterialWash, brand.BrandHighlight, 0.18F)
        Dim chipPressedFillColor As SKColor = ColorMath.Mix(SKColors.White, brand.BrandSilverSoft, 0.16F)

        ' The integers 24 and 22 and the three factors are passed as they stand, in the
        ' constructor's parameter order.
        Dim itemChipTheme As DRAVOLIOSelectorItemChipTheme = New DRAVOLIOSelectorItemChipTheme(
            chipTopColor,
            chipBottomColor,
            chipBorderColor,
            chipHoverFillColor,
            24,
            chipPressedFillColor,
            22,
            0.31F,
            0.072F,
            0.84F)

        ' Badge fill and text both blend in brand tones, so the badge follows the brand palette.
        Dim badgeFillColor As SKColor = ColorMath.Mix(surface.SurfaceBot, brand.BrandPrimarySoft, 0.16F)
        Dim badgeTextColor As SKColor = ColorMath.Mix(texts.PrimaryText, brand.BrandPrimaryStrong, 0.12F)
        Dim badgeTheme As DRAVOLIOSelectorItemBadgeTheme = New DRAVOLIOSelectorItemBadgeTheme(badgeFillColor, badgeTextColor)

        Return New SelectorItemThemeRecipe(itemTitleTheme, itemCoreTheme, itemChipTheme, badgeTheme)
    End Function

End Class
End Namespace
