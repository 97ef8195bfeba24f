' Menu bar readiness: Ready 0, three BlockedBy members 1 to 3, IncompleteEvidence 4.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOMenuBarReadinessStatus
    Ready = 0
    BlockedByMissingDropDownRoute
    BlockedByParallelMenuPath
    BlockedByPublicApiDrift
    IncompleteEvidence
End Enum

End Namespace
