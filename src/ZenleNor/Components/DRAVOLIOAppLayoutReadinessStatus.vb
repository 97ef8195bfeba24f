' App layout readiness: Ready 0, IncompleteEvidence 1, then six BlockedBy members numbered 2 to 7.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOAppLayoutReadinessStatus
    Ready = 0
    IncompleteEvidence
    BlockedByRouterLeak
    BlockedByPageHostOwnershipLeak
    BlockedByChildHostingLeak
    BlockedByPersistenceLeak
    BlockedByNativeShellLeak
    BlockedByMouseFocusRingLeak
End Enum

End Namespace
