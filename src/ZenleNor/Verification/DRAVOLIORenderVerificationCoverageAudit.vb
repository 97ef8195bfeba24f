' Cross-checks three sources of facts without rendering anything: the official render target
' catalog, the capture scenes registered with the showcase capture, and the component coverage
' report. Build first indexes every target and scenario. It then flags scenario component keys
' that have no registered scene, and registered scenes that no scenario uses. Next it passes each
' coverage row to AuditCoverageEntry, which records the targets those rows reference and flags
' broken target or scenario references. Targets referenced neither by coverage nor by the proof
' target list are reported as unused. All findings end up in an immutable report whose counts and
' text summaries are derived on demand from the finding list.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace ZenleNor.Verification
    ''' <summary>
    ''' Audits whether the declared component coverage graph is actually covered by official render targets and capture scenes.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationCoverageAudit
        Private Sub New()
            ' 静态审计入口。
        End Sub

        ''' <summary>
        ''' Feeds the full catalog and the current coverage map into Build. The outcome also depends
        ''' on whatever scenes are registered with the capture class when this runs.
        ''' </summary>
        Friend Shared Function BuildCurrent() As DRAVOLIORenderVerificationCoverageReport
            ' 当前覆盖审计同时读取官方目标目录和组件覆盖图，把两份事实放到同一个验证层判断。
            Return Build(DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets(), Certification.DRAVOLIOQualityComponentCoverageMap.BuildCurrent())
        End Function

        ''' <summary>
        ''' Every identifier comparison here ignores case, so 'Core-Controls' and 'core-controls'
        ''' count as the same target or scenario. A null targets sequence or a null coverage report
        ''' does not throw; each produces findings instead.
        ''' </summary>
        Friend Shared Function Build(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget), componentCoverage As Certification.DRAVOLIOQualityComponentCoverageReport) As DRAVOLIORenderVerificationCoverageReport
            ' 这里不执行渲染，只审计“图形覆盖是否被声明、消费、验证路线是否存在”这类结构事实。
            Dim normalizedTargets As List(Of DRAVOLIORenderVerificationTarget) = NormalizeTargets(targets)
            Dim targetIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' Filled by AuditCoverageEntry from render-scenario rows and afterwards by the proof
            ' target ids. Any catalog target left out of it becomes an UnusedTarget finding.
            Dim coveredTargetIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim scenarioIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' Records the first target that declares each scenario id. A later target reusing the
            ' same id does not overwrite it, which lets AuditCoverageEntry flag a coverage row
            ' that places the scenario under the second target.
            Dim scenarioToTarget As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim declaredComponentKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim findings As New List(Of DRAVOLIORenderVerificationCoverageFinding)()
            ' Counts every non-null scenario, including ones with a blank id that are not indexed.
            Dim scenarioCount As Integer = 0

            For Each target As DRAVOLIORenderVerificationTarget In normalizedTargets
                If target Is Nothing Then
                    Continue For
                End If

                If Not String.IsNullOrWhiteSpace(target.Id) Then
                    targetIds.Add(target.Id)
                End If

                ' A target without scenarios is still indexed by id above, so coverage rows can
                ' still reference it.
                If target.Scenarios Is Nothing Then
                    Continue For
                End If

                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    If scenario Is Nothing Then
                        Continue For
                    End If

                    scenarioCount += 1
                    If Not String.IsNullOrWhiteSpace(scenario.Id) Then
                        scenarioIds.Add(scenario.Id)
                        If Not scenarioToTarget.ContainsKey(scenario.Id) Then
                            scenarioToTarget.Add(scenario.Id, If(target.Id, String.Empty))
                        End If
                    End If

                    If Not String.IsNullOrWhiteSpace(scenario.ComponentKey) Then
                        declaredComponentKeys.Add(scenario.ComponentKey)
                        ' One finding per scenario, so two scenarios sharing an unregistered key
                        ' produce two MissingCaptureScene findings, each identified by its own
                        ' scenario id.
                        If Not DRAVOLIORenderVerificationShowcaseCapture.HasRegisteredScene(scenario.ComponentKey) Then
                            findings.Add(New DRAVOLIORenderVerificationCoverageFinding(DRAVOLIORenderVerificationCoverageFindingKind.MissingCaptureScene, scenario.Id, "Scenario component key '" & scenario.ComponentKey & "' has no registered capture scene."))
                        End If
                    End If
                Next
            Next

            ' Reverse direction: a scene key registered for capture that no scenario's component
            ' key uses becomes an OrphanCaptureScene finding.
            For Each captureKey As String In DRAVOLIORenderVerificationShowcaseCapture.RegisteredSceneKeys
                If Not String.IsNullOrWhiteSpace(captureKey) AndAlso Not declaredComponentKeys.Contains(captureKey) Then
                    findings.Add(New DRAVOLIORenderVerificationCoverageFinding(DRAVOLIORenderVerificationCoverageFindingKind.OrphanCaptureScene, captureKey, "A capture scene is registered but no official target catalog scenario consumes this component key."))
                End If
            Next

            Dim coverageCount As Integer = 0
            If componentCoverage IsNot Nothing AndAlso componentCoverage.Entries IsNot Nothing Then
                For Each coverageEntry As Certification.DRAVOLIOQualityComponentCoverageEntry In componentCoverage.Entries
                    If coverageEntry Is Nothing Then
                        Continue For
                    End If

                    ' Only non-null rows are counted, so ComponentCoverageCount can be lower than
                    ' the number of entries in the report.
                    coverageCount += 1
                    AuditCoverageEntry(coverageEntry, targetIds, scenarioIds, scenarioToTarget, coveredTargetIds, findings)
                Next
            Else
                ' A missing report yields a single finding under a fixed identifier rather than
                ' one per component. The proof-target step below still marks the fixed system
                ' targets as covered.
                findings.Add(New DRAVOLIORenderVerificationCoverageFinding(DRAVOLIORenderVerificationCoverageFindingKind.UnmappedComponentCoverage, "component-coverage-map", "Component coverage report is missing, so render-verification coverage cannot be trusted."))
            End If

            ' Must run after the coverage loop so that both sources of coverage are merged before
            ' unused targets are computed. Proof ids absent from the catalog are ignored rather
            ' than reported.
            For Each proofTargetId As String In ResolveProofTargetIds(componentCoverage)
                If targetIds.Contains(proofTargetId) Then
                    coveredTargetIds.Add(proofTargetId)
                End If
            Next

            ' Iterates the target list rather than the id set, so a target id that appears twice
            ' yields two UnusedTarget findings if it is uncovered.
            For Each target As DRAVOLIORenderVerificationTarget In normalizedTargets
                If target Is Nothing OrElse String.IsNullOrWhiteSpace(target.Id) OrElse coveredTargetIds.Contains(target.Id) Then
                    Continue For
                End If

                findings.Add(New DRAVOLIORenderVerificationCoverageFinding(DRAVOLIORenderVerificationCoverageFindingKind.UnusedTarget, target.Id, "Target is present in the official catalog but is not referenced by component coverage or a declared proof route."))
            Next

            ' The registered scene count is read from the capture class, not derived from the
            ' catalog, so it includes orphan scenes.
            Return New DRAVOLIORenderVerificationCoverageReport(normalizedTargets.Count, scenarioCount, DRAVOLIORenderVerificationShowcaseCapture.RegisteredSceneCount, coverageCount, findings)
        End Function

        ''' <summary>
        ''' Checks one coverage row, adds at most one finding, and stops at the first problem. Only
        ''' DirectRenderScenario and FamilyRenderScenario rows are checked against the catalog. Rows
        ''' of other kinds without a blocking gap pass silently here and can mark targets as covered
        ''' only through ResolveProofTargetIds.
        ''' </summary>
        Private Shared Sub AuditCoverageEntry(entry As Certification.DRAVOLIOQualityComponentCoverageEntry, targetIds As HashSet(Of String), scenarioIds As HashSet(Of String), scenarioToTarget As Dictionary(Of String, String), usedTargetIds As HashSet(Of String), findings As List(Of DRAVOLIORenderVerificationCoverageFinding))
            ' The blocking gap is checked before the kind, so such a row never marks its target as
            ' used, even when it names a valid target.
            If entry.HasBlockingGap Then
                findings.Add(New DRAVOLIORenderVerificationCoverageFinding(DRAVOLIORenderVerificationCoverageFindingKind.UnmappedComponentCoverage, entry.ComponentTypeName, "Component coverage entry is unclassified or has incomplete evidence: " & entry.ToString()))
                Return
            End If

            If entry.CoverageKind = Certification.DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario OrElse entry.CoverageKind = Certification.DRAVOLIOQualityComponentCoverageKind.FamilyRenderScenario Then
                If String.IsNullOrWhiteSpace(entry.TargetId) Then
                    findings.Add(New DRAVOLIORenderVerificationCoverageFinding(DRAVOLIORenderVerificationCoverageFindingKind.MissingCatalogScenario, entry.ComponentTypeName, "Render-scenario coverage has no target id."))
                    Return
                End If

                If Not targetIds.Contains(entry.TargetId) Then
                    findings.Add(New DRAVOLIORenderVerificationCoverageFinding(DRAVOLIORenderVerificationCoverageFindingKind.MissingCatalogScenario, entry.ComponentTypeName, "Coverage references target '" & entry.TargetId & "' but that target is not in the official catalog."))
                    Return
                End If

                ' The target is marked used as soon as it exists in the catalog, before the
                ' scenario checks. A row with a bad scenario reference therefore still keeps its
                ' target out of the UnusedTarget findings.
                usedTargetIds.Add(entry.TargetId)
                If String.IsNullOrWhiteSpace(entry.ScenarioId) Then
                    findings.Add(New DRAVOLIORenderVerificationCoverageFinding(DRAVOLIORenderVerificationCoverageFindingKind.MissingCatalogScenario, entry.ComponentTypeName, "Render-scenario coverage has no scenario id."))
                    Return
                End If

                If Not scenarioIds.Contains(entry.ScenarioId) Then
                    findings.Add(New DRAVOLIORenderVerificationCoverageFinding(DRAVOLIORenderVerificationCoverageFindingKind.MissingCatalogScenario, entry.ComponentTypeName, "Coverage references scenario '" & entry.ScenarioId & "' but that scenario is not in the official catalog."))
                    Return
                End If

                Dim owningTargetId As String = String.Empty
                ' scenarioToTarget holds only the first owner. Example: scenario 'hover' is
                ' declared under target A and then under target B, so it maps to A. A row with
                ' TargetId B and ScenarioId 'hover' is then reported as owned by A, while a row
                ' naming A passes.
                If scenarioToTarget.TryGetValue(entry.ScenarioId, owningTargetId) AndAlso Not String.Equals(owningTargetId, entry.TargetId, StringComparison.OrdinalIgnoreCase) Then
                    findings.Add(New DRAVOLIORenderVerificationCoverageFinding(DRAVOLIORenderVerificationCoverageFindingKind.MissingCatalogScenario, entry.ComponentTypeName, "Coverage references scenario '" & entry.ScenarioId & "' under target '" & entry.TargetId & "', but the catalog owns it under target '" & owningTargetId & "'."))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the system-level target ids that count as covered without a per-component
        ''' scenario. These are a fixed list, returned even when the report is null, plus ids
        ''' implied by proof-kind coverage rows. Rows with a blocking gap contribute nothing.
        ''' </summary>
        Private Shared Function ResolveProofTargetIds(componentCoverage As Certification.DRAVOLIOQualityComponentCoverageReport) As IEnumerable(Of String)
            ' 系统级目标不是单组件场景。
            Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ids.Add("component-descriptor-visual-proof")
            ids.Add("application-shell")
            ids.Add("core-controls")
            ids.Add("surface-matrix")
            ids.Add("surface-material-proof")
            ids.Add("advanced-inputs")
            ids.Add("item-surfaces")
            ids.Add("navigation-surfaces")
            ids.Add("localization-matrix")
            ids.Add("responsive-layout-matrix")
            ids.Add("product-systems")

            If componentCoverage Is Nothing OrElse componentCoverage.Entries Is Nothing Then
                Return ids
            End If

            For Each coverageEntry As Certification.DRAVOLIOQualityComponentCoverageEntry In componentCoverage.Entries
                If coverageEntry Is Nothing OrElse coverageEntry.HasBlockingGap Then
                    Continue For
                End If

                ' Visual Basic Case blocks do not fall through, so AtomicContractProof and
                ' SystemInventoryProof rows add no id, and render-scenario kinds match no Case at
                ' all. Because the set ignores duplicates, an id added here that is already in the
                ' fixed list leaves the result unchanged.
                Select Case coverageEntry.CoverageKind
                    Case Certification.DRAVOLIOQualityComponentCoverageKind.AtomicContractProof
                    Case Certification.DRAVOLIOQualityComponentCoverageKind.SystemInventoryProof
                    Case Certification.DRAVOLIOQualityComponentCoverageKind.SurfaceMaterialProof
                        ids.Add("surface-material-proof")
                    Case Certification.DRAVOLIOQualityComponentCoverageKind.SizeLayoutContractProof
                        ids.Add("responsive-layout-matrix")
                    Case Certification.DRAVOLIOQualityComponentCoverageKind.InteractionStateProof
                        ids.Add("core-controls")
                End Select
            Next

            Return ids
        End Function

        ''' <summary>
        ''' Copies the sequence into a new list with null targets dropped. With an empty result,
        ''' every registered scene is reported as orphaned and every render-scenario row fails its
        ''' target lookup.
        ''' </summary>
        Private Shared Function NormalizeTargets(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget)) As List(Of DRAVOLIORenderVerificationTarget)
            ' 空目标按当前空白目录处理，保证覆盖审计能稳定诊断完全未接入的情况。
            Dim result As New List(Of DRAVOLIORenderVerificationTarget)()
            If targets Is Nothing Then
                Return result
            End If

            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target IsNot Nothing Then
                    result.Add(target)
                End If
            Next

            Return result
        End Function
    End Class

    ''' <summary>
    ''' Immutable finding. The identifier and summary are stored trimmed, with null turned into an
    ''' empty string, so a finding raised for a scenario with no id has an empty Identifier.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationCoverageFinding
        Private ReadOnly _Kind As DRAVOLIORenderVerificationCoverageFindingKind
        Private ReadOnly _Identifier As String
        Private ReadOnly _Summary As String

        Friend Sub New(kind As DRAVOLIORenderVerificationCoverageFindingKind, identifier As String, summary As String)
            _Kind = kind
            _Identifier = Normalize(identifier)
            _Summary = Normalize(summary)
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIORenderVerificationCoverageFindingKind
            Get
                Return _Kind
            End Get
        End Property

        Friend ReadOnly Property Identifier As String
            Get
                Return _Identifier
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                Return _Summary
            End Get
        End Property

        ''' <summary>
        ''' Produces 'Kind: Identifier - Summary', for example 'UnusedTarget: item-surfaces - Target
        ''' is present in the official catalog...'. This is the text CreateFindingDetails emits.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Kind.ToString() & ": " & Identifier & " - " & Summary
        End Function

        Private Shared Function Normalize(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Immutable result of Build. Counts are clamped to zero or above. The findings are copied into
    ''' a new read-only list with nulls removed, so later changes to the caller's list do not reach
    ''' the report.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationCoverageReport
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIORenderVerificationCoverageFinding)
        Private ReadOnly _TargetCount As Integer
        Private ReadOnly _ScenarioCount As Integer
        Private ReadOnly _RegisteredSceneCount As Integer
        Private ReadOnly _ComponentCoverageCount As Integer

        Friend Sub New(targetCount As Integer, scenarioCount As Integer, registeredSceneCount As Integer, componentCoverageCount As Integer, findings As IEnumerable(Of DRAVOLIORenderVerificationCoverageFinding))
            _TargetCount = Math.Max(0, targetCount)
            _ScenarioCount = Math.Max(0, scenarioCount)
            _RegisteredSceneCount = Math.Max(0, registeredSceneCount)
            _ComponentCoverageCount = Math.Max(0, componentCoverageCount)
            _findings = New ReadOnlyCollection(Of DRAVOLIORenderVerificationCoverageFinding)(NormalizeFindings(findings))
        End Sub

        Friend ReadOnly Property TargetCount As Integer
            Get
                Return _TargetCount
            End Get
        End Property

        Friend ReadOnly Property ScenarioCount As Integer
            Get
                Return _ScenarioCount
            End Get
        End Property

        Friend ReadOnly Property RegisteredSceneCount As Integer
            Get
                Return _RegisteredSceneCount
            End Get
        End Property

        Friend ReadOnly Property ComponentCoverageCount As Integer
            Get
                Return _ComponentCoverageCount
            End Get
        End Property

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIORenderVerificationCoverageFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property FindingCount As Integer
            Get
                Return _findings.Count
            End Get
        End Property

        ''' <summary>
        ''' True only when no finding of any kind exists; a single orphan scene is enough to make
        ''' the audit incomplete.
        ''' </summary>
        Friend ReadOnly Property IsComplete As Boolean
            Get
                Return FindingCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Each per-kind count is a full scan of the findings on every read; nothing is cached.
        ''' </summary>
        Friend ReadOnly Property MissingCaptureSceneCount As Integer
            Get
                Return CountKind(DRAVOLIORenderVerificationCoverageFindingKind.MissingCaptureScene)
            End Get
        End Property

        Friend ReadOnly Property OrphanCaptureSceneCount As Integer
            Get
                Return CountKind(DRAVOLIORenderVerificationCoverageFindingKind.OrphanCaptureScene)
            End Get
        End Property

        Friend ReadOnly Property UnusedTargetCount As Integer
            Get
                Return CountKind(DRAVOLIORenderVerificationCoverageFindingKind.UnusedTarget)
            End Get
        End Property

        Friend ReadOnly Property UnmappedComponentCoverageCount As Integer
            Get
                Return CountKind(DRAVOLIORenderVerificationCoverageFindingKind.UnmappedComponentCoverage)
            End Get
        End Property

        Friend ReadOnly Property MissingCatalogScenarioCount As Integer
            Get
                Return CountKind(DRAVOLIORenderVerificationCoverageFindingKind.MissingCatalogScenario)
            End Get
        End Property

        ''' <summary>
        ''' Invariant culture keeps the digits formatted the same on every machine, so summaries
        ''' from different runs compare as plain text.
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                Return TargetCount.ToString(CultureInfo.InvariantCulture) & " target(s), " &
                       ScenarioCount.ToString(CultureInfo.InvariantCulture) & " catalog scenario(s), " &
                       RegisteredSceneCount.ToString(CultureInfo.InvariantCulture) & " registered capture scene(s), " &
                       ComponentCoverageCount.ToString(CultureInfo.InvariantCulture) & " component coverage row(s), " &
                       FindingCount.ToString(CultureInfo.InvariantCulture) & " render coverage graph finding(s)."
            End Get
        End Property

        ''' <summary>
        ''' Returns formatted findings in the order Build recorded them, stopping at the limit.
        ''' maxCount is raised to at least 1, so CreateFindingDetails(0) still returns the first
        ''' finding when there is one.
        ''' </summary>
        Friend Function CreateFindingDetails(maxCount As Integer) As IReadOnlyList(Of String)
            Dim result As New List(Of String)()
            Dim limit As Integer = Math.Max(1, maxCount)
            For Each item As DRAVOLIORenderVerificationCoverageFinding In _findings
                If item Is Nothing Then
                    Continue For
                End If

                result.Add(item.ToString())
                If result.Count >= limit Then
                    Exit For
                End If
            Next

            Return New ReadOnlyCollection(Of String)(result)
        End Function

        ''' <summary>
        ''' Each line goes through CountKind, so building this list walks the findings five times.
        ''' </summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                "Missing capture scenes: " & MissingCaptureSceneCount.ToString(CultureInfo.InvariantCulture),
                "Orphan capture scenes: " & OrphanCaptureSceneCount.ToString(CultureInfo.InvariantCulture),
                "Unused targets: " & UnusedTargetCount.ToString(CultureInfo.InvariantCulture),
                "Unmapped component coverage rows: " & UnmappedComponentCoverageCount.ToString(CultureInfo.InvariantCulture),
                "Missing catalog scenario references: " & MissingCatalogScenarioCount.ToString(CultureInfo.InvariantCulture)})
        End Function

        Private Function CountKind(kind As DRAVOLIORenderVerificationCoverageFindingKind) As Integer
            Dim result As Integer = 0
            For Each item As DRAVOLIORenderVerificationCoverageFinding In _findings
                If item IsNot Nothing AndAlso item.Kind = kind Then
                    result += 1
                End If
            Next
            Return result
        End Function

        Private Shared Function NormalizeFindings(findings As IEnumerable(Of DRAVOLIORenderVerificationCoverageFinding)) As List(Of DRAVOLIORenderVerificationCoverageFinding)
            Dim result As New List(Of DRAVOLIORenderVerificationCoverageFinding)()
            If findings Is Nothing Then
                Return result
            End If

            For Each item As DRAVOLIORenderVerificationCoverageFinding In findings
                If item IsNot Nothing Then
                    result.Add(item)
                End If
            Next

            Return result
        End Function
    End Class
End Namespace
