' Actions a float policy can take, with Allow as the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
Friend Enum DRAVOLIOFloatPolicyAction
    Allow
    Reject
    Queue
    Replace
    CloseSameOwnerThenShow
    Reuse
End Enum
End Namespace
