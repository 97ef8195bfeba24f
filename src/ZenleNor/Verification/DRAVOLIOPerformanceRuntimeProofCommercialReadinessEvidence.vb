Imports ZenleNor.Performance

Namespace ZenleNor.Verification
    ''' <summary>
    ''' Turns a runtime-proof baseline report into a commercial readiness decision. The class holds
    ''' no state.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofCommercialReadinessEvidence
        ''' <summary>
        ''' The private constructor means no instances can be made, so callers use only the shared
        ''' functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Resolves the status first, picks the summary from that status, then copies the report's
        ''' counts and flags unchanged into the decision. Example: 5 scenes, complete coverage, 0
        ''' failed, 0 missing contracts and 2 warnings gives ReadyWithMonitoredRemediation and its
        ''' matching summary.
        ''' </summary>
        Friend Shared Function CreateFromBaselineReport(
                report As DRAVOLIOPerformanceRuntimeProofBaselineReport) As DRAVOLIOPerformanceCommercialReadinessDecision
            ' A null report is rejected before ResolveStatus reads any of its properties.
            If report Is Nothing Then
                Throw New ArgumentNullException(NameOf(report))
            End If

            Dim status As DRAVOLIOPerformanceCommercialReadinessStatus = ResolveStatus(report)
            Dim summary As String = ResolveSummary(report, status)
            ' ReadyForCommercialBaseline is passed through as the report holds it and is not
            ' derived from the status resolved above.
            Return New DRAVOLIOPerformanceCommercialReadinessDecision(
                status,
                report.SceneCount,
                report.PassedCount,
                report.WarningCount,
                report.FailedCount,
                report.TargetedRemediationRequiredCount,
                report.MissingRemediationContractCount,
                report.HasCompleteSceneCoverage,
                report.ReadyForCommercialBaseline,
                summary)
        End Function

        ''' <summary>
        ''' The order of checks matters. An empty report is IncompleteEvidence. Failures or missing
        ''' decisions then block, before coverage is checked, so a partial run with a failure
        ''' reports BlockedByRegression rather than IncompleteEvidence.
        ''' </summary>
        Private Shared Function ResolveStatus(report As DRAVOLIOPerformanceRuntimeProofBaselineReport) As DRAVOLIOPerformanceCommercialReadinessStatus
            ' A zero or negative scene count means no evidence. This returns before failures are
            ' read, so an empty report that has failures still reports IncompleteEvidence.
            If report.SceneCount <= 0 Then Return DRAVOLIOPerformanceCommercialReadinessStatus.IncompleteEvidence
            If report.FailedCount > 0 OrElse report.MissingRemediationContractCount > 0 Then
                Return DRAVOLIOPerformanceCommercialReadinessStatus.BlockedByRegression
            End If
            ' Reached only when nothing failed and no remediation contract is missing.
            If Not report.HasCompleteSceneCoverage Then Return DRAVOLIOPerformanceCommercialReadinessStatus.IncompleteEvidence
            ' Once failures are excluded, required remediation can only come from warnings. These
            ' lower the verdict to monitored readiness instead of blocking it.
            If report.WarningCount > 0 OrElse report.TargetedRemediationRequiredCount > 0 Then
                Return DRAVOLIOPerformanceCommercialReadinessStatus.ReadyWithMonitoredRemediation
            End If
            ' Ready needs at least one scene, complete coverage, and the failed, missing-contract,
            ' warning and targeted-remediation counts all at zero.
            Return DRAVOLIOPerformanceCommercialReadinessStatus.Ready
        End Function

        ''' <summary>
        ''' Returns one fixed sentence per status. The report argument is never read, so the text
        ''' carries no counts.
        ''' </summary>
        Private Shared Function ResolveSummary(
                report As DRAVOLIOPerformanceRuntimeProofBaselineReport,
                status As DRAVOLIOPerformanceCommercialReadinessStatus) As String
            Select Case status
                Case DRAVOLIOPerformanceCommercialReadinessStatus.Ready
                    Return "All official performance proof scenes passed and the baseline evidence is commercially ready."
                Case DRAVOLIOPerformanceCommercialReadinessStatus.ReadyWithMonitoredRemediation
                    Return "The baseline is commercially ready with measured remediation decisions that remain under monitored governance."
                Case DRAVOLIOPerformanceCommercialReadinessStatus.BlockedByRegression
                    Return "Performance readiness is blocked by a failed proof row or by a missing measured remediation contract."
                ' Covers IncompleteEvidence and any other status value.
                Case Else
                    Return "Performance readiness is incomplete because the official proof-scene coverage is missing or incomplete."
            End Select
        End Function
    End Class
End Namespace
