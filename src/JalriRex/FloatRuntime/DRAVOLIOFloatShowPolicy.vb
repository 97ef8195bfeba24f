' Policies for showing a float, FailIfOccupied being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
Friend Enum DRAVOLIOFloatShowPolicy
    FailIfOccupied
    ReplaceCurrent
    QueueAfterCurrentClosed
    CloseSameOwnerThenShow
    ReuseIfSameOwner
End Enum
End Namespace
