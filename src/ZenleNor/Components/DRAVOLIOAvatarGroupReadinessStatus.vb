' Avatar group readiness: Ready is 0, eight Missing policy members are numbered 1 to 8, and the
' two BlockedBy routes are 9 and 10.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOAvatarGroupReadinessStatus
    Ready = 0
    MissingLayoutPolicy
    MissingOverflowCounterPolicy
    MissingRtlOrderingPolicy
    MissingKeyboardSelectionPolicy
    MissingDisplayFirstSelectionPolicy
    MissingHoverTopLayerSuppressedPolicy
    MissingCircularVisualHitTestingPolicy
    MissingActionableOverflowPopoverPolicy
    BlockedByProfileEditorRoute
    BlockedByParallelPeopleDirectoryRoute
End Enum

End Namespace
