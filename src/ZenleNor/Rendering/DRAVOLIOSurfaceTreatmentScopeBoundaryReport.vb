' Carries the result of the surface-only scope boundary audit: the chosen status, the observed
' stage counts, the material profile count and four scope flags. The constructor stores each
' argument as given and replaces a blank name with a default title. It then decides
' IsSurfaceOnlyScopeLocked once, by checking the status, the counts against
' DRAVOLIOSurfaceTreatmentConsumerCatalog, and the flags together.
Option Explicit On
Option Strict On
Option Infer Off

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentScopeBoundaryReport

        Friend ReadOnly Property Name As String

        Friend ReadOnly Property Status As DRAVOLIOSurfaceTreatmentScopeBoundaryStatus

        Friend ReadOnly Property InventoryEntryCount As Integer

        Friend ReadOnly Property CapturedLowRiskSurfaceCount As Integer

        Friend ReadOnly Property RuntimeAlignedSurfaceCount As Integer

        Friend ReadOnly Property FrameRuntimeProofPlanCount As Integer

        Friend ReadOnly Property MaterialProfileCount As Integer

        Friend ReadOnly Property KeepsMaterialNamesGeneric As Boolean

        Friend ReadOnly Property KeepsInteractiveControlsOutOfSurfaceTreatment As Boolean

        Friend ReadOnly Property HasNoInteractiveControlSurfaceTreatmentPath As Boolean

        Friend ReadOnly Property HasNoParallelMaterialOrFramePath As Boolean

        ''' <summary>
        ''' Status reflects only the gates the audit chose, but this flag also needs the counts and
        ''' the generic-name flag to pass.
        ''' </summary>
        Friend ReadOnly Property IsSurfaceOnlyScopeLocked As Boolean

        Friend Sub New(ByVal name As String,
                       ByVal status As DRAVOLIOSurfaceTreatmentScopeBoundaryStatus,
                       ByVal inventoryEntryCount As Integer,
                       ByVal capturedLowRiskSurfaceCount As Integer,
                       ByVal runtimeAlignedSurfaceCount As Integer,
                       ByVal frameRuntimeProofPlanCount As Integer,
                       ByVal materialProfileCount As Integer,
                       ByVal keepsMaterialNamesGeneric As Boolean,
                       ByVal keepsInteractiveControlsOutOfSurfaceTreatment As Boolean,
                       ByVal hasNoInteractiveControlSurfaceTreatmentPath As Boolean,
                       ByVal hasNoParallelMaterialOrFramePath As Boolean)

            Me.Name = Normalize(name, "Surface Treatment Surface-Only Scope Boundary")
            Me.Status = status
            Me.InventoryEntryCount = inventoryEntryCount
            Me.CapturedLowRiskSurfaceCount = capturedLowRiskSurfaceCount
            Me.RuntimeAlignedSurfaceCount = runtimeAlignedSurfaceCount
            Me.FrameRuntimeProofPlanCount = frameRuntimeProofPlanCount
            Me.MaterialProfileCount = materialProfileCount
            Me.KeepsMaterialNamesGeneric = keepsMaterialNamesGeneric
            Me.KeepsInteractiveControlsOutOfSurfaceTreatment = keepsInteractiveControlsOutOfSurfaceTreatment
            Me.HasNoInteractiveControlSurfaceTreatmentPath = hasNoInteractiveControlSurfaceTreatmentPath
            Me.HasNoParallelMaterialOrFramePath = hasNoParallelMaterialOrFramePath

            ' Every condition must hold. The frame plan count is compared with a catalog value
            ' computed from the material profile count, so changing the number of profiles changes
            ' the expected plan count. For example, status SurfaceOnlyScopeLocked with every count
            ' matching but only 7 profiles gives False, because at least 8 are required.
            Me.IsSurfaceOnlyScopeLocked =
                status = DRAVOLIOSurfaceTreatmentScopeBoundaryStatus.SurfaceOnlyScopeLocked AndAlso
                inventoryEntryCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumerCount AndAlso
                capturedLowRiskSurfaceCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentVisualCaptureConsumerCount AndAlso
                runtimeAlignedSurfaceCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.LowRiskRuntimeAlignedConsumerCount AndAlso
                frameRuntimeProofPlanCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.ExpectedFrameRuntimeProofPlanCount(materialProfileCount) AndAlso
                materialProfileCount >= 8 AndAlso
                keepsMaterialNamesGeneric AndAlso
                keepsInteractiveControlsOutOfSurfaceTreatment AndAlso
                hasNoInteractiveControlSurfaceTreatmentPath AndAlso
                hasNoParallelMaterialOrFramePath
        End Sub

        ''' <summary>
        ''' Uses the same trimming rule as the alignment report: Nothing or whitespace returns the
        ''' fallback, and anything else returns the trimmed text.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String,
                                          ByVal fallback As String) As String

            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then
                Return fallback
            End If

            Return normalized
        End Function

    End Class

End Namespace
