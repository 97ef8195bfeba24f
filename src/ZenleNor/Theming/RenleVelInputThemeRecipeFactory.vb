' Builds the input field theme recipe from a foundation. It covers surface fills and highlights,
' borders, text colors, hover/pressed/focused state layers, and extra colors for the search,
' password and numeric variants. Surface, border, text and state colors are blends of foundation
' colors. The variant themes are then read back from the already-built text and border themes, so
' they follow any change made there.
Imports SkiaSharp

Imports ZenleNor.Values

Namespace ZenleNor.Theming

    Friend NotInheritable Class RenleVelInputThemeRecipeFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Throws ArgumentNullException for a null foundation. It throws InvalidOperationException
        ''' for the first missing sub-palette among Brand, Neutrals, Semantics, TextColors,
        ''' Interaction and Surface, in that order.
        ''' </summary>
        Friend Shared Function Create(ByVal foundation As IJalriRexFoundation) As InputThemeRecipe
            If foundation Is Nothing Then
                Throw New ArgumentNullException(NameOf(foundation))
            End If

            Dim brand As IMASBrandTheme = foundation.Brand
            Dim neutrals As IMASNeutralTheme = foundation.Neutrals
            Dim semantics As IMASSemanticTheme = foundation.Semantics
            Dim textColors As IMASTextColorTheme = foundation.TextColors
            Dim interaction As IMelneZaTheme = foundation.Interaction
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
            If interaction Is Nothing Then
                Throw New InvalidOperationException("Foundation.Interaction is Nothing.")
            End If
            If surface Is Nothing Then
                Throw New InvalidOperationException("Foundation.Surface is Nothing.")
            End If

            ' All three fills start from SurfaceMid. Normal is blended 0.08 with white, hover 0.26
            ' with Surface0, and disabled 0.08 with Surface1.
            Dim fillNormal As SKColor = ColorMath.Mix(surface.SurfaceMid, SKColors.White, 0.08F)
            Dim fillHover As SKColor = ColorMath.Mix(surface.SurfaceMid, neutrals.Surface0, 0.26F)
            Dim fillDisabled As SKColor = ColorMath.Mix(surface.SurfaceMid, neutrals.Surface1, 0.08F)
            Dim fillRailBase As SKColor = ColorMath.Mix(surface.MaterialWash, brand.BrandSilverSoft, 0.18F)
            ' The highlights and the bottom shade are blended from the fills above, so those fills
            ' must be computed first. The hover highlight uses the hover fill with a larger 0.48
            ' share of MetallicSoft.
            Dim topHighlight As SKColor = ColorMath.Mix(fillNormal, neutrals.MetallicSoft, 0.42F)
            Dim topHighlightHover As SKColor = ColorMath.Mix(fillHover, neutrals.MetallicSoft, 0.48F)
            Dim bottomShade As SKColor = ColorMath.Mix(fillDisabled, neutrals.Surface1, 0.36F)
            Dim surface_ As DRAVOLIOInputSurfaceTheme = New DRAVOLIOInputSurfaceTheme(fillNormal, fillHover, fillDisabled, fillRailBase, topHighlight, topHighlightHover, bottomShade)

            ' Only the default border keeps its base color, with alpha set to 210. The other
            ' borders are blends with no alpha override.
            Dim borderDefault As SKColor = ColorMath.WithAlpha(neutrals.BorderSubtle, 210F)
            Dim borderHover As SKColor = ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilver, 0.16F)
            Dim borderFocused As SKColor = ColorMath.Mix(SKColors.White, brand.BrandHighlight, 0.12F)
            Dim borderDisabled As SKColor = ColorMath.Mix(neutrals.BorderDefault, brand.BrandSilverSoft, 0.28F)
            Dim innerHighlight As SKColor = ColorMath.Mix(neutrals.BorderSubtle, neutrals.MetallicSoft, 0.34F)
            Dim focusedAccentGlow As SKColor = ColorMath.Mix(brand.BrandPrimaryStrong, brand.BrandHighlight, 0.1F)
            Dim border As DRAVOLIOInputBorderTheme = New DRAVOLIOInputBorderTheme(borderDefault, borderHover, borderFocused, borderDisabled, innerHighlight, focusedAccentGlow)

            ' Two disabled colors exist. DisabledText from the foundation is passed second, and a
            ' 0.18 blend of SecondaryText with PrimaryText is passed fourth.
            Dim placeholder As SKColor = ColorMath.Mix(textColors.MutedText, semantics.Muted, 0.2F)
            Dim disabled As SKColor = ColorMath.Mix(textColors.SecondaryText, textColors.PrimaryText, 0.18F)
            Dim text As DRAVOLIOInputTextTheme = New DRAVOLIOInputTextTheme(textColors.PrimaryText, textColors.DisabledText, placeholder, disabled)

            ' Each state color starts from the matching interaction ring color. Each state then
            ' gets MelneZaThemeLayer.None as its first layer and a layer built with True and that
            ' color as its second. The border glow is a separate layer built the same way.
            Dim hoverLayer As SKColor = ColorMath.Mix(interaction.Hover.Ring.Color, brand.BrandHighlight, 0.08F)
            Dim pressedLayer As SKColor = ColorMath.Mix(interaction.Pressed.Ring.Color, neutrals.BorderStrong, 0.18F)
            Dim focusedLayer As SKColor = ColorMath.Mix(interaction.Focused.Ring.Color, brand.BrandPrimaryStrong, 0.06F)
            Dim inputStateBorderGlow As SKColor = ColorMath.Mix(neutrals.Surface1, neutrals.MetallicSoft, 0.34F)
            Dim state As DRAVOLIOInputStateTheme = New DRAVOLIOInputStateTheme(
                New MelneZaThemeState(MelneZaThemeLayer.None, New MelneZaThemeLayer(True, hoverLayer)),
                New MelneZaThemeState(MelneZaThemeLayer.None, New MelneZaThemeLayer(True, pressedLayer)),
                New MelneZaThemeState(MelneZaThemeLayer.None, New MelneZaThemeLayer(True, focusedLayer)),
                New MelneZaThemeLayer(True, inputStateBorderGlow))

            ' Search, password and numeric read Placeholder, Disabled, Normal and InnerHighlight
            ' back from the constructed text and border themes, not from the locals, so they
            ' depend on what those constructors store.
            Dim search As DRAVOLIOInputSearchTheme = New DRAVOLIOInputSearchTheme(text.Placeholder, text.Disabled)
            ' Password uses the inner highlight at alpha 96, then normal text at alphas 178 and
            ' 226. Numeric uses the same highlight alpha, with text at 214.
            Dim password As DRAVOLIOInputPasswordTheme = New DRAVOLIOInputPasswordTheme(
                ColorMath.WithAlpha(border.InnerHighlight, 96F),
                ColorMath.WithAlpha(text.Normal, 178F),
                ColorMath.WithAlpha(text.Normal, 226F), text.Disabled)

            Dim numeric As DRAVOLIOInputNumericTheme = New DRAVOLIOInputNumericTheme(
                ColorMath.WithAlpha(border.InnerHighlight, 96F),
                ColorMath.WithAlpha(text.Normal, 214F),
                text.Disabled)

            Return New InputThemeRecipe(surface_, border, text, state, search, password, [numeric])
        End Function

    End Class

End Namespace
