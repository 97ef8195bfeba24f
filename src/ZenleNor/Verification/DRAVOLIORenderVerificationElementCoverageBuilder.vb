' Joins each component coverage entry with the matching row of a render verification snapshot,
' producing one element coverage entry with a state, an evidence route text and a summary.
' BuildCurrent takes the current component coverage map and audits every catalog target against
' it, then passes both to Build. Build first indexes the snapshot rows by scenario id and by
' target id through SnapshotIndex. It then turns each non-null coverage entry into an element
' entry, in input order. The graph report is not inspected here and goes into the result report as
' given.
Imports System.Collections.Generic
Imports ZenleNor.Certification

Namespace ZenleNor.Verification
    Friend NotInheritable Class DRAVOLIORenderVerificationElementCoverageBuilder

#Region "Constructor"
        Private Sub New()
        End Sub
#End Region

#Region "Current"
        ''' <summary>
        ''' The same componentCoverage instance feeds both the graph audit and the element join, so
        ''' both parts of the returned report describe one coverage map.
        ''' </summary>
        Friend Shared Function BuildCurrent(ByVal snapshot As DRAVOLIORenderVerificationSnapshot) As DRAVOLIORenderVerificationElementCoverageReport
            Dim componentCoverage As DRAVOLIOQualityComponentCoverageReport = DRAVOLIOQualityComponentCoverageMap.BuildCurrent()
            Dim graphReport As DRAVOLIORenderVerificationCoverageReport =
                DRAVOLIORenderVerificationCoverageAudit.Build(DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets(), componentCoverage)

            Return Build(componentCoverage, graphReport, snapshot)
        End Function
#End Region

#Region "Build"
        ''' <summary>
        ''' A null coverage report or null Entries gives an empty entry list, and graphReport is
        ''' still attached. A null snapshot gives an empty index, so every lookup misses.
        ''' Render-scenario kinds then resolve to MissingSnapshot and other kinds to ContractProof.
        ''' </summary>
        Friend Shared Function Build(ByVal componentCoverage As DRAVOLIOQualityComponentCoverageReport,
                                     ByVal graphReport As DRAVOLIORenderVerificationCoverageReport,
                                     ByVal snapshot As DRAVOLIORenderVerificationSnapshot) As DRAVOLIORenderVerificationElementCoverageReport
            Dim entries As List(Of DRAVOLIORenderVerificationElementCoverageEntry) = New List(Of DRAVOLIORenderVerificationElementCoverageEntry)
            Dim snapshotIndex As SnapshotIndex = SnapshotIndex.Build(snapshot)

            If componentCoverage Is Nothing OrElse componentCoverage.Entries Is Nothing Then
                Return New DRAVOLIORenderVerificationElementCoverageReport(entries, graphReport)
            End If

            For Each coverageEntry As DRAVOLIOQualityComponentCoverageEntry In componentCoverage.Entries
                ' Null coverage entries are dropped, so the output can hold fewer entries than the
                ' input.
                If coverageEntry Is Nothing Then
                    Continue For
                End If

                entries.Add(CreateEntry(coverageEntry, snapshotIndex))
            Next

            Return New DRAVOLIORenderVerificationElementCoverageReport(entries, graphReport)
        End Function
#End Region

#Region "Entry"
        ''' <summary>
        ''' A blocking gap short-circuits before any snapshot lookup. The entry keeps its own target
        ''' and scenario ids with no fallback, gets state Unclassified and route "MissingCoverage",
        ''' and has no snapshot row, so IsBlocking is true for it.
        ''' </summary>
        Private Shared Function CreateEntry(ByVal coverageEntry As DRAVOLIOQualityComponentCoverageEntry,
                                            ByVal snapshotIndex As SnapshotIndex) As DRAVOLIORenderVerificationElementCoverageEntry
            If coverageEntry.HasBlockingGap Then
                Return New DRAVOLIORenderVerificationElementCoverageEntry(
                    coverageEntry.ComponentTypeName,
                    coverageEntry.ComponentFullName,
                    coverageEntry.CategoryName,
                    coverageEntry.CoverageKind,
                    coverageEntry.EvidenceKey,
                    coverageEntry.TargetId,
                    coverageEntry.ScenarioId,
                    DRAVOLIORenderVerificationElementCoverageState.Unclassified,
                    "MissingCoverage",
                    Nothing,
                    "Component coverage map could not classify this descriptor into a trusted proof route.")
            End If

            ' The joined row is resolved first because the state, the scenario fallback, the route
            ' text and the summary all depend on it. The state must be known before the route
            ' text, which checks for MissingSnapshot.
            Dim visualEntry As DRAVOLIORenderVerificationEntry = ResolveVisualEntry(coverageEntry, snapshotIndex)
            Dim state As DRAVOLIORenderVerificationElementCoverageState = ResolveState(coverageEntry, visualEntry)
            ' A blank target id falls back to the kind's fixed proof target. For example,
            ' SizeLayoutContractProof with no TargetId reports "responsive-layout-matrix". Kinds
            ' without a fixed target keep an empty id.
            Dim targetId As String = If(String.IsNullOrWhiteSpace(coverageEntry.TargetId), ResolveProofTargetId(coverageEntry.CoverageKind), coverageEntry.TargetId)
            ' The scenario id is taken from the joined row only when the coverage entry has none
            ' of its own. With no joined row, a blank id stays blank.
            Dim scenarioId As String = If(String.IsNullOrWhiteSpace(coverageEntry.ScenarioId) AndAlso visualEntry IsNot Nothing, visualEntry.ScenarioId, coverageEntry.ScenarioId)
            Dim evidenceRouteText As String = ResolveEvidenceRouteText(coverageEntry, visualEntry, state)
            Dim summary As String = BuildSummary(coverageEntry, visualEntry, state, evidenceRouteText)

            Return New DRAVOLIORenderVerificationElementCoverageEntry(
                coverageEntry.ComponentTypeName,
                coverageEntry.ComponentFullName,
                coverageEntry.CategoryName,
                coverageEntry.CoverageKind,
                coverageEntry.EvidenceKey,
                targetId,
                scenarioId,
                state,
                evidenceRouteText,
                visualEntry,
                summary)
        End Function
