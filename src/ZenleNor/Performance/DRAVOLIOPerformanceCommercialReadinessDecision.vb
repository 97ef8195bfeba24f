' Holds one readiness verdict for a set of performance scenes as a status plus immutable counts
' and flags. It derives yes/no answers from these values, and the release certification manifest
' reads those answers to choose its own status.
Namespace ZenleNor.Performance

Friend NotInheritable Class DRAVOLIOPerformanceCommercialReadinessDecision
    Friend Sub New(status As DRAVOLIOPerformanceCommercialReadinessStatus, sceneCount As Integer, passedCount As Integer, warningCount As Integer, failedCount As Integer, targetedRemediationRequiredCount As Integer, missingRemediationContractCount As Integer, hasCompleteSceneCoverage As Boolean, readyForCommercialBaseline As Boolean, summary As String)
        Me.Status = status
        ' Each count is clamped at zero when the object is built, so a caller passing -3 stores 0
        ' and the checks below never see a negative value.
        Me.SceneCount = Math.Max(0, sceneCount)
        Me.PassedCount = Math.Max(0, passedCount)
        Me.WarningCount = Math.Max(0, warningCount)
        Me.FailedCount = Math.Max(0, failedCount)
        Me.TargetedRemediationRequiredCount = Math.Max(0, targetedRemediationRequiredCount)
        Me.MissingRemediationContractCount = Math.Max(0, missingRemediationContractCount)
        Me.HasCompleteSceneCoverage = hasCompleteSceneCoverage
        Me.ReadyForCommercialBaseline = readyForCommercialBaseline
        Me.Summary = NormalizeText(summary)
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOPerformanceCommercialReadinessStatus
    Friend ReadOnly Property SceneCount As Integer
    Friend ReadOnly Property PassedCount As Integer
    Friend ReadOnly Property WarningCount As Integer
    Friend ReadOnly Property FailedCount As Integer
    Friend ReadOnly Property TargetedRemediationRequiredCount As Integer
    Friend ReadOnly Property MissingRemediationContractCount As Integer
    Friend ReadOnly Property HasCompleteSceneCoverage As Boolean
    Friend ReadOnly Property ReadyForCommercialBaseline As Boolean
    Friend ReadOnly Property Summary As String

    Friend ReadOnly Property IsCommerciallyReady As Boolean
        Get
            ' The flag and one of the two ready statuses must both hold, so a Ready status with
            ' ReadyForCommercialBaseline False still answers False.
            Return ReadyForCommercialBaseline AndAlso (Status = DRAVOLIOPerformanceCommercialReadinessStatus.Ready OrElse Status = DRAVOLIOPerformanceCommercialReadinessStatus.ReadyWithMonitoredRemediation)
        End Get
    End Property

    Friend ReadOnly Property HasRegressionBlocker As Boolean
        Get
            ' Any one condition is enough to block: a single failed scene, a missing remediation
            ' contract, incomplete coverage, or a NotEvaluated status. This holds even when the
            ' stored status reads Ready.
            Return Status = DRAVOLIOPerformanceCommercialReadinessStatus.BlockedByRegression OrElse Status = DRAVOLIOPerformanceCommercialReadinessStatus.NotEvaluated OrElse FailedCount > 0 OrElse MissingRemediationContractCount > 0 OrElse Not HasCompleteSceneCoverage
        End Get
    End Property

    Friend ReadOnly Property RequiresTargetedRemediation As Boolean
        Get
            Return TargetedRemediationRequiredCount > 0
        End Get
    End Property

    Friend ReadOnly Property IsEvidenceComplete As Boolean
        Get
            ' Zero scenes count as incomplete evidence even when coverage is complete and no
            ' contracts are missing.
            Return SceneCount > 0 AndAlso HasCompleteSceneCoverage AndAlso MissingRemediationContractCount = 0
        End Get
    End Property

    Private Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function
End Class

End Namespace
