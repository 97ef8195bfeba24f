' Form builder readiness: Ready 0, three Missing members 1 to 3, the parallel-path member 4.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOFormBuilderReadinessStatus
    Ready = 0
    MissingFieldPolicy
    MissingRequiredSemantics
    MissingValidationSignalSemantics
    ParallelBuilderOrBindingPathDetected
End Enum

End Namespace
