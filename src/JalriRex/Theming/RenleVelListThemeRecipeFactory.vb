' Builds the list theme recipe from a theme foundation. After checking the foundation and its
' brand, neutral, text and surface parts, it derives thirteen colors and combines them with the
' surface shadow base into a ListSurfaceTheme. It adds fully transparent row surfaces and row text
' taken straight from the foundation, and returns the three as a ListThemeRecipe. The thirteen
' formulas, constants and argument order match the frame surface factory but are a separate copy,
' so the two stay equal only while both are edited together.
Namespace JalriRex.Theming
Friend NotInheritable Class RenleVelListThemeRecipeFactory
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A null foundation throws ArgumentNullException. A null Brand, Neutrals, TextColors or
    ''' Surface throws InvalidOperationException before any color is computed.
    ''' </summary>
    Public Shared Function Create(foundation As IThemeFoundation) As ListThemeRecipe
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

        ' Each color here is an inner Mix, then TowardPerceptualLch toward a second color, then
        ' ConstrainPerceptual with four fixed numbers. For example, surfaceTop mixes
        ' neutrals.Surface0 toward BrandSilverSoft by 0.34, moves toward MaterialWash by 0.18, and
        ' is constrained with 0.9, 0.965, 0.01, 0.026.
        Dim surfaceTop As SkiaSharp.SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(Values.ColorMath.Mix(neutrals.Surface0, brand.BrandSilverSoft, 0.34F), surface.MaterialWash, 0.18F), 0.9F, 0.965F, 0.01F, 0.026F)
        Dim surfaceMid As SkiaSharp.SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(Values.ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.22F), surface.BackgroundColdTint, 0.12F), 0.92F, 0.975F, 0.01F, 0.024F)
        Dim surfaceBot As SkiaSharp.SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(Values.ColorMath.Mix(surface.SurfaceMid, neutrals.MetallicSoft, 0.18F), brand.BrandSilverSoft, 0.1F), 0.87F, 0.94F, 0.012F, 0.028F)
        Dim shadow As SkiaSharp.SKColor = ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(Values.ColorMath.Mix(surface.SurfaceBot, brand.BrandSilver, 0.18F), brand.BrandPrimarySoft, 0.04F), 0.83F, 0.91F, 0.012F, 0.028F)
        ' Border and accent colors take WithAlpha last, after constraining: outer 92, inner 58,
        ' accent 82, secondary 52.
        Dim outerBorder As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(surface.MaterialWash, brand.BrandSilverSoft, 0.16F), 0.9F, 0.96F, 0.01F, 0.024F), 92F)
        Dim innerBorder As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(surface.BackgroundColdTint, brand.BrandPrimarySoft, 0.08F), 0.9F, 0.97F, 0.012F, 0.03F), 58F)
        Dim accent As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(Values.ColorMath.Mix(surface.BorderOuter, neutrals.MetallicEdge, 0.22F), brand.BrandSilver, 0.12F), 0.7F, 0.82F, 0.016F, 0.034F), 82F)
        Dim accentSecondary As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.TowardPerceptualLch(Values.ColorMath.Mix(surface.BorderInner, brand.BrandHighlight, 0.14F), surface.SurfaceTop, 0.06F), 0.86F, 0.94F, 0.012F, 0.024F), 52F)
        Dim focusRing As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.08F), 0.7F, 0.8F, 0.012F, 0.026F), 96F)
        Dim separator As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.1F), 0.72F, 0.84F, 0.014F, 0.03F), 48F)
        Dim motionRim As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimarySoft, 0.18F), 0.8F, 0.9F, 0.016F, 0.038F), 56F)
        ' materialGlow reads the local surfaceMid, not surface.SurfaceMid, so it must stay after
        ' that line; every other color here reads only foundation values.
        Dim materialGlow As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.Mix(surfaceMid, brand.BrandSilverSoft, 0.22F), 0.94F, 0.985F, 0.008F, 0.022F), 74F)
        Dim shadowMist As SkiaSharp.SKColor = Values.ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(Values.ColorMath.Mix(neutrals.MetallicEdge, surface.ShadowBase, 0.18F), 0.54F, 0.72F, 0.014F, 0.03F), 28F)

        ' ListSurfaceTheme takes its arguments by position, with focusRing and separator second
        ' and third and surface.ShadowBase eleventh, as in the frame factory. Both row surface
        ' colors are SKColors.Transparent, and row text passes PrimaryText and DisabledText
        ' unchanged.
        Return New ListThemeRecipe(
            New ListSurfaceTheme(
                surfaceTop,
                focusRing,
                separator,
                surfaceMid,
                surfaceBot,
                shadow,
                outerBorder,
                innerBorder,
                accent,
                accentSecondary,
                surface.ShadowBase,
                motionRim,
                materialGlow,
                shadowMist),
            New ListRowSurfaceTheme(
                SkiaSharp.SKColors.Transparent,
                SkiaSharp.SKColors.Transparent),
            New ListRowTextTheme(
                textColors.PrimaryText,
                textColors.DisabledText))
    End Function
End Class
End Namespace
