' Internal slider readiness outcomes. Ready is 0 and four blocking causes run from 1 to 4.
Namespace ZenleNor.Components.Governance

  Friend Enum DRAVOLIOSliderReadinessStatus
    Ready = 0
    BlockedByMissingArchitectureRegistration = 1
    BlockedByParallelRangeOrBindingPath = 2
    BlockedByRunnerOrNativeWrapperPath = 3
    BlockedByMissingRangePolicy = 4
  End Enum

End Namespace
