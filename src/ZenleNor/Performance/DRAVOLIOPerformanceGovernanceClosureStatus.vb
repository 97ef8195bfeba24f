' Governance outcomes. Closed at 0 and ClosedWithMonitoring at 1 come before the blocked and
' incomplete states.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
Friend Enum DRAVOLIOPerformanceGovernanceClosureStatus
    Closed = 0
    ClosedWithMonitoring = 1
    BlockedByReleaseCertification = 2
    IncompleteGovernance = 3
End Enum
End Namespace
