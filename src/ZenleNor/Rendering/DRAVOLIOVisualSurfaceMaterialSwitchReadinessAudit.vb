' Checks the scoped surface material runtime switch by running a series of probes against it and
' packaging the results into a readiness report. Each probe opens its own scope with the same test
' material key, queries one resolution path and disposes the scope before the next probe starts.
' Between the first probe and the rest, the switch's static state is read to confirm it has
' returned to an inactive default. DetermineStatus turns the six probe results into one status,
' reporting the first blocker. Two fixed label lists go to the report, which adds minimum counts
' before it considers itself closed.
Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOVisualSurfaceMaterialSwitchReadinessAudit

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Order matters here. The gateway probe opens and disposes a scope before
        ''' defaultStateIsInert is read, so the inert check also confirms that disposing a scope
        ''' restores the inactive default state.
        ''' </summary>
        Friend Shared Function BuildCurrentSurfaceMaterialSwitchReadiness() As DRAVOLIOVisualSurfaceMaterialSwitchReadinessReport
            Dim hasRuntimeSwitchGateway As Boolean = ProbeRuntimeSwitchGateway()
            ' Inert means the switch is inactive and both its active profile id and active
            ' material key are accepted as switchable defaults.
            Dim defaultStateIsInert As Boolean =
                Not DRAVOLIOSurfaceMaterialRuntimeSwitch.IsActive AndAlso
                DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultProfileId(DRAVOLIOSurfaceMaterialRuntimeSwitch.ActiveProfileId) AndAlso
                DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(DRAVOLIOSurfaceMaterialRuntimeSwitch.ActiveMaterialKey)
            Dim slotResolverUsesRuntimeSwitch As Boolean = ProbeSlotResolverScopedSwitch()
            Dim runtimeSurfaceUsesRuntimeSwitch As Boolean = ProbeRuntimeSurfaceScopedSwitch()
            Dim frameBackedSurfacesUseRuntimeSwitchWhenActive As Boolean = ProbeFrameBackedScopedSwitch()
            Dim explicitMaterialOverridesStayExplicit As Boolean = ProbeExplicitMaterialOverrideProtection()
            Dim status As DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus = DetermineStatus(
                hasRuntimeSwitchGateway,
                defaultStateIsInert,
                slotResolverUsesRuntimeSwitch,
                runtimeSurfaceUsesRuntimeSwitch,
                frameBackedSurfacesUseRuntimeSwitchWhenActive,
                explicitMaterialOverridesStayExplicit)

            Return New DRAVOLIOVisualSurfaceMaterialSwitchReadinessReport(
                "ZenleNor Surface Material Switch Readiness",
                status,
                hasRuntimeSwitchGateway,
                defaultStateIsInert,
                slotResolverUsesRuntimeSwitch,
                runtimeSurfaceUsesRuntimeSwitch,
                frameBackedSurfacesUseRuntimeSwitchWhenActive,
                explicitMaterialOverridesStayExplicit,
                SwitchableSurfaceFamilies,
                FrameBackedSwitchConsumers)
        End Function

        ''' <summary>
        ''' Reports only the first failing probe, in the order gateway, default state, slot
        ''' resolver, runtime surface, frame-backed, explicit override. For example, if the slot
        ''' resolver and the explicit-override probes both fail, the result is
        ''' BlockedBySlotResolverBypass.
        ''' </summary>
        Private Shared Function DetermineStatus(
            hasRuntimeSwitchGateway As Boolean,
            defaultStateIsInert As Boolean,
            slotResolverUsesRuntimeSwitch As Boolean,
            runtimeSurfaceUsesRuntimeSwitch As Boolean,
            frameBackedSurfacesUseRuntimeSwitchWhenActive As Boolean,
            explicitMaterialOverridesStayExplicit As Boolean) As DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus
            If Not hasRuntimeSwitchGateway Then
                Return DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus.BlockedByMissingRuntimeSwitch
            End If

            If Not defaultStateIsInert Then
                Return DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus.BlockedByNonInertDefault
            End If

            If Not slotResolverUsesRuntimeSwitch Then
                Return DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus.BlockedBySlotResolverBypass
            End If

            If Not runtimeSurfaceUsesRuntimeSwitch Then
                Return DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus.BlockedByRuntimeSurfaceBypass
            End If

            If Not frameBackedSurfacesUseRuntimeSwitchWhenActive Then
                Return DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus.BlockedByFrameBackedSurfaceBypass
            End If

            If Not explicitMaterialOverridesStayExplicit Then
                Return DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus.BlockedByExplicitOverrideRegression
            End If

            Return DRAVOLIOVisualSurfaceMaterialSwitchReadinessStatus.Closed
        End Function

        ''' <summary>
        ''' The Return inside Using still disposes the scope after the expression is evaluated. The
        ''' probe passes only if a scope object is returned, the switch reports active, and the
        ''' active key equals the requested key, ignoring case.
        ''' </summary>
        Private Shared Function ProbeRuntimeSwitchGateway() As Boolean
            Using scope As IDisposable = DRAVOLIOSurfaceMaterialRuntimeSwitch.BeginMaterialScope("surface.material.crystal-ice")
                Return scope IsNot Nothing AndAlso
                       DRAVOLIOSurfaceMaterialRuntimeSwitch.IsActive AndAlso
                       String.Equals(
                           DRAVOLIOSurfaceMaterialRuntimeSwitch.ActiveMaterialKey,
                           "surface.material.crystal-ice",
                           StringComparison.OrdinalIgnoreCase)
            End Using
        End Function

        ''' <summary>
        ''' Asks the slot resolver for a card root slot with "auto" and Level3 while the scope is
        ''' open. The probe passes only if the route comes back carrying the scoped key, not some
        ''' other key.
        ''' </summary>
        Private Shared Function ProbeSlotResolverScopedSwitch() As Boolean
            Using scope As IDisposable = DRAVOLIOSurfaceMaterialRuntimeSwitch.BeginMaterialScope("surface.material.crystal-ice")
                Dim route As DRAVOLIOSurfaceMaterialSlotRoute = DRAVOLIOSurfaceMaterialSlotResolver.ResolveMaterialKey(
                    DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                    "auto",
                    DRAVOLIOSurfaceSlot.Root,
                    DRAVOLIOSurfaceRole.Card,
                    DRAVOLIOSurfaceFrameStrength.Level3)

                Return route IsNot Nothing AndAlso
                       String.Equals(
                           route.MaterialKey,
                           "surface.material.crystal-ice",
                           StringComparison.OrdinalIgnoreCase)
            End Using
        End Function

        ''' <summary>
        ''' Same scoped key, resolved through the runtime material body instead of the slot
        ''' resolver. A Nothing result fails the comparison without throwing.
        ''' </summary>
        Private Shared Function ProbeRuntimeSurfaceScopedSwitch() As Boolean
            Using scope As IDisposable = DRAVOLIOSurfaceMaterialRuntimeSwitch.BeginMaterialScope("surface.material.crystal-ice")
                Dim resolvedMaterialKey As String = DRAVOLIOSurfaceTreatmentRuntimeMaterialBody.ResolveMaterialKey(
                    DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                    "auto",
                    DRAVOLIOSurfaceFrameStrength.Level3,
                    False)

                Return String.Equals(
                    resolvedMaterialKey,
                    "surface.material.crystal-ice",
                    StringComparison.OrdinalIgnoreCase)
            End Using
        End Function

        ''' <summary>
        ''' Both outputs start as empty strings, so profileId.Length can be read even if the call
        ''' leaves them unchanged. AndAlso skips the key and profile checks when resolution reports
        ''' False. The probe also requires a non-empty profile id.
        ''' </summary>
        Private Shared Function ProbeFrameBackedScopedSwitch() As Boolean
            Using scope As IDisposable = DRAVOLIOSurfaceMaterialRuntimeSwitch.BeginMaterialScope("surface.material.crystal-ice")
                Dim materialKey As String = String.Empty
                Dim profileId As String = String.Empty
                Dim resolved As Boolean = DRAVOLIOSurfaceMaterialRuntimeSwitch.TryResolveActiveMaterialForImplicit(
                    "auto",
                    False,
                    materialKey,
                    profileId)

                Return resolved AndAlso
                       String.Equals(
                           materialKey,
                           "surface.material.crystal-ice",
                           StringComparison.OrdinalIgnoreCase) AndAlso
                       profileId.Length > 0
            End Using
        End Function

        ''' <summary>
        ''' The scope selects one key while the call asks explicitly for another, with the True
        ''' flag. The probe passes only if the explicit request wins and the explicitly requested
        ''' key is returned despite the active scope.
        ''' </summary>
        Private Shared Function ProbeExplicitMaterialOverrideProtection() As Boolean
            Using scope As IDisposable = DRAVOLIOSurfaceMaterialRuntimeSwitch.BeginMaterialScope("surface.material.crystal-ice")
                Dim resolvedMaterialKey As String = DRAVOLIOSurfaceMaterialRuntimeSwitch.ResolveRuntimeMaterialKey(
                    DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                    "surface.material.soft-mist",
                    True,
                    DRAVOLIOSurfaceSlot.Root)

                Return String.Equals(
                    resolvedMaterialKey,
                    "surface.material.soft-mist",
                    StringComparison.OrdinalIgnoreCase)
            End Using
        End Function

        ''' <summary>
        ''' Six labels. The report needs at least five distinct non-blank entries after trimming.
        ''' </summary>
        Private Shared Function SwitchableSurfaceFamilies() As IReadOnlyList(Of String)
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
                "Card primitive broad surfaces",
                "Default/public surface material consumers",
                "Direct runtime container surfaces",
                "Frame-backed list/menu/tree/toast surfaces",
                "Acrylic primitive shell surfaces",
                "Semantic component surface gateway routes"
            })
        End Function

        ''' <summary>
        ''' Six consumer names. The report needs at least six distinct entries, so removing or
        ''' duplicating any one of them leaves IsClosed False.
        ''' </summary>
        Private Shared Function FrameBackedSwitchConsumers() As IReadOnlyList(Of String)
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIOListBox",
                "DRAVOLIOListView",
                "DRAVOLIOTreeRenderer",
                "DRAVOLIODropDownListFloatContent",
                "DropDownMenuRenderer",
                "DRAVOLIOToastRenderer"
            })
        End Function

    End Class

End Namespace
