Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace ZenleNor.Certification

    ''' <summary>
    ''' The certification areas of ZenleNor, one entry per system key. CreateDeclaredCurrent gives
    ''' every area as declared evidence; CreateCurrent replaces that status with the Quality
    ''' Orchestrator gate results of the same system key.
    ''' </summary>
    Friend NotInheritable Class ZenleNorCertificationManifest

        ' Columns: system key, display name, closure contract, closure gate, evidence report, summary.
        Private Shared ReadOnly DeclaredAreas As String()() = {
            New String() {"quality-orchestrator", "Quality Orchestrator", "DRAVOLIOQualityOrchestrator", "Quality Orchestrator Registration", "DRAVOLIOQualityReport", "Quality gates aggregate through one orchestrator."},
            New String() {"quality-asset-presence", "Quality assets", "DRAVOLIOQualityAssetPresenceGate", "Quality Asset Presence Gate", "DRAVOLIOQualityReport", "Required project and quality assets are present."},
            New String() {"architecture-validation", "Architecture validation", "DRAVOLIOArchitectureValidator", "Architecture Registry Validation", "DRAVOLIOArchitectureValidationResult", "The registered architecture catalog validates cleanly."},
            New String() {"final-architecture-closure", "Final architecture closure", "ZenleNorFinalArchitectureClosureManifest", "Architecture Registry Validation", "DRAVOLIOArchitectureValidationResult", "Architecture validation backs the final architecture closure."},
            New String() {"application-ownership-closure", "Application ownership", "DRAVOLIOApplicationOwnershipClosureAudit", "Application Ownership Closure Gate", "DRAVOLIOApplicationOwnershipClosureReport", "Application surfaces stay owned by ZenleNor."},
            New String() {"size-layout-element-closure", "Size/Layout elements", "DRAVOLIOSizeLayoutElementClosureAudit", "Size/Layout Element Closure Gate", "DRAVOLIOSizeLayoutElementClosureReport", "Registry, intrinsic, layout, and responsive facts match."},
            New String() {"render-hit-bounds-closure", "Render / hit bounds", "DRAVOLIORenderHitBoundsClosureAudit", "Render / Hit Bounds Closure Gate", "DRAVOLIORenderHitBoundsClosureReport", "Render and hit bounds agree for core controls."},
            New String() {"localization-runtime-ownership", "Localization runtime", "DRAVOLIOLocalizationRuntimeOwnershipAudit", "Localization / RTL Runtime Ownership Gate", "DRAVOLIOLocalizationRuntimeOwnershipReport", "Text lookup, RTL facts, and public host boundary are checked."},
            New String() {"output-application-route", "Output product", "DRAVOLIOOutputApplicationRouteAudit", "Output Product Route Gate", "DRAVOLIOOutputApplicationRouteReport", "The public Output route and its capability truth are checked."},
            New String() {"component-coverage-map", "Component coverage", "DRAVOLIOQualityComponentCoverageMap", "Component Registry Coverage Map", "DRAVOLIOQualityComponentCoverageMap", "All descriptors have coverage classification."},
            New String() {"render-verification-coverage", "Render coverage graph", "DRAVOLIORenderVerificationCoverageAudit", "Render Verification Coverage Graph", "DRAVOLIORenderVerificationCoverageReport", "Targets, scenarios, and capture scenes are aligned."},
            New String() {"render-verification-element-coverage-closure", "Render element coverage", "DRAVOLIORenderVerificationElementCoverageClosureAudit", "Render Verification Element Coverage Closure Gate", "DRAVOLIORenderVerificationElementCoverageClosureReport", "Every descriptor has a dashboard evidence row."},
            New String() {"dead-path-closure", "Dead paths", "DRAVOLIODeadPathClosureAudit", "Dead Path / Parallel Path Closure Gate", "DRAVOLIODeadPathClosureReport", "Unowned source and parallel paths are blocked."},
            New String() {"size-layout-runtime-verification", "Size/Layout runtime", "DRAVOLIOSizeLayoutRuntimeVerificationAudit", "Size/Layout Runtime Verification Gate", "DRAVOLIOSizeLayoutRuntimeVerificationReport", "Runtime size/layout facts are probed."},
            New String() {"performance-diagnostics-orchestration", "Performance diagnostics", "DRAVOLIOPerformanceDiagnosticsOrchestrationAudit", "Performance/Diagnostics Orchestration Gate", "DRAVOLIOPerformanceDiagnosticsOrchestrationReport", "Snapshots and dashboard truth are checked."},
            New String() {"render-verification-readiness", "Render readiness", "DRAVOLIORenderVerificationGate", "Render Verification Readiness Gate", "DRAVOLIOQualityReport", "Target/scenario readiness is checked before capture."},
            New String() {"surface-material-proof", "Surface material proof", "DRAVOLIORenderVerificationSurfaceMaterialProofAudit", "Surface Material Render Proof Gate", "DRAVOLIORenderVerificationSurfaceMaterialProofReport", "Surface material proof maps to official visual scenarios."},
            New String() {"certification-orchestration-closure", "Certification closure", "DRAVOLIOCertificationOrchestrationClosureAudit", "Certification Orchestration Closure Gate", "DRAVOLIOCertificationOrchestrationClosureReport", "Every Quality Orchestrator gate maps to a declared certification area."},
            New String() {"performance", "Performance", "DRAVOLIOPerformanceReleaseCertificationManifest", "Performance Release Certification", "DRAVOLIOPerformanceGovernanceClosureManifest", "Fast UI discipline is protected."},
            New String() {"render-verification", "Visual proof", "DRAVOLIORenderVerificationGovernanceClosureManifest", "Render Verification Readiness Gate", "DRAVOLIORenderVerificationGovernanceClosureManifest", "Screens have visual proof."},
            New String() {"virtualization", "Large data", "DRAVOLIOVirtualizationGovernanceClosureManifest", "Virtualization Governance Closure", "DRAVOLIOVirtualizationGovernanceClosureManifest", "Huge data uses one shared engine."},
            New String() {"datagrid", "DataGrid", "DRAVOLIODataGridCommercialRuntimeClosureManifest", "DataGrid Readiness Gate", "DRAVOLIODataGridCommercialRuntimeClosureManifest", "Commercial grid ownership is closed."},
            New String() {"floatruntime", "Floating UI", "DRAVOLIOFloatRuntimeGovernanceClosureManifest", "FloatRuntime Governance Closure", "DRAVOLIOFloatRuntimeGovernanceClosureManifest", "Dialogs and popups use one runtime."},
            New String() {"sdk-release-readiness", "SDK API", "ZenleNorSdkReleaseReadinessManifest", "SDK Release Readiness", "ZenleNorSdkReleaseReadinessManifest", "SDK contract surface is frozen."},
            New String() {"commercial-gate", "Commercial gate", "eng/ci", "Commercial Gate", "ZenleNorFinalArchitectureClosureManifest", "Release gates protect the chain."},
            New String() {"sdk-harness", "SDK tests", "eng/tests", "SDK Harness", "ZenleNorSdkReleaseReadinessManifest", "Runtime harness baseline is stable."},
            New String() {"showcase-pagehost-coverage", "Showcase coverage gate", "ZenleNorShowcase eng/tests", "Showcase PageHost Coverage", "Showcase coverage report", "Visible pages are checked against public gateways."},
            New String() {"showcase-business-controls", "Chart + PropertyGrid", "ZenleNorShowcase PageHost", "Showcase PageHost Coverage", "Showcase coverage report", "Charts and inspectors are visible."},
            New String() {"showcase-search-datagrid", "Search + DataGrid", "DRAVOLIOSearchTextBox + DRAVOLIODataGrid public route", "Showcase PageHost Coverage", "Showcase coverage report", "SearchBox strength is tied to data."},
            New String() {"showcase-surface-materials", "Surface Material Live Lab", "VisualSurface public surface gateway route", "Surface Material Render Proof Gate", "DRAVOLIORenderVerificationSurfaceMaterialProofReport", "Surface material gateways are visible."},
            New String() {"showcase-services", "Services lab", "DRAVOLIOApplicationWindow.Services", "Showcase PageHost Coverage", "Showcase coverage report", "Official ZenleNor services are demonstrated."},
            New String() {"showcase-certification-refresh", "Certification refresh", "CertificationSystem + Showcase coverage reports", "Showcase PageHost Coverage", "Showcase coverage report", "The center mirrors current Showcase strength."},
            New String() {"showcase-diagnostics-dashboard", "Diagnostics Dashboard", "DiagnosticsDashboardSystem host route", "Showcase PageHost Coverage", "DRAVOLIODiagnosticsDashboardSnapshot", "Read-only diagnostics are visible."},
            New String() {"showcase-layout-architecture", "Application Architecture", "ApplicationSystem PageHost + DRAVOLIOApplicationLayoutPageBuilder", "Showcase PageHost Coverage", "Showcase coverage report", "Application architecture is visible."},
            New String() {"showcase-workflow-foundations", "Workflow Foundations", "ZenleNorShowcase public action/input/validation routes", "Showcase PageHost Coverage", "Showcase coverage report", "Workflow boundaries are visible."},
            New String() {"showcase-reportprint-foundation", "Report / Print Foundation", "ReportPrintSystem Friend foundation + Showcase capability decision", "Showcase PageHost Coverage", "Showcase coverage report", "Report / Print boundary is visible."},
            New String() {"showcase-pluginmodule-foundation", "Plugin / Module Foundation", "PluginModuleSystem Friend foundation + Showcase capability decision", "Showcase PageHost Coverage", "Showcase coverage report", "Plugin / Module boundary is visible."},
            New String() {"showcase-localization-rtl-host", "Localization / RTL", "LocalizationSystem host route", "Showcase PageHost Coverage", "Showcase coverage report", "Localization / RTL host page is visible."}
        }

        ''' <summary>
        ''' Built once in the constructor and never replaced; every status property below recomputes
        ''' from it on each read.
        ''' </summary>
        Private ReadOnly _entries As IReadOnlyList(Of ZenleNorCertificationEntry)

        Private Sub New(entries As IEnumerable(Of ZenleNorCertificationEntry))
            ' Copying into a new List makes the lazy Select from CreateDeclaredCurrent run exactly
            ' once, here, and cuts the link to the caller's sequence. The constructor is private,
            ' so only the two factory functions create manifests.
            _entries = New ReadOnlyCollection(Of ZenleNorCertificationEntry)(New List(Of ZenleNorCertificationEntry)(entries))
        End Sub

        Friend ReadOnly Property Entries As IReadOnlyList(Of ZenleNorCertificationEntry)
            Get
                Return _entries
            End Get
        End Property

        ''' <summary>
        ''' The SDK harness baseline is the one the release readiness manifest freezes.
        ''' </summary>
        Friend ReadOnly Property ExpectedSdkHarnessCount As Integer
            Get
                ' Builds a fresh release readiness manifest on each read instead of holding the
                ' number here.
                Return ZenleNorSdkReleaseReadinessManifest.CreateCurrent().ExpectedSdkHarnessCount
            End Get
        End Property

        Friend ReadOnly Property CertifiedEntryCount As Integer
            Get
                ' Null entries are skipped rather than counted.
                Return _entries.Where(Function(entry) entry IsNot Nothing AndAlso entry.IsCertified).Count()
            End Get
        End Property

        Friend ReadOnly Property HasCertificationBlocker As Boolean
            Get
                ' A null entry counts as a blocker, so a missing entry can never let the manifest
                ' pass.
                Return _entries.Any(Function(entry) entry Is Nothing OrElse entry.HasBlocker)
            End Get
        End Property

        ''' <summary>
        ''' At least one entry, every entry with a complete evidence pointer, and no system key twice.
        ''' </summary>
        Friend ReadOnly Property HasCompleteCommercialEvidenceSurface As Boolean
            Get
                ' An empty manifest, a null entry or any entry without a full evidence pointer
                ' fails here. This also rules out nulls before the next line reads SystemKey.
                If _entries.Count = 0 OrElse _entries.Any(Function(entry) entry Is Nothing OrElse Not entry.HasCompleteEvidencePointer) Then Return False
                ' Keys are compared ignoring case. Example: the 38 declared areas are all
                ' distinct, so 38 = 38 gives True. If two keys differed only in case, 37 distinct
                ' keys against 38 entries would give False.
                Return _entries.Select(Function(entry) entry.SystemKey).Distinct(StringComparer.OrdinalIgnoreCase).Count() = _entries.Count
            End Get
        End Property

        ''' <summary>
        ''' A blocker wins, then an incomplete evidence surface; any entry short of Certified (declared
        ''' only or monitored) leaves the whole manifest under monitoring.
        ''' </summary>
        Friend ReadOnly Property Status As ZenleNorCertificationStatus
            Get
                ' The order of the checks sets the precedence: Blocked first, then
                ' IncompleteGovernance, then the monitoring test.
                If HasCertificationBlocker Then Return ZenleNorCertificationStatus.Blocked
                If Not HasCompleteCommercialEvidenceSurface Then Return ZenleNorCertificationStatus.IncompleteGovernance
                ' Reaching this line means no entry is null, because the evidence check has
                ' already rejected nulls. Example: 38 entries with 36 certified gives 36 < 38 and
                ' so CertifiedWithMonitoring.
                If CertifiedEntryCount < _entries.Count OrElse
                   _entries.Any(Function(entry) entry.Status = ZenleNorCertificationStatus.CertifiedWithMonitoring) Then
                    Return ZenleNorCertificationStatus.CertifiedWithMonitoring
                End If
                ' Reached only when every entry is certified and none carries the monitoring
                ' status.
                Return ZenleNorCertificationStatus.Certified
            End Get
        End Property

        Friend Shared Function CreateDeclaredCurrent() As ZenleNorCertificationManifest
            ' Column i of each row feeds argument i, in the order the column comment lists, and
            ' the entries keep the array's row order.
            Return New ZenleNorCertificationManifest(
                DeclaredAreas.Select(Function(area) ZenleNorCertificationEntry.EvidenceDeclared(area(0), area(1), area(2), area(3), area(4), area(5))))
        End Function

        ''' <summary>
        ''' Runs the Quality Orchestrator. An area with gate results takes the worst gate status
        ''' (Blocked over CertifiedWithMonitoring over Certified); an area without one stays declared.
        ''' </summary>
        Friend Shared Function CreateCurrent() As ZenleNorCertificationManifest
            ' Runs the full orchestrator once per call, so each call pays for a complete quality
            ' run.
            Dim report As DRAVOLIOQualityReport = DRAVOLIOQualityOrchestrator.Run()
            Dim entries As New List(Of ZenleNorCertificationEntry)()
            ' Starts from the declared list, so every declared area appears exactly once and in
            ' the same order in the result, whether or not any gate reports on it.
            For Each declared As ZenleNorCertificationEntry In CreateDeclaredCurrent().Entries
                Dim gateResults As IReadOnlyList(Of DRAVOLIOQualityGateResult) = report.FindByCertificationSystemKey(declared.SystemKey)
                ' No gate reports this key, so the declared entry is kept as it was.
                If gateResults.Count = 0 Then
                    entries.Add(declared)
                    Continue For
                End If
                ' Folds the gate statuses, starting from Certified: Blocked always wins, and
                ' otherwise only the first non-Certified status replaces Certified. Example:
                ' Certified, CertifiedWithMonitoring, Blocked ends as Blocked;
                ' CertifiedWithMonitoring followed by Certified stays CertifiedWithMonitoring.
                Dim status As ZenleNorCertificationStatus = ZenleNorCertificationStatus.Certified
                For Each gateResult As DRAVOLIOQualityGateResult In gateResults
                    If gateResult.CertificationStatus = ZenleNorCertificationStatus.Blocked Then
                        status = ZenleNorCertificationStatus.Blocked
                    ElseIf status = ZenleNorCertificationStatus.Certified Then
                        status = gateResult.CertificationStatus
                    End If
                Next
                ' Every declared field except the status is carried over unchanged.
                entries.Add(New ZenleNorCertificationEntry(declared.SystemKey, declared.DisplayName, status, declared.ClosureContractName,
                                                           declared.ClosureGateName, declared.EvidenceReportName, declared.Summary))
            Next
            Return New ZenleNorCertificationManifest(entries)
        End Function

    End Class

End Namespace