#End Region

#Region "State"
        ''' <summary>
        ''' Render-scenario kinds require a snapshot row, and without one they get the blocking
        ''' MissingSnapshot state. Other kinds use a row's outcome when one was joined and otherwise
        ''' fall back to the non-blocking ContractProof. For example, an InteractionStateProof entry
        ''' with no ids joins through "core-controls", and if that row failed it becomes Changed.
        ''' </summary>
        Private Shared Function ResolveState(ByVal coverageEntry As DRAVOLIOQualityComponentCoverageEntry,
                                             ByVal visualEntry As DRAVOLIORenderVerificationEntry) As DRAVOLIORenderVerificationElementCoverageState
            If coverageEntry.CoverageKind = DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario OrElse
               coverageEntry.CoverageKind = DRAVOLIOQualityComponentCoverageKind.FamilyRenderScenario Then
                If visualEntry Is Nothing Then
                    Return DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot
                End If

                Return ResolveSnapshotState(visualEntry)
            End If

            If visualEntry IsNot Nothing Then
                Return ResolveSnapshotState(visualEntry)
            End If

            Return DRAVOLIORenderVerificationElementCoverageState.ContractProof
        End Function

        ''' <summary>
        ''' Passed maps to Matched, BaselineSeeded to VisualReview and Failed to Changed. Any other
        ''' outcome becomes Invalid, which IsBlocking treats as blocking.
        ''' </summary>
        Private Shared Function ResolveSnapshotState(ByVal entry As DRAVOLIORenderVerificationEntry) As DRAVOLIORenderVerificationElementCoverageState
            If entry Is Nothing Then
                Return DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot
            End If

            Select Case entry.Outcome
                Case DRAVOLIORenderVerificationOutcome.Passed
                    Return DRAVOLIORenderVerificationElementCoverageState.Matched

                Case DRAVOLIORenderVerificationOutcome.BaselineSeeded
                    Return DRAVOLIORenderVerificationElementCoverageState.VisualReview

                Case DRAVOLIORenderVerificationOutcome.Failed
                    Return DRAVOLIORenderVerificationElementCoverageState.Changed

                Case Else
                    Return DRAVOLIORenderVerificationElementCoverageState.Invalid

            End Select
        End Function
