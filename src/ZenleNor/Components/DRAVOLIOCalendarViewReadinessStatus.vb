' Calendar view readiness: two Ready variants 0 and 1, two BlockedBy members 2 and 3,
' IncompleteEvidence 4.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOCalendarViewReadinessStatus
    Ready = 0
    ReadyWithAgendaBoundary
    BlockedBySchedulerEngine
    BlockedByExternalProvider
    IncompleteEvidence
End Enum

End Namespace
