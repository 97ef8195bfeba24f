' Internal tree-grid readiness outcomes. Ready is 0, IncompleteEvidence is 1, and values 2 to 6
' are separate BlockedBy causes.
Namespace ZenleNor.Components

  Friend Enum DRAVOLIOTreeGridReadinessStatus
    Ready = 0
    IncompleteEvidence = 1
    BlockedByStorageLeak = 2
    BlockedByExternalProviderLeak = 3
    BlockedByBindingEngineLeak = 4
    BlockedByWrapperLeak = 5
    BlockedByVirtualizationEngineLeak = 6
  End Enum

End Namespace
