' Date range picker readiness: Ready 0, two Missing members 1 and 2, the parallel-path member 3.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIODateRangePickerReadinessStatus
    Ready = 0
    MissingEndpointDatePickerRoute
    MissingRangeValidationOrKeyboardPolicy
    ParallelCalendarOrNativeWrapperPathDetected
End Enum

End Namespace
