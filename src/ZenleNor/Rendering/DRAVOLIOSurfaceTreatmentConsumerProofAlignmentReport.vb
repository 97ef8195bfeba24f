' Holds a fixed snapshot of a consumer/proof alignment check. It keeps catalog counts, observed
' entry counts, per-stage match flags and scope flags, all passed in through a single constructor.
' The constructor stores each value as given, trims the name and swaps in a default title when it
' is blank, then derives IsAligned once from the status and the Boolean flags. No property has a
' setter, so a report never changes after it is built, and a caller that needs a different verdict
' must build a new instance.
Option Explicit On
Option Strict On
Option Infer Off

Namespace ZenleNor.Rendering

    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentConsumerProofAlignmentReport

        Friend ReadOnly Property Name As String

        Friend ReadOnly Property Status As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus

        Friend ReadOnly Property CatalogOwnershipConsumerCount As Integer

        Friend ReadOnly Property CatalogCurrentVisualCaptureConsumerCount As Integer

        ''' <summary>
        ''' The five Catalog counts are stored as passed and only reported. Nothing in this class
        ''' compares them with the entry counts, so they never affect IsAligned.
        ''' </summary>
        Friend ReadOnly Property CatalogLowRiskRuntimeConsumerCount As Integer

        Friend ReadOnly Property CatalogRuntimeSurfaceVisualConsumerCount As Integer

        Friend ReadOnly Property CatalogFrameRuntimeProofConsumerCount As Integer

        Friend ReadOnly Property MaterialProfileCount As Integer

        Friend ReadOnly Property ExpectedFrameRuntimeProofPlanCount As Integer

        ''' <summary>
        ''' The entry and plan counts are also stored unchecked. Whether they agree with the catalog
        ''' reaches IsAligned only through the matching Boolean flags below.
        ''' </summary>
        Friend ReadOnly Property InventoryEntryCount As Integer

        Friend ReadOnly Property CurrentVisualCaptureEntryCount As Integer

        Friend ReadOnly Property RuntimeAlignmentEntryCount As Integer

        Friend ReadOnly Property RuntimeSurfaceVisualApplicationEntryCount As Integer

        Friend ReadOnly Property FrameRuntimeProofPlanCount As Integer

        ''' <summary>
        ''' Each Matches flag arrives as a finished verdict and is taken as given. IsAligned reads
        ''' these flags, not the counts.
        ''' </summary>
        Friend ReadOnly Property InventoryMatchesCatalog As Boolean

        Friend ReadOnly Property CurrentVisualCaptureMatchesCatalog As Boolean

        Friend ReadOnly Property RuntimeAlignmentMatchesCatalog As Boolean

        Friend ReadOnly Property RuntimeSurfaceVisualApplicationMatchesCatalog As Boolean

        Friend ReadOnly Property FrameRuntimeProofMatchesCatalog As Boolean

        Friend ReadOnly Property SurfaceOnlyScopeLocked As Boolean

        Friend ReadOnly Property UsesSingleConsumerCatalog As Boolean

        Friend ReadOnly Property ExcludesInteractiveControls As Boolean

        Friend ReadOnly Property HasNoParallelMaterialOrFramePath As Boolean

        ''' <summary>
        ''' Fixed at construction from the constructor arguments rather than from the properties,
        ''' which hold the same values.
        ''' </summary>
        Friend ReadOnly Property IsAligned As Boolean

        Friend Sub New(ByVal name As String,
                       ByVal status As DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus,
                       ByVal catalogOwnershipConsumerCount As Integer,
                       ByVal catalogCurrentVisualCaptureConsumerCount As Integer,
                       ByVal catalogLowRiskRuntimeConsumerCount As Integer,
                       ByVal catalogRuntimeSurfaceVisualConsumerCount As Integer,
                       ByVal catalogFrameRuntimeProofConsumerCount As Integer,
                       ByVal materialProfileCount As Integer,
                       ByVal expectedFrameRuntimeProofPlanCount As Integer,
                       ByVal inventoryEntryCount As Integer,
                       ByVal currentVisualCaptureEntryCount As Integer,
                       ByVal runtimeAlignmentEntryCount As Integer,
                       ByVal runtimeSurfaceVisualApplicationEntryCount As Integer,
                       ByVal frameRuntimeProofPlanCount As Integer,
                       ByVal inventoryMatchesCatalog As Boolean,
                       ByVal currentVisualCaptureMatchesCatalog As Boolean,
                       ByVal runtimeAlignmentMatchesCatalog As Boolean,
                       ByVal runtimeSurfaceVisualApplicationMatchesCatalog As Boolean,
                       ByVal frameRuntimeProofMatchesCatalog As Boolean,
                       ByVal surfaceOnlyScopeLocked As Boolean,
                       ByVal usesSingleConsumerCatalog As Boolean,
                       ByVal excludesInteractiveControls As Boolean,
                       ByVal hasNoParallelMaterialOrFramePath As Boolean)

            ' The name is the only argument that is altered. It is trimmed, or replaced by the
            ' default title when blank.
            Me.Name = Normalize(name, "Surface Treatment Final Consumer/Proof Alignment")
            Me.Status = status
            Me.CatalogOwnershipConsumerCount = catalogOwnershipConsumerCount
            Me.CatalogCurrentVisualCaptureConsumerCount = catalogCurrentVisualCaptureConsumerCount
            Me.CatalogLowRiskRuntimeConsumerCount = catalogLowRiskRuntimeConsumerCount
            Me.CatalogRuntimeSurfaceVisualConsumerCount = catalogRuntimeSurfaceVisualConsumerCount
            Me.CatalogFrameRuntimeProofConsumerCount = catalogFrameRuntimeProofConsumerCount
            Me.MaterialProfileCount = materialProfileCount
            Me.ExpectedFrameRuntimeProofPlanCount = expectedFrameRuntimeProofPlanCount
            Me.InventoryEntryCount = inventoryEntryCount
            Me.CurrentVisualCaptureEntryCount = currentVisualCaptureEntryCount
            Me.RuntimeAlignmentEntryCount = runtimeAlignmentEntryCount
            Me.RuntimeSurfaceVisualApplicationEntryCount = runtimeSurfaceVisualApplicationEntryCount
            Me.FrameRuntimeProofPlanCount = frameRuntimeProofPlanCount
            Me.InventoryMatchesCatalog = inventoryMatchesCatalog
            Me.CurrentVisualCaptureMatchesCatalog = currentVisualCaptureMatchesCatalog
            Me.RuntimeAlignmentMatchesCatalog = runtimeAlignmentMatchesCatalog
            Me.RuntimeSurfaceVisualApplicationMatchesCatalog = runtimeSurfaceVisualApplicationMatchesCatalog
            Me.FrameRuntimeProofMatchesCatalog = frameRuntimeProofMatchesCatalog
            Me.SurfaceOnlyScopeLocked = surfaceOnlyScopeLocked
            Me.UsesSingleConsumerCatalog = usesSingleConsumerCatalog
            Me.ExcludesInteractiveControls = excludesInteractiveControls
            Me.HasNoParallelMaterialOrFramePath = hasNoParallelMaterialOrFramePath

            ' True only when the status is Aligned and all nine Boolean flags are True. AndAlso
            ' stops at the first False, so status Aligned with excludesInteractiveControls False
            ' gives False whatever the counts are.
            Me.IsAligned =
                status = DRAVOLIOSurfaceTreatmentConsumerProofAlignmentStatus.Aligned AndAlso
                inventoryMatchesCatalog AndAlso
                currentVisualCaptureMatchesCatalog AndAlso
                runtimeAlignmentMatchesCatalog AndAlso
                runtimeSurfaceVisualApplicationMatchesCatalog AndAlso
                frameRuntimeProofMatchesCatalog AndAlso
                surfaceOnlyScopeLocked AndAlso
                usesSingleConsumerCatalog AndAlso
                excludesInteractiveControls AndAlso
                hasNoParallelMaterialOrFramePath
        End Sub

        ''' <summary>
        ''' Returns the trimmed value, or the fallback when the value is Nothing, empty or
        ''' whitespace only.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String,
                                          ByVal fallback As String) As String

            ' If maps Nothing to an empty string so that Trim is never called on Nothing. A name
            ' of "  Report A " becomes "Report A", while Nothing, "" and "   " all return the
            ' fallback.
            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then
                Return fallback
            End If

            Return normalized
        End Function

    End Class

End Namespace