#End Region

#Region "Visual Join"
        ''' <summary>
        ''' Lookups run in priority order: the entry's scenario id, then its own target id, then the
        ''' kind's fixed proof target. A scenario hit wins even when a target id is also set. An
        ''' entry whose own ids miss can still join the proof target's row. Target lookups return
        ''' the per-target representative chosen by SnapshotIndex, not necessarily the first row
        ''' seen.
        ''' </summary>
        Private Shared Function ResolveVisualEntry(ByVal coverageEntry As DRAVOLIOQualityComponentCoverageEntry,
                                                   ByVal snapshotIndex As SnapshotIndex) As DRAVOLIORenderVerificationEntry
            If snapshotIndex Is Nothing Then
                Return Nothing
            End If

            Dim entry As DRAVOLIORenderVerificationEntry = Nothing

            If Not String.IsNullOrWhiteSpace(coverageEntry.ScenarioId) Then
                entry = snapshotIndex.FindByScenarioId(coverageEntry.ScenarioId)
                If entry IsNot Nothing Then
                    Return entry
                End If
            End If

            If Not String.IsNullOrWhiteSpace(coverageEntry.TargetId) Then
                entry = snapshotIndex.FindByTargetId(coverageEntry.TargetId)
                If entry IsNot Nothing Then
                    Return entry
                End If
            End If

            ' This last fallback only runs when neither of the entry's own ids matched a row.
            Dim targetId As String = ResolveProofTargetId(coverageEntry.CoverageKind)
            If Not String.IsNullOrWhiteSpace(targetId) Then
                Return snapshotIndex.FindByTargetId(targetId)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Only three kinds have a fixed proof target. SystemInventoryProof and every other kind
        ''' return an empty string, so the fallback lookup finds nothing for them.
        ''' </summary>
        Private Shared Function ResolveProofTargetId(ByVal kind As DRAVOLIOQualityComponentCoverageKind) As String
            Select Case kind
                Case DRAVOLIOQualityComponentCoverageKind.SurfaceMaterialProof
                    Return "surface-material-proof"

                Case DRAVOLIOQualityComponentCoverageKind.SizeLayoutContractProof
                    Return "responsive-layout-matrix"

                Case DRAVOLIOQualityComponentCoverageKind.InteractionStateProof
                    Return "core-controls"

                Case DRAVOLIOQualityComponentCoverageKind.SystemInventoryProof
                    Return String.Empty

                Case Else
                    Return String.Empty
            End Select
        End Function
#End Region

#Region "Route Text"
        ''' <summary>
        ''' Render-scenario kinds report only whether a visual was captured. For other kinds a
        ''' joined row is checked before the inventory case, so a SystemInventoryProof entry with a
        ''' row reports "RuntimeProofWithVisualRow" rather than "InventoryReadModelProof". A null
        ''' entry yields the same "MissingCoverage" text used for blocking gaps.
        ''' </summary>
        Private Shared Function ResolveEvidenceRouteText(ByVal coverageEntry As DRAVOLIOQualityComponentCoverageEntry,
                                                         ByVal visualEntry As DRAVOLIORenderVerificationEntry,
                                                         ByVal state As DRAVOLIORenderVerificationElementCoverageState) As String
            If coverageEntry Is Nothing Then
                Return "MissingCoverage"
            End If

            If coverageEntry.CoverageKind = DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario OrElse
               coverageEntry.CoverageKind = DRAVOLIOQualityComponentCoverageKind.FamilyRenderScenario Then
                If visualEntry Is Nothing OrElse state = DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot Then
                    Return "MissingVisualEvidence"
                End If

                Return "VisualCaptured"
            End If

            If visualEntry IsNot Nothing Then
                Return "RuntimeProofWithVisualRow"
            End If

            If coverageEntry.CoverageKind = DRAVOLIOQualityComponentCoverageKind.SystemInventoryProof Then
                Return "InventoryReadModelProof"
            End If

            Return "ContractProofOnly"
        End Function

        ''' <summary>
        ''' A blank coverage summary is replaced by a default sentence, and the route text is always
        ''' appended. With a row the summary ends, for example, "Evidence route: VisualCaptured.
        ''' Snapshot row: &lt;target&gt; / &lt;display&gt; / Matched." The state is printed by its
        ''' enum name, so VisualReview appears as "VisualReview", not as StateText's "Review".
        ''' </summary>
        Private Shared Function BuildSummary(ByVal coverageEntry As DRAVOLIOQualityComponentCoverageEntry,
                                             ByVal visualEntry As DRAVOLIORenderVerificationEntry,
                                             ByVal state As DRAVOLIORenderVerificationElementCoverageState,
                                             ByVal evidenceRouteText As String) As String
            Dim baseSummary As String = If(String.IsNullOrWhiteSpace(coverageEntry.Summary), "Coverage route is registered.", coverageEntry.Summary)

            If visualEntry Is Nothing Then
                If coverageEntry.CoverageKind = DRAVOLIOQualityComponentCoverageKind.DirectRenderScenario OrElse
                   coverageEntry.CoverageKind = DRAVOLIOQualityComponentCoverageKind.FamilyRenderScenario Then
                    Return baseSummary & " Evidence route: " & evidenceRouteText & ". A visual capture is expected for this descriptor route, but no snapshot row was joined."
                End If

                Return baseSummary & " Evidence route: " & evidenceRouteText & ". No PNG row is required for this explicit contract-only proof route."
            End If

            Return baseSummary & " Evidence route: " & evidenceRouteText & ". Snapshot row: " & visualEntry.TargetName & " / " & visualEntry.DisplayName & " / " & state.ToString() & "."
        End Function
#End Region

#Region "Snapshot Index"
        ''' <summary>
        ''' Built once per Build call from the snapshot rows, and only read afterwards, through the
        ''' two Find methods.
        ''' </summary>
        Private NotInheritable Class SnapshotIndex

#Region "Fields"
            ''' <summary>
            ''' Holds the first row seen for each scenario id; later rows with the same id are
            ''' ignored.
            ''' </summary>
            Private ReadOnly _byScenarioId As Dictionary(Of String, DRAVOLIORenderVerificationEntry)
            ''' <summary>
            ''' Holds one representative row per target id, kept or replaced according to
            ''' IsBetterRepresentative.
            ''' </summary>
            Private ReadOnly _byTargetId As Dictionary(Of String, DRAVOLIORenderVerificationEntry)
#End Region

#Region "Constructors"

            Private Sub New(ByVal byScenarioId As Dictionary(Of String, DRAVOLIORenderVerificationEntry),
                            ByVal byTargetId As Dictionary(Of String, DRAVOLIORenderVerificationEntry))
                Me._byScenarioId = byScenarioId
                Me._byTargetId = byTargetId
            End Sub

#End Region

#Region "Build"
            Friend Shared Function Build(ByVal snapshot As DRAVOLIORenderVerificationSnapshot) As SnapshotIndex
                ' Both dictionaries ignore case, so "Core-Controls" in a snapshot matches the
                ' fixed id "core-controls".
                Dim byScenarioId As Dictionary(Of String, DRAVOLIORenderVerificationEntry) = New Dictionary(Of String, DRAVOLIORenderVerificationEntry)(StringComparer.OrdinalIgnoreCase)
                Dim byTargetId As Dictionary(Of String, DRAVOLIORenderVerificationEntry) = New Dictionary(Of String, DRAVOLIORenderVerificationEntry)(StringComparer.OrdinalIgnoreCase)

                If snapshot Is Nothing OrElse snapshot.Entries Is Nothing Then
                    Return New SnapshotIndex(byScenarioId, byTargetId)
                End If

                For Each entry As DRAVOLIORenderVerificationEntry In snapshot.Entries
                    If entry Is Nothing Then
                        Continue For
                    End If

                    ' The ContainsKey check keeps the first row for a duplicate scenario id and
                    ' stops Add from throwing on the repeat.
                    If Not String.IsNullOrWhiteSpace(entry.ScenarioId) AndAlso Not byScenarioId.ContainsKey(entry.ScenarioId) Then
                        byScenarioId.Add(entry.ScenarioId, entry)
                    End If

                    If Not String.IsNullOrWhiteSpace(entry.TargetId) Then
                        Dim currentRepresentative As DRAVOLIORenderVerificationEntry = Nothing

                        ' The first row for a target is always stored. A later row replaces it
                        ' only when it ranks higher, and the indexer assignment adds or overwrites
                        ' without throwing.
                        If Not byTargetId.TryGetValue(entry.TargetId, currentRepresentative) OrElse
                           IsBetterRepresentative(entry, currentRepresentative) Then
                            byTargetId(entry.TargetId) = entry
                        End If

                    End If

                Next

                Return New SnapshotIndex(byScenarioId, byTargetId)
            End Function
#End Region

#Region "Find"
            ''' <summary>
            ''' A blank or null id returns Nothing before the dictionary is touched, so a null key
            ''' never reaches it.
            ''' </summary>
            Friend Function FindByScenarioId(ByVal scenarioId As String) As DRAVOLIORenderVerificationEntry
                If String.IsNullOrWhiteSpace(scenarioId) Then
                    Return Nothing
                End If

                Dim entry As DRAVOLIORenderVerificationEntry = Nothing
                If Me._byScenarioId.TryGetValue(scenarioId, entry) Then
                    Return entry
                End If

                Return Nothing
            End Function
#End Region

#Region "Find"
            Friend Function FindByTargetId(ByVal targetId As String) As DRAVOLIORenderVerificationEntry
                If String.IsNullOrWhiteSpace(targetId) Then
                    Return Nothing
                End If

                Dim entry As DRAVOLIORenderVerificationEntry = Nothing
                If Me._byTargetId.TryGetValue(targetId, entry) Then
                    Return entry
                End If

                Return Nothing
            End Function
#End Region

#Region "Private Helpers"
            ''' <summary>
            ''' A higher outcome score wins. On a tie, the row whose scenario id sorts first,
            ''' ordinal and ignoring case, wins. For example, Failed (2) against Passed (4) keeps
            ''' Passed in either order, and two Passed rows with scenarios "b" and "a" keep "a". A
            ''' null scenario id sorts before any non-null one.
            ''' </summary>
            Private Shared Function IsBetterRepresentative(ByVal candidate As DRAVOLIORenderVerificationEntry, ByVal current As DRAVOLIORenderVerificationEntry) As Boolean
                If current Is Nothing Then
                    Return True
                End If

                If candidate Is Nothing Then
                    Return False
                End If

                Dim candidateScore As Integer = Score(candidate)
                Dim currentScore As Integer = Score(current)

                If candidateScore <> currentScore Then
                    Return candidateScore > currentScore
                End If

                Return String.Compare(candidate.ScenarioId, current.ScenarioId, StringComparison.OrdinalIgnoreCase) < 0
            End Function
#End Region

#Region "Private Helpers"
            ''' <summary>
            ''' Ranks outcomes for representative selection: Passed 4, BaselineSeeded 3, Failed 2,
            ''' any other outcome 1, and a null row 0.
            ''' </summary>
            Private Shared Function Score(ByVal entry As DRAVOLIORenderVerificationEntry) As Integer
                If entry Is Nothing Then
                    Return 0
                End If

                Select Case entry.Outcome
                    Case DRAVOLIORenderVerificationOutcome.Passed
                        Return 4

                    Case DRAVOLIORenderVerificationOutcome.BaselineSeeded
                        Return 3

                    Case DRAVOLIORenderVerificationOutcome.Failed
                        Return 2

                    Case Else
                        Return 1

                End Select
            End Function
#End Region

        End Class
#End Region

    End Class
End Namespace
