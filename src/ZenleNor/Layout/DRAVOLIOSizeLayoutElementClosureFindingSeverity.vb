' Element closure finding severities; an unset value reads as Info, the lowest.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSizeLayoutElementClosureFindingSeverity
    Info = 0
    Warning = 1
    [Error] = 2
End Enum
End Namespace
