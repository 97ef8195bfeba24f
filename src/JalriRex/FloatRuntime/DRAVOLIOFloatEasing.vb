' Easing curves for float transitions, Linear being the default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
Friend Enum DRAVOLIOFloatEasing
    Linear
    Standard
    Emphasized
    Decelerate
    Accelerate
End Enum
End Namespace
