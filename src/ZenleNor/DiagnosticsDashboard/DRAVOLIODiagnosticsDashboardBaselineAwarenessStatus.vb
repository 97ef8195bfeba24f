' Internal baseline statuses. The default value 0 is Unavailable, not Ready.
Namespace ZenleNor.DiagnosticsDashboard

  Friend Enum DRAVOLIODiagnosticsDashboardBaselineAwarenessStatus
    Unavailable
    Ready
    IncompleteCoverage
    WarningBaseline
    FailedBaseline
  End Enum

End Namespace
