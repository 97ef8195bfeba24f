' A public verification outcome; an unset value is 0, which is Passed.
Namespace ZenleNor.Verification
    Public Enum DRAVOLIORenderVerificationOutcome
        Passed
        BaselineSeeded
        [Failed]
        [Invalid]
    End Enum
End Namespace
