' Runs the overall integrity check for the surface material store and returns one report.
' BuildCommercialIntegrity reads the material and slot-profile registries once and derives counts
' and two structural checks from them. It then calls the slot-routing, adoption, designer and
' scope-boundary audits and a fixed runtime probe. Each check becomes a flag. The status starts as
' CommerciallyReady and each failed check overwrites it in turn, so the last failure in order
' wins. The private helpers only read and stop at the first violation. ContainsElementSpecificTerm
' is the shared substring filter for keys and display names.
Option Strict On
Option Explicit On

Namespace ZenleNor.Rendering
    ' ============================================================================
    ' DRAVOLIOSurfaceMaterialIntegrityAudit
    ' ----------------------------------------------------------------------------
    ' Gesamtaudit-Schicht für das Surface-Materiallager.
    '
    ' Ziel:
    ' - alle Materialien, Profile, Slot-Zuordnungen und Adoptionsregeln kohärent
    '   prüfen
    '
    ' Prüfumfang:
    ' - vollständige Material-Registry:
    '   - DRAVOLIOSurfaceMaterialRegistry
    ' - vollständige Profil-Registry:
    '   - DRAVOLIOSurfaceMaterialSlotProfileRegistry
    ' - echte Slot-Adoption:
    '   - DRAVOLIOSurfaceMaterialAdoptionAudit
    '   - DRAVOLIOSurfaceMaterialSlotRoutingAudit
    ' - Rahmenzuordnung:
    '   - DRAVOLIOSurfaceFrameIds
    ' - Theme-Studio-/Designer-Projektion:
    '   - DRAVOLIOSurfaceMaterialDesignerIntegrationAudit
    ' - Scope-Disziplin:
    '   - DRAVOLIOSurfaceTreatmentScopeBoundaryAudit
    '   - keine element-spezifischen Begriffe in Material- und Profilschlüsseln
    ' - Runtime-Routen:
    '   - Konsumenten lösen Materialien über Slot-Vokabeln auf
    ' ============================================================================
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialIntegrityAudit
        Private Sub New()
        End Sub

        Friend Shared Function BuildCommercialIntegrity() As DRAVOLIOSurfaceMaterialIntegrityReport
            Dim allDefinitions = DRAVOLIOSurfaceMaterialRegistry.RegisteredDefinitions()
            Dim publicDefinitions = DRAVOLIOSurfaceMaterialRegistry.RegisteredPublicDefinitions()
            Dim slotProfiles = DRAVOLIOSurfaceMaterialSlotProfileRegistry.RegisteredProfiles()
            Dim nativeVariantCount = CountNativeIdentityVariants(allDefinitions)
            Dim totalAssignmentCount = CountSlotAssignments(slotProfiles)
            Dim definitionsReady = HasCanonicalMaterialDefinitions(allDefinitions)
            Dim framePairingReady = HasCanonicalFramePairing(allDefinitions, slotProfiles)
            Dim slotRoutingReport = DRAVOLIOSurfaceMaterialSlotRoutingAudit.Build()
            ' Passes 0 bypasses, so the adoption audit here never reports a component bypass; only
            ' its catalog, gateway and mapping checks can fail.
            Dim adoptionReport = DRAVOLIOSurfaceMaterialAdoptionAudit.Build(0)
            Dim designerIntegrationReport = DRAVOLIOSurfaceMaterialDesignerIntegrationAudit.Evaluate()
            Dim scopeBoundaryReport = DRAVOLIOSurfaceTreatmentScopeBoundaryAudit.BuildSurfaceOnlyScopeBoundary()
            Dim slotRoutingReady = slotRoutingReport IsNot Nothing AndAlso
                                   slotRoutingReport.IsReady AndAlso
                                   adoptionReport IsNot Nothing AndAlso
                                   adoptionReport.IsReady
            ' A null designer or scope report counts as not ready; the scope check uses
            ' IsSurfaceOnlyScopeLocked.
            Dim designerIntegrationReady = designerIntegrationReport IsNot Nothing AndAlso designerIntegrationReport.IsReady
            Dim scopeReady = scopeBoundaryReport IsNot Nothing AndAlso scopeBoundaryReport.IsSurfaceOnlyScopeLocked
            Dim runtimeRouteReady = HasRuntimeMaterialKeyRoute()
            Dim status As DRAVOLIOSurfaceMaterialIntegrityStatus = DRAVOLIOSurfaceMaterialIntegrityStatus.CommerciallyReady

            ' Precedence follows position: runtime route beats scope, scope beats designer, and so
            ' on. For example, if both the definitions and the scope boundary fail, the status is
            ' BlockedByScopeBoundary. The definition failure then shows only through
            ' HasCanonicalMaterialDefinitions.
            If Not definitionsReady Then
                status = DRAVOLIOSurfaceMaterialIntegrityStatus.BlockedByMaterialIdentity
            End If

            If Not framePairingReady Then
                status = DRAVOLIOSurfaceMaterialIntegrityStatus.BlockedByFramePairing
            End If

            If Not slotRoutingReady Then
                status = DRAVOLIOSurfaceMaterialIntegrityStatus.BlockedBySlotRouting
            End If

            If Not designerIntegrationReady Then
                status = DRAVOLIOSurfaceMaterialIntegrityStatus.BlockedByDesignerIntegration
            End If

            If Not scopeReady Then
                status = DRAVOLIOSurfaceMaterialIntegrityStatus.BlockedByScopeBoundary
            End If

            If Not runtimeRouteReady Then
                status = DRAVOLIOSurfaceMaterialIntegrityStatus.BlockedByRuntimeRoute
            End If

            ' Counts come from the raw registry arrays, so null entries still count in the
            ' definition and profile totals even though the canonical checks reject them.
            Return New DRAVOLIOSurfaceMaterialIntegrityReport(
                "Surface Material Integrity",
                status,
                If(allDefinitions Is Nothing, 0, allDefinitions.Length),
                If(publicDefinitions Is Nothing, 0, publicDefinitions.Length),
                nativeVariantCount,
                If(slotProfiles Is Nothing, 0, slotProfiles.Length),
                totalAssignmentCount,
                definitionsReady,
                framePairingReady,
                slotRoutingReady,
                designerIntegrationReady,
                scopeReady,
                runtimeRouteReady,
                "Canonical materials, native variants, frame pairings, generic slots, designer projection, and runtime material-key routing are checked from their official owners.")
        End Function

        ''' <summary>
        ''' Counts definitions that are both native variants and identity-preserving; a native
        ''' variant that does not preserve identity is left out. The result feeds
        ''' IdentityPreservingNativeVariantCount, which must be at least 2 for IsCommerciallyReady.
        ''' </summary>
        Private Shared Function CountNativeIdentityVariants(definitions() As DRAVOLIOSurfaceMaterialDefinition) As Integer
            If definitions Is Nothing Then
                Return 0
            End If

            Dim count As Integer = 0

            For Each definition In definitions
                If definition IsNot Nothing AndAlso
                   definition.IsNativeVariant AndAlso
                   definition.PreservesMaterialIdentity Then
                    count += 1
                End If
            Next

            Return count
        End Function

        ''' <summary>
        ''' Sums Assignments().Length over the non-null profiles; for example, three profiles with
        ''' 4, 3 and 3 assignments give 10, the minimum IsCommerciallyReady accepts.
        ''' </summary>
        Private Shared Function CountSlotAssignments(slotProfiles() As DRAVOLIOSurfaceMaterialSlotProfile) As Integer
            If slotProfiles Is Nothing Then
                Return 0
            End If

            Dim count As Integer = 0

            For Each profile In slotProfiles
                If profile IsNot Nothing Then
                    count += profile.Assignments().Length
                End If
            Next

            Return count
        End Function

        ''' <summary>
        ''' Requires at least eight definitions, and every one of them must pass; the first failing
        ''' definition returns False without checking the rest.
        ''' </summary>
        Private Shared Function HasCanonicalMaterialDefinitions(definitions() As DRAVOLIOSurfaceMaterialDefinition) As Boolean
            If definitions Is Nothing OrElse definitions.Length < 8 Then
                Return False
            End If

            For Each definition In definitions
                If definition Is Nothing Then
                    Return False
                End If

                If Not IsCanonicalMaterialKey(definition.Id) Then
                    Return False
                End If

                ' DisplayName goes through the same filter, so an empty or whitespace display name
                ' fails here, because the filter treats empty text as forbidden.
                If ContainsElementSpecificTerm(definition.Id) OrElse
                   ContainsElementSpecificTerm(definition.DisplayName) Then
                    Return False
                End If

                If definition.Material Is Nothing Then
                    Return False
                End If

                If Not String.Equals(definition.Id, definition.Material.Id, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                ' Unknown in any of category, variant or theme influence mode marks the definition
                ' as incomplete.
                If definition.Category = DRAVOLIOSurfaceMaterialCategory.Unknown Then
                    Return False
                End If

                If definition.MaterialVariant = DRAVOLIOSurfaceMaterialVariant.Unknown Then
                    Return False
                End If

                If definition.ThemeInfluenceMode = DRAVOLIOSurfaceTreatmentThemeInfluenceMode.Unknown Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Checks the default frame on every definition first, then each profile's key, display
        ''' name and assignments; an empty definition or profile array fails outright.
        ''' </summary>
        Private Shared Function HasCanonicalFramePairing(definitions() As DRAVOLIOSurfaceMaterialDefinition, slotProfiles() As DRAVOLIOSurfaceMaterialSlotProfile) As Boolean
            If definitions Is Nothing OrElse definitions.Length = 0 Then
                Return False
            End If

            If slotProfiles Is Nothing OrElse slotProfiles.Length = 0 Then
                Return False
            End If

            ' Default frames are checked for every definition, including ones
            ' HasCanonicalMaterialDefinitions would reject, so a null definition fails both
            ' checks.
            For Each definition In definitions
                If definition Is Nothing Then
                    Return False
                End If

                ' Defaultrahmen muss ein bekannter Rahmenschlüssel sein.
                If Not DRAVOLIOSurfaceFrameIds.IsKnownFrameKey(definition.DefaultFrameKey) Then
                    Return False
                End If
            Next

            For Each profile In slotProfiles
                If profile Is Nothing Then
                    Return False
                End If

                ' This prefix check must come first. It ensures the trimmed Id is at least as long
                ' as the prefix, which the Substring call below relies on. An Id that is exactly
                ' the prefix leaves an empty remainder, and the filter rejects empty text.
                If Not IsCanonicalProfileKey(profile.Id) Then
                    Return False
                End If

                ' The canonical prefix itself contains "file", so only the part after it is checked.
                If ContainsElementSpecificTerm(profile.Id.Trim().Substring("surface.material-profile.".Length)) OrElse
                   ContainsElementSpecificTerm(profile.DisplayName) Then
                    Return False
                End If

                ' Each assignment needs a generic slot name, a registered material key, a known
                ' frame key, keys that pass the filter, and a strength level from 1 to 6.
                For Each assignment In profile.Assignments()
                    If assignment Is Nothing Then
                        Return False
                    End If

                    ' Slot muss generisch sein.
                    If Not DRAVOLIOSurfaceSlotCatalog.IsGenericSlotName(assignment.Slot) Then
                        Return False
                    End If

                    ' Das zugewiesene Material muss in der Material-Registry existieren.
                    If Not DRAVOLIOSurfaceMaterialRegistry.Contains(assignment.MaterialKey) Then
                        Return False
                    End If

                    ' Rahmen muss ein bekannter Rahmenschlüssel sein.
                    If Not DRAVOLIOSurfaceFrameIds.IsKnownFrameKey(assignment.FrameKey) Then
                        Return False
                    End If

                    ' Material- und Rahmenschlüssel dürfen keine element-spezifischen Begriffe enthalten.
                    If ContainsElementSpecificTerm(assignment.MaterialKey) OrElse
                       ContainsElementSpecificTerm(assignment.FrameKey) Then
                        Return False
                    End If

                    ' Both ends of the range are allowed: a level of 1 or 6 passes, while 0 or 7
                    ' fails.
                    If assignment.SurfaceStrengthLevel < 1 OrElse assignment.SurfaceStrengthLevel > 6 Then
                        Return False
                    End If
                Next
            Next

            Return True
        End Function

        ''' <summary>
        ''' Probes the resolver with free text for a card on the Root slot and expects the canonical
        ''' native crystal-ice key and IsRuntimeReady. It then asks the runtime visual for the same
        ''' consumer, text and strength and expects the identical key. The route counts as ready
        ''' only when both paths agree.
        ''' </summary>
        Private Shared Function HasRuntimeMaterialKeyRoute() As Boolean
            Dim route = DRAVOLIOSurfaceMaterialSlotResolver.ResolveMaterialKey(
                DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                "crystal ice native",
                DRAVOLIOSurfaceSlot.Root,
                DRAVOLIOSurfaceRole.Card,
                DRAVOLIOSurfaceFrameStrength.Level4)

            If route Is Nothing Then
                Return False
            End If

            If Not String.Equals(route.MaterialKey, "surface.material.crystal-ice.native", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            If Not route.IsRuntimeReady Then
                Return False
            End If

            Return String.Equals(
                DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisual.ResolveRuntimeMaterialKey(
                    DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                    "crystal ice native",
                    DRAVOLIOSurfaceFrameStrength.Level4,
                    True),
                "surface.material.crystal-ice.native",
                StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Only the prefix is checked, after trimming and ignoring case; anything may follow it.
        ''' </summary>
        Private Shared Function IsCanonicalMaterialKey(value As String) As Boolean
            Dim text = If(value, String.Empty).Trim()
            Return text.StartsWith("surface.material.", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function IsCanonicalProfileKey(value As String) As Boolean
            Dim text = If(value, String.Empty).Trim()
            Return text.StartsWith("surface.material-profile.", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Matching is a plain substring search on the trimmed, lower-cased text, so terms also
        ''' match inside longer words: "texture" hits "text", "runtime" hits "time" and "stable"
        ''' hits "tab". Empty or null text counts as a match, so blank keys and display names fail
        ''' every check that uses this filter.
        ''' </summary>
        Private Shared Function ContainsElementSpecificTerm(value As String) As Boolean
            Dim text = If(value, String.Empty).Trim().ToLowerInvariant()

            If text.Length = 0 Then
                Return True
            End If

            ' The list is rebuilt on every call; order does not matter, because any hit returns
            ' True.
            Dim forbiddenTerms() As String = {
                "accordion",
                "avatar",
                "badge",
                "button",
                "calendar",
                "checkbox",
                "chart",
                "combobox",
                "datagrid",
                "date",
                "drawer",
                "dropdown",
                "expander",
                "file",
                "grid",
                "imageviewer",
                "kanban",
                "listbox",
                "listview",
                "menu",
                "numeric",
                "password",
                "picker",
                "preview",
                "progressbar",
                "radiobutton",
                "rating",
                "slider",
                "tab",
                "taginput",
                "text",
                "time",
                "toast",
                "toolbar",
                "tooltip",
                "tree",
                "wizard"
            }

            For Each term In forbiddenTerms
                If text.IndexOf(term, StringComparison.Ordinal) >= 0 Then
                    Return True
                End If
            Next

            Return False
        End Function
    End Class
End Namespace
