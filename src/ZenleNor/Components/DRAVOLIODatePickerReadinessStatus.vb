' Date picker readiness: Ready 0, three Missing policies 1 to 3, the parallel-path member 4.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIODatePickerReadinessStatus
    Ready = 0
    MissingOfficialPopupRoute
    MissingCultureOrKeyboardPolicy
    MissingMonthYearSelectorPolicy
    ParallelCalendarOrNativeWrapperPathDetected
End Enum

End Namespace
