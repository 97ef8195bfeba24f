' Lists the timeline's readiness outcomes as an internal enum. Ready is 0, and each missing or
' blocking cause has its own value from 1 to 8.
Namespace ZenleNor.Components

  Friend Enum DRAVOLIOTimelineReadinessStatus
    Ready = 0
    MissingControlSurface = 1
    MissingArchitectureRegistration = 2
    MissingApplicationFactoryRoute = 3
    MissingVisualPolicy = 4
    MissingKeyboardSelectionPolicy = 5
    MissingLargeListCeiling = 6
    BlockedByParallelHistoryPath = 7
    BlockedByRunnerOrSchedulerPath = 8
  End Enum

End Namespace
