' Builds the segmented control recipe. After checking the foundation and its four parts, Create
' derives a track, a selection indicator and two text colours from brand, neutral, surface and
' text roles, and returns them together in one recipe.
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelSegmentedControlThemeRecipeFactory

    Public Shared Function Create(foundation As IThemeFoundation) As SegmentedControlThemeRecipe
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

        ' Track arguments are positional, with colours interleaved with the integers 22 and 18 and
        ' three single-precision factors last, so their order must match the
        ' SegmentedControlTrackTheme constructor. The third colour is nearly transparent at alpha
        ' 35.
        Dim trackTheme As New SegmentedControlTrackTheme(
            ColorMath.Mix(surface.SurfaceTop, brand.BrandHighlight, 0.18F),
            ColorMath.Mix(surface.SurfaceBot, brand.BrandPrimarySoft, 0.12F),
            ColorMath.WithAlpha(ColorMath.Mix(surface.BorderOuter, neutrals.BorderDefault, 0.12F), 35),
            ColorMath.Mix(surface.MaterialWash, brand.BrandHighlight, 0.22F),
            22,
            ColorMath.Mix(SKColors.White, brand.BrandHighlight, 0.12F),
            18,
            0.34F,
            0.07F,
            0.84F)

        ' Both indicator colours start from BrandPrimary or BrandPrimaryStrong, each only lightly
        ' mixed with highlight or surface.
        Dim indicatorTheme As New SegmentedControlIndicatorTheme(
            ColorMath.Mix(brand.BrandPrimary, brand.BrandHighlight, 0.22F),
            ColorMath.Mix(brand.BrandPrimaryStrong, surface.SurfaceMid, 0.08F))

        ' The first text colour is brand-tinted primary text at alpha 196, about 77% opaque; the
        ' second is the foundation's OnBrandPrimaryStrongText as given.
        Dim textTheme As New SegmentedControlTextTheme(
            ColorMath.WithAlpha(ColorMath.Mix(textColors.PrimaryText, brand.BrandPrimary, 0.08F), 196),
            textColors.OnBrandPrimaryStrongText)

        Return New SegmentedControlThemeRecipe(trackTheme, indicatorTheme, textTheme)
    End Function

End Class
End Namespace
