Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
''' <summary>
''' This is the Public counterpart, with the same members and order as DRAVOLIOFloatLifecycleState.
''' </summary>
Public Enum DRAVOLIOFloatState
    Requested
    Opening
    Open
    Closing
    Closed
    Disposed
End Enum
End Namespace
