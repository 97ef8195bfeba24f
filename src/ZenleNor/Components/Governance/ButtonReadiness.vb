' Collects seven readiness enums for button, glyph-button, check, radio, menu, split and toggle
' controls. Each enum keeps Ready at 0, which is what an unassigned field holds, and numbers five
' blocking causes from 1 to 5. The numbers belong to each enum separately, so the same integer in
' two enums can name different causes.
Namespace ZenleNor.Components.Governance

  Friend Enum GlyphButtonReadinessStatus
    Ready = 0
    BlockedByMissingInteractionPolicy = 1
    BlockedByMissingKeyboardActivation = 2
    BlockedByMissingFocusVisualState = 3
    BlockedByMissingRendererRoute = 4
    BlockedByPublicSurfaceLeak = 5
  End Enum

  ''' <summary>
  ''' Shares BlockedByMissingInteractionPolicy (1) with the glyph-button and toggle-switch enums. It
  ''' also shares values 4 and 5, under the same names, with the radio-button and toggle-switch
  ''' enums.
  ''' </summary>
  Friend Enum DRAVOLIOCheckBoxReadinessStatus
    Ready = 0
    BlockedByMissingInteractionPolicy = 1
    BlockedByMissingKeyboardToggle = 2
    BlockedByMissingPremiumGlyphGeometry = 3
    BlockedByMissingOfficialThemeSurfaceRoute = 4
    BlockedByPublicApiLeak = 5
  End Enum

  Friend Enum DRAVOLIORadioButtonReadinessStatus
    Ready = 0
    BlockedByMissingGroupPolicy = 1
    BlockedByMissingKeyboardPeerNavigation = 2
    BlockedByMissingPremiumDotGeometry = 3
    BlockedByMissingOfficialThemeSurfaceRoute = 4
    BlockedByPublicApiLeak = 5
  End Enum

  ''' <summary>
  ''' Like the split-button enum, this one uses 1 for missing architecture registration; its other
  ''' causes differ from the split button's.
  ''' </summary>
  Friend Enum DRAVOLIOButtonReadinessStatus
    Ready = 0
    BlockedByMissingArchitectureRegistration = 1
    BlockedByMissingActivationPolicy = 2
    BlockedByMissingCommandBoundary = 3
    BlockedByMissingLayoutInvalidation = 4
    BlockedByParallelButtonPath = 5
  End Enum

  Friend Enum DRAVOLIOMenuButtonReadinessStatus
    Ready = 0
    BlockedByMissingChromePolicy = 1
    BlockedByMissingShellRootOwnership = 2
    BlockedByMissingKeyboardMenuActivation = 3
    BlockedByMissingMenuMutationClose = 4
    BlockedByParallelPopupPath = 5
  End Enum

  Friend Enum DRAVOLIOSplitButtonReadinessStatus
    Ready = 0
    BlockedByMissingArchitectureRegistration = 1
    BlockedByMissingSegmentPolicy = 2
    BlockedByMissingKeyboardSemantics = 3
    BlockedByMissingMenuLifecycle = 4
    BlockedByParallelMenuPath = 5
  End Enum

  Friend Enum DRAVOLIOToggleSwitchReadinessStatus
    Ready = 0
    BlockedByMissingInteractionPolicy = 1
    BlockedByMissingKeyboardStateRules = 2
    BlockedByMissingPremiumThumbGeometry = 3
    BlockedByMissingOfficialThemeSurfaceRoute = 4
    BlockedByPublicApiLeak = 5
  End Enum

End Namespace
