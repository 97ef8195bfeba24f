' Kinds of performance diagnostics finding, from BudgetContract 0 through
' ReleaseCertificationChain 6, numbered without gaps.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
Friend Enum DRAVOLIOPerformanceDiagnosticsFindingKind
    BudgetContract = 0
    SnapshotSanity = 1
    DashboardAvailabilityTruth = 2
    DashboardOwnerProvidedFacts = 3
    ConsumerRefreshCounters = 4
    VirtualizationSnapshotBridge = 5
    ReleaseCertificationChain = 6
End Enum
End Namespace
