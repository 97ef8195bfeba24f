' Derives the color picker theme from one foundation and bundles it into a ColorPickerThemeRecipe.
' The surface, preview, slot and text colors are blends of foundation colors, with an alpha
' applied afterwards. The gradient, marker and swatch strokes are plain black or white, and their
' alphas come from ColorPickerTokens. Create builds each part in turn and passes all seven to the
' recipe at the end.
Imports SkiaSharp

Imports ZenleNor.Values

Namespace ZenleNor.Theming

    Friend NotInheritable Class RenleVelColorPickerThemeRecipeFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Checks the sub-palettes in the order Brand, Neutrals, Semantics, TextColors, Surface. It
        ''' throws InvalidOperationException naming the first one missing, so no recipe is built
        ''' from a partial foundation.
        ''' </summary>
        Friend Shared Function Create(ByVal foundation As IJalriRexFoundation) As ColorPickerThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim semantics As IMASSemanticTheme = foundation.Semantics
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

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

            ' The surface fill is the disabled semantic color blended with Surface0 at 0.14. An
            ' alpha of 118 is then applied.
            Dim surfaceFill As SKColor = ColorMath.WithAlpha(ColorMath.Mix(semantics.Disabled, neutrals.Surface0, 0.14F), 118F)
            Dim surface_ As DRAVOLIOColorPickerSurfaceTheme = New DRAVOLIOColorPickerSurfaceTheme(surfaceFill)

            ' The preview border is the outer border blended with BrandPrimarySoft at 0.14,
            ' desaturated by 0.04, with alpha 102. The highlight is MetallicSoft blended with
            ' white at 0.32, with alpha 54.
            Dim previewBorder As SKColor = ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.BorderOuter, brand.BrandPrimarySoft, 0.14F), 0.04F), 102F)
            Dim previewHighlight As SKColor = ColorMath.WithAlpha(ColorMath.Mix(neutrals.MetallicSoft, SKColors.White, 0.32F), 54F)
            Dim preview As DRAVOLIOColorPickerPreviewTheme = New DRAVOLIOColorPickerPreviewTheme(previewBorder, previewHighlight)

            ' Slot fill and border use literal alphas (42 and 92). Hover, selected border and
            ' inner highlight take their alphas from ColorPickerTokens, so retuning those tokens
            ' changes them without editing this method.
            Dim slotFill As SKColor = ColorMath.WithAlpha(ColorMath.Desaturate(ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.08F), 0.04F), 42F)
            Dim slotHover As SKColor = ColorMath.WithAlpha(ColorMath.Mix(brand.BrandPrimarySoft, surface.SurfaceTop, 0.24F), ColorPickerTokens.SlotSelectedFillAlpha)
            Dim slotBorder As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderInner, neutrals.BorderDefault, 0.22F), 92F)
            Dim slotSelectedBorder As SKColor = ColorMath.WithAlpha(ColorMath.Mix(brand.BrandPrimary, brand.BrandHighlight, 0.18F), ColorPickerTokens.SlotSelectedStrokeAlpha)
            Dim slotHighlight As SKColor = ColorMath.WithAlpha(ColorMath.Mix(neutrals.MetallicSoft, SKColors.White, 0.18F), ColorPickerTokens.SlotInnerSelectedStrokeAlpha)
            Dim slot As DRAVOLIOColorPickerSlotTheme = New DRAVOLIOColorPickerSlotTheme(slotFill, slotHover, slotBorder, slotSelectedBorder, slotHighlight)

            ' Primary text is blended 0.05 with BorderStrong and desaturated by 0.03. Disabled
            ' text passes through from TextColors unchanged.
            Dim primaryText As SKColor = ColorMath.Desaturate(ColorMath.Mix(textColors.PrimaryText, neutrals.BorderStrong, 0.05F), 0.03F)
            Dim text As DRAVOLIOColorPickerTextTheme = New DRAVOLIOColorPickerTextTheme(primaryText, textColors.DisabledText)

            ' Arguments are positional: white stroke, black stroke, hue gloss, two top depth
            ' colors, then bottom depth. Every argument is an SKColor, so swapping two lines still
            ' compiles and silently swaps their roles.
            Dim gradientHighlight As DRAVOLIOColorPickerGradientSurfaceTheme = New DRAVOLIOColorPickerGradientSurfaceTheme(
                SKColors.White.WithAlpha(ColorPickerTokens.SVWhiteStrokeAlpha),
                SKColors.Black.WithAlpha(ColorPickerTokens.SVBlackStrokeAlpha),
                SKColors.White.WithAlpha(ColorPickerTokens.HueGlossAlpha),
                SKColors.White.WithAlpha(ColorPickerTokens.SVTopDepthAlpha0),
                SKColors.White.WithAlpha(ColorPickerTokens.SVTopDepthAlpha1),
                SKColors.Black.WithAlpha(ColorPickerTokens.SVBottomDepthAlpha))

            ' Pairs a black and a white stroke for the SV marker and another pair for the hue
            ' marker. Each alpha comes from its own ColorPickerTokens entry.
            Dim marker As DRAVOLIOColorPickerMarkerTheme = New DRAVOLIOColorPickerMarkerTheme(
                SKColors.Black.WithAlpha(ColorPickerTokens.SVMarkerBlackAlpha),
                SKColors.White.WithAlpha(ColorPickerTokens.SVMarkerWhiteAlpha),
                SKColors.Black.WithAlpha(ColorPickerTokens.HueMarkerBlackStrokeAlpha),
                SKColors.White.WithAlpha(ColorPickerTokens.HueMarkerWhiteStrokeAlpha))

            Dim swatch As DRAVOLIOColorPickerSwatchTheme = New DRAVOLIOColorPickerSwatchTheme(
                SKColors.Black.WithAlpha(ColorPickerTokens.SwatchBlackStrokeAlpha),
                SKColors.White.WithAlpha(ColorPickerTokens.SwatchWhiteStrokeAlpha))

            Return New ColorPickerThemeRecipe(surface_, preview, slot, text, gradientHighlight, marker, swatch)
        End Function

    End Class

End Namespace
