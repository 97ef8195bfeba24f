' Navigation rail readiness: Ready 0, IncompleteEvidence 1, then six BlockedBy members numbered 2
' to 7.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIONavigationRailReadinessStatus
    Ready = 0
    IncompleteEvidence
    BlockedByAppRouterLeak
    BlockedByPageHostOwnershipLeak
    BlockedByDrawerReplacementLeak
    BlockedByContentHostingLeak
    BlockedByNativeMenuLeak
    BlockedByMouseFocusRingLeak
End Enum

End Namespace
