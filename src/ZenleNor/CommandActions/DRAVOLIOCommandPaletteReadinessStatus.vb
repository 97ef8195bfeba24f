' Command palette readiness: Ready is 0, and the four other members are numbered 1 to 4.
Option Strict On

Namespace ZenleNor.CommandActions

Friend Enum DRAVOLIOCommandPaletteReadinessStatus
    Ready = 0
    MissingRegistryRoute
    MissingPublicSurface
    ParallelCommandCatalogDetected
    IncompleteEvidence
End Enum

End Namespace
