' Release readiness: Ready 0, ReadyWithMonitoring 1, three BlockedBy reasons 2 to 4,
' IncompleteGovernance 5.
Option Strict On

Namespace ZenleNor.Certification

Friend Enum ZenleNorSdkReleaseReadinessStatus
    Ready = 0
    ReadyWithMonitoring
    BlockedByPublicContractDrift
    BlockedByPackagingContract
    BlockedByConsumerBoundary
    IncompleteGovernance
End Enum

End Namespace
