' Performance diagnostics severities; Error, the highest at 2, is bracketed as a keyword.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
Friend Enum DRAVOLIOPerformanceDiagnosticsFindingSeverity
    Info = 0
    Warning = 1
    [Error] = 2
End Enum
End Namespace
