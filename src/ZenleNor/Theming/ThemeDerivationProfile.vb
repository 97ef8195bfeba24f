' Carries the tuning values that a theme derivation reads, as settable properties with defaults;
' ThemeProfilePresets builds instances and overrides some of them with object initializers.
Namespace ZenleNor.Theming

    ''' <summary>
    ''' ThemeDerivationProfile defines how Theme.vb derives concrete themes from ThemeColors.
    ''' It captures AuraColor-like knobs so Light/Dark can override branding/tone/chroma intensity
    ''' without rebuilding each theme from scratch.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ThemeDerivationProfile

        Friend Property CoolHueDegrees As Single = 228.0F

        ''' <summary>
        ''' No preset in ThemeProfilePresets sets these three, so every preset keeps 0.06, 0.12 and
        ''' 0.22.
        ''' </summary>
        Friend Property BrandTowardSilver As Single = 0.06F
        Friend Property BrandSoftTowardSilver As Single = 0.12F
        Friend Property HighlightTowardSilver As Single = 0.22F

        Friend Property NeutralChromaMax As Single = 0.03F
        Friend Property SurfaceChromaMax As Single = 0.026F

        Friend Property InteractionIntensity As Single = 1.0F
        Friend Property InteractionAlphaBoost As Single = 1.0F

        Friend Property SurfaceBrandInfluence As Single = 0.1F
        Friend Property SurfaceMetallicInfluence As Single = 0.1F

        Friend Property BackgroundBrandInfluence As Single = 0.14F
        ''' <summary>
        ''' Only DarkBlueNightSky overrides this, setting it to 1.08; the other presets keep 1.0.
        ''' </summary>
        Friend Property BackgroundSecondaryDepth As Single = 1.0F

        Friend Property DravolioButtonContrast As Single = 1.0F
        Friend Property DravolioButtonGloss As Single = 1.0F
        ''' <summary>
        ''' Both flags default to False; DarkBlueNightSky sets both to True, GreenOcean sets only
        ''' the warm one, and PremiumOffice sets only the blue one.
        ''' </summary>
        Friend Property TalUsesWarmClassicSurface As Boolean = False
        Friend Property TalUsesBluePrimarySurface As Boolean = False

    End Class

End Namespace
