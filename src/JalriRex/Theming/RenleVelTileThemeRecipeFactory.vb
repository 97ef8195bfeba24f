' Builds the tile recipe from a foundation after checking it and its four parts. Surface colours
' are foundation mixes given explicit alphas, text colours pass through unchanged, and one icon
' colour is a brand-tinted mix.
Imports SkiaSharp
Imports JalriRex.Values

Namespace JalriRex.Theming
''' <summary>
''' RenleVel tile recipe.
''' Active icon mixes the secondary text colour with BrandSecondary.
''' </summary>
Friend NotInheritable Class RenleVelTileThemeRecipeFactory

    Private Sub New()
    End Sub

    Public Shared Function Create(foundation As IThemeFoundation) As TileThemeRecipe
        If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

        Dim brand As IBrandTheme = foundation.Brand
        Dim neutrals As INeutralTheme = foundation.Neutrals
        Dim textColors As ITextColorTheme = foundation.TextColors
        Dim surface As IAcrylicSurfaceTheme = foundation.Surface

        If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        If textColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

        ' Alphas here are set with SkiaSharp's SKColor.WithAlpha. The three fills stay nearly
        ' opaque (236, 248, 242), while the four edge and highlight colours sit between 24 and 40,
        ' roughly 9 to 16 percent opaque.
        Dim tileSurface As New TileSurfaceTheme(
            ColorMath.Mix(surface.SurfaceTop, neutrals.Surface0, 0.12F).WithAlpha(236),
            ColorMath.Mix(surface.SurfaceMid, neutrals.Surface0, 0.18F).WithAlpha(248),
            ColorMath.Mix(surface.SurfaceBot, neutrals.Surface0, 0.1F).WithAlpha(242),
            ColorMath.Mix(surface.BorderOuter, brand.BrandSilver, 0.18F).WithAlpha(30),
            ColorMath.Mix(surface.BorderInner, SKColors.White, 0.08F).WithAlpha(34),
            ColorMath.Mix(SKColors.White, surface.SurfaceTop, 0.12F).WithAlpha(40),
            ColorMath.Mix(surface.BorderInner, SKColors.Black, 0.16F).WithAlpha(24))

        ' The primary, muted and disabled text roles are passed in as given.
        Dim tileText As New TileTextTheme(
            textColors.PrimaryText,
            textColors.MutedText,
            textColors.DisabledText)

        ' The first icon colour is secondary text mixed with BrandSecondary at 0.14; the second
        ' icon colour is DisabledText as given.
        Dim inactiveIconColor As SKColor = ColorMath.Mix(textColors.SecondaryText, brand.BrandSecondary, 0.14F)
        Dim tileIcon As New TileIconTheme(
            inactiveIconColor,
            textColors.DisabledText)

        Return New TileThemeRecipe(
            tileSurface,
            tileText,
            tileIcon)
    End Function

End Class
End Namespace
