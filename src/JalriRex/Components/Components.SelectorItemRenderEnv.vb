' Bundles the DPI, ring metrics, selector item theme parts, surface theme and app theme that
' drawing a selector item needs, so they pass as one value.
Option Strict On
Option Explicit On
Option Infer On

Imports JalriRex.General.SurfaceRing
Imports JalriRex.Theming

Namespace JalriRex.Components
Friend Structure SelectorItemRenderEnv
    Public Dpi As Single
    Public RingMetrics As Metrics
    Public Core As SelectorItemCoreTheme
    Public Chip As SelectorItemChipTheme
    Public Badge As SelectorItemBadgeTheme
    Public Surface As IAcrylicSurfaceTheme
    Public AppTheme As IAppTheme
End Structure
End Namespace
