' Pivot table readiness: Ready 0, IncompleteEvidence 1, then six BlockedBy members numbered 2 to
' 7.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOPivotTableReadinessStatus
    Ready = 0
    IncompleteEvidence
    BlockedByDatabaseLeak
    BlockedByQueryEngineLeak
    BlockedByExcelEngineLeak
    BlockedByOlapEngineLeak
    BlockedByExternalProviderLeak
    BlockedByDataGridWrapperLeak
End Enum

End Namespace
