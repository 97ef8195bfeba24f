' Decides whether virtualization is ready for commercial lockdown by combining three inputs: a
' benchmark summary, a consumer integration report and a professional readiness report. The gate
' class gathers these inputs, reusing one benchmark run for both the summary and the readiness
' report, and wraps them in the report class without judging them. All verdicts are computed in
' the report's read-only properties each time they are read, and each property guards against a
' null input. IsReadyForCommercialLockdown is true only when every individual proof property is
' true.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Virtualization

#Region "Commercial Proof Gate"

    Friend NotInheritable Class DRAVOLIOVirtualizationCommercialProofReport

        ''' <summary>
        ''' These are the thresholds for the proofs below. The required shared-consumer count (7)
        ''' equals the active count (6) plus the composed count (1). The scenario count equals the
        ''' number of required benchmark ids in the professional readiness gate.
        ''' </summary>
        Friend Const RequiredBenchmarkScenarioCountValue As Integer = 7
        Friend Const RequiredMaxLogicalItemCountValue As Integer = 100000
        Friend Const RequiredActiveSharedControllerConsumersValue As Integer = 6
        Friend Const RequiredComposedSharedControllerConsumersValue As Integer = 1
        Friend Const RequiredSharedControllerConsumersValue As Integer = 7

        ''' <summary>
        ''' Inputs are stored as given, nulls included. Nothing is evaluated here, so the proof
        ''' properties reflect the inputs' state whenever they are read.
        ''' </summary>
        Friend Sub New(
            benchmarkSummary As DRAVOLIOVirtualizationBenchmarkSummary,
            integrationReport As DRAVOLIOVirtualizationIntegrationReport,
            professionalReadinessReport As DRAVOLIOVirtualizationReadinessReport)

            Me.BenchmarkSummary = benchmarkSummary
            Me.IntegrationReport = integrationReport
            Me.ProfessionalReadinessReport = professionalReadinessReport
        End Sub

        Friend ReadOnly Property BenchmarkSummary As DRAVOLIOVirtualizationBenchmarkSummary

        Friend ReadOnly Property IntegrationReport As DRAVOLIOVirtualizationIntegrationReport

        Friend ReadOnly Property ProfessionalReadinessReport As DRAVOLIOVirtualizationReadinessReport

        ''' <summary>
        ''' These instance accessors expose the shared constants, so a holder of the report can see
        ''' the thresholds it is judged against.
        ''' </summary>
        Friend ReadOnly Property RequiredBenchmarkScenarioCount As Integer
            Get
                Return RequiredBenchmarkScenarioCountValue
            End Get
        End Property

        Friend ReadOnly Property RequiredMaxLogicalItemCount As Integer
            Get
                Return RequiredMaxLogicalItemCountValue
            End Get
        End Property

        Friend ReadOnly Property RequiredActiveSharedControllerConsumers As Integer
            Get
                Return RequiredActiveSharedControllerConsumersValue
            End Get
        End Property

        Friend ReadOnly Property RequiredComposedSharedControllerConsumers As Integer
            Get
                Return RequiredComposedSharedControllerConsumersValue
            End Get
        End Property

        Friend ReadOnly Property RequiredSharedControllerConsumers As Integer
            Get
                Return RequiredSharedControllerConsumersValue
            End Get
        End Property

        Friend ReadOnly Property BenchmarkProofReady As Boolean
            Get
                ' Needs the summary's own readiness flag and both thresholds. A summary flagged
                ' ready but with only 6 scenarios, or with a largest run of 10000 items, still
                ' fails.
                Return Nothing IsNot BenchmarkSummary AndAlso
                    BenchmarkSummary.IsCommercialProofReady AndAlso
                    BenchmarkSummary.ScenarioCount >= RequiredBenchmarkScenarioCountValue AndAlso
                    BenchmarkSummary.MaxLogicalItemCount >= RequiredMaxLogicalItemCountValue
            End Get
        End Property

        Friend ReadOnly Property ConsumerIntegrationReady As Boolean
            Get
                ' Besides the report's own ReadyForDataGridFoundation flag, all three consumer
                ' counts must be at or above their minimums.
                Return Nothing IsNot IntegrationReport AndAlso
                    IntegrationReport.ReadyForDataGridFoundation AndAlso
                    IntegrationReport.ActiveSharedControllerConsumerCount >= RequiredActiveSharedControllerConsumersValue AndAlso
                    IntegrationReport.ComposedSharedControllerConsumerCount >= RequiredComposedSharedControllerConsumersValue AndAlso
                    IntegrationReport.SharedControllerConsumerCount >= RequiredSharedControllerConsumersValue
            End Get
        End Property

        Friend ReadOnly Property ProfessionalReadinessReady As Boolean
            Get
                Return Nothing IsNot ProfessionalReadinessReport AndAlso ProfessionalReadinessReport.IsReady
            End Get
        End Property

        Friend ReadOnly Property AllBindingsRequireInvalidationAndBoundaryAudit As Boolean
            Get
                ' The Count > 0 test is needed because All returns True on an empty sequence.
                ' Without it, a report with no bindings would pass this audit.
                Return IntegrationReport IsNot Nothing AndAlso IntegrationReport.Bindings IsNot Nothing AndAlso
                    IntegrationReport.Bindings.Count > 0 AndAlso IntegrationReport.Bindings.All(
                        Function(binding) binding.RequiresAutoInvalidationCoordinator AndAlso
                            binding.RequiresConsumerBoundaryAudit)
            End Get
        End Property

        Friend ReadOnly Property HasHierarchicalTreeProof As Boolean
            Get
                ' Ids are compared ordinally, so case must match exactly. The binding must both
                ' consume the shared controller and use the hierarchical projection strategy.
                Return IntegrationReport IsNot Nothing AndAlso IntegrationReport.Bindings IsNot Nothing AndAlso
                    IntegrationReport.Bindings.Any(Function(binding) String.Equals(binding.Id, "DRAVOLIOTreeView", StringComparison.Ordinal) AndAlso
                        binding.ConsumesSharedController AndAlso
                        binding.ExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.HierarchicalVisibleProjection)
            End Get
        End Property

        Friend ReadOnly Property HasTileGridProof As Boolean
            Get
                ' Follows the same pattern as the tree proof, for the tile box binding with
                ' measured tile-grid cells.
                Return IntegrationReport IsNot Nothing AndAlso IntegrationReport.Bindings IsNot Nothing AndAlso
                    IntegrationReport.Bindings.Any(Function(binding) String.Equals(binding.Id, "DRAVOLIOTileBox", StringComparison.Ordinal) AndAlso
                        binding.ConsumesSharedController AndAlso
                        binding.ExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.TileGridMeasuredCells)
            End Get
        End Property

        ''' <summary>
        ''' The file explorer must list both DRAVOLIOTreeView and DRAVOLIOListView among the consumers it is
        ''' composed through. If either is absent, the proof fails.
        ''' </summary>
        Friend ReadOnly Property HasComposedFileExplorerProof As Boolean
            Get
                ' Both the stage value and the IsComposedSharedControllerConsumer flag must agree
                ' before the child ids are checked.
                Return IntegrationReport IsNot Nothing AndAlso IntegrationReport.Bindings IsNot Nothing AndAlso
                    IntegrationReport.Bindings.Any(Function(binding) String.Equals(binding.Id, "DRAVOLIOFileExplorerView", StringComparison.Ordinal) AndAlso
                        binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer AndAlso
                        binding.IsComposedSharedControllerConsumer AndAlso
                        binding.ComposedThroughConsumerIds.Contains("DRAVOLIOTreeView") AndAlso
                        binding.ComposedThroughConsumerIds.Contains("DRAVOLIOListView"))
            End Get
        End Property

        Friend ReadOnly Property IsReadyForCommercialLockdown As Boolean
            Get
                ' AndAlso short-circuits, so later proofs are not evaluated once one fails. The
                ' result is the conjunction of all seven proofs.
                Return BenchmarkProofReady AndAlso
                    ConsumerIntegrationReady AndAlso
                    ProfessionalReadinessReady AndAlso
                    AllBindingsRequireInvalidationAndBoundaryAudit AndAlso
                    HasHierarchicalTreeProof AndAlso
                    HasTileGridProof AndAlso
                    HasComposedFileExplorerProof
            End Get
        End Property

        Friend ReadOnly Property CommercialProofLabel As String
            Get
                ' Returns fixed text whether or not the proof passes. Its figures echo the
                ' item-count and consumer thresholds above.
                Return "Virtualization commercial proof: 100k benchmark, bounded realization, 6 active shared-controller consumers, 1 composed FileExplorer consumer."
            End Get
        End Property

    End Class

    Friend NotInheritable Class DRAVOLIOVirtualizationCommercialProofGate

        ''' <summary>
        ''' The private constructor means only the shared functions are used.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function EvaluateDefault() As DRAVOLIOVirtualizationCommercialProofReport
            ' The same result list feeds both the summary and the professional readiness
            ' evaluation, so both judge one benchmark run rather than two.
            Dim results As IReadOnlyList(Of DRAVOLIOVirtualizationBenchmarkResult) = DRAVOLIOVirtualizationBenchmarkSuite.RunDefault()
            Dim benchmarkSummary As DRAVOLIOVirtualizationBenchmarkSummary = DRAVOLIOVirtualizationBenchmarkSuite.Summarize(results)
            Dim integrationReport As DRAVOLIOVirtualizationIntegrationReport = DRAVOLIOVirtualizationIntegrationGate.EvaluateCurrentConsumers()
            ' Readiness is evaluated against the consumer catalog directly, while the integration
            ' report comes from its own gate, so the two are evaluated separately.
            Dim professionalReadinessReport As DRAVOLIOVirtualizationReadinessReport = DRAVOLIOVirtualizationProfessionalReadinessGate.Evaluate(results, DRAVOLIOVirtualizationConsumerCatalog.GetCurrentConsumers())
            Return Evaluate(benchmarkSummary, integrationReport, professionalReadinessReport)
        End Function

        ''' <summary>
        ''' Performs no checks and only packages the three inputs, so callers can supply reports
        ''' built elsewhere.
        ''' </summary>
        Friend Shared Function Evaluate(
            benchmarkSummary As DRAVOLIOVirtualizationBenchmarkSummary,
            integrationReport As DRAVOLIOVirtualizationIntegrationReport,
            professionalReadinessReport As DRAVOLIOVirtualizationReadinessReport) As DRAVOLIOVirtualizationCommercialProofReport

            Return New DRAVOLIOVirtualizationCommercialProofReport(
                benchmarkSummary,
                integrationReport,
                professionalReadinessReport)
        End Function

    End Class

#End Region

End Namespace
