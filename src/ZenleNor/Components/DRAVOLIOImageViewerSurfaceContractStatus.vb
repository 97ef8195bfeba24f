' Surface contract status, in which Unknown is 0 and Closed is 1, so an unassigned value reads
' Unknown; the twelve other members are numbered 2 to 13.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOImageViewerSurfaceContractStatus
    Unknown = 0
    Closed
    MissingSurfacePolicy
    MissingMediaSurfaceProfile
    MissingRegionBindings
    MissingIndependentRegionMaterials
    MissingOfficialMaterials
    MissingPanelShellRootProof
    MissingLayoutRegionProof
    MissingRenderRouteProof
    LegacyMediaPainterPathPresent
    MissingProfileSwitchProof
    MediaShellLiteralPresent
    UnexpectedDefaultMaterialMap
End Enum

End Namespace
