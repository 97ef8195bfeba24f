' Surfaces a lockdown finding can concern, from PublicApi 0 through ApplicationIntegrity 8,
' numbered without gaps.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSizeLayoutLockdownSurface
    PublicApi = 0
    InternalExposure = 1
    ControlMigration = 2
    Documentation = 3
    CompatibilityPrimitive = 4
    SourceContract = 5
    ApplicationGateway = 6
    ApplicationSurfaceContract = 7
    ApplicationIntegrity = 8
End Enum
End Namespace
