' Packages a DataGrid readiness report with fixed lists of gate names, evidence report names,
' ownership contracts and scenario state keys into a read-only closure record.
' CreateFromReadinessReport works out a status by checking, in order, the report, the render
' verification catalog and the virtualization consumer catalog, then fills in the lists and a
' summary sentence that matches that status. The computed properties check the same facts again,
' plus minimum list sizes, on every read, and IsClosed needs both a Closed status and the full
' chain to hold. Nothing is cached, so the catalog-based checks reflect the catalogs at the moment
' they are read.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports ZenleNor.Virtualization

Namespace ZenleNor.Components

    ''' <summary>
    ''' Describes the final commercial readiness status of DRAVOLIODataGrid foundation closure.
    ''' </summary>
    Friend Enum DRAVOLIODataGridCommercialRuntimeClosureStatus
        ''' <summary>
        ''' DRAVOLIODataGrid foundation closure is complete and ready for commercial use.
        ''' </summary>
        Closed

        ''' <summary>
        ''' Runtime readiness gate is failing or has not accepted the DataGrid state.
        ''' </summary>
        BlockedByRuntimeReadiness

        ''' <summary>
        ''' RenderVerification commercial scenario matrix is missing or incomplete.
        ''' </summary>
        BlockedByVerificationCoverage

        ''' <summary>
        ''' DataGrid row lifecycle does not have a shared Virtualization ownership contract.
        ''' </summary>
        BlockedByVirtualizationOwnership

        ''' <summary>
        ''' Required governance facts are absent.
        ''' </summary>
        IncompleteGovernance
    End Enum

    ''' <summary>
    ''' Contains the final topic-complete DRAVOLIODataGrid foundation and commercial runtime readiness closure.
    ''' The manifest is intentionally data-only so quality and RenderVerification gates can verify the closure
    ''' without coupling to UI-only painting details.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridCommercialRuntimeClosureManifest
        ''' <summary>
        ''' Each list is wrapped in a ReadOnlyCollection over a freshly normalized copy, so callers
        ''' cannot change it and later changes to the source sequences do not reach the manifest.
        ''' </summary>
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)
        Private ReadOnly _ownershipContracts As IReadOnlyList(Of String)
        Private ReadOnly _commercialStateKeys As IReadOnlyList(Of String)

        ''' <summary>
        ''' Stores the status as given without checking it against the other arguments; the text
        ''' values are trimmed and null becomes an empty string, while the lists drop blank entries
        ''' and exact duplicates.
        ''' </summary>
        Friend Sub New(status As DRAVOLIODataGridCommercialRuntimeClosureStatus,
                       readinessReport As DRAVOLIODataGridReadinessReport,
                       closureName As String,
                       closureId As String,
                       requiredGateNames As IEnumerable(Of String),
                       evidenceReportNames As IEnumerable(Of String),
                       ownershipContracts As IEnumerable(Of String),
                       commercialStateKeys As IEnumerable(Of String),
                       summary As String)
            Me._Status = status
            Me._ReadinessReport = readinessReport
            Me._ClosureName = NormalizeText(closureName)
            Me._ClosureId = NormalizeText(closureId)
            Me._requiredGateNames = New ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
            Me._evidenceReportNames = New ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))
            Me._ownershipContracts = New ReadOnlyCollection(Of String)(NormalizeList(ownershipContracts))
            Me._commercialStateKeys = New ReadOnlyCollection(Of String)(NormalizeList(commercialStateKeys))
            Me._Summary = NormalizeText(summary)
        End Sub

        ''' <summary>
        ''' These auto-properties are only assigned in the constructor; ReadinessReport may be
        ''' Nothing.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIODataGridCommercialRuntimeClosureStatus
        Friend ReadOnly Property ReadinessReport As DRAVOLIODataGridReadinessReport
        Friend ReadOnly Property ClosureName As String
        Friend ReadOnly Property ClosureId As String
        Friend ReadOnly Property Summary As String

        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
            Get
                Return _requiredGateNames
            End Get
        End Property

        Friend ReadOnly Property EvidenceReportNames As IReadOnlyList(Of String)
            Get
                Return _evidenceReportNames
            End Get
        End Property

        Friend ReadOnly Property OwnershipContracts As IReadOnlyList(Of String)
            Get
                Return _ownershipContracts
            End Get
        End Property

        Friend ReadOnly Property CommercialStateKeys As IReadOnlyList(Of String)
            Get
                Return _commercialStateKeys
            End Get
        End Property

        ''' <summary>
        ''' Needs a report with no error findings and at least one column; the report's constructor
        ''' clamps counts to zero or more, so the two row checks hold for any report built through
        ''' it.
        ''' </summary>
        Friend ReadOnly Property HasRuntimeReadiness As Boolean
            Get
                Return ReadinessReport IsNot Nothing AndAlso
                       ReadinessReport.ReadyForCommercialFoundation AndAlso
                       ReadinessReport.ColumnCount > 0 AndAlso
                       ReadinessReport.RowCount >= 0 AndAlso
                       ReadinessReport.VisibleRowCount >= 0
            End Get
        End Property

        ''' <summary>
        ''' Combines the catalog's own coverage check with a minimum of 12 states, both in the
        ''' catalog and in this manifest's state keys; the built-in key list has 14 entries, so a
        ''' manifest from CreateFromReadinessReport meets the key count.
        ''' </summary>
        Friend ReadOnly Property HasRenderVerificationCommercialCoverage As Boolean
            Get
                Return DRAVOLIODataGridRenderVerificationCatalogContribution.HasCommercialLockdownCoverage() AndAlso
                       DRAVOLIODataGridRenderVerificationCatalogContribution.CommercialLockdownStateCount >= 12 AndAlso
                       CommercialStateKeys.Count >= 12
            End Get
        End Property

        ''' <summary>
        ''' Queries the consumer catalog again on each read, so the result can differ from the one
        ''' used when the status was computed.
        ''' </summary>
        Friend ReadOnly Property HasSharedVirtualizationOwnership As Boolean
            Get
                Return ResolveSharedVirtualizationOwnership()
            End Get
        End Property

        ''' <summary>
        ''' Minimum sizes are 5 gate names, 20 evidence names and 18 ownership contracts; the
        ''' built-in lists have 7, 23 and 23 entries after normalization, so a manifest from
        ''' CreateFromReadinessReport only fails here through the readiness, coverage or ownership
        ''' checks.
        ''' </summary>
        Friend ReadOnly Property HasCompleteCommercialRuntimeChain As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(ClosureName) AndAlso
                       Not String.IsNullOrWhiteSpace(ClosureId) AndAlso
                       RequiredGateNames.Count >= 5 AndAlso
                       EvidenceReportNames.Count >= 20 AndAlso
                       OwnershipContracts.Count >= 18 AndAlso
                       HasRuntimeReadiness AndAlso
                       HasRenderVerificationCommercialCoverage AndAlso
                       HasSharedVirtualizationOwnership
            End Get
        End Property

        ''' <summary>
        ''' The status alone is not enough, because it is fixed at creation while the chain is
        ''' checked again here, and a manifest built directly can carry a Closed status with short
        ''' lists.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return Status = DRAVOLIODataGridCommercialRuntimeClosureStatus.Closed AndAlso
                       HasCompleteCommercialRuntimeChain
            End Get
        End Property

        ''' <summary>
        ''' This is always the exact negation of IsClosed.
        ''' </summary>
        Friend ReadOnly Property HasClosureBlocker As Boolean
            Get
                Return Status <> DRAVOLIODataGridCommercialRuntimeClosureStatus.Closed OrElse
                       Not HasCompleteCommercialRuntimeChain
            End Get
        End Property

        ''' <summary>
        ''' The report is stored as given, including Nothing, and its status is derived once here.
        ''' </summary>
        Friend Shared Function CreateFromReadinessReport(readinessReport As DRAVOLIODataGridReadinessReport,
                                                         closureName As String) As DRAVOLIODataGridCommercialRuntimeClosureManifest
            Dim status = ResolveStatus(readinessReport)
            ' A blank or null name falls back to the default closure title; any other name is
            ' trimmed.
            Dim effectiveName = If(String.IsNullOrWhiteSpace(closureName),
                                   "DRAVOLIODataGrid Commercial Runtime Readiness Final Closure",
                                   closureName.Trim())
            ' Every manifest made here shares this one fixed identifier, whatever report or name
            ' is passed.
            Dim effectiveClosureId = "DRAVOLIO-DATAGRID-COMMERCIAL-RUNTIME-CLOSURE-2026-06-19"
            Return New DRAVOLIODataGridCommercialRuntimeClosureManifest(
                status,
                readinessReport,
                effectiveName,
                effectiveClosureId,
                CreateRequiredGateNames(),
                CreateEvidenceReportNames(),
                CreateOwnershipContracts(),
                CreateCommercialStateKeys(),
                ResolveSummary(status))
        End Function

        ''' <summary>
        ''' The first failing check decides the status, so a report with error findings gives
        ''' BlockedByRuntimeReadiness even when coverage and ownership are also missing; this check
        ''' does not look at column count or the manifest's own lists.
        ''' </summary>
        Private Shared Function ResolveStatus(readinessReport As DRAVOLIODataGridReadinessReport) As DRAVOLIODataGridCommercialRuntimeClosureStatus
            If readinessReport Is Nothing Then Return DRAVOLIODataGridCommercialRuntimeClosureStatus.IncompleteGovernance
            If Not readinessReport.ReadyForCommercialFoundation Then Return DRAVOLIODataGridCommercialRuntimeClosureStatus.BlockedByRuntimeReadiness
            ' Uses the same threshold of 12 as HasRenderVerificationCommercialCoverage, but checks
            ' only the catalog and not the manifest's state keys.
            If Not DRAVOLIODataGridRenderVerificationCatalogContribution.HasCommercialLockdownCoverage() OrElse
               DRAVOLIODataGridRenderVerificationCatalogContribution.CommercialLockdownStateCount < 12 Then
                Return DRAVOLIODataGridCommercialRuntimeClosureStatus.BlockedByVerificationCoverage
            End If

            If Not ResolveSharedVirtualizationOwnership() Then
                Return DRAVOLIODataGridCommercialRuntimeClosureStatus.BlockedByVirtualizationOwnership
            End If

            Return DRAVOLIODataGridCommercialRuntimeClosureStatus.Closed
        End Function

        ''' <summary>
        ''' At least one binding must meet every condition. The Id comparison is case-sensitive and
        ''' the type check is exact, so a subclass of DRAVOLIODataGrid does not match. A null or
        ''' empty catalog gives False.
        ''' </summary>
        Private Shared Function ResolveSharedVirtualizationOwnership() As Boolean
            ' Reads the catalog's current state on every call; neither the status nor
            ' HasSharedVirtualizationOwnership caches the result.
            Dim bindings = DRAVOLIOVirtualizationConsumerCatalog.GetCurrentConsumers()
            If bindings Is Nothing OrElse bindings.Count = 0 Then Return False
            Return bindings.Any(Function(binding) binding IsNot Nothing AndAlso
                                                  String.Equals(binding.Id, "DRAVOLIODataGrid", StringComparison.Ordinal) AndAlso
                                                  binding.ConsumerType Is GetType(DRAVOLIODataGrid) AndAlso
                                                  binding.Kind = DRAVOLIOVirtualizationConsumerKind.TabularDataGrid AndAlso
                                                  binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer AndAlso
                                                  binding.ConsumesSharedController AndAlso
                                                  binding.ScrollRemainsConsumerOwned AndAlso
                                                  binding.LayoutRemainsConsumerOwned AndAlso
                                                  binding.SelectionRemainsConsumerOwned AndAlso
                                                  binding.RequiresAutoInvalidationCoordinator AndAlso
                                                  binding.RequiresConsumerBoundaryAudit)
        End Function

        ''' <summary>
        ''' Maps each status to a fixed sentence, and IncompleteGovernance falls through to the
        ''' general sentence under Case Else.
        ''' </summary>
        Private Shared Function ResolveSummary(status As DRAVOLIODataGridCommercialRuntimeClosureStatus) As String
            Select Case status
                Case DRAVOLIODataGridCommercialRuntimeClosureStatus.Closed
                    Return "DRAVOLIODataGrid commercial runtime readiness is closed: runtime readiness, real RenderVerification coverage, shared Virtualization ownership, and DataView/DataGrid responsibility boundaries are governed."
                Case DRAVOLIODataGridCommercialRuntimeClosureStatus.BlockedByRuntimeReadiness
                    Return "DRAVOLIODataGrid closure is blocked because the DataGrid readiness report is not ready for commercial foundation."
                Case DRAVOLIODataGridCommercialRuntimeClosureStatus.BlockedByVerificationCoverage
                    Return "DRAVOLIODataGrid closure is blocked because the commercial RenderVerification scenario matrix is incomplete."
                Case DRAVOLIODataGridCommercialRuntimeClosureStatus.BlockedByVirtualizationOwnership
                    Return "DRAVOLIODataGrid closure is blocked because shared Virtualization ownership is not registered as an active DataGrid consumer."
                Case Else
                    Return "DRAVOLIODataGrid closure is incomplete because one or more governance facts are missing."
            End Select
        End Function

        ''' <summary>
        ''' Built again on each call; the constructor copies and normalizes it once more, so the
        ''' wrapper made here is not the one the manifest keeps.
        ''' </summary>
        Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String)({
                "tools/quality/Run-ZenleNorQuality.ps1 :: RenderVerificationCommercialLockdown",
                "tools/quality/Run-ZenleNorQuality.ps1 :: SummarySnapshotLockdown",
                "tools/quality/Run-ZenleNorQuality.ps1 :: DataViewProjectionBatchingLockdown",
                "tools/quality/Run-ZenleNorQuality.ps1 :: ColumnVirtualizationLockdown",
                "tools/quality/Run-ZenleNorQuality.ps1 :: SurfaceFamilyLockdown",
                "tools/quality/Run-ZenleNorQuality.ps1 :: AdvancedFoundation",
                "tools/quality/Run-ZenleNorQuality.ps1 :: CommercialRuntimeReadinessFinalClosure"
            }))
        End Function

        ''' <summary>
        ''' These 23 names must stay distinct and non-blank to count toward the minimum of 20, since
        ''' normalization drops duplicates and blank entries.
        ''' </summary>
        Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String)({
                "DRAVOLIO_DATAGRID_DATAVIEW_PHASE3_FOUNDATION.md",
                "DRAVOLIO_DATAGRID_PREMIUM_FOUNDATION_PASS1.md",
                "DRAVOLIO_DATAGRID_COLUMN_MODEL_TYPED_SORT_PASS2.md",
                "DRAVOLIO_DATAGRID_INTERACTION_UPGRADE_PASS3.md",
                "DRAVOLIO_DATAGRID_INLINE_EDITING_PASS4.md",
                "DRAVOLIO_DATAGRID_HORIZONTAL_VIEWPORT_PASS5.md",
                "DRAVOLIO_DATAGRID_EDITING_VALIDATION_PASS6.md",
                "DRAVOLIO_DATAGRID_FILTER_SEARCH_PASS7.md",
                "DRAVOLIO_DATAGRID_COLUMN_UX_PASS8.md",
                "DRAVOLIO_DATAGRID_CELL_ROW_VISUAL_STATES_PASS9.md",
                "DRAVOLIO_DATAGRID_PERFORMANCE_VIRTUALIZATION_PASS10.md",
                "DRAVOLIO_DATAGRID_RENDER_VERIFICATION_COMMERCIAL_LOCKDOWN_PASS11.md",
                "DRAVOLIO_DATAGRID_COLUMN_MENU_FILTER_SURFACE_PASS12.md",
                "DRAVOLIO_DATAGRID_PINNED_COLUMNS_PASS13.md",
                "DRAVOLIO_DATAGRID_SUMMARY_FOOTER_PASS14.md",
                "DRAVOLIO_DATAGRID_PREMIUM_PRODUCT_PROOF_PASS15.md",
                "DRAVOLIO_DATAGRID_CLIPBOARD_EXPORT_PROFILES_PASS16.md",
                "DRAVOLIO_DATAGRID_SUMMARY_SNAPSHOT_LOCKDOWN_PASS17.md",
                "DRAVOLIO_DATAVIEW_PROJECTION_BATCHING_LOCKDOWN_PASS18.md",
                "DRAVOLIO_DATAGRID_COLUMN_VIRTUALIZATION_LOCKDOWN_PASS19.md",
                "DRAVOLIO_DATAGRID_SURFACE_FAMILY_LOCKDOWN_2026_06_18.md",
                "DRAVOLIO_DATAGRID_ADVANCED_FOUNDATION_2026_06_21.md",
                "DRAVOLIO_DATAGRID_COMMERCIAL_RUNTIME_READINESS_FINAL_CLOSURE_2026_06_19.md"
            }))
        End Function

        ''' <summary>
        ''' These 23 names must stay distinct and non-blank to count toward the minimum of 18 in
        ''' HasCompleteCommercialRuntimeChain.
        ''' </summary>
        Private Shared Function CreateOwnershipContracts() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String)({
                "DRAVOLIODataGrid", "DRAVOLIODataView", "DRAVOLIODataGridColumn", "DRAVOLIODataGridRow",
                "DRAVOLIODataGridReadinessGate", "DRAVOLIODataGridReadinessReport",
                "DRAVOLIODataGridVirtualizationCoordinator", "DRAVOLIOVirtualizationConsumerCatalog",
                "DRAVOLIOVirtualizedItemsController", "DRAVOLIODataGridColumnLayoutEngine", "DRAVOLIODataGridColumnViewportCache", "DRAVOLIODataGridColumnRealizationPlan", "DRAVOLIODataGridHorizontalViewport", "DRAVOLIODataGridPinnedColumnPolicy",
                "DRAVOLIODataGridRenderer", "DRAVOLIODataGridCellEditSession", "DRAVOLIODataGridSummarySnapshot", "DRAVOLIODataGridSummaryCache", "DRAVOLIODataViewProjectionIndex",
                "DRAVOLIODataViewGroupingBuilder", "DRAVOLIODataViewGroupingSnapshot",
                "DRAVOLIODataGridRenderVerificationCatalogContribution",
                "DRAVOLIODataGridCommercialRuntimeClosureManifest"
            }))
        End Function

        ''' <summary>
        ''' These 14 keys must stay distinct for the manifest to meet the 12-key minimum in
        ''' HasRenderVerificationCommercialCoverage.
        ''' </summary>
        Private Shared Function CreateCommercialStateKeys() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String)({
                "default-selection", "filtered", "sorted", "column-ux", "visual-states",
                "large-virtualized", "inline-edit-validation", "wide-columns", "pinned-columns", "summary-footer", "premium-product-proof",
                "empty-no-matches", "commercial-matrix", "advanced-grouping-column-chooser-export"
            }))
        End Function

        ''' <summary>
        ''' Example: Nothing gives an empty string, and "  Grid  " gives "Grid".
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Keeps the first occurrence of each trimmed value in its original order; a null sequence
        ''' gives an empty list and not an error.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)()
            If values Is Nothing Then Return result

            For Each value In values
                Dim normalized = NormalizeText(value)
                ' Contains uses the default string comparison, so "Grid" and "grid" are both kept,
                ' while "Grid" and " Grid " collapse into one entry after trimming.
                If normalized.Length > 0 AndAlso Not result.Contains(normalized) Then
                    result.Add(normalized)
                End If
            Next

            Return result
        End Function
    End Class

End Namespace
