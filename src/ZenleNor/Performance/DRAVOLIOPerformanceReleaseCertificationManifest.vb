' Turns a commercial readiness decision into a release certification record. CreateFromDecision
' resolves a certification status from the decision's blocker and evidence checks, chooses a fixed
' summary sentence for it, and attaches fixed lists of seven gate names and seven report names.
' The derived properties read the wrapped decision again, so certification and blocker answers
' follow the decision's flags and not the stored status alone. The governance closure manifest
' wraps an instance and reads HasCompleteGovernanceChain and HasReleaseBlocker.
Namespace ZenleNor.Performance

Friend NotInheritable Class DRAVOLIOPerformanceReleaseCertificationManifest
    ''' <summary>
    ''' Read-only wrappers over normalized copies that hold trimmed, non-blank names, keeping the
    ''' first occurrence of each.
    ''' </summary>
    Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
    Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)

    Friend Sub New(status As DRAVOLIOPerformanceReleaseCertificationStatus, decision As DRAVOLIOPerformanceCommercialReadinessDecision, certificationName As String, manifestId As String, requiredGateNames As IEnumerable(Of String), evidenceReportNames As IEnumerable(Of String), summary As String)
        ' The chain and blocker checks dereference the decision, so a null decision is rejected at
        ' construction.
        If decision Is Nothing Then Throw New ArgumentNullException(NameOf(decision))

        Me.Status = status
        Me.Decision = decision
        Me.CertificationName = NormalizeText(certificationName)
        Me.ManifestId = NormalizeText(manifestId)
        _requiredGateNames = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
        _evidenceReportNames = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))
        Me.Summary = NormalizeText(summary)
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOPerformanceReleaseCertificationStatus
    Friend ReadOnly Property Decision As DRAVOLIOPerformanceCommercialReadinessDecision
    Friend ReadOnly Property CertificationName As String
    Friend ReadOnly Property ManifestId As String
    Friend ReadOnly Property Summary As String
    Friend ReadOnly Property RequiredGateNames As IReadOnlyList(Of String)
        Get
            Return _requiredGateNames
        End Get
    End Property
    Friend ReadOnly Property EvidenceReportNames As IReadOnlyList(Of String)
        Get
            Return _evidenceReportNames
        End Get
    End Property

    Friend ReadOnly Property HasCompleteGovernanceChain As Boolean
        Get
            ' Each list needs at least seven names, which matches the factory's seven. The
            ' decision must also report complete evidence, so a decision with zero scenes leaves
            ' the chain incomplete however the names are filled.
            Return Not String.IsNullOrWhiteSpace(CertificationName) AndAlso Not String.IsNullOrWhiteSpace(ManifestId) AndAlso RequiredGateNames.Count >= 7 AndAlso EvidenceReportNames.Count >= 7 AndAlso Decision.IsEvidenceComplete
        End Get
    End Property

    Friend ReadOnly Property IsCertified As Boolean
        Get
            ' A Certified status alone is not enough: a blank name or id, or fewer than seven
            ' gates, makes this False.
            Return HasCompleteGovernanceChain AndAlso (Status = DRAVOLIOPerformanceReleaseCertificationStatus.Certified OrElse Status = DRAVOLIOPerformanceReleaseCertificationStatus.CertifiedWithMonitoring)
        End Get
    End Property

    Friend ReadOnly Property HasReleaseBlocker As Boolean
        Get
            ' Any blocker in the wrapped decision, or an incomplete chain, counts here regardless
            ' of the stored status.
            Return Status = DRAVOLIOPerformanceReleaseCertificationStatus.BlockedByRegression OrElse Status = DRAVOLIOPerformanceReleaseCertificationStatus.NotEvaluated OrElse Decision.HasRegressionBlocker OrElse Not HasCompleteGovernanceChain
        End Get
    End Property

    Friend Shared Function CreateFromDecision(decision As DRAVOLIOPerformanceCommercialReadinessDecision, certificationName As String) As DRAVOLIOPerformanceReleaseCertificationManifest
        If decision Is Nothing Then Throw New ArgumentNullException(NameOf(decision))

        Dim resolvedStatus = ResolveStatus(decision)
        Dim resolvedCertificationName = If(String.IsNullOrWhiteSpace(certificationName), "ZenleNor Performance Release Certification", certificationName.Trim())
        Dim manifestId = "DRAVOLIO-PERFORMANCE-RELEASE-CERTIFICATION-2026-06-18"
        Dim summary = ResolveSummary(resolvedStatus, decision)
        Return New DRAVOLIOPerformanceReleaseCertificationManifest(resolvedStatus, decision, resolvedCertificationName, manifestId, CreateRequiredGateNames(), CreateEvidenceReportNames(), summary)
    End Function

    Private Shared Function ResolveStatus(decision As DRAVOLIOPerformanceCommercialReadinessDecision) As DRAVOLIOPerformanceReleaseCertificationStatus
        ' NotEvaluated is tested before the blocker check because HasRegressionBlocker is also
        ' True for a NotEvaluated decision. This order yields IncompleteEvidence instead of
        ' BlockedByRegression.
        If decision.Status = DRAVOLIOPerformanceCommercialReadinessStatus.NotEvaluated Then Return DRAVOLIOPerformanceReleaseCertificationStatus.IncompleteEvidence
        If decision.HasRegressionBlocker Then Return DRAVOLIOPerformanceReleaseCertificationStatus.BlockedByRegression
        ' Past the blocker check, failures and missing contracts are zero and coverage is
        ' complete. This branch is therefore taken only when SceneCount is zero.
        If Not decision.IsEvidenceComplete Then Return DRAVOLIOPerformanceReleaseCertificationStatus.IncompleteEvidence
        ' Example: an unblocked decision with 5 scenes and TargetedRemediationRequiredCount 2
        ' certifies with monitoring; with a count of 0 it is plainly Certified.
        If decision.RequiresTargetedRemediation Then Return DRAVOLIOPerformanceReleaseCertificationStatus.CertifiedWithMonitoring
        Return DRAVOLIOPerformanceReleaseCertificationStatus.Certified
    End Function

    Private Shared Function ResolveSummary(status As DRAVOLIOPerformanceReleaseCertificationStatus, decision As DRAVOLIOPerformanceCommercialReadinessDecision) As String
        ' Unmatched statuses, including IncompleteEvidence and NotEvaluated, get the
        ' incomplete-chain sentence.
        Select Case status
            Case DRAVOLIOPerformanceReleaseCertificationStatus.Certified
                Return "The performance release evidence chain is complete, commercially ready, and free of regression blockers."
            Case DRAVOLIOPerformanceReleaseCertificationStatus.CertifiedWithMonitoring
                Return "The performance release evidence chain is complete and certified with measured remediation monitoring."
            Case DRAVOLIOPerformanceReleaseCertificationStatus.BlockedByRegression
                Return "The performance release cannot be certified because the readiness decision contains a regression blocker."
            Case Else
                Return "The performance release cannot be certified because the evidence chain is incomplete."
        End Select
    End Function

    Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
        ' Seven distinct entries, exactly the minimum HasCompleteGovernanceChain accepts. The
        ' closure manifest's list repeats these seven and adds an eighth.
        Return New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
            "tools/quality/Run-ZenleNorQuality.ps1 :: SystemStabilizationObservability", "tools/quality/Run-ZenleNorQuality.ps1 :: ConsumerPressureLockdown", "tools/quality/Run-ZenleNorQuality.ps1 :: BudgetMatrixScenarioHarness", "tools/quality/Run-ZenleNorQuality.ps1 :: RuntimeProofScenesRegressionGate",
            "tools/quality/Run-ZenleNorQuality.ps1 :: BaselineEvidenceTargetedRemediationGate", "tools/quality/Run-ZenleNorQuality.ps1 :: CommercialReadinessRegressionGovernance", "tools/quality/Run-ZenleNorQuality.ps1 :: ReleaseCertificationEvidenceManifest"
        })
    End Function

    Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
        ' Seven report names, again exactly at the required minimum.
        Return New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
            "DRAVOLIO_PERFORMANCE_SYSTEM_STABILIZATION_OBSERVABILITY_2026_06_18.md", "DRAVOLIO_PERFORMANCE_CONSUMER_PRESSURE_LOCKDOWN_2026_06_18.md",
            "DRAVOLIO_PERFORMANCE_BUDGET_MATRIX_SCENARIO_HARNESS_2026_06_18.md", "DRAVOLIO_PERFORMANCE_RUNTIME_PROOF_SCENES_REGRESSION_GATE_2026_06_18.md",
            "DRAVOLIO_PERFORMANCE_BASELINE_EVIDENCE_TARGETED_REMEDIATION_GATE_2026_06_18.md", "DRAVOLIO_PERFORMANCE_COMMERCIAL_READINESS_REGRESSION_GOVERNANCE_2026_06_18.md",
            "DRAVOLIO_PERFORMANCE_RELEASE_CERTIFICATION_EVIDENCE_MANIFEST_2026_06_18.md"
        })
    End Function

    Private Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Null input gives an empty list. Entries are trimmed, null or blank ones are dropped, and
    ''' later duplicates are skipped using a case-sensitive comparison.
    ''' </summary>
    Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
        Dim result As New List(Of String)
        If values Is Nothing Then Return result

        For Each value In values
            Dim normalized = NormalizeText(value)
            If normalized.Length > 0 AndAlso Not result.Contains(normalized) Then result.Add(normalized)
        Next

        Return result
    End Function
End Class

End Namespace
