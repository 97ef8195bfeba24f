Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
''' <summary>
''' The members match DRAVOLIOFloatState in name and order, but this enum is Friend.
''' </summary>
Friend Enum DRAVOLIOFloatLifecycleState
    Requested
    Opening
    Open
    Closing
    Closed
    Disposed
End Enum
End Namespace
