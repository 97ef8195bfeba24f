' Derives a complete theme palette from one seed of base colors and a profile of tuning factors.
' Build is the only entry point, and the builders run in dependency order. Brand and neutral
' colors come first and feed the semantic, text and interaction sets. The acrylic surface set
' comes next, and the button-surface and background builders then read it. Nearly every derived
' color is moved toward another color in perceptual LCH and then clamped to a fixed lightness band
' and chroma band, so even extreme seeds stay inside predictable ranges.
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Theming
    Friend NotInheritable Class ThemeColorsFactory

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Produces a new ThemeColors on each call and keeps no state between calls. The only
        ''' shared inputs are the seed and the profile, which the builders read and never change.
        ''' </summary>
        Public Shared Function Build(seed As ThemeColorSeed, profile As ThemeDerivationProfile) As ThemeColors
            ' Both arguments are checked before any derivation starts, so a null can never surface
            ' later as a failure deep inside one of the builders.
            If seed Is Nothing Then Throw New ArgumentNullException(NameOf(seed))
            If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))

            ' Brand and neutrals are built only from the seed and the profile, while every later
            ' builder reads them. They therefore have to come first.
            Dim brand = BuildBrand(seed, profile)
            Dim neutrals = BuildNeutrals(seed, profile)
            ' Semantics reuses brand colors, either unchanged or as mix targets, so it needs brand
            ' but not neutrals.
            Dim semantic = BuildSemantics(seed, profile, brand)
            ' Text derives its secondary, muted and disabled shades from neutral surfaces and
            ' picks on-brand text against the brand primaries. It needs both of those sets.
            Dim text = BuildText(seed, brand, neutrals)
            ' The three interaction builders need semantic.Danger, so semantics must already
            ' exist. Only the first of them scales its pulls by the profile's intensity.
            Dim interaction = BuildInteraction(brand, neutrals, semantic, profile)
            Dim talNeutralInteraction = BuildTalNeutralInteraction(brand, neutrals, semantic, profile)
            Dim talPrimaryInteraction = BuildTalPrimaryInteraction(brand, neutrals, semantic, profile)
            ' Must come before the Tal, Dravolio and background builders, which take its SurfaceTop,
            ' SurfaceBot, borders, MaterialWash, ShadowBase and BackgroundColdTint.
            Dim surface = BuildSurface(seed, brand, neutrals, profile)
            ' Each button-surface set is built independently from the shared surface result. Their
            ' order among themselves is free.
            Dim talNeutralSurface = BuildTalNeutralSurface(seed, brand, neutrals, semantic, surface, profile)
            Dim talPrimarySurface = BuildTalPrimarySurface(seed, brand, neutrals, semantic, surface, profile)
            Dim dravolioNeutralSurface = BuildDravolioNeutralSurface(brand, neutrals, surface, profile)
            Dim dravolioPrimarySurface = BuildDravolioPrimarySurface(brand, neutrals, surface, profile)
            Dim dravolioSubtleSurface = BuildDravolioSubtleSurface(brand, neutrals, surface, profile)
            Dim backgroundDefault = BuildBackgroundDefault(brand, neutrals, surface, profile)
            Dim backgroundSecondary = BuildBackgroundSecondary(brand, neutrals, surface, profile)

            ' The constructor receives the fifteen sets in this fixed positional order, which must
            ' match the ThemeColors parameter order.
            Return New ThemeColors(
                brand,
                neutrals,
                semantic,
                text,
                interaction,
                talNeutralInteraction,
                talPrimaryInteraction,
                surface,
                talNeutralSurface,
                talPrimarySurface,
                dravolioNeutralSurface,
                dravolioPrimarySurface,
                dravolioSubtleSurface,
                backgroundDefault,
                backgroundSecondary)
        End Function

        ''' <summary>
        ''' Each brand color reads only raw seed values, never another derived brand color, so the
        ''' eight can be computed in any order.
        ''' </summary>
        Private Shared Function BuildBrand(seed As ThemeColorSeed, p As ThemeDerivationProfile) As IBrandTheme
            ' The primary is pulled toward the seed silver by the profile amount and then held to
            ' lightness 0.5–0.62 and chroma 0.035–0.095. With BrandTowardSilver at 0.1, it moves a
            ' tenth of the way toward silver before being clamped.
            Dim primary = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.Primary, seed.Silver, p.BrandTowardSilver),
                0.5F, 0.62F, 0.035F, 0.095F)
            ' The strong variant moves 0.02 further toward silver than the primary does, and its
            ' lower lightness band of 0.34–0.54 keeps it darker than the primary.
            Dim primaryStrong = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.PrimaryStrong, seed.Silver, p.BrandTowardSilver + 0.02F),
                0.34F, 0.54F, 0.035F, 0.105F)
            Dim primarySoft = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.PrimarySoft, seed.SilverSoft, p.BrandSoftTowardSilver),
                0.82F, 0.97F, 0.006F, 0.05F)
            Dim secondary = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.Secondary, seed.Silver, 0.08F),
                0.56F, 0.74F, 0.018F, 0.075F)
            Dim secondarySoft = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.SecondarySoft, seed.SilverSoft, 0.14F),
                0.8F, 0.93F, 0.008F, 0.045F)
            ' Silver is itself nudged 8% toward SecondarySoft, so changing that seed also slightly
            ' shifts the silver tone.
            Dim silver = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.Silver, seed.SecondarySoft, 0.08F),
                0.74F, 0.88F, 0.006F, 0.032F)
            ' The soft silver and the highlight go through SoftHighlight with the profile's cool
            ' hue, unlike the plain pulls above it, and are then clamped like every other brand
            ' color.
            Dim silverSoft = ThemeColorStyling.ConstrainPerceptual(
                ThemeColorStyling.SoftHighlight(seed.SilverSoft, 0.006F, 0.82F, p.CoolHueDegrees),
                0.9F, 0.985F, 0.004F, 0.024F)
            Dim highlight = ThemeColorStyling.ConstrainPerceptual(
                ThemeColorStyling.SoftHighlight(ColorMath.TowardPerceptualLch(seed.Highlight, seed.Silver, p.HighlightTowardSilver), 0.004F, 0.72F, p.CoolHueDegrees),
                0.56F, 0.8F, 0.016F, 0.07F)

            Return New BrandTheme(primary, primaryStrong, primarySoft, secondary, secondarySoft, silver, silverSoft, highlight)
        End Function

        ''' <summary>
        ''' Each neutral gets its own lightness band. The surfaces step down from 0.94–0.99 for
        ''' Neutral0 to 0.64–0.82 for Neutral3. MetallicSoft is the one neutral that goes through
        ''' SoftHighlight instead of ConstrainNeutral, though it shares the same chroma floor and
        ''' NeutralChromaMax cap.
        ''' </summary>
        Private Shared Function BuildNeutrals(seed As ThemeColorSeed, p As ThemeDerivationProfile) As INeutralTheme
            Return New NeutralTheme(
                ConstrainNeutral(seed.Neutral0, 0.94F, 0.99F, p),
                ConstrainNeutral(seed.Neutral1, 0.88F, 0.96F, p),
                ConstrainNeutral(seed.Neutral2, 0.8F, 0.91F, p),
                ConstrainNeutral(seed.Neutral3, 0.64F, 0.82F, p),
                ConstrainNeutral(seed.BorderSubtle, 0.82F, 0.93F, p),
                ConstrainNeutral(seed.BorderDefault, 0.68F, 0.84F, p),
                ConstrainNeutral(seed.BorderStrong, 0.48F, 0.7F, p),
                ThemeColorStyling.ConstrainPerceptual(ThemeColorStyling.SoftHighlight(seed.MetallicSoft, 0.008F, 0.84F, p.CoolHueDegrees), 0.93F, 0.99F, 0.004F, p.NeutralChromaMax),
                ConstrainNeutral(seed.MetallicEdge, 0.66F, 0.82F, p))
        End Function

        ''' <summary>
        ''' Several semantic slots pass brand colors through unchanged, namely the highlight and the
        ''' two strong and soft primaries. Editing those brand values therefore changes the
        ''' semantics too.
        ''' </summary>
        Private Shared Function BuildSemantics(seed As ThemeColorSeed, p As ThemeDerivationProfile, brand As IBrandTheme) As ISemanticTheme
            ' Two slots start from seed.TextPrimary, pulled 50% toward silver and 74% toward soft
            ' silver. The higher pull plus the brighter band of 0.68–0.86 keeps the second lighter
            ' than the first.
            Return New SemanticTheme(
                ThemeColorStyling.ConstrainPerceptual(seed.Success, 0.52F, 0.72F, 0.03F, 0.09F),
                ThemeColorStyling.ConstrainPerceptual(seed.Warning, 0.6F, 0.82F, 0.035F, 0.1F),
                BuildDangerSemantic(seed.Danger),
                brand.BrandHighlight,
                ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(seed.TextPrimary, brand.BrandSilver, 0.5F), 0.5F, 0.68F, 0.006F, 0.032F),
                ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(seed.TextPrimary, brand.BrandSilverSoft, 0.74F), 0.68F, 0.86F, 0.004F, 0.024F),
                ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(brand.BrandSecondary, brand.BrandHighlight, 0.36F), 0.58F, 0.82F, 0.018F, 0.075F),
                brand.BrandPrimaryStrong,
                brand.BrandPrimarySoft)
        End Function

        ''' <summary>
        ''' The danger seed is pulled 32% toward a fixed anchor color before clamping. Any danger
        ''' seed therefore lands near that anchor, and the clamp holds it to lightness 0.42–0.58 and
        ''' chroma 0.06–0.13.
        ''' </summary>
        Private Shared Function BuildDangerSemantic(seedDanger As SKColor) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seedDanger, SKColor.Parse("#B4232E"), 0.32F),
                0.42F, 0.58F, 0.06F, 0.13F)
        End Function

        ''' <summary>
        ''' Derives readable text colors. The dark primary is the reference, and each lighter role
        ''' moves from it toward a neutral surface.
        ''' </summary>
        Private Shared Function BuildText(seed As ThemeColorSeed, brand As IBrandTheme, neutrals As INeutralTheme) As ITextColorTheme
            ' The 0.16–0.3 lightness band forces primary text dark whatever seed.TextPrimary is,
            ' and the other text roles are derived from this clamped value rather than from the
            ' raw seed.
            Dim primary = ThemeColorStyling.ConstrainPerceptual(seed.TextPrimary, 0.16F, 0.3F, 0.006F, 0.04F)
            ' Secondary moves 42% toward Surface1 and muted moves 62%, so muted always sits closer
            ' to the surface. Their bands, 0.36–0.56 and 0.48–0.68, keep that ordering even after
            ' clamping.
            Dim secondary = ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(primary, neutrals.Surface1, 0.42F), 0.36F, 0.56F, 0.006F, 0.032F)
            Dim muted = ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(primary, neutrals.Surface1, 0.62F), 0.48F, 0.68F, 0.004F, 0.026F)
            ' Disabled text also gets alpha 210, so part of the background shows through it on top
            ' of the reduced lightness.
            Dim disabled = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(primary, neutrals.Surface2, 0.52F), 0.44F, 0.58F, 0.004F, 0.024F), 210)
            ' The last two entries are text colors for brand-filled areas. ChooseReadableText
            ' chooses black or white for BrandPrimary and for BrandPrimaryStrong separately, so
            ' the two can differ.
            Return New TextColorTheme(
                primary,
                secondary,
                muted,
                disabled,
                SKColors.White,
                ColorMath.ChooseReadableText(brand.BrandPrimary, SKColors.Black, SKColors.White),
                ColorMath.ChooseReadableText(brand.BrandPrimaryStrong, SKColors.Black, SKColors.White))
        End Function

        ''' <summary>
        ''' Builds the acrylic material set that the button-surface and background builders read.
        ''' The brand and metallic influence amounts come from the profile.
        ''' </summary>
        Private Shared Function BuildSurface(seed As ThemeColorSeed, brand As IBrandTheme, neutrals As INeutralTheme, p As ThemeDerivationProfile) As IAcrylicSurfaceTheme
            ' The hot background starts from the lightest neutral, softly tinted toward brand
            ' silver, and clamped to 0.93–0.99. It is the brightest surface tone here.
            Dim backgroundHot = ThemeColorStyling.ConstrainPerceptual(
                ThemeColorStyling.SoftHighlight(ColorMath.TowardPerceptualLch(neutrals.Surface0, brand.BrandSilverSoft, p.SurfaceBrandInfluence), 0.006F, 0.84F, p.CoolHueDegrees),
                0.93F, 0.99F, 0.004F, p.SurfaceChromaMax)
            Dim backgroundWash = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(ColorMath.MixPerceptualLch(neutrals.Surface1, brand.BrandSecondarySoft, p.SurfaceBrandInfluence), neutrals.MetallicSoft, p.SurfaceMetallicInfluence),
                0.86F, 0.96F, 0.006F, p.SurfaceChromaMax)
            Dim backgroundCold = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(ColorMath.MixPerceptualLch(neutrals.Surface2, brand.BrandSecondary, p.SurfaceBrandInfluence), neutrals.MetallicEdge, p.SurfaceMetallicInfluence),
                0.76F, 0.9F, 0.006F, p.SurfaceChromaMax)
            Dim borderInner = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.MetallicSoft, brand.BrandPrimarySoft, p.SurfaceBrandInfluence),
                0.88F, 0.97F, 0.004F, p.SurfaceChromaMax)
            Dim borderOuter = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.BorderDefault, brand.BrandPrimary, p.SurfaceBrandInfluence),
                0.64F, 0.82F, 0.008F, 0.045F)
            ' ShadowBase reads backgroundHot, so backgroundHot must be computed earlier in this
            ' method.
            Dim shadowBase = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.BorderSubtle, backgroundHot, 0.16F),
                0.8F, 0.94F, 0.004F, p.SurfaceChromaMax)
            ' The deep shadow starts from seed.ShadowBase, not from the shadowBase value above,
            ' and its 0.12–0.32 band keeps it dark.
            Dim shadowDeep = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.ShadowBase, brand.BrandPrimaryStrong, 0.1F),
                0.12F, 0.32F, 0.006F, 0.06F)
            Dim materialWash = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(brand.BrandSilverSoft, brand.BrandPrimarySoft, 0.18F),
                0.88F, 0.98F, 0.004F, p.SurfaceChromaMax)
            Return New AcrylicSurfaceTheme(backgroundHot, backgroundWash, backgroundCold, borderInner, borderOuter, shadowBase, shadowDeep, materialWash)
        End Function

        ''' <summary>
        ''' The first four states (hover, pressed, focus, selected) come from neutrals pulled toward
        ''' brand primaries. The next four come from the danger color, and the final layer is the
        ''' disabled fill.
        ''' </summary>
        Private Shared Function BuildInteraction(brand As IBrandTheme, neutrals As INeutralTheme, semantics As ISemanticTheme, p As ThemeDerivationProfile) As IInteractionTheme
            ' An intensity that is zero, negative, NaN or infinite falls back to 1, which gives
            ' the default tint and not an untinted result. For example, intensity 1.5 makes the
            ' hover pull 0.22 × 1.5 = 0.33.
            Dim strength = SafePositive(p.InteractionIntensity)
            ' The hover, focus and selected fills also get a base alpha, scaled by
            ' InteractionAlphaBoost. For example, a boost of 1.2 turns hover's 170 into 204 and
            ' pushes focus's 235 past 255, where it clamps.
            Dim hoverFill = WithProfileAlpha(ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.Surface1, brand.BrandPrimary, 0.22F * strength),
                0.82F, 0.96F, 0.01F, 0.06F), 170, p)
            Dim hoverRing = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.BorderDefault, brand.BrandPrimaryStrong, 0.42F * strength),
                0.42F, 0.68F, 0.02F, 0.09F)
            Dim pressedFill = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.Surface2, brand.BrandPrimary, 0.34F * strength),
                0.68F, 0.88F, 0.012F, 0.07F)
            Dim pressedRing = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.BorderStrong, brand.BrandPrimaryStrong, 0.3F * strength),
                0.32F, 0.56F, 0.02F, 0.09F)
            Dim focusFill = WithProfileAlpha(ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.Surface2, brand.BrandPrimary, 0.38F * strength),
                0.68F, 0.8F, 0.022F, 0.075F), 235, p)
            ' The focus ring and the selected fill use fixed pull amounts, so InteractionIntensity
            ' does not affect them.
            Dim focusRing = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(brand.BrandPrimary, brand.BrandPrimaryStrong, 0.22F),
                0.34F, 0.6F, 0.03F, 0.1F)
            Dim selectedFill = WithProfileAlpha(ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.Surface0, brand.BrandPrimarySoft, 0.24F),
                0.86F, 0.96F, 0.008F, 0.045F), 176, p)
            Dim selectedRing = semantics.FocusStrong
            ' In the four danger states, fills pull toward the darker anchor by 0.2, 0.28, 0.24
            ' and 0.18. Only the first ring is derived through DangerRing, the second is danger
            ' mixed with black at 0.12, and the last two use the danger color as is.
            Return New InteractionTheme(
                State(hoverFill, hoverRing),
                State(pressedFill, pressedRing),
                State(focusFill, focusRing),
                State(selectedFill, selectedRing),
                State(DangerFill(neutrals, semantics, 0.2F), DangerRing(neutrals, semantics, 0.36F)),
                State(DangerFill(neutrals, semantics, 0.28F), ColorMath.Mix(semantics.Danger, SKColors.Black, 0.12F)),
                State(DangerFill(neutrals, semantics, 0.24F), semantics.Danger),
                State(DangerFill(neutrals, semantics, 0.18F), semantics.Danger),
                New InteractionThemeLayer(True, BuildDisabledFill(neutrals)))
        End Function

        ''' <summary>
        ''' The disabled fill sits between Surface2 and BorderStrong, and its narrow chroma band of
        ''' 0.004–0.018 keeps it nearly grey. Alpha 155 then makes it translucent.
        ''' </summary>
        Private Shared Function BuildDisabledFill(neutrals As INeutralTheme) As SKColor
            Return ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.Surface2, neutrals.BorderStrong, 0.42F), 0.72F, 0.82F, 0.004F, 0.018F), 155)
        End Function

        ''' <summary>
        ''' The warm-classic flag returns a fixed palette for this variant. Otherwise every state
        ''' uses plain neutral pairs with no brand tint.
        ''' </summary>
        Private Shared Function BuildTalNeutralInteraction(brand As IBrandTheme, neutrals As INeutralTheme, semantics As ISemanticTheme, p As ThemeDerivationProfile) As IInteractionTheme
            If p.TalUsesWarmClassicSurface Then
                Return BuildWarmTalInteraction(neutrals, semantics)
            End If
            ' The pressed and focus states share the same Surface2 and BorderStrong pair here. The
            ' four danger states are identical in all three Tal interaction builders.
            Return New InteractionTheme(
                State(neutrals.Surface1, neutrals.BorderDefault),
                State(neutrals.Surface2, neutrals.BorderStrong),
                State(neutrals.Surface2, neutrals.BorderStrong),
                State(neutrals.Surface0, neutrals.BorderDefault),
                State(semantics.Danger, semantics.Danger),
                State(ColorMath.Mix(semantics.Danger, SKColors.Black, 0.1F), ColorMath.Mix(semantics.Danger, SKColors.Black, 0.18F)),
                State(semantics.Danger, semantics.Danger),
                State(ColorMath.Mix(semantics.Danger, SKColors.White, 0.08F), semantics.Danger),
                New InteractionThemeLayer(True, neutrals.BorderSubtle))
        End Function

        ''' <summary>
        ''' This builder never checks TalUsesWarmClassicSurface, so the warm flag changes only the
        ''' neutral Tal variant. Its states use plain Mix on brand colors with no perceptual clamp.
        ''' </summary>
        Private Shared Function BuildTalPrimaryInteraction(brand As IBrandTheme, neutrals As INeutralTheme, semantics As ISemanticTheme, p As ThemeDerivationProfile) As IInteractionTheme
            Return New InteractionTheme(
                State(ColorMath.Mix(brand.BrandPrimary, brand.BrandHighlight, 0.38F), brand.BrandPrimaryStrong),
                State(ColorMath.Mix(brand.BrandPrimaryStrong, SKColors.Black, 0.08F), ColorMath.Mix(brand.BrandPrimaryStrong, SKColors.Black, 0.18F)),
                State(ColorMath.Mix(brand.BrandPrimary, brand.BrandHighlight, 0.3F), ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimaryStrong, 0.28F)),
                State(ColorMath.Mix(brand.BrandPrimarySoft, brand.BrandHighlight, 0.26F), brand.BrandPrimary),
                State(semantics.Danger, semantics.Danger),
                State(ColorMath.Mix(semantics.Danger, SKColors.Black, 0.1F), ColorMath.Mix(semantics.Danger, SKColors.Black, 0.18F)),
                State(semantics.Danger, semantics.Danger),
                State(ColorMath.Mix(semantics.Danger, SKColors.White, 0.08F), semantics.Danger),
                New InteractionThemeLayer(True, neutrals.BorderSubtle))
        End Function

        ''' <summary>
        ''' Both background palettes read the finished surface set. This default palette scales its
        ''' first two pulls by BackgroundBrandInfluence.
        ''' </summary>
        Private Shared Function BuildBackgroundDefault(brand As IBrandTheme, neutrals As INeutralTheme, surface As IAcrylicSurfaceTheme, p As ThemeDerivationProfile) As IBackgroundPaletteTheme
            Dim machinedGlass = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.Surface1, surface.BackgroundColdTint, p.BackgroundBrandInfluence),
                0.88F, 0.98F, 0.004F, p.SurfaceChromaMax)
            ' agedMetal reverses the machinedGlass direction. It starts from the cold tint and
            ' pulls toward the soft secondary by the same profile amount.
            Dim agedMetal = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(surface.BackgroundColdTint, brand.BrandSecondarySoft, p.BackgroundBrandInfluence),
                0.86F, 0.96F, 0.006F, 0.04F)
            Dim machinedGlassSecondary = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(surface.MaterialWash, brand.BrandSilverSoft, 0.08F),
                0.88F, 0.97F, 0.004F, p.SurfaceChromaMax)
            ' polishedSteel starts from the surface ShadowBase, and its 0.12–0.34 band makes it
            ' the only dark member of the palette.
            Dim polishedSteel = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(surface.ShadowBase, brand.BrandPrimaryStrong, 0.18F),
                0.12F, 0.34F, 0.008F, 0.07F)
            Return New BackgroundPaletteTheme(machinedGlass, agedMetal, machinedGlassSecondary, polishedSteel)
        End Function

        ''' <summary>
        ''' The secondary palette uses fixed pull amounts where the default one uses the profile.
        ''' Its bands sit slightly lower and wider, and the steel tone moves further toward the
        ''' strong primary, 0.22 against 0.18.
        ''' </summary>
        Private Shared Function BuildBackgroundSecondary(brand As IBrandTheme, neutrals As INeutralTheme, surface As IAcrylicSurfaceTheme, p As ThemeDerivationProfile) As IBackgroundPaletteTheme
            Dim machinedGlass = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.Surface2, brand.BrandSilverSoft, 0.1F),
                0.82F, 0.94F, 0.004F, p.SurfaceChromaMax)
            Dim agedMetal = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(brand.BrandSecondarySoft, surface.BackgroundColdTint, 0.18F),
                0.8F, 0.92F, 0.006F, 0.045F)
            Dim machinedGlassSecondary = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.MetallicSoft, surface.MaterialWash, 0.14F),
                0.84F, 0.95F, 0.004F, p.SurfaceChromaMax)
            Dim polishedSteel = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(surface.ShadowBase, brand.BrandPrimaryStrong, 0.22F),
                0.14F, 0.36F, 0.01F, 0.075F)
            Return New BackgroundPaletteTheme(machinedGlass, agedMetal, machinedGlassSecondary, polishedSteel)
        End Function

        ''' <summary>
        ''' The neutral Dravolio button mixes surface tones with brand and neutral colors. Only the
        ''' gloss alpha and the dark mix amount, which is 0.24 × DravolioButtonContrast, depend on
        ''' the profile, so a contrast of 1 mixes 24% toward black.
        ''' </summary>
        Private Shared Function BuildDravolioNeutralSurface(brand As IBrandTheme, neutrals As INeutralTheme, surface As IAcrylicSurfaceTheme, p As ThemeDerivationProfile) As ButtonSurfaceTheme
            ' Gloss alpha is 140 × DravolioButtonGloss, clamped to 0–255. A gloss of 1 gives 140, and 2
            ' gives 280, which clamps to 255.
            Return New ButtonSurfaceTheme(
                ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.32F),
                ColorMath.Mix(surface.SurfaceBot, brand.BrandSecondarySoft, 0.22F),
                ColorMath.Mix(surface.BorderOuter, neutrals.BorderStrong, 0.44F),
                ColorMath.Mix(surface.BorderInner, SKColors.White, 0.44F),
                SKColors.White.WithAlpha(ClampByte(140F * p.DravolioButtonGloss)),
                ColorMath.Mix(neutrals.BorderStrong, SKColors.Black, 0.24F * p.DravolioButtonContrast).WithAlpha(90),
                ColorMath.Mix(surface.MaterialWash, brand.BrandPrimarySoft, 0.14F).WithAlpha(38),
                ColorMath.Mix(brand.BrandSilverSoft, surface.SurfaceTop, 0.68F).WithAlpha(30),
                ColorMath.Mix(SKColors.White, brand.BrandSilverSoft, 0.04F).WithAlpha(56))
        End Function

        ''' <summary>
        ''' Builds an enamel look from boosted-chroma brand primaries. Every entry after the first
        ''' two is a white or black mix of enamelTop or enamelStrong at a fixed alpha.
        ''' </summary>
        Private Shared Function BuildDravolioPrimarySurface(brand As IBrandTheme, neutrals As INeutralTheme, surface As IAcrylicSurfaceTheme, p As ThemeDerivationProfile) As ButtonSurfaceTheme
            ' Chroma is scaled by 1.65 and then clamped back into 0.055–0.14, so for an already
            ' saturated primary the cap, not the scale, decides the result.
            Dim enamel = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.ScaleChromaPerceptual(brand.BrandPrimary, 1.65F),
                0.52F, 0.68F, 0.055F, 0.14F)
            Dim enamelStrong = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.ScaleChromaPerceptual(brand.BrandPrimaryStrong, 1.55F),
                0.36F, 0.52F, 0.055F, 0.14F)
            ' enamelTop is the enamel lightened 34% toward white, and enamelBot sits 48% of the
            ' way from enamel to enamelStrong. Together they form the light top and darker bottom
            ' pair.
            Dim enamelTop = ColorMath.Mix(enamel, SKColors.White, 0.34F)
            Dim enamelBot = ColorMath.Mix(enamel, enamelStrong, 0.48F)
            Return New ButtonSurfaceTheme(
                enamelTop,
                enamelBot,
                ColorMath.Mix(enamelStrong, SKColors.Black, 0.22F).WithAlpha(218),
                ColorMath.Mix(enamelTop, SKColors.White, 0.42F).WithAlpha(218),
                SKColors.White.WithAlpha(138),
                ColorMath.Mix(enamelStrong, SKColors.Black, 0.22F).WithAlpha(78),
                ColorMath.Mix(enamelTop, SKColors.White, 0.18F).WithAlpha(34),
                ColorMath.Mix(enamelTop, SKColors.White, 0.18F).WithAlpha(42),
                SKColors.White.WithAlpha(54))
        End Function

        ''' <summary>
        ''' The subtle button stays close to the neutral surfaces, with a light brand-silver tint
        ''' only on the inner border and the overlay layers. It takes no profile values.
        ''' </summary>
        Private Shared Function BuildDravolioSubtleSurface(brand As IBrandTheme, neutrals As INeutralTheme, surface As IAcrylicSurfaceTheme, p As ThemeDerivationProfile) As ButtonSurfaceTheme
            Return New ButtonSurfaceTheme(
                ColorMath.Mix(neutrals.Surface0, surface.SurfaceTop, 0.72F),
                ColorMath.Mix(neutrals.Surface2, surface.SurfaceBot, 0.32F),
                ColorMath.Mix(neutrals.BorderDefault, surface.BorderOuter, 0.46F),
                ColorMath.Mix(SKColors.White, brand.BrandSilverSoft, 0.34F),
                SKColors.White.WithAlpha(108),
                ColorMath.Mix(neutrals.BorderStrong, SKColors.Black, 0.18F).WithAlpha(66),
                ColorMath.Mix(surface.MaterialWash, brand.BrandSilverSoft, 0.18F).WithAlpha(30),
                ColorMath.Mix(SKColors.White, surface.SurfaceTop, 0.5F).WithAlpha(24),
                ColorMath.Mix(SKColors.White, brand.BrandSilverSoft, 0.03F).WithAlpha(40))
        End Function

        ''' <summary>
        ''' The warm flag selects a fixed palette of parsed colors and ignores the seed and brand
        ''' entirely. Otherwise the surface set is reused directly with only alpha changes.
        ''' </summary>
        Private Shared Function BuildTalNeutralSurface(seed As ThemeColorSeed, brand As IBrandTheme, neutrals As INeutralTheme, semantics As ISemanticTheme, surface As IAcrylicSurfaceTheme, p As ThemeDerivationProfile) As ButtonSurfaceTheme
            ' This check and the one in BuildTalNeutralInteraction must stay in step so that the
            ' warm surface and its warm interaction states appear together.
            If p.TalUsesWarmClassicSurface Then
                Return New ButtonSurfaceTheme(
                    SKColor.Parse("#EEE8E1"),
                    SKColor.Parse("#C7B8A8"),
                    SKColor.Parse("#675445").WithAlpha(210),
                    SKColor.Parse("#FCF6EE").WithAlpha(210),
                    SKColor.Parse("#FFFDF8").WithAlpha(110),
                    SKColor.Parse("#392E26").WithAlpha(44),
                    SKColor.Parse("#E2D7CC").WithAlpha(26),
                    SKColor.Parse("#F5EEE6").WithAlpha(12),
                    SKColor.Parse("#FFFFFF").WithAlpha(32))
            End If
            ' These entries are surface colors passed through unchanged or with alpha set. Their
            ' tone therefore follows any change to BuildSurface.
            Return New ButtonSurfaceTheme(
                surface.SurfaceTop,
                surface.SurfaceBot,
                surface.BorderOuter.WithAlpha(210),
                SKColors.White.WithAlpha(228),
                SKColors.White.WithAlpha(124),
                neutrals.BorderStrong.WithAlpha(38),
                surface.MaterialWash.WithAlpha(26),
                surface.SurfaceTop.WithAlpha(14),
                SKColors.White.WithAlpha(32))
        End Function

        ''' <summary>
        ''' Same recipe as the Dravolio primary surface, with a slightly higher lightness cap and
        ''' different mix and alpha amounts.
        ''' </summary>
        Private Shared Function BuildTalPrimarySurface(seed As ThemeColorSeed, brand As IBrandTheme, neutrals As INeutralTheme, semantics As ISemanticTheme, surface As IAcrylicSurfaceTheme, p As ThemeDerivationProfile) As ButtonSurfaceTheme
            ' The enamel band here tops out at 0.7 rather than 0.68, and enamelStrong may go down
            ' to lightness 0.34.
            Dim enamel = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.ScaleChromaPerceptual(brand.BrandPrimary, 1.65F),
                0.52F, 0.7F, 0.055F, 0.14F)
            Dim enamelStrong = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.ScaleChromaPerceptual(brand.BrandPrimaryStrong, 1.55F),
                0.34F, 0.52F, 0.055F, 0.14F)
            ' enamelTop lightens 38% toward white, compared with 34% in the Dravolio version, and
            ' enamelBot takes less of the strong tone, 42% compared with 48%.
            Dim enamelTop = ColorMath.Mix(enamel, SKColors.White, 0.38F)
            Dim enamelBot = ColorMath.Mix(enamel, enamelStrong, 0.42F)
            Return New ButtonSurfaceTheme(
                enamelTop,
                enamelBot,
                ColorMath.Mix(enamelStrong, SKColors.Black, 0.2F).WithAlpha(212),
                ColorMath.Mix(enamelTop, SKColors.White, 0.48F).WithAlpha(224),
                SKColors.White.WithAlpha(132),
                ColorMath.Mix(enamelStrong, SKColors.Black, 0.18F).WithAlpha(48),
                ColorMath.Mix(enamelTop, SKColors.White, 0.2F).WithAlpha(28),
                ColorMath.Mix(enamelTop, SKColors.White, 0.22F).WithAlpha(18),
                SKColors.White.WithAlpha(42))
        End Function


        ''' <summary>
        ''' The four non-danger states use fixed parsed colors rather than derived ones. The danger
        ''' states and the border layer still come from the derived theme.
        ''' </summary>
        Private Shared Function BuildWarmTalInteraction(neutrals As INeutralTheme, semantics As ISemanticTheme) As IInteractionTheme
            Return New InteractionTheme(
                State(SKColor.Parse("#8A674B"), SKColor.Parse("#7A5B42")),
                State(SKColor.Parse("#6E4F36"), SKColor.Parse("#5E442F")),
                State(SKColor.Parse("#9B7557"), SKColor.Parse("#866348")),
                State(SKColor.Parse("#A88463"), SKColor.Parse("#8F6D50")),
                State(semantics.Danger, semantics.Danger),
                State(ColorMath.Mix(semantics.Danger, SKColors.Black, 0.1F), ColorMath.Mix(semantics.Danger, SKColors.Black, 0.18F)),
                State(semantics.Danger, semantics.Danger),
                State(ColorMath.Mix(semantics.Danger, SKColors.White, 0.08F), semantics.Danger),
                New InteractionThemeLayer(True, neutrals.BorderSubtle))
        End Function

        ''' <summary>
        ''' Wraps a fill and a ring as two enabled layers. Every state built in this class is
        ''' enabled, so none of them can be switched off here.
        ''' </summary>
        Private Shared Function State(fill As SKColor, ring As SKColor) As MelneZaThemeState
            Return New MelneZaThemeState(New InteractionThemeLayer(True, fill), New InteractionThemeLayer(True, ring))
        End Function

        ''' <summary>
        ''' Pulls danger toward a darker fixed anchor by the given amount and clamps it to lightness
        ''' 0.46–0.62, so larger amounts give darker fills only within that band.
        ''' </summary>
        Private Shared Function DangerFill(neutrals As INeutralTheme, semantics As ISemanticTheme, amount As Single) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(semantics.Danger, SKColor.Parse("#8F1D28"), amount), 0.46F, 0.62F, 0.055F, 0.13F)
        End Function

        ''' <summary>
        ''' Uses a darker anchor and a lower band, 0.34–0.5, than DangerFill, so for the same source
        ''' a danger ring comes out darker than its fill.
        ''' </summary>
        Private Shared Function DangerRing(neutrals As INeutralTheme, semantics As ISemanticTheme, amount As Single) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(ColorMath.TowardPerceptualLch(semantics.Danger, SKColor.Parse("#6F111B"), amount), 0.34F, 0.5F, 0.06F, 0.14F)
        End Function

        ''' <summary>
        ''' All neutrals share a chroma floor of 0.004 and the profile's NeutralChromaMax cap, so
        ''' only the lightness band differs from one neutral to the next.
        ''' </summary>
        Private Shared Function ConstrainNeutral(c As SKColor, minL As Single, maxL As Single, p As ThemeDerivationProfile) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(c, minL, maxL, 0.004F, p.NeutralChromaMax)
        End Function

        ''' <summary>
        ''' A boost of 0 or NaN gives fully transparent colors through ClampByte, and large boosts
        ''' saturate at 255.
        ''' </summary>
        Private Shared Function WithProfileAlpha(c As SKColor, alpha As Integer, p As ThemeDerivationProfile) As SKColor
            Return c.WithAlpha(ClampByte(alpha * p.InteractionAlphaBoost))
        End Function

        ''' <summary>
        ''' Converts a scaled alpha to a byte without overflow. Values at or below 0 and NaN or
        ''' infinite values give 0, and values at or above 255 give 255.
        ''' </summary>
        Private Shared Function ClampByte(v As Single) As Byte
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0
            If v <= 0F Then Return 0
            If v >= 255F Then Return 255
            ' Math.Round uses banker's rounding by default, so 126.5 becomes 126 and 127.5 becomes
            ' 128.
            Return CByte(Math.Round(v))
        End Function

        ''' <summary>
        ''' Unlike ClampByte, invalid or non-positive input falls back to the neutral multiplier 1
        ''' rather than 0, so a bad intensity leaves the pulls at their base amounts.
        ''' </summary>
        Private Shared Function SafePositive(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0F Then Return 1F
            Return v
        End Function
    End Class
End Namespace
