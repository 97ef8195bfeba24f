' Closed is 0 and the default; the other three members name blockers.
Namespace ZenleNor.Virtualization
    Friend Enum DRAVOLIOVirtualizationGovernanceClosureStatus
        Closed
        BlockedByCommercialProof
        BlockedByConsumerBypass
        IncompleteGovernance
    End Enum
End Namespace
