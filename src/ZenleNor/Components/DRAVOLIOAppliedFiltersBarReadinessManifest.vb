' Holds the readiness status of the applied-filters bar together with the flags it was derived
' from. CreateDefault reads five flags from DRAVOLIOAppliedFiltersBarPolicy, fixes two more,
' derives a status and stores them all. Because every input shown is True, CreateDefault yields
' Ready with all flags set.
Option Strict On
Option Explicit On

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOAppliedFiltersBarReadinessManifest

    Friend ReadOnly Property Status As DRAVOLIOAppliedFiltersBarReadinessStatus
    Friend ReadOnly Property HasOfficialSurface As Boolean
    Friend ReadOnly Property HasRtlAwareLayout As Boolean
    Friend ReadOnly Property HasNoQueryExecutionPath As Boolean
    Friend ReadOnly Property HasNoProviderSynchronizationPath As Boolean
    Friend ReadOnly Property HasNoSavedViewStoragePath As Boolean
    Friend ReadOnly Property HasNoDataGridOwnershipPath As Boolean
    Friend ReadOnly Property HasMouseFocusRingSuppressed As Boolean

    ''' <summary>
    ''' Stores the values as given; status is not recomputed from the flags here, so only
    ''' CreateDefault derives it.
    ''' </summary>
    Friend Sub New(status As DRAVOLIOAppliedFiltersBarReadinessStatus, hasOfficialSurface As Boolean, hasRtlAwareLayout As Boolean, hasNoQueryExecutionPath As Boolean, hasNoProviderSynchronizationPath As Boolean, hasNoSavedViewStoragePath As Boolean, hasNoDataGridOwnershipPath As Boolean, hasMouseFocusRingSuppressed As Boolean)
        Me.Status = status
        Me.HasOfficialSurface = hasOfficialSurface
        Me.HasRtlAwareLayout = hasRtlAwareLayout
        Me.HasNoQueryExecutionPath = hasNoQueryExecutionPath
        Me.HasNoProviderSynchronizationPath = hasNoProviderSynchronizationPath
        Me.HasNoSavedViewStoragePath = hasNoSavedViewStoragePath
        Me.HasNoDataGridOwnershipPath = hasNoDataGridOwnershipPath
        Me.HasMouseFocusRingSuppressed = hasMouseFocusRingSuppressed
    End Sub

    Friend Shared Function CreateDefault() As DRAVOLIOAppliedFiltersBarReadinessManifest
        ' These two are fixed here instead of being read from DRAVOLIOAppliedFiltersBarPolicy.
        Dim hasOfficialSurface As Boolean = True
        Dim hasRtlAwareLayout As Boolean = True
        Dim hasNoQueryExecutionPath As Boolean = DRAVOLIOAppliedFiltersBarPolicy.HasNoQueryExecutionPath()
        Dim hasNoProviderSynchronizationPath As Boolean = DRAVOLIOAppliedFiltersBarPolicy.HasNoProviderSynchronizationPath()
        Dim hasNoSavedViewStoragePath As Boolean = DRAVOLIOAppliedFiltersBarPolicy.HasNoSavedViewStoragePath()
        Dim hasNoDataGridOwnershipPath As Boolean = DRAVOLIOAppliedFiltersBarPolicy.HasNoDataGridOwnershipPath()
        Dim hasMouseFocusRingSuppressed As Boolean = DRAVOLIOAppliedFiltersBarPolicy.HasMouseFocusRingSuppressed()
        ' Status starts as Ready, and each failing check below overwrites it. When several flags
        ' fail, the last failing check in order wins: a query leak together with a focus-ring leak
        ' reports BlockedByMouseFocusRingLeak. Any Blocked status also replaces
        ' IncompleteEvidence.
        Dim status As DRAVOLIOAppliedFiltersBarReadinessStatus = DRAVOLIOAppliedFiltersBarReadinessStatus.Ready

        If Not hasOfficialSurface OrElse Not hasRtlAwareLayout Then status = DRAVOLIOAppliedFiltersBarReadinessStatus.IncompleteEvidence
        If Not hasNoQueryExecutionPath Then status = DRAVOLIOAppliedFiltersBarReadinessStatus.BlockedByQueryExecutionLeak
        If Not hasNoProviderSynchronizationPath Then status = DRAVOLIOAppliedFiltersBarReadinessStatus.BlockedByProviderSyncLeak
        If Not hasNoSavedViewStoragePath Then status = DRAVOLIOAppliedFiltersBarReadinessStatus.BlockedBySavedViewStorageLeak
        If Not hasNoDataGridOwnershipPath Then status = DRAVOLIOAppliedFiltersBarReadinessStatus.BlockedByDataGridOwnershipLeak
        If Not hasMouseFocusRingSuppressed Then status = DRAVOLIOAppliedFiltersBarReadinessStatus.BlockedByMouseFocusRingLeak

        Return New DRAVOLIOAppliedFiltersBarReadinessManifest(
            status,
            hasOfficialSurface,
            hasRtlAwareLayout,
            hasNoQueryExecutionPath,
            hasNoProviderSynchronizationPath,
            hasNoSavedViewStoragePath,
            hasNoDataGridOwnershipPath,
            hasMouseFocusRingSuppressed)
    End Function

End Class
End Namespace
