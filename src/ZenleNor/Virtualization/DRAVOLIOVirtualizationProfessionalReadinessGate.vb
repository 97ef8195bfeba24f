' Turns benchmark results and consumer bindings into a readiness report of Error findings.
' Evaluate first normalizes both inputs, then runs the benchmark checks: summary readiness,
' required scenario ids, per-result pass state, measured variable extents and environment
' invalidation. It then runs the catalog checks: non-empty, at least one active or composed
' consumer, per-binding metadata and composed-child links. Every check appends findings instead of
' returning early, so one call reports all problems at once. EvaluateDefault feeds it the default
' benchmark run and the current consumer catalog.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Virtualization

#Region "Professional Readiness Gate"

    Friend NotInheritable Class DRAVOLIOVirtualizationProfessionalReadinessGate

        ''' <summary>
        ''' These are the finding codes. ConsumerMetadataCode is shared by several distinct binding
        ''' checks, so the message text, which ends with the binding id, is what tells those
        ''' findings apart.
        ''' </summary>
        Friend Const MissingBenchmarkCode As String = "DRAVOLIOVirtualizationProfessional.MissingBenchmark"
        Friend Const FailedBenchmarkCode As String = "DRAVOLIOVirtualizationProfessional.FailedBenchmark"
        Friend Const MissingVariableExtentCode As String = "DRAVOLIOVirtualizationProfessional.MissingVariableExtentReadiness"
        Friend Const MissingAutoInvalidationCode As String = "DRAVOLIOVirtualizationProfessional.MissingAutoInvalidation"
        Friend Const MissingBenchmarkSummaryCode As String = "DRAVOLIOVirtualizationProfessional.MissingBenchmarkSummary"
        Friend Const MissingActiveConsumerCode As String = "DRAVOLIOVirtualizationProfessional.MissingActiveSharedConsumer"
        Friend Const MissingComposedConsumerCode As String = "DRAVOLIOVirtualizationProfessional.MissingComposedSharedConsumer"
        Friend Const ConsumerMetadataCode As String = "DRAVOLIOVirtualizationProfessional.ConsumerMetadata"

        ''' <summary>
        ''' Each of these scenario ids must appear among the results, and each absent id produces
        ''' its own MissingBenchmark finding. The list has seven entries, the same as the commercial
        ''' proof's required scenario count.
        ''' </summary>
        Private Shared ReadOnly RequiredBenchmarkIds As IReadOnlyList(Of String) =
            New String() {
                "items-1000",
                "items-10000",
                "items-100000",
                "fast-scroll",
                "scroll-to-index",
                "resize",
                "theme-dpi-invalidation"
            }

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Evaluates shared virtualization benchmark and consumer metadata.
        ''' </summary>
        Friend Shared Function EvaluateDefault() As DRAVOLIOVirtualizationReadinessReport
            ' Each call runs the default benchmark suite anew rather than reusing an earlier run.
            Return Evaluate(DRAVOLIOVirtualizationBenchmarkSuite.RunDefault(), DRAVOLIOVirtualizationConsumerCatalog.GetCurrentConsumers())
        End Function

        Friend Shared Function Evaluate(
                results As IEnumerable(Of DRAVOLIOVirtualizationBenchmarkResult),
                bindings As IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding)) As DRAVOLIOVirtualizationReadinessReport

            ' A null sequence is treated as empty and null elements are dropped. This lets the
            ' later lambdas dereference each result and binding without null checks.
            Dim resultArray As DRAVOLIOVirtualizationBenchmarkResult() =
                If(results, Enumerable.Empty(Of DRAVOLIOVirtualizationBenchmarkResult)()).Where(Function(result) result IsNot Nothing).ToArray()
            Dim bindingArray As DRAVOLIOVirtualizationConsumerBinding() =
                If(bindings, Enumerable.Empty(Of DRAVOLIOVirtualizationConsumerBinding)()).Where(Function(binding) binding IsNot Nothing).ToArray()
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()

            ' The summary is built from the filtered results. This check is in addition to the
            ' finer-grained ones below, so a bad run can produce both this finding and specific
            ' ones.
            If Not DRAVOLIOVirtualizationBenchmarkSuite.Summarize(resultArray).IsCommercialProofReady Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(MissingBenchmarkSummaryCode, "Virtualization benchmark summary must prove 1k/10k/100k, bounded realization, variable extents, fast scroll, scroll-to-index, resize, and auto invalidation.", DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' Builds an ordinal set of scenario ids. Results without a scenario are skipped and
            ' duplicate ids collapse, so repeating one scenario cannot stand in for a missing one.
            Dim scenarioIds As New HashSet(Of String)(
                resultArray.Where(Function(result) result.Scenario IsNot Nothing).Select(Function(result) result.Scenario.Id),
                StringComparer.Ordinal)

            For Each requiredId As String In RequiredBenchmarkIds
                If Not scenarioIds.Contains(requiredId) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(MissingBenchmarkCode, "Missing virtualization benchmark scenario: " & requiredId, DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next

            ' Every failing result yields its own finding, labelled unknown when the result has no
            ' scenario.
            For Each benchmarkResult As DRAVOLIOVirtualizationBenchmarkResult In resultArray
                If Not benchmarkResult.Passed Then
                    Dim scenarioId As String = If(benchmarkResult.Scenario IsNot Nothing, benchmarkResult.Scenario.Id, "unknown")
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(FailedBenchmarkCode, "Virtualization benchmark did not meet bounded realization/correctness requirements: " & scenarioId, DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next

            ' At least one result must use EstimatedWithMeasuredOverrides and report a
            ' MeasurementRevision above zero. A matching result with revision 0 does not count.
            If Not resultArray.Any(Function(result) result.Scenario IsNot Nothing AndAlso
                                       result.Scenario.ExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides AndAlso
                                       result.MeasurementRevision > 0) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(MissingVariableExtentCode, "Virtualization benchmarks must prove measured variable extent readiness.", DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' Only the theme-dpi-invalidation result counts here, and its diagnostics must show a
            ' nonzero last invalidation reason. Having the scenario id alone is not enough.
            If Not resultArray.Any(Function(result) result.Scenario IsNot Nothing AndAlso
                                       result.Scenario.Id = "theme-dpi-invalidation" AndAlso
                                       result.Diagnostics IsNot Nothing AndAlso
                                       result.Diagnostics.LastInvalidationReason <> 0) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(MissingAutoInvalidationCode, "Virtualization benchmarks must prove automatic environment invalidation.", DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' An empty catalog produces this finding and, from the next check, a missing-consumer
            ' finding as well.
            If bindingArray.Length = 0 Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(ConsumerMetadataCode, "Virtualization heavy-consumer metadata must not be empty.", DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            If Not bindingArray.Any(Function(binding) binding.IsActiveOrComposedSharedControllerConsumer) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(MissingActiveConsumerCode, "Virtualization catalog must record at least one active or composed shared-controller consumer before further consumer expansion.", DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' The set is built once before the loop from all bindings, so a composed consumer may
            ' name children that appear after it in the list.
            Dim activeConsumerIds As New HashSet(Of String)(
                bindingArray.Where(Function(binding) binding.IsActiveOrComposedSharedControllerConsumer).Select(Function(binding) binding.Id),
                StringComparer.Ordinal)

            For Each consumerBinding As DRAVOLIOVirtualizationConsumerBinding In bindingArray
                ' Applies the same Enum.IsDefined test as the options gate to each binding's
                ' strategy.
                If Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationExtentStrategy), consumerBinding.ExtentStrategy) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(ConsumerMetadataCode, "Virtualization consumer binding has undefined extent strategy: " & consumerBinding.Id, DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                If Not consumerBinding.RequiresAutoInvalidationCoordinator Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(ConsumerMetadataCode, "Virtualization consumer binding must require the auto invalidation coordinator: " & consumerBinding.Id, DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                ' A binding that consumes the shared controller must be in the active or composed
                ' stage; any other stage is flagged.
                If consumerBinding.ConsumesSharedController AndAlso
                    consumerBinding.Stage <> DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer AndAlso
                    consumerBinding.Stage <> DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(ConsumerMetadataCode, "Virtualization shared-controller consumer must use the active or composed integration stage: " & consumerBinding.Id, DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                ' Composed bindings get two checks: the composed flag must agree with the stage,
                ' and each child id must belong to an active or composed binding. For example, a
                ' binding composed through DRAVOLIOTreeView and DRAVOLIOListView, with the list
                ' view not active, gets one finding ending in -> DRAVOLIOListView.
                If consumerBinding.Stage = DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer Then
                    If Not consumerBinding.IsComposedSharedControllerConsumer Then
                        findings.Add(New DRAVOLIOVirtualizationReadinessFinding(MissingComposedConsumerCode, "Composed virtualization consumer must name official child consumers: " & consumerBinding.Id, DRAVOLIOVirtualizationFindingSeverity.Error))
                    End If

                    For Each childId As String In consumerBinding.ComposedThroughConsumerIds
                        If Not activeConsumerIds.Contains(childId) Then
                            findings.Add(New DRAVOLIOVirtualizationReadinessFinding(MissingComposedConsumerCode, "Composed virtualization consumer depends on a child that is not an active shared-controller consumer: " & consumerBinding.Id & " -> " & childId, DRAVOLIOVirtualizationFindingSeverity.Error))
                        End If
                    Next
                End If
            Next

            ' Item count, extent and overscan come from the first filtered result's scenario, or 0
            ' when there is none, so reordering the results changes these values. The strategy is
            ' always EstimatedWithMeasuredOverrides.
            Return New DRAVOLIOVirtualizationReadinessReport(
                If(resultArray.Length > 0 AndAlso resultArray(0).Scenario IsNot Nothing, resultArray(0).Scenario.ItemCount, 0),
                If(resultArray.Length > 0 AndAlso resultArray(0).Scenario IsNot Nothing, resultArray(0).Scenario.EstimatedItemExtentPx, 0.0F),
                If(resultArray.Length > 0 AndAlso resultArray(0).Scenario IsNot Nothing, resultArray(0).Scenario.OverscanItemCount, 0),
                findings,
                DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)
        End Function

    End Class

#End Region

End Namespace
