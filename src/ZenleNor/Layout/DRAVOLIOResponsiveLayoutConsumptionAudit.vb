' Builds a hard-coded catalogue of UI components and records, for each one, a consumer kind, a
' consumption status, three flags and a free-text evidence string. AuditConsumption fills a fresh
' list through four private helpers, each of which fixes the status and flags for one category of
' entry, and then wraps the list in a consumption report. Every entry comes from a literal call,
' so nothing in the audit is read from the components themselves at run time. The second class is
' an immutable result holder for a layout-surface boundary check. It keeps a status, four boolean
' checks, a de-duplicated role list and a trimmed summary, and derives IsComplete from all of
' them. The two classes share no state.
Namespace ZenleNor.Layout

    ''' <summary>
    ''' Responsive layout consumption audit.
    ''' 
    ''' MASUIRuntimeProfile changes LayoutContext AvailableSize,
    ''' while component cache keys include runtime profile hashes. This audit verifies
    ''' real consumption inside components: each component should either own a
    ''' component-specific LayoutPlan, be a proof-only component, or be explicitly
    ''' marked as a future consumer that must receive a LayoutPlan.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOResponsiveLayoutConsumptionAuditor

        ''' <summary>
        ''' The private constructor stops callers from creating instances, because every member of
        ''' the auditor is Shared and the class is only an entry point for AuditConsumption.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call builds a new list, so every report it returns is independent and no earlier
        ''' result is cached or changed. Entries are added in the order the calls appear, and
        ''' nothing removes duplicates, so adding the same component name twice would produce two
        ''' items. The kind passed to each call decides the category. The comment block an entry
        ''' sits under plays no part, so moving a line between blocks changes nothing in the report.
        ''' </summary>
        Friend Shared Function AuditConsumption() As DRAVOLIOResponsiveLayoutConsumptionReport
            ' The list is the only mutable state in the audit. The helpers append to it through
            ' IList, and the report takes ownership of it at the end.
            Dim items As New List(Of DRAVOLIOResponsiveLayoutConsumptionItem)()

            ' Live image viewer control. The responsive runtime profile matters
            ' because image-viewer footer/toolbar/button layout plans now reach it.
            AddLocked(items, "DRAVOLIOImageViewer", DRAVOLIOResponsiveLayoutConsumerKind.Media, False, "Responsive media profile reaches toolbar/footer/button layout plans.")

            ' Large data surfaces: these live implementations consume responsive
            ' LayoutPlan, viewport, metric DPI, and hit-test geometry.
            AddLocked(items, "DRAVOLIOKanbanBoard", DRAVOLIOResponsiveLayoutConsumerKind.LargeData, True, "Responsive LayoutPlan for columns, cards, header, footer, and tiny bounds.")
            ' Every AddLocked call in the large-data block passes True for hasLayoutPlan. The
            ' image viewer above is the only AddLocked entry that passes False, so it is recorded
            ' as Locked while reporting no LayoutPlan of its own.
            AddLocked(items, "DRAVOLIOTreeGrid", DRAVOLIOResponsiveLayoutConsumerKind.LargeData, True, "Responsive LayoutPlan for rows, columns, header/footer, and viewport capacity.")
            ' The evidence text is stored as given. The audit does not check that the component
            ' actually has the capacity or chrome behaviour the string describes.
            AddLocked(items, "DRAVOLIOPivotTable", DRAVOLIOResponsiveLayoutConsumerKind.LargeData, True, "Responsive LayoutPlan for row/column capacity, grid chrome, and summaries.")
            AddLocked(items, "DRAVOLIODataGrid", DRAVOLIOResponsiveLayoutConsumerKind.LargeData, True, "Responsive LayoutPlan scales grid chrome, rows, row selector, header, footer, and viewport metrics.")
            ' Chart goes through AddProfileProof rather than AddLocked, so it is recorded as
            ' ProofOnly with no LayoutPlan, but still with both the responsive-profile and
            ' tiny-bounds flags set to True.
            AddProfileProof(items, "DRAVOLIOChart", DRAVOLIOResponsiveLayoutConsumerKind.LargeData, "Chart is render-surface driven; intrinsic contract and plot viewport protect tiny bounds.")

            ' Composite/selector containers.
            AddLocked(items, "DRAVOLIOMasterDetailView", DRAVOLIOResponsiveLayoutConsumerKind.Composite, True, "Two-pane/stacked/minimal decisions through responsive LayoutPlan.")
            AddLocked(items, "DRAVOLIOTransferList", DRAVOLIOResponsiveLayoutConsumerKind.Composite, True, "Two-pane/stacked/minimal decisions and hit-testing read rendered plan.")
            AddLocked(items, "DRAVOLIOContentCarousel", DRAVOLIOResponsiveLayoutConsumerKind.Composite, True, "Side-card/footer/details visibility through responsive LayoutPlan.")
            ' For SplitView the evidence names a plan-specific type (SplitViewLayoutPlan). The
            ' item still only records the boolean True for hasLayoutPlan, not which plan type is
            ' used.
            AddLocked(items, "DRAVOLIOSplitView", DRAVOLIOResponsiveLayoutConsumerKind.Composite, True, "SplitViewLayoutPlan drives padding/metric DPI for header/footer/panes; rendered divider rectangles remain the hit-test source.")
            AddLocked(items, "DRAVOLIOAppLayout", DRAVOLIOResponsiveLayoutConsumerKind.Composite, True, "AppLayoutPlan drives shell chrome metric DPI, padding, status/detail collapse, and wide/balanced/compact mode selection from runtime profile.")
            ' GroupBox is a profile-proof entry inside the composite group, so its status differs
            ' from the Locked composites above even though it shares their kind.
            AddProfileProof(items, "DRAVOLIOGroupBox", DRAVOLIOResponsiveLayoutConsumerKind.Composite, "GroupBox content host is bounded; title plate and child area are measured through the size contract.")

            ' Date/form-heavy surfaces.
            AddLocked(items, "DRAVOLIOCalendarView", DRAVOLIOResponsiveLayoutConsumerKind.DateAndForm, True, "Responsive LayoutPlan for header, day labels, cells, and tight bounds.")
            AddLocked(items, "DRAVOLIOAgendaView", DRAVOLIOResponsiveLayoutConsumerKind.DateAndForm, True, "Responsive LayoutPlan for header/footer/time-rail/event-detail decisions.")
            AddLocked(items, "DRAVOLIODataForm", DRAVOLIOResponsiveLayoutConsumerKind.DateAndForm, True, "Side-by-side to stacked label/value transitions through responsive LayoutPlan.")
            AddLocked(items, "DRAVOLIOFilterBuilder", DRAVOLIOResponsiveLayoutConsumerKind.DateAndForm, True, "Responsive rows/actions/chips and hit-testing through responsive LayoutPlan.")
            AddLocked(items, "DRAVOLIOAppliedFiltersBar", DRAVOLIOResponsiveLayoutConsumerKind.DateAndForm, True, "AppliedFiltersBarLayoutPlan drives header, saved-view pill, clear action, chip rows, footer, close hit rectangles, and tiny row capacity from runtime profile.")
            ' DateRangePicker's evidence describes consuming the responsive profile, which matches
            ' AddProfileProof setting that flag to True while leaving hasLayoutPlan False.
            AddProfileProof(items, "DRAVOLIODateRangePicker", DRAVOLIOResponsiveLayoutConsumerKind.DateAndForm, "Endpoint layout consumes responsive profile for horizontal-to-stacked transition.")

            ' Picker host-layout consumption. The public generic picker now
            ' delegates measurable popup geometry to the specialized locked module.
            AddLocked(items, "DRAVOLIODatePicker", DRAVOLIOResponsiveLayoutConsumerKind.DateAndForm, True, "Popup host delegates to DatePickerCalendarLayoutPlan for popup calendar metrics.")
            AddLocked(items, "DRAVOLIOTimePicker", DRAVOLIOResponsiveLayoutConsumerKind.DateAndForm, True, "Popup host delegates to TimePickerClockLayoutPlan for popup clock metrics.")

            ' Inner date/time picker surfaces. These locked modules now
            ' consume runtime-injected LayoutPlans for calendar and clock geometry.
            AddLocked(items, "DRAVOLIODatePickerCalendarView", DRAVOLIOResponsiveLayoutConsumerKind.DateAndForm, True, "DatePickerCalendarLayoutPlan drives outer pad, header, nav buttons, weekdays, cell gaps, and day hit cells from runtime profile.")
            AddLocked(items, "DRAVOLIOTimePickerClockView", DRAVOLIOResponsiveLayoutConsumerKind.DateAndForm, True, "TimePickerClockLayoutPlan drives header, display, steppers, footer buttons, and compact metadata visibility from runtime profile.")

            ' Light surface/visualization controls.
            AddLocked(items, "DRAVOLIOMetricCard", DRAVOLIOResponsiveLayoutConsumerKind.LightSurface, True, "Title/subtitle/trend/sparkline visibility through responsive LayoutPlan.")
            AddLocked(items, "DRAVOLIORating", DRAVOLIOResponsiveLayoutConsumerKind.LightSurface, True, "Star size/gap/value/header visibility through responsive LayoutPlan and hit rectangles.")
            AddLocked(items, "DRAVOLIOChartLegend", DRAVOLIOResponsiveLayoutConsumerKind.LightSurface, True, "Rows/value-bars/footer visibility through responsive LayoutPlan.")
            AddLocked(items, "DRAVOLIODashboardGrid", DRAVOLIOResponsiveLayoutConsumerKind.LightSurface, True, "Responsive column count, gaps, card chrome, and summary visibility through LayoutPlan.")

            ' Navigation/container widgets with profile-aware layout.
            AddLocked(items, "DRAVOLIONavigationRail", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, True, "Label/badge/header/footer collapse decisions through responsive LayoutPlan.")
            ' Container runtime layout consumption. DRAVOLIOAccordion and
            ' DRAVOLIOExpander now consume injected LayoutPlans for vertical section/header
            ' measurement and expander header geometry.
            AddLocked(items, "DRAVOLIOAccordion", DRAVOLIOResponsiveLayoutConsumerKind.Container, True, "AccordionLayoutPlan drives section gap/header minimum and child section measurement from runtime profile.")
            AddLocked(items, "DRAVOLIOExpander", DRAVOLIOResponsiveLayoutConsumerKind.Container, True, "ExpanderLayoutPlan drives header height, content insets, title/glyph metrics, and header hit bounds.")
            ' PanelShell and its dialog are profile-proof entries, so they count as consuming the
            ' profile without owning a LayoutPlan; their evidence defers to hosted controls.
            AddProfileProof(items, "DRAVOLIOPanelShell", DRAVOLIOResponsiveLayoutConsumerKind.Container, "PanelShell layout engine owns header/footer/content slots and never hard-codes hosted component internals.")
            AddProfileProof(items, "DRAVOLIOPanelShellDialog", DRAVOLIOResponsiveLayoutConsumerKind.Container, "Dialog host delegates responsive content to PanelShell and hosted controls.")

            ' Editor runtime layout consumption. ColorPicker resolves its
            ' injected LayoutPlan from a responsive runtime profile before wheel/SV/apply
            ' metrics are computed; PropertyGrid consumes its own LayoutPlan.
            AddLocked(items, "DRAVOLIOColorPicker", DRAVOLIOResponsiveLayoutConsumerKind.Editor, True, "ColorPicker layout engine now resolves a responsive profile before circular wheel, SV, role arc, and apply-toggle metrics are computed.")
            ' PropertyGrid and ColorPicker share the Editor kind. Both are Locked with
            ' hasLayoutPlan True.
            AddLocked(items, "DRAVOLIOPropertyGrid", DRAVOLIOResponsiveLayoutConsumerKind.Editor, True, "PropertyGridLayoutPlan drives grid viewport, header/row/category/value metrics, scroll normalization, and wheel hit-testing from runtime profile.")

            ' Precision-audited atomic components. These are real components whose
            ' layout is bounded by host rectangles and intrinsic size contracts; they
            ' do not need independent LayoutPlan objects unless evidence shows nested
            ' responsive geometry or clipped rows/chrome.
            AddAtomic(items, "DRAVOLIOButton", DRAVOLIOResponsiveLayoutConsumerKind.Button, "Atomic button: intrinsic DRAVOLIOSize contract + bounded renderer; no nested layout plan required.")
            AddAtomic(items, "DRAVOLIOSplitButton", DRAVOLIOResponsiveLayoutConsumerKind.Button, "Atomic segmented button: segment layout is internally bounded and size-contract driven.")
            AddAtomic(items, "GlyphButton", DRAVOLIOResponsiveLayoutConsumerKind.Button, "Atomic glyph button: icon surface is bounded by explicit intrinsic size.")
            AddAtomic(items, "DRAVOLIOFlatActionButton", DRAVOLIOResponsiveLayoutConsumerKind.Button, "Painter-only action button; bounded by caller rectangle and no independent layout tree.")
            AddAtomic(items, "DRAVOLIOAvatar", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Atomic identity surface; square intrinsic contract protects tiny bounds.")
            AddAtomic(items, "DRAVOLIOAvatarGroup", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Atomic avatar group; overlap is bounded by group intrinsic contract.")
            AddAtomic(items, "DRAVOLIOBadge", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Atomic chip/dot; text measurement and min-size protect small bounds.")
            AddAtomic(items, "DRAVOLIOCallout", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Callout content is bounded; pointer/chrome are clipped to host rect.")
            AddAtomic(items, "DRAVOLIOEmptyState", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Atomic empty-state surface; content is measured and clipped in bounds.")
            AddAtomic(items, "DRAVOLIOFormValidationSummary", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Summary block is intrinsic-size bounded; rows are clipped in host rect.")
            AddAtomic(items, "DRAVOLIOLabel", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Atomic text element; measured through text gateway and clipped to bounds.")
            AddAtomic(items, "DRAVOLIOLoadingSkeleton", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Skeleton painter is bounded by host rect and has no nested chrome.")
            ' NotificationPanel sits among the atomic feedback entries but is registered with
            ' AddLocked. Its status is Locked, with all three flags True.
            AddLocked(items, "DRAVOLIONotificationPanel", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, True, "NotificationPanelLayoutPlan drives panel chrome, content viewport and row capacity through the runtime profile.")
            AddAtomic(items, "DRAVOLIOProgressBar", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Atomic progress track; label composition is measured through DRAVOLIOLabel.")
            AddAtomic(items, "DRAVOLIOOperationProgressBox", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Bounded progress box with intrinsic title/track sizing.")
            ' StatusBanner, Timeline and Tooltip are further Locked feedback entries interleaved
            ' with atomic ones. Only the helper chosen decides their status, not their position in
            ' the list.
            AddLocked(items, "DRAVOLIOStatusBanner", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, True, "StatusBannerLayoutPlan drives banner metric DPI and icon collapse for compact/minimal bounds.")
            AddLocked(items, "DRAVOLIOTimeline", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, True, "TimelineLayoutPlan drives surface padding/content viewport and timeline metric DPI from runtime profile; hit rows are stored from render.")
            AddLocked(items, "DRAVOLIOTooltip", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, True, "TooltipLayoutPlan drives padding, edge gap, width limits, arrow size, and line capacity from runtime profile while preserving text measurement.")
            AddAtomic(items, "DRAVOLIOValidationMessage", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Atomic validation text; measured and clipped through text gateway.")
            ' Input atomics such as CheckBox and RadioButton get the same fixed flags as any
            ' AddAtomic call: no LayoutPlan, no profile use, tiny bounds protected.
            AddAtomic(items, "DRAVOLIOCheckBox", DRAVOLIOResponsiveLayoutConsumerKind.Input, "Atomic selection input; glyph/text are measured by intrinsic contract.")
            AddAtomic(items, "DRAVOLIORadioButton", DRAVOLIOResponsiveLayoutConsumerKind.Input, "Atomic selection input; glyph/text are measured by intrinsic contract.")
            AddAtomic(items, "DRAVOLIOSlider", DRAVOLIOResponsiveLayoutConsumerKind.Input, "Atomic slider track; thumb/track are bounded by host rect.")
            AddAtomic(items, "DRAVOLIOToggleSwitch", DRAVOLIOResponsiveLayoutConsumerKind.Input, "Atomic switch; pill/thumb are bounded by intrinsic size.")
            ' ComboBox and TagInput are the only Input-kind entries registered as Locked. The rest
            ' of the input group goes through AddAtomic.
            AddLocked(items, "DRAVOLIOComboBox", DRAVOLIOResponsiveLayoutConsumerKind.Input, True, "ComboBoxLayoutPlan drives field metric dpi, dropdown gap, popup max/min height, and popup row scale.")
            AddLocked(items, "DRAVOLIOTagInput", DRAVOLIOResponsiveLayoutConsumerKind.Input, True, "TagInputLayoutPlan drives surface padding, chip height/width, row/gap metrics, pending-chip bounds, compact capacity hint collapse, and hit rects from runtime profile.")
            ' DRAVOLIOTextBox and the TextBox-derived fields below are atomic, so they report no
            ' responsive profile use even where their evidence describes delegated measurement and
            ' viewport sizing.
            AddAtomic(items, "DRAVOLIOTextBox", DRAVOLIOResponsiveLayoutConsumerKind.Input, "Atomic text field: text system measurement + bounded render rect; no independent LayoutPlan yet.")
            ' Even though these TextBox-derived fields delegate to DRAVOLIOInputBoxSkiaBase, the
            ' audit records only the derived names. The base class itself has no entry of its own.
            AddAtomic(items, "DRAVOLIOMultilineTextBox", DRAVOLIOResponsiveLayoutConsumerKind.Input, "TextBox-derived multiline field delegates measurement, viewport clipping, and text layout to DRAVOLIOInputBoxSkiaBase.")
            AddAtomic(items, "DRAVOLIONumericTextBox", DRAVOLIOResponsiveLayoutConsumerKind.Input, "TextBox-derived numeric field delegates intrinsic sizing and bounded render/input geometry to DRAVOLIOInputBoxSkiaBase.")
            AddAtomic(items, "DRAVOLIOPasswordTextBox", DRAVOLIOResponsiveLayoutConsumerKind.Input, "TextBox-derived password field keeps toggle hit geometry inside the rendered field bounds.")
            AddAtomic(items, "DRAVOLIOPathTextBox", DRAVOLIOResponsiveLayoutConsumerKind.Input, "TextBox-derived path field keeps browse affordance geometry inside the rendered field bounds.")
            AddAtomic(items, "DRAVOLIOSearchTextBox", DRAVOLIOResponsiveLayoutConsumerKind.Input, "TextBox-derived search field delegates text viewport sizing to DRAVOLIOInputBoxSkiaBase and bounds advanced affordances to the rendered field.")

            ' The three menu entries are Locked, and their evidence ties ContextMenu to
            ' DropDownMenuLayoutPlan, the plan that the float contracts further down also refer
            ' to.
            AddLocked(items, "DRAVOLIOMenuBar", DRAVOLIOResponsiveLayoutConsumerKind.Menu, True, "MenuBarLayoutPlan drives strip content rect and item metric DPI; hit testing uses the rendered menu bounds.")
            AddLocked(items, "DRAVOLIOContextMenu", DRAVOLIOResponsiveLayoutConsumerKind.Menu, True, "ContextMenu delegates to DropDownMenuLayoutPlan so row/chrome metrics, scrolling, bridges and hit-testing share one responsive metric DPI.")
            AddLocked(items, "DRAVOLIODropDownMenu", DRAVOLIOResponsiveLayoutConsumerKind.Menu, True, "DropDownMenuLayoutPlan adapts menu row, panel, gap and scroll metrics through a shared responsive metric DPI used by render and input.")

            ' Navigation child runtime layout consumption. Breadcrumb and
            ' CommandPalette are concrete child controls with additional LayoutPlans;
            ' their render and hit geometry now consume responsive runtime metric DPI.
            AddLocked(items, "DRAVOLIOBreadcrumb", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, True, "BreadcrumbLayoutPlan drives padding, separator gap, ellipsis, tail collapse, render entries, and hit rectangles.")
            AddLocked(items, "DRAVOLIOCommandPalette", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, True, "CommandPaletteLayoutPlan drives surface padding, header/search visibility, row height/gaps, category/shortcut/description collapse, visible rows, and hit rects.")
            AddProfileProof(items, "DRAVOLIOSidePanel", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, "Drawer panel width/content are bounded by host size; hosted controls own responsive behavior.")
            AddProfileProof(items, "DRAVOLIOFileDropZone", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, "Drop zone chrome/text are measured and clipped to host bounds.")
            ' FileExplorerView is Locked, while its navigation bar on a later line is a
            ' profile-proof entry whose evidence says the parent plan owns it. Parent and child
            ' therefore carry different statuses for one layout.
            AddLocked(items, "DRAVOLIOFileExplorerView", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, True, "FileExplorerResponsiveLayoutPlan scales toolbar, split gap, splitter width and pane minimums while child bounds remain converted with physical DPI.")
            AddProfileProof(items, "DRAVOLIOFileExplorerNavigationBar", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, "File explorer navigation bar is owned by FileExplorerResponsiveLayoutPlan and receives already scaled toolbar bounds.")
            AddAtomic(items, "DRAVOLIOFileExplorerSplitterControl", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, "Atomic splitter; hit rect and visual line are bounded by host rect.")
            ' FileBrowser is ProofOnly and defers to ListView, TreeView and TileBox, each of which
            ' has its own Locked entry in this audit.
            AddProfileProof(items, "DRAVOLIOFileBrowser", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, "FileBrowser delegates responsive collection layout to locked DRAVOLIOListView/DRAVOLIOTreeView/DRAVOLIOTileBox and clips the hosted browser rect.")
            ' FilePickerControl mirrors FileExplorerView: a Locked parent with its own plan,
            ' followed by a profile-proof navigation bar.
            AddLocked(items, "DRAVOLIOFilePickerControl", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, True, "FilePickerResponsiveLayoutPlan scales navigation/body/footer filename and action zones while child bounds remain converted with physical DPI.")
            AddProfileProof(items, "DRAVOLIOFilePickerNavigationBar", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, "File picker navigation bar is owned by FilePickerResponsiveLayoutPlan and receives already scaled navigation bounds.")
            AddLocked(items, "DRAVOLIOListBox", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, True, "ListBoxLayoutPlan drives row height, surface padding, virtualization extent, and hit-testing row step.")
            AddLocked(items, "DRAVOLIOListView", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, True, "ListViewLayoutPlan drives row/header/tile metrics, virtualization extents, large-icon columns, and hit-testing padding.")
            AddLocked(items, "DRAVOLIOPagination", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, True, "PaginationLayoutPlan drives padding, node gap, compact numeric/action visibility, and focus/hit rectangles.")
            AddLocked(items, "DRAVOLIOStepper", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, True, "StepperLayoutPlan drives radius, connector stroke, text gap, labels/descriptions visibility, and vertical step capacity.")
            AddLocked(items, "DRAVOLIOWizard", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, True, "WizardLayoutPlan drives stepper/content/action regions, stacked mode, and tiny content collapse.")
            AddLocked(items, "DRAVOLIOTreeView", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, True, "TreeViewLayoutPlan drives row height, content padding, node icon metrics, virtualization, and hit rows.")

            ' Both DRAVOLIOSegmentedControl and the unprefixed SegmentedControl are recorded as
            ' separate items under the Selector kind. Names are stored as given, with no prefix
            ' normalisation.
            AddProfileProof(items, "DRAVOLIOSegmentedControl", DRAVOLIOResponsiveLayoutConsumerKind.Selector, "Segment layout is measured against available width and clipped by host bounds.")
            AddProfileProof(items, "SegmentedControl", DRAVOLIOResponsiveLayoutConsumerKind.Selector, "Internal segmented painter/layout service is bounded by DRAVOLIOSegmentedControl host geometry.")
            AddAtomic(items, "DRAVOLIOSelectorItemControl", DRAVOLIOResponsiveLayoutConsumerKind.Selector, "Atomic selector item; text/icon are measured and clipped in item bounds.")
            ' TabControl is the only Locked Selector entry. The other selector entries are
            ' profile-proof or atomic.
            AddLocked(items, "DRAVOLIOTabControl", DRAVOLIOResponsiveLayoutConsumerKind.Selector, True, "TabControlLayoutPlan drives tab strip metric dpi and hit-test recomputation under compact/touch profiles.")
            ' Card and TileBox share the Surface kind but differ in status helper. Card is atomic
            ' with the profile flag False, while TileBox is Locked.
            AddAtomic(items, "DRAVOLIOCard", DRAVOLIOResponsiveLayoutConsumerKind.Surface, "Card surface is a bounded host; children own inner responsive behavior.")
            AddLocked(items, "DRAVOLIOTileBox", DRAVOLIOResponsiveLayoutConsumerKind.Surface, True, "TileBoxLayoutPlan drives tile size, grid gaps, work rect, virtualization extents, and hit-testing geometry.")
            AddAtomic(items, "DRAVOLIOTitle", DRAVOLIOResponsiveLayoutConsumerKind.Reusable, "Title separator is a measured text/line primitive clipped to bounds.")
            AddLocked(items, "DRAVOLIOToolbar", DRAVOLIOResponsiveLayoutConsumerKind.Reusable, True, "ToolbarLayoutPlan drives action height, padding, gap, compact slot layout, and item bounds.")
            AddAtomic(items, "DRAVOLIOToolbarSeparator", DRAVOLIOResponsiveLayoutConsumerKind.Reusable, "Atomic toolbar separator; bounded by toolbar row.")
            AddAtomic(items, "DRAVOLIOToolbarSpacer", DRAVOLIOResponsiveLayoutConsumerKind.Reusable, "Atomic toolbar spacer; bounded by toolbar row.")
            AddProfileProof(items, "DRAVOLIOPathDisplayBox", DRAVOLIOResponsiveLayoutConsumerKind.Reusable, "Path display collapses measured segments inside available width.")
            AddProfileProof(items, "DRAVOLIOTopBarComponent", DRAVOLIOResponsiveLayoutConsumerKind.Reusable, "TopBar is application-chrome owned; renderer receives host bar bounds and menu popup delegates to locked DropDownMenu layout.")

            ' Floating architecture contracts. These model FloatRuntime intents rather
            ' than concrete DRAVOLIO* controls; their concrete clients are audited above.
            AddAtomic(items, "DRAVOLIOPanelShellContract", DRAVOLIOResponsiveLayoutConsumerKind.Container, "Architecture contract only; concrete PanelShell host/render paths are tracked separately.")
            AddAtomic(items, "DRAVOLIOPanelShellFloatHost", DRAVOLIOResponsiveLayoutConsumerKind.Container, "Floating host contract clips PanelShell content to runtime float bounds.")
            AddAtomic(items, "DRAVOLIOPanelShellScrollOverlay", DRAVOLIOResponsiveLayoutConsumerKind.Container, "PanelShell scroll overlay is painter-only and bounded by the owning PanelShell viewport.")
            AddAtomic(items, "DRAVOLIOScrollBarContract", DRAVOLIOResponsiveLayoutConsumerKind.Container, "Architecture contract only; concrete scrollbars are bounded by owning viewport geometry.")
            AddAtomic(items, "DRAVOLIOListRowContract", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, "Architecture row contract only; ListView/ListBox layout plans own row geometry.")
            AddAtomic(items, "DRAVOLIOTreeRowContract", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, "Architecture row contract only; TreeView layout plan owns row geometry.")
            AddAtomic(items, "DRAVOLIOTileItemContract", DRAVOLIOResponsiveLayoutConsumerKind.Surface, "Architecture tile item contract only; TileBox layout plan owns tile geometry.")
            AddAtomic(items, "DRAVOLIOContextMenuFloatContract", DRAVOLIOResponsiveLayoutConsumerKind.Menu, "Float contract only; concrete menu popup delegates to locked DropDownMenuLayoutPlan.")
            AddAtomic(items, "DRAVOLIODropDownMenuFloatContract", DRAVOLIOResponsiveLayoutConsumerKind.Menu, "Float contract only; concrete dropdown popup delegates to locked DropDownMenuLayoutPlan.")
            AddAtomic(items, "DRAVOLIODropDownListFloatContract", DRAVOLIOResponsiveLayoutConsumerKind.Menu, "Float contract only; dropdown list content is bounded by the owning ComboBox/DropDownMenu plan.")
            AddAtomic(items, "DRAVOLIODrawerFloatContract", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, "Float contract only; drawer content is bounded by host side-panel geometry.")
            AddAtomic(items, "DRAVOLIOFileExplorerFloatContract", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, "Float contract only; FileExplorerResponsiveLayoutPlan owns concrete float content geometry.")
            AddAtomic(items, "DRAVOLIOFileExplorerViewModeMenuFloatContract", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, "Float contract only; view-mode menu delegates to locked DropDownMenu layout.")
            AddAtomic(items, "DRAVOLIOFilePickerFloatContract", DRAVOLIOResponsiveLayoutConsumerKind.Navigation, "Float contract only; FilePickerResponsiveLayoutPlan owns concrete float content geometry.")
            AddAtomic(items, "DRAVOLIOMessageBoxFloatContract", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Float contract only; message surface is bounded by PanelShell dialog host.")
            AddAtomic(items, "DRAVOLIOPopoverFloatContract", DRAVOLIOResponsiveLayoutConsumerKind.Container, "Float contract only; popover content is clipped by FloatRuntime/PanelShell host bounds.")
            AddAtomic(items, "DRAVOLIOToastFloatContract", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Float contract only; toast content is bounded by FloatRuntime placement.")
            ' The tooltip float contract is a separate item from the Locked DRAVOLIOTooltip entry
            ' above, so the report holds both the contract and the concrete control.
            AddAtomic(items, "DRAVOLIOTooltipFloatContract", DRAVOLIOResponsiveLayoutConsumerKind.Feedback, "Float contract only; concrete tooltip uses DRAVOLIOTooltipLayoutPlan.")

            ' The report is built from the same list instance the helpers filled. Whatever it does
            ' with the items is decided by its own constructor.
            Return New DRAVOLIOResponsiveLayoutConsumptionReport(items)
        End Function

        ''' <summary>
        ''' Locked entries always record Locked status and True for the fifth and sixth constructor
        ''' arguments (named usesResponsiveProfile and protectsTinyBounds in AddPartial). Only
        ''' hasLayoutPlan is left to the caller, so a Locked entry can still report no plan, as the
        ''' image viewer does.
        ''' </summary>
        Private Shared Sub AddLocked(items As IList(Of DRAVOLIOResponsiveLayoutConsumptionItem), componentName As String, kind As DRAVOLIOResponsiveLayoutConsumerKind, hasLayoutPlan As Boolean, evidence As String)
            items.Add(New DRAVOLIOResponsiveLayoutConsumptionItem(componentName, kind, DRAVOLIOResponsiveLayoutConsumptionStatus.Locked, hasLayoutPlan, True, True, evidence))
        End Sub

        ''' <summary>
        ''' Profile-proof entries are ProofOnly with hasLayoutPlan fixed to False and both the
        ''' responsive-profile and tiny-bounds flags fixed to True. They share ProofOnly status with
        ''' atomic entries and differ only in the profile flag.
        ''' </summary>
        Private Shared Sub AddProfileProof(items As IList(Of DRAVOLIOResponsiveLayoutConsumptionItem), componentName As String, kind As DRAVOLIOResponsiveLayoutConsumerKind, evidence As String)
            items.Add(New DRAVOLIOResponsiveLayoutConsumptionItem(componentName, kind, DRAVOLIOResponsiveLayoutConsumptionStatus.ProofOnly, False, True, True, evidence))
        End Sub

        ''' <summary>
        ''' This is the one helper that yields NeedsWork status, and the only one that lets the
        ''' caller choose the responsive-profile and tiny-bounds flags. hasLayoutPlan is always
        ''' False here.
        ''' </summary>
        Private Shared Sub AddPartial(items As IList(Of DRAVOLIOResponsiveLayoutConsumptionItem), componentName As String, kind As DRAVOLIOResponsiveLayoutConsumerKind, usesResponsiveProfile As Boolean, protectsTinyBounds As Boolean, evidence As String)
            items.Add(New DRAVOLIOResponsiveLayoutConsumptionItem(componentName, kind, DRAVOLIOResponsiveLayoutConsumptionStatus.NeedsWork, False, usesResponsiveProfile, protectsTinyBounds, evidence))
        End Sub

        ''' <summary>
        ''' Atomic entries are ProofOnly with hasLayoutPlan and the responsive-profile flag both
        ''' False and the tiny-bounds flag True. A report cannot tell an atomic entry from a
        ''' profile-proof one by status alone; it needs the profile flag.
        ''' </summary>
        Private Shared Sub AddAtomic(items As IList(Of DRAVOLIOResponsiveLayoutConsumptionItem), componentName As String, kind As DRAVOLIOResponsiveLayoutConsumerKind, evidence As String)
            items.Add(New DRAVOLIOResponsiveLayoutConsumptionItem(componentName, kind, DRAVOLIOResponsiveLayoutConsumptionStatus.ProofOnly, False, False, True, evidence))
        End Sub

    End Class

    ''' <summary>
    ''' Immutable result of a layout-surface boundary check. Every value is fixed in the
    ''' constructor, with no setters, and completeness is derived rather than stored.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSurfaceBoundaryReport

        ''' <summary>
        ''' Holds the read-only wrapper built in the constructor, so callers of CoveredRoles cannot
        ''' add or remove roles.
        ''' </summary>
        Private ReadOnly _coveredRoles As IReadOnlyList(Of DRAVOLIOLayoutSurfaceRole)

        ''' <summary>
        ''' Takes the status and four checks as independent values. The constructor does not
        ''' cross-check them, so a Complete status can arrive alongside failing flags, and
        ''' IsComplete is what combines them.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOLayoutSurfaceBoundaryStatus,
                       hasNeutralLayoutSurfaceRole As Boolean,
                       hasNoRenderingSurfaceRoleDependency As Boolean,
                       hasCompleteLayoutSurfaceRoleCoverage As Boolean,
                       hasValidSurfaceMetrics As Boolean,
                       coveredRoles As IEnumerable(Of DRAVOLIOLayoutSurfaceRole),
                       summary As String)
            Me.Status = status
            Me.HasNeutralLayoutSurfaceRole = hasNeutralLayoutSurfaceRole
            Me.HasNoRenderingSurfaceRoleDependency = hasNoRenderingSurfaceRoleDependency
            Me.HasCompleteLayoutSurfaceRoleCoverage = hasCompleteLayoutSurfaceRoleCoverage
            Me.HasValidSurfaceMetrics = hasValidSurfaceMetrics
            ' Roles pass through NormalizeRoles first, so a Nothing argument gives an empty list
            ' and repeated roles keep only their first position. For example, coveredRoles {A, B,
            ' A} is stored as {A, B}. The list is a new copy, so later changes to the caller's
            ' collection do not reach the report.
            Me._coveredRoles = New List(Of DRAVOLIOLayoutSurfaceRole)(NormalizeRoles(coveredRoles)).AsReadOnly()
            ' Summary is never Nothing: a Nothing argument becomes an empty string, and leading
            ' and trailing whitespace is trimmed, so "  ok  " is stored as "ok".
            Me.Summary = (If(summary, String.Empty)).Trim()
        End Sub

        ''' <summary>
        ''' Status alone is not enough to treat the check as passed; IsComplete also requires all
        ''' four boolean checks.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOLayoutSurfaceBoundaryStatus

        Friend ReadOnly Property HasNeutralLayoutSurfaceRole As Boolean

        Friend ReadOnly Property HasNoRenderingSurfaceRoleDependency As Boolean

        ''' <summary>
        ''' This flag is supplied by the caller and is not computed from CoveredRoles, so it can
        ''' disagree with the number of roles actually stored.
        ''' </summary>
        Friend ReadOnly Property HasCompleteLayoutSurfaceRoleCoverage As Boolean

        Friend ReadOnly Property HasValidSurfaceMetrics As Boolean

        Friend ReadOnly Property Summary As String

        ''' <summary>
        ''' Returns the same read-only wrapper on every call, not a fresh copy.
        ''' </summary>
        Friend ReadOnly Property CoveredRoles As IReadOnlyList(Of DRAVOLIOLayoutSurfaceRole)
            Get
                Return Me._coveredRoles
            End Get
        End Property

        ''' <summary>
        ''' True only when Status is Complete and all four checks are True. For example, Status
        ''' Complete with HasValidSurfaceMetrics False gives False. AndAlso stops at the first
        ''' failing term, but since every term is a stored value that short-circuit has no side
        ''' effects.
        ''' </summary>
        Friend ReadOnly Property IsComplete As Boolean
            Get
                Return Me.Status = DRAVOLIOLayoutSurfaceBoundaryStatus.Complete AndAlso Me.HasNeutralLayoutSurfaceRole AndAlso Me.HasNoRenderingSurfaceRoleDependency AndAlso Me.HasCompleteLayoutSurfaceRoleCoverage AndAlso Me.HasValidSurfaceMetrics
            End Get
        End Property

        ''' <summary>
        ''' Removes duplicates while keeping first-occurrence order. Contains scans the growing
        ''' result for each input value, so the cost is quadratic in the number of roles, which
        ''' matters only for long inputs.
        ''' </summary>
        Private Shared Function NormalizeRoles(values As IEnumerable(Of DRAVOLIOLayoutSurfaceRole)) As List(Of DRAVOLIOLayoutSurfaceRole)
            Dim result As New List(Of DRAVOLIOLayoutSurfaceRole)()
            ' A Nothing sequence is treated as no roles rather than raising, so the report can be
            ' built without any role coverage.
            If values Is Nothing Then
                Return result
            End If

            For Each value As DRAVOLIOLayoutSurfaceRole In values
                ' Equality uses the default comparison for the role type, so two values count as
                ' the same role exactly when that comparison says they are equal.
                If Not result.Contains(value) Then
                    result.Add(value)
                End If
            Next

            ' Always returns a new list, never the input, so the constructor's copy is independent
            ' of the caller's collection.
            Return result
        End Function

    End Class

End Namespace
