' Builds the colour-picker recipe from seven sub-themes passed in a fixed order. The surface,
' preview, slot and text colours are mixed from the foundation's brand, neutral, semantic, text
' and surface groups. The gradient, marker and swatch colours are plain white or black with fixed
' alphas, so they stay the same for every foundation.
Option Explicit On
Option Strict On

Imports JalriRex.Theming
Imports JalriRex.Values

Namespace JalriRex.Theming
    ''' <summary>
    ''' Builds the RenleVel color-picker personality recipe from a theme foundation.
    ''' </summary>
    Friend NotInheritable Class RenleVelColorPickerThemeRecipeFactory
        Private Sub New()
        End Sub

        Public Shared Function Create(foundation As IThemeFoundation) As ColorPickerThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim brand = foundation.Brand
            Dim neutrals = foundation.Neutrals
            Dim semantics = foundation.Semantics
            Dim textColors = foundation.TextColors
            Dim surface = foundation.Surface

            ' All five groups are checked before any colour is read, and a missing group throws
            ' InvalidOperationException naming it.
            If brand Is Nothing Then
                Throw New InvalidOperationException("Foundation.Brand is Nothing.")
            End If
            If neutrals Is Nothing Then
                Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
            End If
            If semantics Is Nothing Then
                Throw New InvalidOperationException("Foundation.Semantics is Nothing.")
            End If
            If textColors Is Nothing Then
                Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
            End If
            If surface Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If

            ' The popup background starts from the semantic Disabled colour, blended 14% toward
            ' Surface0, and then gets its alpha through ColorMath.WithAlpha.
            Dim popupBackground = ColorMath.WithAlpha(
                ColorMath.Mix(semantics.Disabled, neutrals.Surface0, 0.14F),
                118.0F)
            Dim surfaceTheme = New ColorPickerSurfaceTheme(popupBackground)

            Dim panelBorder = ColorMath.WithAlpha(
                ColorMath.Desaturate(ColorMath.Mix(surface.BorderOuter, brand.BrandPrimarySoft, 0.14F), 0.04F),
                102.0F)
            Dim previewHairline = ColorMath.WithAlpha(
                ColorMath.Mix(neutrals.MetallicSoft, SkiaSharp.SKColors.White, 0.32F),
                54.0F)
            Dim previewTheme = New ColorPickerPreviewTheme(panelBorder, previewHairline)

            Dim slotTintColor = ColorMath.WithAlpha(
                ColorMath.Desaturate(ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.08F), 0.04F),
                42.0F)
            ' CByte passes a Byte to ColorMath.WithAlpha, while the neighbouring slot colours pass
            ' Single values such as 42.0F. Under Option Strict the conversion has to be written
            ' out.
            Dim slotHighlightColor = ColorMath.WithAlpha(
                ColorMath.Mix(brand.BrandPrimarySoft, surface.SurfaceTop, 0.24F),
                CByte(30))
            Dim slotBorderColor = ColorMath.WithAlpha(
                ColorMath.Mix(surface.BorderInner, neutrals.BorderDefault, 0.22F),
                92.0F)
            Dim slotIdleHighlightColor = ColorMath.WithAlpha(
                ColorMath.Mix(brand.BrandPrimary, brand.BrandHighlight, 0.18F),
                CByte(112))
            Dim slotSelectedBorderColor = ColorMath.WithAlpha(
                ColorMath.Mix(neutrals.MetallicSoft, SkiaSharp.SKColors.White, 0.18F),
                CByte(30))
            Dim slotTheme = New ColorPickerSlotTheme(
                slotTintColor,
                slotHighlightColor,
                slotBorderColor,
                slotIdleHighlightColor,
                slotSelectedBorderColor)

            ' The title text is PrimaryText moved 5% toward BorderStrong and slightly desaturated;
            ' the disabled text is passed through unchanged.
            Dim titleText = ColorMath.Desaturate(
                ColorMath.Mix(textColors.PrimaryText, neutrals.BorderStrong, 0.05F),
                0.03F)

            Dim textTheme = New ColorPickerTextTheme(titleText, textColors.DisabledText)

            ' These are fixed colours: white with WithAlpha(48) is about 19% opacity (48 / 255),
            ' and black with WithAlpha(34) about 13%.
            Dim gradientSurfaceTheme = New ColorPickerGradientSurfaceTheme(
                SkiaSharp.SKColors.White.WithAlpha(48),
                SkiaSharp.SKColors.Black.WithAlpha(34),
                SkiaSharp.SKColors.White.WithAlpha(72),
                SkiaSharp.SKColors.White.WithAlpha(34),
                SkiaSharp.SKColors.White.WithAlpha(8),
                SkiaSharp.SKColors.Black.WithAlpha(22))

            ' The white entries at alpha 245 are about 96% opaque (245 / 255), against 145 and 135
            ' for the black entries.
            Dim markerTheme = New ColorPickerMarkerTheme(
                SkiaSharp.SKColors.Black.WithAlpha(145),
                SkiaSharp.SKColors.White.WithAlpha(245),
                SkiaSharp.SKColors.Black.WithAlpha(135),
                SkiaSharp.SKColors.White.WithAlpha(245))

            Dim swatchTheme = New ColorPickerSwatchTheme(
                SkiaSharp.SKColors.Black.WithAlpha(58),
                SkiaSharp.SKColors.White.WithAlpha(32))

            ' The arguments must follow the constructor's order: surface, preview, slot, text,
            ' gradient surface, marker, swatch.
            Return New ColorPickerThemeRecipe(
                surfaceTheme,
                previewTheme,
                slotTheme,
                textTheme,
                gradientSurfaceTheme,
                markerTheme,
                swatchTheme)
        End Function
    End Class
End Namespace
