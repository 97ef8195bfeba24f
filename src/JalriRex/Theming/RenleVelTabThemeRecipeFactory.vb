' Builds the tab recipe. Strip and item backgrounds are surface mixes passed through
' ConstrainPerceptual with fixed parameters. Navigation and tab text reuse the foundation's
' primary and disabled text as given.
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelTabThemeRecipeFactory

    Private Sub New()
    End Sub

    Public Shared Function Create(foundation As IThemeFoundation) As TabThemeRecipe
        If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

        Dim brand As IBrandTheme = foundation.Brand
        Dim neutrals As INeutralTheme = foundation.Neutrals
        Dim textColors As ITextColorTheme = foundation.TextColors
        Dim surface As IAcrylicSurfaceTheme = foundation.Surface

        If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        If textColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

        ' Strip arguments are positional and must match TabStripTheme's constructor. They are two
        ' constrained backgrounds, a wash, 28, white, 18, three single-precision factors, and a
        ' border mix last.
        Dim stripTheme As New TabStripTheme(
            ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(surface.SurfaceTop, neutrals.Surface0, 0.16F), 0.9F, 0.98F, 0.004F, 0.02F),
            ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(surface.SurfaceMid, neutrals.Surface1, 0.14F), 0.84F, 0.94F, 0.006F, 0.024F),
            ColorMath.Mix(surface.MaterialWash, brand.BrandHighlight, 0.06F),
            28,
            SKColors.White,
            18,
            0.26F,
            0.032F,
            0.985F,
            ColorMath.Mix(surface.BorderOuter, surface.BorderInner, 0.32F))
        ' The item's top background uses the same ConstrainPerceptual figures as the strip's first
        ' background (0.9, 0.98, 0.004, 0.02). Its bottom uses 0.82 and 0.92 where the strip's
        ' second background uses 0.84 and 0.94.
        Dim itemTheme As New TabItemTheme(
            ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.12F), 0.9F, 0.98F, 0.004F, 0.02F),
            ThemeColorStyling.ConstrainPerceptual(ColorMath.Mix(surface.SurfaceBot, neutrals.Surface1, 0.1F), 0.82F, 0.92F, 0.006F, 0.024F),
            ColorMath.Mix(surface.BorderOuter, neutrals.BorderDefault, 0.22F),
            ColorMath.Mix(surface.MaterialWash, brand.BrandHighlight, 0.08F),
            24,
            SKColors.White,
            18,
            0.28F,
            0.03F,
            0.985F)
        ' Navigation and normal tab text share PrimaryText, so changing that role moves both
        ' together.
        Dim navTheme As New TabNavTheme(textColors.PrimaryText)
        Dim textTheme As New TabTextTheme(textColors.PrimaryText, textColors.DisabledText)

        Return New TabThemeRecipe(stripTheme, itemTheme, navTheme, textTheme)
    End Function

End Class
End Namespace
