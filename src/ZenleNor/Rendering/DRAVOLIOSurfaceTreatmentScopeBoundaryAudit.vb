' Builds the surface-only scope boundary verdict from five stage reports and the registered
' material profiles. The stage reports are the ownership inventory, current visual capture,
' runtime alignment, frame runtime proof planning and runtime surface visual application. These
' inputs are folded into three gate flags plus a material-name check. The gates run in sequence to
' pick one blocker status, and every gathered figure goes to
' DRAVOLIOSurfaceTreatmentScopeBoundaryReport, whose constructor makes the final locked decision.
' The class has only shared members and a private constructor, so it is used without instances.
Option Explicit On
Option Strict On
Option Infer Off

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentScopeBoundaryAudit

        ''' <summary>
        ''' The private constructor prevents instantiation, so all use goes through the shared
        ''' builder.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Calls the five stage builders and the profile catalog on every invocation; nothing in
        ''' this method keeps their results between calls.
        ''' </summary>
        Friend Shared Function BuildSurfaceOnlyScopeBoundary() As DRAVOLIOSurfaceTreatmentScopeBoundaryReport
            Dim ownershipInventory As DRAVOLIOSurfaceTreatmentOwnershipReport =
            DRAVOLIOSurfaceTreatmentOwnershipInventoryBuilder.BuildCurrentSurfaceTreatmentInventory()

            Dim currentVisualCapture As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport =
            DRAVOLIOSurfaceTreatmentCurrentVisualCaptureBuilder.BuildLowRiskCurrentVisualCapture()

            Dim runtimeAlignment As DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport =
            DRAVOLIOSurfaceTreatmentRuntimeAlignmentBuilder.BuildLowRiskRuntimeAlignment()

            Dim frameRuntimeProofPlanning As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport =
            DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningBuilder.BuildFrameRuntimeProofPlanning()

            Dim runtimeSurfaceVisualApplication As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationReport =
            DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationBuilder.BuildRuntimeSurfaceVisualApplicationReadiness()

            Dim materialProfiles As DRAVOLIOSurfaceTreatmentMaterialProfile() =
            DRAVOLIOSurfaceTreatmentMaterialProfileCatalog.RegisteredProfiles()

            ' Computed here but only reported: a non-generic name set does not change the status.
            ' It takes effect later through the report's IsSurfaceOnlyScopeLocked.
            Dim materialNamesAreGeneric As Boolean = HasGenericMaterialNames(materialProfiles)

            ' True only when all five stage reports and the consumer catalog agree that
            ' interactive controls are excluded. One dissenting source makes the whole flag False.
            Dim keepsInteractiveControlsOutOfSurfaceTreatment As Boolean =
            ownershipInventory.ExcludesInteractiveControlConsumers AndAlso
            currentVisualCapture.ExcludesInteractiveControls AndAlso
            runtimeAlignment.ExcludesInteractiveControls AndAlso
            frameRuntimeProofPlanning.ExcludesInteractiveControls AndAlso
            runtimeSurfaceVisualApplication.ExcludesInteractiveControls AndAlso
            DRAVOLIOSurfaceTreatmentConsumerCatalog.InteractiveControlsAreOutOfScope

            ' Builds on the exclusion flag, so it is False whenever that flag is False. Beyond
            ' that it needs zero high-risk blocked runtime entries, zero interactive-control
            ' blocked frame plans, and readiness for surface visual material selection.
            Dim hasNoInteractiveControlSurfaceTreatmentPath As Boolean =
            keepsInteractiveControlsOutOfSurfaceTreatment AndAlso
            runtimeAlignment.HighRiskBlockedCount = 0 AndAlso
            frameRuntimeProofPlanning.InteractiveControlBlockedCount = 0 AndAlso
            runtimeSurfaceVisualApplication.ReadyForSurfaceVisualMaterialSelection

            ' The inventory must name the material registry DRAVOLIOSurfaceMaterialRegistry and the
            ' frame owner VisualSurfaceFrame. Any other name counts as a parallel material or
            ' frame path.
            Dim hasNoParallelMaterialOrFramePath As Boolean =
            Not ownershipInventory.HasParallelSurfaceTreatmentSystemBlocker AndAlso
            ownershipInventory.ExistingMaterialRegistryName = "DRAVOLIOSurfaceMaterialRegistry" AndAlso
            ownershipInventory.OfficialFrameOwnerName = "VisualSurfaceFrame"

            ' Starts at the success status, and any failing gate below replaces it.
            Dim status As DRAVOLIOSurfaceTreatmentScopeBoundaryStatus =
            DRAVOLIOSurfaceTreatmentScopeBoundaryStatus.SurfaceOnlyScopeLocked

            ' These checks run in order and each failing one overwrites the status. The path
            ' check applies only when the exclusion flag holds. The last failing check decides
            ' the reported blocker, so a parallel material or frame path takes precedence over
            ' the interactive-control statuses.
            If Not keepsInteractiveControlsOutOfSurfaceTreatment Then
                status = DRAVOLIOSurfaceTreatmentScopeBoundaryStatus.BlockedByInteractiveControlConsumer
            End If

            ' Without this guard, a failed exclusion would always be overwritten, because the path
            ' flag already includes the exclusion flag. For example, exclusion True,
            ' HighRiskBlockedCount 2 and a clean parallel-path check give
            ' BlockedByInteractiveControlSurfaceTreatmentPath.
            If keepsInteractiveControlsOutOfSurfaceTreatment AndAlso Not hasNoInteractiveControlSurfaceTreatmentPath Then
                status = DRAVOLIOSurfaceTreatmentScopeBoundaryStatus.BlockedByInteractiveControlSurfaceTreatmentPath
            End If

            If Not hasNoParallelMaterialOrFramePath Then
                status = DRAVOLIOSurfaceTreatmentScopeBoundaryStatus.BlockedByParallelMaterialOrFramePath
            End If

            ' Passes raw figures and flags. The report checks the status again together with the
            ' catalog counts, so SurfaceOnlyScopeLocked here is needed but not enough for a locked
            ' report.
            Return New DRAVOLIOSurfaceTreatmentScopeBoundaryReport(
            name:="Surface Treatment Surface-Only Scope Boundary",
            status:=status,
            inventoryEntryCount:=If(ownershipInventory Is Nothing, 0, ownershipInventory.EntryCount),
            capturedLowRiskSurfaceCount:=If(currentVisualCapture Is Nothing, 0, currentVisualCapture.LowRiskCapturedCount),
            runtimeAlignedSurfaceCount:=If(runtimeAlignment Is Nothing, 0, runtimeAlignment.LowRiskAlignedCount),
            frameRuntimeProofPlanCount:=If(frameRuntimeProofPlanning Is Nothing, 0, frameRuntimeProofPlanning.LowRiskFrameRuntimeProofPlanCount),
            materialProfileCount:=If(materialProfiles Is Nothing, 0, materialProfiles.Length),
            keepsMaterialNamesGeneric:=materialNamesAreGeneric,
            keepsInteractiveControlsOutOfSurfaceTreatment:=keepsInteractiveControlsOutOfSurfaceTreatment,
            hasNoInteractiveControlSurfaceTreatmentPath:=hasNoInteractiveControlSurfaceTreatmentPath,
            hasNoParallelMaterialOrFramePath:=hasNoParallelMaterialOrFramePath)

        End Function

        ''' <summary>
        ''' Returns True only if each non-Nothing profile has a key under the surface.material.
        ''' prefix with no element token, and the set includes all four required keys. A Nothing or
        ''' empty array gives False, Nothing entries are skipped, and extra generic keys are
        ''' allowed. For example, the four required keys plus surface.material.soft-linen give True,
        ''' and adding surface.material.button-glow gives False.
        ''' </summary>
        Private Shared Function HasGenericMaterialNames(ByVal profiles As DRAVOLIOSurfaceTreatmentMaterialProfile()) As Boolean
            If profiles Is Nothing OrElse profiles.Length = 0 Then Return False

            Dim hasIce As Boolean = False
            Dim hasGlass As Boolean = False
            Dim hasWarmPaper As Boolean = False
            Dim hasGraphiteMetal As Boolean = False

            For Each profile As DRAVOLIOSurfaceTreatmentMaterialProfile In profiles
                If profile Is Nothing Then Continue For

                Dim materialKey As String = (If(profile.MaterialKey, String.Empty)).Trim()
                ' An empty or whitespace key fails the whole set at once, instead of being skipped
                ' like a Nothing profile.
                If materialKey.Length = 0 Then Return False

                ' The prefix match ignores case, so SURFACE.MATERIAL.warm-paper passes. The four
                ' equality checks below also ignore case.
                If Not materialKey.StartsWith("surface.material.", StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                If ContainsElementSpecificMaterialName(materialKey) Then
                    Return False
                End If

                ' Repeating a required key does no harm, because its flag simply stays True.
                If String.Equals(materialKey, "surface.material.crystal-ice", StringComparison.OrdinalIgnoreCase) Then
                    hasIce = True
                End If

                If String.Equals(materialKey, "surface.material.frosted-glass", StringComparison.OrdinalIgnoreCase) Then
                    hasGlass = True
                End If

                If String.Equals(materialKey, "surface.material.warm-paper", StringComparison.OrdinalIgnoreCase) Then
                    hasWarmPaper = True
                End If

                If String.Equals(materialKey, "surface.material.graphite-metal", StringComparison.OrdinalIgnoreCase) Then
                    hasGraphiteMetal = True
                End If
            Next

            Return hasIce AndAlso hasGlass AndAlso hasWarmPaper AndAlso hasGraphiteMetal
        End Function

        ''' <summary>
        ''' Searches the lowercased key for substrings, so a token matches anywhere, even inside a
        ''' longer word. For example, surface.material.updated-sheen is rejected because it contains
        ''' date. Blank input counts as element-specific.
        ''' </summary>
        Private Shared Function ContainsElementSpecificMaterialName(ByVal materialKey As String) As Boolean
            Dim normalized As String = (If(materialKey, String.Empty)).Trim().ToLowerInvariant()
            If normalized.Length = 0 Then Return True

            Dim elementTokens As String() =
            {
                "button",
                "grid",
                "avatar",
                "preview",
                "toolbar",
                "date",
                "time",
                "menu",
                "toast",
                "tooltip",
                "progressbar",
                "imageviewer"
            }

            For Each token As String In elementTokens
                ' An ordinal comparison is enough here because the key was lowered with
                ' ToLowerInvariant and every token is lowercase.
                If normalized.IndexOf(token, StringComparison.Ordinal) >= 0 Then
                    Return True
                End If
            Next

            Return False
        End Function

    End Class

End Namespace
