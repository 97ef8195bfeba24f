' Data form readiness: Ready 0, then five non-ready members numbered 1 to 5.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIODataFormReadinessStatus
    Ready = 0
    MissingVisualFormSurface
    MissingBuilderRoute
    ParallelBindingOrValidationPathDetected
    MissingKeyboardFieldFocus
    MissingSummaryEvidence
End Enum

End Namespace
