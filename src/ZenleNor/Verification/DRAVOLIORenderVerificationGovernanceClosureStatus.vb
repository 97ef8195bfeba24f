' Closed is 0 and the default; the other three members name what blocks closure.
Namespace ZenleNor.Verification
    Friend Enum DRAVOLIORenderVerificationGovernanceClosureStatus
        Closed
        BlockedBySceneRegistry
        BlockedByEvidencePolicy
        IncompleteGovernance
    End Enum
End Namespace
