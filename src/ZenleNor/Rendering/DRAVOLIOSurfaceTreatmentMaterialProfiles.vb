' Defines the treatment profile for one material and a shared catalog that obtains profiles from
' DRAVOLIOSurfaceMaterialRegistry. Every profile the catalog returns comes from a registry
' definition's ToTreatmentProfile, and the catalog keeps no state of its own. Resolve builds on
' TryResolve and falls back to the platform-default definition.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering

Friend NotInheritable Class DRAVOLIOSurfaceTreatmentMaterialProfile

    Friend ReadOnly Property MaterialKey As String

    Friend ReadOnly Property RecommendedFrameKey As String

    Friend ReadOnly Property ThemeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode

    Friend ReadOnly Property IsCompatibilityAlias As Boolean

    Friend ReadOnly Property PreservesMaterialIdentity As Boolean

    Friend ReadOnly Property Notes As String

    Friend Sub New(materialKey As String,
                   recommendedFrameKey As String,
                   themeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode,
                   isCompatibilityAlias As Boolean,
                   preservesMaterialIdentity As Boolean,
                   notes As String)
        ' A blank key becomes "surface.material.platform-default", the same key Resolve falls back
        ' to. Trimmed keys keep their case.
        Me.MaterialKey = Normalize(materialKey, "surface.material.platform-default")
        Me.RecommendedFrameKey = Normalize(recommendedFrameKey, "platform.default")
        ' Zero is treated as unset and replaced with ThemeBound, so a profile never reports mode
        ' 0. Any other value, even one the enum does not name, is kept.
        Me.ThemeInfluenceMode = If(CInt(themeInfluenceMode) = 0,
                                 DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound,
                                 themeInfluenceMode)
        Me.IsCompatibilityAlias = isCompatibilityAlias
        Me.PreservesMaterialIdentity = preservesMaterialIdentity
        Me.Notes = Normalize(notes, String.Empty)
    End Sub

    ''' <summary>
    ''' Same rule as in the inventory entry: Nothing, empty or whitespace-only input takes the
    ''' fallback, and anything else is returned trimmed.
    ''' </summary>
    Private Shared Function Normalize(value As String, fallback As String) As String
        Dim normalizedValue As String = If(value, String.Empty).Trim()
        If normalizedValue.Length = 0 Then Return fallback
        Return normalizedValue
    End Function

End Class

Friend NotInheritable Class DRAVOLIOSurfaceTreatmentMaterialProfileCatalog

    ''' <summary>
    ''' Private constructor, so the catalog is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function Resolve(materialKey As String) As DRAVOLIOSurfaceTreatmentMaterialProfile
        Dim profile As DRAVOLIOSurfaceTreatmentMaterialProfile = Nothing
        If TryResolve(materialKey, profile) Then Return profile
        ' A miss falls back to the platform-default definition rather than returning Nothing. This
        ' relies on the registry resolving that key.
        Return DRAVOLIOSurfaceMaterialRegistry.ResolveDefinition("surface.material.platform-default").ToTreatmentProfile()
    End Function

    Friend Shared Function TryResolve(materialKey As String,
                                      ByRef profile As DRAVOLIOSurfaceTreatmentMaterialProfile) As Boolean
        Dim definition As DRAVOLIOSurfaceMaterialDefinition = Nothing
        If DRAVOLIOSurfaceMaterialRegistry.TryResolveDefinition(materialKey, definition) Then
            profile = definition.ToTreatmentProfile()
            Return True
        End If

        ' Clears the ByRef output on a miss, so a value the caller passed in is never mistaken for
        ' a result.
        profile = Nothing
        Return False
    End Function

    Friend Shared Function IsRegisteredMaterial(materialKey As String) As Boolean
        Return DRAVOLIOSurfaceMaterialRegistry.Contains(materialKey)
    End Function

    Friend Shared Function RegisteredProfiles() As DRAVOLIOSurfaceTreatmentMaterialProfile()
        Dim profiles As New List(Of DRAVOLIOSurfaceTreatmentMaterialProfile)()
        ' Nothing definitions are skipped and order follows the registry. An empty registry yields
        ' an empty array rather than Nothing.
        For Each definition As DRAVOLIOSurfaceMaterialDefinition In DRAVOLIOSurfaceMaterialRegistry.RegisteredDefinitions()
            If definition IsNot Nothing Then profiles.Add(definition.ToTreatmentProfile())
        Next
        Return profiles.ToArray()
    End Function

End Class

End Namespace
