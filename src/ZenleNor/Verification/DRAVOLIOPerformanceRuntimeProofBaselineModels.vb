' Holds the immutable baseline data: one entry per scene with its verdict, message and remediation
' contract, and a report that snapshots the non-null entries. The report derives its totals and
' coverage flag once, in its constructor. Each entry judges whether its own remediation decision
' is complete. The report tallies those judgements and separately checks that each scene kind
' appears exactly once with known scenario and consumer kinds.
Imports System.Collections.ObjectModel
Imports ZenleNor.Performance

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofBaselineEntry
        Friend Sub New(
                sceneKind As DRAVOLIOPerformanceRuntimeProofSceneKind,
                scenarioKind As DRAVOLIOPerformanceScenarioKind,
                consumerKind As DRAVOLIOPerformanceConsumerKind,
                displayName As String,
                operationName As String,
                verdict As DRAVOLIOPerformanceScenarioVerdict,
                message As String,
                remediationContract As DRAVOLIOPerformanceTargetedRemediationContract)
            _SceneKind = sceneKind
            _ScenarioKind = scenarioKind
            _ConsumerKind = consumerKind
            ' Nothing becomes an empty string before trimming, so the text properties are never
            ' Nothing. A whitespace-only operation name ends up empty, which the coverage check
            ' rejects.
            _DisplayName = (If(displayName, String.Empty)).Trim()
            _OperationName = (If(operationName, String.Empty)).Trim()
            _Verdict = verdict
            _Message = (If(message, String.Empty)).Trim()
            _RemediationContract = remediationContract
        End Sub

        Friend ReadOnly Property SceneKind As DRAVOLIOPerformanceRuntimeProofSceneKind
        Friend ReadOnly Property ScenarioKind As DRAVOLIOPerformanceScenarioKind
        Friend ReadOnly Property ConsumerKind As DRAVOLIOPerformanceConsumerKind
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property OperationName As String
        Friend ReadOnly Property Verdict As DRAVOLIOPerformanceScenarioVerdict
        Friend ReadOnly Property Message As String
        Friend ReadOnly Property RemediationContract As DRAVOLIOPerformanceTargetedRemediationContract

        Friend ReadOnly Property Passed As Boolean
            Get
                Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Pass
            End Get
        End Property

        Friend ReadOnly Property HasWarning As Boolean
            Get
                Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Warning
            End Get
        End Property

        Friend ReadOnly Property Failed As Boolean
            Get
                Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Fail
            End Get
        End Property

        ''' <summary>
        ''' Anything other than Pass needs targeted remediation, so Warning counts here as well as
        ''' Fail.
        ''' </summary>
        Friend ReadOnly Property RequiresTargetedRemediation As Boolean
            Get
                Return Not Passed
            End Get
        End Property

        ''' <summary>
        ''' A decision is complete only when a contract exists, matches this entry's scenario and
        ''' consumer kinds, and reports complete evidence, and its kind also agrees with the
        ''' verdict. A non-passing entry needs a contract whose IsRequired is true; a passing one
        ''' needs status NotRequired. For example, a Warning entry whose contract has IsRequired
        ''' false is incomplete, as is a Pass entry whose contract status is anything other than
        ''' NotRequired.
        ''' </summary>
        Friend ReadOnly Property HasCompleteRemediationDecision As Boolean
            Get
                If RemediationContract Is Nothing Then
                    Return False
                End If

                If Not RemediationContract.Matches(ScenarioKind, ConsumerKind) Then
                    Return False
                End If

                If Not RemediationContract.IsEvidenceComplete Then
                    Return False
                End If

                If RequiresTargetedRemediation Then
                    Return RemediationContract.IsRequired
                End If

                Return RemediationContract.Status = DRAVOLIOPerformanceTargetedRemediationStatus.NotRequired
            End Get
        End Property
    End Class

    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofBaselineReport
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry)

        ''' <summary>
        ''' Null entries are skipped and the rest are copied into a private list behind a read-only
        ''' wrapper, so later changes to the caller's sequence do not reach the report.
        ''' </summary>
        Friend Sub New(entries As IEnumerable(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry))
            Dim list As New List(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry)()
            If entries IsNot Nothing Then
                For Each entry As DRAVOLIOPerformanceRuntimeProofBaselineEntry In entries
                    If entry IsNot Nothing Then
                        list.Add(entry)
                    End If
                Next
            End If

            _entries = New ReadOnlyCollection(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry)(list)

            Dim passedCount As Integer = 0
            Dim warningCount As Integer = 0
            Dim failedCount As Integer = 0
            Dim targetedRemediationRequiredCount As Integer = 0
            Dim missingRemediationContractCount As Integer = 0
            ' With three entries of Pass, Warning and Fail, the passed, warning and failed counts
            ' are each 1 and TargetedRemediationRequiredCount is 2, because both non-passing
            ' entries require remediation.
            For Each entry As DRAVOLIOPerformanceRuntimeProofBaselineEntry In _entries
                If entry.Passed Then passedCount += 1
                If entry.HasWarning Then warningCount += 1
                If entry.Failed Then failedCount += 1
                If entry.RequiresTargetedRemediation Then targetedRemediationRequiredCount += 1
                ' Counts every entry whose decision is incomplete, not only those with no
                ' contract; a present contract that mismatches, lacks evidence or has the wrong
                ' kind is counted too.
                If Not entry.HasCompleteRemediationDecision Then missingRemediationContractCount += 1
            Next

            _PassedCount = passedCount
            _WarningCount = warningCount
            _FailedCount = failedCount
            _TargetedRemediationRequiredCount = targetedRemediationRequiredCount
            _MissingRemediationContractCount = missingRemediationContractCount
            _HasCompleteSceneCoverage = ResolveCompleteSceneCoverage(_entries)
        End Sub

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry)
            Get
                Return _entries
            End Get
        End Property

        Friend ReadOnly Property SceneCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        Friend ReadOnly Property PassedCount As Integer
        Friend ReadOnly Property WarningCount As Integer
        Friend ReadOnly Property FailedCount As Integer
        Friend ReadOnly Property TargetedRemediationRequiredCount As Integer
        Friend ReadOnly Property MissingRemediationContractCount As Integer
        Friend ReadOnly Property HasCompleteSceneCoverage As Boolean
        ''' <summary>
        ''' Warnings do not block readiness, but each one still needs a complete required contract
        ''' because MissingRemediationContractCount must be zero. An empty report is never ready.
        ''' </summary>
        Friend ReadOnly Property ReadyForCommercialBaseline As Boolean
            Get
                Return SceneCount > 0 AndAlso HasCompleteSceneCoverage AndAlso FailedCount = 0 AndAlso MissingRemediationContractCount = 0
            End Get
        End Property

        Private Shared Function ResolveCompleteSceneCoverage(entries As IReadOnlyList(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry)) As Boolean
            If entries Is Nothing Then Return False

            Dim expectedKindValues As Array = [Enum].GetValues(GetType(DRAVOLIOPerformanceRuntimeProofSceneKind))
            ' The entry count must equal the number of scene kind values, so a missing or extra
            ' entry fails before any kind is inspected.
            If entries.Count <> expectedKindValues.Length Then Return False

            Dim observedKindSet As New HashSet(Of DRAVOLIOPerformanceRuntimeProofSceneKind)()
            For Each entry As DRAVOLIOPerformanceRuntimeProofBaselineEntry In entries
                If entry Is Nothing Then Return False
                If entry.ScenarioKind = DRAVOLIOPerformanceScenarioKind.Unknown Then Return False
                If entry.ConsumerKind = DRAVOLIOPerformanceConsumerKind.Unknown Then Return False
                If String.IsNullOrWhiteSpace(entry.OperationName) Then Return False
                ' Add returns False for a repeat, so duplicate scene kinds fail even when the
                ' total matches. With four kinds and entries A, A, B, C, the count check passes
                ' but the second A stops here.
                If Not observedKindSet.Add(entry.SceneKind) Then Return False
            Next

            ' Together with the count and duplicate checks above, this enforces exactly one entry
            ' per declared kind.
            For Each expectedKind As Object In expectedKindValues
                If Not observedKindSet.Contains(CType(expectedKind, DRAVOLIOPerformanceRuntimeProofSceneKind)) Then Return False
            Next

            Return True
        End Function
    End Class
End Namespace
