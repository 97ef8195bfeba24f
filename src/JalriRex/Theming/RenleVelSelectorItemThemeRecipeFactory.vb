' Builds the selector item recipe in four parts: title, core, chip and badge. Each part is mixed
' from the foundation's brand, neutral, surface and text roles after all four have been checked.
' BrandHighlight appears in the title, core and chip, which ties the item's accents together.
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelSelectorItemThemeRecipeFactory

    Public Shared Function Create(foundation As IThemeFoundation) As SelectorItemThemeRecipe
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim brand As IBrandTheme = foundation.Brand
        Dim neutrals As INeutralTheme = foundation.Neutrals
        Dim textColors As ITextColorTheme = foundation.TextColors
        Dim surface As IAcrylicSurfaceTheme = foundation.Surface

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

        ' The title text leans strongly toward BrandPrimary with a 0.34 mix; the second title
        ' colour is translucent at alpha 78.
        Dim titleTheme As New SelectorItemTitleTheme(
            ColorMath.Mix(textColors.PrimaryText, brand.BrandPrimary, 0.34F),
            ColorMath.WithAlpha(ColorMath.Mix(brand.BrandHighlight, neutrals.BorderDefault, 0.34F), 78))

        ' The core takes seven colours in order: two translucent tones (alphas 64 and 76), plain
        ' primary text, then four brand-heavy mixes with weights up to 0.58.
        Dim coreTheme As New SelectorItemCoreTheme(
            ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderSubtle, brand.BrandHighlight, 0.22F), 64),
            ColorMath.WithAlpha(ColorMath.Mix(surface.ShadowBase, brand.BrandPrimaryStrong, 0.14F), 76),
            textColors.PrimaryText,
            ColorMath.Mix(textColors.SecondaryText, brand.BrandPrimary, 0.58F),
            ColorMath.Mix(brand.BrandHighlight, SKColors.White, 0.34F),
            ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimarySoft, 0.52F),
            ColorMath.Mix(brand.BrandPrimaryStrong, brand.BrandHighlight, 0.34F))

        ' Chip arguments follow the same positional shape as the segmented control track. That
        ' shape is colour, colour, a translucent colour at alpha 126, colour, 24, colour, 22 and
        ' three single-precision factors.
        Dim chipTheme As New SelectorItemChipTheme(
            ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.3F),
            ColorMath.Mix(surface.SurfaceMid, brand.BrandPrimarySoft, 0.18F),
            ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderDefault, brand.BrandHighlight, 0.26F), 126),
            ColorMath.Mix(surface.MaterialWash, brand.BrandHighlight, 0.18F),
            24,
            ColorMath.Mix(SKColors.White, brand.BrandSilverSoft, 0.16F),
            22,
            0.31F,
            0.072F,
            0.84F)

        ' The badge pairs a SurfaceBot background tinted with soft brand primary and primary text
        ' tinted with BrandPrimaryStrong.
        Dim badgeTheme As New SelectorItemBadgeTheme(
            ColorMath.Mix(surface.SurfaceBot, brand.BrandPrimarySoft, 0.16F),
            ColorMath.Mix(textColors.PrimaryText, brand.BrandPrimaryStrong, 0.12F))

        Return New SelectorItemThemeRecipe(titleTheme, coreTheme, chipTheme, badgeTheme)
    End Function

End Class
End Namespace
