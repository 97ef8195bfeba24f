' Builds the DarkBlueNightSky foundation. It creates the theme's color set once and uses that one
' object twice: first for the RenleVel background recipe, together with the matching
' DarkBlueNightSkyRenleVel intensity preset, and then to supply each color group to
' FoundationTheme.
Namespace ZenleNor.Theming
    Friend NotInheritable Class DarkBlueNightSkyFoundationFactory
        Implements IThemeFoundationFactory

        Public Function BuildFoundation() As IJalriRexFoundation Implements IThemeFoundationFactory.BuildFoundation
            Dim themeColors = DarkBlueNightSkyThemeColors.Create()

            ' Arguments are positional, so this list must follow the FoundationTheme constructor's
            ' parameter order, with the background first and the color groups after it.
            Return New FoundationTheme(
                New BackgroundTheme(
                    RenleVelBackgroundThemeRecipeFactory.Create(
                        themeColors,
                        ZenleNor.Values.DRAVOLIOVisualEffectIntensityProfiles.ThemePreset.DarkBlueNightSkyRenleVel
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
