' Checks that every registered component descriptor reaches the Render Verification dashboard
' through a valid route, and packages the result as an immutable report. VerifyCurrent gathers the
' target catalog, the descriptor registry, the component coverage map, the coverage graph and the
' dashboard rows, then indexes each by a normalized component key. It walks the coverage rows in
' order and appends findings for missing, duplicate, unknown, gapped or misrouted rows, then adds
' whole-report checks on the graph and the row counts. All findings go into one shared list that
' the private helpers also append to. The report derives its error and warning counts, closure
' state and display lines from that list and the counts it was given.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Linq
Imports ZenleNor.Architecture
Imports ZenleNor.Certification

Namespace ZenleNor.Verification

    ''' <summary>
    ''' Immutable report for end-to-end component coverage closure by Render Verification.
    ''' 閸忓啯妲搁弮鍫曟？閸忓啰绀岄敍姘箒閸欐垿鈧線顣╃亸鍡欏閻╊喖缍嶉敍灞藉⒏娴滃氦鍞惍浣筋潗鐎瑰本鐎─濠傜唨閸掆剝鏆熼幑顔藉 Render Verification 閺勭姴鐨犻崥顒冪磻閹存劕濮涢崪灞芥倳閺屻儵顣╃亸鍡曈偓?
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationElementCoverageClosureReport
        ''' <summary>
        ''' Holds only non-null findings, because the constructor filters them out. It is wrapped
        ''' read-only so callers cannot change the findings after the report is built.
        ''' </summary>
        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIORenderVerificationElementCoverageClosureFinding)

        ''' <summary>
        ''' Negative counts are clamped to zero, so a caller passing -3 stores 0. A null findings
        ''' sequence gives an empty list rather than an exception.
        ''' </summary>
        Friend Sub New(descriptorCount As Integer,
                       componentCoverageRowCount As Integer,
                       dashboardRowCount As Integer,
                       targetCount As Integer,
                       scenarioCount As Integer,
                       captureSceneCount As Integer,
                       directVisualRouteCount As Integer,
                       familyVisualRouteCount As Integer,
                       contractProofRouteCount As Integer,
                       findings As IEnumerable(Of DRAVOLIORenderVerificationElementCoverageClosureFinding))
            Me.DescriptorCount = Math.Max(0, descriptorCount)
            Me.ComponentCoverageRowCount = Math.Max(0, componentCoverageRowCount)
            Me.DashboardRowCount = Math.Max(0, dashboardRowCount)
            Me.TargetCount = Math.Max(0, targetCount)
            Me.ScenarioCount = Math.Max(0, scenarioCount)
            Me.CaptureSceneCount = Math.Max(0, captureSceneCount)
            Me.DirectVisualRouteCount = Math.Max(0, directVisualRouteCount)
            Me.FamilyVisualRouteCount = Math.Max(0, familyVisualRouteCount)
            Me.ContractProofRouteCount = Math.Max(0, contractProofRouteCount)

            ' Copies into a fresh list so later changes to the caller's sequence do not reach the
            ' report.
            Dim values As New List(Of DRAVOLIORenderVerificationElementCoverageClosureFinding)()
            If findings IsNot Nothing Then
                For Each finding As DRAVOLIORenderVerificationElementCoverageClosureFinding In findings
                    If finding IsNot Nothing Then values.Add(finding)
                Next
            End If
            _findings = New ReadOnlyCollection(Of DRAVOLIORenderVerificationElementCoverageClosureFinding)(values)
        End Sub

        Friend ReadOnly Property DescriptorCount As Integer
        Friend ReadOnly Property ComponentCoverageRowCount As Integer
        Friend ReadOnly Property DashboardRowCount As Integer
        Friend ReadOnly Property TargetCount As Integer
        Friend ReadOnly Property ScenarioCount As Integer
        Friend ReadOnly Property CaptureSceneCount As Integer
        Friend ReadOnly Property DirectVisualRouteCount As Integer
        Friend ReadOnly Property FamilyVisualRouteCount As Integer
        Friend ReadOnly Property ContractProofRouteCount As Integer

        ''' <summary>
        ''' Returns the same read-only wrapper on each call rather than a copy.
        ''' </summary>
        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIORenderVerificationElementCoverageClosureFinding)
            Get
                Return _findings
            End Get
        End Property

        ''' <summary>
        ''' Recomputed by a full scan on each access. IsClosed and Summary both read it, so each of
        ''' those rescans the findings.
        ''' </summary>
        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.[Error])
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.Warning)
            End Get
        End Property

        ''' <summary>
        ''' Closure needs matching descriptor, coverage and dashboard row counts, at least one
        ''' target, scenario and capture scene, and no error findings. Warnings and Info findings do
        ''' not block it. The three route counts play no part; for example, 10 descriptors, 10
        ''' coverage rows, 10 dashboard rows and one warning still count as closed.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return DescriptorCount > 0 AndAlso
                       ComponentCoverageRowCount = DescriptorCount AndAlso
                       DashboardRowCount = ComponentCoverageRowCount AndAlso
                       TargetCount > 0 AndAlso
                       ScenarioCount > 0 AndAlso
                       CaptureSceneCount > 0 AndAlso
                       ErrorCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Uses the invariant culture so the text is the same on every machine. The target,
        ''' scenario and capture scene counts are left out of this line.
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                Return "Render Verification element coverage closure: " &
                       DescriptorCount.ToString(CultureInfo.InvariantCulture) & " descriptor(s), " &
                       ComponentCoverageRowCount.ToString(CultureInfo.InvariantCulture) & " coverage row(s), " &
                       DashboardRowCount.ToString(CultureInfo.InvariantCulture) & " dashboard row(s), " &
                       DirectVisualRouteCount.ToString(CultureInfo.InvariantCulture) & " direct visual route(s), " &
                       FamilyVisualRouteCount.ToString(CultureInfo.InvariantCulture) & " family visual route(s), " &
                       ContractProofRouteCount.ToString(CultureInfo.InvariantCulture) & " contract proof route(s), " &
                       ErrorCount.ToString(CultureInfo.InvariantCulture) & " error(s), " &
                       WarningCount.ToString(CultureInfo.InvariantCulture) & " warning(s)."
            End Get
        End Property

        ''' <summary>
        ''' Returns findings of every severity, Info included, in stored order, and stops once the
        ''' limit is reached.
        ''' </summary>
        Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
            Dim values As New List(Of String)()
            ' A maxItems of zero or less still yields one item when any finding exists. For
            ' example, maxItems -5 becomes a limit of 1.
            Dim limit As Integer = Math.Max(1, maxItems)
            For Each finding As DRAVOLIORenderVerificationElementCoverageClosureFinding In _findings
                If finding Is Nothing Then Continue For
                values.Add(finding.ToString())
                ' The count is checked after the add, so exactly `limit` items are returned when
                ' enough findings exist.
                If values.Count >= limit Then Exit For
            Next
            Return New ReadOnlyCollection(Of String)(values)
        End Function

        ''' <summary>
        ''' Starts with the summary and four fixed route lines, then appends warning and error
        ''' findings. The total is capped at 18 lines.
        ''' </summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Dim values As New List(Of String) From {
                Summary,
                "Descriptor route: DRAVOLIOComponentRegistry.Components remains the only source of component identity.",
                "Coverage route: DRAVOLIOQualityComponentCoverageMap classifies every descriptor into direct, family, or contract/system proof evidence.",
                "Dashboard route: DRAVOLIORenderVerificationElementCoverageBuilder produces one dashboard row per coverage row, so the Render Verification page cannot show only a partial element list.",
                "Visual route: direct and family rows must resolve to official catalog scenarios and registered capture scenes; contract rows must resolve to named proof routes."
            }

            For Each finding As DRAVOLIORenderVerificationElementCoverageClosureFinding In _findings
                ' Info findings are skipped, so a clean run shows only the five fixed lines even
                ' though the NoFindings entry exists.
                If finding Is Nothing OrElse finding.Severity = DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.Info Then Continue For
                ' The check comes before the add and the list already holds 5 lines, so at most 13
                ' findings appear. The 14th non-Info finding triggers the exit.
                If values.Count >= 18 Then Exit For
                values.Add(finding.ToString())
            Next

            Return New ReadOnlyCollection(Of String)(values)
        End Function

        ''' <summary>
        ''' Linear count over the stored findings for a single severity.
        ''' </summary>
        Private Function CountBySeverity(severity As DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity) As Integer
            Dim count As Integer = 0
            For Each finding As DRAVOLIORenderVerificationElementCoverageClosureFinding In _findings
                If finding IsNot Nothing AndAlso finding.Severity = severity Then
                    count += 1
                End If
            Next
            Return count
        End Function
    End Class

    ''' <summary>
    ''' Component-level Render Verification element closure audit.
    ''' 閸忓啯妲搁弮鍫曟？閸忓秆绻氶悾娆忓娴犮倛鐭惧鍕暆閸斻劎鏁告穱鈩冧紖閵?
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationElementCoverageClosureAudit
        ''' <summary>
        ''' The private constructor leaves only the shared members callable.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds every input fresh on each call, so repeated calls reflect the current registry
        ''' and catalogs. The same findings list is passed into the helper maps, so descriptor and
        ''' dashboard problems are recorded before any coverage row is checked.
        ''' </summary>
        Friend Shared Function VerifyCurrent() As DRAVOLIORenderVerificationElementCoverageClosureReport
            Dim findings As New List(Of DRAVOLIORenderVerificationElementCoverageClosureFinding)()
            Dim targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget) =
                DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets()
            ' Built before the empty-target check below. Build accepts a null catalog and returns
            ' an empty index, so this line runs even when the catalog is null.
            Dim targetIndex As TargetScenarioIndex = TargetScenarioIndex.Build(targets)
            Dim descriptors As IReadOnlyList(Of DRAVOLIOComponentDescriptor) = DRAVOLIOComponentRegistry.Components
            ' Null and duplicate descriptors are reported here. Only the first descriptor for a
            ' key is kept.
            Dim descriptorMap As Dictionary(Of String, DRAVOLIOComponentDescriptor) =
                BuildDescriptorNameMap(descriptors, findings)
            Dim coverage As DRAVOLIOQualityComponentCoverageReport =
                DRAVOLIOQualityComponentCoverageMap.BuildCurrent()
            ' The graph audit takes the same target list and coverage report. Its completeness is
            ' judged after the row loop.
            Dim graph As DRAVOLIORenderVerificationCoverageReport =
                DRAVOLIORenderVerificationCoverageAudit.Build(targets, coverage)
            ' The third argument is Nothing. VerifyContractProofRoute's state check expects the
            ' ContractProof state that applies when no snapshot is supplied.
            Dim dashboard As DRAVOLIORenderVerificationElementCoverageReport =
                DRAVOLIORenderVerificationElementCoverageBuilder.Build(coverage, graph, Nothing)
            ' Keyed the same way as the descriptor map, so a coverage row can find its dashboard
            ' row by key.
            Dim dashboardMap As Dictionary(Of String, DRAVOLIORenderVerificationElementCoverageEntry) =
                BuildDashboardRowMap(dashboard, findings)

            ' Records keys already seen so a second coverage row for the same component is
            ' reported as a duplicate.
            Dim coverageKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim directRouteCount As Integer = 0
            Dim familyRouteCount As Integer = 0
            Dim contractProofRouteCount As Integer = 0

            ' Reports an empty catalog but does not stop. Later route checks then fail
            ' individually because the index is empty.
            If targets Is Nothing OrElse targets.Count = 0 Then
                findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                    "DRAVOLIORenderVerification.ElementCoverage.NoTargets",
                    "DRAVOLIORenderVerificationTargetCatalog",
                    "The official Render Verification target catalog returned no targets."))
            End If

            ' Without readable entries the row loop is skipped entirely, and the count checks
            ' below still run.
            If coverage Is Nothing OrElse coverage.Entries Is Nothing Then
                findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                    "DRAVOLIORenderVerification.ElementCoverage.NoComponentCoverage",
                    "DRAVOLIOQualityComponentCoverageMap",
                    "The component coverage map returned no readable entries."))
            Else
                ' Each row is checked for identity (duplicate, registered, on the dashboard)
                ' before its route is checked. This way a row with a blocking gap still reports
                ' identity problems first.
                For Each entry As DRAVOLIOQualityComponentCoverageEntry In coverage.Entries
                    If entry Is Nothing Then
                        findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                            "DRAVOLIORenderVerification.ElementCoverage.NullCoverageRow",
                            "DRAVOLIOQualityComponentCoverageMap",
                            "A null component coverage row cannot be displayed by the Render Verification dashboard."))
                        Continue For
                    End If

                    ' Rows are matched across the three maps by this key. The full name is
                    ' preferred and the type name is the fallback.
                    Dim key As String = NormalizeCoverageKey(entry.ComponentFullName, entry.ComponentTypeName)
                    ' A duplicate is reported but the row is still verified and counted. Its route
                    ' counts can therefore exceed the number of distinct components.
                    If Not coverageKeys.Add(key) Then
                        findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                            "DRAVOLIORenderVerification.ElementCoverage.DuplicateCoverageRow",
                            entry.ComponentTypeName,
                            "Component coverage contains a duplicate descriptor row."))
                    End If

                    If Not descriptorMap.ContainsKey(key) Then
                        findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                            "DRAVOLIORenderVerification.ElementCoverage.UnknownCoverageDescriptor",
                            entry.ComponentTypeName,
                            "Component coverage row is not backed by DRAVOLIOComponentRegistry.Components."))
                    End If

                    ' This stays Nothing when no dashboard row exists, so the route checks skip
                    ' their dashboard comparisons.
                    Dim dashboardEntry As DRAVOLIORenderVerificationElementCoverageEntry = Nothing
                    If Not dashboardMap.TryGetValue(key, dashboardEntry) Then
                        findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                            "DRAVOLIORenderVerification.ElementCoverage.MissingDashboardRow",
                            entry.ComponentTypeName,
                            "DRAVOLIORenderVerificationElementCoverageBuilder did not produce a dashboard row for this descriptor."))
                    End If

                    ' A gapped row yields one error and skips route verification. It adds to no
                    ' route count, so the route totals can sum to less than the coverage row
                    ' count.
                    If entry.HasBlockingGap Then
                        findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                            "DRAVOLIORenderVerification.ElementCoverage.BlockingCoverageGap",
                            entry.ComponentTypeName,
                            "Component coverage row is unclassified or lacks evidence: " & entry.ToString()))
                        Continue For
                    End If

                    ' Direct and family rows share the same verification and differ only in which
                    ' counter they increase. The five proof kinds share the contract route and one
                    ' counter.
                    Select Case entry.CoverageKind
                        Case DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario
                            directRouteCount += 1
                            VerifyRenderScenarioRoute(entry, dashboardEntry, targetIndex, findings)
                        Case DRAVOLIOQualityComponentCoverageKind.FamilyRenderScenario
                            familyRouteCount += 1
                            VerifyRenderScenarioRoute(entry, dashboardEntry, targetIndex, findings)
                        Case DRAVOLIOQualityComponentCoverageKind.AtomicContractProof,
                             DRAVOLIOQualityComponentCoverageKind.SizeLayoutContractProof,
                             DRAVOLIOQualityComponentCoverageKind.SurfaceMaterialProof,
                             DRAVOLIOQualityComponentCoverageKind.InteractionStateProof,
                             DRAVOLIOQualityComponentCoverageKind.SystemInventoryProof
                            contractProofRouteCount += 1
                            VerifyContractProofRoute(entry, dashboardEntry, targetIndex, findings)
                        ' Out-of-scope rows are errors here and add to no counter, so an excluded
                        ' descriptor always prevents closure.
                        Case DRAVOLIOQualityComponentCoverageKind.OutOfScopeWithReason
                            findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                                "DRAVOLIORenderVerification.ElementCoverage.OutOfScopeRow",
                                entry.ComponentTypeName,
                                "Render Verification element closure does not allow a registered descriptor to be hidden as out-of-scope."))
                        ' Any coverage kind added later lands here as an error until a case is
                        ' written for it.
                        Case Else
                            findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                                "DRAVOLIORenderVerification.ElementCoverage.UnknownCoverageKind",
                                entry.ComponentTypeName,
                                "Coverage kind is not accepted by the Render Verification element coverage dashboard."))
                    End Select
                Next
            End If

            ' A null graph counts as one blocking finding.
            If graph Is Nothing OrElse Not graph.IsComplete Then
                ' Reports at least one even if the graph is incomplete while its FindingCount is
                ' zero. For example, FindingCount 0 becomes 1, and FindingCount 4 stays 4.
                Dim graphFindings As Integer = If(graph Is Nothing, 1, Math.Max(1, graph.FindingCount))
                findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                    "DRAVOLIORenderVerification.ElementCoverage.GraphIncomplete",
                    "DRAVOLIORenderVerificationCoverageAudit",
                    "The target/scenario/capture/component coverage graph has " &
                    graphFindings.ToString(CultureInfo.InvariantCulture) & " blocking finding(s)."))
            End If

            ' Compares the coverage report's ComponentCount with the registry count, not with the
            ' number of rows iterated above. It runs only when both sides exist.
            If descriptors IsNot Nothing AndAlso coverage IsNot Nothing AndAlso coverage.ComponentCount <> descriptors.Count Then
                findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                    "DRAVOLIORenderVerification.ElementCoverage.DescriptorCoverageCountMismatch",
                    "DRAVOLIOComponentRegistry",
                    "Component coverage row count does not match the registered descriptor count."))
            End If

            ' Pairs with the report's IsClosed rule that dashboard rows must equal coverage rows.
            If coverage IsNot Nothing AndAlso dashboard IsNot Nothing AndAlso dashboard.ComponentCount <> coverage.ComponentCount Then
                findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                    "DRAVOLIORenderVerification.ElementCoverage.DashboardCountMismatch",
                    "DRAVOLIORenderVerificationElementCoverageBuilder",
                    "Dashboard element row count does not match the component coverage row count."))
            End If

            ' Added only when nothing at all was recorded. An Info finding from a system-inventory
            ' route therefore suppresses this entry.
            If findings.Count = 0 Then
                findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.Info(
                    "DRAVOLIORenderVerification.ElementCoverage.NoFindings",
                    "RenderVerificationSystem",
                    "Render Verification element coverage closure completed without warning or error findings."))
            End If

            ' Null inputs become zero counts, which leaves the report not closed because
            ' DescriptorCount must exceed zero.
            Return New DRAVOLIORenderVerificationElementCoverageClosureReport(
                If(descriptors Is Nothing, 0, descriptors.Count),
                If(coverage Is Nothing, 0, coverage.ComponentCount),
                If(dashboard Is Nothing, 0, dashboard.ComponentCount),
                targetIndex.TargetCount,
                targetIndex.ScenarioCount,
                DRAVOLIORenderVerificationShowcaseCapture.RegisteredSceneCount,
                directRouteCount,
                familyRouteCount,
                contractProofRouteCount,
                findings)
        End Function

        ''' <summary>
        ''' The target and scenario checks are independent, so one row can report both a missing
        ''' target and a wrong-target mismatch. For example, a row with no target id and a known
        ''' scenario belonging to target "B" yields VisualRouteMissingTarget and
        ''' VisualRouteWrongTarget.
        ''' </summary>
        Private Shared Sub VerifyRenderScenarioRoute(coverageEntry As DRAVOLIOQualityComponentCoverageEntry,
                                                     dashboardEntry As DRAVOLIORenderVerificationElementCoverageEntry,
                                                     targetIndex As TargetScenarioIndex,
                                                     findings As IList(Of DRAVOLIORenderVerificationElementCoverageClosureFinding))
            ' The caller already skips null rows, so this guards other callers.
            If coverageEntry Is Nothing Then Return

            ' A blank id and an id absent from the catalog are reported as different errors.
            If String.IsNullOrWhiteSpace(coverageEntry.TargetId) Then
                findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                    "DRAVOLIORenderVerification.ElementCoverage.VisualRouteMissingTarget",
                    coverageEntry.ComponentTypeName,
                    "Direct/family render coverage must name the official target id."))
            ElseIf Not targetIndex.ContainsTarget(coverageEntry.TargetId) Then
                findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                    "DRAVOLIORenderVerification.ElementCoverage.VisualRouteUnknownTarget",
                    coverageEntry.ComponentTypeName,
                    "Direct/family render coverage references a target that is not in DRAVOLIORenderVerificationTargetCatalog: " & coverageEntry.TargetId))
            End If

            ' Filled only by a successful TryGetScenario. The nested checks below read it only in
            ' that branch.
            Dim fact As ScenarioFact = Nothing
            If String.IsNullOrWhiteSpace(coverageEntry.ScenarioId) Then
                findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                    "DRAVOLIORenderVerification.ElementCoverage.VisualRouteMissingScenario",
                    coverageEntry.ComponentTypeName,
                    "Direct/family render coverage must name the official scenario id."))
            ElseIf Not targetIndex.TryGetScenario(coverageEntry.ScenarioId, fact) Then
                findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                    "DRAVOLIORenderVerification.ElementCoverage.VisualRouteUnknownScenario",
                    coverageEntry.ComponentTypeName,
                    "Direct/family render coverage references a scenario that is not in DRAVOLIORenderVerificationTargetCatalog: " & coverageEntry.ScenarioId))
            Else
                ' Case-insensitive comparison. For example, a coverage row naming target "A" with
                ' a scenario indexed under target "B" reports both ids.
                If Not String.Equals(fact.TargetId, coverageEntry.TargetId, StringComparison.OrdinalIgnoreCase) Then
                    findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                        "DRAVOLIORenderVerification.ElementCoverage.VisualRouteWrongTarget",
                        coverageEntry.ComponentTypeName,
                        "Scenario '" & coverageEntry.ScenarioId &
                        "' belongs to target '" & fact.TargetId &
                        "', not '" & coverageEntry.TargetId & "'."))
                End If

                ' The capture scene is looked up by the scenario's component key, not by the
                ' coverage row's names. A scenario with a blank component key is looked up with an
                ' empty string.
                If Not DRAVOLIORenderVerificationShowcaseCapture.HasRegisteredScene(fact.ComponentKey) Then
                    findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                        "DRAVOLIORenderVerification.ElementCoverage.VisualRouteMissingCaptureScene",
                        coverageEntry.ComponentTypeName,
                        "Scenario component key '" & fact.ComponentKey &
                        "' has no registered capture scene."))
                End If
            End If

            ' Dashboard comparisons run whatever the scenario lookup found, so a dashboard row can
            ' be checked against an unknown scenario id.
            If dashboardEntry IsNot Nothing Then
                ' String.Equals treats two nulls as equal but a null and an empty string as
                ' different.
                If Not String.Equals(dashboardEntry.TargetId, coverageEntry.TargetId, StringComparison.OrdinalIgnoreCase) Then
                    findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                        "DRAVOLIORenderVerification.ElementCoverage.DashboardTargetMismatch",
                        coverageEntry.ComponentTypeName,
                        "Dashboard row target id does not match the component coverage route."))
                End If

                If Not String.Equals(dashboardEntry.ScenarioId, coverageEntry.ScenarioId, StringComparison.OrdinalIgnoreCase) Then
                    findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                        "DRAVOLIORenderVerification.ElementCoverage.DashboardScenarioMismatch",
                        coverageEntry.ComponentTypeName,
                        "Dashboard row scenario id does not match the component coverage route."))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Only a null evidence key is checked without a dashboard row. The missing dashboard row
        ''' itself is already reported by the caller.
        ''' </summary>
        Private Shared Sub VerifyContractProofRoute(coverageEntry As DRAVOLIOQualityComponentCoverageEntry,
                                                    dashboardEntry As DRAVOLIORenderVerificationElementCoverageEntry,
                                                    targetIndex As TargetScenarioIndex,
                                                    findings As IList(Of DRAVOLIORenderVerificationElementCoverageClosureFinding))
            If coverageEntry Is Nothing Then Return

            If String.IsNullOrWhiteSpace(coverageEntry.EvidenceKey) Then
                findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                    "DRAVOLIORenderVerification.ElementCoverage.ContractProofMissingEvidence",
                    coverageEntry.ComponentTypeName,
                    "Contract/system proof coverage must expose a stable evidence key."))
            End If

            If dashboardEntry IsNot Nothing Then
                ' Relies on the dashboard having been built with no snapshot, as done in
                ' VerifyCurrent.
                If dashboardEntry.State <> DRAVOLIORenderVerificationElementCoverageState.ContractProof Then
                    findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                        "DRAVOLIORenderVerification.ElementCoverage.ContractDashboardStateMismatch",
                        coverageEntry.ComponentTypeName,
                        "A contract/system proof row must be displayed as ContractProof when no snapshot is supplied."))
                End If

                ' Blank dashboard targets are split by kind. Atomic proof gets a warning, which
                ' does not block closure. System inventory gets Info. The remaining three proof
                ' kinds get an error.
                If String.IsNullOrWhiteSpace(dashboardEntry.TargetId) Then
                    If coverageEntry.CoverageKind = DRAVOLIOQualityComponentCoverageKind.AtomicContractProof Then
                        findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.Warning(
                            "DRAVOLIORenderVerification.ElementCoverage.AtomicContractOnlyRoute",
                            coverageEntry.ComponentTypeName,
                            "Atomic contract proof remains descriptor-only; this is allowed but monitored because no PNG target is required for this route."))
                    ElseIf coverageEntry.CoverageKind = DRAVOLIOQualityComponentCoverageKind.SystemInventoryProof Then
                        findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.Info(
                            "DRAVOLIORenderVerification.ElementCoverage.SystemInventoryReadModelRoute",
                            coverageEntry.ComponentTypeName,
                            "System inventory proof is displayed through the Render Verification dashboard read model/DataGrid; no PNG target is required for this route."))
                    Else
                        findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                            "DRAVOLIORenderVerification.ElementCoverage.ContractProofMissingTarget",
                            coverageEntry.ComponentTypeName,
                            "Contract proof row must resolve to a proof target unless it is explicitly atomic or system-inventory read-model proof."))
                    End If
                ElseIf Not targetIndex.ContainsTarget(dashboardEntry.TargetId) Then
                    ' The target is read from the dashboard row, not from the coverage row, and
                    ' must exist in the catalog index.
                    findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                        "DRAVOLIORenderVerification.ElementCoverage.ContractProofUnknownTarget",
                        coverageEntry.ComponentTypeName,
                        "Contract/system proof row resolves to an unknown target: " & dashboardEntry.TargetId))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds a case-insensitive lookup from normalized descriptor key to descriptor. It also
        ''' records null and duplicate descriptors into the shared findings list.
        ''' </summary>
        Private Shared Function BuildDescriptorNameMap(descriptors As IEnumerable(Of DRAVOLIOComponentDescriptor),
                                                       findings As IList(Of DRAVOLIORenderVerificationElementCoverageClosureFinding)) _
            As Dictionary(Of String, DRAVOLIOComponentDescriptor)
            Dim result As New Dictionary(Of String, DRAVOLIOComponentDescriptor)(StringComparer.OrdinalIgnoreCase)
            ' With no registry, the map stays empty and every coverage row will later report
            ' UnknownCoverageDescriptor.
            If descriptors Is Nothing Then Return result

            For Each descriptor As DRAVOLIOComponentDescriptor In descriptors
                ' A descriptor without a component type cannot produce a key, so it is treated
                ' like a null descriptor.
                If descriptor Is Nothing OrElse descriptor.ComponentType Is Nothing Then
                    findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                        "DRAVOLIORenderVerification.ElementCoverage.NullDescriptor",
                        "DRAVOLIOComponentRegistry",
                        "A null component descriptor cannot be represented by Render Verification."))
                    Continue For
                End If

                Dim key As String = NormalizeCoverageKey(descriptor.ComponentType.FullName, descriptor.ComponentType.Name)
                ' The first descriptor for a key wins. Later ones only produce a
                ' DuplicateDescriptor error.
                If result.ContainsKey(key) Then
                    findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                        "DRAVOLIORenderVerification.ElementCoverage.DuplicateDescriptor",
                        descriptor.ComponentType.Name,
                        "DRAVOLIOComponentRegistry contains a duplicate component descriptor key."))
                Else
                    result.Add(key, descriptor)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Indexes dashboard rows by the same key rule used for coverage rows, so each coverage row
        ''' can be paired with its dashboard row.
        ''' </summary>
        Private Shared Function BuildDashboardRowMap(report As DRAVOLIORenderVerificationElementCoverageReport,
                                                     findings As IList(Of DRAVOLIORenderVerificationElementCoverageClosureFinding)) _
            As Dictionary(Of String, DRAVOLIORenderVerificationElementCoverageEntry)
            Dim result As New Dictionary(Of String, DRAVOLIORenderVerificationElementCoverageEntry)(StringComparer.OrdinalIgnoreCase)
            ' An absent report gives an empty map, so each coverage row then reports
            ' MissingDashboardRow.
            If report Is Nothing OrElse report.Entries Is Nothing Then Return result

            For Each entry As DRAVOLIORenderVerificationElementCoverageEntry In report.Entries
                If entry Is Nothing Then
                    findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                        "DRAVOLIORenderVerification.ElementCoverage.NullDashboardRow",
                        "DRAVOLIORenderVerificationElementCoverageBuilder",
                        "A null dashboard row cannot be displayed by Render Verification."))
                    Continue For
                End If

                Dim key As String = NormalizeCoverageKey(entry.ComponentFullName, entry.ComponentTypeName)
                ' The first dashboard row for a key is kept for comparison. Later ones are
                ' reported and ignored.
                If result.ContainsKey(key) Then
                    findings.Add(DRAVOLIORenderVerificationElementCoverageClosureFinding.[Error](
                        "DRAVOLIORenderVerification.ElementCoverage.DuplicateDashboardRow",
                        entry.ComponentTypeName,
                        "DRAVOLIORenderVerificationElementCoverageBuilder produced a duplicate dashboard row."))
                Else
                    result.Add(key, entry)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Returns the trimmed full name when it is non-blank, otherwise the trimmed type name, and
        ''' an empty string when both are null or blank. For example, (" Ns.Button ", "Button")
        ''' gives "Ns.Button", and (Nothing, " Button ") gives "Button". The maps compare keys
        ''' case-insensitively.
        ''' </summary>
        Private Shared Function NormalizeCoverageKey(fullName As String, typeName As String) As String
            Dim value As String = (If(fullName, String.Empty)).Trim()
            If value.Length > 0 Then Return value
            Return (If(typeName, String.Empty)).Trim()
        End Function

        ''' <summary>
        ''' Records one scenario's owning target, its id and its component key. Each value is
        ''' trimmed, and a null becomes an empty string.
        ''' </summary>
        Private NotInheritable Class ScenarioFact
            Friend Sub New(targetId As String, scenarioId As String, componentKey As String)
                Me.TargetId = (If(targetId, String.Empty)).Trim()
                Me.ScenarioId = (If(scenarioId, String.Empty)).Trim()
                Me.ComponentKey = (If(componentKey, String.Empty)).Trim()
            End Sub

            Friend ReadOnly Property TargetId As String
            Friend ReadOnly Property ScenarioId As String
            Friend ReadOnly Property ComponentKey As String
        End Class

        ''' <summary>
        ''' Case-insensitive lookup of catalog target ids and scenario ids, built once per
        ''' verification run.
        ''' </summary>
        Private NotInheritable Class TargetScenarioIndex
            ''' <summary>
            ''' Holds only trimmed, non-blank target ids.
            ''' </summary>
            Private ReadOnly _targetIds As HashSet(Of String)
            ''' <summary>
            ''' Maps a scenario id to the facts of the first target that declared it.
            ''' </summary>
            Private ReadOnly _scenarioFacts As Dictionary(Of String, ScenarioFact)

            Private Sub New(targetIds As HashSet(Of String),
                            scenarioFacts As Dictionary(Of String, ScenarioFact))
                _targetIds = targetIds
                _scenarioFacts = scenarioFacts
            End Sub

            Friend ReadOnly Property TargetCount As Integer
                Get
                    Return _targetIds.Count
                End Get
            End Property

            Friend ReadOnly Property ScenarioCount As Integer
                Get
                    Return _scenarioFacts.Count
                End Get
            End Property

            ''' <summary>
            ''' Null targets and null or blank-id scenarios are skipped.
            ''' </summary>
            Friend Shared Function Build(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget)) As TargetScenarioIndex
                Dim targetIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim scenarioFacts As New Dictionary(Of String, ScenarioFact)(StringComparer.OrdinalIgnoreCase)

                If targets IsNot Nothing Then
                    For Each target As DRAVOLIORenderVerificationTarget In targets
                        If target Is Nothing Then Continue For

                        ' A target with a blank id is not added to the target set, but its
                        ' scenarios are still indexed with an empty target id.
                        Dim targetId As String = (If(target.Id, String.Empty)).Trim()
                        If targetId.Length > 0 Then targetIds.Add(targetId)
                        ' Without a scenario list the target still counts toward TargetCount.
                        If target.Scenarios Is Nothing Then Continue For

                        For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                            If scenario Is Nothing OrElse String.IsNullOrWhiteSpace(scenario.Id) Then Continue For
                            ' Duplicate scenario ids keep the first target's facts and are not
                            ' reported.
                            If scenarioFacts.ContainsKey(scenario.Id) Then Continue For
                            scenarioFacts.Add(scenario.Id, New ScenarioFact(targetId, scenario.Id, scenario.ComponentKey))
                        Next
                    Next
                End If

                Return New TargetScenarioIndex(targetIds, scenarioFacts)
            End Function

            ''' <summary>
            ''' Trims the input and returns False for a null or blank id rather than probing the
            ''' set.
            ''' </summary>
            Friend Function ContainsTarget(targetId As String) As Boolean
                Dim key As String = (If(targetId, String.Empty)).Trim()
                Return key.Length > 0 AndAlso _targetIds.Contains(key)
            End Function

            ''' <summary>
            ''' Sets fact to Nothing before any early return, so a False result never leaves an
            ''' earlier value. Blank ids return False without a lookup.
            ''' </summary>
            Friend Function TryGetScenario(scenarioId As String, ByRef fact As ScenarioFact) As Boolean
                fact = Nothing
                Dim key As String = (If(scenarioId, String.Empty)).Trim()
                If key.Length = 0 Then Return False
                Return _scenarioFacts.TryGetValue(key, fact)
            End Function
        End Class
    End Class
End Namespace
