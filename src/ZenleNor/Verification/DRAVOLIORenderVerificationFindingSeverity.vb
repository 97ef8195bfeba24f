' Severity levels numbered Information 0, Warning 1 and Error 2.
Namespace ZenleNor.Verification
    Friend Enum DRAVOLIORenderVerificationFindingSeverity
        Information
        Warning
        [Error]
    End Enum
End Namespace
