' Applied filters bar readiness: Ready 0, IncompleteEvidence 1, then five BlockedBy members
' numbered 2 to 6.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOAppliedFiltersBarReadinessStatus
    Ready = 0
    IncompleteEvidence
    BlockedByQueryExecutionLeak
    BlockedByProviderSyncLeak
    BlockedBySavedViewStorageLeak
    BlockedByDataGridOwnershipLeak
    BlockedByMouseFocusRingLeak
End Enum

End Namespace
