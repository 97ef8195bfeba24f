' Result status of a float, None being the zero default.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.FloatRuntime
Public Enum DRAVOLIOFloatResultStatus
    None
    Accepted
    Cancelled
    Dismissed
    Failed
End Enum
End Namespace
