' Tag input readiness: Ready 0, and the five other members are numbered 1 to 5.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOTagInputReadinessStatus
    Ready = 0
    MissingPremiumChrome
    MissingKeyboardRoute
    ParallelSuggestionOrFilterPathDetected
    MissingInlineEntryPolicy
    MissingCapacityPolicy
End Enum

End Namespace
