' Builds the PremiumOffice foundation. It creates the color set once and shares that one object
' between the RenleVel background recipe, which uses the PremiumOfficeRenleVel intensity preset,
' and the list of color groups handed to FoundationTheme.
Namespace ZenleNor.Theming
    Friend NotInheritable Class PremiumOfficeFoundationFactory
        Implements IThemeFoundationFactory

        Public Function BuildFoundation() As IJalriRexFoundation Implements IThemeFoundationFactory.BuildFoundation
            Dim themeColors = PremiumOfficeThemeColors.Create()

            ' Arguments are positional, so reordering the color groups here without matching the
            ' FoundationTheme constructor would misassign them.
            Return New FoundationTheme(
                New BackgroundTheme(
                    RenleVelBackgroundThemeRecipeFactory.Create(
                        themeColors,
                        ZenleNor.Values.DRAVOLIOVisualEffectIntensityProfiles.ThemePreset.PremiumOfficeRenleVel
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
