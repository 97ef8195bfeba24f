Namespace JalriRex.Rendering
    '''<summary>
    ''' Panel background material id constants. These values are the stable
    ''' public identifiers for surface treatments.
    '''</summary>
    Public NotInheritable Class PanelShellSurfaceMaterialIds
        ''' <summary>
        ''' PanelShellMaterialThemeResolver has dedicated palettes only for SoftMist through
        ''' GraphiteMetal; Auto, ThemeFrame and the unthemed ids take its default branch. It
        ''' lower-cases ids before matching, so these values must stay lower-case.
        ''' </summary>
        Public Const Auto As String = "auto"
        Public Const ThemeFrame As String = "theme.frame"

        Public Const SoftMist As String = "material.soft-mist"
        Public Const FrostedGlass As String = "material.frosted-glass"
        Public Const CrystalIce As String = "material.crystal-ice"
        Public Const WarmPaper As String = "material.warm-paper"
        Public Const GraphiteMetal As String = "material.graphite-metal"

        Public Const UnthemedCrystalIce As String = "material.unthemed-crystal-ice"
        Public Const UnthemedWarmPaper As String = "material.unthemed-warm-paper"

        Private Sub New()
        End Sub
    End Class

End Namespace
