' The default value 0 is CompareOnly; CreateMissing must be chosen explicitly.
Namespace ZenleNor.Verification
    Friend Enum DRAVOLIORenderBaselineMode
        CompareOnly
        CreateMissing
    End Enum
End Namespace
