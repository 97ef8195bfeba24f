' Runtime verification finding kinds, 0 to 13. The first six name runtime checks such as DPI
' conversion and tiny-bounds protection, and the eight after them are closure checks.
Option Strict On
Option Explicit On

Imports System

Namespace ZenleNor.Layout
Friend Enum DRAVOLIOSizeLayoutRuntimeVerificationFindingKind
    ResponsiveModeTransition = 0
    RuntimeSizeProfilePropagation = 1
    DpiBoundsConversion = 2
    ScaledFactsFinite = 3
    TinyBoundsProtection = 4
    HitVisualOverflowContract = 5
    ResponsiveConsumptionClosure = 6
    BypassClosure = 7
    WeakPathClosure = 8
    BehavioralLockdownClosure = 9
    SourceContractClosure = 10
    MigrationClosure = 11
    SurfaceBoundaryClosure = 12
    SellabilityLockdownClosure = 13
End Enum
End Namespace
