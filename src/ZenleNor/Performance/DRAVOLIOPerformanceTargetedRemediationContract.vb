' Records, for one scenario and consumer pairing, whether performance remediation was needed and
' the text evidence behind that answer. There are three factories. NotRequired fills fixed
' explanation text and uses one proof string for both proofs, Required leaves the after-proof
' empty, and Verified takes both proofs. IsEvidenceComplete checks that the text expected for the
' status is present, while IsVerified and Matches let callers find and judge the contract for a
' pairing.
Namespace ZenleNor.Performance

Friend NotInheritable Class DRAVOLIOPerformanceTargetedRemediationContract
    ''' <summary>
    ''' All text is trimmed and null becomes empty, so whitespace-only input is stored empty and
    ''' fails the HasText checks.
    ''' </summary>
    Friend Sub New(scenarioKind As DRAVOLIOPerformanceScenarioKind, consumerKind As DRAVOLIOPerformanceConsumerKind, status As DRAVOLIOPerformanceTargetedRemediationStatus, measuredPressure As String, rootCause As String, changedOwnerSystem As String, proofBefore As String, proofAfter As String)
        Me.ScenarioKind = scenarioKind
        Me.ConsumerKind = consumerKind
        Me.Status = status
        Me.MeasuredPressure = NormalizeText(measuredPressure)
        Me.RootCause = NormalizeText(rootCause)
        Me.ChangedOwnerSystem = NormalizeText(changedOwnerSystem)
        Me.ProofBefore = NormalizeText(proofBefore)
        Me.ProofAfter = NormalizeText(proofAfter)
    End Sub

    Friend Shared Function NotRequired(scenarioKind As DRAVOLIOPerformanceScenarioKind, consumerKind As DRAVOLIOPerformanceConsumerKind, proofResult As String) As DRAVOLIOPerformanceTargetedRemediationContract
        ' The fixed sentences satisfy the other text checks. Evidence is complete only if
        ' proofResult has text and neither kind is None, since proofResult fills both proof
        ' fields.
        Return New DRAVOLIOPerformanceTargetedRemediationContract(scenarioKind, consumerKind, DRAVOLIOPerformanceTargetedRemediationStatus.NotRequired, "Scenario stayed inside budget.", "No remediation required.", "No owner-system change.", proofResult, proofResult)
    End Function

    Friend Shared Function Required(scenarioKind As DRAVOLIOPerformanceScenarioKind, consumerKind As DRAVOLIOPerformanceConsumerKind, measuredPressure As String, rootCause As String, changedOwnerSystem As String, proofBefore As String) As DRAVOLIOPerformanceTargetedRemediationContract
        ' An empty after-proof is acceptable under Required status, which needs only the
        ' before-proof.
        Return New DRAVOLIOPerformanceTargetedRemediationContract(scenarioKind, consumerKind, DRAVOLIOPerformanceTargetedRemediationStatus.Required, measuredPressure, rootCause, changedOwnerSystem, proofBefore, String.Empty)
    End Function

    Friend Shared Function Verified(scenarioKind As DRAVOLIOPerformanceScenarioKind, consumerKind As DRAVOLIOPerformanceConsumerKind, measuredPressure As String, rootCause As String, changedOwnerSystem As String, proofBefore As String, proofAfter As String) As DRAVOLIOPerformanceTargetedRemediationContract
        Return New DRAVOLIOPerformanceTargetedRemediationContract(scenarioKind, consumerKind, DRAVOLIOPerformanceTargetedRemediationStatus.Verified, measuredPressure, rootCause, changedOwnerSystem, proofBefore, proofAfter)
    End Function

    Friend ReadOnly Property ScenarioKind As DRAVOLIOPerformanceScenarioKind
    Friend ReadOnly Property ConsumerKind As DRAVOLIOPerformanceConsumerKind
    Friend ReadOnly Property Status As DRAVOLIOPerformanceTargetedRemediationStatus
    Friend ReadOnly Property MeasuredPressure As String
    Friend ReadOnly Property RootCause As String
    Friend ReadOnly Property ChangedOwnerSystem As String
    Friend ReadOnly Property ProofBefore As String
    Friend ReadOnly Property ProofAfter As String

    Friend ReadOnly Property IsRequired As Boolean
        Get
            ' True for Required, Verified and any other status except NotRequired.
            Return Status <> DRAVOLIOPerformanceTargetedRemediationStatus.NotRequired
        End Get
    End Property

    Friend ReadOnly Property IsEvidenceComplete As Boolean
        Get
            ' A kind of None fails before any text is examined.
            If ScenarioKind = DRAVOLIOPerformanceScenarioKind.None Then Return False
            If ConsumerKind = DRAVOLIOPerformanceConsumerKind.None Then Return False
            If Not HasText(MeasuredPressure) Then Return False
            If Not HasText(RootCause) Then Return False
            If Not HasText(ChangedOwnerSystem) Then Return False
            If Status = DRAVOLIOPerformanceTargetedRemediationStatus.NotRequired Then Return HasText(ProofBefore) AndAlso HasText(ProofAfter)
            If Not HasText(ProofBefore) Then Return False
            If Status = DRAVOLIOPerformanceTargetedRemediationStatus.Verified AndAlso Not HasText(ProofAfter) Then Return False
            Return True
        End Get
    End Property

    Friend ReadOnly Property IsVerified As Boolean
        Get
            Return Status = DRAVOLIOPerformanceTargetedRemediationStatus.Verified AndAlso IsEvidenceComplete
        End Get
    End Property

    Friend Function Matches(expectedScenarioKind As DRAVOLIOPerformanceScenarioKind, expectedConsumerKind As DRAVOLIOPerformanceConsumerKind) As Boolean
        ' Both kinds must match exactly, and None is compared like any other value.
        Return ScenarioKind = expectedScenarioKind AndAlso ConsumerKind = expectedConsumerKind
    End Function

    Private Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    Private Shared Function HasText(value As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value)
    End Function
End Class

End Namespace
