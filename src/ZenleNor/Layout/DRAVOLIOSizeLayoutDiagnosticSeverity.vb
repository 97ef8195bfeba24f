' Diagnostic severities Info, Warning and Error at 0, 1 and 2.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSizeLayoutDiagnosticSeverity
    Info = 0
    Warning = 1
    [Error] = 2
End Enum
End Namespace
