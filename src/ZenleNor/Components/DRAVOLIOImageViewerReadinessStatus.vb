' Image viewer readiness: Ready is 0, and the eight other members, Missing or Has conditions, are
' numbered 1 to 8.
Option Strict On

Namespace ZenleNor.Components

Friend Enum DRAVOLIOImageViewerReadinessStatus
    Ready = 0
    MissingArchitectureRegistration
    MissingTransformSurface
    MissingExportBoundary
    HasParallelImageServicePath
    HasBroadMouseFocusRing
    HasSelfOwnedSurfaceMaterial
    MissingMediaLayoutArchitecture
    MissingImageViewerSurfaceContract
End Enum

End Namespace
