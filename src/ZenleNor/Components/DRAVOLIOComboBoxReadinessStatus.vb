' Combo box readiness: Ready 0, two Missing policies 1 and 2, the parallel-path member 3.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOComboBoxReadinessStatus
    Ready = 0
    MissingOfficialFloatDropdownRoute
    MissingKeyboardSearchOrLifecyclePolicy
    ParallelDropdownOrNativeWrapperPathDetected
End Enum

End Namespace
