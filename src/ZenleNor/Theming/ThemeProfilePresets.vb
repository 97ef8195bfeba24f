' Supplies three named derivation profiles, each a fresh ThemeDerivationProfile built with an
' object initializer; any property a preset omits keeps its default from ThemeDerivationProfile.
Namespace ZenleNor.Theming

    ''' <summary>
    ''' ThemeProfilePresets centralizes opinionated looks so Theme.vb stays focused on composition.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ThemeProfilePresets

        ''' <summary>
        ''' The private constructor prevents instances, so the class is used only through its shared
        ''' functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call returns a new, mutable profile, so a caller that adjusts the returned profile
        ''' does not change what the next call returns. PremiumOffice keeps BackgroundSecondaryDepth
        ''' at 1.0 and restates the default False for TalUsesWarmClassicSurface.
        ''' </summary>
        Friend Shared Function PremiumOffice() As ThemeDerivationProfile
            Return New ThemeDerivationProfile With {
                .CoolHueDegrees = 226.0F,
                .NeutralChromaMax = 0.026F,
                .SurfaceChromaMax = 0.024F,
                .InteractionIntensity = 1.08F,
                .InteractionAlphaBoost = 1.08F,
                .SurfaceBrandInfluence = 0.08F,
                .SurfaceMetallicInfluence = 0.1F,
                .BackgroundBrandInfluence = 0.1F,
                .DravolioButtonContrast = 1.08F,
                .DravolioButtonGloss = 1.12F,
                .TalUsesWarmClassicSurface = False,
                .TalUsesBluePrimarySurface = True
            }
        End Function

        ''' <summary>
        ''' This preset sets every property except the three TowardSilver values. Its CoolHueDegrees
        ''' of 228 and its DravolioButton contrast and gloss of 1.0 restate the defaults, so
        ''' changing those defaults would not affect this preset.
        ''' </summary>
        Friend Shared Function DarkBlueNightSky() As ThemeDerivationProfile
            Return New ThemeDerivationProfile With {
                .CoolHueDegrees = 228.0F,
                .NeutralChromaMax = 0.034F,
                .SurfaceChromaMax = 0.032F,
                .InteractionIntensity = 0.96F,
                .InteractionAlphaBoost = 0.96F,
                .SurfaceBrandInfluence = 0.14F,
                .SurfaceMetallicInfluence = 0.12F,
                .BackgroundBrandInfluence = 0.18F,
                .BackgroundSecondaryDepth = 1.08F,
                .DravolioButtonContrast = 1.0F,
                .DravolioButtonGloss = 1.0F,
                .TalUsesWarmClassicSurface = True,
                .TalUsesBluePrimarySurface = True
            }
        End Function

        ''' <summary>
        ''' GreenOcean is the only preset with TalUsesBluePrimarySurface False; it leaves
        ''' BackgroundSecondaryDepth at its default and restates InteractionAlphaBoost as 1.0.
        ''' </summary>
        Friend Shared Function GreenOcean() As ThemeDerivationProfile
            Return New ThemeDerivationProfile With {
                .CoolHueDegrees = 224.0F,
                .NeutralChromaMax = 0.032F,
                .SurfaceChromaMax = 0.03F,
                .InteractionIntensity = 1.02F,
                .InteractionAlphaBoost = 1.0F,
                .SurfaceBrandInfluence = 0.12F,
                .SurfaceMetallicInfluence = 0.12F,
                .BackgroundBrandInfluence = 0.16F,
                .DravolioButtonContrast = 1.02F,
                .DravolioButtonGloss = 1.04F,
                .TalUsesWarmClassicSurface = True,
                .TalUsesBluePrimarySurface = False
            }
        End Function

    End Class

End Namespace
