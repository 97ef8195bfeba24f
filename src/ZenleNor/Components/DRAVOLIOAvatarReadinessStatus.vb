' Avatar readiness: Ready 0, five Missing members 1 to 5, BlockedByParallelIdentitySystem 6.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOAvatarReadinessStatus
    Ready = 0
    MissingArchitectureRegistration
    MissingPublicGateway
    MissingIdentityPolicy
    MissingDeterministicFallbackColor
    MissingUnicodeInitialsPolicy
    BlockedByParallelIdentitySystem
End Enum

End Namespace
