' Public failure reasons. None at 0 means no failure, and the nine causes run from InvalidRequest
' 1 to OutputEncodingFailed 9.
Option Strict On
Option Explicit On

Namespace ZenleNor.Output
Public Enum DRAVOLIOOutputFailureReason
    None = 0
    InvalidRequest = 1
    MissingTarget = 2
    UnsupportedArtifact = 3
    UnsupportedFormat = 4
    FoundationNotReady = 5
    DestinationWriteFailed = 6
    InternalError = 7
    ScenarioNotFound = 8
    OutputEncodingFailed = 9
End Enum
End Namespace
