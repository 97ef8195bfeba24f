' Carousel readiness: Ready 0, IncompleteEvidence 1, then seven BlockedBy members numbered 2 to 8.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOContentCarouselReadinessStatus
    Ready = 0
    IncompleteEvidence
    BlockedByGalleryOrImageViewerLeak
    BlockedByImageLoadingLeak
    BlockedBySlideDeckEngineLeak
    BlockedByOnboardingFlowLeak
    BlockedByContentProviderLeak
    BlockedByAutoRotationClockLeak
    BlockedByTransitionSchedulerLeak
End Enum

End Namespace
