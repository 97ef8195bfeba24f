' Kanban board readiness: Ready 0, IncompleteEvidence 1, then six BlockedBy members numbered 2 to
' 7.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOKanbanBoardReadinessStatus
    Ready = 0
    IncompleteEvidence
    BlockedByTaskPersistenceLeak
    BlockedByWorkflowEngineLeak
    BlockedByRemoteProviderLeak
    BlockedByOsDragDropRuntimeLeak
    BlockedByBackgroundSyncLeak
    BlockedByDataGridOrListViewWrapperLeak
End Enum

End Namespace
