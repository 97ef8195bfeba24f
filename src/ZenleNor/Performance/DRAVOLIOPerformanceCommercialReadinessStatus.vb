' Readiness states. IncompleteEvidence, not NotEvaluated, is 0, so an unset status reads as
' IncompleteEvidence.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
Friend Enum DRAVOLIOPerformanceCommercialReadinessStatus
    IncompleteEvidence = 0
    Ready = 1
    ReadyWithMonitoredRemediation = 2
    BlockedByRegression = 3
    NotEvaluated = 4
End Enum
End Namespace
