Imports System.ComponentModel
Imports System.Reflection

Namespace ZenleNor.Layout
    ''' <summary>
    ''' This auditor has only Shared members, and the private constructor keeps it from being
    ''' created.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutLockdownAuditor
        ''' <summary>
        ''' Nothing in the class holds state between calls. There are no fields, and each audit
        ''' builds its findings in a local list that is passed down explicitly. Two calls to
        ''' AuditSellabilityLockdown therefore produce two independent reports. The helper methods
        ''' can be reasoned about one call at a time, because their only side effect is appending to
        ''' the list they are given.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every section is called in this order and appends to one shared list. Each section runs
        ''' regardless of earlier findings, so one report can hold failures from all surfaces at
        ''' once. The order of the findings follows these calls and the checks inside each section.
        ''' </summary>
        Friend Shared Function AuditSellabilityLockdown() As DRAVOLIOSizeLayoutLockdownReport
            ' The list is handed to each section as an IList, and the sections only append to it.
            Dim findings As New List(Of DRAVOLIOSizeLayoutLockdownFinding)()
            ' Each section reaches the list only through the Require helpers or the Add helpers at
            ' the bottom of the class. Every one of those calls appends exactly one finding,
            ' including the owner-missing branches, which append one and return. A section
            ' therefore contributes as many findings as it makes helper calls. The two
            ' report-based sections add exactly one finding each, whatever their sub-report says.
            AuditPublicApi(findings)
            AuditInternalExposure(findings)
            AuditApplicationGatewayContracts(findings)
            AuditApplicationSurfaceCommandBackgroundContract(findings)
            AuditApplicationLayoutApplyIntegrity(findings)
            AuditAdvancedPublicSupportTypes(findings)
            ' Unlike the reflection-only sections before it, this section and the next run other
            ' auditors and reduce each report to a single finding. No Try block appears anywhere
            ' in this class. An exception thrown inside either auditor therefore leaves
            ' AuditSellabilityLockdown without returning a report, and the findings collected so
            ' far are discarded with the local list.
            AuditMigrationClosure(findings)
            AuditFinalSourceContractClosure(findings)
            AuditCompatibilityPrimitives(findings)
            ' The documentation section comes last and has no failing branch. When the earlier
            ' sections return normally, the report always ends with the DocsManifest Info entry.
            AuditDocumentationManifest(findings)
            ' Severity totals and any pass or fail verdict are not computed in this class. The
            ' list is handed over as built, in append order.
            Return New DRAVOLIOSizeLayoutLockdownReport(findings)
        End Function

        ''' <summary>
        ''' Each type is named with GetType, which needs the type at compile time, so removing or
        ''' renaming a listed type breaks the build instead of producing a finding. Member names in
        ''' the later sections are plain strings and are only checked when the audit runs.
        ''' </summary>
        Private Shared Sub AuditPublicApi(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
            ' Each RequirePublic call adds one finding and judges only the type's own visibility
            ' flag. Members, constructors and attributes of the type are not examined, so a public
            ' type that exposes nothing usable still passes. For example, if DRAVOLIOSize were
            ' made Friend, IsPublicSurface returns False. The finding is then an Error with code
            ' DRAVOLIOSizeLayout.PublicApiMissing and the message "DRAVOLIOSize is not public but
            ' is required for the consumer API.", and this detail string is carried unchanged.
            RequirePublic(findings, GetType(DRAVOLIOSize), "DRAVOLIOSize is the official consumer size intent API.")
            RequirePublic(findings, GetType(DRAVOLIOSizeIntentKind), "DRAVOLIOSizeIntentKind is part of the stable size intent vocabulary.")
            RequirePublic(findings, GetType(DRAVOLIOControlDensity), "DRAVOLIOControlDensity is the official consumer density vocabulary.")
            RequirePublic(findings, GetType(DRAVOLIOSizeProfileKind), "DRAVOLIOSizeProfileKind is the official runtime size profile vocabulary.")
            RequirePublic(findings, GetType(DRAVOLIOSizeProfile), "DRAVOLIOSizeProfile is the immutable runtime size profile snapshot.")
            RequirePublic(findings, GetType(DRAVOLIOSizeProfileChangedEventArgs), "DRAVOLIOSizeProfileChangedEventArgs is the stable settings-page change payload.")
            ' The message is built from Type.Name, which leaves out the namespace. This entry
            ' therefore reads "DRAVOLIOApplicationSizing is available to consumers.", while the
            ' detail refers to DRAVOLIOApplication.Sizing. Only the detail ties the type to the
            ' member through which consumers reach it. Two types with the same simple name in
            ' different namespaces would produce identical messages.
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSizing), "DRAVOLIOApplication.Sizing is the official application-level size profile gateway.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowSizing), "DRAVOLIOApplicationWindow.Sizing is the official window-facing size profile gateway.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowGeometry), "DRAVOLIOApplicationWindow.Geometry is the official gateway for DPI, viewport, and layout-slot bounds conversion.")
            RequirePublic(findings, GetType(DRAVOLIOLayoutSpacing), "DRAVOLIOLayoutSpacing is the official semantic spacing vocabulary for page/application-surface gaps and padding.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutPageBuilder), "LayoutPage builder is the official page layout language.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutGridBuilder), "Grid builder is part of the public LayoutPage language.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutFlowBuilder), "Flow builder is part of the public LayoutPage language.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutStackBuilder), "Stack builder is part of the public LayoutPage language.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationActionGroupLayoutBuilder), "ActionGroup builder is the official semantic language for equal-width and aligned action rows.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationActionGroupAlignment), "ActionGroup alignment choices keep action placement semantic instead of coordinate-based.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationFilterBarLayoutBuilder), "FilterBar builder is the official semantic language for search boxes, combo boxes, toggles, and compact filter controls.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationFormRowLayoutBuilder), "FormRow builder is the official semantic language for label/input rows and compact settings fields.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationFilterBarDirection), "FilterBar direction choices keep filter placement semantic instead of coordinate-based.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationFilterBarAlignment), "FilterBar alignment choices keep filter placement semantic instead of coordinate-based.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationGalleryLayoutBuilder), "Gallery builder is the official semantic language for tile, icon, preview, and card grids.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationGalleryTileSize), "Gallery tile-size choices keep tile sizing semantic instead of numeric by default.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationGalleryAlignment), "Gallery alignment choices keep capped tile grids semantic instead of coordinate-based.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "LayoutApplicationSurface builder is the official semantic screen layout language for command bars, sidebars, content, inspectors, and footers.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceSideSize), "Application surface side-region size choices keep application-surface regions semantic instead of numeric by default.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceBarSize), "Application surface bar size choices keep command/footer heights semantic instead of numeric by default.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceRhythm), "Application surface rhythm choices keep section spacing semantic and prevent application-specific layout math.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceCommandBarPlacement), "Application surface command-bar placement is semantic vocabulary and not a coordinate API.")
            RequirePublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceFooterPlacement), "Application surface footer placement is semantic vocabulary and not a coordinate API.")
            ' Only the visibility of DRAVOLIOControlBase is checked here. The SetSize member named
            ' in the detail is not looked up.
            RequirePublic(findings, GetType(ZenleNor.Controls.DRAVOLIOControlBase), "DRAVOLIOControlBase.SetSize is the unified size-intent gateway.")
        End Sub

        Private Shared Sub AuditInternalExposure(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
            ' Types here only need to be non-public. RequireNonPublic never looks at
            ' EditorBrowsable, so being marked Advanced does not help a public type pass.
            RequireNonPublic(findings, GetType(DRAVOLIOLayoutContext), "DRAVOLIOLayoutContext must stay engine-owned.")
            ' Example: if DRAVOLIOLayoutSlot were declared Public, IsPublicSurface returns True.
            ' The finding is then an Error under InternalExposure with code
            ' DRAVOLIOSizeLayout.InternalLeak and the message "DRAVOLIOLayoutSlot is public but
            ' must remain internal." Keeping it Friend gives an Info finding with code
            ' DRAVOLIOSizeLayout.InternalProtected instead.
            RequireNonPublic(findings, GetType(DRAVOLIOLayoutSlot), "DRAVOLIOLayoutSlot is the single internal geometry truth and must not leak as consumer API.")
            RequireNonPublic(findings, GetType(DRAVOLIOLayoutSlotBoundsResolver), "DRAVOLIOLayoutSlotBoundsResolver is the internal owner for selecting Visual/Content/Hit/Focus/FloatAnchor facts.")
            RequireNonPublic(findings, GetType(DRAVOLIOLayoutPlan), "DRAVOLIOLayoutPlan is applied internally by the host.")
            RequireNonPublic(findings, GetType(DRAVOLIOLayoutNode), "DRAVOLIOLayoutNode is a builder implementation detail.")
            RequireNonPublic(findings, GetType(DRAVOLIOLayoutBuilder), "DRAVOLIOLayoutBuilder is internal engine vocabulary.")
            ' The measure, arrange and combined engine types are checked independently, and each
            ' call adds its own finding. Making one of them public gives one Error while the
            ' others stay Info.
            RequireNonPublic(findings, GetType(DRAVOLIOLayoutMeasureEngine), "Measure engine must stay internal.")
            RequireNonPublic(findings, GetType(DRAVOLIOLayoutArrangeEngine), "Arrange engine must stay internal.")
            RequireNonPublic(findings, GetType(DRAVOLIOLayoutEngine), "Combined layout engine must stay internal.")
            RequireNonPublic(findings, GetType(DRAVOLIOSizeLayoutIntegrationContext), "Integration snapshot is internal.")
            RequireNonPublic(findings, GetType(DRAVOLIOSizeLayoutIntegrationGateway), "Integration gateway is internal.")
            RequireNonPublic(findings, GetType(DRAVOLIORuntimeSizeProfileService), "Runtime size profile owner must stay internal behind DRAVOLIOApplication.Sizing/DRAVOLIOApplicationWindow.Sizing.")
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSettingsLayoutPolicy), "Owned Application settings layout policy must stay internal and must not become a public layout helper.")
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationPanelShellLayoutPolicy), "Owned PanelShell layout policy must stay internal and must not become a public layout helper.")
            RequireNonPublic(findings, GetType(DRAVOLIOLayoutTextMeasureGateway), "Text measurement gateway is internal.")
            RequireNonPublic(findings, GetType(DRAVOLIOFloatSurfaceSizeResolver), "Float surface sizing is runtime/internal-owned.")
            RequireNonPublic(findings, GetType(DRAVOLIOSurfaceLayoutSizeResolver), "Surface layout sizing is internal-owned.")
            RequireNonPublic(findings, GetType(DRAVOLIOIntrinsicControlSizeMetrics), "Shared intrinsic control metrics must stay inside DRAVOLIOSize.")
            ' Each size-token type from here on is judged on its own flag only. Nested types
            ' declared inside these token types are not looked at by this section.
            RequireNonPublic(findings, GetType(DRAVOLIOApplicationSurfaceSizeTokens), "Application surface size tokens must stay internal and Size/Layout-owned.")
            RequireNonPublic(findings, GetType(DRAVOLIOApplicationLayoutSizeTokens), "Application layout consumer size tokens must stay internal and Size/Layout-owned.")
            RequireNonPublic(findings, GetType(DRAVOLIOWindowPresentationSizeTokens), "Window presentation size tokens must stay internal and Size/Layout-owned.")
            RequireNonPublic(findings, GetType(DRAVOLIOFloatSurfaceSizeTokens), "Float surface size tokens must stay internal and Size/Layout-owned.")
            RequireNonPublic(findings, GetType(DRAVOLIOSurfaceLayoutSizeTokens), "Surface layout size tokens must stay internal and Size/Layout-owned.")
            RequireNonPublic(findings, GetType(DRAVOLIOCompositionSectionSizeTokens), "Composition section size tokens must stay internal and Size/Layout-owned.")
            RequireNonPublic(findings, GetType(DRAVOLIOCompositionPageSizeTokens), "Composition page and row size tokens must stay internal and Size/Layout-owned.")
            ' Types from ZenleNor.Values are checked the same way as those in this namespace. The
            ' namespace qualifier only selects the type at compile time and plays no part in the
            ' check or in the message.
            RequireNonPublic(findings, GetType(ZenleNor.Values.TitleTokens), "Title/header sizing tokens must stay internal and component-owned.")
            RequireNonPublic(findings, GetType(ZenleNor.Values.ToolbarTokens), "Toolbar sizing tokens must stay internal and component-owned.")
            RequireNonPublic(findings, GetType(ZenleNor.Values.FilePickerTokens), "FilePicker surface sizing tokens must stay internal and component-owned.")
            RequireNonPublic(findings, GetType(ZenleNor.Values.FileBrowserTokens), "FileBrowser/FileExplorer sizing tokens must stay internal and component-owned.")
            RequireNonPublic(findings, GetType(ZenleNor.Values.MessageBoxTokens), "MessageBox content sizing tokens must stay internal and component-owned.")
            RequireNonPublic(findings, GetType(ZenleNor.Values.ToastTokens), "Toast sizing tokens must stay internal and component-owned.")
            ' The source-contract auditor and its report types are checked for visibility here.
            ' The same auditor is also run by AuditFinalSourceContractClosure, so it both produces
            ' a sub-report and is itself inspected by this audit.
            RequireNonPublic(findings, GetType(DRAVOLIOSizeLayoutSourceContractAuditor), "Group 10 source-contract auditor must stay internal and must not become SDK surface area.")
            RequireNonPublic(findings, GetType(DRAVOLIOSizeLayoutSourceContractAuditReport), "Group 10 source-contract report is internal validation data only.")
            RequireNonPublic(findings, GetType(DRAVOLIOSizeLayoutSourceContractAuditItem), "Group 10 source-contract items are internal validation data only.")
            ' Only the session types themselves are judged, not their members. A Public member
            ' declared on a Friend session type is not reported by this section.
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationControlsLayoutSession), "LayoutPage sessions are retained Application internals, not user-created layout objects.")
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationControlsRegionLayoutSession), "Explicit-region sessions are retained Application internals, not user-created layout objects.")
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationControlsApplicationSurfaceLayoutSession), "LayoutApplicationSurface sessions are retained Application internals, not user-created layout objects.")
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutRegionEntry), "Region entries are internal plan facts and must not become public screen placement API.")
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceBackgroundRegistry), "Application surface background registry is internal renderer ownership, not a public material registry.")
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceBackgroundEntry), "Application surface background entries are internal renderer-owned facts.")
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutModel), "Application surface layout model is internal session data and not a second public layout system.")
        End Sub

        ''' <summary>
        ''' The surface label comes from the helper, not from the section. The RequireAdvanced call
        ''' here is filed under PublicApi and the RequireNonPublic call under InternalExposure, not
        ''' ApplicationGateway.
        ''' </summary>
        Private Shared Sub AuditApplicationGatewayContracts(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
            ' Any public member with this exact name passes, whatever its kind. A method,
            ' property, field, event or nested type named LayoutPage would each satisfy the check,
            ' and both instance and Shared members are searched. The name must also match in case,
            ' so a member spelled Layoutpage is reported as DRAVOLIOSizeLayout.GatewayMissing.
            RequirePublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "LayoutPage", "LayoutPage is the beginner-facing page layout gateway.")
            RequirePublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "LayoutApplicationSurface", "LayoutApplicationSurface is the preferred semantic application-surface gateway.")
            ' LayoutRegions is checked again in AuditCompatibilityPrimitives. Each call adds its
            ' own finding, so the report lists it twice with different details.
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "LayoutRegions", "Explicit regions are an advanced compatibility escape hatch, not normal screen construction.")
            ' Outcome example: if DRAVOLIOApplicationLayoutRegionsBuilder is public and carries
            ' EditorBrowsable(EditorBrowsableState.Advanced), the finding is Info with code
            ' AdvancedSupportType. If it is public without the mark, the finding is Warning with
            ' code SupportTypeVisible. If it is Friend, the finding is Info with code
            ' SupportTypeInternal.
            RequireAdvanced(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutRegionsBuilder), "Explicit regions remain advanced support vocabulary only.")
            ' This entry type is also checked in AuditInternalExposure, so it appears twice in the
            ' report with different details.
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutRegionEntry), "Explicit region entries remain internal facts consumed by DRAVOLIOLayout.")
        End Sub

        ''' <summary>
        ''' This section uses four helpers and so files its findings under four surfaces. Required
        ''' public members go under ApplicationGateway, forbidden public names under
        ''' ApplicationSurfaceContract, the type checks under InternalExposure, and the ResetForPass
        ''' check under ApplicationIntegrity. Filtering the report by a single surface therefore
        ''' shows only part of this contract.
        ''' </summary>
        Private Shared Sub AuditApplicationSurfaceCommandBackgroundContract(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
            ' These positive checks go only by name, so a public ShowCommandBackground of any kind
            ' or signature passes. Nothing here confirms that it takes or returns a Boolean, as
            ' the detail describes.
            RequirePublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "ShowCommandBackground", "Command-region background is exposed as a Boolean intent only.")
            RequirePublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "ShowRegionBackgrounds", "Application surface region backgrounds are exposed as Boolean semantic intent only.")
            RequirePublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "ReserveStandardTopBar", "Application-surface chrome reservation flows through the Application shell, not local coordinates.")
            RequirePublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "ApplicationChrome", "Application-surface chrome reservation has an Application-owned semantic alias.")
            RequirePublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "FooterMainAreaBottom", "Application-surface footer placement must be semantic and must not require local footer bounds.")
            RequirePublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "FooterFullApplicationSurfaceBottom", "Application-surface global footer placement must remain explicit semantic vocabulary.")
            ' Forbidden names are matched exactly and only among public members. A public member
            ' whose name merely contains CommandBackground is a different name and does not match.
            ' A Friend or Private CommandBackground is allowed and gives Info.
            RequireNoPublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "CommandBackground", "Consumers must not select command-background materials or card implementations directly.")
            RequireNoPublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "CommandBackgroundStyle", "Command-background visual style must stay ZenleNor-owned.")
            RequireNoPublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "CommandBackgroundCard", "The card implementation remains internal and borderless/default-owned.")
            RequireNoPublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "RegionBackgroundStyle", "Region-background visual style must stay ZenleNor-owned.")
            RequireNoPublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "RegionBackgroundCard", "Region card implementation remains internal and borderless/default-owned.")
            RequireNoPublicMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "ShowApplicationBackground", "Full application-surface background rendering is implicit ZenleNor ownership, not another public rendering switch.")
            ' These three types are also checked in AuditInternalExposure. Each call adds a
            ' separate finding, so each type appears twice with different details.
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceBackgroundRegistry), "Application surface background visual source stays inside the application surface background registry.")
            ' RequireNoMember searches every visibility, so even a Private ResetForPass fails this
            ' check.
            RequireNoMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceBackgroundRegistry), "ResetForPass", "Application surface background registry must not keep an empty per-pass reset hook; background facts are rebuilt as immutable layout-model output.")
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceBackgroundEntry), "Command background bounds stay renderer-owned facts, not hosted controls.")
            RequireNonPublic(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutModel), "Application surface layout model stays internal and does not become a parallel public layout model.")
        End Sub

        ''' <summary>
        ''' Every finding in this section is filed under ApplicationIntegrity, because
        ''' RequireInternalMember, RequirePrivateMember and RequireNoMember use that surface for all
        ''' of their outcomes. A finding here reports only the presence and visibility of a named
        ''' member. What these members do, and the order in which they call one another at run time,
        ''' are not examined.
        ''' </summary>
        Private Shared Sub AuditApplicationLayoutApplyIntegrity(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
            ' RequireInternalMember accepts any non-public visibility, so these gates pass whether
            ' they are Friend or Private. They fail if any overload is public.
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "TryApplySizeLayoutPlanInternal", "Application layout sessions must pass through a diagnostic-clean owner gate before any direct-control geometry mutation occurs.")
            ' The ShouldBlock names and TryApplySizeLayoutPlanInternal are checked only for
            ' presence and non-public visibility. Whether the Try gate actually consults these
            ' checks before reaching ApplySizeLayoutPlanCore is not verified by this audit.
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ShouldBlockMissingApplicationLayoutPlan", "Application layout must treat a missing engine plan as a diagnostic failure before hosting controls or replacing retained sessions.")
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ShouldBlockMissingApplicationRegionLayoutPlan", "Application layout must treat missing explicit-region/application-surface-region plans as diagnostic failures before hosting controls or replacing retained sessions.")
            ' Every overload of ApplySizeLayoutPlanCore must be private, or the finding is an
            ' Error.
            RequirePrivateMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ApplySizeLayoutPlanCore", "The unguarded geometry mutation core must be private and reachable only through TryApplySizeLayoutPlanInternal.")
            ' Any member with exactly this name is an Error, public or not. Because names are
            ' matched exactly, TryApplySizeLayoutPlanInternal does not match it.
            RequireNoMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ApplySizeLayoutPlanInternal", "The old unguarded Friend geometry apply gateway must not survive after diagnostic-gated application integrity hardening.")
            ' Example trace: if ShouldRetainExistingLayoutSessionAfterFailedApply is a Private
            ' Shared function, the NonPublic lookup finds it and the Public lookup is empty, so
            ' the result is Info with code InternalMemberAvailable. If the function is renamed,
            ' both lookups are empty. The result is then Error with code InternalMemberMissing,
            ' and its message names DRAVOLIOApplicationWindowControls as the owner.
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ShouldRetainExistingLayoutSessionAfterFailedApply", "Application layout session replacement must stay atomic: failed new recipes retain the previously valid session.")
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ClearRetainedLayoutSessionsInternal", "Application retained-session cleanup must be named broadly because it clears LayoutPage, LayoutRegions, and LayoutApplicationSurface sessions.")
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ReconcileLayoutHostedControlsInternal", "Application layout must reconcile controls hosted by retained layout sessions after a successful next recipe.")
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ReleaseLayoutHostedControlsInternal", "Application layout must release layout-hosted controls when the consumer leaves the retained layout path.")
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ShouldRemoveStaleLayoutHostedControl", "Application layout must remove stale controls that were admitted by a previous successful layout recipe but omitted by the next one.")
            ' Adding more Friend or Private overloads of AdoptConsumerOwnedControlInternal leaves
            ' this finding as Info. Adding a single public overload turns it into an Error.
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "AdoptConsumerOwnedControlInternal", "Direct Add/AddControl must explicitly release retained-layout ownership marks when a control is re-admitted as consumer-owned.")
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ShouldReleaseLayoutOwnershipForDirectAdd", "Direct Add/AddControl ownership transfer must remain an internal decision contract.")
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ReleaseRetainedLayoutForDirectMutationInternal", "Direct Remove/Clear/Place must release retained Application layout state through one owner gate.")
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ShouldReleaseRetainedLayoutForDirectMutation", "Direct mutation retained-layout release must remain an internal decision contract.")
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "ShouldReportRetainedLayoutStateReleased", "Direct mutation retained-layout release must report disposed sessions even when no layout-hosted controls were removed.")
            ' This is the only integrity check whose owner is the surface layout session type
            ' rather than DRAVOLIOApplicationWindowControls. Its message therefore carries a
            ' different owner name from every other finding in the section.
            RequireInternalMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationControlsApplicationSurfaceLayoutSession), "ShouldInvalidateAfterApplicationSurfaceDispose", "LayoutApplicationSurface must repaint when disposal removes renderer-owned command background facts.")
        End Sub

        ''' <summary>
        ''' All findings here are filed under the PublicApi surface, the same surface AuditPublicApi
        ''' uses. A reader of the report tells support-type results apart from required public types
        ''' by their codes: SupportTypeInternal, AdvancedSupportType and SupportTypeVisible.
        ''' </summary>
        Private Shared Sub AuditAdvancedPublicSupportTypes(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
            ' These types may be either non-public or public with EditorBrowsable Advanced. Public
            ' without the mark only gives a Warning.
            RequireAdvanced(findings, GetType(DRAVOLIOLayoutInset), "Insets are support vocabulary, not the first-level consumer layout language.")
            RequireAdvanced(findings, GetType(DRAVOLIOSizeAdjustment), "Numeric size adjustment is advanced and must not dominate the public API.")
            RequireAdvanced(findings, GetType(DRAVOLIOSizeContext), "Size contexts are control-internal implementation details.")
            RequireAdvanced(findings, GetType(DRAVOLIOSizeResult), "Size results are control-internal implementation details.")
            RequireAdvanced(findings, GetType(IMASIntrinsicSizeContract), "Intrinsic size contracts are for ZenleNor controls, not normal consumers.")
            RequireAdvanced(findings, GetType(IMASScrollContentSizeContract), "Scroll content size contracts are for scroll-aware controls, not normal consumers.")
            RequireAdvanced(findings, GetType(DRAVOLIOSizeResolver), "Size resolver is internal engineering support.")
            RequireAdvanced(findings, GetType(DRAVOLIOIntrinsicSizeRegistry), "Fallback intrinsic registry is internal engineering support.")
        End Sub

        Private Shared Sub AuditMigrationClosure(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
            ' Only three values of the migration report are read. IsReadyForLockdown picks the
            ' branch, and TotalItems or PendingItems supplies the single number in the detail.
            ' Nothing else in that report reaches the lockdown findings.
            Dim report = DRAVOLIOSizeLayoutMigrationAuditor.AuditFinalControlMigration()
            ' A Nothing report gives an Error and ends the section, so no migration totals appear
            ' in that case.
            If report Is Nothing Then
                ' The detail is String.Empty because there are no counts to report. The code
                ' DRAVOLIOSizeLayout.MigrationAuditMissing separates this case from a report that
                ' exists but still has pending items.
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ControlMigration, "DRAVOLIOSizeLayout.MigrationAuditMissing", "Phase 6E migration audit did not return a report.", String.Empty)
                Return
            End If

            ' A ready report gives Info with the detail "Total=" and the count, for example
            ' "Total=42". Otherwise the result is an Error whose detail is the pending count, for
            ' example "Pending=3".
            If report.IsReadyForLockdown Then
                AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.ControlMigration, "DRAVOLIOSizeLayout.MigrationClosed", "Final control migration audit has no pending controls.", "Total=" & report.TotalItems.ToString())
            Else
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ControlMigration, "DRAVOLIOSizeLayout.PendingControls", "Some controls are still pending DRAVOLIOSize/DRAVOLIOLayout migration.", "Pending=" & report.PendingItems.ToString())
            End If
        End Sub

        Private Shared Sub AuditFinalSourceContractClosure(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
            ' This section has the same shape as AuditMigrationClosure. A Nothing report gives one
            ' Error and returns early. Otherwise one Info or one Error is added, depending on the
            ' report's own closed flag. All three outcomes are filed under the SourceContract
            ' surface.
            Dim report = DRAVOLIOSizeLayoutSourceContractAuditor.AuditFinalSourceContract()
            If report Is Nothing Then
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.SourceContract, "DRAVOLIOSizeLayout.SourceContractMissing", "Group 10 source-contract audit did not return a report.", String.Empty)
                Return
            End If

            ' The branch is chosen by IsClosedForFinalLockdown alone, and the counts are only
            ' printed, never compared. This code neither requires PendingReviewItems to be zero
            ' before giving Info nor requires the printed counts to add up to the total.
            If report.IsClosedForFinalLockdown Then
                ' The detail joins four counts with "; ", for example "Total=20; Closed=15;
                ' EngineOwned=3; Compatibility=2".
                AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.SourceContract, "DRAVOLIOSizeLayout.SourceContractClosed", "Final source-contract audit has no pending review items.", "Total=" & report.TotalItems.ToString() & "; Closed=" & report.ClosedItems.ToString() & "; EngineOwned=" & report.EngineOwnedItems.ToString() & "; Compatibility=" & report.CompatibilityItems.ToString())
            Else
                ' On failure only the pending-review count is reported. The other counts appear
                ' only when the audit is closed.
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.SourceContract, "DRAVOLIOSizeLayout.SourceContractPending", "Some size/layout source contract areas are still pending review.", "Pending=" & report.PendingReviewItems.ToString())
            End If
        End Sub

        ''' <summary>
        ''' Every item here goes through RequireAdvancedMember, so a missing member is an Error and
        ''' an unmarked one is only a Warning. Names such as Padding, Gap or AddControl may be
        ''' overloaded, and one advanced overload is enough.
        ''' </summary>
        Private Shared Sub AuditCompatibilityPrimitives(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
            ' Example trace: GetMember returns every instance member named Place, public or not.
            ' If any one of them carries EditorBrowsable(EditorBrowsableState.Advanced), the
            ' finding is Info with code PrimitiveHidden. If none does, the finding is Warning with
            ' code PrimitiveVisible. If no instance member of that name exists, the finding is
            ' Error with code PrimitiveMissing. All three outcomes land under the
            ' CompatibilityPrimitive surface.
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "Place", "Place remains available as a low-level primitive but must not be the normal showcase API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationWindowControls), "LayoutRegions", "LayoutRegions remains available only as an explicit-region escape hatch; LayoutApplicationSurface/LayoutPage/ActionGroup are the normal path.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutRegionsBuilder), "Region", "Explicit regions must stay advanced and must not become the default product-screen language.")
            ' The same member name is checked separately on each builder type. Each call looks
            ' only at the type passed as owner and adds its own finding, so Spacing on the page
            ' builder and Spacing on the grid builder are two independent results.
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutPageBuilder), "Spacing", "Numeric page spacing is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutPageBuilder), "Padding", "Numeric page padding is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            ' MaxContentWidth here, and MinimumContentWidth further down, are width policies
            ' rather than spacing values. They still go through the same check and have the same
            ' three possible outcomes.
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutPageBuilder), "MaxContentWidth", "Numeric page max-width is advanced page policy support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationActionGroupLayoutBuilder), "Spacing", "Numeric action-group spacing is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationActionGroupLayoutBuilder), "Gap", "Numeric action-group gap is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationActionGroupLayoutBuilder), "Padding", "Numeric action-group padding is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationFilterBarLayoutBuilder), "Spacing", "Numeric filter-bar spacing is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationFilterBarLayoutBuilder), "Gap", "Numeric filter-bar gap is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationFilterBarLayoutBuilder), "Padding", "Numeric filter-bar padding is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationFormRowLayoutBuilder), "Spacing", "Numeric form-row spacing is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationFormRowLayoutBuilder), "Gap", "Numeric form-row gap is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationFormRowLayoutBuilder), "Padding", "Numeric form-row padding is advanced compatibility; semantic DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutGridBuilder), "Gap", "Numeric grid gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutGridBuilder), "Spacing", "Numeric grid spacing is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutGridBuilder), "Padding", "Numeric grid padding is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutFlowBuilder), "Gap", "Numeric flow gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutFlowBuilder), "Padding", "Numeric flow padding is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutStackBuilder), "Spacing", "Numeric stack spacing is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationLayoutStackBuilder), "Padding", "Numeric stack padding is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            ' Each gap name on the application-surface builder is its own finding. Marking Gap
            ' advanced does not affect the results for CommandBodyGap, BodyFooterGap, ColumnGap or
            ' SidebarFooterGap, which are matched under their own names.
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "Gap", "Numeric application-surface gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "CommandBodyGap", "Numeric command/body section gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "BodyFooterGap", "Numeric body/footer section gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "ColumnGap", "Numeric application-surface column gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "SidebarFooterGap", "Numeric sidebar/footer gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "Padding", "Numeric application-surface padding is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationSurfaceLayoutBuilder), "MinimumContentWidth", "Numeric application-surface content-width policy is advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationGalleryLayoutBuilder), "TileSize", "Numeric gallery tile size is an advanced compatibility primitive; semantic gallery tile sizes are the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationGalleryLayoutBuilder), "Gap", "Numeric gallery gap is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationGalleryLayoutBuilder), "Spacing", "Numeric gallery spacing is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Application.DRAVOLIOApplicationGalleryLayoutBuilder), "Padding", "Numeric gallery padding is an advanced compatibility primitive; DRAVOLIOLayoutSpacing is the normal API.")
            ' PreferredWidth and PreferredHeight further down may be properties. For a property,
            ' the attribute is read from the property declaration itself, so a mark placed only on
            ' its getter or setter does not count as advanced.
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOButton), "WithMinSize", "Numeric button min-size setters are compatibility primitives; DRAVOLIOSize intent is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOButton), "WithPreferredSize", "Numeric button preferred-size setters are compatibility primitives; DRAVOLIOSize intent is the normal API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOButton), "PreferredWidth", "Numeric preferred width is compatibility state and must not dominate the public API.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOButton), "PreferredHeight", "Numeric preferred height is compatibility state and must not dominate the public API.")
            ' ApplyRecommendedSize changes the control rather than returning a setter chain, yet
            ' it is checked exactly like the With members. Only its name and its EditorBrowsable
            ' state matter here.
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOProgressBar), "ApplyRecommendedSize", "Recommended-size mutation is compatibility support; DRAVOLIOLayout should own placement.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOProgressBar), "WithRecommendedBounds", "Recommended bounds are compatibility support; DRAVOLIOLayout should own placement.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOProgressBar), "WithDefaultBounds", "Default bounds are compatibility support; DRAVOLIOLayout should own placement.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOProgressBar), "WithLabelGap", "Numeric label gap is advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOProgressBar), "WithLabelExtent", "Numeric label extent is advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOOperationProgressBox), "WithRecommendedSize", "Operation progress recommended sizing is advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOOperationProgressBox), "WithRecommendedBounds", "Operation progress recommended bounds are advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOSelectorItemControl), "WithOuterPadding", "Numeric selector padding is advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOSelectorItemControl), "WithContentPaddingX", "Numeric selector content padding is advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Controls.DRAVOLIOSelectorItemControl), "WithRowHeight", "Numeric selector row height is advanced compatibility support.")
            ' Owners from the WinForms and Components namespaces are checked exactly like the
            ' application builders. Only the type passed to GetType decides where GetMember looks.
            RequireAdvancedMember(findings, GetType(ZenleNor.WinForms.DRAVOLIOMenuButton), "WithSize", "WinForms toolbox numeric menu-button sizing is advanced compatibility support; DRAVOLIOApplication shell builders are the normal path.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "WithHorizontalPadding", "Numeric toolbar padding is advanced compatibility support; ToolbarTokens/DRAVOLIOSize are the normal contract.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "WithVerticalInset", "Numeric toolbar inset is advanced compatibility support; ToolbarTokens/DRAVOLIOSize are the normal contract.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "WithGap", "Numeric toolbar gap is advanced compatibility support; ToolbarTokens/DRAVOLIOSize are the normal contract.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "WithItemHeight", "Numeric toolbar item height is advanced compatibility support; ToolbarTokens/DRAVOLIOSize are the normal contract.")
            ' The detail speaks of width parameters, but parameters are never examined. Only the
            ' name AddSearchBox is matched, so any overload of that name with the mark decides the
            ' result, regardless of its signature.
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "AddSearchBox", "Numeric toolbar search-box width parameters are advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "AddSpacer", "Numeric toolbar spacer width is advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "AddFlexibleSpacer", "Numeric toolbar flexible-spacer min/max widths are advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "AddControl", "Numeric toolbar child width is advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "AddFillControl", "Numeric toolbar fill-control min/max widths are advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "SetItemWidth", "Numeric toolbar item mutation is advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "SetItemMinWidth", "Numeric toolbar item min-width mutation is advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "SetItemMaxWidth", "Numeric toolbar item max-width mutation is advanced compatibility support.")
            RequireAdvancedMember(findings, GetType(ZenleNor.Components.DRAVOLIOToolbar), "SetItemSizing", "Numeric toolbar item sizing mutation is advanced compatibility support.")
        End Sub

        ''' <summary>
        ''' The message is fixed, and the file names go into the detail exactly in the order
        ''' written. Adding or removing an expected document therefore means editing this one
        ''' string. No other part of the audit reads it.
        ''' </summary>
        Private Shared Sub AuditDocumentationManifest(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding))
            ' This always adds exactly one Info finding. The expected file names form one detail
            ' string separated by "; ", and no file is opened or checked here.
            AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.Documentation, "DRAVOLIOSizeLayout.DocsManifest", "Phase 7 documentation manifest is expected in docs.", "DRAVOLIO_SIZE_LAYOUT_SELLABILITY_LOCKDOWN_REPORT.md; DRAVOLIO_LAYOUT_PUBLIC_API_GUIDE.md; DRAVOLIO_SIZE_LAYOUT_INTELLIGENCE_SYSTEM.md; DRAVOLIO_SIZE_LAYOUT_RUNTIME_PROFILE_PASS6.md; DRAVOLIO_APPLICATION_SURFACE_LAYOUT_CONTRACT_PASS_2026_06_10.md; DRAVOLIO_ACTION_GROUP_LAYOUT_LOCKDOWN_PASS_2026_06_10.md; DRAVOLIO_FILTER_FORM_LAYOUT_PASS_2026_06_10.md; DRAVOLIO_GALLERY_TILEGRID_LAYOUT_PASS_2026_06_10.md; DRAVOLIO_SLOT_BOUNDS_CONTRACT_HARDENING_PASS_2026_06_10.md; DRAVOLIO_INTERNAL_APPLICATION_PAGES_MIGRATION_PASS_2026_06_10.md; DRAVOLIO_INTERNAL_SURFACES_BREAKING_CLEANUP_PASS_2026_06_10.md; DRAVOLIO_BOUNDS_API_LOCKDOWN_GROUP4_PASS_2026_06_10.md; DRAVOLIO_COMMAND_HEADER_SECTION_SIZE_CONTRACT_GROUP6_PASS_2026_06_10.md; DRAVOLIO_COMPOSITION_PAGE_ROW_SIZE_CONTRACT_GROUP7_PASS_2026_06_10.md; DRAVOLIO_APPLICATION_LAYOUT_CONSUMER_SIZE_CONTRACT_GROUP8_PASS_2026_06_10.md; DRAVOLIO_INTERNAL_APPLICATION_SURFACE_CONSUMER_GROUP9_PASS_2026_06_10.md; DRAVOLIO_SIZE_LAYOUT_FINAL_LOCKDOWN_GROUP10_PASS_2026_06_10.md")
        End Sub

        ''' <summary>
        ''' A type that is not public surface is an Error under PublicApi. A public type gives an
        ''' Info finding whether or not it is marked advanced.
        ''' </summary>
        Private Shared Sub RequirePublic(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding), type As Type, detail As String)
            ' RequirePublic never returns a Warning, because a type either is public surface or is
            ' not. The check concerns reachability by name only. A public MustInherit class, or a
            ' public class whose constructors are all Friend, still passes.
            If IsPublicSurface(type) Then
                ' Type.Name of a generic type ends in a backtick followed by its arity. Such a
                ' type would appear in this message in that form rather than in Visual Basic Of
                ' syntax.
                AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.PublicApi, "DRAVOLIOSizeLayout.PublicApiReady", type.Name & " is available to consumers.", detail)
            Else
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.PublicApi, "DRAVOLIOSizeLayout.PublicApiMissing", type.Name & " is not public but is required for the consumer API.", detail)
            End If
        End Sub

        ''' <summary>
        ''' The type must be neither public nor nested public. Friend, Private and Protected all
        ''' pass, and a public type gives an Error under InternalExposure.
        ''' </summary>
        Private Shared Sub RequireNonPublic(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding), type As Type, detail As String)
            ' The Info message says only "is not public". It does not distinguish Friend from
            ' Private or Protected nesting, so this finding confirms absence from the public
            ' surface and nothing more.
            If Not IsPublicSurface(type) Then
                AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.InternalExposure, "DRAVOLIOSizeLayout.InternalProtected", type.Name & " is not public.", detail)
            Else
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.InternalExposure, "DRAVOLIOSizeLayout.InternalLeak", type.Name & " is public but must remain internal.", detail)
            End If
        End Sub

        Private Shared Sub RequireAdvanced(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding), type As Type, detail As String)
            ' There are three outcomes. A type that is not public is Info, a public type marked
            ' EditorBrowsable Advanced is Info, and a public type without the mark is only a
            ' Warning, so an unmarked support type never adds an Error.
            If Not IsPublicSurface(type) Then
                ' The code SupportTypeInternal and the message "is internal" are used for every
                ' non-public type, including a Private or Protected nested one. The wording is
                ' therefore broader than Friend.
                AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.PublicApi, "DRAVOLIOSizeLayout.SupportTypeInternal", type.Name & " is internal.", detail)
            ElseIf HasAdvancedEditorBrowsable(type) Then
                AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.PublicApi, "DRAVOLIOSizeLayout.AdvancedSupportType", type.Name & " is public only as advanced support vocabulary.", detail)
            Else
                AddWarning(findings, DRAVOLIOSizeLayoutLockdownSurface.PublicApi, "DRAVOLIOSizeLayout.SupportTypeVisible", type.Name & " is public and not marked advanced.", detail)
            End If
        End Sub

        Private Shared Sub RequireInternalMember(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding), owner As Type, memberName As String, detail As String)
            ' An owner that is Nothing gives an Error and stops the check. The message uses only
            ' memberName because owner.Name cannot be read.
            If owner Is Nothing Then
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.InternalOwnerMissing", memberName & " owner type was not found.", detail)
                Return
            End If

            ' GetMember matches the name exactly and case-sensitively, because no IgnoreCase flag
            ' is passed. A member whose name differs only in case is reported as missing, even
            ' though Visual Basic itself treats those names as the same. NonPublic covers Private,
            ' Protected and Friend alike, so "internal" here means any non-public visibility.
            ' Without DeclaredOnly, non-private members of the same name inherited from base types
            ' also match.
            Dim internalMembers = owner.GetMember(
                memberName,
                BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic)
            ' The two lookups are kept separate so that public and non-public matches can be told
            ' apart without reading each MemberInfo's visibility. A single combined lookup would
            ' return both kinds mixed in one array.
            Dim publicMembers = owner.GetMember(
                memberName,
                BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public)

            ' Public is tested first, so one public overload makes the whole name an Error even
            ' when its other overloads are Friend.
            If publicMembers IsNot Nothing AndAlso publicMembers.Length > 0 Then
                ' Example: if ClearRetainedLayoutSessionsInternal gained a Public overload next to
                ' its Friend one, publicMembers would have one entry. The message would then read
                ' "DRAVOLIOApplicationWindowControls.ClearRetainedLayoutSessionsInternal is public
                ' but must stay internal."
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.InternalMemberPublicLeak", owner.Name & "." & memberName & " is public but must stay internal.", detail)
            ElseIf internalMembers IsNot Nothing AndAlso internalMembers.Length > 0 Then
                AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.InternalMemberAvailable", owner.Name & "." & memberName & " is internal.", detail)
            Else
                ' This branch runs only when both lookups came back empty. That includes a member
                ' that exists only as a Private member of a base type, because GetMember does not
                ' return private members declared on base types.
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.InternalMemberMissing", owner.Name & "." & memberName & " is missing.", detail)
            End If
        End Sub

        ''' <summary>
        ''' RequirePrivateMember is stricter than RequireInternalMember, since Friend counts as a
        ''' leak here while it passes there. The outcomes are: owner Nothing gives Error
        ''' PrivateOwnerMissing, no match gives Error PrivateMemberMissing, any non-private match
        ''' gives Error PrivateMemberLeak, and all-private matches give Info PrivateMemberAvailable.
        ''' </summary>
        Private Shared Sub RequirePrivateMember(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding), owner As Type, memberName As String, detail As String)
            If owner Is Nothing Then
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.PrivateOwnerMissing", memberName & " owner type was not found.", detail)
                Return
            End If

            ' Both visibilities are searched so that a public or Friend overload next to a private
            ' one is caught. Every matching member must be private for the check to pass.
            Dim members = owner.GetMember(
                memberName,
                BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
            If members Is Nothing OrElse members.Length = 0 Then
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.PrivateMemberMissing", owner.Name & "." & memberName & " is missing.", detail)
                Return
            End If

            ' Example trace for ApplySizeLayoutPlanCore: take overloads Private Sub
            ' ApplySizeLayoutPlanCore(plan) and Friend Sub ApplySizeLayoutPlanCore(plan, force).
            ' The first leaves the flag False and the second sets it True. The result is Error
            ' PrivateMemberLeak, even though one overload is private.
            Dim hasNonPrivate = False
            ' The loop runs over every match and never resets the flag. Once a non-private member
            ' is seen, the result stays an Error.
            For Each member In members
                ' MethodBase covers constructors as well as methods. IsPrivate is True only for
                ' Private, so Friend, Protected and Private Protected all count as non-private.
                Dim method = TryCast(member, MethodBase)
                If method IsNot Nothing Then
                    If Not method.IsPrivate Then
                        hasNonPrivate = True
                    End If
                Else
                    Dim prop = TryCast(member, PropertyInfo)
                    If prop IsNot Nothing Then
                        ' Passing True includes non-public accessors, so a property with a public
                        ' getter and a private setter is caught. A property with no accessors at
                        ' all counts as non-private rather than passing.
                        Dim accessors = prop.GetAccessors(True)
                        If accessors Is Nothing OrElse accessors.Length = 0 Then
                            hasNonPrivate = True
                        Else
                            For Each accessor In accessors
                                ' The Nothing test guards each array element before IsPrivate is
                                ' read. A single non-private accessor is enough, so a property
                                ' with a Private getter and a Friend setter still counts as a
                                ' leak.
                                If accessor IsNot Nothing AndAlso Not accessor.IsPrivate Then
                                    hasNonPrivate = True
                                End If
                            Next
                        End If
                    End If
                End If
            Next

            If hasNonPrivate Then
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.PrivateMemberLeak", owner.Name & "." & memberName & " exists but is not private.", detail)
            Else
                AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.PrivateMemberAvailable", owner.Name & "." & memberName & " is private.", detail)
            End If
        End Sub

        ''' <summary>
        ''' RequireNoMember fails on the mere existence of the name, regardless of member kind or
        ''' visibility, which suits names that must disappear entirely. The outcomes are: owner
        ''' Nothing gives Error NoMemberOwnerMissing, no match gives Info MemberAbsent, and any
        ''' match gives Error MemberStillExists.
        ''' </summary>
        Private Shared Sub RequireNoMember(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding), owner As Type, memberName As String, detail As String)
            If owner Is Nothing Then
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.NoMemberOwnerMissing", memberName & " owner type was not found.", detail)
                Return
            End If

            ' A member of any kind with this name makes the check fail: method, property, field,
            ' event or nested type, at any visibility. Inherited non-private members of that name
            ' count too.
            Dim members = owner.GetMember(
                memberName,
                BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
            ' Example: if ApplySizeLayoutPlanInternal is deleted from
            ' DRAVOLIOApplicationWindowControls, the lookup returns an empty array. The finding is
            ' then Info with the message
            ' "DRAVOLIOApplicationWindowControls.ApplySizeLayoutPlanInternal is absent."
            If members Is Nothing OrElse members.Length = 0 Then
                AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.MemberAbsent", owner.Name & "." & memberName & " is absent.", detail)
            Else
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationIntegrity, "DRAVOLIOSizeLayout.MemberStillExists", owner.Name & "." & memberName & " still exists.", detail)
            End If
        End Sub

        ''' <summary>
        ''' Findings from this helper always use the ApplicationGateway surface, even when it is
        ''' called from the command-background section. It is the positive counterpart of
        ''' RequireNoPublicMember: both do the same Instance, Static and Public lookup, with Info
        ''' and Error swapped.
        ''' </summary>
        Private Shared Sub RequirePublicMember(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding), owner As Type, memberName As String, detail As String)
            If owner Is Nothing Then
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationGateway, "DRAVOLIOSizeLayout.GatewayOwnerMissing", memberName & " owner type was not found.", detail)
                Return
            End If

            ' Shared members are included in this lookup, unlike in RequireAdvancedMember. A
            ' gateway exposed as a Shared property or method is therefore found.
            Dim publicMembers = owner.GetMember(
                memberName,
                BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public)
            ' Any public member of the name passes. A Friend or Private member of that name is
            ' reported as missing from the gateway.
            If publicMembers IsNot Nothing AndAlso publicMembers.Length > 0 Then
                AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationGateway, "DRAVOLIOSizeLayout.GatewayAvailable", owner.Name & "." & memberName & " is public.", detail)
            Else
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationGateway, "DRAVOLIOSizeLayout.GatewayMissing", owner.Name & "." & memberName & " is missing from the official public gateway.", detail)
            End If
        End Sub

        ''' <summary>
        ''' Every finding from this helper is filed under ApplicationSurfaceContract. Example: if
        ''' DRAVOLIOApplicationSurfaceLayoutBuilder gained a public property CommandBackgroundStyle,
        ''' the lookup returns it. The result is Error with code ApplicationSurfacePublicMemberLeak,
        ''' and the message ends "is public but must stay hidden."
        ''' </summary>
        Private Shared Sub RequireNoPublicMember(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding), owner As Type, memberName As String, detail As String)
            If owner Is Nothing Then
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationSurfaceContract, "DRAVOLIOSizeLayout.ApplicationSurfaceOwnerMissing", memberName & " owner type was not found.", detail)
                Return
            End If

            Dim publicMembers = owner.GetMember(
                memberName,
                BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public)
            ' Only public members count here. A Friend or Private member with this name is allowed
            ' and gives an Info finding.
            If publicMembers Is Nothing OrElse publicMembers.Length = 0 Then
                AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationSurfaceContract, "DRAVOLIOSizeLayout.ApplicationSurfacePublicMemberAbsent", owner.Name & "." & memberName & " is not public.", detail)
            Else
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.ApplicationSurfaceContract, "DRAVOLIOSizeLayout.ApplicationSurfacePublicMemberLeak", owner.Name & "." & memberName & " is public but must stay hidden.", detail)
            End If
        End Sub

        ''' <summary>
        ''' Results rank Error for a name with no instance member, Warning for a name whose members
        ''' all lack the advanced mark, and Info once any member carries it. A primitive that is
        ''' merely visible therefore gives a Warning, never an Error.
        ''' </summary>
        Private Shared Sub RequireAdvancedMember(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding), owner As Type, memberName As String, detail As String)
            ' No Shared flag is passed, so only instance members are found. A listed primitive
            ' that is Shared is reported as PrimitiveMissing. NonPublic is included, so a Friend
            ' or Private member of that name is also found and judged.
            Dim members = owner.GetMember(
                memberName,
                BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If members Is Nothing OrElse members.Length = 0 Then
                AddError(findings, DRAVOLIOSizeLayoutLockdownSurface.CompatibilityPrimitive, "DRAVOLIOSizeLayout.PrimitiveMissing", owner.Name & "." & memberName & " was not found.", detail)
                Return
            End If

            Dim hasAdvanced = False
            ' One advanced-marked member is enough. When the name has several overloads, the
            ' others may stay unmarked and the check still passes.
            For Each member In members
                ' Each member goes through the MemberInfo overload of HasAdvancedEditorBrowsable.
                ' The attribute is read from the method, property, field or event declaration that
                ' GetMember returned.
                If HasAdvancedEditorBrowsable(member) Then
                    hasAdvanced = True
                    Exit For
                End If
            Next

            If hasAdvanced Then
                AddInfo(findings, DRAVOLIOSizeLayoutLockdownSurface.CompatibilityPrimitive, "DRAVOLIOSizeLayout.PrimitiveHidden", owner.Name & "." & memberName & " is marked advanced.", detail)
            Else
                ' This message is also used when every match is Friend or Private but unmarked.
                ' Visibility is never read in this helper, and only the attribute decides between
                ' Info and Warning.
                AddWarning(findings, DRAVOLIOSizeLayoutLockdownSurface.CompatibilityPrimitive, "DRAVOLIOSizeLayout.PrimitiveVisible", owner.Name & "." & memberName & " remains visible as a normal API.", detail)
            End If
        End Sub

        ''' <summary>
        ''' A Nothing type gives False here, so the callers take their non-public branch for it.
        ''' </summary>
        Private Shared Function IsPublicSurface(type As Type) As Boolean
            ' Type.IsPublic is False for every nested type, so IsNestedPublic is needed to accept
            ' a public nested type. Only the type's own flag is read, so a public type nested
            ' inside a Friend type still counts as public surface here.
            Return type IsNot Nothing AndAlso (type.IsPublic OrElse type.IsNestedPublic)
        End Function

        ''' <summary>
        ''' Type derives from MemberInfo, so both overloads could accept a Type. Visual Basic
        ''' overload resolution picks this more specific overload whenever the argument is typed as
        ''' Type, as in RequireAdvanced. Both overloads apply the same test, so either would give
        ''' the same result.
        ''' </summary>
        Private Shared Function HasAdvancedEditorBrowsable(type As Type) As Boolean
            If type Is Nothing Then Return False
            ' Inherit is False, so only an EditorBrowsable attribute declared directly on this
            ' type counts, not one on a base type. The state must be exactly Advanced, so a type
            ' marked EditorBrowsableState.Never fails this test and is treated as visible.
            Dim attr = TryCast(Attribute.GetCustomAttribute(type, GetType(EditorBrowsableAttribute), False), EditorBrowsableAttribute)
            Return attr IsNot Nothing AndAlso attr.State = EditorBrowsableState.Advanced
        End Function

        Private Shared Function HasAdvancedEditorBrowsable(member As MemberInfo) As Boolean
            If member Is Nothing Then Return False
            ' Same rule as the type overload. Only an attribute declared on this member itself
            ' counts, so a mark that exists only on the base declaration of an override is not
            ' seen. EditorBrowsableState.Never does not count as advanced.
            Dim attr = TryCast(Attribute.GetCustomAttribute(member, GetType(EditorBrowsableAttribute), False), EditorBrowsableAttribute)
            Return attr IsNot Nothing AndAlso attr.State = EditorBrowsableState.Advanced
        End Function

        ''' <summary>
        ''' Each helper fixes the severity. The code string, such as
        ''' DRAVOLIOSizeLayout.InternalLeak, names the rule, the message describes the result, and
        ''' the detail carries the reason or the counts.
        ''' </summary>
        Private Shared Sub AddInfo(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding), surface As DRAVOLIOSizeLayoutLockdownSurface, code As String, message As String, detail As String)
            ' The three Add helpers differ only in the severity they pass to the finding
            ' constructor. Each appends at the end of the list, so the report keeps the order in
            ' which the checks ran. The report-missing Errors pass String.Empty as their detail.
            findings.Add(New DRAVOLIOSizeLayoutLockdownFinding(DRAVOLIOSizeLayoutLockdownFindingSeverity.Info, surface, code, message, detail))
        End Sub

        Private Shared Sub AddWarning(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding), surface As DRAVOLIOSizeLayoutLockdownSurface, code As String, message As String, detail As String)
            ' Only RequireAdvanced and RequireAdvancedMember produce Warning in this class. They
            ' do so for a type that is public, or a member that was found, but lacks the Advanced
            ' mark.
            findings.Add(New DRAVOLIOSizeLayoutLockdownFinding(DRAVOLIOSizeLayoutLockdownFindingSeverity.Warning, surface, code, message, detail))
        End Sub

        Private Shared Sub AddError(findings As IList(Of DRAVOLIOSizeLayoutLockdownFinding), surface As DRAVOLIOSizeLayoutLockdownSurface, code As String, message As String, detail As String)
            ' Error is the outcome for every missing owner, missing or leaked member or type, and
            ' member that still exists. It is also used for a Nothing report from either sub-audit
            ' and for a sub-report that is not ready or not closed.
            findings.Add(New DRAVOLIOSizeLayoutLockdownFinding(DRAVOLIOSizeLayoutLockdownFindingSeverity.Error, surface, code, message, detail))
        End Sub
    End Class
End Namespace
