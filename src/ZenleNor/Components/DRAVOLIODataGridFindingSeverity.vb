' Data grid finding severities, rising from Info 0 to Error 2.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIODataGridFindingSeverity
    Info = 0
    Warning
    [Error]
End Enum

End Namespace
