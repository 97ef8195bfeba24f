' Derives two card palettes, a tinted one and a plain one, and returns them together as a
' CardsThemeRecipe. Both are made by mixing the foundation's surface colours with its silver and
' highlight brand colours. Brand, Neutrals and Surface must all be non-null, or
' InvalidOperationException names the first missing group.
Option Explicit On
Option Strict On

Imports JalriRex.Theming
Imports JalriRex.Values

Namespace JalriRex.Theming
    Friend NotInheritable Class RenleVelCardsThemeRecipeFactory
        Public Shared Function Create(foundation As IThemeFoundation) As CardsThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim brand = foundation.Brand
            Dim neutrals = foundation.Neutrals
            Dim surface = foundation.Surface

            If brand Is Nothing Then
                Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            End If

            If neutrals Is Nothing Then
                Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            End If

            If surface Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If

            ' SurfacePaperShift is the blend weight for the top colour of the tinted palette only;
            ' every other weight is written inline.
            Const SurfacePaperShift As Single = 0.09F

            ' tintBotColor is mixed from tintMidColor, so tintMidColor has to be computed before
            ' it.
            Dim tintTintColor As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandSilverSoft, surface.BackgroundColdTint, 0.42F)
            Dim tintMidColor As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandHighlight, brand.BrandSilver, 0.58F)
            Dim tintBotColor As SkiaSharp.SKColor = ColorMath.Mix(tintMidColor, brand.BrandSilverSoft, 0.34F)

            ' CardVisualPalette takes eleven colours and then three Single values by position. The
            ' tinted palette uses larger final values than the plain one (0.05, 0.13, 0.18 against
            ' 0.0, 0.015, 0.025).
            Dim tintVisuals As New CardVisualPalette(
                ColorMath.Mix(surface.SurfaceTop, tintTintColor, SurfacePaperShift),
                ColorMath.Mix(surface.SurfaceMid, tintMidColor, 0.22F),
                ColorMath.Mix(surface.SurfaceBot, tintBotColor, 0.3F),
                ColorMath.Mix(brand.BrandSilverSoft, brand.BrandHighlight, 0.22F),
                ColorMath.Mix(surface.ShadowBase, brand.BrandSilver, 0.08F),
                ColorMath.Mix(surface.MaterialWash, tintTintColor, 0.16F),
                ColorMath.Mix(surface.BorderOuter, brand.BrandSilverSoft, 0.12F),
                surface.BorderInner,
                surface.ShadowBase,
                surface.BackgroundColdTint,
                ColorMath.Mix(brand.BrandSilverSoft, ColorMath.Mix(brand.BrandHighlight, surface.BackgroundColdTint, 0.4F), 0.3F),
                0.05F,
                0.13F,
                0.18F)

            ' The plain palette builds its base colours from silver and BackgroundColdTint only,
            ' with no BrandHighlight. It blends them into the surface with larger weights (0.18,
            ' 0.46 and 0.58 against 0.09, 0.22 and 0.3 for the tinted top, middle and bottom).
            Dim normalBaseColor As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandSilverSoft, surface.BackgroundColdTint, 0.72F)
            Dim normalMidColor As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandSilver, surface.BackgroundColdTint, 0.56F)
            Dim normalBotColor As SkiaSharp.SKColor = ColorMath.Mix(brand.BrandSilverSoft, surface.ShadowBase, 0.22F)

            Dim normalVisuals As New CardVisualPalette(
                ColorMath.Mix(surface.SurfaceTop, normalBaseColor, 0.18F),
                ColorMath.Mix(surface.SurfaceMid, normalMidColor, 0.46F),
                ColorMath.Mix(surface.SurfaceBot, normalBotColor, 0.58F),
                ColorMath.Mix(brand.BrandSilverSoft, surface.BackgroundColdTint, 0.64F),
                ColorMath.Mix(surface.ShadowBase, brand.BrandSilver, 0.11F),
                ColorMath.Mix(surface.MaterialWash, brand.BrandSilverSoft, 0.3F),
                ColorMath.Mix(surface.BorderOuter, brand.BrandSilverSoft, 0.14F),
                ColorMath.Mix(surface.BorderInner, brand.BrandSilverSoft, 0.18F),
                surface.ShadowBase,
                surface.BackgroundColdTint,
                ColorMath.Mix(brand.BrandSilverSoft, surface.BackgroundColdTint, 0.86F),
                0.0F,
                0.015F,
                0.025F)

            ' The tinted palette comes first and the plain one second.
            Return New CardsThemeRecipe(tintVisuals, normalVisuals)
        End Function
    End Class
End Namespace
