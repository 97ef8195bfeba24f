' Checks that every surface-treatment stage report agrees with the consumer catalog, and folds the
' result into one alignment report. BuildFinalConsumerProofAlignment builds six stage reports and
' reads the registered material profiles. It then compares each report's entry and ready counts,
' readiness flag and contained consumer kinds against the catalog's counts and lists. The
' per-stage ContainsAll helpers do the kind-by-kind check, and DetermineStatus turns six of the
' resulting flags into one status by taking the first failing stage in a fixed order. Three more
' flags are computed and carried in the report but do not affect the status.
Imports ZenleNor.Rendering

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentConsumerProofAlignmentAudit

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each stage flag needs a non-null report, so a builder that returns Nothing makes that
        ''' flag False and its entry count 0 instead of throwing. Each builder is called once, in
        ''' the order shown, before any comparison.
        ''' </summary>
        Friend Shared Function BuildFinalConsumerProofAlignment() As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentReport
            Dim ownershipReport As DRAVOLIOSurfaceTreatmentOwnershipReport =
                DRAVOLIOSurfaceTreatmentOwnershipInventoryBuilder.BuildCurrentSurfaceTreatmentInventory()
            Dim captureReport As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport =
                DRAVOLIOSurfaceTreatmentCurrentVisualCaptureBuilder.BuildLowRiskCurrentVisualCapture()
            Dim runtimeAlignmentReport As DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport =
                DRAVOLIOSurfaceTreatmentRuntimeAlignmentBuilder.BuildLowRiskRuntimeAlignment()
            Dim runtimeSurfaceVisualApplicationReport As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationReport =
                DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationBuilder.BuildRuntimeSurfaceVisualApplicationReadiness()
            Dim frameProofReport As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport =
                DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningBuilder.BuildFrameRuntimeProofPlanning()
            Dim scopeBoundaryReport As DRAVOLIOSurfaceTreatmentScopeBoundaryReport =
                DRAVOLIOSurfaceTreatmentScopeBoundaryAudit.BuildSurfaceOnlyScopeBoundary()
            Dim materialProfiles As DRAVOLIOSurfaceTreatmentMaterialProfile() =
                DRAVOLIOSurfaceTreatmentMaterialProfileCatalog.RegisteredProfiles()

            ' These catalog counts are the reference every stage report is measured against.
            ' frameProofConsumerCount is used only in fullCoverageObserved and the report, never
            ' in a stage match.
            Dim ownershipConsumerCount As Integer =
                DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumerCount
            Dim captureConsumerCount As Integer =
                DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentVisualCaptureConsumerCount
            Dim runtimeConsumerCount As Integer =
                DRAVOLIOSurfaceTreatmentConsumerCatalog.LowRiskRuntimeAlignedConsumerCount
            Dim runtimeSurfaceVisualConsumerCount As Integer =
                DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumerCount
            Dim frameProofConsumerCount As Integer =
                DRAVOLIOSurfaceTreatmentConsumerCatalog.FrameRuntimeProofConsumerCount
            ' A null profile array counts as zero profiles, and this count also drives the
            ' expected number of frame proof plans on the next line.
            Dim materialProfileCount As Integer =
                If(materialProfiles Is Nothing, 0, materialProfiles.Length)
            Dim expectedFrameProofCount As Integer =
                DRAVOLIOSurfaceTreatmentConsumerCatalog.ExpectedFrameRuntimeProofPlanCount(materialProfileCount)

            ' Count equality plus the kind-by-kind containment check catches both missing and
            ' surplus entries, as long as the catalog lists each kind once.
            Dim inventoryMatchesCatalog As Boolean =
                ownershipReport IsNot Nothing AndAlso
                ownershipReport.EntryCount = ownershipConsumerCount AndAlso
                ownershipReport.HasCompleteOwnershipInventory AndAlso
                ContainsAllInventoryConsumers(ownershipReport)

            ' Each capture consumer must be present and also captured as low risk: with a catalog
            ' count of 6, EntryCount 6 with LowRiskCapturedCount 5 still fails.
            Dim captureMatchesCatalog As Boolean =
                captureReport IsNot Nothing AndAlso
                captureReport.EntryCount = captureConsumerCount AndAlso
                captureReport.LowRiskCapturedCount = captureConsumerCount AndAlso
                captureReport.ReadyForLowRiskRuntimeAlignmentPlanning AndAlso
                ContainsAllCaptureConsumers(captureReport)

            Dim runtimeMatchesCatalog As Boolean =
                runtimeAlignmentReport IsNot Nothing AndAlso
                runtimeAlignmentReport.EntryCount = runtimeConsumerCount AndAlso
                runtimeAlignmentReport.LowRiskAlignedCount = runtimeConsumerCount AndAlso
                runtimeAlignmentReport.ReadyForLowRiskFramePairingPlanning AndAlso
                ContainsAllRuntimeAlignmentConsumers(runtimeAlignmentReport)

            ' This stage is matched on ReadySurfaceCount rather than a low-risk count, so every
            ' listed surface must be ready.
            Dim runtimeSurfaceVisualApplicationMatchesCatalog As Boolean =
                runtimeSurfaceVisualApplicationReport IsNot Nothing AndAlso
                runtimeSurfaceVisualApplicationReport.EntryCount = runtimeSurfaceVisualConsumerCount AndAlso
                runtimeSurfaceVisualApplicationReport.ReadySurfaceCount = runtimeSurfaceVisualConsumerCount AndAlso
                runtimeSurfaceVisualApplicationReport.ReadyForSurfaceVisualMaterialSelection AndAlso
                ContainsAllRuntimeSurfaceVisualConsumers(runtimeSurfaceVisualApplicationReport)

            ' Frame proof is compared with the count derived from the material profiles, not with
            ' FrameRuntimeProofConsumerCount. Profile coverage must equal the profile count
            ' exactly.
            Dim frameProofMatchesCatalog As Boolean =
                frameProofReport IsNot Nothing AndAlso
                frameProofReport.EntryCount = expectedFrameProofCount AndAlso
                frameProofReport.LowRiskFrameRuntimeProofPlanCount = expectedFrameProofCount AndAlso
                frameProofReport.MaterialProfileCoverageCount = materialProfileCount AndAlso
                frameProofReport.ReadyForFutureFrameRuntimeProofPlanning AndAlso
                ContainsAllFrameProofConsumers(frameProofReport)

            ' Cross-checks the scope boundary audit's own tallies against the same catalog counts
            ' used above, so the boundary report and the stage reports must agree.
            Dim surfaceOnlyScopeLocked As Boolean =
                scopeBoundaryReport IsNot Nothing AndAlso
                scopeBoundaryReport.IsSurfaceOnlyScopeLocked AndAlso
                scopeBoundaryReport.InventoryEntryCount = ownershipConsumerCount AndAlso
                scopeBoundaryReport.CapturedLowRiskSurfaceCount = captureConsumerCount AndAlso
                scopeBoundaryReport.RuntimeAlignedSurfaceCount = runtimeConsumerCount AndAlso
                scopeBoundaryReport.FrameRuntimeProofPlanCount = expectedFrameProofCount

            ' Starts from inventoryMatchesCatalog, so an inventory mismatch also clears this flag
            ' even when every report excludes interactive controls.
            Dim interactiveControlsExcluded As Boolean =
                inventoryMatchesCatalog AndAlso
                captureReport IsNot Nothing AndAlso captureReport.ExcludesInteractiveControls AndAlso
                runtimeAlignmentReport IsNot Nothing AndAlso runtimeAlignmentReport.ExcludesInteractiveControls AndAlso
                runtimeSurfaceVisualApplicationReport IsNot Nothing AndAlso
                runtimeSurfaceVisualApplicationReport.ExcludesInteractiveControls AndAlso
                frameProofReport IsNot Nothing AndAlso frameProofReport.ExcludesInteractiveControls AndAlso
                scopeBoundaryReport IsNot Nothing AndAlso scopeBoundaryReport.KeepsInteractiveControlsOutOfSurfaceTreatment AndAlso
                DRAVOLIOSurfaceTreatmentConsumerCatalog.InteractiveControlsAreOutOfScope

            ' Worked case: ownership 10, capture 6, runtime 6, frame proof 6 and runtime surface
            ' visual 10 give True. Dropping runtime surface visual to 9, or frame proof to 5,
            ' gives False. This flag does not affect the status.
            Dim fullCoverageObserved As Boolean =
                ownershipConsumerCount > 0 AndAlso
                captureConsumerCount > 0 AndAlso
                runtimeConsumerCount = captureConsumerCount AndAlso
                frameProofConsumerCount = runtimeConsumerCount AndAlso
                runtimeSurfaceVisualConsumerCount >= ownershipConsumerCount

            Dim noParallelMaterialOrFramePath As Boolean =
                scopeBoundaryReport IsNot Nothing AndAlso scopeBoundaryReport.HasNoParallelMaterialOrFramePath

            ' Only these six flags feed the status. fullCoverageObserved,
            ' interactiveControlsExcluded and noParallelMaterialOrFramePath are only reported
            ' alongside it.
            Dim status As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus =
                DetermineStatus(
                    inventoryMatchesCatalog,
                    captureMatchesCatalog,
                    runtimeMatchesCatalog,
                    runtimeSurfaceVisualApplicationMatchesCatalog,
                    frameProofMatchesCatalog,
                    surfaceOnlyScopeLocked)

            ' The arguments are positional: title, status, catalog-side counts, profile and
            ' expected proof counts, per-report entry counts (0 for a missing report), then the
            ' nine flags. They must stay in the report constructor's parameter order.
            Return New DRAVOLIOSurfaceTreatmentConsumerProofAlignmentReport(
                "Surface Treatment Final Consumer/Proof Alignment",
                status,
                ownershipConsumerCount,
                captureConsumerCount,
                runtimeConsumerCount,
                runtimeSurfaceVisualConsumerCount,
                frameProofConsumerCount,
                materialProfileCount,
                expectedFrameProofCount,
                If(ownershipReport Is Nothing, 0, ownershipReport.EntryCount),
                If(captureReport Is Nothing, 0, captureReport.EntryCount),
                If(runtimeAlignmentReport Is Nothing, 0, runtimeAlignmentReport.EntryCount),
                If(runtimeSurfaceVisualApplicationReport Is Nothing, 0, runtimeSurfaceVisualApplicationReport.EntryCount),
                If(frameProofReport Is Nothing, 0, frameProofReport.EntryCount),
                inventoryMatchesCatalog,
                captureMatchesCatalog,
                runtimeMatchesCatalog,
                runtimeSurfaceVisualApplicationMatchesCatalog,
                frameProofMatchesCatalog,
                surfaceOnlyScopeLocked,
                fullCoverageObserved,
                interactiveControlsExcluded,
                noParallelMaterialOrFramePath)
        End Function


        ''' <summary>
        ''' Checks run in pipeline order and the first False wins. If both inventory and capture
        ''' drift, only the ownership inventory block is reported. Aligned needs all six flags True.
        ''' </summary>
        Private Shared Function DetermineStatus(
                inventoryMatchesCatalog As Boolean,
                captureMatchesCatalog As Boolean,
                runtimeMatchesCatalog As Boolean,
                runtimeApplicationMatchesCatalog As Boolean,
                frameProofMatchesCatalog As Boolean,
                surfaceOnlyScopeLocked As Boolean) As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus

            If Not inventoryMatchesCatalog Then
                Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.BlockedByOwnershipInventoryDrift
            End If

            If Not captureMatchesCatalog Then
                Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.BlockedByCurrentVisualCaptureDrift
            End If

            If Not runtimeMatchesCatalog Then
                Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.BlockedByRuntimeAlignmentDrift
            End If

            If Not runtimeApplicationMatchesCatalog Then
                Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.BlockedByRuntimeSurfaceVisualApplicationDrift
            End If

            If Not frameProofMatchesCatalog Then
                Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.BlockedByFrameRuntimeProofDrift
            End If

            If Not surfaceOnlyScopeLocked Then
                Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.BlockedBySurfaceOnlyScopeDrift
            End If

            Return DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.Aligned
        End Function

        ''' <summary>
        ''' Returns False for a null report and True when the catalog list is empty; otherwise it
        ''' stops at the first catalog kind the report lacks. The other four helpers follow the same
        ''' pattern, each with its own catalog list and lookup.
        ''' </summary>
        Private Shared Function ContainsAllInventoryConsumers(report As DRAVOLIOSurfaceTreatmentOwnershipReport) As Boolean
            If report Is Nothing Then
                Return False
            End If

            Dim consumers As DRAVOLIOSurfaceTreatmentConsumerKind() =
                DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumers()

            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In consumers
                If Not report.ContainsConsumerKind(consumerKind) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Private Shared Function ContainsAllCaptureConsumers(report As DRAVOLIOSurfaceTreatmentCurrentVisualCaptureReport) As Boolean
            If report Is Nothing Then
                Return False
            End If

            Dim consumers As DRAVOLIOSurfaceTreatmentConsumerKind() =
                DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentVisualCaptureConsumers()

            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In consumers
                If Not report.ContainsConsumerKind(consumerKind) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Private Shared Function ContainsAllRuntimeAlignmentConsumers(report As DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport) As Boolean
            If report Is Nothing Then
                Return False
            End If

            Dim consumers As DRAVOLIOSurfaceTreatmentConsumerKind() =
                DRAVOLIOSurfaceTreatmentConsumerCatalog.LowRiskRuntimeAlignedConsumers()

            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In consumers
                If Not report.ContainsConsumerKind(consumerKind) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Private Shared Function ContainsAllRuntimeSurfaceVisualConsumers(report As DRAVOLIOSurfaceTreatmentRuntimeSurfaceVisualApplicationReport) As Boolean
            If report Is Nothing Then
                Return False
            End If

            Dim consumers As DRAVOLIOSurfaceTreatmentConsumerKind() =
                DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumers()

            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In consumers
                ' This report type is queried through Contains rather than ContainsConsumerKind.
                If Not report.Contains(consumerKind) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Private Shared Function ContainsAllFrameProofConsumers(report As DRAVOLIOSurfaceTreatmentFrameRuntimeProofPlanningReport) As Boolean
            If report Is Nothing Then
                Return False
            End If

            Dim consumers As DRAVOLIOSurfaceTreatmentConsumerKind() =
                DRAVOLIOSurfaceTreatmentConsumerCatalog.FrameRuntimeProofConsumers()

            For Each consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind In consumers
                ' Presence alone is not enough here: each frame proof consumer needs a low-risk
                ' plan in the report.
                If Not report.ContainsLowRiskPlanFor(consumerKind) Then
                    Return False
                End If
            Next

            Return True
        End Function

    End Class

End Namespace
