' Dashboard grid readiness: Ready 0, IncompleteEvidence 1, then six BlockedBy members numbered 2
' to 7.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIODashboardGridReadinessStatus
    Ready = 0
    IncompleteEvidence
    BlockedByDataRefreshLeak
    BlockedByChartEngineLeak
    BlockedByStorageLeak
    BlockedByProviderLeak
    BlockedByResponsiveShellLeak
    BlockedByMouseFocusRingLeak
End Enum

End Namespace
