' Rating readiness: Ready 0, three BlockedBy members 1 to 3, IncompleteEvidence 4.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIORatingReadinessStatus
    Ready = 0
    BlockedByReviewStorageLeak
    BlockedByAnalyticsLeak
    BlockedByFeedbackSubmissionLeak
    IncompleteEvidence
End Enum

End Namespace
