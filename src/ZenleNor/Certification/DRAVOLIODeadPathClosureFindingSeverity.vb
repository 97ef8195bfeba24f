' Three ascending severities for dead-path findings, Info 0 to Error 2.
Option Strict On

Namespace ZenleNor.Certification

Friend Enum DRAVOLIODeadPathClosureFindingSeverity
    Info = 0
    Warning
    [Error]
End Enum

End Namespace
