' Color picker readiness: Ready 0, four Missing members 1 to 4, BlockedByParallelColorRoute 5.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOColorPickerPremiumReadinessStatus
    Ready = 0
    MissingCircularWheelComposition
    MissingRoleArcIdentity
    MissingApplyPreviewConnector
    MissingPointerHoverPressedEvidence
    BlockedByParallelColorRoute
End Enum

End Namespace
