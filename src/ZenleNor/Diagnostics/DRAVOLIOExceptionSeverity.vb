' Internal exception severities numbered 0 to 2. Recoverable is the default.
Namespace ZenleNor.Diagnostics

  Friend Enum DRAVOLIOExceptionSeverity
    Recoverable
    BoundaryFailure
    CriticalStateTransition
  End Enum


End Namespace
