' Five kinds of render verification coverage finding; MissingCaptureScene is 0 and therefore the
' default.
Namespace ZenleNor.Verification
    Friend Enum DRAVOLIORenderVerificationCoverageFindingKind
        MissingCaptureScene
        OrphanCaptureScene
        UnusedTarget
        UnmappedComponentCoverage
        MissingCatalogScenario
    End Enum
End Namespace
