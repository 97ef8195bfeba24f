Namespace ZenleNor.Controls.Governance

  ''' <summary>
  ''' This enum is declared in ZenleNor.Controls.Governance, not ZenleNor.Components.Governance like
  ''' the other readiness files, so callers need that import. Ready is 0, the default value.
  ''' </summary>
  Friend Enum DRAVOLIOLabelReadinessStatus
    Ready = 0
    BlockedByMissingTypographyPolicy = 1
    BlockedByMissingThemeTextRoleRoute = 2
    BlockedByMissingWrappedTextPolicy = 3
    BlockedByMissingRtlAlignmentPolicy = 4
    BlockedByAdHocTextMeasurement = 5
    BlockedByPublicApiLeak = 6
  End Enum

  Friend Enum DRAVOLIOTitleReadinessStatus
    Ready = 0
    BlockedByMissingTitleTypographyPolicy = 1
    BlockedByMissingSeparatorPolicy = 2
    BlockedByMissingRtlShapedTextRoute = 3
    BlockedByMissingThemeHierarchyRoute = 4
    BlockedByPublicApiLeak = 5
  End Enum

  Friend Enum DRAVOLIOValidationMessageReadinessStatus
    Ready = 0
    BlockedByMissingPresentationPolicy = 1
    BlockedByMissingSemanticToneRoute = 2
    BlockedByMissingDravolioIconRoute = 3
    BlockedByMissingFormValidationBoundary = 4
    BlockedByDuplicateValidationVocabulary = 5
    BlockedByNativeErrorProviderRoute = 6
    BlockedByPublicApiLeak = 7
  End Enum

End Namespace
