' Internal group-box readiness outcomes. Ready is 0 and BoundaryViolation is 4.
Namespace ZenleNor.Controls

  Friend Enum DRAVOLIOGroupBoxReadinessStatus
    Ready = 0
    MissingSurfacePolicy = 1
    MissingMaterialRoute = 2
    MissingChildSlotPolicy = 3
    BoundaryViolation = 4
  End Enum

End Namespace
