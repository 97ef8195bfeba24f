' Output route finding severities: Info 0, Warning 1 and Error 2.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Output
Friend Enum DRAVOLIOOutputApplicationRouteFindingSeverity
    Info = 0
    Warning = 1
    [Error] = 2
End Enum
End Namespace
