' Six proof statuses; Unknown is 0, so an unset status reads Unknown rather than Complete.
Namespace ZenleNor.Verification
    Friend Enum DRAVOLIORenderVerificationSurfaceMaterialProofStatus
        Unknown
        Complete
        BlockedByMissingRuntimeConsumerProof
        BlockedByMissingPublicGatewayProof
        BlockedBySceneRegistry
        IncompleteGovernance
    End Enum
End Namespace
