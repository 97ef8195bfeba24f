' Builds the panel shell theme recipe from a theme foundation in a single pass of colour
' derivation, keeping no state between calls. Create checks the foundation and its brand, neutral,
' text and surface parts. It then derives two bar tones that many later colours are mixed from,
' and fills eight sub-themes: surface, header, text, chrome, border, shadow, divider and overlay.
' Some blocks read results of earlier ones, so their order matters: the header title colour feeds
' the link and rainbow colours, and the header's Separator feeds the divider.
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Theming
''' <summary>
''' RenleVel panel shell recipe.
''' </summary>
Friend NotInheritable Class RenleVelPanelShellThemeRecipeFactory

    ''' <summary>
    ''' The only constructor is private, so the class cannot be instantiated and is used only
    ''' through its shared Create.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function Create(foundation As IThemeFoundation) As PanelShellThemeRecipe
        If foundation Is Nothing Then Throw New ArgumentNullException(NameOf(foundation))

        Dim brand As IBrandTheme = foundation.Brand
        Dim neutrals As INeutralTheme = foundation.Neutrals
        Dim textColors As ITextColorTheme = foundation.TextColors
        Dim surface As IAcrylicSurfaceTheme = foundation.Surface

        ' All four parts are checked before any colour is computed, so a foundation with a missing
        ' part fails with InvalidOperationException before any sub-theme is built.
        If brand Is Nothing Then Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        If neutrals Is Nothing Then Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        If textColors Is Nothing Then Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        If surface Is Nothing Then Throw New InvalidOperationException("Foundation.Surface is Nothing.")

        ' The outer bar tone mixes SurfaceMid with BrandPrimarySoft at 0.18, then styles it
        ' against BrandPrimary with 0.06 and 0.14 at alpha 255; every colour in the shell surface
        ' block is derived from it.
        Dim outerBarTone As SKColor = ThemeColorStyling.CreateArchitecturalBarTone(
            ColorMath.Mix(surface.SurfaceMid, brand.BrandPrimarySoft, 0.18F),
            brand.BrandPrimary,
            0.06F,
            0.14F,
            255)

        ' The inner bar tone follows the same recipe with higher figures (a 0.22 mix, and 0.1 and
        ' 0.18 in place of 0.06 and 0.14); it feeds the header block and headerRightBase.
        Dim innerBarTone As SKColor = ThemeColorStyling.CreateArchitecturalBarTone(
            ColorMath.Mix(surface.SurfaceMid, brand.BrandPrimarySoft, 0.22F),
            brand.BrandPrimary,
            0.1F,
            0.18F,
            255)

        ' The fourth surface colour is a material wash at alpha 14, about 5% opaque (14/255), so
        ' it only faintly tints what lies under it.
        Dim shellSurface As New PanelShellSurfaceTheme(
            ColorMath.Mix(surface.SurfaceTop, outerBarTone, 0.18F),
            outerBarTone,
            ColorMath.Mix(ColorMath.TowardBlack(outerBarTone, 0.11F), brand.BrandSecondary, 0.08F),
            ColorMath.WithAlpha(ColorMath.Mix(surface.MaterialWash, brand.BrandPrimarySoft, 0.08F), 14),
            surface.BackgroundColdTint)

        ' headerRightBase is built from innerBarTone, so it must come after that line; it is
        ' passed as the header's first colour.
        Dim headerRightBase As SKColor = ThemeColorStyling.CreateArchitecturalBarTone(innerBarTone, brand.BrandPrimarySoft, 0.13F, 0.035F, 255)

        ' The header takes three tones derived from the bar colours, then four translucent
        ' overlays with alphas 42, 26, 64 and 38 out of 255.
        Dim shellHeader As New PanelShellHeaderTheme(
            headerRightBase,
            innerBarTone,
            ColorMath.Mix(ColorMath.TowardBlack(innerBarTone, 0.14F), brand.BrandSecondary, 0.1F),
            ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, brand.BrandPrimarySoft, 0.18F), 42),
            ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, brand.BrandPrimarySoft, 0.18F), 26),
            ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderStrong, brand.BrandSecondary, 0.2F), 64),
            ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, brand.BrandPrimarySoft, 0.07F), 38))

        ' headerTitleColor is computed first because the link and rainbow colours below are mixed
        ' from it.
        Dim headerTitleColor As SKColor = ColorMath.Mix(textColors.PrimaryText, ColorMath.TowardBlack(brand.BrandPrimaryStrong, 0.22F), 0.1F)
        Dim utilityColor As SKColor = ColorMath.Mix(textColors.SecondaryText, brand.BrandPrimarySoft, 0.06F)
        Dim infoIconColor As SKColor = ColorMath.Mix(textColors.MutedText, neutrals.MetallicEdge, 0.04F)
        Dim linkColor As SKColor = ColorMath.Mix(headerTitleColor, brand.BrandPrimary, 0.14F)
        Dim rainbowColor As SKColor = ColorMath.Mix(brand.BrandHighlight, headerTitleColor, 0.12F)

        Dim shellText As New PanelShellTextTheme(
            headerTitleColor,
            utilityColor,
            infoIconColor,
            linkColor,
            rainbowColor)

        Dim shellChrome As New PanelShellChromeTheme(5, 5)

        ' Each stroke carries its own alpha: the outer stroke at 190 is about 75% opaque, while
        ' the card separator at 76 is under a third.
        Dim outerStroke As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderOuter, neutrals.BorderStrong, 0.34F), 190)
        Dim innerStroke As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderInner, SKColors.White, 0.32F), 92)
        Dim focusRing As SKColor = ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderStrong, brand.BrandPrimaryStrong, 0.18F), 220)
        Dim warningStroke As SKColor = ColorMath.WithAlpha(ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimary, 0.18F), 150)
        Dim cardSeparator As SKColor = ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderDefault, surface.ShadowBase, 0.12F), 76)

        Dim shellBorder As New PanelShellBorderTheme(
            outerStroke,
            innerStroke,
            focusRing,
            warningStroke,
            cardSeparator)

        Dim shadowNear As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.ShadowBase, brand.BrandPrimaryStrong, 0.1F), 190)
        Dim shadowMid As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.ShadowBase, brand.BrandPrimary, 0.08F), 72)
        Dim shadowFar As SKColor = ColorMath.WithAlpha(ColorMath.TowardBlack(surface.ShadowBase, 0.22F), 118)
        Dim warningGlow As SKColor = ColorMath.WithAlpha(ColorMath.Mix(brand.BrandHighlight, SKColors.White, 0.18F), 34)

        Dim shellShadow As New PanelShellShadowTheme(
            shadowNear,
            shadowMid,
            shadowFar,
            warningGlow)

        Dim insetBg As SKColor = ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, brand.BrandPrimarySoft, 0.08F), 70)
        Dim insetBorder As SKColor = ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderStrong, surface.ShadowBase, 0.12F), 58)
        Dim insetTop As SKColor = ColorMath.WithAlpha(ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimary, 0.18F), 82)
        ' insetBottom reads Separator from the already built shellHeader, so the header block must
        ' stay above this one.
        Dim insetBottom As SKColor = ColorMath.WithAlpha(ColorMath.Mix(shellHeader.Separator, insetTop, 0.14F), 78)
        Dim insetShadow As SKColor = ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderDefault, surface.SurfaceBot, 0.14F), 48)

        Dim shellDivider As New PanelShellDividerTheme(
            insetBg,
            insetBorder,
            insetTop,
            insetBottom,
            insetShadow)

        Dim selectionWashBase As SKColor = ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, brand.BrandPrimarySoft, 0.1F), 72)
        Dim selectionWashHighlight As SKColor = ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, surface.SurfaceTop, 0.18F), 54)
        Dim selectionMaterialWash As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.MaterialWash, brand.BrandPrimarySoft, 0.12F), 36)
        Dim selectionShadow As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.ShadowBase, brand.BrandPrimaryStrong, 0.06F), 76)
        Dim selectionGlow As SKColor = ColorMath.WithAlpha(ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimaryStrong, 0.12F), 120)

        Dim shellOverlay As New PanelShellOverlayTheme(
            selectionWashBase,
            selectionWashHighlight,
            selectionMaterialWash,
            selectionShadow,
            selectionGlow)

        ' All eight sub-themes are positional arguments, so their order must match the
        ' PanelShellThemeRecipe constructor's parameters.
        Return New PanelShellThemeRecipe(
            shellSurface,
            shellHeader,
            shellText,
            shellChrome,
            shellBorder,
            shellShadow,
            shellDivider,
            shellOverlay)
    End Function
End Class
End Namespace
