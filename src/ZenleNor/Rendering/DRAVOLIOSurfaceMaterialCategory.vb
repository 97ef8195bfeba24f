' Declares the string identifiers for surface materials and for material profiles as constants in
' two classes that cannot be instantiated. Material ids share the "surface.material." prefix and
' profile ids the "surface.material-profile." prefix, so apart from "auto" the two sets never
' overlap. The two native material ids are built at compile time from their base ids. The legacy
' constants are alternate spellings kept beside the current ids.
Namespace ZenleNor.Rendering

#Region "Public Catalog"

    ''' <summary>
    ''' EditorBrowsableState.Advanced hides the class from default IntelliSense listings in some
    ''' editors; it does not change accessibility, which stays Friend.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialIds
        ''' <summary>
        ''' A material id and a profile id compared as plain strings cannot be told apart when both
        ''' are Auto.
        ''' </summary>
        Friend Const Auto As String = "auto"

        Friend Const PlatformDefault As String = "surface.material.platform-default"
        Friend Const SoftMist As String = "surface.material.soft-mist"
        Friend Const FrostedGlass As String = "surface.material.frosted-glass"
        Friend Const CrystalIce As String = "surface.material.crystal-ice"
        Friend Const WarmPaper As String = "surface.material.warm-paper"
        Friend Const GraphiteMetal As String = "surface.material.graphite-metal"
        Friend Const MediaShell As String = "surface.material.media-shell"
        Friend Const MediaChrome As String = "surface.material.media-chrome"
        Friend Const MediaToolbarGlass As String = "surface.material.media-toolbar-glass"
        Friend Const MediaCommandRail As String = "surface.material.media-command-rail"
        Friend Const MediaFooterChrome As String = "surface.material.media-footer-chrome"
        Friend Const MediaStage As String = "surface.material.media-stage"

        ''' <summary>
        ''' Concatenating constants is folded at compile time, so this is
        ''' "surface.material.crystal-ice.native"; renaming CrystalIce renames this id too.
        ''' </summary>
        Friend Const CrystalIceNative As String = CrystalIce & ".native"
        Friend Const WarmPaperNative As String = WarmPaper & ".native"

        ''' <summary>
        ''' Alias spellings without the "surface." prefix. LegacyPlatformDefault has the same text
        ''' as the default frame key fallback in DRAVOLIOSurfaceMaterialDefinition.
        ''' </summary>
        Friend Const LegacyPlatformDefault As String = "platform.default"
        Friend Const LegacySoftMist As String = "material.soft-mist"
        Friend Const LegacyFrostedGlass As String = "material.frosted-glass"
        Friend Const LegacyCrystalIce As String = "material.crystal-ice"
        Friend Const LegacyWarmPaper As String = "material.warm-paper"
        Friend Const LegacyGraphiteMetal As String = "material.graphite-metal"
        ''' <summary>
        ''' The native aliases use an "unthemed-" spelling rather than the ".native" suffix, so they
        ''' cannot be derived from the base aliases by appending text.
        ''' </summary>
        Friend Const LegacyCrystalIceNativeAlias As String = "material.unthemed-crystal-ice"
        Friend Const LegacyWarmPaperNativeAlias As String = "material.unthemed-warm-paper"

        ''' <summary>
        ''' The private constructor leaves the class usable only through its constants.
        ''' </summary>
        Private Sub New()
        End Sub

    End Class

#End Region

#Region "Advanced Public Presentation"

    ''' <summary>
    ''' Profile identifiers. Auto is the same literal "auto" as DRAVOLIOSurfaceMaterialIds.Auto.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialProfileIds
        Friend Const Auto As String = "auto"
        ''' <summary>
        ''' Profile ids occupy a namespace separate from the material ids above.
        ''' </summary>
        Friend Const PlatformDefault As String = "surface.material-profile.platform-default"
        Friend Const PremiumGlass As String = "surface.material-profile.premium-glass"
        Friend Const CrystalNative As String = "surface.material-profile.crystal-native"
        Friend Const WarmPaperNative As String = "surface.material-profile.warm-paper-native"
        Friend Const GraphiteChrome As String = "surface.material-profile.graphite-chrome"
        Friend Const MediaSurface As String = "surface.material-profile.media-surface"

        ''' <summary>
        ''' The private constructor stops instances; only the constants are used.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

#End Region

End Namespace
