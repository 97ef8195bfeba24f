' Time picker clock format, where TwentyFourHour is the 0 value, and a readiness status with Ready
' at 0 and seven other members numbered 1 to 7.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOTimePickerClockFormatKind
    TwentyFourHour = 0
    TwelveHour = 1
End Enum

Friend Enum DRAVOLIOTimePickerReadinessStatus
    Ready = 0
    MissingOfficialPopupRoute
    MissingCultureOrKeyboardPolicy
    MissingManualEditPolicy
    ParallelClockOrNativeWrapperPathDetected
    MissingClockFormatPolicy
    MissingCommitClosePolicy
    MissingCompletedDigitAutoCommitPolicy
End Enum

End Namespace
