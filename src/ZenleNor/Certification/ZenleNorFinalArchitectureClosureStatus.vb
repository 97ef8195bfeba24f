' Closure outcomes: Closed 0, ClosedWithMonitoring 1, four BlockedBy reasons 2 to 5,
' IncompleteGovernance 6.
Option Strict On

Namespace ZenleNor.Certification

Friend Enum ZenleNorFinalArchitectureClosureStatus
    Closed = 0
    ClosedWithMonitoring
    BlockedByVisualSurface
    BlockedBySystemBoundaryDrift
    BlockedByEvidenceExecutionPath
    BlockedByPublicApiOrDemoLeak
    IncompleteGovernance
End Enum

End Namespace
