' Severity levels for layout diagnostics, from Info up to Error.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Composition
Public Enum DRAVOLIOLayoutDiagnosticSeverity
    Info
    Warning
    [Error]
End Enum
End Namespace
