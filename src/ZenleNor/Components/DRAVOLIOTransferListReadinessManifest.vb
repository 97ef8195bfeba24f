Namespace ZenleNor.Components
    ''' <summary>
    ''' Read-only record of the transfer list's readiness flags and the status derived from them.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTransferListReadinessManifest
        ''' <summary>
        ''' Stores each argument as given, with no checks; status is not recomputed from the flags
        ''' here, so only CreateDefault ties the status to the flags it records.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOTransferListReadinessStatus,
                       hasOfficialControlSurface As Boolean,
                       hasNoBindingEnginePath As Boolean,
                       hasNoPermissionModelPath As Boolean,
                       hasNoDragDropRuntimePath As Boolean,
                       hasNoVirtualizationSubsystemPath As Boolean,
                       hasNoDualListBoxWrapperPath As Boolean)
            ' These assign the hidden backing fields of the read-only auto-properties, which only
            ' code inside this class can write.
            _Status = status
            _HasOfficialControlSurface = hasOfficialControlSurface
            _HasNoBindingEnginePath = hasNoBindingEnginePath
            _HasNoPermissionModelPath = hasNoPermissionModelPath
            _HasNoDragDropRuntimePath = hasNoDragDropRuntimePath
            _HasNoVirtualizationSubsystemPath = hasNoVirtualizationSubsystemPath
            _HasNoDualListBoxWrapperPath = hasNoDualListBoxWrapperPath
        End Sub

        ''' <summary>
        ''' All values are fixed at construction, so a manifest never changes after it is created.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOTransferListReadinessStatus
        Friend ReadOnly Property HasOfficialControlSurface As Boolean
        Friend ReadOnly Property HasNoBindingEnginePath As Boolean
        Friend ReadOnly Property HasNoPermissionModelPath As Boolean
        Friend ReadOnly Property HasNoDragDropRuntimePath As Boolean
        Friend ReadOnly Property HasNoVirtualizationSubsystemPath As Boolean
        Friend ReadOnly Property HasNoDualListBoxWrapperPath As Boolean

        ''' <summary>
        ''' With the policy's constant True answers, this always produces Ready with every flag set.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOTransferListReadinessManifest
            ' Because this is fixed at True, the first check below turns only on the dual-list-box
            ' wrapper flag.
            Dim hasControl As Boolean = True
            ' Each policy method is called once, and the same values feed both the status checks
            ' and the stored flags.
            Dim noBindingEngine = DRAVOLIOTransferListPolicy.HasNoBindingEnginePath()
            Dim noPermissionModel = DRAVOLIOTransferListPolicy.HasNoPermissionModelPath()
            Dim noDragDrop = DRAVOLIOTransferListPolicy.HasNoDragDropRuntimePath()
            ' The virtualization flag is recorded but never changes the status.
            Dim noVirtualization = DRAVOLIOTransferListPolicy.HasNoVirtualizationSubsystemPath()
            Dim noDualListBoxWrapper = DRAVOLIOTransferListPolicy.HasNoDualListBoxWrapperPath()
            ' Ready stays only when every check below passes.
            Dim status = DRAVOLIOTransferListReadinessStatus.Ready

            ' Later checks overwrite earlier ones. When several fail, the result is drag-drop,
            ' then permission, then binding, then incomplete evidence.
            If Not hasControl OrElse Not noDualListBoxWrapper Then
                status = DRAVOLIOTransferListReadinessStatus.IncompleteEvidence
            End If
            If Not noBindingEngine Then
                ' For example, with the binding flag False and the wrapper flag False, status
                ' first becomes IncompleteEvidence and is then replaced here by
                ' BlockedByParallelBinding.
                status = DRAVOLIOTransferListReadinessStatus.BlockedByParallelBinding
            End If
            If Not noPermissionModel Then
                status = DRAVOLIOTransferListReadinessStatus.BlockedByPermissionOwnershipLeak
            End If
            If Not noDragDrop Then
                status = DRAVOLIOTransferListReadinessStatus.BlockedByDragDropRuntimeLeak
            End If

            ' The arguments must follow the constructor's parameter order, and because the six
            ' flags are all Boolean, swapping two of them would still compile.
            Return New DRAVOLIOTransferListReadinessManifest(
                status,
                hasControl,
                noBindingEngine,
                noPermissionModel,
                noDragDrop,
                noVirtualization,
                noDualListBoxWrapper)
        End Function
    End Class
End Namespace
