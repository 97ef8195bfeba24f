' Compatibility grades for matrix enforcement and for support; zero means Aligned or Supported
' respectively.
Namespace ZenleNor.RuntimeEnvironment

    Friend Enum DRAVOLIOCompatibilityMatrixEnforcementStatus
        Aligned = 0
        AlignedWithKnownBoundary = 1
        MissingEvidence = 2
        Blocked = 3
    End Enum

    Friend Enum DRAVOLIOCompatibilitySupportStatus
        Supported = 0
        SupportedWithKnownBoundary = 1
        Unsupported = 2
    End Enum

End Namespace
