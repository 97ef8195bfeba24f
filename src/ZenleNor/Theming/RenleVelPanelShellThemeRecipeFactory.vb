' Builds the panel shell theme recipe from a foundation. After null checks on the foundation and
' its four sub-themes, it derives a header base and a topbar base through ThemeColorStyling. From
' these it builds surface, header, text, chrome, border, shadow, divider and effects sub-themes
' and returns them in a PanelShellThemeRecipe. Most colors are foundation colors blended with
' brand tones and given fixed alpha bytes. The divider guide reads a property back from the
' finished header theme, so that theme must exist before the dividers are computed.
Option Strict On

Imports SkiaSharp
Imports ZenleNor.Values

Namespace ZenleNor.Theming
Friend NotInheritable Class RenleVelPanelShellThemeRecipeFactory
    ''' <summary>
    ''' The private constructor prevents instances; only the shared Create method is used.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function Create(
        ByVal foundation As IJalriRexFoundation) As PanelShellThemeRecipe

        ' A null foundation raises ArgumentNullException. A null sub-theme raises
        ' InvalidOperationException naming the missing property.
        If foundation Is Nothing Then
            Throw New ArgumentNullException(NameOf(foundation))
        End If

        Dim brand As IMASBrandTheme = foundation.Brand
        Dim neutrals As IMASNeutralTheme = foundation.Neutrals
        Dim texts As IMASTextColorTheme = foundation.TextColors
        Dim surface As IMASFoundationSurfaceTheme = foundation.Surface

        If brand Is Nothing Then
            Throw New InvalidOperationException("Foundation.Brand is Nothing.")
        End If

        If neutrals Is Nothing Then
            Throw New InvalidOperationException("Foundation.Neutrals is Nothing.")
        End If

        If texts Is Nothing Then
            Throw New InvalidOperationException("Foundation.TextColors is Nothing.")
        End If

        If surface Is Nothing Then
            Throw New InvalidOperationException("Foundation.Surface is Nothing.")
        End If

        ' The header base blends SurfaceMid with BrandPrimarySoft at 0.18.
        ' CreateArchitecturalBarTone then shapes it against BrandPrimary with factors 0.06 and
        ' 0.14 and full alpha 255.
        Dim panelShellHeaderBase As SKColor = ThemeColorStyling.CreateArchitecturalBarTone(
            ColorMath.Mix(surface.SurfaceMid, brand.BrandPrimarySoft, 0.18F),
            brand.BrandPrimary,
            0.06F,
            0.14F,
            255)

        ' The topbar base uses the same recipe with a stronger blend (0.22) and larger factors
        ' (0.1 and 0.18). It is therefore a separate tone from the header base, though both start
        ' from SurfaceMid.
        Dim panelShellTopbarBase As SKColor = ThemeColorStyling.CreateArchitecturalBarTone(
            ColorMath.Mix(surface.SurfaceMid, brand.BrandPrimarySoft, 0.22F),
            brand.BrandPrimary,
            0.1F,
            0.18F,
            255)

        ' Three stops bracket the header base: a lighter stop blended from SurfaceTop, the base
        ' itself, and a darker stop. The darker stop moves toward black by 0.11 and is tinted with
        ' BrandSecondary. The wash gets alpha 14 (about 5%), and the cold tint passes through
        ' unchanged.
        Dim panelShellSurfaceTheme As DRAVOLIOPanelShellSurfaceTheme = New DRAVOLIOPanelShellSurfaceTheme(
            ColorMath.Mix(surface.SurfaceTop, panelShellHeaderBase, 0.18F),
            panelShellHeaderBase,
            ColorMath.Mix(ColorMath.TowardBlack(panelShellHeaderBase, 0.11F), brand.BrandSecondary, 0.08F),
            ColorMath.WithAlpha(ColorMath.Mix(surface.MaterialWash, brand.BrandPrimarySoft, 0.08F), 14),
            surface.BackgroundColdTint)

        ' The header repeats the light, base, dark pattern around the topbar base; its first stop
        ' is a second bar tone made from the topbar base itself. Two entries share one white and
        ' brand blend and differ only in alpha, 42 versus 26.
        Dim panelShellHeaderTheme As DRAVOLIOPanelShellHeaderTheme = New DRAVOLIOPanelShellHeaderTheme(
            ThemeColorStyling.CreateArchitecturalBarTone(panelShellTopbarBase, brand.BrandPrimarySoft, 0.13F, 0.035F, 255),
            panelShellTopbarBase,
            ColorMath.Mix(ColorMath.TowardBlack(panelShellTopbarBase, 0.14F), brand.BrandSecondary, 0.1F),
            ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, brand.BrandPrimarySoft, 0.18F), 42),
            ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, brand.BrandPrimarySoft, 0.18F), 26),
            ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderStrong, brand.BrandSecondary, 0.2F), 64),
            ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, brand.BrandPrimarySoft, 0.07F), 38))

        ' Kept in a local because it also seeds the fourth and fifth text colors below.
        Dim textPrimary As SKColor = ColorMath.Mix(texts.PrimaryText, ColorMath.TowardBlack(brand.BrandPrimaryStrong, 0.22F), 0.1F)

        Dim panelShellTextTheme As DRAVOLIOPanelShellTextTheme = New DRAVOLIOPanelShellTextTheme(
            textPrimary,
            ColorMath.Mix(texts.SecondaryText, brand.BrandPrimarySoft, 0.06F),
            ColorMath.Mix(texts.MutedText, neutrals.MetallicEdge, 0.04F),
            ColorMath.Mix(textPrimary, brand.BrandPrimary, 0.14F),
            ColorMath.Mix(brand.BrandHighlight, textPrimary, 0.12F))

        ' Both chrome values are the integer 5; the constructor defines their meaning.
        Dim panelShellChromeTheme As DRAVOLIOPanelShellChromeTheme = New DRAVOLIOPanelShellChromeTheme(
            5,
            5)

        ' Border alphas run from 76 for the disabled state up to 220 for the active state, so the
        ' disabled border is the faintest of the five.
        Dim panelShellBorderOuter As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderOuter, neutrals.BorderStrong, 0.34F), 190)
        Dim panelShellBorderInner As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.BorderInner, SKColors.White, 0.32F), 92)
        Dim panelShellBorderActive As SKColor = ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderStrong, brand.BrandPrimaryStrong, 0.18F), 220)
        Dim panelShellBorderHover As SKColor = ColorMath.WithAlpha(ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimary, 0.18F), 150)
        Dim panelShellBorderDisabled As SKColor = ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderDefault, surface.ShadowBase, 0.12F), 76)

        Dim panelShellBorderTheme As DRAVOLIOPanelShellBorderTheme = New DRAVOLIOPanelShellBorderTheme(
            panelShellBorderOuter,
            panelShellBorderInner,
            panelShellBorderActive,
            panelShellBorderHover,
            panelShellBorderDisabled)

        ' The four shadow layers differ mainly in alpha: strong 190, ambient 118, soft 72 and tint
        ' 34.
        Dim panelShellShadowStrong As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.ShadowBase, brand.BrandPrimaryStrong, 0.1F), 190)
        Dim panelShellShadowSoft As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.ShadowBase, brand.BrandPrimary, 0.08F), 72)
        Dim panelShellShadowAmbient As SKColor = ColorMath.WithAlpha(ColorMath.TowardBlack(surface.ShadowBase, 0.22F), 118)
        Dim panelShellShadowTint As SKColor = ColorMath.WithAlpha(ColorMath.Mix(brand.BrandHighlight, SKColors.White, 0.18F), 34)

        Dim panelShellShadowTheme As DRAVOLIOPanelShellShadowTheme = New DRAVOLIOPanelShellShadowTheme(
            panelShellShadowStrong,
            panelShellShadowSoft,
            panelShellShadowAmbient,
            panelShellShadowTint)

        Dim panelShellDividerOuter As SKColor = ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, brand.BrandPrimarySoft, 0.08F), 70)
        Dim panelShellDividerShadow As SKColor = ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderStrong, surface.ShadowBase, 0.12F), 58)
        Dim panelShellDividerCore As SKColor = ColorMath.WithAlpha(ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimary, 0.18F), 82)
        ' Reads Separator back from the finished header theme, so panelShellHeaderTheme must be
        ' constructed before this line.
        Dim panelShellDividerGuide As SKColor = ColorMath.WithAlpha(ColorMath.Mix(panelShellHeaderTheme.Separator, panelShellDividerCore, 0.14F), 78)
        Dim panelShellDividerHighlight As SKColor = ColorMath.WithAlpha(ColorMath.Mix(neutrals.BorderDefault, surface.SurfaceBot, 0.14F), 48)

        Dim panelShellDividerTheme As DRAVOLIOPanelShellDividerTheme = New DRAVOLIOPanelShellDividerTheme(
            panelShellDividerOuter,
            panelShellDividerShadow,
            panelShellDividerCore,
            panelShellDividerGuide,
            panelShellDividerHighlight)

        ' The client glows start from white or the material wash with low alphas (36 to 72). The
        ' header highlight is more opaque, at 120.
        Dim panelShellEffectsClientTopGlow As SKColor = ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, brand.BrandPrimarySoft, 0.1F), 72)
        Dim panelShellEffectsClientDeepGlow As SKColor = ColorMath.WithAlpha(ColorMath.Mix(SKColors.White, surface.SurfaceTop, 0.18F), 54)
        Dim panelShellEffectsClientRadialGlow As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.MaterialWash, brand.BrandPrimarySoft, 0.12F), 36)
        Dim panelShellEffectsClientGrain As SKColor = ColorMath.WithAlpha(ColorMath.Mix(surface.ShadowBase, brand.BrandPrimaryStrong, 0.06F), 76)
        Dim panelShellEffectsHeaderHighlight As SKColor = ColorMath.WithAlpha(ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimaryStrong, 0.12F), 120)

        Dim panelShellEffectsTheme As DRAVOLIOPanelShellEffectsTheme = New DRAVOLIOPanelShellEffectsTheme(
            panelShellEffectsClientTopGlow,
            panelShellEffectsClientDeepGlow,
            panelShellEffectsClientRadialGlow,
            panelShellEffectsClientGrain,
            panelShellEffectsHeaderHighlight)

        ' The eight sub-themes are passed positionally in the order the recipe constructor
        ' expects.
        Return New PanelShellThemeRecipe(
            panelShellSurfaceTheme,
            panelShellHeaderTheme,
            panelShellTextTheme,
            panelShellChromeTheme,
            panelShellBorderTheme,
            panelShellShadowTheme,
            panelShellDividerTheme,
            panelShellEffectsTheme)
    End Function
End Class
End Namespace
