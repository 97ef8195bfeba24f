' Split view readiness: Ready 0, IncompleteEvidence 1, then six BlockedBy members numbered 2 to 7.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOSplitViewReadinessStatus
    Ready = 0
    IncompleteEvidence
    BlockedByDockEngineLeak
    BlockedByChildHostingLeak
    BlockedByShellRouterLeak
    BlockedByPersistenceLeak
    BlockedByNativePanelLeak
    BlockedByMouseFocusRingLeak
End Enum

End Namespace
