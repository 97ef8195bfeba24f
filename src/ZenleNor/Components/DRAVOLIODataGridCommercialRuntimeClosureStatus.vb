' Closure status: Closed 0, three BlockedBy members 1 to 3, IncompleteGovernance 4.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIODataGridCommercialRuntimeClosureStatus
    Closed = 0
    BlockedByRuntimeReadiness
    BlockedByVerificationCoverage
    BlockedByVirtualizationOwnership
    IncompleteGovernance
End Enum

End Namespace
