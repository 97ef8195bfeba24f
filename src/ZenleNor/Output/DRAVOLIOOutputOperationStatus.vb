' Public operation outcomes; Succeeded is 0, the value of an unset field.
Option Strict On
Option Explicit On

Namespace ZenleNor.Output
Public Enum DRAVOLIOOutputOperationStatus
    Succeeded = 0
    SucceededWithWarnings = 1
    Unsupported = 2
    Failed = 3
End Enum
End Namespace
