' Reasons recorded for a float shield, None being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
Friend Enum DRAVOLIOFloatShieldReason
    None
    RequiresUserDecision
    CriticalConfirmation
    InProgressOperation
    PreventDataLoss
    OwnedModalFlow
End Enum
End Namespace
