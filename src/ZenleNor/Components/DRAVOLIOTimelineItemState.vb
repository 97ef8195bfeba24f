Namespace ZenleNor.Components

  ''' <summary>
  ''' Normal is 0. The order differs from DRAVOLIOStepperStepState, so states cannot be mapped by
  ''' number.
  ''' </summary>
  Public Enum DRAVOLIOTimelineItemState
    Normal = 0
    Completed = 1
    Current = 2
    Warning = 3
    [Error] = 4
    Disabled = 5
  End Enum

End Namespace
