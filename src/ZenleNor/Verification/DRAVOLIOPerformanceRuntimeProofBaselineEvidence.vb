' Turns a runtime proof report into a baseline report with one entry per usable scene result, and
' attaches a remediation contract to each entry. CreateFromProofReport first strips nulls from the
' supplied contracts. For each result it then resolves a verdict, where a missing scenario result
' or a recorded execution error forces Fail. It picks a contract in this order: the first supplied
' contract matching the scene's scenario and consumer kinds, else a generated not-required
' contract for passing scenes, else none. The baseline report then computes its own counts and
' readiness from these entries.
Imports ZenleNor.Performance

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofBaselineEvidence
        Private Sub New()
        End Sub

        ''' <summary>
        ''' With no supplied contracts, only passing scenes receive a contract, and that contract is
        ''' the generated not-required one.
        ''' </summary>
        Friend Shared Function CreateFromProofReport(report As DRAVOLIOPerformanceRuntimeProofReport) As DRAVOLIOPerformanceRuntimeProofBaselineReport
            Return CreateFromProofReport(report, Nothing)
        End Function

        Friend Shared Function CreateFromProofReport(
                report As DRAVOLIOPerformanceRuntimeProofReport,
                remediationContracts As IEnumerable(Of DRAVOLIOPerformanceTargetedRemediationContract)) As DRAVOLIOPerformanceRuntimeProofBaselineReport
            If report Is Nothing Then
                Throw New ArgumentNullException(NameOf(report))
            End If

            Dim remediations As List(Of DRAVOLIOPerformanceTargetedRemediationContract) = NormalizeRemediations(remediationContracts)
            Dim entries As New List(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry)()
            For Each result As DRAVOLIOPerformanceRuntimeProofSceneResult In report.Results
                ' Results without a scene are dropped rather than recorded as failures, so they
                ' are absent from the baseline and can make the report's scene coverage check
                ' fail.
                If result IsNot Nothing AndAlso result.Scene IsNot Nothing Then
                    Dim verdict As DRAVOLIOPerformanceScenarioVerdict = ResolveVerdict(result)
                    Dim message As String = result.Message
                    Dim remediation As DRAVOLIOPerformanceTargetedRemediationContract = ResolveRemediation(result.Scene, verdict, message, remediations)
                    entries.Add(New DRAVOLIOPerformanceRuntimeProofBaselineEntry(
                        result.Scene.Kind,
                        result.Scene.ScenarioKind,
                        result.Scene.ConsumerKind,
                        result.Scene.DisplayName,
                        result.Scene.OperationName,
                        verdict,
                        message,
                        remediation))
                End If
            Next

            Return New DRAVOLIOPerformanceRuntimeProofBaselineReport(entries)
        End Function

        Private Shared Function NormalizeRemediations(remediationContracts As IEnumerable(Of DRAVOLIOPerformanceTargetedRemediationContract)) As List(Of DRAVOLIOPerformanceTargetedRemediationContract)
            Dim remediations As New List(Of DRAVOLIOPerformanceTargetedRemediationContract)()
            If remediationContracts Is Nothing Then Return remediations

            For Each remediationContract As DRAVOLIOPerformanceTargetedRemediationContract In remediationContracts
                If remediationContract IsNot Nothing Then
                    remediations.Add(remediationContract)
                End If
            Next

            Return remediations
        End Function

        Private Shared Function ResolveVerdict(result As DRAVOLIOPerformanceRuntimeProofSceneResult) As DRAVOLIOPerformanceScenarioVerdict
            If result Is Nothing OrElse result.ScenarioResult Is Nothing Then
                Return DRAVOLIOPerformanceScenarioVerdict.Fail
            End If

            ' An execution error overrides whatever verdict the scenario result carries, so a
            ' scene whose run reported an error cannot pass.
            If result.ExecutionError.Length > 0 Then
                Return DRAVOLIOPerformanceScenarioVerdict.Fail
            End If

            Return result.ScenarioResult.Verdict
        End Function

        Private Shared Function ResolveRemediation(
                scene As DRAVOLIOPerformanceRuntimeProofScene,
                verdict As DRAVOLIOPerformanceScenarioVerdict,
                message As String,
                remediationContracts As IEnumerable(Of DRAVOLIOPerformanceTargetedRemediationContract)) As DRAVOLIOPerformanceTargetedRemediationContract
            If scene Is Nothing Then
                Return Nothing
            End If

            Dim explicitRemediation As DRAVOLIOPerformanceTargetedRemediationContract = Nothing
            If remediationContracts IsNot Nothing Then
                ' FirstOrDefault makes list order decide between duplicates: if two contracts
                ' match the same scenario and consumer kinds, the earlier one is used and the
                ' later one is ignored.
                explicitRemediation = remediationContracts.FirstOrDefault(
                    Function(contract As DRAVOLIOPerformanceTargetedRemediationContract)
                        Return contract IsNot Nothing AndAlso contract.Matches(scene.ScenarioKind, scene.ConsumerKind)
                    End Function)
            End If

            ' An explicit match is returned regardless of verdict, so a supplied contract replaces
            ' the generated not-required one even for a passing scene.
            If explicitRemediation IsNot Nothing Then
                Return explicitRemediation
            End If

            If verdict = DRAVOLIOPerformanceScenarioVerdict.Pass Then
                Return DRAVOLIOPerformanceTargetedRemediationContract.NotRequired(scene.ScenarioKind, scene.ConsumerKind, message)
            End If

            ' Warning and Fail scenes with no supplied contract get Nothing, which the entry
            ' reports as an incomplete decision and the report counts in
            ' MissingRemediationContractCount.
            Return Nothing
        End Function
    End Class
End Namespace
