' Runs a self-check of the performance and diagnostics wiring and returns the outcome as an
' immutable report. VerifyCurrent calls five probe groups in a fixed order. Each group appends to
' one shared findings list and increments a probe counter passed ByRef. The budget group counts
' one probe per budget, six in all, so a full run counts ten probes. The probes feed synthetic
' snapshots and a synthetic decision into the dashboard builder and the certification manifest,
' and they record Error findings wherever the output differs from the expected facts. The report
' then counts findings by severity and turns them into summary text and detail lists.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports ZenleNor.DiagnosticsDashboard
Imports ZenleNor.Virtualization

Namespace ZenleNor.Performance
    Friend NotInheritable Class DRAVOLIOPerformanceDiagnosticsOrchestrationReport
        ''' <summary>
        ''' Null entries are filtered out at construction, so every element is non-null and
        ''' CountBySeverity and the detail builders can read Severity and ToString without checks.
        ''' </summary>
        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIOPerformanceDiagnosticsFinding)

        Friend Sub New(probeCount As Integer, findings As IEnumerable(Of DRAVOLIOPerformanceDiagnosticsFinding))
            ' A negative probe count is clamped to zero, which keeps IsVerified false for it.
            _ProbeCount = Math.Max(0, probeCount)
            Dim items As New List(Of DRAVOLIOPerformanceDiagnosticsFinding)()
            If findings IsNot Nothing Then
                For Each item As DRAVOLIOPerformanceDiagnosticsFinding In findings
                    If item IsNot Nothing Then
                        items.Add(item)
                    End If
                Next
            End If
            ' The report wraps its own new list, so later changes to the caller's sequence do not
            ' show through.
            _findings = New ReadOnlyCollection(Of DRAVOLIOPerformanceDiagnosticsFinding)(items)
        End Sub

        Friend ReadOnly Property ProbeCount As Integer

        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIOPerformanceDiagnosticsFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property FindingCount As Integer
            Get
                Return _findings.Count
            End Get
        End Property

        ''' <summary>
        ''' Each severity count rescans all findings, so Summary may scan the list several times.
        ''' </summary>
        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOPerformanceDiagnosticsFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOPerformanceDiagnosticsFindingSeverity.Warning)
            End Get
        End Property

        Friend ReadOnly Property InfoCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOPerformanceDiagnosticsFindingSeverity.Info)
            End Get
        End Property

        Friend ReadOnly Property IsVerified As Boolean
            Get
                ' A report with zero probes is never verified, even without errors. Warnings do
                ' not block verification.
                Return ProbeCount > 0 AndAlso ErrorCount = 0
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                ' Chooses one of three texts. For example, ProbeCount 10 with ErrorCount 0 and
                ' WarningCount 2 gives the warnings sentence. ProbeCount 0 with no errors is not
                ' verified and reports "0 blocking ... error(s) were found across 0 probe(s)."
                If IsVerified Then
                    If WarningCount > 0 Then
                        Return ProbeCount.ToString(CultureInfo.InvariantCulture) & " Performance/Diagnostics orchestration probe(s) passed with " & WarningCount.ToString(CultureInfo.InvariantCulture) & " monitored warning(s)."
                    End If
                    Return ProbeCount.ToString(CultureInfo.InvariantCulture) & " Performance/Diagnostics orchestration probe(s) passed across budgets, snapshots, dashboard availability, consumer refresh counters, virtualization bridge, and release-certification chain."
                End If
                Return ErrorCount.ToString(CultureInfo.InvariantCulture) & " blocking Performance/Diagnostics orchestration error(s) were found across " & ProbeCount.ToString(CultureInfo.InvariantCulture) & " probe(s)."
            End Get
        End Property

        Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
            Dim items As New List(Of String)()
            ' A negative maxItems becomes zero and yields an empty list. Otherwise findings are
            ' taken in stored order until the limit is reached.
            Dim limit As Integer = Math.Max(0, maxItems)
            For Each finding As DRAVOLIOPerformanceDiagnosticsFinding In _findings
                If items.Count >= limit Then
                    Exit For
                End If
                items.Add(finding.ToString())
            Next
            Return New ReadOnlyCollection(Of String)(items)
        End Function

        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Dim items As New List(Of String)()
            items.Add("Probe count: " & ProbeCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Errors: " & ErrorCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Warnings: " & WarningCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Info findings: " & InfoCount.ToString(CultureInfo.InvariantCulture))
            items.Add("Runtime proof: PerformanceSystem budgets, immutable snapshots, diagnostics dashboard availability truth, consumer layout/render refresh counters, virtualization snapshot bridge, and release-certification chain were evaluated without UI allocation or telemetry exposure.")
            ' Only non-Info findings are added, and only while the list holds fewer than 16
            ' entries. The five fixed lines above count toward that cap, so at most 11 findings
            ' are listed.
            For Each finding As DRAVOLIOPerformanceDiagnosticsFinding In _findings
                If finding.Severity <> DRAVOLIOPerformanceDiagnosticsFindingSeverity.Info AndAlso items.Count < 16 Then
                    items.Add(finding.ToString())
                End If
            Next
            Return New ReadOnlyCollection(Of String)(items)
        End Function

        Private Function CountBySeverity(severity As DRAVOLIOPerformanceDiagnosticsFindingSeverity) As Integer
            Dim count As Integer = 0
            For Each finding As DRAVOLIOPerformanceDiagnosticsFinding In _findings
                If finding.Severity = severity Then
                    count += 1
                End If
            Next
            Return count
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOPerformanceDiagnosticsOrchestrationAudit
        ''' <summary>
        ''' The class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function VerifyCurrent() As DRAVOLIOPerformanceDiagnosticsOrchestrationReport
            Dim findings As New List(Of DRAVOLIOPerformanceDiagnosticsFinding)()
            Dim probeCount As Integer = 0
            ' Every probe method increments probeCount before any check, so a probe that records
            ' errors or returns early still counts.
            VerifyBudgetContracts(findings, probeCount)
            VerifySnapshotSanity(findings, probeCount)
            VerifyDashboardAvailabilityTruth(findings, probeCount)
            VerifyDashboardOwnerProvidedFacts(findings, probeCount)
            VerifyReleaseCertificationChain(findings, probeCount)
            ' The probes here add only Error findings, so this Info entry appears exactly when no
            ' error occurred. It leaves the report non-empty without affecting IsVerified.
            If findings.Count = 0 Then
                AddInfo(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.SnapshotSanity, "DRAVOLIOPerformanceDiagnostics.NoFindings", "All Performance/Diagnostics orchestration probes completed without warning or error findings.")
            End If
            Return New DRAVOLIOPerformanceDiagnosticsOrchestrationReport(probeCount, findings)
        End Function

        Private Shared Sub VerifyBudgetContracts(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), ByRef probeCount As Integer)
            ' One probe per PerformanceSystem budget. Each budget is checked against the kind it
            ' is expected to report.
            VerifyBudget(findings, probeCount, DRAVOLIOPerformanceSystem.FrameBudget, DRAVOLIOPerformanceBudgetKind.Frame)
            VerifyBudget(findings, probeCount, DRAVOLIOPerformanceSystem.MotionClockBudget, DRAVOLIOPerformanceBudgetKind.MotionClock)
            VerifyBudget(findings, probeCount, DRAVOLIOPerformanceSystem.RenderStageBudget, DRAVOLIOPerformanceBudgetKind.RenderStage)
            VerifyBudget(findings, probeCount, DRAVOLIOPerformanceSystem.SchedulerBudget, DRAVOLIOPerformanceBudgetKind.Scheduler)
            VerifyBudget(findings, probeCount, DRAVOLIOPerformanceSystem.AsyncLoadBudget, DRAVOLIOPerformanceBudgetKind.AsyncLoad)
            VerifyBudget(findings, probeCount, DRAVOLIOPerformanceSystem.ConsumerPressureBudget, DRAVOLIOPerformanceBudgetKind.ConsumerPressure)
        End Sub

        Private Shared Sub VerifyBudget(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding),
                                        ByRef probeCount As Integer,
                                        budget As DRAVOLIOPerformanceBudget,
                                        expectedKind As DRAVOLIOPerformanceBudgetKind)
            probeCount += 1
            ' A missing budget records one error and skips the other checks. Otherwise the three
            ' checks below are independent, so one budget can add up to three errors.
            If budget Is Nothing Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.BudgetContract, "DRAVOLIOPerformanceDiagnostics.Budget.Null", expectedKind.ToString() & " budget is missing.")
                Return
            End If
            If budget.Kind <> expectedKind Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.BudgetContract, "DRAVOLIOPerformanceDiagnostics.Budget.KindMismatch", expectedKind.ToString() & " budget returned kind " & budget.Kind.ToString() & ".")
            End If
            If String.IsNullOrWhiteSpace(budget.Name) Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.BudgetContract, "DRAVOLIOPerformanceDiagnostics.Budget.NameMissing", expectedKind.ToString() & " budget has no display name.")
            End If
            ' A valid range needs a positive target and a warning value at or above it. For
            ' example, target 16 with warning 12 is rejected, while target 16 with warning 16
            ' passes.
            If budget.TargetMs <= 0 OrElse budget.WarningMs < budget.TargetMs Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.BudgetContract, "DRAVOLIOPerformanceDiagnostics.Budget.RangeInvalid", expectedKind.ToString() & " budget target/warning range is invalid.")
            End If
        End Sub

        Private Shared Sub VerifySnapshotSanity(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), ByRef probeCount As Integer)
            probeCount += 1
            ' Passes 3 layout refreshes, 4 render refreshes and 1 virtualization update, plus
            ' consumer-kind value 999, which the check below expects to be normalized to Generic.
            Dim snapshot As DRAVOLIOPerformanceSnapshot = CreateSyntheticSnapshot(3, 4, 1, 120, 18, 64, 999)
            If snapshot Is Nothing Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.SnapshotSanity, "DRAVOLIOPerformanceDiagnostics.Snapshot.Null", "Synthetic immutable performance snapshot could not be created.")
                Return
            End If
            If snapshot.ConsumerLayoutRefreshes <> 3 OrElse snapshot.ConsumerRenderRefreshes <> 4 Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.ConsumerRefreshCounters, "DRAVOLIOPerformanceDiagnostics.Snapshot.RefreshMismatch", "Consumer layout/render refresh counters were not preserved by DRAVOLIOPerformanceSnapshot.")
            End If
            If snapshot.LastConsumerKind <> DRAVOLIOPerformanceConsumerKind.Generic Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.SnapshotSanity, "DRAVOLIOPerformanceDiagnostics.Snapshot.ConsumerKindNormalization", "Invalid consumer kind values must normalize to Generic in DRAVOLIOPerformanceSnapshot.")
            End If
            ' The cache and async-load totals must equal the sums of their parts, whatever values
            ' the snapshot constructor received.
            If snapshot.CacheRequests <> snapshot.CacheHits + snapshot.CacheMisses Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.SnapshotSanity, "DRAVOLIOPerformanceDiagnostics.Snapshot.CacheRequests", "CacheRequests must equal CacheHits + CacheMisses.")
            End If
            If snapshot.AsyncLoadFinishes <> snapshot.AsyncLoadCompletions + snapshot.AsyncLoadCancellations + snapshot.AsyncLoadFailures Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.SnapshotSanity, "DRAVOLIOPerformanceDiagnostics.Snapshot.AsyncFinishes", "AsyncLoadFinishes must equal completions + cancellations + failures.")
            End If
        End Sub

        Private Shared Sub VerifyDashboardAvailabilityTruth(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), ByRef probeCount As Integer)
            probeCount += 1
            ' Zero render and virtualization counts produce a cold snapshot, and the layout,
            ' virtualization and benchmark inputs are empty or Nothing. The dashboard must
            ' therefore report each metric checked below as unavailable.
            Dim dashboard As DRAVOLIODiagnosticsDashboardSnapshot = DRAVOLIODiagnosticsDashboardBuilder.CreateSnapshot(
                CreateSyntheticSnapshot(0, 0, 0, 0, 0, 0, 0),
                DRAVOLIODiagnosticsDashboardLayoutSnapshot.Empty,
                DirectCast(Nothing, DRAVOLIOVirtualizationDiagnosticsSnapshot),
                DirectCast(Nothing, DRAVOLIOPerformanceBaselineBenchmarkReport))
            If dashboard Is Nothing Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardAvailabilityTruth, "DRAVOLIOPerformanceDiagnostics.Dashboard.Null", "Diagnostics dashboard snapshot could not be created for cold performance facts.")
                Return
            End If
            ' A ready flag built from cold inputs is an error, because the dashboard would claim
            ' display readiness without owner facts.
            If dashboard.ReadyForReadOnlyDisplay Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardAvailabilityTruth, "DRAVOLIOPerformanceDiagnostics.Dashboard.FalseReady", "Diagnostics dashboard must not report ready display when render/layout/element/virtualization owner facts are unavailable.")
            End If
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.RenderTime, False, "cold render metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.RenderStageTime, False, "cold render-stage metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.LayoutPasses, False, "cold layout metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.ElementCount, False, "cold element metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedItemCount, False, "cold virtualization metric")
        End Sub

        Private Shared Sub VerifyDashboardOwnerProvidedFacts(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), ByRef probeCount As Integer)
            probeCount += 1
            ' Warm inputs: 5 layout refreshes, 6 render refreshes and 2 virtualization updates,
            ' with item, realized and measurement counts 500, 24 and 140, and consumer-kind value
            ' 22.
            Dim performance As DRAVOLIOPerformanceSnapshot = CreateSyntheticSnapshot(5, 6, 2, 500, 24, 140, 22)
            ' The layout snapshot carries the owner name that the source check at the end of this
            ' probe looks for.
            Dim layout As DRAVOLIODiagnosticsDashboardLayoutSnapshot = DRAVOLIODiagnosticsDashboardLayoutSnapshot.FromCounts(7, 42, "QualityProbe.LayoutOwner")
            ' The virtualization and benchmark inputs stay Nothing, yet the virtualization metrics
            ' below are expected to be available, so the builder must derive them from the other
            ' inputs.
            Dim dashboard As DRAVOLIODiagnosticsDashboardSnapshot = DRAVOLIODiagnosticsDashboardBuilder.CreateSnapshot(performance, layout, DirectCast(Nothing, DRAVOLIOVirtualizationDiagnosticsSnapshot), DirectCast(Nothing, DRAVOLIOPerformanceBaselineBenchmarkReport))
            If dashboard Is Nothing Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardOwnerProvidedFacts, "DRAVOLIOPerformanceDiagnostics.Dashboard.OwnerFacts.Null", "Diagnostics dashboard snapshot could not be created for owner-provided facts.")
                Return
            End If
            If Not dashboard.ReadyForReadOnlyDisplay Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardOwnerProvidedFacts, "DRAVOLIOPerformanceDiagnostics.Dashboard.OwnerFacts.NotReady", "Diagnostics dashboard should be ready when render, layout, element, and virtualization facts are all available.")
            End If
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.RenderTime, True, "owner render metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.RenderStageTime, True, "owner render-stage metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.LayoutPasses, True, "owner layout metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.ElementCount, True, "owner element metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedItemCount, True, "owner virtualization metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedRealizedCount, True, "owner virtualization realized metric")
            AssertMetricAvailability(findings, dashboard, DRAVOLIODiagnosticsDashboardMetricKind.VirtualizationRealizationRatio, True, "owner virtualization ratio metric")
            ' The source check runs only when the metric exists, because a missing metric was
            ' already reported by AssertMetricAvailability. Contains compares case-sensitively.
            Dim layoutMetric As DRAVOLIODiagnosticsDashboardMetric = dashboard.GetMetric(DRAVOLIODiagnosticsDashboardMetricKind.LayoutPasses)
            If layoutMetric IsNot Nothing AndAlso Not layoutMetric.SourceName.Contains("QualityProbe.LayoutOwner") Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardOwnerProvidedFacts, "DRAVOLIOPerformanceDiagnostics.Dashboard.LayoutOwnerSource", "Layout metric must prefer the owning layout snapshot source over PerformanceSystem fallback pressure.")
            End If
        End Sub

        Private Shared Sub VerifyReleaseCertificationChain(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding), ByRef probeCount As Integer)
            probeCount += 1
            ' The manifest built from this synthetic Ready decision must be certified and must
            ' keep at least seven gate names and seven evidence report names.
            Dim decision As New DRAVOLIOPerformanceCommercialReadinessDecision(DRAVOLIOPerformanceCommercialReadinessStatus.Ready, 7, 7, 0, 0, 0, 0, True, True, "Synthetic readiness decision for Performance/Diagnostics Quality audit.")
            Dim manifest As DRAVOLIOPerformanceReleaseCertificationManifest = DRAVOLIOPerformanceReleaseCertificationManifest.CreateFromDecision(decision, "ZenleNor Performance Release Certification")
            ' A null manifest and an uncertified manifest share one error, and in both cases the
            ' chain-length check is skipped.
            If manifest Is Nothing OrElse Not manifest.IsCertified Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.ReleaseCertificationChain, "DRAVOLIOPerformanceDiagnostics.Release.NotCertified", "A complete ready performance decision must produce a certified release manifest.")
                Return
            End If
            If manifest.RequiredGateNames.Count < 7 OrElse manifest.EvidenceReportNames.Count < 7 Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.ReleaseCertificationChain, "DRAVOLIOPerformanceDiagnostics.Release.ChainIncomplete", "Performance release certification must keep at least seven required gate names and evidence report names.")
            End If
        End Sub

        Private Shared Sub AssertMetricAvailability(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding),
                                                    dashboard As DRAVOLIODiagnosticsDashboardSnapshot,
                                                    kind As DRAVOLIODiagnosticsDashboardMetricKind,
                                                    expectedAvailability As Boolean,
                                                    label As String)
            ' The cold and owner probes both call this helper, so every metric error is filed
            ' under DashboardAvailabilityTruth, including errors from the owner-facts probe.
            Dim metric As DRAVOLIODiagnosticsDashboardMetric = dashboard.GetMetric(kind)
            If metric Is Nothing Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardAvailabilityTruth, "DRAVOLIOPerformanceDiagnostics.Dashboard.MetricMissing", label & " is missing from the diagnostics dashboard snapshot.")
                Return
            End If
            If metric.IsAvailable <> expectedAvailability Then
                AddError(findings, DRAVOLIOPerformanceDiagnosticsFindingKind.DashboardAvailabilityTruth, "DRAVOLIOPerformanceDiagnostics.Dashboard.AvailabilityMismatch", label & " availability was " & metric.IsAvailable.ToString() & " but expected " & expectedAvailability.ToString() & ".")
            End If
        End Sub

        ''' <summary>
        ''' Builds the snapshot only from positional constructor arguments, so any change to the
        ''' DRAVOLIOPerformanceSnapshot constructor order must be mirrored here. A zero
        ''' renderRefreshes or virtualizationUpdates sets every field gated on it to zero or empty,
        ''' which gives a cold snapshot. The total consumer refresh count is layoutRefreshes +
        ''' renderRefreshes, e.g. 5 + 6 = 11 in the warm probe.
        ''' </summary>
        Private Shared Function CreateSyntheticSnapshot(layoutRefreshes As Long,
                                                        renderRefreshes As Long,
                                                        virtualizationUpdates As Long,
                                                        itemCount As Integer,
                                                        realizedCount As Integer,
                                                        measurementCount As Integer,
                                                        invalidConsumerKindValue As Integer) As DRAVOLIOPerformanceSnapshot
            ' Besides the render and virtualization switches, exactly one field is gated on
            ' layoutRefreshes > 0. The item, realized, measurement and consumer-kind values pass
            ' through unchanged, and the total refresh count is computed as their sum.
            Return New DRAVOLIOPerformanceSnapshot(1, If(renderRefreshes > 0, 1, 0), 0, If(renderRefreshes > 0, 8.0R, 0.0R), If(renderRefreshes > 0, 1280, 0), If(renderRefreshes > 0, 720, 0), 2, 1, 1, 1, 1, 0, 0, If(renderRefreshes > 0, 1, 0), 0, 0, If(renderRefreshes > 0, 1, 0), 0, If(renderRefreshes > 0, "QualityProbe.RenderStage", String.Empty), If(renderRefreshes > 0, 0.75R, 0.0R), 5, 2, 1, 1, 0, 1, 1, If(virtualizationUpdates > 0, 2, 0), If(virtualizationUpdates > 0, 1, 0), 1, 0, 1, 0, virtualizationUpdates, If(virtualizationUpdates > 0, 1, 0), 0, If(virtualizationUpdates > 0, 1, 0), itemCount, realizedCount, measurementCount, If(virtualizationUpdates > 0, 3, 0), If(virtualizationUpdates > 0, 4, 0), If(virtualizationUpdates > 0, 20, 0), 2, 1, 1, 0, 1, 0, If(renderRefreshes > 0, 1, 0), 1, 1, layoutRefreshes + renderRefreshes, 1, 1, 1, layoutRefreshes, renderRefreshes, 0, 0, 0, 0, If(layoutRefreshes > 0, 1, 0), 0, 0, 0, 0, If(renderRefreshes > 0, 1, 0), If(virtualizationUpdates > 0, 1, 0), invalidConsumerKindValue, "QualityProbe")
        End Function

        Private Shared Sub AddError(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding),
                                    kind As DRAVOLIOPerformanceDiagnosticsFindingKind,
                                    code As String,
                                    message As String)
            ' Every failed check in this audit goes through here, and these Error findings are the
            ' only ones that make IsVerified false.
            findings.Add(New DRAVOLIOPerformanceDiagnosticsFinding(DRAVOLIOPerformanceDiagnosticsFindingSeverity.Error, kind, code, message))
        End Sub

        Private Shared Sub AddInfo(findings As IList(Of DRAVOLIOPerformanceDiagnosticsFinding),
                                   kind As DRAVOLIOPerformanceDiagnosticsFindingKind,
                                   code As String,
                                   message As String)
            ' Used only for the single no-findings entry that VerifyCurrent adds.
            findings.Add(New DRAVOLIOPerformanceDiagnosticsFinding(DRAVOLIOPerformanceDiagnosticsFindingSeverity.Info, kind, code, message))
        End Sub
    End Class
End Namespace
