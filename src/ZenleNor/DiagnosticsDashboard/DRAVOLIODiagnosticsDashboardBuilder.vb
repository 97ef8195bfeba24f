Namespace ZenleNor.DiagnosticsDashboard
    ''' <summary>
    ''' Official read-only dashboard aggregation foundation. The builder may read
    ''' PerformanceSystem and VirtualizationSystem snapshots only.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODiagnosticsDashboardBuilder
        ''' <summary>
        ''' Dashboard name passed to every snapshot this builder returns, as the second constructor
        ''' argument at the end of CreateSnapshot.
        ''' </summary>
        Friend Const OfficialDashboardName As String = "ZenleNor Diagnostics Dashboard Foundation"

        ''' <summary>
        ''' The private constructor blocks instantiation; every member is Shared, so the builder
        ''' keeps no state between calls, and each snapshot depends only on the arguments and the
        ''' PerformanceSystem snapshot it reads.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every argument is optional. An omitted layout snapshot becomes Empty, an omitted
        ''' virtualization snapshot switches the virtualization rows to PerformanceSystem counts,
        ''' and an omitted report is handed to FromReport as Nothing.
        ''' </summary>
        Friend Shared Function CreateCurrent(Optional layoutSnapshot As DRAVOLIODiagnosticsDashboardLayoutSnapshot = Nothing,
                                             Optional virtualizationSnapshot As ZenleNor.Virtualization.DRAVOLIOVirtualizationDiagnosticsSnapshot = Nothing,
                                             Optional baselineBenchmarkReport As ZenleNor.Performance.DRAVOLIOPerformanceBaselineBenchmarkReport = Nothing) As DRAVOLIODiagnosticsDashboardSnapshot
            ' This always takes a fresh PerformanceSystem snapshot; use CreateSnapshot to supply a
            ' captured one.
            Return CreateSnapshot(ZenleNor.Performance.DRAVOLIOPerformanceSystem.CreateSnapshot(), layoutSnapshot, virtualizationSnapshot, baselineBenchmarkReport)
        End Function

        Friend Shared Function CreateSnapshot(performanceSnapshot As ZenleNor.Performance.DRAVOLIOPerformanceSnapshot,
                                              layoutSnapshot As DRAVOLIODiagnosticsDashboardLayoutSnapshot,
                                              virtualizationSnapshot As ZenleNor.Virtualization.DRAVOLIOVirtualizationDiagnosticsSnapshot) As DRAVOLIODiagnosticsDashboardSnapshot
            ' This overload has no baseline report argument and passes Nothing for it.
            ' AddBaselineBenchmarkMetrics still substitutes Unavailable if FromReport returns
            ' Nothing, so the five baseline rows are always added.
            Return CreateSnapshot(performanceSnapshot, layoutSnapshot, virtualizationSnapshot, Nothing)
        End Function

        ''' <summary>
        ''' All public paths end here. Only the performance and layout arguments get defaults. A
        ''' null virtualization snapshot is kept as is, because AddVirtualizationMetrics uses its
        ''' absence to pick the PerformanceSystem fallback.
        ''' </summary>
        Friend Shared Function CreateSnapshot(performanceSnapshot As ZenleNor.Performance.DRAVOLIOPerformanceSnapshot,
                                              layoutSnapshot As DRAVOLIODiagnosticsDashboardLayoutSnapshot,
                                              virtualizationSnapshot As ZenleNor.Virtualization.DRAVOLIOVirtualizationDiagnosticsSnapshot,
                                              baselineBenchmarkReport As ZenleNor.Performance.DRAVOLIOPerformanceBaselineBenchmarkReport) As DRAVOLIODiagnosticsDashboardSnapshot
            ' A null performance snapshot is replaced by a fresh one, and a null layout snapshot
            ' by Empty, so the row factories below never receive Nothing.
            Dim performance As ZenleNor.Performance.DRAVOLIOPerformanceSnapshot = If(performanceSnapshot,
                                                                                   ZenleNor.Performance.DRAVOLIOPerformanceSystem.CreateSnapshot())
            ' Empty stands in for a missing layout owner, so the layout-pass and element-count
            ' rows can read FactsAvailable without null checks.
            Dim layoutFacts As DRAVOLIODiagnosticsDashboardLayoutSnapshot = If(layoutSnapshot,
                                                                          DRAVOLIODiagnosticsDashboardLayoutSnapshot.Empty)
            ' The report is turned into a reference once, before any row is built. Only the five
            ' baseline rows read it; the performance and layout rows never see the report.
            Dim baselineReference As DRAVOLIODiagnosticsDashboardBaselineReference =
                DRAVOLIODiagnosticsDashboardBaselineReference.FromReport(baselineBenchmarkReport)
            ' Rows go in a fixed order: six core rows, five virtualization rows and five baseline
            ' rows, 16 in all. None of the add steps is conditional, so the count and order are
            ' the same on every call.
            Dim metrics As New List(Of DRAVOLIODiagnosticsDashboardMetric)()
            ' Each kind is added exactly once, so GetMetric lookups on the resulting snapshot are
            ' unambiguous.
            metrics.Add(RenderTimeMetric(performance))
            metrics.Add(RenderStageMetric(performance))
            ' This is the only core row that combines two sources. Layout facts win when present;
            ' otherwise the PerformanceSystem refresh count is used.
            metrics.Add(LayoutPassMetric(performance, layoutFacts))
            ' Element count reads only the layout facts, so a call without a layout snapshot
            ' always yields an unavailable row here.
            metrics.Add(ElementCountMetric(layoutFacts))
            metrics.Add(SlowFramesMetric(performance))
            metrics.Add(InvalidationMetric(performance))
            ' The virtualization snapshot is passed through unchanged; whether it is Nothing
            ' decides the source of four of the five rows added here.
            AddVirtualizationMetrics(metrics, performance, virtualizationSnapshot)
            ' The baseline rows come last, after the virtualization rows, whatever the report
            ' contains.
            AddBaselineBenchmarkMetrics(metrics, baselineReference)

            ' The list is copied to an array, so later changes to the local list could not reach
            ' the snapshot; the builder does not touch it again.
            Return New DRAVOLIODiagnosticsDashboardSnapshot(metrics.ToArray(), OfficialDashboardName)
        End Function

        ''' <summary>
        ''' The value is whatever LastFrameElapsedMs holds, even when no frame has completed. A
        ''' consumer must check availability before trusting the number. For a threshold of W ms, a
        ''' W ms frame warns and anything below it does not.
        ''' </summary>
        Private Shared Function RenderTimeMetric(performance As ZenleNor.Performance.DRAVOLIOPerformanceSnapshot) As DRAVOLIODiagnosticsDashboardMetric
            ' The row is available only after at least one frame has completed. The warning uses
            ' >=, so a frame exactly at the warning threshold warns, and the flag is computed even
            ' while unavailable.
            Return New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.RenderTime,
                "Render time",
                performance.LastFrameElapsedMs,
                "ms",
                "PerformanceSystem.Frame",
                performance.FrameCompletions > 0,
                performance.LastFrameElapsedMs >= ZenleNor.Performance.DRAVOLIOPerformanceSystem.FrameBudget.WarningMs,
                "Last completed frame duration from the official PerformanceSystem snapshot.")
        End Function

        ''' <summary>
        ''' Availability here depends on RenderStageSamples, not on frame completions. The stage row
        ''' can therefore be available while the render-time row is not, and the reverse.
        ''' </summary>
        Private Shared Function RenderStageMetric(performance As ZenleNor.Performance.DRAVOLIOPerformanceSnapshot) As DRAVOLIODiagnosticsDashboardMetric
            Dim source As String = "PerformanceSystem.RenderStage"
            ' The stage name is appended only when non-blank; otherwise the source stays the bare
            ' "PerformanceSystem.RenderStage".
            If Not String.IsNullOrWhiteSpace(performance.LastRenderStageName) Then
                ' For a stage named Paint, the source becomes
                ' "PerformanceSystem.RenderStage:Paint". The name is appended untrimmed, so
                ' surrounding spaces stay in the source.
                source &= ":" & performance.LastRenderStageName
            End If

            Return New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.RenderStageTime,
                "Render stage time",
                performance.LastRenderStageElapsedMs,
                "ms",
                source,
                performance.RenderStageSamples > 0,
                performance.LastRenderStageElapsedMs >= ZenleNor.Performance.DRAVOLIOPerformanceSystem.RenderStageBudget.WarningMs,
                "Last measured render-stage duration from the official PerformanceSystem snapshot.")
        End Function

        Private Shared Function LayoutPassMetric(performance As ZenleNor.Performance.DRAVOLIOPerformanceSnapshot,
                                                 layoutFacts As DRAVOLIODiagnosticsDashboardLayoutSnapshot) As DRAVOLIODiagnosticsDashboardMetric
            ' Layout-owner facts take precedence over the PerformanceSystem refresh count. Without
            ' facts and with zero refreshes, the row shows 0 but is unavailable, which blocks
            ' ReadyForReadOnlyDisplay. This row never warns.
            Dim value As Double = If(layoutFacts.FactsAvailable, layoutFacts.LayoutPassCount, performance.ConsumerLayoutRefreshes)
            ' The source names the same origin that supplied the value. An owner named Grid gives
            ' "LayoutOwner:Grid". A Nothing OwnerName concatenates as an empty string in VB,
            ' giving "LayoutOwner:".
            Dim source As String = If(layoutFacts.FactsAvailable,
                                      "LayoutOwner:" & layoutFacts.OwnerName,
                                      "PerformanceSystem.ConsumerLayoutRefreshes")
            ' When layout facts are present, the row is available even if LayoutPassCount is 0.
            ' The refresh-count condition matters only on the fallback path.
            Return New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.LayoutPasses,
                "Layout passes",
                value,
                "passes",
                source,
                layoutFacts.FactsAvailable OrElse performance.ConsumerLayoutRefreshes > 0,
                False,
                "Read-only layout pass count supplied by the layout owner, with PerformanceSystem layout pressure as fallback only after a recorded layout refresh exists.")
        End Function

        ''' <summary>
        ''' The value is read from the layout facts even when they are unavailable, so with Empty it
        ''' shows whatever Empty carries for ElementCount.
        ''' </summary>
        Private Shared Function ElementCountMetric(layoutFacts As DRAVOLIODiagnosticsDashboardLayoutSnapshot) As DRAVOLIODiagnosticsDashboardMetric
            ' There is no PerformanceSystem fallback here. Without layout facts the row is
            ' unavailable and its source omits the owner name.
            Return New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.ElementCount,
                "Element count",
                layoutFacts.ElementCount,
                "elements",
                If(layoutFacts.FactsAvailable, "LayoutOwner:" & layoutFacts.OwnerName, "LayoutOwner"),
                layoutFacts.FactsAvailable,
                False,
                "Read-only element count supplied by the owning application/layout surface.")
        End Function

        Private Shared Function SlowFramesMetric(performance As ZenleNor.Performance.DRAVOLIOPerformanceSnapshot) As DRAVOLIODiagnosticsDashboardMetric
            ' This row is always available, and any nonzero slow-frame count warns.
            Return New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.SlowFrames,
                "Slow frames",
                performance.SlowFrames,
                "frames",
                "PerformanceSystem.Frame",
                True,
                performance.SlowFrames > 0,
                "Aggregate slow-frame count from the official PerformanceSystem snapshot.")
        End Function

        Private Shared Function InvalidationMetric(performance As ZenleNor.Performance.DRAVOLIOPerformanceSnapshot) As DRAVOLIODiagnosticsDashboardMetric
            ' This row is always available and never warns, whatever the request count.
            Return New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.InvalidationRequests,
                "Invalidation requests",
                performance.InvalidateRequests,
                "requests",
                "PerformanceSystem.Invalidation",
                True,
                False,
                "Aggregate invalidation pressure from the official PerformanceSystem snapshot.")
        End Function

        ''' <summary>
        ''' All five rows are added unconditionally, in the order item count, realized count, ratio,
        ''' measurement count and cache requests.
        ''' </summary>
        Private Shared Sub AddVirtualizationMetrics(metrics As List(Of DRAVOLIODiagnosticsDashboardMetric),
                                                    performance As ZenleNor.Performance.DRAVOLIOPerformanceSnapshot,
                                                    virtualizationSnapshot As ZenleNor.Virtualization.DRAVOLIOVirtualizationDiagnosticsSnapshot)
            ' When a diagnostics snapshot is supplied, it provides all three counts. Counts from
            ' the two sources are never mixed.
            Dim hasDiagnostics As Boolean = virtualizationSnapshot IsNot Nothing
            ' This tests IsNot Nothing directly rather than hasDiagnostics, but the condition is
            ' the same, so all three counts follow one branch.
            Dim itemCount As Integer = If(virtualizationSnapshot IsNot Nothing,
                                          virtualizationSnapshot.ItemCount,
                                          performance.LastVirtualizationItemCount)
            Dim realizedCount As Integer = If(hasDiagnostics,
                                              virtualizationSnapshot.RealizedCount,
                                              performance.LastVirtualizationRealizedCount)
            Dim measurementCount As Integer = If(hasDiagnostics,
                                                 virtualizationSnapshot.MeasurementCount,
                                                 performance.LastVirtualizationMeasurementCount)
            ' This source is shared by the first four rows; the cache-request row always names its
            ' own PerformanceSystem source.
            Dim source As String = If(hasDiagnostics,
                                      "VirtualizationSystem.DiagnosticsSnapshot",
                                      "PerformanceSystem.VirtualizationSnapshot")
            ' With no diagnostics snapshot, the rows become available only after at least one
            ' virtualization plan update has been recorded.
            Dim available As Boolean = hasDiagnostics OrElse performance.VirtualizationPlanUpdates > 0
            ' The ratio stays 0 whenever itemCount is 0 or negative, so an empty list never
            ' reports pressure.
            Dim ratio As Double = 0
            ' The item-count guard avoids division by zero, and negative realized counts are
            ' treated as 0. For example, 40 realized of 100 items gives 0.4, which warns at the
            ' 0.35 threshold, while 30 of 100 gives 0.3, which does not. The ratio is not capped
            ' at 1.
            If itemCount > 0 Then
                ' Both operands are converted to Double before dividing, so the result keeps its
                ' fraction. For example, -5 realized of 100 gives 0, and 150 realized of 100 gives
                ' 1.5.
                ratio = CDbl(Math.Max(0, realizedCount)) / CDbl(itemCount)
            End If

            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedItemCount,
                "Virtualized items",
                itemCount,
                "items",
                source,
                available,
                False,
                "Total virtualized item count from VirtualizationSystem or the PerformanceSystem virtualization snapshot."))

            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedRealizedCount,
                "Realized items",
                realizedCount,
                "items",
                source,
                available,
                False,
                "Currently realized item count from VirtualizationSystem or the PerformanceSystem virtualization snapshot."))

            ' This row needs a positive item count on top of general availability. With a supplied
            ' snapshot reporting 0 items, the other rows are available but this one is not. The
            ' 0.35 comparison is strict, so exactly 0.35 does not warn.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.VirtualizationRealizationRatio,
                "Realization ratio",
                ratio,
                "ratio",
                source,
                available AndAlso itemCount > 0,
                itemCount > 0 AndAlso ratio > 0.35,
                "Realized item count divided by total virtualized item count; high ratios can flag virtualization pressure."))

            ' The measurement count comes from the same chosen source as the item and realized
            ' counts, and it never warns.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.VirtualizationMeasurementCount,
                "Virtualization measurements",
                measurementCount,
                "measurements",
                source,
                available,
                False,
                "Measurement cache size/revision pressure exposed as a read-only dashboard row."))

            ' This row always reads PerformanceSystem, even when a virtualization snapshot was
            ' supplied, and is always available. The value is hits plus misses; for example, 12
            ' hits and 3 misses show 15 requests.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.VirtualizationMeasurementCacheRequests,
                "Virtualization measurement cache requests",
                performance.VirtualizationMeasurementCacheHits + performance.VirtualizationMeasurementCacheMisses,
                "requests",
                "PerformanceSystem.VirtualizationMeasurementCache",
                True,
                False,
                "Read-only virtualization measurement cache request pressure from PerformanceSystem."))
        End Sub

        Private Shared Sub AddBaselineBenchmarkMetrics(metrics As List(Of DRAVOLIODiagnosticsDashboardMetric),
                                                      baselineReference As DRAVOLIODiagnosticsDashboardBaselineReference)
            ' A null reference becomes Unavailable, so the property reads below need no null
            ' checks.
            Dim reference As DRAVOLIODiagnosticsDashboardBaselineReference =
                If(baselineReference, DRAVOLIODiagnosticsDashboardBaselineReference.Unavailable)
            ' The source carries the baseline identifier only when the reference is available; for
            ' example, an identifier b1 gives
            ' "PerformanceSystem.BaselinePerformanceBenchmarks:b1".
            Dim source As String = If(reference.IsAvailable,
                                      "PerformanceSystem.BaselinePerformanceBenchmarks:" & reference.BaselineId,
                                      "PerformanceSystem.BaselinePerformanceBenchmarks")
            ' Readiness is shown as 1 or 0 so it fits the numeric value column.
            Dim readinessValue As Double = If(reference.ReadyForRegressionComparison, 1, 0)

            ' Availability follows IsAvailable, but the warning is taken straight from
            ' HasRegressionRiskWarning with no availability guard.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkReadiness,
                "Baseline benchmark readiness",
                readinessValue,
                "ready",
                source,
                reference.IsAvailable,
                reference.HasRegressionRiskWarning,
                "Read-only readiness flag from the already-built Baseline Performance Benchmarks report."))

            ' The entry count warns only for an available reference that lacks the required
            ' coverage, so an unavailable reference never warns here.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkEntryCount,
                "Baseline benchmark entries",
                reference.EntryCount,
                "entries",
                source,
                reference.IsAvailable,
                reference.IsAvailable AndAlso Not reference.HasRequiredCoverage,
                "Number of official baseline benchmark rows available for dashboard context."))

            ' The ready count warns when it falls short of the required count. For example, 4
            ' ready of 5 required warns, while 5 or more does not.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkReadyEntryCount,
                "Baseline benchmark ready entries",
                reference.ReadyEntryCount,
                "entries",
                source,
                reference.IsAvailable,
                reference.IsAvailable AndAlso reference.ReadyEntryCount < reference.RequiredBenchmarkCount,
                "Number of baseline benchmark rows ready for future regression comparison."))

            ' Unlike the two entry rows, this warning has no IsAvailable guard, so any positive
            ' WarningCount warns even on an unavailable reference.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkWarningCount,
                "Baseline benchmark warnings",
                reference.WarningCount,
                "warnings",
                source,
                reference.IsAvailable,
                reference.WarningCount > 0,
                "Warning rows from the PerformanceSystem-owned baseline benchmark report."))

            ' Failures follow the same rule as warnings: any positive FailedCount warns, whether
            ' or not the reference is available.
            metrics.Add(New DRAVOLIODiagnosticsDashboardMetric(
                DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkFailedCount,
                "Baseline benchmark failures",
                reference.FailedCount,
                "failures",
                source,
                reference.IsAvailable,
                reference.FailedCount > 0,
                "Failed rows from the PerformanceSystem-owned baseline benchmark report."))
        End Sub
    End Class
End Namespace
