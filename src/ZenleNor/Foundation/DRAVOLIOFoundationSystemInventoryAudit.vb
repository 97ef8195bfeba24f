' Assembles the Foundation inventory report from hard-coded data, and BuildCurrent is the only way
' in. BuildCurrent calls four private builders for the system entries, required gate paths,
' evidence names and ownership contract names. It passes their results, the two report constants,
' five True flags and a summary into the report constructor, which trims and de-duplicates the
' lists. The private constructor means the class is used only through its shared members.
Option Strict On
Option Explicit On

Namespace ZenleNor.Foundation
    ''' <summary>
    ''' Friend-only inventory of the Foundation systems that pins the minimum route for
    ''' future hardening stages.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFoundationSystemInventoryAudit
        ''' <summary>
        ''' Passed to the report as ReportName, and the report needs it to be non-blank before it
        ''' can be ready.
        ''' </summary>
        Friend Const OfficialReportName As String = "ZenleNor Foundation Systems Inventory & Drift Closure"
        ''' <summary>
        ''' Passed to the report as ReportId. The report only tests that it is non-blank and never
        ''' parses it.
        ''' </summary>
        Friend Const OfficialReportId As String = "DRAVOLIO-FOUNDATION-SYSTEMS-INVENTORY-DRIFT-CLOSURE-2026-06-21"

        ''' <summary>
        ''' Private, so no instances can be created and callers go through BuildCurrent.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call builds a new report with fresh lists. The five True arguments map, in order,
        ''' to HasNoRuntimeBehaviorChange, HasNoVisualBehaviorChange, HasNoPublicApiChange,
        ''' HasNoWrapperAdapterBridgePath and HasNoParallelFoundationPath. Whether the report is
        ''' ready therefore turns on the entries and the list counts.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIOFoundationSystemInventoryReport
            Return New DRAVOLIOFoundationSystemInventoryReport(
                OfficialReportName,
                OfficialReportId,
                CreateEntries(),
                CreateRequiredGates(),
                CreateEvidenceReports(),
                CreateOwnershipContracts(),
                True,
                True,
                True,
                True,
                True,
                "Foundation systems are inventoried and closed for the next hardening stages: lifecycle, leak, diagnostics/baseline, compatibility, public API, exception, documentation, and commercial closure work must extend these owners instead of creating parallel paths. Stage 7 drift hardening freezes active public API counts, exception counters, and active documentation authority; Stage 8 final commercial closure records the completed foundation hardening chain.")
        End Function

        ''' <summary>
        ''' Returns six entries whose system names match, case-insensitively, the six names the
        ''' report looks for through ContainsSystem. The report also requires EntryCount = 6.
        ''' Renaming any of these strings, or adding or removing an entry, makes
        ''' HasCompleteFoundationSystemCoverage False.
        ''' </summary>
        Private Shared Function CreateEntries() As IEnumerable(Of DRAVOLIOFoundationSystemInventoryEntry)
            Return New List(Of DRAVOLIOFoundationSystemInventoryEntry) From {
                Complete(
                    "Public API Final Lockdown",
                    "PublicApiCommercialBoundary",
                    "DRAVOLIO_PUBLIC_API_FINAL_LOCKDOWN_2026_06_20.md",
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_PUBLIC_API_FINAL_LOCKDOWN_2026_06_20.md",
                    "README.md",
                    "README.md",
                    "Public API / Exception / Documentation Drift Hardening now tracks the reviewed 254 public top-level types, 2783 public members, active exception counters, and active documentation authority while later stages stay Friend-only."),
                Complete(
                    "Compatibility Matrix",
                    "RuntimeEnvironmentSystem",
                    "DRAVOLIOCompatibilityMatrixEnforcementAudit",
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_COMPATIBILITY_MATRIX_ENFORCEMENT_HARDENING_2026_06_21.md",
                    "DRAVOLIOSystem/Core/RuntimeEnvironmentSystem/ARCHITECTURE.md",
                    "docs/QUALITY.md",
                    "Compatibility Matrix enforcement now ties project, NuGet, buildTransitive, CI, benchmark profiles, and unsupported boundaries to the RuntimeEnvironmentSystem-owned matrix."),
                Complete(
                    "Baseline Performance Benchmarks",
                    "PerformanceSystem",
                    "DRAVOLIOPerformanceBaselineBenchmarkBuilder",
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_BASELINE_PERFORMANCE_BENCHMARKS_2026_06_21.md",
                    "DRAVOLIOSystem/Quality/PerformanceSystem/ARCHITECTURE.md",
                    "docs/QUALITY.md",
                    "Regression comparator now compares already-built baseline/current reports with tolerance and blocker evidence without introducing a second benchmark engine."),
                Complete(
                    "Diagnostics Dashboard Foundation",
                    "DiagnosticsDashboardSystem",
                    "DRAVOLIODiagnosticsDashboardBaselineReference",
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_DIAGNOSTICS_DASHBOARD_BASELINE_AWARE_EXPANSION_2026_06_21.md",
                    "DRAVOLIOSystem/Quality/DiagnosticsDashboardSystem/ARCHITECTURE.md",
                    "README.md",
                    "Baseline-aware dashboard rows now consume already-built PerformanceSystem benchmark reports without executing benchmark work; next stage is the formal regression comparator."),
                Complete(
                    "Command / Action System Foundation",
                    "CommandActionSystem",
                    "DRAVOLIOCommandRegistry",
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_COMMAND_ACTION_SYSTEM_FOUNDATION_2026_06_21.md",
                    "DRAVOLIOSystem/Commands/CommandActionSystem/ARCHITECTURE.md",
                    "README.md",
                    "Harden lifecycle, unbind, and can-execute state flow without building CommandBar or CommandPalette UI."),
                Complete(
                    "Data Binding / ViewModel Binding Foundation",
                    "DataBindingSystem",
                    "DRAVOLIOViewModelBinder",
                    "tools/quality/Run-ZenleNorQuality.ps1",
                    "DRAVOLIO_DATA_BINDING_VIEWMODEL_FOUNDATION_2026_06_21.md",
                    "DRAVOLIOSystem/Data/DataBindingSystem/ARCHITECTURE.md",
                    "README.md",
                    "Lifecycle, loop-prevention, weak command lease, command release, and reflection-cache hardening are now protected; next stages must consume this route without public binding API.")
            }
        End Function

        ''' <summary>
        ''' Fixes the status to Complete and sets all seven flags to True. In order, these are
        ''' friend-only contracts, no public API expansion, commercial gate, SDK harness, source
        ''' contract, CI gate and no parallel path. An entry built here can then fail
        ''' ReadyForInventoryClosure only if one of its seven text arguments is blank.
        ''' </summary>
        Private Shared Function Complete(
            ByVal systemName As String,
            ByVal ownerSystem As String,
            ByVal primaryContractName As String,
            ByVal gateName As String,
            ByVal evidenceReportName As String,
            ByVal architectureDocumentName As String,
            ByVal userDocumentationName As String,
            ByVal nextHardeningFocus As String
        ) As DRAVOLIOFoundationSystemInventoryEntry
            Return New DRAVOLIOFoundationSystemInventoryEntry(
                systemName,
                ownerSystem,
                primaryContractName,
                gateName,
                evidenceReportName,
                architectureDocumentName,
                userDocumentationName,
                DRAVOLIOFoundationSystemInventoryStatus.Complete,
                True,
                True,
                True,
                True,
                True,
                True,
                True,
                nextHardeningFocus)
        End Function

        ''' <summary>
        ''' Seven distinct paths, so after normalization the report keeps all seven. That clears its
        ''' minimum of six gate names.
        ''' </summary>
        Private Shared Function CreateRequiredGates() As IEnumerable(Of String)
            Return New List(Of String) From {
                "tools/quality/Run-ZenleNorQuality.ps1",
                "eng/ci/tools/quality/Run-ZenleNorQuality.ps1",
                "eng/tests/eng/tests/Run-ZenleNorTestSuite.ps1",
                "eng/tests/eng/tests/Run-ZenleNorSdkHarness.ps1",
                "eng/ci/Pack-ZenleNor.ps1",
                "eng/ci/Test-ZenleNorPackedConsumer.ps1",
                "eng/ci/Write-ZenleNorCiProof.ps1"
            }
        End Function

        ''' <summary>
        ''' Eight values go in, but "README.md" appears three times. The report's NormalizeList
        ''' keeps only the first copy, which leaves six names. Six is exactly the report's minimum,
        ''' so dropping any other distinct name makes HasCompleteEvidenceChain False.
        ''' </summary>
        Private Shared Function CreateEvidenceReports() As IEnumerable(Of String)
            Return New List(Of String) From {
                "README.md",
                "docs/QUALITY.md",
                "DRAVOLIO_PUBLIC_API_FINAL_LOCKDOWN_2026_06_20.md",
                "README.md",
                "README.md",
                "ZenleNor.nuspec",
                "package.version",
                ".github/workflows/zenlenor-ci.yml"
            }
        End Function

        ''' <summary>
        ''' Seventeen distinct names, well above the report's minimum of six ownership contracts.
        ''' </summary>
        Private Shared Function CreateOwnershipContracts() As IEnumerable(Of String)
            Return New List(Of String) From {
                "DRAVOLIO_PUBLIC_API_FINAL_LOCKDOWN_2026_06_20.md",
                "DRAVOLIOCompatibilityMatrixBuilder",
                "DRAVOLIOCompatibilityMatrixEnforcementAudit",
                "DRAVOLIOPerformanceBaselineBenchmarkBuilder",
                "DRAVOLIOPerformanceBaselineRegressionComparator",
                "DRAVOLIOPerformanceBaselineRegressionReport",
                "DRAVOLIODiagnosticsDashboardBuilder",
                "DRAVOLIODiagnosticsDashboardBaselineReference",
                "DRAVOLIOCommandRegistry",
                "DRAVOLIOCommandRegistryLifecycleSnapshot",
                "DRAVOLIOViewModelBinder",
                "DRAVOLIOViewModelBindingLifecycleSnapshot",
                "DRAVOLIOFoundationSystemInventoryAudit",
                "DRAVOLIOFoundationDriftHardeningAudit",
                "DRAVOLIOFoundationCommercialClosureAudit",
                "DRAVOLIOFoundationCommercialClosureReport",
                "DRAVOLIOFoundationSystemInventoryReport"
            }
        End Function
    End Class
End Namespace
