' Provides one foundation factory per colour scheme. Each one creates that scheme's ThemeColors,
' derives a background recipe from those colours and a matching intensity preset, and packs the
' background and the colour groups into a FoundationTheme. The three classes are identical apart
' from the colour source and the ThemePreset value. The resulting foundation is what
' RenleVelThemeFamiliesFactory consumes.
Namespace JalriRex.Theming
''' <summary>
''' Each BuildFoundation call creates a fresh ThemeColors and a fresh FoundationTheme. Nothing is
''' cached between calls.
''' </summary>
Friend NotInheritable Class DarkBlueNightSkyFoundationFactory
    Implements IThemeFoundationFactory

    Public Function BuildFoundation() As IThemeFoundation Implements IThemeFoundationFactory.BuildFoundation
        Dim colors As ThemeColors = DarkBlueNightSkyThemeColors.Create()
        ' The background recipe receives the whole ThemeColors object and not just one group. The
        ' preset enum value must match the colour source, or the background would be derived with
        ' another scheme's intensity profile.
        Dim background = RenleVelBackgroundThemeRecipeFactory.Create(colors, JalriRex.Values.SurfaceIntensityProfiles.ThemePreset.DarkBlueNightSkyRenleVel)

        ' The FoundationTheme arguments are positional. The interaction and surface groups are
        ' several values of similar kinds, so this order must match the constructor exactly.
        Return New FoundationTheme(
            New BackgroundTheme(background),
            colors.Brand,
            colors.Neutrals,
            colors.Semantics,
            colors.TextColors,
            colors.Interaction,
            colors.TalNeutralInteraction,
            colors.TalPrimaryInteraction,
            colors.Surface,
            colors.TalNeutralSurface,
            colors.TalPrimarySurface,
            colors.DravolioNeutralSurface,
            colors.DravolioPrimarySurface,
            colors.DravolioSubtleSurface)
    End Function
End Class

''' <summary>
''' The same assembly as the night-sky factory, except for the colour source and the
''' GreenOceanRenleVel preset.
''' </summary>
Friend NotInheritable Class GreenOceanFoundationFactory
    Implements IThemeFoundationFactory

    Public Function BuildFoundation() As IThemeFoundation Implements IThemeFoundationFactory.BuildFoundation
        Dim colors As ThemeColors = GreenOceanThemeColors.Create()
        Dim background = RenleVelBackgroundThemeRecipeFactory.Create(colors, JalriRex.Values.SurfaceIntensityProfiles.ThemePreset.GreenOceanRenleVel)

        Return New FoundationTheme(
            New BackgroundTheme(background),
            colors.Brand,
            colors.Neutrals,
            colors.Semantics,
            colors.TextColors,
            colors.Interaction,
            colors.TalNeutralInteraction,
            colors.TalPrimaryInteraction,
            colors.Surface,
            colors.TalNeutralSurface,
            colors.TalPrimarySurface,
            colors.DravolioNeutralSurface,
            colors.DravolioPrimarySurface,
            colors.DravolioSubtleSurface)
    End Function
End Class

''' <summary>
''' The same assembly again, with PremiumOffice colours and the PremiumOfficeRenleVel preset.
''' </summary>
Friend NotInheritable Class PremiumOfficeFoundationFactory
    Implements IThemeFoundationFactory

    Public Function BuildFoundation() As IThemeFoundation Implements IThemeFoundationFactory.BuildFoundation
        Dim colors As ThemeColors = PremiumOfficeThemeColors.Create()
        Dim background = RenleVelBackgroundThemeRecipeFactory.Create(colors, JalriRex.Values.SurfaceIntensityProfiles.ThemePreset.PremiumOfficeRenleVel)

        Return New FoundationTheme(
            New BackgroundTheme(background),
            colors.Brand,
            colors.Neutrals,
            colors.Semantics,
            colors.TextColors,
            colors.Interaction,
            colors.TalNeutralInteraction,
            colors.TalPrimaryInteraction,
            colors.Surface,
            colors.TalNeutralSurface,
            colors.TalPrimarySurface,
            colors.DravolioNeutralSurface,
            colors.DravolioPrimarySurface,
            colors.DravolioSubtleSurface)
    End Function
End Class
End Namespace
