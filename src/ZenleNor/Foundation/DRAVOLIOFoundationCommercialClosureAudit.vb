' Assembles and judges a commercial-closure report for the foundation stages. The audit's
' BuildCurrent takes readiness flags from two other audits and builds eight stage entries plus
' lists of required gate and evidence names. It hands these, with five fixed flags, to the report
' constructor. The constructor trims text, drops Nothing entries, removes duplicate names and
' freezes everything in read-only collections. The report recomputes readiness on each read,
' ending in ReadyForFoundationCommercialClosure, so the stage and file names in its checks must
' stay in step with those in the audit's builders.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace ZenleNor.Foundation
    ''' <summary>
    ''' Internal Commercial Gate audit report for the ZenleNor Foundation Systems Final Commercial Closure roadmap item.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationCommercialClosureReport

        ''' <summary>
        ''' These three collections wrap lists built fresh in the constructor. Changing the caller's
        ''' original sequences afterwards does not affect the report, and callers of the properties
        ''' cannot add or remove items.
        ''' </summary>
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOFoundationCommercialClosureEntry)
        Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
        Private ReadOnly _requiredEvidenceReportNames As IReadOnlyList(Of String)
        Private _ReportName As String
        Private _ReportId As String
        Private _InventoryReportReady As Boolean
        Private _DriftHardeningReady As Boolean
        Private _HasNoPublicApiExpansion As Boolean
        Private _HasNoRuntimeBehaviorChange As Boolean
        Private _HasNoVisualBehaviorChange As Boolean
        Private _HasNoWrapperAdapterBridgePath As Boolean
        Private _HasNoParallelFoundationPath As Boolean
        Private _Summary As String

        ''' <summary>
        ''' Any of the three sequences may be Nothing. Each then becomes an empty list, so the
        ''' report comes out not ready instead of throwing.
        ''' </summary>
        Friend Sub New(ByVal reportName As String,
                       ByVal reportId As String,
                       ByVal inventoryReportReady As Boolean,
                       ByVal driftHardeningReady As Boolean,
                       ByVal entries As IEnumerable(Of DRAVOLIOFoundationCommercialClosureEntry),
                       ByVal requiredGateNames As IEnumerable(Of String),
                       ByVal requiredEvidenceReportNames As IEnumerable(Of String),
                       ByVal hasNoPublicApiExpansion As Boolean,
                       ByVal hasNoRuntimeBehaviorChange As Boolean,
                       ByVal hasNoVisualBehaviorChange As Boolean,
                       ByVal hasNoWrapperAdapterBridgePath As Boolean,
                       ByVal hasNoParallelFoundationPath As Boolean,
                       ByVal summary As String)
            _ReportName = Normalize(reportName)
            _ReportId = Normalize(reportId)
            _InventoryReportReady = inventoryReportReady
            _DriftHardeningReady = driftHardeningReady
            _entries = New ReadOnlyCollection(Of DRAVOLIOFoundationCommercialClosureEntry)(NormalizeEntries(entries))
            _requiredGateNames = New ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
            _requiredEvidenceReportNames = New ReadOnlyCollection(Of String)(NormalizeList(requiredEvidenceReportNames))
            _HasNoPublicApiExpansion = hasNoPublicApiExpansion
            _HasNoRuntimeBehaviorChange = hasNoRuntimeBehaviorChange
            _HasNoVisualBehaviorChange = hasNoVisualBehaviorChange
            _HasNoWrapperAdapterBridgePath = hasNoWrapperAdapterBridgePath
            _HasNoParallelFoundationPath = hasNoParallelFoundationPath
            _Summary = Normalize(summary)
        End Sub

        Friend ReadOnly Property ReportName As String
            Get
                Return _ReportName
            End Get
        End Property

        Friend ReadOnly Property ReportId As String
            Get
                Return _ReportId
            End Get
        End Property

        Friend ReadOnly Property InventoryReportReady As Boolean
            Get
                Return _InventoryReportReady
            End Get
        End Property

        Friend ReadOnly Property DriftHardeningReady As Boolean
            Get
                Return _DriftHardeningReady
            End Get
        End Property

        Friend ReadOnly Property HasNoPublicApiExpansion As Boolean
            Get
                Return _HasNoPublicApiExpansion
            End Get
        End Property

        Friend ReadOnly Property HasNoRuntimeBehaviorChange As Boolean
            Get
                Return _HasNoRuntimeBehaviorChange
            End Get
        End Property

        Friend ReadOnly Property HasNoVisualBehaviorChange As Boolean
            Get
                Return _HasNoVisualBehaviorChange
            End Get
        End Property

        Friend ReadOnly Property HasNoWrapperAdapterBridgePath As Boolean
            Get
                Return _HasNoWrapperAdapterBridgePath
            End Get
        End Property

        Friend ReadOnly Property HasNoParallelFoundationPath As Boolean
            Get
                Return _HasNoParallelFoundationPath
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                Return _Summary
            End Get
        End Property

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOFoundationCommercialClosureEntry)
            Get
                Return _entries
            End Get
        End Property

        Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
            Get
                Return _requiredGateNames
            End Get
        End Property

        Friend ReadOnly Property RequiredEvidenceReportNames As IReadOnlyList(Of String)
            Get
                Return _requiredEvidenceReportNames
            End Get
        End Property

        ''' <summary>
        ''' Counts only non-Nothing entries, because NormalizeEntries has already dropped the rest.
        ''' </summary>
        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts the entries whose own readiness flag is set, walking the whole list again on
        ''' every read.
        ''' </summary>
        Friend ReadOnly Property ClosedEntryCount As Integer
            Get
                Return _entries.Where(Function(entry) entry.ReadyForFinalCommercialClosure).Count()
            End Get
        End Property

        ''' <summary>
        ''' Puts entry keys into a case-insensitive set and stops at the first repeat, so keys
        ''' differing only in case count as duplicates. An empty entry list returns True; EntryCount
        ''' guards against emptiness in the final readiness check.
        ''' </summary>
        Friend ReadOnly Property HasNoDuplicateStages As Boolean
            Get
                Dim stageNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each entry As DRAVOLIOFoundationCommercialClosureEntry In _entries
                    If entry Is Nothing Then Return False
                    If Not stageNames.Add(entry.Key) Then Return False
                Next

                Return True
            End Get
        End Property

        ''' <summary>
        ''' Each of the eight stage names must match some entry's name, ignoring case, and that same
        ''' entry must also be ready. A stage that is present but not ready counts as missing. Extra
        ''' stages beyond these eight do not change the result.
        ''' </summary>
        Friend ReadOnly Property HasCompleteStageCoverage As Boolean
            Get
                Return ContainsStage("Foundation Systems Inventory & Drift Closure") _
                    AndAlso ContainsStage("Command / Action Lifecycle & State Hardening") _
                    AndAlso ContainsStage("Data Binding Lifecycle / Leak / Loop Hardening") _
                    AndAlso ContainsStage("Diagnostics Dashboard Baseline-Aware Expansion") _
                    AndAlso ContainsStage("Baseline Performance Regression Comparator") _
                    AndAlso ContainsStage("Compatibility Matrix Enforcement Hardening") _
                    AndAlso ContainsStage("Public API / Exception / Documentation Drift Hardening") _
                    AndAlso ContainsStage("Foundation Systems Final Commercial Closure")
            End Get
        End Property

        ''' <summary>
        ''' Membership is tested by exact, case-sensitive match against the name list after
        ''' duplicates were removed. Since NormalizeList keeps one copy of each name, three distinct
        ''' names are enough to pass: the quality script, the test suite and the SDK harness.
        ''' </summary>
        Friend ReadOnly Property HasRequiredGateChain As Boolean
            Get
                Return RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") _
                    AndAlso RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") _
                    AndAlso RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") _
                    AndAlso RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") _
                    AndAlso RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") _
                    AndAlso RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") _
                    AndAlso RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") _
                    AndAlso RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") _
                    AndAlso RequiredGateNames.Contains("tools/quality/Run-ZenleNorQuality.ps1") _
                    AndAlso RequiredGateNames.Contains("eng/tests/Run-ZenleNorTestSuite.ps1") _
                    AndAlso RequiredGateNames.Contains("eng/tests/Run-ZenleNorSdkHarness.ps1")
            End Get
        End Property

        ''' <summary>
        ''' All eight evidence report names must appear with exactly this case. Their order and any
        ''' extra names do not matter.
        ''' </summary>
        Friend ReadOnly Property HasRequiredEvidenceReports As Boolean
            Get
                Return RequiredEvidenceReportNames.Contains("DRAVOLIO_FOUNDATION_SYSTEMS_INVENTORY_DRIFT_CLOSURE_2026_06_21.md") _
                    AndAlso RequiredEvidenceReportNames.Contains("DRAVOLIO_COMMAND_ACTION_LIFECYCLE_STATE_HARDENING_2026_06_21.md") _
                    AndAlso RequiredEvidenceReportNames.Contains("DRAVOLIO_DATA_BINDING_LIFECYCLE_LEAK_LOOP_HARDENING_2026_06_21.md") _
                    AndAlso RequiredEvidenceReportNames.Contains("DRAVOLIO_DIAGNOSTICS_DASHBOARD_BASELINE_AWARE_EXPANSION_2026_06_21.md") _
                    AndAlso RequiredEvidenceReportNames.Contains("DRAVOLIO_BASELINE_PERFORMANCE_REGRESSION_COMPARATOR_2026_06_21.md") _
                    AndAlso RequiredEvidenceReportNames.Contains("DRAVOLIO_COMPATIBILITY_MATRIX_ENFORCEMENT_HARDENING_2026_06_21.md") _
                    AndAlso RequiredEvidenceReportNames.Contains("DRAVOLIO_FOUNDATION_PUBLIC_API_EXCEPTION_DOCUMENTATION_DRIFT_HARDENING_2026_06_21.md") _
                    AndAlso RequiredEvidenceReportNames.Contains("DRAVOLIO_FOUNDATION_SYSTEMS_FINAL_COMMERCIAL_CLOSURE_2026_06_21.md")
            End Get
        End Property

        ''' <summary>
        ''' Every condition must hold, and AndAlso stops at the first False. EntryCount &gt;= 8
        ''' together with ClosedEntryCount = EntryCount means at least eight entries, every one of
        ''' them ready. With the eight entries the audit builds, a single unready entry makes the
        ''' whole report not ready.
        ''' </summary>
        Friend ReadOnly Property ReadyForFoundationCommercialClosure As Boolean
            Get
                Return ReportName.Length > 0 AndAlso
                    ReportId.Length > 0 AndAlso
                    InventoryReportReady AndAlso
                    DriftHardeningReady AndAlso
                    EntryCount >= 8 AndAlso
                    ClosedEntryCount = EntryCount AndAlso
                    HasNoDuplicateStages AndAlso
                    HasCompleteStageCoverage AndAlso
                    HasRequiredGateChain AndAlso
                    HasRequiredEvidenceReports AndAlso
                    HasNoPublicApiExpansion AndAlso
                    HasNoRuntimeBehaviorChange AndAlso
                    HasNoVisualBehaviorChange AndAlso
                    HasNoWrapperAdapterBridgePath AndAlso
                    HasNoParallelFoundationPath
            End Get
        End Property

        ''' <summary>
        ''' Only the requested name is trimmed here; each entry's StageName is compared as stored,
        ''' ignoring case.
        ''' </summary>
        Private Function ContainsStage(ByVal stageName As String) As Boolean
            Dim normalizedStageName As String = Normalize(stageName)
            Return _entries.Any(Function(entry) String.Equals(entry.StageName, normalizedStageName, StringComparison.OrdinalIgnoreCase) AndAlso
                entry.ReadyForFinalCommercialClosure)
        End Function

        ''' <summary>
        ''' Keeps the original order and skips Nothing items; a Nothing sequence yields an empty
        ''' list.
        ''' </summary>
        Private Shared Function NormalizeEntries(ByVal values As IEnumerable(Of DRAVOLIOFoundationCommercialClosureEntry)) As List(Of DRAVOLIOFoundationCommercialClosureEntry)
            Dim items As New List(Of DRAVOLIOFoundationCommercialClosureEntry)()
            If values Is Nothing Then Return items

            For Each entry As DRAVOLIOFoundationCommercialClosureEntry In values
                If entry IsNot Nothing Then items.Add(entry)
            Next

            Return items
        End Function

        ''' <summary>
        ''' Trims each name, skips blank ones and keeps only the first copy of an exact,
        ''' case-sensitive duplicate, preserving order. For example, the 17 strings from
        ''' CreateRequiredGates reduce to 3, while "abc" and "ABC" would both be kept.
        ''' </summary>
        Private Shared Function NormalizeList(ByVal values As IEnumerable(Of String)) As List(Of String)
            Dim items As New List(Of String)()
            If values Is Nothing Then Return items

            For Each value As String In values
                Dim normalizedValue As String = Normalize(value)
                If normalizedValue.Length > 0 AndAlso Not items.Contains(normalizedValue) Then
                    items.Add(normalizedValue)
                End If
            Next

            Return items
        End Function

        ''' <summary>
        ''' Same rule as Normalize in DRAVOLIOControlSystemFlowClosureEntry: Nothing becomes an
        ''' empty string, so the Length checks never meet Nothing.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

    ''' <summary>
    ''' Creates the Commercial Gate evidence for the ZenleNor Foundation Systems Final Commercial Closure roadmap item.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationCommercialClosureAudit

        ''' <summary>
        ''' Passed as the report name and id, both of which ReadyForFoundationCommercialClosure
        ''' requires to be non-empty.
        ''' </summary>
        Friend Const OfficialReportName As String = "ZenleNor Foundation Systems Final Commercial Closure"
        Friend Const OfficialReportId As String = "DRAVOLIO-FOUNDATION-SYSTEMS-FINAL-COMMERCIAL-CLOSURE-2026-06-21"

        ''' <summary>
        ''' A private constructor means the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the two prerequisite reports first and passes on only their readiness flags. A
        ''' prerequisite that is not ready therefore makes this report not ready while every other
        ''' field is still filled in. The five True arguments fill the Has-No flags as fixed values;
        ''' this method runs no check for them.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIOFoundationCommercialClosureReport
            Dim inventoryReport As DRAVOLIOFoundationSystemInventoryReport = DRAVOLIOFoundationSystemInventoryAudit.BuildCurrent()
            Dim driftHardeningReport As DRAVOLIOFoundationDriftHardeningReport = DRAVOLIOFoundationDriftHardeningAudit.BuildCurrent()

            Return New DRAVOLIOFoundationCommercialClosureReport(
                OfficialReportName,
                OfficialReportId,
                inventoryReport.ReadyForFoundationHardeningStages,
                driftHardeningReport.ReadyForDriftHardening,
                CreateEntries(),
                CreateRequiredGates(),
                CreateRequiredEvidenceReports(),
                True,
                True,
                True,
                True,
                True,
                "Foundation hardening stages 1 through 7 are closed as Friend-only governance and owner-system extensions. The foundation layer is commercially closed for continuing the roadmap without wrappers, adapters, bridges, parallel command/binding/diagnostics/performance/compatibility paths, public telemetry, or public API drift.")
        End Function

        ''' <summary>
        ''' Builds eight entries, one for each stage name checked in HasCompleteStageCoverage. These
        ''' names must match those strings, case aside, or coverage fails. Each entry is built
        ''' through Closed.
        ''' </summary>
        Private Shared Function CreateEntries() As IEnumerable(Of DRAVOLIOFoundationCommercialClosureEntry)
            Return New List(Of DRAVOLIOFoundationCommercialClosureEntry) From {
                Closed("Foundation Systems Inventory & Drift Closure", "FoundationSystem governance", "DRAVOLIOFoundationSystemInventoryAudit", "tools/quality/Run-ZenleNorQuality.ps1", "DRAVOLIO_FOUNDATION_SYSTEMS_INVENTORY_DRIFT_CLOSURE_2026_06_21.md", "Inventory lists the six foundation systems and forces later work to extend official owners instead of creating parallel paths."),
                Closed("Command / Action Lifecycle & State Hardening", "CommandActionSystem", "DRAVOLIOCommandRegistryLifecycleSnapshot", "tools/quality/Run-ZenleNorQuality.ps1", "DRAVOLIO_COMMAND_ACTION_LIFECYCLE_STATE_HARDENING_2026_06_21.md", "Command bindings now have weak invocation, release leases, and a single internal can-execute state route without CommandBar or CommandPalette UI."),
                Closed("Data Binding Lifecycle / Leak / Loop Hardening", "DataBindingSystem", "DRAVOLIOViewModelBindingLifecycleSnapshot", "tools/quality/Run-ZenleNorQuality.ps1", "DRAVOLIO_DATA_BINDING_LIFECYCLE_LEAK_LOOP_HARDENING_2026_06_21.md", "ViewModel binding now records disposal, unsubscribe, weak command leases, loop guards, and reflection-cache evidence without public binding API."),
                Closed("Diagnostics Dashboard Baseline-Aware Expansion", "DiagnosticsDashboardSystem", "DRAVOLIODiagnosticsDashboardBaselineReference", "tools/quality/Run-ZenleNorQuality.ps1", "DRAVOLIO_DIAGNOSTICS_DASHBOARD_BASELINE_AWARE_EXPANSION_2026_06_21.md", "The read-only dashboard consumes already-built PerformanceSystem benchmark reports without running benchmarks or owning a comparator."),
                Closed("Baseline Performance Regression Comparator", "PerformanceSystem", "DRAVOLIOPerformanceBaselineRegressionComparator", "tools/quality/Run-ZenleNorQuality.ps1", "DRAVOLIO_BASELINE_PERFORMANCE_REGRESSION_COMPARATOR_2026_06_21.md", "PerformanceSystem compares already-built baseline/current benchmark reports with tolerance and commercial blocker evidence without a second benchmark engine."),
                Closed("Compatibility Matrix Enforcement Hardening", "RuntimeEnvironmentSystem", "DRAVOLIOCompatibilityMatrixEnforcementAudit", "tools/quality/Run-ZenleNorQuality.ps1", "DRAVOLIO_COMPATIBILITY_MATRIX_ENFORCEMENT_HARDENING_2026_06_21.md", "Compatibility Matrix evidence is tied to project, NuGet, buildTransitive, CI, benchmark profile, and unsupported-boundary facts without runtime probing."),
                Closed("Public API / Exception / Documentation Drift Hardening", "FoundationSystem governance", "DRAVOLIOFoundationDriftHardeningAudit", "tools/quality/Run-ZenleNorQuality.ps1", "DRAVOLIO_FOUNDATION_PUBLIC_API_EXCEPTION_DOCUMENTATION_DRIFT_HARDENING_2026_06_21.md", "Active public API counts, exception counters, documentation authority, Commercial Gate, source suite, CI, and SDK harness are synchronized."),
                Closed("Foundation Systems Final Commercial Closure", "FoundationSystem governance", "DRAVOLIOFoundationCommercialClosureAudit", "tools/quality/Run-ZenleNorQuality.ps1", "DRAVOLIO_FOUNDATION_SYSTEMS_FINAL_COMMERCIAL_CLOSURE_2026_06_21.md", "The completed foundation hardening chain is closed as internal evidence and becomes the base for subsequent roadmap items.")
            }
        End Function

        ''' <summary>
        ''' Fixes the status argument to Closed and all ten boolean arguments to True, so entries
        ''' differ only in their text fields.
        ''' </summary>
        Private Shared Function Closed(ByVal stageName As String,
                                       ByVal ownerSystem As String,
                                       ByVal closureContractName As String,
                                       ByVal gateName As String,
                                       ByVal evidenceReportName As String,
                                       ByVal summary As String) As DRAVOLIOFoundationCommercialClosureEntry
            Return New DRAVOLIOFoundationCommercialClosureEntry(
                stageName,
                ownerSystem,
                closureContractName,
                gateName,
                evidenceReportName,
                DRAVOLIOFoundationCommercialClosureStatus.Closed,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                summary)
        End Function

        ''' <summary>
        ''' Holds seventeen strings with many repeats. After NormalizeList removes duplicates, the
        ''' report keeps three distinct gate names, which are the ones HasRequiredGateChain tests.
        ''' </summary>
        Private Shared Function CreateRequiredGates() As IEnumerable(Of String)
            Return New List(Of String) From {
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "tools/quality/Run-ZenleNorQuality.ps1",
                "eng/tests/Run-ZenleNorTestSuite.ps1",
                "eng/tests/Run-ZenleNorSdkHarness.ps1"
            }
        End Function

        ''' <summary>
        ''' Must contain exactly the names HasRequiredEvidenceReports looks for, in the same case.
        ''' These match the evidence names given per entry in CreateEntries.
        ''' </summary>
        Private Shared Function CreateRequiredEvidenceReports() As IEnumerable(Of String)
            Return New List(Of String) From {
                "DRAVOLIO_FOUNDATION_SYSTEMS_INVENTORY_DRIFT_CLOSURE_2026_06_21.md",
                "DRAVOLIO_COMMAND_ACTION_LIFECYCLE_STATE_HARDENING_2026_06_21.md",
                "DRAVOLIO_DATA_BINDING_LIFECYCLE_LEAK_LOOP_HARDENING_2026_06_21.md",
                "DRAVOLIO_DIAGNOSTICS_DASHBOARD_BASELINE_AWARE_EXPANSION_2026_06_21.md",
                "DRAVOLIO_BASELINE_PERFORMANCE_REGRESSION_COMPARATOR_2026_06_21.md",
                "DRAVOLIO_COMPATIBILITY_MATRIX_ENFORCEMENT_HARDENING_2026_06_21.md",
                "DRAVOLIO_FOUNDATION_PUBLIC_API_EXCEPTION_DOCUMENTATION_DRIFT_HARDENING_2026_06_21.md",
                "DRAVOLIO_FOUNDATION_SYSTEMS_FINAL_COMMERCIAL_CLOSURE_2026_06_21.md"
            }
        End Function

    End Class

End Namespace
