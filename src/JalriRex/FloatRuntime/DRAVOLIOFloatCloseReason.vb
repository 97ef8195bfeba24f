' Reasons a float session can close, with Programmatic as the zero value an unset field holds.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
Public Enum DRAVOLIOFloatCloseReason
    Programmatic
    Accepted
    Cancelled
    EscapeKey
    OutsidePointer
    Replaced
    OwnerDisposed
    CloseAll
    SystemShutdown
    Failed
End Enum
End Namespace
