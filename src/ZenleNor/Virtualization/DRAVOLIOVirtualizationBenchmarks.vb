' Runs a fixed suite of list-virtualization scenarios against a fresh controller each and rolls
' the results into one summary that decides whether every required proof passed. For each
' scenario, RunOne seeds a few measured item extents, scrolls to a target index, applies any
' scenario-specific extra steps chosen by id, checks a selection, and records the realized count,
' the measurement diagnostics and the elapsed Stopwatch ticks. The summary drops null results,
' derives counts and maxima, and matches the proof flags to passing results by the same scenario
' ids the suite uses, so the ids in both classes must stay in step.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace ZenleNor.Virtualization
    Friend NotInheritable Class DRAVOLIOVirtualizationBenchmarkSummary
        Friend Sub New(results As IEnumerable(Of DRAVOLIOVirtualizationBenchmarkResult))
            ' A Nothing input acts as empty and null entries are dropped before any counting, so
            ' input {r1, Nothing, r2} gives ScenarioCount 2.
            Dim resultArray As DRAVOLIOVirtualizationBenchmarkResult() = (If(results, Enumerable.Empty(Of DRAVOLIOVirtualizationBenchmarkResult)())).Where(Function(result) result IsNot Nothing).ToArray()
            _results = New ReadOnlyCollection(Of DRAVOLIOVirtualizationBenchmarkResult)(resultArray)
            ScenarioCount = resultArray.Length
            PassedScenarioCount = resultArray.Count(Function(result) result.Passed)
            ' Every non-null result is either passed or failed, so the two counts always add up to
            ' ScenarioCount.
            FailedScenarioCount = ScenarioCount - PassedScenarioCount
            ' These are raw Stopwatch ticks, whose length depends on Stopwatch.Frequency, not
            ' TimeSpan ticks.
            TotalElapsedTicks = resultArray.Sum(Function(result) result.ElapsedTicks)
            Dim maxLogicalItems As Integer = 0
            Dim maxRealizedItems As Integer = 0
            Dim maxRealizedRatio As Single = 0.0F
            For Each result In resultArray
                ' A result without a scenario still adds to the realized maxima but leaves
                ' MaxLogicalItemCount unchanged.
                If result.Scenario IsNot Nothing Then
                    maxLogicalItems = Math.Max(maxLogicalItems, result.Scenario.ItemCount)
                End If
                maxRealizedItems = Math.Max(maxRealizedItems, result.RealizedCount)
                maxRealizedRatio = Math.Max(maxRealizedRatio, result.RealizedToLogicalItemRatio)
            Next
            MaxLogicalItemCount = maxLogicalItems
            MaxRealizedItemCount = maxRealizedItems
            MaxRealizedToLogicalRatio = maxRealizedRatio
            ' Each flag needs a passing result whose scenario id matches exactly, case included,
            ' so a result with id "Items-1000" does not count.
            HasOneThousandItemProof = ContainsPassingScenario(resultArray, "items-1000")
            HasTenThousandItemProof = ContainsPassingScenario(resultArray, "items-10000")
            HasHundredThousandItemProof = ContainsPassingScenario(resultArray, "items-100000")
            HasFastScrollProof = ContainsPassingScenario(resultArray, "fast-scroll")
            HasScrollToIndexProof = ContainsPassingScenario(resultArray, "scroll-to-index")
            HasResizeProof = ContainsPassingScenario(resultArray, "resize")
            ' This flag is not tied to a scenario id: any passing result whose diagnostics report
            ' a last invalidation reason other than None sets it.
            HasAutoInvalidationProof = resultArray.Any(Function(result) result.Passed AndAlso result.Diagnostics IsNot Nothing AndAlso result.Diagnostics.LastInvalidationReason <> DRAVOLIOVirtualizationInvalidationReason.None)
            ' This needs a passing result that uses measured overrides and actually recorded
            ' measurements; the strategy alone is not enough.
            HasVariableExtentProof = resultArray.Any(Function(result) result.Passed AndAlso result.Scenario IsNot Nothing AndAlso result.Scenario.ExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides AndAlso result.MeasurementRevision > 0 AndAlso result.MeasurementCount > 0)
            ' All returns True for an empty sequence, so the length check keeps an empty summary
            ' from claiming bounded realization.
            HasBoundedRealizationProof = resultArray.Length > 0 AndAlso resultArray.All(Function(result) result.Passed AndAlso result.IsBoundedRealizationProof)
            ' This counts as sparse only when the measurement count is 1 to 8 inclusive and the
            ' revision has advanced.
            HasSparseMeasurementProof = resultArray.Any(Function(result) result.Passed AndAlso result.MeasurementCount > 0 AndAlso result.MeasurementCount <= 8 AndAlso result.MeasurementRevision > 0)
        End Sub

        Friend ReadOnly Property Results As IReadOnlyList(Of DRAVOLIOVirtualizationBenchmarkResult)
            Get
                Return _results
            End Get
        End Property

        Friend ReadOnly Property ScenarioCount As Integer

        Friend ReadOnly Property PassedScenarioCount As Integer

        Friend ReadOnly Property FailedScenarioCount As Integer

        Friend ReadOnly Property MaxLogicalItemCount As Integer

        Friend ReadOnly Property MaxRealizedItemCount As Integer

        Friend ReadOnly Property MaxRealizedToLogicalRatio As Single

        Friend ReadOnly Property TotalElapsedTicks As Long

        Friend ReadOnly Property HasOneThousandItemProof As Boolean

        Friend ReadOnly Property HasTenThousandItemProof As Boolean

        Friend ReadOnly Property HasHundredThousandItemProof As Boolean

        Friend ReadOnly Property HasFastScrollProof As Boolean

        Friend ReadOnly Property HasScrollToIndexProof As Boolean

        Friend ReadOnly Property HasResizeProof As Boolean

        Friend ReadOnly Property HasAutoInvalidationProof As Boolean

        Friend ReadOnly Property HasVariableExtentProof As Boolean

        Friend ReadOnly Property HasBoundedRealizationProof As Boolean

        Friend ReadOnly Property HasSparseMeasurementProof As Boolean

        Friend ReadOnly Property IsCommercialProofReady As Boolean
            Get
                ' The required scenario count is the size of the default suite. No id check exists for
                ' theme-dpi-invalidation; that scenario counts only through
                ' HasAutoInvalidationProof and the failed-scenario count.
                Return ScenarioCount >= DRAVOLIOVirtualizationCommercialProofReport.RequiredBenchmarkScenarioCountValue AndAlso FailedScenarioCount = 0 AndAlso MaxLogicalItemCount >= DRAVOLIOVirtualizationCommercialProofReport.RequiredMaxLogicalItemCountValue AndAlso HasOneThousandItemProof AndAlso HasTenThousandItemProof AndAlso HasHundredThousandItemProof AndAlso HasFastScrollProof AndAlso HasScrollToIndexProof AndAlso HasResizeProof AndAlso HasAutoInvalidationProof AndAlso HasVariableExtentProof AndAlso HasBoundedRealizationProof AndAlso HasSparseMeasurementProof
            End Get
        End Property
        ''' <summary>
        ''' A Nothing id is compared as an empty string, so it matches only a scenario whose Id is
        ''' exactly empty.
        ''' </summary>
        Private Shared Function ContainsPassingScenario(results As IEnumerable(Of DRAVOLIOVirtualizationBenchmarkResult), scenarioId As String) As Boolean
            Dim targetScenarioId As String = If(scenarioId, String.Empty)
            Return (If(results, Enumerable.Empty(Of DRAVOLIOVirtualizationBenchmarkResult)())).Any(Function(result) result IsNot Nothing AndAlso result.Passed AndAlso result.Scenario IsNot Nothing AndAlso String.Equals(result.Scenario.Id, targetScenarioId, StringComparison.Ordinal))
        End Function

        ''' <summary>
        ''' Wraps the filtered array, so callers cannot change the stored results through Results.
        ''' </summary>
        Private ReadOnly _results As IReadOnlyList(Of DRAVOLIOVirtualizationBenchmarkResult)
    End Class

    Friend NotInheritable Class DRAVOLIOVirtualizationBenchmarkSuite
        ''' <summary>
        ''' The seven scenarios all use EstimatedWithMeasuredOverrides. Their ids are the ones the
        ''' summary's proof flags and RunOne's branches test, so renaming one silently clears its
        ''' proof.
        ''' </summary>
        Private Shared ReadOnly DefaultScenarios As IReadOnlyList(Of DRAVOLIOVirtualizationBenchmarkScenario) =
            New ReadOnlyCollection(Of DRAVOLIOVirtualizationBenchmarkScenario)({
                New DRAVOLIOVirtualizationBenchmarkScenario("items-1000", 1000, 24.0F, 240.0F, 900, 3, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides),
                New DRAVOLIOVirtualizationBenchmarkScenario("items-10000", 10000, 24.0F, 240.0F, 9000, 3, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides),
                New DRAVOLIOVirtualizationBenchmarkScenario("items-100000", 100000, 20.0F, 320.0F, 50000, 2, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides),
                New DRAVOLIOVirtualizationBenchmarkScenario("fast-scroll", 100000, 20.0F, 320.0F, 99000, 2, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides),
                New DRAVOLIOVirtualizationBenchmarkScenario("scroll-to-index", 100000, 20.0F, 320.0F, 75000, 2, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides),
                New DRAVOLIOVirtualizationBenchmarkScenario("resize", 10000, 24.0F, 640.0F, 5000, 3, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides),
                New DRAVOLIOVirtualizationBenchmarkScenario("theme-dpi-invalidation", 10000, 24.0F, 240.0F, 4000, 3, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)
            })

        ''' <summary>
        ''' The suite has only shared members, so it is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function RunDefault() As IReadOnlyList(Of DRAVOLIOVirtualizationBenchmarkResult)
            Return Run(DefaultScenarios)
        End Function

        ''' <summary>
        ''' Nothing is cached; every call runs the whole default suite again.
        ''' </summary>
        Friend Shared Function BuildDefaultSummary() As DRAVOLIOVirtualizationBenchmarkSummary
            Return Summarize(RunDefault())
        End Function

        Friend Shared Function Summarize(results As IEnumerable(Of DRAVOLIOVirtualizationBenchmarkResult)) As DRAVOLIOVirtualizationBenchmarkSummary
            Return New DRAVOLIOVirtualizationBenchmarkSummary(results)
        End Function

        Friend Shared Function Run(scenarios As IEnumerable(Of DRAVOLIOVirtualizationBenchmarkScenario)) As IReadOnlyList(Of DRAVOLIOVirtualizationBenchmarkResult)
            Dim results As New List(Of DRAVOLIOVirtualizationBenchmarkResult)()
            ' Null scenarios are skipped and produce no result, so the output can be shorter than
            ' the input; otherwise the order is kept.
            For Each scenario In If(scenarios, Enumerable.Empty(Of DRAVOLIOVirtualizationBenchmarkScenario)()).Where(Function(item) item IsNot Nothing)
                results.Add(RunOne(scenario))
            Next

            Return New ReadOnlyCollection(Of DRAVOLIOVirtualizationBenchmarkResult)(results)
        End Function

        Private Shared Function RunOne(scenario As DRAVOLIOVirtualizationBenchmarkScenario) As DRAVOLIOVirtualizationBenchmarkResult
            ' An invalid scenario still yields a non-null failing result with zero counts and no
            ' diagnostics, so the summary counts it as a failed scenario.
            If scenario Is Nothing OrElse Not scenario.IsValid Then
                Return New DRAVOLIOVirtualizationBenchmarkResult(scenario, 0, 0, 0, 0L, False, False, Nothing)
            End If

            Dim options As New DRAVOLIOVirtualizationOptions(scenario.ItemCount, scenario.EstimatedItemExtentPx, scenario.OverscanItemCount, DRAVOLIOVirtualizationAxis.Vertical, scenario.ExtentStrategy)
            Dim controller As New DRAVOLIOVirtualizedItemsController(options)
            Dim invalidationCoordinator As New DRAVOLIOVirtualizationAutoInvalidationCoordinator()
            ' The timer starts before the measurements are seeded, so the elapsed ticks also cover
            ' the scroll steps and the selection check.
            Dim elapsedTimer As Stopwatch = Stopwatch.StartNew()

            ' Seeds three overrides that differ from the estimate: the first item at 1.5x, the
            ' item halfway to the target at 1.25x and the clamped target at 1.75x. With an
            ' estimate of 24 px and target 900 these are index 0 at 36 px, index 450 at 30 px and
            ' index 900 at 42 px.
            controller.RecordMeasuredExtent(0, scenario.EstimatedItemExtentPx * 1.5F)
            controller.RecordMeasuredExtent(Math.Max(0, scenario.TargetIndex \ 2), scenario.EstimatedItemExtentPx * 1.25F)
            controller.RecordMeasuredExtent(Math.Min(scenario.ItemCount - 1, scenario.TargetIndex), scenario.EstimatedItemExtentPx * 1.75F)
            controller.Update(New DRAVOLIOVirtualizationViewport(0.0F, scenario.ViewportExtentPx))
            ' The request is computed from a viewport at offset 0 with Start alignment, and its
            ' target offset then drives the update that produces the plan.
            Dim request As DRAVOLIOVirtualizationScrollRequest = controller.CreateScrollToIndexRequest(scenario.TargetIndex, New DRAVOLIOVirtualizationViewport(0.0F, scenario.ViewportExtentPx), DRAVOLIOVirtualizationAlignment.Start)
            Dim plan As DRAVOLIOVirtualizationRealizationPlan = controller.Update(New DRAVOLIOVirtualizationViewport(request.TargetOffsetPx, scenario.ViewportExtentPx))

            If scenario.Id = "fast-scroll" Then
                ' Eight jumps of 333 estimated extents each; with a 20 px estimate they land at
                ' 6660, 13320 and so on up to 53280 px.
                Dim [step] As Single = scenario.EstimatedItemExtentPx * 333.0F
                For i = 1 To 8
                    controller.Update(New DRAVOLIOVirtualizationViewport([step] * i, scenario.ViewportExtentPx))
                Next
                ' The request is issued again after the jumps, so the final plan reflects
                ' returning to the target from far away.
                request = controller.CreateScrollToIndexRequest(scenario.TargetIndex, New DRAVOLIOVirtualizationViewport(0.0F, scenario.ViewportExtentPx), DRAVOLIOVirtualizationAlignment.Start)
                plan = controller.Update(New DRAVOLIOVirtualizationViewport(request.TargetOffsetPx, scenario.ViewportExtentPx))
            ElseIf scenario.Id = "resize" Then
                ' Halves the viewport at the same offset, then restores it, so the kept plan comes
                ' from the restored size.
                plan = controller.Update(New DRAVOLIOVirtualizationViewport(request.TargetOffsetPx, scenario.ViewportExtentPx * 0.5F))
                plan = controller.Update(New DRAVOLIOVirtualizationViewport(request.TargetOffsetPx, scenario.ViewportExtentPx))
            ElseIf scenario.Id = "theme-dpi-invalidation" Then
                ' Baseline stamp with every revision set to 1 and the scenario's viewport extent.
                Dim previousStamp As DRAVOLIOVirtualizationEnvironmentStamp = DRAVOLIOVirtualizationEnvironmentStampBuilder.Create().WithThemeRevision(1).WithDpiRevision(1).WithDensityRevision(1).WithFontRevision(1).WithLocalizationRevision(1).WithRtlRevision(1).WithItemCollectionRevision(1).WithControlSizeRevision(1).WithViewportExtentPx(scenario.ViewportExtentPx).Build()
                ' Starts from the baseline and sets the theme revision to 2.
                Dim nextStamp As DRAVOLIOVirtualizationEnvironmentStamp = DRAVOLIOVirtualizationEnvironmentStampBuilder.FromStamp(previousStamp).WithThemeRevision(2).Build()
                ' The baseline is evaluated first so that the second evaluation is compared
                ' against a known previous stamp; reversing or dropping the first call changes
                ' what the coordinator sees.
                invalidationCoordinator.Evaluate(previousStamp, controller)
                invalidationCoordinator.Evaluate(nextStamp, controller)
                ' The request is rebuilt after the evaluations so it uses the controller state
                ' left by any invalidation.
                request = controller.CreateScrollToIndexRequest(scenario.TargetIndex, New DRAVOLIOVirtualizationViewport(0.0F, scenario.ViewportExtentPx), DRAVOLIOVirtualizationAlignment.Start)
                plan = controller.Update(New DRAVOLIOVirtualizationViewport(request.TargetOffsetPx, scenario.ViewportExtentPx))
            End If

            ' For target 900 this selects 895 to 900 and toggles 910; both ends are clamped to the
            ' item range.
            Dim selection As DRAVOLIOVirtualizationSelectionState = DRAVOLIOVirtualizationSelectionState.Empty(DRAVOLIOVirtualizationSelectionMode.Multiple) _
                .SelectRange(Math.Max(0, scenario.TargetIndex - 5), scenario.TargetIndex) _
                .Toggle(Math.Min(scenario.ItemCount - 1, scenario.TargetIndex + 10))
            ' If the selection lost the target, the result fails both checks but still carries the
            ' measurement diagnostics.
            If Not selection.Contains(scenario.TargetIndex) Then
                elapsedTimer.Stop()
                Return New DRAVOLIOVirtualizationBenchmarkResult(scenario, plan.RealizedCount, controller.DiagnosticsSnapshot.MeasurementCount, controller.DiagnosticsSnapshot.MeasurementRevision, elapsedTimer.ElapsedTicks, False, False, controller.DiagnosticsSnapshot)
            End If

            elapsedTimer.Stop()
            Dim diagnostics As DRAVOLIOVirtualizationDiagnosticsSnapshot = controller.DiagnosticsSnapshot
            ' Compares with the target clamped to the last item, the same clamp used for the third
            ' seeded measurement.
            Dim scrollToIndexPassed As Boolean = request IsNot Nothing AndAlso request.Index = Math.Min(scenario.ItemCount - 1, scenario.TargetIndex)
            ' Passes only when the final plan's range includes the clamped target, so the
            ' scenario's last update must leave the target realized.
            Dim rangeContainsTarget As Boolean = plan IsNot Nothing AndAlso plan.Range IsNot Nothing AndAlso plan.Range.Contains(Math.Min(scenario.ItemCount - 1, scenario.TargetIndex))
            ' A missing plan is reported as zero realized items instead of throwing.
            Return New DRAVOLIOVirtualizationBenchmarkResult(scenario, If(plan IsNot Nothing, plan.RealizedCount, 0), diagnostics.MeasurementCount, diagnostics.MeasurementRevision, elapsedTimer.ElapsedTicks, scrollToIndexPassed, rangeContainsTarget, diagnostics)
        End Function
    End Class
End Namespace
