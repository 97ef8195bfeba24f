' Three severities for behavioral lockdown findings, from Info 0 to Error 2.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity
    Info = 0
    Warning = 1
    [Error] = 2
End Enum
End Namespace
