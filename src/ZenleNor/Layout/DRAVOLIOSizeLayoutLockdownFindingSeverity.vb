' Lockdown finding severities, ascending from Info 0 to Error 2.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSizeLayoutLockdownFindingSeverity
    Info = 0
    Warning = 1
    [Error] = 2
End Enum
End Namespace
