Namespace ZenleNor.Verification
    Friend Enum DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity
        ''' <summary>
        ''' Same numbers as DRAVOLIORenderVerificationFindingSeverity, but the first member is Info, not
        ''' Information.
        ''' </summary>
        Info
        Warning
        [Error]
    End Enum
End Namespace
