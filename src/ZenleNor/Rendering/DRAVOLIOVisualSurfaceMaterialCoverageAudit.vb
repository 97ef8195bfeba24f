' Judges whether component surfaces are painted through central material gateways, without
' painting anything itself. It combines DRAVOLIOPublicSurfaceMaterialGatewayManifest, counts from
' DRAVOLIOSurfaceTreatmentConsumerCatalog and three fixed name lists.
' BuildCurrentSurfaceMaterialCoverage turns these sources into five flags, and DetermineStatus
' maps the first failing flag to a status. The report constructor stores the flags with cleaned
' copies of the lists, then recomputes IsClosed from the flags plus minimum list sizes. IsClosed
' can therefore disagree with a Closed status, and the out-of-scope bucket list is checked only by
' that gate.
Imports System.Collections.ObjectModel

Namespace ZenleNor.Rendering

    '==================================================================================================
    ' Surface material coverage audit.
    '
    ' This audit is intentionally above painter internals. It records that ZenleNor exposes
    ' limited public gateways for components and that those gateways route materials back into the
    ' central painter system. It also keeps the breadth explicit without pretending every icon,
    ' chart primitive, hover, selection, focus, or interaction overlay is a material.
    '==================================================================================================
    Friend NotInheritable Class DRAVOLIOVisualSurfaceMaterialCoverageReport
        ''' <summary>
        ''' Each field wraps a List built by NormalizeList in the constructor. Only the wrapper
        ''' references it, so the report's lists cannot change after construction.
        ''' </summary>
        Private ReadOnly _centralRoutes As IReadOnlyList(Of String)
        Private ReadOnly _componentSurfaceOwners As IReadOnlyList(Of String)
        Private ReadOnly _outOfMaterialScopeBuckets As IReadOnlyList(Of String)

        Friend Sub New(ByVal name As String,
                       ByVal status As DRAVOLIOVisualSurfaceMaterialCoverageStatus,
                       ByVal hasComponentGateway As Boolean,
                       ByVal hasNoLowLevelComponentRouteLeaks As Boolean,
                       ByVal hasCentralRouteCoverage As Boolean,
                       ByVal hasComponentSurfaceCoverage As Boolean,
                       ByVal interactiveChromeStaysOutOfMaterialScope As Boolean,
                       ByVal centralRoutes As IEnumerable(Of String),
                       ByVal componentSurfaceOwners As IEnumerable(Of String),
                       ByVal outOfMaterialScopeBuckets As IEnumerable(Of String))
            ' A null, empty or all-space name becomes the default title; otherwise the trimmed
            ' name is kept.
            Me.Name = Normalize(name, "ZenleNor Surface Material Coverage")
            Me.Status = status
            Me.HasComponentGateway = hasComponentGateway
            Me.HasNoLowLevelComponentRouteLeaks = hasNoLowLevelComponentRouteLeaks
            Me.HasCentralRouteCoverage = hasCentralRouteCoverage
            Me.HasComponentSurfaceCoverage = hasComponentSurfaceCoverage
            Me.InteractiveChromeStaysOutOfMaterialScope = interactiveChromeStaysOutOfMaterialScope

            ' Each list is trimmed, stripped of blank entries and de-duplicated case-sensitively
            ' before counting. The stored counts can therefore be lower than the number of
            ' literals supplied, and a null sequence simply yields zero.
            _centralRoutes = New ReadOnlyCollection(Of String)(NormalizeList(centralRoutes))
            _componentSurfaceOwners = New ReadOnlyCollection(Of String)(NormalizeList(componentSurfaceOwners))
            _outOfMaterialScopeBuckets = New ReadOnlyCollection(Of String)(NormalizeList(outOfMaterialScopeBuckets))
            CentralRouteCount = _centralRoutes.Count
            ComponentSurfaceOwnerCount = _componentSurfaceOwners.Count
            OutOfMaterialScopeBucketCount = _outOfMaterialScopeBuckets.Count
            ' IsClosed needs the Closed status, all five flags, and cleaned sizes of at least 10
            ' routes, 70 owners and 6 buckets. The current lists hold 26, 85 and 10 distinct
            ' entries. Removing 16 owner names, for example, leaves 69 and makes IsClosed False;
            ' the builder's owner flag would also fail, since it uses the same 70 limit.
            IsClosed = status = DRAVOLIOVisualSurfaceMaterialCoverageStatus.Closed AndAlso
                hasComponentGateway AndAlso
                hasNoLowLevelComponentRouteLeaks AndAlso
                hasCentralRouteCoverage AndAlso
                hasComponentSurfaceCoverage AndAlso
                interactiveChromeStaysOutOfMaterialScope AndAlso
                CentralRouteCount >= 10 AndAlso
                ComponentSurfaceOwnerCount >= 70 AndAlso
                OutOfMaterialScopeBucketCount >= 6
        End Sub

        ''' <summary>
        ''' Assigned only in the constructor; the Boolean properties hold the flags exactly as
        ''' passed, and the counts come from the cleaned lists.
        ''' </summary>
        Friend ReadOnly Property Name() As String
        Friend ReadOnly Property Status() As DRAVOLIOVisualSurfaceMaterialCoverageStatus
        Friend ReadOnly Property HasComponentGateway() As Boolean
        Friend ReadOnly Property HasNoLowLevelComponentRouteLeaks() As Boolean
        Friend ReadOnly Property HasCentralRouteCoverage() As Boolean
        Friend ReadOnly Property HasComponentSurfaceCoverage() As Boolean
        Friend ReadOnly Property InteractiveChromeStaysOutOfMaterialScope() As Boolean
        Friend ReadOnly Property CentralRouteCount() As Integer
        Friend ReadOnly Property ComponentSurfaceOwnerCount() As Integer
        Friend ReadOnly Property OutOfMaterialScopeBucketCount() As Integer
        Friend ReadOnly Property IsClosed() As Boolean
        Friend ReadOnly Property CentralRoutes() As IReadOnlyList(Of String)
            Get
                Return _centralRoutes
            End Get
        End Property
        Friend ReadOnly Property ComponentSurfaceOwners() As IReadOnlyList(Of String)
            Get
                Return _componentSurfaceOwners
            End Get
        End Property
        Friend ReadOnly Property OutOfMaterialScopeBuckets() As IReadOnlyList(Of String)
            Get
                Return _outOfMaterialScopeBuckets
            End Get
        End Property

        ''' <summary>
        ''' Preserves the order of first occurrences and drops entries that trim to nothing. Repeats
        ''' are found with List.Contains under the default comparer, so "Tile" and "tile" would both
        ''' be kept.
        ''' </summary>
        Private Shared Function NormalizeList(ByVal values As IEnumerable(Of String)) As List(Of String)
            Dim normalized As New List(Of String)()
            If values Is Nothing Then Return normalized

            For Each value As String In values
                Dim item As String = Normalize(value, String.Empty)
                If item.Length > 0 AndAlso Not normalized.Contains(item) Then normalized.Add(item)
            Next

            Return normalized
        End Function

        ''' <summary>
        ''' Null counts as empty. If the trimmed text is empty, the trimmed fallback is returned, or
        ''' empty when the fallback is null. That empty result is what NormalizeList uses to discard
        ''' blank names.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String, ByVal fallback As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length = 0 Then Return If(fallback, String.Empty).Trim()
            Return text
        End Function
    End Class

    ''' <summary>
    ''' Cannot be instantiated. Every call to the builder re-reads the manifest and the catalog and
    ''' rebuilds all three lists.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVisualSurfaceMaterialCoverageAudit
        Private Sub New()
        End Sub

        Friend Shared Function BuildCurrentSurfaceMaterialCoverage() As DRAVOLIOVisualSurfaceMaterialCoverageReport
            ' The Nothing check turns a missing manifest into a False gateway flag; AndAlso stops
            ' there, so the following members are never read on a null reference.
            Dim gatewayManifest As DRAVOLIOPublicSurfaceMaterialGatewayManifest = DRAVOLIOPublicSurfaceMaterialGatewayManifest.CreateCurrent()
            ' The gateway flag needs the manifest's own limited-gateway flag and its ready count
            ' equal to its entry count. One entry that is not ready makes it False, and the status
            ' becomes BlockedByMissingComponentGateway.
            Dim hasComponentGateway As Boolean = gatewayManifest IsNot Nothing AndAlso
                gatewayManifest.HasLimitedPublicSurfaceMaterialGateways AndAlso
                gatewayManifest.ReadyGatewayCount = gatewayManifest.EntryCount
            ' The two catalog counts must match exactly, and interactive controls must be out of
            ' scope. That same catalog flag also sets interactiveChromeStaysOutOfMaterialScope,
            ' and DetermineStatus tests route leaks first. So when the gateway check passes, a
            ' False catalog flag is reported as BlockedByLowLevelComponentRouteLeak.
            Dim hasNoLowLevelComponentRouteLeaks As Boolean = DRAVOLIOSurfaceTreatmentConsumerCatalog.CurrentOwnershipConsumerCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumerCount AndAlso
                DRAVOLIOSurfaceTreatmentConsumerCatalog.InteractiveControlsAreOutOfScope
            ' The raw literal count of CentralRoutes (26 now) and the catalog's runtime consumer
            ' count must each reach 10. IsClosed in the report re-checks only the route list, and
            ' only after removing blanks and repeats.
            Dim hasCentralRouteCoverage As Boolean = CentralRoutes().Count >= 10 AndAlso
                DRAVOLIOSurfaceTreatmentConsumerCatalog.RuntimeSurfaceVisualConsumerCount >= 10
            ' Uses the raw count against the 70-owner minimum, while the report re-checks the
            ' cleaned count against the same limit. The list currently has 85 distinct names.
            Dim hasComponentSurfaceCoverage As Boolean = ComponentSurfaceOwners().Count >= 70
            Dim interactiveChromeStaysOutOfMaterialScope As Boolean = DRAVOLIOSurfaceTreatmentConsumerCatalog.InteractiveControlsAreOutOfScope
            Dim status As DRAVOLIOVisualSurfaceMaterialCoverageStatus = DetermineStatus(
                hasComponentGateway,
                hasNoLowLevelComponentRouteLeaks,
                hasCentralRouteCoverage,
                hasComponentSurfaceCoverage,
                interactiveChromeStaysOutOfMaterialScope)

            ' The lists are rebuilt from the literals again here. The out-of-scope buckets appear
            ' only in this call and feed none of the flags above.
            Return New DRAVOLIOVisualSurfaceMaterialCoverageReport(
                "ZenleNor Surface Material Coverage",
                status,
                hasComponentGateway,
                hasNoLowLevelComponentRouteLeaks,
                hasCentralRouteCoverage,
                hasComponentSurfaceCoverage,
                interactiveChromeStaysOutOfMaterialScope,
                CentralRoutes(),
                ComponentSurfaceOwners(),
                OutOfMaterialScopeBuckets())
        End Function

        ''' <summary>
        ''' Returns the status for the first False flag in parameter order, so only one problem is
        ''' reported at a time. For example, gateway and leak checks True with both coverage flags
        ''' False gives BlockedByIncompleteCentralRouteCoverage. Closed needs all five flags True.
        ''' </summary>
        Private Shared Function DetermineStatus(ByVal hasComponentGateway As Boolean,
                                                ByVal hasNoLowLevelComponentRouteLeaks As Boolean,
                                                ByVal hasCentralRouteCoverage As Boolean,
                                                ByVal hasComponentSurfaceCoverage As Boolean,
                                                ByVal interactiveChromeStaysOutOfMaterialScope As Boolean) As DRAVOLIOVisualSurfaceMaterialCoverageStatus
            If Not hasComponentGateway Then Return DRAVOLIOVisualSurfaceMaterialCoverageStatus.BlockedByMissingComponentGateway
            If Not hasNoLowLevelComponentRouteLeaks Then Return DRAVOLIOVisualSurfaceMaterialCoverageStatus.BlockedByLowLevelComponentRouteLeak
            If Not hasCentralRouteCoverage Then Return DRAVOLIOVisualSurfaceMaterialCoverageStatus.BlockedByIncompleteCentralRouteCoverage
            If Not hasComponentSurfaceCoverage Then Return DRAVOLIOVisualSurfaceMaterialCoverageStatus.BlockedByIncompleteComponentSurfaceCoverage
            If Not interactiveChromeStaysOutOfMaterialScope Then Return DRAVOLIOVisualSurfaceMaterialCoverageStatus.BlockedByInteractiveScopeLeak
            Return DRAVOLIOVisualSurfaceMaterialCoverageStatus.Closed
        End Function

        ''' <summary>
        ''' Entries are Type.Member labels; the audit uses only how many there are and never checks
        ''' that the named methods exist. Adding or removing an entry changes both the builder flag
        ''' and the report's cleaned count.
        ''' </summary>
        Private Shared Function CentralRoutes() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawCardRootSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawCardViewportSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawControlBodySurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawActionChromeMaterialBody",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawInputFieldMaterialBody",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawSelectorChromeMaterialBody",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawBackgroundSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawMediaStageSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawToolbarSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawTopBarSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawPanelShellSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawPopupSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawGroupBoxSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawFloatingTooltipSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawFloatingToastSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawProgressSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedCardSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedCardRootSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedCardViewportSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedToolbarSurface",
                "DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedMediaStageSurface",
                "DRAVOLIOVisualPrimitivesPainter.DrawCardSurface",
                "DRAVOLIOVisualPrimitivesPainter.DrawAcrylicSurface",
                "DRAVOLIOSurfaceFramePainter.TryDrawSwitchableViewportCardSurface",
                "DRAVOLIOSurfaceFramePainter.TryDrawSwitchableFloatingPopupSurface",
                "DRAVOLIOSurfaceFramePainter.TryDrawSwitchableFloatingToastSurface"
            })
        End Function

        ''' <summary>
        ''' Component names counted toward the 70-name minimum; none is resolved to a type. A name
        ''' repeated here would be counted twice by the builder flag but only once by the report.
        ''' </summary>
        Private Shared Function ComponentSurfaceOwners() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "DRAVOLIOBackground",
                "DRAVOLIOCard",
                "DRAVOLIOPanelShell",
                "DRAVOLIOPanelShellDialog",
                "DRAVOLIOGroupBox",
                "DRAVOLIOExpander",
                "DRAVOLIOAccordion",
                "DRAVOLIOAppLayout",
                "DRAVOLIOSplitView",
                "DRAVOLIOSidePanel",
                "DRAVOLIODrawer",
                "DRAVOLIOTopBar",
                "DRAVOLIOToolbar",
                "DRAVOLIOMenuBar",
                "DRAVOLIOMenuButton",
                "DropDownMenu",
                "DRAVOLIOContextMenu",
                "DRAVOLIOCommandPalette",
                "DRAVOLIONavigationRail",
                "DRAVOLIOBreadcrumb",
                "DRAVOLIOPagination",
                "DRAVOLIOContentCarousel",
                "DRAVOLIOFileExplorer",
                "DRAVOLIOFilePicker",
                "DRAVOLIOFileDropZone",
                "DRAVOLIOListBox",
                "DRAVOLIOListView",
                "DRAVOLIOTreeRenderer",
                "DRAVOLIODropDownListFloatContent",
                "DRAVOLIOComboBox",
                "DRAVOLIODropDownList",
                "DRAVOLIOTextBox",
                "DRAVOLIODatePicker",
                "DRAVOLIOTimePicker",
                "DRAVOLIODateRangePicker",
                "DRAVOLIOCalendarView",
                "DRAVOLIOColorPicker",
                "DRAVOLIOTagInput",
                "DRAVOLIODataForm",
                "DRAVOLIOPropertyGrid",
                "DRAVOLIODataGrid",
                "DRAVOLIODataView",
                "DRAVOLIOTreeGrid",
                "DRAVOLIOPivotTable",
                "DRAVOLIOAgendaView",
                "DRAVOLIODashboardGrid",
                "DRAVOLIOMetricCard",
                "DRAVOLIOFilterBuilder",
                "DRAVOLIOAppliedFiltersBar",
                "DRAVOLIOKanbanBoard",
                "DRAVOLIOMasterDetailView",
                "DRAVOLIOChartLegend",
                "DRAVOLIOChart",
                "DRAVOLIOEmptyState",
                "DRAVOLIOFormValidationSummary",
                "DRAVOLIONotificationPanel",
                "DRAVOLIOToast",
                "DRAVOLIOTooltip",
                "DRAVOLIOCallout",
                "DRAVOLIOStatusBanner",
                "DRAVOLIOLoadingSkeleton",
                "DRAVOLIOProgressBar",
                "DRAVOLIOOperationProgressBox",
                "DRAVOLIOImageViewer",
                "DRAVOLIOWizard",
                "DRAVOLIOStepper",
                "DRAVOLIOTransferList",
                "DRAVOLIORating",
                "DRAVOLIOAvatarGroup",
                "DRAVOLIOBadge",
                "DRAVOLIOValidationMessage",
                "DRAVOLIOMessageBox",
                "DRAVOLIOTile",
                "DRAVOLIOTileBox",
                "DRAVOLIOSelector",
                "DRAVOLIOSegmentedControl",
                "DRAVOLIOTabStrip",
                "DRAVOLIOCheckBox",
                "DRAVOLIORadioButton",
                "DRAVOLIOToggleSwitch",
                "DRAVOLIOSlider",
                "DRAVOLIOButton",
                "DRAVOLIOGlyphButton",
                "DRAVOLIOFlatActionButton",
                "DRAVOLIOSplitButton"
            })
        End Function

        ''' <summary>
        ''' Free-text labels for work kept outside the material system. They are never parsed, only
        ''' counted against the report's minimum of six, so the wording can change as long as six or
        ''' more distinct labels remain.
        ''' </summary>
        Private Shared Function OutOfMaterialScopeBuckets() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "glyph/icon drawing",
                "charts and plot primitives",
                "progress value fills",
                "button/input/selector hover pressed selected overlays",
                "row hover/pressed/selected overlays",
                "focus/interaction rings",
                "text selection/caret/editor chrome",
                "scrollbar rails/thumb interaction",
                "image/bitmap content and media pixels",
                "placeholder skeleton strips inside a material surface"
            })
        End Function
    End Class

End Namespace
