' Seven coverage states for one element; Unclassified is 0, so an unset state reads Unclassified.
Namespace ZenleNor.Verification
    Friend Enum DRAVOLIORenderVerificationElementCoverageState
        Unclassified
        Matched
        VisualReview
        Changed
        Invalid
        MissingSnapshot
        ContractProof
    End Enum
End Namespace
