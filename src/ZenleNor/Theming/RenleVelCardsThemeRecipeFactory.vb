' Builds a card theme recipe holding a dark and a light palette, each derived from the
' foundation's brand and surface colours through chained Mix calls. Create validates the
' foundation and computes eleven colours per palette in locals. It then passes them, with three
' trailing numbers, to positional CardVisualPalette constructors and returns a new recipe on every
' call.
Imports SkiaSharp
Imports ZenleNor.Values

Namespace ZenleNor.Theming
    Friend NotInheritable Class RenleVelCardsThemeRecipeFactory
        ''' <summary>
        ''' Throws ArgumentNullException for a missing foundation and InvalidOperationException when
        ''' Brand, Neutrals or Surface is Nothing, checking in that order before any colour is
        ''' computed.
        ''' </summary>
        Friend Shared Function Create(ByVal foundation As IJalriRexFoundation) As CardsThemeRecipe
            If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

            If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

            ' Used for darkSurfaceTop alone; the other dark stops pass literal weights.
            Const DarkSoftWashStrength As Single = 0.09F

            ' Three intermediate washes feed later colours, and subtleWash is itself mixed from
            ' highlightWash, so these lines must stay ahead of the stops that use them.
            Dim darkWashAnchor As SKColor = Mix(brand.BrandSilverSoft, surface.BackgroundColdTint, 0.42F)
            Dim highlightWash As SKColor = Mix(brand.BrandHighlight, brand.BrandSilver, 0.58F)
            Dim subtleWash As SKColor = Mix(highlightWash, brand.BrandSilverSoft, 0.34F)

            Dim darkSurfaceTop As SKColor = Mix(surface.SurfaceTop, darkWashAnchor, DarkSoftWashStrength)
            Dim darkSurfaceMid As SKColor = Mix(surface.SurfaceMid, highlightWash, 0.22F)
            Dim darkSurfaceBot As SKColor = Mix(surface.SurfaceBot, subtleWash, 0.3F)
            Dim darkBorderOuter As SKColor = Mix(brand.BrandSilverSoft, brand.BrandHighlight, 0.22F)
            Dim darkShadowBase As SKColor = Mix(surface.ShadowBase, brand.BrandSilver, 0.08F)
            Dim darkMaterialWash As SKColor = Mix(surface.MaterialWash, darkWashAnchor, 0.16F)
            Dim darkBorderInner As SKColor = Mix(surface.BorderOuter, brand.BrandSilverSoft, 0.12F)
            ' These three take foundation colours unchanged, and darkOuterWash must be assigned
            ' before darkHighlightColor reads it.
            Dim darkSheenBase As SKColor = surface.BorderInner
            Dim darkGlowBase As SKColor = surface.ShadowBase
            Dim darkOuterWash As SKColor = surface.BackgroundColdTint
            ' Two-step blend: BrandHighlight is first mixed with BackgroundColdTint at 0.4, then
            ' BrandSilverSoft is mixed with that result at 0.3.
            Dim darkHighlightColor As SKColor = Mix(brand.BrandSilverSoft, Mix(brand.BrandHighlight, darkOuterWash, 0.4F), 0.3F)

            ' Eleven colours followed by three Single values in fixed positions; the dark palette
            ' passes 0.05, 0.13 and 0.18 where the light one passes 0, 0.015 and 0.025.
            Dim darkPalette As CardVisualPalette = New CardVisualPalette(
                darkSurfaceTop,
                darkSurfaceMid,
                darkSurfaceBot,
                darkBorderOuter,
                darkShadowBase,
                darkMaterialWash,
                darkBorderInner,
                darkSheenBase,
                darkGlowBase,
                darkOuterWash,
                darkHighlightColor,
                0.05F,
                0.13F,
                0.18F)
            ' Built independently of the dark palette and sharing only foundation inputs; as
            ' there, the glow base and outer wash are taken unchanged from the surface palette.
            Dim lightSurfaceTop As SKColor = Mix(brand.BrandSilverSoft, surface.BackgroundColdTint, 0.72F)
            Dim lightSurfaceMid As SKColor = Mix(brand.BrandSilver, surface.BackgroundColdTint, 0.56F)
            Dim lightSurfaceBot As SKColor = Mix(brand.BrandSilverSoft, surface.ShadowBase, 0.22F)
            Dim lightBorderOuter As SKColor = Mix(brand.BrandSilver, brand.BrandHighlight, 0.42F)
            Dim lightShadowBase As SKColor = Mix(surface.ShadowBase, brand.BrandSilver, 0.18F)
            Dim lightMaterialWash As SKColor = Mix(surface.MaterialWash, brand.BrandSilverSoft, 0.3F)
            Dim lightBorderInner As SKColor = Mix(surface.BorderOuter, brand.BrandSilverSoft, 0.14F)
            Dim lightSheenBase As SKColor = Mix(surface.BorderInner, brand.BrandSilverSoft, 0.18F)
            Dim lightGlowBase As SKColor = surface.ShadowBase
            Dim lightOuterWash As SKColor = surface.BackgroundColdTint
            Dim lightHighlightColor As SKColor = Mix(brand.BrandSilverSoft, lightOuterWash, 0.86F)

            Dim lightPalette As CardVisualPalette = New CardVisualPalette(
                lightSurfaceTop,
                lightSurfaceMid,
                lightSurfaceBot,
                lightBorderOuter,
                lightShadowBase,
                lightMaterialWash,
                lightBorderInner,
                lightSheenBase,
                lightGlowBase,
                lightOuterWash,
                lightHighlightColor,
                0F,
                0.015F,
                0.025F)

            ' Dark palette first, light second.
            Return New CardsThemeRecipe(darkPalette, lightPalette)
        End Function
    End Class
End Namespace
