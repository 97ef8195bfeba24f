' Collects eighteen readiness enums for composite and feedback controls, from accordion to wizard.
' Each sets Ready to 0, the value an unassigned field holds, and numbers its causes upward from 1
' with explicit values. The form-validation summary has no Missing members. In all the other
' enums, the Missing members take the lowest nonzero numbers and the BlockedBy, boundary or leak
' members come after them. Numbers are per enum, so the same cause can have different values in
' two enums and must be matched by name.
Namespace ZenleNor.Controls

  ''' <summary>
  ''' BoundaryViolation is 4 here, and also in the drawer, expander, side-panel, stepper and wizard
  ''' enums.
  ''' </summary>
  Friend Enum DRAVOLIOAccordionReadinessStatus
    Ready = 0
    MissingSectionPolicy = 1
    MissingSingleOpenPolicy = 2
    MissingExpanderReuse = 3
    BoundaryViolation = 4
  End Enum

  Friend Enum DRAVOLIOBadgeReadinessStatus
    Ready = 0
    MissingVisualPolicy = 1
    MissingToneMatrix = 2
    MissingOverflowPolicy = 3
    BlockedByParallelBadgeRoute = 4
  End Enum

  ''' <summary>
  ''' MissingRtlTextPolicy is 3 here and in the tooltip enum. The tooltip has a delay policy at 2,
  ''' which moves its float-runtime boundary to 4.
  ''' </summary>
  Friend Enum DRAVOLIOCalloutReadinessStatus
    Ready = 0
    MissingVisualPolicy = 1
    MissingArrowPlacementPolicy = 2
    MissingRtlTextPolicy = 3
    MissingActionBoundary = 4
    BlockedByDuplicatePopoverRoute = 5
  End Enum

  Friend Enum DRAVOLIODrawerReadinessStatus
    Ready = 0
    MissingFloatPolicy = 1
    MissingFloatRuntimeRoute = 2
    MissingSideWidthPolicy = 3
    BoundaryViolation = 4
  End Enum

  Friend Enum DRAVOLIOEmptyStateReadinessStatus
    Ready = 0
    MissingContentPolicy = 1
    MissingIllustrationPolicy = 2
    MissingWrappingPolicy = 3
    BlockedByParallelEmptyStateRoute = 4
  End Enum

  Friend Enum DRAVOLIOExpanderReadinessStatus
    Ready = 0
    MissingDisclosurePolicy = 1
    MissingKeyboardPolicy = 2
    MissingRtlHeaderPolicy = 3
    BoundaryViolation = 4
  End Enum

  ''' <summary>
  ''' Follows the tree-grid pattern: IncompleteEvidence is 1, and every later value from 2 to 7 is a
  ''' BlockedBy cause.
  ''' </summary>
  Friend Enum DRAVOLIOFormValidationSummaryReadinessStatus
    Ready = 0
    IncompleteEvidence = 1
    BlockedByRuleExecutionLeak = 2
    BlockedByBindingEngineLeak = 3
    BlockedBySubmitOrchestrationLeak = 4
    BlockedByStorageLeak = 5
    BlockedByNativeValidationHostLeak = 6
    BlockedByMouseFocusRingLeak = 7
  End Enum

  Friend Enum DRAVOLIOLoadingSkeletonReadinessStatus
    Ready = 0
    MissingVisualPolicy = 1
    MissingVariantGeometryPolicy = 2
    MissingReducedMotionPolicy = 3
    BlockedByClockOrProgressRoute = 4
  End Enum

  Friend Enum DRAVOLIONotificationPanelReadinessStatus
    Ready = 0
    MissingContentPolicy = 1
    MissingReadStateBoundary = 2
    MissingRtlPolicy = 3
    BlockedByNotificationService = 4
    BlockedByVirtualizationOwner = 5
  End Enum

  Friend Enum DRAVOLIOOperationProgressBoxReadinessStatus
    Ready = 0
    MissingCompositionPolicy = 1
    MissingPercentSyncPolicy = 2
    MissingChildLayoutPolicy = 3
    MissingSurfaceBoundary = 4
    BlockedByProgressLifetimeOwner = 5
    BlockedByActionOrCancelRoute = 6
  End Enum

  ''' <summary>
  ''' MissingFocusScopeBoundary is 4 here but 2 in the wizard enum.
  ''' </summary>
  Friend Enum DRAVOLIOPopoverReadinessStatus
    Ready = 0
    MissingPlacementPolicy = 1
    MissingCollisionPolicy = 2
    MissingKeyboardDismissBoundary = 3
    MissingFocusScopeBoundary = 4
    BlockedByParallelOverlayService = 5
    BlockedByPublicFloatRuntimeLeak = 6
  End Enum

  Friend Enum DRAVOLIOProgressBarReadinessStatus
    Ready = 0
    MissingValuePolicy = 1
    MissingStateTonePolicy = 2
    MissingLabelPlacementPolicy = 3
    MissingSurfaceMaterialBoundary = 4
    BlockedByAnimationClockRoute = 5
    BlockedByParallelProgressRoute = 6
  End Enum

  Friend Enum DRAVOLIOSidePanelReadinessStatus
    Ready = 0
    MissingSurfacePolicy = 1
    MissingContentSlotPolicy = 2
    MissingCloseAffordancePolicy = 3
    BoundaryViolation = 4
  End Enum

  Friend Enum DRAVOLIOStatusBannerReadinessStatus
    Ready = 0
    MissingVisualPolicy = 1
    MissingSemanticTonePolicy = 2
    MissingOfficialIconPolicy = 3
    MissingWrappingPolicy = 4
    BlockedByParallelNotificationRoute = 5
  End Enum

  Friend Enum DRAVOLIOStepperReadinessStatus
    Ready = 0
    MissingFlowPolicy = 1
    MissingConnectorPolicy = 2
    MissingKeyboardPolicy = 3
    BoundaryViolation = 4
  End Enum

  ''' <summary>
  ''' MissingFloatRuntimeBoundary is 3 here and 4 in the tooltip enum.
  ''' </summary>
  Friend Enum DRAVOLIOToastReadinessStatus
    Ready = 0
    MissingVisualLifecyclePolicy = 1
    MissingContinuousLifetimePolicy = 2
    MissingFloatRuntimeBoundary = 3
    BlockedByPublicToastItemRoute = 4
    BlockedByParallelToastService = 5
  End Enum

  Friend Enum DRAVOLIOTooltipReadinessStatus
    Ready = 0
    MissingVisualPolicy = 1
    MissingDelayPolicy = 2
    MissingRtlTextPolicy = 3
    MissingFloatRuntimeBoundary = 4
    BlockedByPublicTooltipContentRoute = 5
    BlockedByParallelTooltipService = 6
  End Enum

  Friend Enum DRAVOLIOWizardReadinessStatus
    Ready = 0
    MissingOfficialStepperComposition = 1
    MissingFocusScopeBoundary = 2
    PublicWizardPageLeak = 3
    BoundaryViolation = 4
  End Enum

End Namespace
