' Internal top-bar readiness outcomes. Ready is 0 and is the default.
Namespace ZenleNor.Components

  Friend Enum DRAVOLIOTopBarReadinessStatus
    Ready = 0
    MissingChromePolicy = 1
    MissingMenuFloatRoute = 2
    MissingNativeBoundary = 3
    BoundaryViolation = 4
  End Enum

End Namespace
