' Remediation stages from NotRequired 0 through Verified 4; an unset value reads as NotRequired.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Performance
Friend Enum DRAVOLIOPerformanceTargetedRemediationStatus
    NotRequired = 0
    Required = 1
    Planned = 2
    Applied = 3
    Verified = 4
End Enum
End Namespace
