' Shield modes for a float, None being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
Friend Enum DRAVOLIOFloatShieldMode
    None
    Soft
    DecisionRequired
    SystemLocked
End Enum
End Namespace
