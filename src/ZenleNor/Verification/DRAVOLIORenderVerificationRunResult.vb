' Holds the result of one verification run. It keeps the snapshot, diff and finding lists, fixed
' when the object is built. It also derives a pass/fail verdict and per-outcome scenario counts,
' which are recomputed from the diffs on each read. The runner creates it in two cases: early,
' when the gate is not ready, with empty snapshot and diff lists, and again after all scenarios
' have been processed.
Namespace ZenleNor.Verification

    Friend NotInheritable Class DRAVOLIORenderVerificationRunResult

        Private ReadOnly _snapshots As IReadOnlyList(Of DRAVOLIORenderSnapshotResult)
        Private ReadOnly _diffs As IReadOnlyList(Of DRAVOLIORenderDiffResult)
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIORenderVerificationFinding)

        Friend Sub New(snapshots As IEnumerable(Of DRAVOLIORenderSnapshotResult),
                       diffs As IEnumerable(Of DRAVOLIORenderDiffResult),
                       findings As IEnumerable(Of DRAVOLIORenderVerificationFinding))

            ' A null sequence becomes an empty array, and null elements are dropped. ToArray takes
            ' a copy, so later changes to the caller's lists do not show here, and no property
            ' ever returns Nothing or a list containing Nothing.
            _snapshots = If(snapshots Is Nothing, Array.Empty(Of DRAVOLIORenderSnapshotResult)(), snapshots.Where(Function(snapshot) snapshot IsNot Nothing).ToArray())
            _diffs = If(diffs Is Nothing, Array.Empty(Of DRAVOLIORenderDiffResult)(), diffs.Where(Function(diff) diff IsNot Nothing).ToArray())
            _findings = If(findings Is Nothing, Array.Empty(Of DRAVOLIORenderVerificationFinding)(), findings.Where(Function(finding) finding IsNot Nothing).ToArray())
        End Sub

        Friend ReadOnly Property Snapshots As IReadOnlyList(Of DRAVOLIORenderSnapshotResult)
            Get
                Return _snapshots
            End Get
        End Property

        Friend ReadOnly Property Diffs As IReadOnlyList(Of DRAVOLIORenderDiffResult)
            Get
                Return _diffs
            End Get
        End Property

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIORenderVerificationFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property Passed As Boolean
            Get
                ' All three conditions must hold: no blocking finding, at least one diff, and
                ' every diff passed. A run with zero diffs therefore fails even with no findings.
                ' That happens after a not-ready gate or when there are no scenarios.
                Return _findings.All(Function(finding) Not finding.IsBlocking) AndAlso
                       _diffs.Count > 0 AndAlso
                       _diffs.All(Function(diff) diff.Passed)
            End Get
        End Property

        Friend ReadOnly Property MatchedScenarioCount As Integer
            Get
                ' Each count property rescans the diffs on every call, matching one outcome value.
                ' A diff counts in exactly one of the four totals, or in none if its outcome is
                ' another value.
                Return Enumerable.Count(_diffs, Function(diff) diff.Outcome = DRAVOLIORenderVerificationOutcome.Passed)
            End Get
        End Property

        Friend ReadOnly Property SeededScenarioCount As Integer
            Get
                Return Enumerable.Count(_diffs, Function(diff) diff.Outcome = DRAVOLIORenderVerificationOutcome.BaselineSeeded)
            End Get
        End Property

        Friend ReadOnly Property FailedScenarioCount As Integer
            Get
                Return Enumerable.Count(_diffs, Function(diff) diff.Outcome = DRAVOLIORenderVerificationOutcome.Failed)
            End Get
        End Property

        Friend ReadOnly Property InvalidScenarioCount As Integer
            Get
                Return Enumerable.Count(_diffs, Function(diff) diff.Outcome = DRAVOLIORenderVerificationOutcome.Invalid)
            End Get
        End Property

        Friend ReadOnly Property RequiresApproval As Boolean
            Get
                ' This is independent of Passed. A single seeded scenario makes approval required
                ' whatever the other diffs say.
                Return SeededScenarioCount > 0
            End Get
        End Property

    End Class

End Namespace
