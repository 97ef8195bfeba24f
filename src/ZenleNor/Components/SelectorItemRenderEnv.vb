Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Theming

Namespace ZenleNor.Components

  ''' <summary>
  ''' Shared input and settled style snapshot for selector-item drawing.
  ''' Decision: keep base, selected-chip and badge tokens behind one renderer-owned
  ''' context so selector rows do not reach directly into theme resource lookup
  ''' at every draw layer.
  ''' </summary>
  Friend Structure SelectorItemRenderEnv
    ''' <summary>Public theme context exposed to internal renderer collaborators.</summary>
    Friend ThemeContext As JalriRexContext
    ''' <summary>Current DPI scale used by geometry and typography sizing.</summary>
    Friend Dpi As Single
    ''' <summary>Shared interaction-ring metrics cached from the theme context.</summary>
    Friend RingMetrics As DRAVOLIOSurfaceInteractionRing.Metrics
    ''' <summary>Settled base selector-item token set.</summary>
    Friend Core As DRAVOLIOSelectorItemCoreTheme
    ''' <summary>Settled selected-chip token set.</summary>
    Friend Chip As DRAVOLIOSelectorItemChipTheme
    ''' <summary>Settled badge overlay token set.</summary>
    Friend Badge As DRAVOLIOSelectorItemBadgeTheme
    ''' <summary>Visual foundation surface semantics for chip and badge rendering.</summary>
    Friend Surface As IMASFoundationSurfaceTheme
    ''' <summary>Visual foundation family exposed by the theme product.</summary>
    Friend Foundation As IJalriRexFoundation
    ''' <summary>Current product theme used by renderer-owned theme modes.</summary>
    Friend AppTheme As IMASAppTheme
  End Structure

End Namespace
