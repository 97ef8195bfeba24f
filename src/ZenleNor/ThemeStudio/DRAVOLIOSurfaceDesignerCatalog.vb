' Builds the entry lists that describe materials, material profiles, surface slots, roles and
' visual styles. Each list comes from walking a rendering registry, catalog or enum and turning
' each item into a designer entry. Every public function fills a new local list per call and
' returns it read-only, so a result reflects the registry state at that moment and is not shared
' between callers. Null registry items are skipped, and the private helpers fall back instead of
' throwing when a lookup fails. An unresolved material keeps its raw key, and an unresolved visual
' style adds nothing. JalriRexStudioSnapshot.ReadyForDesignerPreview later checks lists of these
' entry types against minimum counts and non-empty names, so a skipped or fallback entry here can
' decide whether the preview is ready.
Option Strict Off
Option Explicit On
Option Infer Off

Namespace ZenleNor.ThemeStudio

    Friend NotInheritable Class DRAVOLIOSurfaceDesignerCatalog

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated, since every member is
        ''' Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Lists the registered public material definitions in the order the registry yields them,
        ''' skipping Nothing items.
        ''' </summary>
        Friend Shared Function CreateMaterialEntries() As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialEntry)
            Dim result As New System.Collections.Generic.List(Of DRAVOLIOSurfaceDesignerMaterialEntry)()
            For Each material As ZenleNor.Rendering.DRAVOLIOSurfaceMaterialDefinition In ZenleNor.Rendering.DRAVOLIOSurfaceMaterialRegistry.RegisteredPublicDefinitions()
                If material Is Nothing Then Continue For
                ' The third argument is True when the material is a native variant or its theme
                ' influence mode is IdentityPreserving. For example, a non-native material in
                ' IdentityPreserving mode gets True, and a non-native one in any other mode gets
                ' False.
                result.Add(New DRAVOLIOSurfaceDesignerMaterialEntry(material.Id,
                                                               material.DisplayName,
                                                               material.IsNativeVariant OrElse material.ThemeInfluenceMode = ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentThemeInfluenceMode.IdentityPreserving))
            Next
            ' AsReadOnly wraps the local list without copying it, and no other reference to that
            ' list escapes, so the returned view cannot change afterwards.
            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' Produces one entry per registered profile, skipping Nothing. Its assignments are built
        ''' through CreateProfileAssignmentEntries, and its notes are passed through unchanged.
        ''' </summary>
        Friend Shared Function CreateMaterialProfileEntries() As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)
            Dim result As New System.Collections.Generic.List(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)()
            For Each profile As ZenleNor.Rendering.DRAVOLIOSurfaceMaterialSlotProfile In ZenleNor.Rendering.DRAVOLIOSurfaceMaterialSlotProfileRegistry.RegisteredProfiles()
                If profile Is Nothing Then Continue For
                result.Add(New DRAVOLIOSurfaceDesignerMaterialProfileEntry(profile.Id,
                                                                      profile.DisplayName,
                                                                      CreateProfileAssignmentEntries(profile),
                                                                      profile.Notes))
            Next
            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' Turns each known slot into an entry named by the slot catalog. Unlike the material and
        ''' profile loops, there is no Nothing skip here.
        ''' </summary>
        Friend Shared Function CreateSlotEntries() As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerSlotEntry)
            Dim result As New System.Collections.Generic.List(Of DRAVOLIOSurfaceDesignerSlotEntry)()
            For Each slot As ZenleNor.Rendering.DRAVOLIOSurfaceSlot In ZenleNor.Rendering.DRAVOLIOSurfaceSlotCatalog.KnownSlots()
                ' Unknown is the fallback role, so a slot the catalog cannot map still gets the
                ' role name "Unknown". That name is non-empty, so it satisfies the snapshot's
                ' RoleName length test.
                Dim role As ZenleNor.Rendering.DRAVOLIOSurfaceRole = ZenleNor.Rendering.DRAVOLIOSurfaceSlotCatalog.ResolveRole(slot, ZenleNor.Rendering.DRAVOLIOSurfaceRole.Unknown)
                result.Add(New DRAVOLIOSurfaceDesignerSlotEntry(ZenleNor.Rendering.DRAVOLIOSurfaceSlotCatalog.DisplayName(slot),
                                                           slot,
                                                           role.ToString(),
                                                           True))
            Next
            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' Enum.GetValues yields the roles sorted by underlying value, and each entry's name is the
        ''' member name from ToString.
        ''' </summary>
        Friend Shared Function CreateRoleEntries() As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerRoleEntry)
            Dim result As New System.Collections.Generic.List(Of DRAVOLIOSurfaceDesignerRoleEntry)()
            For Each role As ZenleNor.Rendering.DRAVOLIOSurfaceRole In System.Enum.GetValues(GetType(ZenleNor.Rendering.DRAVOLIOSurfaceRole))
                ' Unknown is excluded, so the snapshot's rule of at least 8 roles needs eight
                ' other members in DRAVOLIOSurfaceRole.
                If role = ZenleNor.Rendering.DRAVOLIOSurfaceRole.Unknown Then Continue For
                result.Add(New DRAVOLIOSurfaceDesignerRoleEntry(role.ToString(),
                                                           role,
                                                           True))
            Next
            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' Only one style id is requested. If the registry cannot resolve it, the list stays empty,
        ''' and the snapshot's rule of at least one visual style then fails.
        ''' </summary>
        Friend Shared Function CreateVisualStyleEntries() As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)
            Dim result As New System.Collections.Generic.List(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)()
            AddVisualStyle(result, "platform.dialog-frame")
            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' A Nothing profile yields an empty list, and Nothing assignments are skipped. A profile
        ''' whose assignments are all Nothing therefore ends with zero entries, which the snapshot's
        ''' AssignmentCount &gt; 0 test rejects.
        ''' </summary>
        Private Shared Function CreateProfileAssignmentEntries(profile As ZenleNor.Rendering.DRAVOLIOSurfaceMaterialSlotProfile) As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)
            Dim result As New System.Collections.Generic.List(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)()
            If profile Is Nothing Then
                Return result.AsReadOnly()
            End If

            For Each assignment As ZenleNor.Rendering.DRAVOLIOSurfaceMaterialSlotAssignment In profile.Assignments()
                If assignment Is Nothing Then Continue For
                ' ResolveDefinition may return Nothing. In that case the raw MaterialKey serves as
                ' both the material id and the display name, and the identity-preserving flag is
                ' False.
                Dim definition As ZenleNor.Rendering.DRAVOLIOSurfaceMaterialDefinition = ZenleNor.Rendering.DRAVOLIOSurfaceMaterialRegistry.ResolveDefinition(assignment.MaterialKey)
                ' FrameStrength is stored as its ToString text, while SurfaceStrengthLevel is
                ' passed through unconverted.
                result.Add(New DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry(ZenleNor.Rendering.DRAVOLIOSurfaceSlotCatalog.DisplayName(assignment.Slot),
                                                                               assignment.Slot,
                                                                               If(definition Is Nothing, assignment.MaterialKey, definition.Id),
                                                                               If(definition Is Nothing, assignment.MaterialKey, definition.DisplayName),
                                                                               definition IsNot Nothing AndAlso definition.PreservesMaterialIdentity,
                                                                               assignment.FrameKey,
                                                                               assignment.FrameStrength.ToString(),
                                                                               assignment.SurfaceStrengthLevel))
            Next

            Return result.AsReadOnly()
        End Function

        ''' <summary>
        ''' Adds nothing when the style id does not resolve. A style whose Features is Nothing gets
        ''' False for all three usage flags instead of failing.
        ''' </summary>
        Private Shared Sub AddVisualStyle(result As System.Collections.Generic.List(Of DRAVOLIOSurfaceDesignerVisualStyleEntry),
                                          styleId As String)
            Dim style As ZenleNor.Rendering.DRAVOLIOSurfaceVisualStyle = ZenleNor.Rendering.DRAVOLIOSurfaceVisualStyleRegistry.Resolve(styleId)
            If style Is Nothing Then
                Return
            End If

            result.Add(New DRAVOLIOSurfaceDesignerVisualStyleEntry(style.Id,
                                                             style.SurfaceMaterialKey,
                                                             style.SurfaceFrameKey,
                                                             style.SurfaceChromeKey,
                                                             style.SurfaceRole.ToString(),
                                                             style.Features IsNot Nothing AndAlso style.Features.UsesSurfaceMaterial,
                                                             style.Features IsNot Nothing AndAlso style.Features.UsesSurfaceFrame,
                                                             style.Features IsNot Nothing AndAlso style.Features.UsesSurfaceChrome))
        End Sub

    End Class

End Namespace
