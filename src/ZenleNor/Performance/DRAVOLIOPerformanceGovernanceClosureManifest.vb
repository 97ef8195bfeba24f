' Builds the final closure record on top of a release certification manifest. The factory resolves
' a closure status from the release manifest, chooses a fixed summary sentence for that status,
' and attaches fixed lists of eight gate names and eight report names. The derived properties then
' check the stored values again together with the wrapped release manifest. A closure therefore
' reads as closed only when its own name, id and lists are filled and the release manifest's
' governance chain is complete.
Namespace ZenleNor.Performance

Friend NotInheritable Class DRAVOLIOPerformanceGovernanceClosureManifest
    ''' <summary>
    ''' Both lists wrap fresh normalized copies in read-only collections, so later changes to the
    ''' caller's sequence do not reach them.
    ''' </summary>
    Private ReadOnly _requiredGateNames As IReadOnlyList(Of String)
    Private ReadOnly _evidenceReportNames As IReadOnlyList(Of String)

    Friend Sub New(status As DRAVOLIOPerformanceGovernanceClosureStatus, releaseManifest As DRAVOLIOPerformanceReleaseCertificationManifest, closureName As String, closureId As String, requiredGateNames As IEnumerable(Of String), evidenceReportNames As IEnumerable(Of String), summary As String)
        ' The chain and blocker checks read the release manifest directly, so a null manifest is
        ' rejected here rather than failing later.
        If releaseManifest Is Nothing Then Throw New ArgumentNullException(NameOf(releaseManifest))

        Me.Status = status
        Me.ReleaseManifest = releaseManifest
        Me.ClosureName = NormalizeText(closureName)
        Me.ClosureId = NormalizeText(closureId)
        _requiredGateNames = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(requiredGateNames))
        _evidenceReportNames = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeList(evidenceReportNames))
        Me.Summary = NormalizeText(summary)
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOPerformanceGovernanceClosureStatus
    Friend ReadOnly Property ReleaseManifest As DRAVOLIOPerformanceReleaseCertificationManifest
    Friend ReadOnly Property ClosureName As String
    Friend ReadOnly Property ClosureId As String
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

    Friend ReadOnly Property HasCompletePerformanceGovernanceChain As Boolean
        Get
            ' The thresholds equal the eight entries the factory supplies. NormalizeList drops
            ' blanks and duplicates, so a caller passing eight names with one repeated stores
            ' seven and fails this check.
            Return Not String.IsNullOrWhiteSpace(ClosureName) AndAlso Not String.IsNullOrWhiteSpace(ClosureId) AndAlso RequiredGateNames.Count >= 8 AndAlso EvidenceReportNames.Count >= 8 AndAlso ReleaseManifest.HasCompleteGovernanceChain
        End Get
    End Property

    Friend ReadOnly Property IsClosed As Boolean
        Get
            Return HasCompletePerformanceGovernanceChain AndAlso (Status = DRAVOLIOPerformanceGovernanceClosureStatus.Closed OrElse Status = DRAVOLIOPerformanceGovernanceClosureStatus.ClosedWithMonitoring)
        End Get
    End Property

    Friend ReadOnly Property HasClosureBlocker As Boolean
        Get
            ' A Closed status does not rule out a blocker: a blocked release manifest or an
            ' incomplete chain makes this True whatever status is stored.
            Return Status = DRAVOLIOPerformanceGovernanceClosureStatus.BlockedByReleaseCertification OrElse Status = DRAVOLIOPerformanceGovernanceClosureStatus.IncompleteGovernance OrElse ReleaseManifest.HasReleaseBlocker OrElse Not HasCompletePerformanceGovernanceChain
        End Get
    End Property

    Friend Shared Function CreateFromReleaseManifest(releaseManifest As DRAVOLIOPerformanceReleaseCertificationManifest, closureName As String) As DRAVOLIOPerformanceGovernanceClosureManifest
        If releaseManifest Is Nothing Then Throw New ArgumentNullException(NameOf(releaseManifest))

        ' Status is resolved first because the summary sentence is chosen from the resolved status
        ' alone.
        Dim resolvedStatus = ResolveStatus(releaseManifest)
        ' A null or blank name falls back to the default; any other name is trimmed.
        Dim resolvedClosureName = If(String.IsNullOrWhiteSpace(closureName), "ZenleNor Performance Final Closure Audit", closureName.Trim())
        Dim closureId = "DRAVOLIO-PERFORMANCE-FINAL-CLOSURE-2026-06-18"
        Dim summary = ResolveSummary(resolvedStatus, releaseManifest)
        Return New DRAVOLIOPerformanceGovernanceClosureManifest(resolvedStatus, releaseManifest, resolvedClosureName, closureId, CreateRequiredGateNames(), CreateEvidenceReportNames(), summary)
    End Function

    Private Shared Function ResolveStatus(releaseManifest As DRAVOLIOPerformanceReleaseCertificationManifest) As DRAVOLIOPerformanceGovernanceClosureStatus
        ' Order matters here. A NotEvaluated release also reports HasReleaseBlocker, so testing it
        ' first is what maps it to IncompleteGovernance instead of BlockedByReleaseCertification.
        If releaseManifest.Status = DRAVOLIOPerformanceReleaseCertificationStatus.NotEvaluated Then Return DRAVOLIOPerformanceGovernanceClosureStatus.IncompleteGovernance
        ' Example: a release left at IncompleteEvidence because its decision had zero scenes has
        ' an incomplete governance chain. HasReleaseBlocker is therefore True, and the closure
        ' becomes BlockedByReleaseCertification.
        If releaseManifest.HasReleaseBlocker Then Return DRAVOLIOPerformanceGovernanceClosureStatus.BlockedByReleaseCertification
        If Not releaseManifest.HasCompleteGovernanceChain Then Return DRAVOLIOPerformanceGovernanceClosureStatus.IncompleteGovernance

        ' With no blockers, monitoring carries over: CertifiedWithMonitoring maps to
        ' ClosedWithMonitoring, and every other status reaching this point maps to Closed.
        If releaseManifest.Status = DRAVOLIOPerformanceReleaseCertificationStatus.CertifiedWithMonitoring Then
            Return DRAVOLIOPerformanceGovernanceClosureStatus.ClosedWithMonitoring
        End If

        Return DRAVOLIOPerformanceGovernanceClosureStatus.Closed
    End Function

    Private Shared Function ResolveSummary(status As DRAVOLIOPerformanceGovernanceClosureStatus, releaseManifest As DRAVOLIOPerformanceReleaseCertificationManifest) As String
        ' IncompleteGovernance and any unmatched status fall to the last case.
        Select Case status
            Case DRAVOLIOPerformanceGovernanceClosureStatus.Closed
                Return "The performance governance chain is closed, certified, and free of release blockers."
            Case DRAVOLIOPerformanceGovernanceClosureStatus.ClosedWithMonitoring
                Return "The performance governance chain is closed with measured remediation monitoring."
            Case DRAVOLIOPerformanceGovernanceClosureStatus.BlockedByReleaseCertification
                Return "The performance governance chain is not closed because release certification is blocked."
            Case Else
                Return "The performance governance chain is not closed because required governance evidence is incomplete."
        End Select
    End Function

    Private Shared Function CreateRequiredGateNames() As IReadOnlyList(Of String)
        ' Eight distinct entries, exactly the minimum that HasCompletePerformanceGovernanceChain
        ' requires, so removing one prevents closure.
        Return New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
            "tools/quality/Run-ZenleNorQuality.ps1 :: SystemStabilizationObservability", "tools/quality/Run-ZenleNorQuality.ps1 :: ConsumerPressureLockdown", "tools/quality/Run-ZenleNorQuality.ps1 :: BudgetMatrixScenarioHarness", "tools/quality/Run-ZenleNorQuality.ps1 :: RuntimeProofScenesRegressionGate",
            "tools/quality/Run-ZenleNorQuality.ps1 :: BaselineEvidenceTargetedRemediationGate", "tools/quality/Run-ZenleNorQuality.ps1 :: CommercialReadinessRegressionGovernance", "tools/quality/Run-ZenleNorQuality.ps1 :: ReleaseCertificationEvidenceManifest", "tools/quality/Run-ZenleNorQuality.ps1 :: FinalClosureAuditDeadPathLockdown"
        })
    End Function

    Private Shared Function CreateEvidenceReportNames() As IReadOnlyList(Of String)
        ' Eight distinct report names, also exactly at the required minimum of eight.
        Return New ObjectModel.ReadOnlyCollection(Of String)(New List(Of String) From {
            "DRAVOLIO_PERFORMANCE_SYSTEM_STABILIZATION_OBSERVABILITY_2026_06_18.md", "DRAVOLIO_PERFORMANCE_CONSUMER_PRESSURE_LOCKDOWN_2026_06_18.md",
            "DRAVOLIO_PERFORMANCE_BUDGET_MATRIX_SCENARIO_HARNESS_2026_06_18.md", "DRAVOLIO_PERFORMANCE_RUNTIME_PROOF_SCENES_REGRESSION_GATE_2026_06_18.md",
            "DRAVOLIO_PERFORMANCE_BASELINE_EVIDENCE_TARGETED_REMEDIATION_GATE_2026_06_18.md", "DRAVOLIO_PERFORMANCE_COMMERCIAL_READINESS_REGRESSION_GOVERNANCE_2026_06_18.md",
            "DRAVOLIO_PERFORMANCE_RELEASE_CERTIFICATION_EVIDENCE_MANIFEST_2026_06_18.md", "DRAVOLIO_PERFORMANCE_FINAL_CLOSURE_AUDIT_DEAD_PATH_LOCKDOWN_2026_06_18.md"
        })
    End Function

    Private Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Null input yields an empty list. Each entry is trimmed, null or blank entries are dropped,
    ''' and only the first of any duplicates is kept, compared case-sensitively. Example: {" A ",
    ''' "A", "", "a"} becomes {"A", "a"}.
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
