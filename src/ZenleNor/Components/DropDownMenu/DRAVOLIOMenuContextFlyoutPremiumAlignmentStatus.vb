' Internal alignment outcomes with implicit values 0 to 5. PremiumAligned is the default and
' IncompleteEvidence is the last value.
Namespace ZenleNor.Components.DropDownMenu

  Friend Enum DRAVOLIOMenuContextFlyoutPremiumAlignmentStatus
    PremiumAligned
    BlockedByPublicApiBreak
    BlockedByParallelMenuPath
    BlockedByMissingFloatRuntimeRoute
    BlockedByLegacyVisualTrigger
    IncompleteEvidence
  End Enum

End Namespace
