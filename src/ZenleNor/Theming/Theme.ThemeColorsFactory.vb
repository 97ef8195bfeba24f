' Derives a complete set of SkiaSharp theme colors from a seed palette and a derivation profile.
' Build calls a fixed chain of private builders. Brand and neutral colors come straight from the
' seed. Semantic, text and interaction colors then read the finished brand and neutral themes. A
' foundation surface theme mixes those, and the button surfaces and background palettes are built
' last from it. Most derived colors pass through ThemeColorStyling.ConstrainPerceptual with two
' pairs of bounds; the first pair sits where ConstrainNeutral passes its minL and maxL. The
' profile supplies tuning factors, and one flag swaps the Tal neutral surface and interaction for
' fixed parsed colors.
Imports SkiaSharp
Imports ZenleNor.Values

Namespace ZenleNor.Theming
    ''' <summary>
    ''' Shared-only factory. The private constructor prevents instances, and Build is the only
    ''' member visible outside the class.
    ''' </summary>
    Friend NotInheritable Class ThemeColorsFactory
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Validates both arguments, then builds each sub-theme in dependency order. All fifteen
        ''' results go to the ThemeColors constructor in a fixed positional order.
        ''' </summary>
        Friend Shared Function Build(seed As ThemeColorSeed, profile As ThemeDerivationProfile) As ThemeColors
            ' Both null checks run before any builder, because the builders read seed and profile
            ' members without checking them.
            If seed Is Nothing Then Throw New ArgumentNullException(NameOf(seed))
            If profile Is Nothing Then Throw New ArgumentNullException(NameOf(profile))

            ' Brand and neutrals depend only on the seed and profile, so they come first. Later
            ' steps read their finished properties rather than the raw seed.
            Dim brand As IMASBrandTheme = BuildBrand(seed, profile)
            Dim neutrals As IMASNeutralTheme = BuildNeutrals(seed, profile)
            ' Semantics must follow BuildBrand because it reuses the brand highlight, primary
            ' strong and primary soft, and blends brand silvers and secondary.
            Dim semantics As IMASSemanticTheme = BuildSemantics(seed, profile, brand)
            ' Text derives secondary, muted and disabled from its own constrained primary by
            ' pulling toward neutral surfaces. Its readable-text picks are tested against the
            ' brand primaries.
            Dim text As IMASTextColorTheme = BuildText(seed, brand, neutrals)
            ' All three interaction themes read semantics.Danger, and the first also reads
            ' semantics.FocusStrong, so they must run after BuildSemantics.
            Dim interaction As IMelneZaTheme = BuildInteraction(brand, neutrals, semantics, profile)
            Dim talNeutralInteraction As IMelneZaTheme = BuildTalNeutralInteraction(brand, neutrals, semantics, profile)
            Dim talPrimaryInteraction As IMelneZaTheme = BuildTalPrimaryInteraction(brand, neutrals, semantics, profile)
            ' The foundation surface must exist before the button surfaces and background palettes
            ' that read its SurfaceTop, SurfaceBot, BorderOuter, MaterialWash, ShadowBase or
            ' BackgroundColdTint.
            Dim surface As IMASFoundationSurfaceTheme = BuildSurface(seed, brand, neutrals, profile)
            ' When the profile's warm flag is set, the Tal neutral surface returns fixed parsed
            ' colors instead of derived ones; see BuildTalNeutralSurface.
            Dim talNeutralSurface As DRAVOLIOButtonSurfaceTheme = BuildTalNeutralSurface(seed, brand, neutrals, semantics, surface, profile)
            Dim talPrimarySurface As DRAVOLIOButtonSurfaceTheme = BuildTalPrimarySurface(seed, brand, neutrals, semantics, surface, profile)
            ' The primary Dravolio surface is driven by chroma-boosted brand primaries. The
            ' neutral and subtle ones are mixes of neutrals, brand colors and the foundation
            ' surface.
            Dim dravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme = BuildDravolioNeutralSurface(brand, neutrals, surface, profile)
            Dim dravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme = BuildDravolioPrimarySurface(brand, neutrals, surface, profile)
            Dim dravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme = BuildDravolioSubtleSurface(brand, neutrals, surface, profile)
            ' Default and secondary backgrounds share a four-slot layout but use different
            ' sources, pull amounts and bounds.
            Dim backgroundDefault As IMASBackgroundPaletteTheme = BuildBackgroundDefault(brand, neutrals, surface, profile)
            Dim backgroundSecondary As IMASBackgroundPaletteTheme = BuildBackgroundSecondary(brand, neutrals, surface, profile)

            ' Argument order must match the ThemeColors constructor. Three IMelneZaTheme values
            ' and five button surfaces sit side by side with the same types, so a swap would still
            ' compile.
            Return New ThemeColors(
                brand,
                neutrals,
                semantics,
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
        ''' Builds eight brand colors. Most seeds are first pulled toward a silver reference in
        ''' perceptual LCh, then bounded. Strong variants get lower first-pair bounds and soft
        ''' variants higher ones than their base color.
        ''' </summary>
        Private Shared Function BuildBrand(seed As ThemeColorSeed, p As ThemeDerivationProfile) As IMASBrandTheme
            ' Primary is pulled toward seed.Silver by p.BrandTowardSilver, then held to 0.5–0.62
            ' on the first pair with a 0.035 floor on the second.
            Dim primary As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.Primary, seed.Silver, p.BrandTowardSilver),
                0.5F,
                0.62F,
                0.035F,
                0.095F)
            ' Adds 0.02 to the silver pull used for primary. For example, BrandTowardSilver 0.1
            ' gives 0.12 here.
            Dim primaryStrong As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.PrimaryStrong, seed.Silver, p.BrandTowardSilver + 0.02F),
                0.34F,
                0.54F,
                0.035F,
                0.105F)
            ' Soft variants pull toward SilverSoft using the separate factor
            ' p.BrandSoftTowardSilver rather than BrandTowardSilver.
            Dim primarySoft As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.PrimarySoft, seed.SilverSoft, p.BrandSoftTowardSilver),
                0.82F,
                0.97F,
                0.006F,
                0.05F)
            ' Secondary and secondary soft use fixed pulls (0.08 and 0.14) that the profile cannot
            ' change.
            Dim secondary As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.Secondary, seed.Silver, 0.08F),
                0.56F,
                0.74F,
                0.018F,
                0.075F)
            Dim secondarySoft As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.SecondarySoft, seed.SilverSoft, 0.14F),
                0.8F,
                0.93F,
                0.008F,
                0.045F)
            ' Silver runs the other way from the pulls above: seed.Silver is nudged toward
            ' seed.SecondarySoft by 0.08 before bounding.
            Dim silver As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.Silver, seed.SecondarySoft, 0.08F),
                0.74F,
                0.88F,
                0.006F,
                0.032F)
            ' SilverSoft is shaped by SoftHighlight with the profile's cool hue before bounding.
            ' The highlight below runs three steps in order: silver pull, SoftHighlight, then the
            ' constraint.
            Dim silverSoft As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ThemeColorStyling.SoftHighlight(seed.SilverSoft, 0.006F, 0.82F, p.CoolHueDegrees),
                0.9F,
                0.985F,
                0.004F,
                0.024F)
            Dim highlight As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ThemeColorStyling.SoftHighlight(
                    ColorMath.TowardPerceptualLch(seed.Highlight, seed.Silver, p.HighlightTowardSilver),
                    0.004F,
                    0.72F,
                    p.CoolHueDegrees),
                0.56F,
                0.8F,
                0.016F,
                0.07F)

            ' BrandTheme takes these positionally: primary, strong, soft, secondary, secondary
            ' soft, silver, silver soft, highlight.
            Return New BrandTheme(primary, primaryStrong, primarySoft, secondary, secondarySoft, silver, silverSoft, highlight)
        End Function

        ''' <summary>
        ''' Surfaces 0–3 get descending first-pair windows, from 0.94–0.99 down to 0.64–0.82.
        ''' Borders go subtle, default, strong from light to dark. All except MetallicSoft use
        ''' ConstrainNeutral. MetallicSoft alone is shaped by SoftHighlight and bounded inline,
        ''' though with the same 0.004 floor and p.NeutralChromaMax.
        ''' </summary>
        Private Shared Function BuildNeutrals(seed As ThemeColorSeed, p As ThemeDerivationProfile) As IMASNeutralTheme
            Return New NeutralTheme(
                ConstrainNeutral(seed.Neutral0, 0.94F, 0.99F, p),
                ConstrainNeutral(seed.Neutral1, 0.88F, 0.96F, p),
                ConstrainNeutral(seed.Neutral2, 0.8F, 0.91F, p),
                ConstrainNeutral(seed.Neutral3, 0.64F, 0.82F, p),
                ConstrainNeutral(seed.BorderSubtle, 0.82F, 0.93F, p),
                ConstrainNeutral(seed.BorderDefault, 0.68F, 0.84F, p),
                ConstrainNeutral(seed.BorderStrong, 0.48F, 0.7F, p),
                ThemeColorStyling.ConstrainPerceptual(
                    ThemeColorStyling.SoftHighlight(seed.MetallicSoft, 0.008F, 0.84F, p.CoolHueDegrees),
                    0.93F,
                    0.99F,
                    0.004F,
                    p.NeutralChromaMax),
                ConstrainNeutral(seed.MetallicEdge, 0.66F, 0.82F, p))
        End Function

        ''' <summary>
        ''' Success and warning are only constrained, and danger is pulled toward a fixed reference.
        ''' The remaining six reuse or blend brand colors, including two tones made by pulling
        ''' TextPrimary toward the brand silvers.
        ''' </summary>
        Private Shared Function BuildSemantics(seed As ThemeColorSeed, p As ThemeDerivationProfile, brand As IMASBrandTheme) As IMASSemanticTheme
            Return New SemanticTheme(
                ThemeColorStyling.ConstrainPerceptual(seed.Success, 0.52F, 0.72F, 0.03F, 0.09F),
                ThemeColorStyling.ConstrainPerceptual(seed.Warning, 0.6F, 0.82F, 0.035F, 0.1F),
                BuildDangerSemantic(seed.Danger),
                brand.BrandHighlight,
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(seed.TextPrimary, brand.BrandSilver, 0.5F),
                    0.5F,
                    0.68F,
                    0.006F,
                    0.032F),
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(seed.TextPrimary, brand.BrandSilverSoft, 0.74F),
                    0.68F,
                    0.86F,
                    0.004F,
                    0.024F),
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(brand.BrandSecondary, brand.BrandHighlight, 0.36F),
                    0.58F,
                    0.82F,
                    0.018F,
                    0.075F),
                brand.BrandPrimaryStrong,
                brand.BrandPrimarySoft)
        End Function

        ''' <summary>
        ''' Danger is pulled toward a fixed parsed color by 0.32 and then bounded. Its second-pair
        ''' floor of 0.06 is the highest among the semantic colors.
        ''' </summary>
        Private Shared Function BuildDangerSemantic(seedDanger As SKColor) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seedDanger, SKColor.Parse("#B4232E"), 0.32F),
                0.42F,
                0.58F,
                0.06F,
                0.13F)
        End Function

        ''' <summary>
        ''' Text primary is the seed TextPrimary bounded to a low first-pair window (0.16–0.3). The
        ''' other text shades derive from this constrained value, not the raw seed.
        ''' </summary>
        Private Shared Function BuildText(seed As ThemeColorSeed, brand As IMASBrandTheme, neutrals As IMASNeutralTheme) As IMASTextColorTheme
            Dim primary As SKColor = ThemeColorStyling.ConstrainPerceptual(seed.TextPrimary, 0.16F, 0.3F, 0.006F, 0.04F)
            ' Secondary pulls 0.42 toward Surface1 and muted pulls 0.62, so muted sits further
            ' from primary. Each then gets its own window.
            Dim secondary As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(primary, neutrals.Surface1, 0.42F),
                0.36F,
                0.56F,
                0.006F,
                0.032F)
            Dim muted As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(primary, neutrals.Surface1, 0.62F),
                0.48F,
                0.68F,
                0.004F,
                0.026F)
            ' Disabled pulls 0.52 toward Surface2 instead of Surface1. After bounding, it is given
            ' alpha 210, passed as a Single.
            Dim disabled As SKColor = ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(primary, neutrals.Surface2, 0.52F),
                0.44F,
                0.58F,
                0.004F,
                0.024F), 210F)

            ' The last three slots are fixed white and two ChooseReadableText picks between black
            ' and white, evaluated against BrandPrimary and BrandPrimaryStrong.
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
        ''' Builds the foundation surface. The first five colors start from a neutral and are pulled
        ''' toward a brand color by p.SurfaceBrandInfluence. Bottom and outer border are then also
        ''' pulled toward a metallic neutral by p.SurfaceMetallicInfluence. Most entries are capped
        ''' at p.SurfaceChromaMax on the second pair.
        ''' </summary>
        Private Shared Function BuildSurface(seed As ThemeColorSeed, brand As IMASBrandTheme, neutrals As IMASNeutralTheme, p As ThemeDerivationProfile) As IMASFoundationSurfaceTheme
            Dim surfaceTop As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ThemeColorStyling.SoftHighlight(
                    ColorMath.TowardPerceptualLch(neutrals.Surface0, brand.BrandSilverSoft, p.SurfaceBrandInfluence),
                    0.006F,
                    0.84F,
                    p.CoolHueDegrees),
                0.93F,
                0.99F,
                0.004F,
                p.SurfaceChromaMax)
            ' Two stages: MixPerceptualLch with BrandSecondarySoft first, then TowardPerceptualLch
            ' toward MetallicSoft. Swapping them changes which influence acts on which source.
            Dim surfaceBottom As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(
                    ColorMath.MixPerceptualLch(neutrals.Surface1, brand.BrandSecondarySoft, p.SurfaceBrandInfluence),
                    neutrals.MetallicSoft,
                    p.SurfaceMetallicInfluence),
                0.86F,
                0.96F,
                0.006F,
                p.SurfaceChromaMax)
            Dim borderOuter As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(
                    ColorMath.MixPerceptualLch(neutrals.Surface2, brand.BrandSecondary, p.SurfaceBrandInfluence),
                    neutrals.MetallicEdge,
                    p.SurfaceMetallicInfluence),
                0.76F,
                0.9F,
                0.006F,
                p.SurfaceChromaMax)
            Dim materialWash As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.MetallicSoft, brand.BrandPrimarySoft, p.SurfaceBrandInfluence),
                0.88F,
                0.97F,
                0.004F,
                p.SurfaceChromaMax)
            ' Inner border uses a fixed second-pair ceiling of 0.045 rather than
            ' p.SurfaceChromaMax, so a large profile value does not reach it.
            Dim borderInner As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.BorderDefault, brand.BrandPrimary, p.SurfaceBrandInfluence),
                0.64F,
                0.82F,
                0.008F,
                0.045F)
            ' Reads the local surfaceTop, so it must stay below that declaration. It pulls
            ' BorderSubtle 0.16 toward it.
            Dim sectionStroke As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.BorderSubtle, surfaceTop, 0.16F),
                0.8F,
                0.94F,
                0.004F,
                p.SurfaceChromaMax)
            ' Shadow base starts from seed.ShadowBase with a low first-pair window (0.12–0.32) and
            ' a slight 0.1 pull toward BrandPrimaryStrong.
            Dim shadowBase As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(seed.ShadowBase, brand.BrandPrimaryStrong, 0.1F),
                0.12F,
                0.32F,
                0.006F,
                0.06F)
            ' The cold tint comes only from brand colors. It later feeds both background palettes
            ' through surface.BackgroundColdTint.
            Dim backgroundColdTint As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(brand.BrandSilverSoft, brand.BrandPrimarySoft, 0.18F),
                0.88F,
                0.98F,
                0.004F,
                p.SurfaceChromaMax)

            ' Constructor order: top, bottom, outer border, material wash, inner border, section
            ' stroke, shadow base, cold tint.
            Return New DRAVOLIOFoundationSurfaceTheme(
                surfaceTop,
                surfaceBottom,
                borderOuter,
                materialWash,
                borderInner,
                sectionStroke,
                shadowBase,
                backgroundColdTint)
        End Function

        ''' <summary>
        ''' Main interaction theme: four brand-tinted states (idle, hover, pressed, selected, after
        ''' the locals), four danger-based states and a disabled layer. Idle and hover pulls, plus
        ''' the pressed fill pull, scale with the sanitized intensity. The pressed ring and selected
        ''' fill use fixed amounts.
        ''' </summary>
        Private Shared Function BuildInteraction(
            brand As IMASBrandTheme,
            neutrals As IMASNeutralTheme,
            semantics As IMASSemanticTheme,
            p As ThemeDerivationProfile) As IMelneZaTheme

            ' SafePositive maps zero, negative, NaN or infinite intensity to 1. Intensity 0
            ' therefore gives the base pulls (0.22 for idle fill) rather than none, while 1.5
            ' gives 0.33.
            Dim intensity As Single = SafePositive(p.InteractionIntensity)
            ' Idle fill alpha is 170 scaled by p.InteractionAlphaBoost and clamped. For example,
            ' boost 1.2 gives 204.
            Dim idleFill As SKColor = WithProfileAlpha(ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.Surface1, brand.BrandPrimary, 0.22F * intensity),
                0.82F,
                0.96F,
                0.01F,
                0.06F), 170, p)
            Dim idleRing As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.BorderDefault, brand.BrandPrimaryStrong, 0.42F * intensity),
                0.42F,
                0.68F,
                0.02F,
                0.09F)
            ' Hover starts from Surface2 and BorderStrong, one step darker than idle's Surface1
            ' and BorderDefault, with a larger fill pull (0.34 vs 0.22).
            Dim hoverFill As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.Surface2, brand.BrandPrimary, 0.34F * intensity),
                0.68F,
                0.88F,
                0.012F,
                0.07F)
            Dim hoverRing As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.BorderStrong, brand.BrandPrimaryStrong, 0.3F * intensity),
                0.32F,
                0.56F,
                0.02F,
                0.09F)
            ' Pressed fill starts at alpha 235, so a boost of 1.09 already hits the clamp (235 ×
            ' 1.09 ≈ 256, giving 255).
            Dim pressedFill As SKColor = WithProfileAlpha(ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.Surface2, brand.BrandPrimary, 0.38F * intensity),
                0.68F,
                0.8F,
                0.022F,
                0.075F), 235, p)
            ' The pressed ring ignores intensity: it is a fixed 0.22 pull from BrandPrimary toward
            ' BrandPrimaryStrong.
            Dim pressedRing As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(brand.BrandPrimary, brand.BrandPrimaryStrong, 0.22F),
                0.34F,
                0.6F,
                0.03F,
                0.1F)
            ' Selected fill uses a fixed 0.24 pull but still receives the profile alpha boost on a
            ' base of 176.
            Dim selectedFill As SKColor = WithProfileAlpha(ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.Surface0, brand.BrandPrimarySoft, 0.24F),
                0.86F,
                0.96F,
                0.008F,
                0.045F), 176, p)

            ' The four danger states use fill pulls of 0.2, 0.28, 0.24 and 0.18 in slot order.
            ' Their rings are a DangerRing pull at 0.36, Danger mixed with black at 0.12, then
            ' Danger itself twice.
            Return New InteractionTheme(
                State(idleFill, idleRing),
                State(hoverFill, hoverRing),
                State(pressedFill, pressedRing),
                State(selectedFill, semantics.FocusStrong),
                State(DangerFill(neutrals, semantics, 0.2F), DangerRing(neutrals, semantics, 0.36F)),
                State(DangerFill(neutrals, semantics, 0.28F), ColorMath.Mix(semantics.Danger, SKColors.Black, 0.12F)),
                State(DangerFill(neutrals, semantics, 0.24F), semantics.Danger),
                State(DangerFill(neutrals, semantics, 0.18F), semantics.Danger),
                New MelneZaThemeLayer(True, BuildDisabledFill(neutrals)))
        End Function

        ''' <summary>
        ''' Disabled fill pulls Surface2 0.42 toward BorderStrong, bounds it to a narrow 0.72–0.82
        ''' window, then sets alpha 155.
        ''' </summary>
        Private Shared Function BuildDisabledFill(neutrals As IMASNeutralTheme) As SKColor
            Return ColorMath.WithAlpha(ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(neutrals.Surface2, neutrals.BorderStrong, 0.42F),
                0.72F,
                0.82F,
                0.004F,
                0.018F), 155F)
        End Function

        ''' <summary>
        ''' Neutral Tal interaction passes neutral and danger colors through without perceptual
        ''' constraint. When p.TalUsesWarmClassicSurface is set, it returns BuildWarmTalInteraction
        ''' instead.
        ''' </summary>
        Private Shared Function BuildTalNeutralInteraction(
            brand As IMASBrandTheme,
            neutrals As IMASNeutralTheme,
            semantics As IMASSemanticTheme,
            p As ThemeDerivationProfile) As IMelneZaTheme

            ' This is the same flag checked in BuildTalNeutralSurface, so the Tal neutral surface
            ' and its interaction always switch together.
            If p.TalUsesWarmClassicSurface Then
                Return BuildWarmTalInteraction(neutrals, semantics)
            End If

            ' Hover and pressed share the same fill and ring. The danger slots and the
            ' BorderSubtle disabled layer match the other two Tal interaction builders.
            Return New InteractionTheme(
                State(neutrals.Surface1, neutrals.BorderDefault),
                State(neutrals.Surface2, neutrals.BorderStrong),
                State(neutrals.Surface2, neutrals.BorderStrong),
                State(neutrals.Surface0, neutrals.BorderDefault),
                State(semantics.Danger, semantics.Danger),
                State(ColorMath.Mix(semantics.Danger, SKColors.Black, 0.1F), ColorMath.Mix(semantics.Danger, SKColors.Black, 0.18F)),
                State(semantics.Danger, semantics.Danger),
                State(ColorMath.Mix(semantics.Danger, SKColors.White, 0.08F), semantics.Danger),
                New MelneZaThemeLayer(True, neutrals.BorderSubtle))
        End Function

        ''' <summary>
        ''' Primary Tal interaction builds brand-based states with plain ColorMath.Mix and no
        ''' perceptual constraint. It ends with the same danger slots and disabled layer as the
        ''' neutral variant.
        ''' </summary>
        Private Shared Function BuildTalPrimaryInteraction(
            brand As IMASBrandTheme,
            neutrals As IMASNeutralTheme,
            semantics As IMASSemanticTheme,
            p As ThemeDerivationProfile) As IMelneZaTheme

            Return New InteractionTheme(
                State(
                    ColorMath.Mix(brand.BrandPrimary, brand.BrandHighlight, 0.38F),
                    brand.BrandPrimaryStrong),
                State(
                    ColorMath.Mix(brand.BrandPrimaryStrong, SKColors.Black, 0.08F),
                    ColorMath.Mix(brand.BrandPrimaryStrong, SKColors.Black, 0.18F)),
                State(
                    ColorMath.Mix(brand.BrandPrimary, brand.BrandHighlight, 0.3F),
                    ColorMath.Mix(brand.BrandHighlight, brand.BrandPrimaryStrong, 0.28F)),
                State(
                    ColorMath.Mix(brand.BrandPrimarySoft, brand.BrandHighlight, 0.26F),
                    brand.BrandPrimary),
                State(semantics.Danger, semantics.Danger),
                State(
                    ColorMath.Mix(semantics.Danger, SKColors.Black, 0.1F),
                    ColorMath.Mix(semantics.Danger, SKColors.Black, 0.18F)),
                State(semantics.Danger, semantics.Danger),
                State(
                    ColorMath.Mix(semantics.Danger, SKColors.White, 0.08F),
                    semantics.Danger),
                New MelneZaThemeLayer(True, neutrals.BorderSubtle))
        End Function

        ''' <summary>
        ''' Default background palette. Surface1 is pulled toward the cold tint and the cold tint
        ''' toward BrandSecondarySoft, both by p.BackgroundBrandInfluence. The material wash is
        ''' pulled slightly toward silver soft, and the shadow base toward primary strong within a
        ''' dark window.
        ''' </summary>
        Private Shared Function BuildBackgroundDefault(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As IMASBackgroundPaletteTheme
            Return New BackgroundPaletteTheme(
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(neutrals.Surface1, surface.BackgroundColdTint, p.BackgroundBrandInfluence),
                    0.88F,
                    0.98F,
                    0.004F,
                    p.SurfaceChromaMax),
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(surface.BackgroundColdTint, brand.BrandSecondarySoft, p.BackgroundBrandInfluence),
                    0.86F,
                    0.96F,
                    0.006F,
                    0.04F),
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(surface.MaterialWash, brand.BrandSilverSoft, 0.08F),
                    0.88F,
                    0.97F,
                    0.004F,
                    p.SurfaceChromaMax),
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(surface.ShadowBase, brand.BrandPrimaryStrong, 0.18F),
                    0.12F,
                    0.34F,
                    0.008F,
                    0.07F))
        End Function

        ''' <summary>
        ''' The secondary palette uses only fixed pulls, so p.BackgroundBrandInfluence has no effect
        ''' here. Its first three slots have lower first-pair minimums than the default palette. Its
        ''' second slot pulls secondary soft toward the cold tint, the reverse of the default.
        ''' </summary>
        Private Shared Function BuildBackgroundSecondary(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As IMASBackgroundPaletteTheme
            Return New BackgroundPaletteTheme(
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(neutrals.Surface2, brand.BrandSilverSoft, 0.1F),
                    0.82F,
                    0.94F,
                    0.004F,
                    p.SurfaceChromaMax),
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(brand.BrandSecondarySoft, surface.BackgroundColdTint, 0.18F),
                    0.8F,
                    0.92F,
                    0.006F,
                    0.045F),
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(neutrals.MetallicSoft, surface.MaterialWash, 0.14F),
                    0.84F,
                    0.95F,
                    0.004F,
                    p.SurfaceChromaMax),
                ThemeColorStyling.ConstrainPerceptual(
                    ColorMath.TowardPerceptualLch(surface.ShadowBase, brand.BrandPrimaryStrong, 0.22F),
                    0.14F,
                    0.36F,
                    0.01F,
                    0.075F))
        End Function

        ''' <summary>
        ''' The first four slots are plain mixes of foundation and brand colors with no alpha
        ''' override. The last five get explicit alphas. The fifth scales with
        ''' p.DravolioButtonGloss: gloss 0.5 gives 70, gloss 2 clamps to 255. The sixth mixes in
        ''' black at 0.24 × p.DravolioButtonContrast, but its alpha stays fixed at 90.
        ''' </summary>
        Private Shared Function BuildDravolioNeutralSurface(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As DRAVOLIOButtonSurfaceTheme
            Return New DRAVOLIOButtonSurfaceTheme(
                ColorMath.Mix(surface.SurfaceTop, brand.BrandSilverSoft, 0.32F),
                ColorMath.Mix(surface.SurfaceBot, brand.BrandSecondarySoft, 0.22F),
                ColorMath.Mix(surface.BorderOuter, neutrals.BorderStrong, 0.44F),
                ColorMath.Mix(surface.BorderInner, SKColors.White, 0.44F),
                SKColors.White.WithAlpha(ClampByte(140F * p.DravolioButtonGloss)),
                ColorMath.Mix(neutrals.BorderStrong, SKColors.Black, 0.24F * p.DravolioButtonContrast).WithAlpha(CByte(90)),
                ColorMath.Mix(surface.MaterialWash, brand.BrandPrimarySoft, 0.14F).WithAlpha(CByte(38)),
                ColorMath.Mix(brand.BrandSilverSoft, surface.SurfaceTop, 0.68F).WithAlpha(CByte(30)),
                ColorMath.Mix(SKColors.White, brand.BrandSilverSoft, 0.04F).WithAlpha(CByte(56)))
        End Function

        ''' <summary>
        ''' Primary Dravolio surface. BrandPrimary and BrandPrimaryStrong have their chroma scaled
        ''' by 1.65 and 1.55, then are bounded into a second-pair window of 0.055–0.14. Every slot
        ''' is then derived from these two bases with plain Mix steps.
        ''' </summary>
        Private Shared Function BuildDravolioPrimarySurface(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As DRAVOLIOButtonSurfaceTheme
            Dim topBase As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.ScaleChromaPerceptual(brand.BrandPrimary, 1.65F),
                0.52F,
                0.68F,
                0.055F,
                0.14F)
            Dim botBase As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.ScaleChromaPerceptual(brand.BrandPrimaryStrong, 1.55F),
                0.36F,
                0.52F,
                0.055F,
                0.14F)
            ' Top mixes topBase with white at 0.34.
            Dim top As SKColor = ColorMath.Mix(topBase, SKColors.White, 0.34F)
            ' Bot mixes topBase with botBase at 0.48 rather than using botBase directly.
            Dim bot As SKColor = ColorMath.Mix(topBase, botBase, 0.48F)
            ' Border mixes botBase with black at 0.22.
            Dim border As SKColor = ColorMath.Mix(botBase, SKColors.Black, 0.22F)
            ' Gleam builds on top, which already contains white, so white is mixed in twice.
            Dim gleamSurface As SKColor = ColorMath.Mix(top, SKColors.White, 0.42F)

            ' The sixth slot repeats the border recipe (botBase with black at 0.22) but with alpha
            ' 78 instead of the border's 218.
            Return New DRAVOLIOButtonSurfaceTheme(
                top,
                bot,
                border.WithAlpha(CByte(218)),
                gleamSurface.WithAlpha(CByte(218)),
                SKColors.White.WithAlpha(CByte(138)),
                ColorMath.Mix(botBase, SKColors.Black, 0.22F).WithAlpha(CByte(78)),
                ColorMath.Mix(top, SKColors.White, 0.18F).WithAlpha(CByte(34)),
                ColorMath.Mix(top, SKColors.White, 0.18F).WithAlpha(CByte(42)),
                SKColors.White.WithAlpha(CByte(54)))
        End Function

        ''' <summary>
        ''' Subtle surface: top mixes Surface0 with SurfaceTop at 0.72, and bottom mixes Surface2
        ''' with SurfaceBot at 0.32. Its last four overlay alphas (66, 30, 24, 40) are all below the
        ''' neutral variant's (90, 38, 30, 56).
        ''' </summary>
        Private Shared Function BuildDravolioSubtleSurface(brand As IMASBrandTheme, neutrals As IMASNeutralTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As DRAVOLIOButtonSurfaceTheme
            Return New DRAVOLIOButtonSurfaceTheme(
                ColorMath.Mix(neutrals.Surface0, surface.SurfaceTop, 0.72F),
                ColorMath.Mix(neutrals.Surface2, surface.SurfaceBot, 0.32F),
                ColorMath.Mix(neutrals.BorderDefault, surface.BorderOuter, 0.46F),
                ColorMath.Mix(SKColors.White, brand.BrandSilverSoft, 0.34F),
                SKColors.White.WithAlpha(CByte(108)),
                ColorMath.Mix(neutrals.BorderStrong, SKColors.Black, 0.18F).WithAlpha(CByte(66)),
                ColorMath.Mix(surface.MaterialWash, brand.BrandSilverSoft, 0.18F).WithAlpha(CByte(30)),
                ColorMath.Mix(SKColors.White, surface.SurfaceTop, 0.5F).WithAlpha(CByte(24)),
                ColorMath.Mix(SKColors.White, brand.BrandSilverSoft, 0.03F).WithAlpha(CByte(40)))
        End Function

        ''' <summary>
        ''' When the warm flag is set, returns nine fixed parsed colors with fixed alphas, ignoring
        ''' seed, brand and profile. Otherwise it reuses foundation and neutral colors directly,
        ''' changing only alpha on most slots.
        ''' </summary>
        Private Shared Function BuildTalNeutralSurface(seed As ThemeColorSeed, brand As IMASBrandTheme, neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme, surface As IMASFoundationSurfaceTheme, p As ThemeDerivationProfile) As DRAVOLIOButtonSurfaceTheme
            If p.TalUsesWarmClassicSurface Then
                Return New DRAVOLIOButtonSurfaceTheme(
                    SKColor.Parse("#EEE8E1"),
                    SKColor.Parse("#C7B8A8"),
                    SKColor.Parse("#675445").WithAlpha(CByte(210)),
                    SKColor.Parse("#FCF6EE").WithAlpha(CByte(210)),
                    SKColor.Parse("#FFFDF8").WithAlpha(CByte(110)),
                    SKColor.Parse("#392E26").WithAlpha(CByte(44)),
                    SKColor.Parse("#E2D7CC").WithAlpha(CByte(26)),
                    SKColor.Parse("#F5EEE6").WithAlpha(CByte(12)),
                    SKColor.Parse("#FFFFFF").WithAlpha(CByte(32)))
            End If

            ' SurfaceTop and SurfaceBot pass through unchanged, so the first two slots track the
            ' foundation theme exactly.
            Return New DRAVOLIOButtonSurfaceTheme(
                surface.SurfaceTop,
                surface.SurfaceBot,
                surface.BorderOuter.WithAlpha(CByte(210)),
                SKColors.White.WithAlpha(CByte(228)),
                SKColors.White.WithAlpha(CByte(124)),
                neutrals.BorderStrong.WithAlpha(CByte(38)),
                surface.MaterialWash.WithAlpha(CByte(26)),
                surface.SurfaceTop.WithAlpha(CByte(14)),
                SKColors.White.WithAlpha(CByte(32)))
        End Function

        ''' <summary>
        ''' Follows the BuildDravolioPrimarySurface recipe with different numbers: topBase may reach
        ''' 0.7 on the first pair, botBase's floor drops to 0.34, top takes more white (0.38) and
        ''' bot takes less botBase (0.42).
        ''' </summary>
        Private Shared Function BuildTalPrimarySurface(
            seed As ThemeColorSeed,
            brand As IMASBrandTheme,
            neutrals As IMASNeutralTheme,
            semantics As IMASSemanticTheme,
            surface As IMASFoundationSurfaceTheme,
            p As ThemeDerivationProfile) As DRAVOLIOButtonSurfaceTheme

            ' TopBase repeats the Dravolio primary step; only its first-pair maximum differs (0.7
            ' here vs 0.68).
            Dim topBase As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.ScaleChromaPerceptual(brand.BrandPrimary, 1.65F),
                0.52F,
                0.7F,
                0.055F,
                0.14F)

            Dim botBase As SKColor = ThemeColorStyling.ConstrainPerceptual(
                ColorMath.ScaleChromaPerceptual(brand.BrandPrimaryStrong, 1.55F),
                0.34F,
                0.52F,
                0.055F,
                0.14F)

            Dim top As SKColor = ColorMath.Mix(topBase, SKColors.White, 0.38F)
            Dim bot As SKColor = ColorMath.Mix(topBase, botBase, 0.42F)
            ' Border mixes in 0.2 black versus 0.22 in the Dravolio primary surface.
            Dim border As SKColor = ColorMath.Mix(botBase, SKColors.Black, 0.2F)
            ' Gleam mixes 0.48 white into top, which already holds 0.38 white.
            Dim gleamSurface As SKColor = ColorMath.Mix(top, SKColors.White, 0.48F)

            ' The alphas differ from the Dravolio primary surface: 212/224/132/48/28/18/42 here
            ' versus 218/218/138/78/34/42/54 there.
            Return New DRAVOLIOButtonSurfaceTheme(
                top,
                bot,
                border.WithAlpha(CByte(212)),
                gleamSurface.WithAlpha(CByte(224)),
                SKColors.White.WithAlpha(CByte(132)),
                ColorMath.Mix(botBase, SKColors.Black, 0.18F).WithAlpha(CByte(48)),
                ColorMath.Mix(top, SKColors.White, 0.2F).WithAlpha(CByte(28)),
                ColorMath.Mix(top, SKColors.White, 0.22F).WithAlpha(CByte(18)),
                SKColors.White.WithAlpha(CByte(42)))
        End Function

        ''' <summary>
        ''' The four non-danger states are fixed parsed colors that ignore every theme input. The
        ''' danger states and disabled layer match the other Tal interaction themes.
        ''' </summary>
        Private Shared Function BuildWarmTalInteraction(neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme) As IMelneZaTheme
            Return New InteractionTheme(
                State(SKColor.Parse("#8A674B"), SKColor.Parse("#7A5B42")),
                State(SKColor.Parse("#6E4F36"), SKColor.Parse("#5E442F")),
                State(SKColor.Parse("#9B7557"), SKColor.Parse("#866348")),
                State(SKColor.Parse("#A88463"), SKColor.Parse("#8F6D50")),
                State(semantics.Danger, semantics.Danger),
                State(ColorMath.Mix(semantics.Danger, SKColors.Black, 0.1F), ColorMath.Mix(semantics.Danger, SKColors.Black, 0.18F)),
                State(semantics.Danger, semantics.Danger),
                State(ColorMath.Mix(semantics.Danger, SKColors.White, 0.08F), semantics.Danger),
                New MelneZaThemeLayer(True, neutrals.BorderSubtle))
        End Function

        ''' <summary>
        ''' Wraps a fill and a ring into one state, building both layers with True. Every state in
        ''' this factory is created through this helper or the same constructor pattern.
        ''' </summary>
        Private Shared Function State(fill As SKColor, ring As SKColor) As MelneZaThemeState
            Return New MelneZaThemeState(New MelneZaThemeLayer(True, fill), New MelneZaThemeLayer(True, ring))
        End Function

        ''' <summary>
        ''' Pulls semantics.Danger toward a fixed parsed color by the given amount, then bounds the
        ''' result to 0.46–0.62 and 0.055–0.13. The amount is the only thing that varies between
        ''' danger fill slots.
        ''' </summary>
        Private Shared Function DangerFill(neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme, amount As Single) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(semantics.Danger, SKColor.Parse("#8F1D28"), amount),
                0.46F,
                0.62F,
                0.055F,
                0.13F)
        End Function

        ''' <summary>
        ''' Ring counterpart of DangerFill: it pulls toward a different fixed color and uses a lower
        ''' first-pair window (0.34–0.5) and slightly higher second-pair bounds.
        ''' </summary>
        Private Shared Function DangerRing(neutrals As IMASNeutralTheme, semantics As IMASSemanticTheme, amount As Single) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(
                ColorMath.TowardPerceptualLch(semantics.Danger, SKColor.Parse("#6F111B"), amount),
                0.34F,
                0.5F,
                0.06F,
                0.14F)
        End Function

        ''' <summary>
        ''' Shared neutral bounding: the caller's two bounds, a fixed 0.004 floor, and
        ''' p.NeutralChromaMax as the ceiling.
        ''' </summary>
        Private Shared Function ConstrainNeutral(c As SKColor, minL As Single, maxL As Single, p As ThemeDerivationProfile) As SKColor
            Return ThemeColorStyling.ConstrainPerceptual(c, minL, maxL, 0.004F, p.NeutralChromaMax)
        End Function

        ''' <summary>
        ''' Scales an integer base alpha by InteractionAlphaBoost, then clamps. A boost of 0 or
        ''' below yields alpha 0; for example, base 176 with boost 0.5 gives 88.
        ''' </summary>
        Private Shared Function WithProfileAlpha(c As SKColor, alpha As Integer, p As ThemeDerivationProfile) As SKColor
            Return c.WithAlpha(ClampByte(CSng(alpha) * p.InteractionAlphaBoost))
        End Function

        Private Shared Function ClampByte(v As Single) As Byte
            ' Non-finite input must be handled first: NaN fails both comparisons below and would
            ' otherwise reach the CByte conversion.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0
            If v <= 0F Then Return 0
            If v >= 255F Then Return 255
            ' Math.Round defaults to rounding half to even, so 70.5 becomes 70 and 71.5 becomes
            ' 72. The checks above keep the value within 0–255 before CByte.
            Return CByte(Math.Round(CDbl(v)))
        End Function

        ''' <summary>
        ''' Returns 1 for NaN, infinity, zero or negative input, so those values leave interaction
        ''' pulls at their base amounts. Any finite positive value passes through unchanged,
        ''' including values above 1 that enlarge every scaled pull.
        ''' </summary>
        Private Shared Function SafePositive(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0F Then Return 1F
            Return v
        End Function
    End Class
End Namespace
