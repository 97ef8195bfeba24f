' Numbered in parallel with the commercial readiness status: IncompleteEvidence 0,
' BlockedByRegression 3 and NotEvaluated 4.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
Friend Enum DRAVOLIOPerformanceReleaseCertificationStatus
    IncompleteEvidence = 0
    Certified = 1
    CertifiedWithMonitoring = 2
    BlockedByRegression = 3
    NotEvaluated = 4
End Enum
End Namespace
