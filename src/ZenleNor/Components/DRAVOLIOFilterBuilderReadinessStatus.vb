' Filter builder readiness: Ready 0, five BlockedBy members 1 to 5, and IncompleteEvidence last at
' 6.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOFilterBuilderReadinessStatus
    Ready = 0
    BlockedByQueryExecutionLeak
    BlockedBySqlOrLinqTranslatorLeak
    BlockedByDataBindingEngineLeak
    BlockedByProviderSyncLeak
    BlockedByDataGridWrapperLeak
    IncompleteEvidence
End Enum

End Namespace
