' Defines the numeric and flag parameters used when deriving a theme, with default values, plus
' three named presets that override a subset of them. The shown code only stores the values: the
' class has no logic, and nothing in it checks ranges.
Namespace JalriRex.Theming
''' <summary>
''' Each property has a setter and an initializer, so a new instance already carries a full default
''' profile, and callers may change any value afterwards.
''' </summary>
Public NotInheritable Class ThemeDerivationProfile
    ''' <summary>
    ''' Stored in degrees. SoftHighlight in ThemeColorStyling also takes a cool hue in degrees, but
    ''' the shown code does not connect the two.
    ''' </summary>
    Public Property CoolHueDegrees As Single = 228.0F

    Public Property BrandTowardSilver As Single = 0.06F
    Public Property BrandSoftTowardSilver As Single = 0.12F
    Public Property HighlightTowardSilver As Single = 0.22F
    Public Property NeutralChromaMax As Single = 0.03F
    Public Property SurfaceChromaMax As Single = 0.026F
    Public Property InteractionIntensity As Single = 1.0F
    Public Property InteractionAlphaBoost As Single = 1.0F
    Public Property SurfaceBrandInfluence As Single = 0.1F
    Public Property SurfaceMetallicInfluence As Single = 0.1F
    Public Property BackgroundBrandInfluence As Single = 0.14F
    Public Property BackgroundSecondaryDepth As Single = 1.0F
    Public Property DravolioButtonContrast As Single = 1.0F
    Public Property DravolioButtonGloss As Single = 1.0F
    ''' <summary>
    ''' Defaults to False, and the same goes for TalUsesBluePrimarySurface. The presets set both
    ''' flags explicitly.
    ''' </summary>
    Public Property TalUsesWarmClassicSurface As Boolean = False
    Public Property TalUsesBluePrimarySurface As Boolean = False
End Class

''' <summary>
''' Each preset returns a new instance, so changing one result does not affect later calls. Any
''' property a preset omits keeps its class default.
''' </summary>
Public NotInheritable Class ThemeProfilePresets
    Private Sub New()
    End Sub

    Public Shared Function PremiumOffice() As ThemeDerivationProfile
        Return New ThemeDerivationProfile() With {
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
    ''' The only preset that sets both TalUses flags to True, and the only one that changes
    ''' BackgroundSecondaryDepth (1.08). Its CoolHueDegrees of 228 equals the class default.
    ''' </summary>
    Public Shared Function DarkBlueNightSky() As ThemeDerivationProfile
        Return New ThemeDerivationProfile() With {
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
    ''' The only preset with TalUsesBluePrimarySurface False. Like the others it leaves
    ''' BrandTowardSilver, BrandSoftTowardSilver and HighlightTowardSilver at 0.06, 0.12 and 0.22.
    ''' </summary>
    Public Shared Function GreenOcean() As ThemeDerivationProfile
        Return New ThemeDerivationProfile() With {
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
