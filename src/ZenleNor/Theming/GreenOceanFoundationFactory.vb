' Builds the GreenOcean foundation. It creates the theme's color set once and uses that same
' object for two things: the RenleVel background recipe, paired with the GreenOceanRenleVel
' intensity preset, and each color group that FoundationTheme receives.
Namespace ZenleNor.Theming
    Friend NotInheritable Class GreenOceanFoundationFactory
        Implements IThemeFoundationFactory

        Public Function BuildFoundation() As IJalriRexFoundation Implements IThemeFoundationFactory.BuildFoundation
            Dim themeColors = GreenOceanThemeColors.Create()

            ' The arguments are positional, so their order must follow the FoundationTheme
            ' constructor: the background comes first, then the color groups in the order shown.
            Return New FoundationTheme(
                New BackgroundTheme(
                    RenleVelBackgroundThemeRecipeFactory.Create(
                        themeColors,
                        ZenleNor.Values.DRAVOLIOVisualEffectIntensityProfiles.ThemePreset.GreenOceanRenleVel
                    )
                ),
                themeColors.Brand,
                themeColors.Neutrals,
                themeColors.Semantics,
                themeColors.TextColors,
                themeColors.Interaction,
                themeColors.TalNeutralInteraction,
                themeColors.TalPrimaryInteraction,
                themeColors.Surface,
                themeColors.TalNeutralSurface,
                themeColors.TalPrimarySurface,
                themeColors.DravolioNeutralSurface,
                themeColors.DravolioPrimarySurface,
                themeColors.DravolioSubtleSurface
            )
        End Function
    End Class
End Namespace
