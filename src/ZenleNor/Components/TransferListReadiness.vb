' Defines the transfer list's layout choices, with TwoPane as the default 0, and its readiness
' outcomes, with Ready at 0.
Namespace ZenleNor.Components

  Friend Enum DRAVOLIOTransferListLayoutKind
    TwoPane = 0
    Stacked = 1
    Minimal = 2
  End Enum

  Friend Enum DRAVOLIOTransferListReadinessStatus
    Ready = 0
    BlockedByParallelBinding = 1
    BlockedByPermissionOwnershipLeak = 2
    BlockedByDragDropRuntimeLeak = 3
    IncompleteEvidence = 4
  End Enum

End Namespace
