' Collects the tree grid's reflection probes from DRAVOLIOTreeGridPolicy into one immutable record
' with a single summary status. CreateDefault runs the probes, derives the status by a fixed
' precedence and passes all values to the constructor. IsReady is the only value computed from the
' stored fields.
Namespace ZenleNor.Components
''' <summary>
''' Internal readiness manifest for DRAVOLIOTreeGrid.
''' It verifies the presentation contract using explicit evidence.
''' </summary>
Friend NotInheritable Class DRAVOLIOTreeGridReadinessManifest

    ''' <summary>
    ''' Stores the values unchanged; IsReady depends on status alone.
    ''' </summary>
    Friend Sub New(
        status As DRAVOLIOTreeGridReadinessStatus,
        hasOfficialVisualSurface As Boolean,
        hasNoStoragePath As Boolean,
        hasNoExternalProviderPath As Boolean,
        hasNoBindingEnginePath As Boolean,
        hasNoWrapperPath As Boolean,
        hasNoVirtualizationEnginePath As Boolean)

        Me.Status = status
        Me.HasOfficialVisualSurface = hasOfficialVisualSurface
        Me.HasNoStoragePath = hasNoStoragePath
        Me.HasNoExternalProviderPath = hasNoExternalProviderPath
        Me.HasNoBindingEnginePath = hasNoBindingEnginePath
        Me.HasNoWrapperPath = hasNoWrapperPath
        Me.HasNoVirtualizationEnginePath = hasNoVirtualizationEnginePath
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOTreeGridReadinessStatus
    Friend ReadOnly Property HasOfficialVisualSurface As Boolean
    Friend ReadOnly Property HasNoStoragePath As Boolean
    Friend ReadOnly Property HasNoExternalProviderPath As Boolean
    Friend ReadOnly Property HasNoBindingEnginePath As Boolean
    Friend ReadOnly Property HasNoWrapperPath As Boolean
    Friend ReadOnly Property HasNoVirtualizationEnginePath As Boolean

    ''' <summary>
    ''' True only for Ready; IncompleteEvidence and every Blocked status read as not ready.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = DRAVOLIOTreeGridReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' Builds the manifest from reflection checks on DRAVOLIOTreeGrid. Visual-surface evidence needs
    ''' both the type shape and the cached projection members.
    ''' </summary>
    Friend Shared Function CreateDefault() As DRAVOLIOTreeGridReadinessManifest
        ' AndAlso skips the projection probe when the type shape already fails.
        Dim hasOfficialVisualSurface As Boolean =
            DRAVOLIOTreeGridPolicy.HasOfficialVisualSurface() AndAlso
            DRAVOLIOTreeGridPolicy.HasCachedProjectionPath()

        ' Every exclusion probe runs regardless of earlier results, so each flag records its own
        ' outcome.
        Dim hasNoStoragePath As Boolean = DRAVOLIOTreeGridPolicy.HasNoStoragePath()
        Dim hasNoExternalProviderPath As Boolean = DRAVOLIOTreeGridPolicy.HasNoExternalProviderPath()
        Dim hasNoBindingEnginePath As Boolean = DRAVOLIOTreeGridPolicy.HasNoBindingEnginePath()
        Dim hasNoWrapperPath As Boolean = DRAVOLIOTreeGridPolicy.HasNoTreeViewDataGridWrapperPath()
        Dim hasNoVirtualizationEnginePath As Boolean = DRAVOLIOTreeGridPolicy.HasNoVirtualizationEnginePath()

        ' Later assignments override earlier ones, so the last failing check decides the status.
        ' Missing surface evidence shows only when every exclusion passes. If both the storage and
        ' virtualization checks fail, the status is BlockedByVirtualizationEngineLeak.
        Dim status As DRAVOLIOTreeGridReadinessStatus = DRAVOLIOTreeGridReadinessStatus.Ready
        If Not hasOfficialVisualSurface Then
            status = DRAVOLIOTreeGridReadinessStatus.IncompleteEvidence
        End If
        If Not hasNoStoragePath Then
            status = DRAVOLIOTreeGridReadinessStatus.BlockedByStorageLeak
        End If
        If Not hasNoExternalProviderPath Then
            status = DRAVOLIOTreeGridReadinessStatus.BlockedByExternalProviderLeak
        End If
        If Not hasNoBindingEnginePath Then
            status = DRAVOLIOTreeGridReadinessStatus.BlockedByBindingEngineLeak
        End If
        If Not hasNoWrapperPath Then
            status = DRAVOLIOTreeGridReadinessStatus.BlockedByWrapperLeak
        End If
        If Not hasNoVirtualizationEnginePath Then
            status = DRAVOLIOTreeGridReadinessStatus.BlockedByVirtualizationEngineLeak
        End If

        ' Every individual flag is kept, so a blocked status can be traced to all failing checks,
        ' not only the one that won precedence.
        Return New DRAVOLIOTreeGridReadinessManifest(
            status,
            hasOfficialVisualSurface,
            hasNoStoragePath,
            hasNoExternalProviderPath,
            hasNoBindingEnginePath,
            hasNoWrapperPath,
            hasNoVirtualizationEnginePath)
    End Function

End Class
End Namespace
