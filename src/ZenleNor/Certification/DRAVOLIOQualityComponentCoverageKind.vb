' Coverage kinds for a component, numbered implicitly; Unclassified is 0, so an unassigned kind
' reads Unclassified.
Option Strict On

Namespace ZenleNor.Certification

Friend Enum DRAVOLIOQualityComponentCoverageKind
    Unclassified = 0
    DirectRenderScenario
    FamilyRenderScenario
    AtomicContractProof
    SizeLayoutContractProof
    SurfaceMaterialProof
    InteractionStateProof
    SystemInventoryProof
    OutOfScopeWithReason
End Enum

End Namespace
