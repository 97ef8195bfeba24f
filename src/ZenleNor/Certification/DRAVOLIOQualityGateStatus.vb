' Quality gate outcomes numbered implicitly 0 to 3, with Passed as the zero value.
Option Strict On

Namespace ZenleNor.Certification

Friend Enum DRAVOLIOQualityGateStatus
    Passed
    PassedWithWarnings
    Failed
    Skipped
End Enum

End Namespace
