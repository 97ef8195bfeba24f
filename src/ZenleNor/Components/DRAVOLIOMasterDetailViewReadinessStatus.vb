' Master-detail readiness: Ready 0, IncompleteEvidence 1, then six BlockedBy members numbered 2 to
' 7.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOMasterDetailViewReadinessStatus
    Ready = 0
    IncompleteEvidence
    BlockedByDataBindingLeak
    BlockedByObjectInspectorLeak
    BlockedByStorageLeak
    BlockedByProviderLeak
    BlockedByRouterLeak
    BlockedByMouseFocusRingLeak
End Enum

End Namespace
