' Runs render verification for a set of targets. The targets are first checked against the
' baseline store by the gate. Each non-null scenario is then captured and judged in order: Invalid
' for a missing or wrongly sized bitmap; BaselineSeeded or Failed when no baseline exists,
' depending on the baseline mode; Passed when the stored PNG hash matches; otherwise a pixel
' comparison. Store directories are created only after the gate reports ready. Progress is
' reported before each capture and after each scenario finishes, against a total counted up front.
Imports SkiaSharp

Namespace ZenleNor.Verification

    Friend NotInheritable Class DRAVOLIORenderVerificationRunner

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A null capture delegate throws. Null options default to CompareOnly with Nothing as the
        ''' second argument. Targets is enumerated up to three times (gate, counting, main loop), so
        ''' it must yield the same items each time.
        ''' </summary>
        Friend Shared Function Run(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget),
                                   store As DRAVOLIORenderBaselineStore,
                                   capture As DRAVOLIORenderCaptureHandler,
                                   Optional options As DRAVOLIORenderVerificationOptions = Nothing,
                                   Optional progress As IProgress(Of DRAVOLIORenderVerificationProgressInfo) = Nothing) As DRAVOLIORenderVerificationRunResult

            If capture Is Nothing Then
                Throw New ArgumentNullException(NameOf(capture))
            End If

            If options Is Nothing Then
                options = New DRAVOLIORenderVerificationOptions(DRAVOLIORenderBaselineMode.CompareOnly, Nothing)
            End If

            Dim snapshots As New List(Of DRAVOLIORenderSnapshotResult)()
            Dim diffs As New List(Of DRAVOLIORenderDiffResult)()
            Dim findings As New List(Of DRAVOLIORenderVerificationFinding)()

            ' The gate's findings go into the result even when it is ready, so non-blocking
            ' findings still appear in a passing run.
            Dim manifestReport = DRAVOLIORenderVerificationGate.Evaluate(targets, store)
            findings.AddRange(manifestReport.Findings)

            If Not manifestReport.IsReady Then
                ' With no diffs added, the returned result's Passed is False.
                Return New DRAVOLIORenderVerificationRunResult(snapshots, diffs, findings)
            End If

            store.EnsureDirectories()

            ' The count skips null targets and scenarios exactly as the loop below does. This lets
            ' completedCount reach totalScenarioCount when every scenario finishes.
            Dim totalScenarioCount = CountScenarios(targets)
            Dim completedCount = 0

            For Each target In targets
                If target Is Nothing Then
                    Continue For
                End If

                For Each scenario In target.Scenarios
                    If scenario Is Nothing Then
                        Continue For
                    End If

                    ' This call reports the count of scenarios already finished, not including
                    ' this one. Every progress call passes Double.NaN as the last argument.
                    DRAVOLIORenderVerification.ReportProgress(progress, completedCount, totalScenarioCount, "Capturing " & scenario.DisplayName & "...", target.DisplayName, scenario.DisplayName, Double.NaN)

                    ' The Using block disposes the captured bitmap at the end of every path,
                    ' including the Continue For exits.
                    Using actual = capture(scenario)
                        If actual Is Nothing Then
                            diffs.Add(New DRAVOLIORenderDiffResult(scenario, DRAVOLIORenderVerificationOutcome.Invalid, 0, 0, 0, options.DiffSettings, "Capture returned no bitmap."))
                            completedCount += 1
                            DRAVOLIORenderVerification.ReportProgress(progress, completedCount, totalScenarioCount, "Capture returned no bitmap.", target.DisplayName, scenario.DisplayName, Double.NaN)
                            Continue For
                        End If

                        ' For example, a scenario of 800x600 with a capture of 800x601 is Invalid.
                        ' In that case no snapshot is saved and no baseline is touched.
                        If actual.Width <> scenario.WidthPx OrElse actual.Height <> scenario.HeightPx Then
                            Dim sizeMessage = "Captured bitmap size does not match scenario. Expected=" & scenario.WidthPx & "x" & scenario.HeightPx & ", Actual=" & actual.Width & "x" & actual.Height & "."
                            diffs.Add(New DRAVOLIORenderDiffResult(scenario, DRAVOLIORenderVerificationOutcome.Invalid, 0, 0, 0, options.DiffSettings, sizeMessage))
                            completedCount += 1
                            DRAVOLIORenderVerification.ReportProgress(progress, completedCount, totalScenarioCount, "Captured bitmap size was invalid.", target.DisplayName, scenario.DisplayName, Double.NaN)
                            Continue For
                        End If

                        ' The current image is saved before checking for a baseline, so every
                        ' correctly sized capture is kept on disk whatever its outcome.
                        Dim snapshot = store.SaveCurrent(scenario, actual)
                        snapshots.Add(snapshot)

                        If Not store.BaselineExists(scenario) Then
                            If options.BaselineMode = DRAVOLIORenderBaselineMode.CreateMissing Then
                                ' The seeded baseline's snapshot is also added, so this scenario
                                ' contributes two entries to the snapshot list.
                                snapshots.Add(store.SaveBaselineFromCurrent(scenario, snapshot))
                                ' For 800x600 the counts are 480000, 0, 0. The BaselineSeeded
                                ' outcome later makes RequiresApproval True.
                                diffs.Add(New DRAVOLIORenderDiffResult(scenario,
                                                                  DRAVOLIORenderVerificationOutcome.BaselineSeeded,
                                                                  actual.Width * actual.Height,
                                                                  0,
                                                                  0,
                                                                  options.DiffSettings,
                                                                  "Missing baseline was seeded and is waiting for approval."))
                                Dim seedMessage = "Seeded missing baseline for " & scenario.DisplayName & "; approval is still required."
                                completedCount += 1
                                DRAVOLIORenderVerification.ReportProgress(progress, completedCount, totalScenarioCount, seedMessage, target.DisplayName, scenario.DisplayName, Double.NaN)
                            Else
                                ' In CompareOnly mode a missing baseline counts every pixel as
                                ' differing. For 800x600 the counts are 480000 and 480000, with
                                ' 255 as the third value.
                                diffs.Add(New DRAVOLIORenderDiffResult(scenario,
                                                                  DRAVOLIORenderVerificationOutcome.Failed,
                                                                  actual.Width * actual.Height,
                                                                  actual.Width * actual.Height,
                                                                  255,
                                                                  options.DiffSettings,
                                                                  "Approved baseline is missing."))
                                Dim failMessage = "Approved baseline is missing for " & scenario.DisplayName & "."
                                completedCount += 1
                                DRAVOLIORenderVerification.ReportProgress(progress, completedCount, totalScenarioCount, failMessage, target.DisplayName, scenario.DisplayName, Double.NaN)
                            End If

                            Continue For
                        End If

                        ' Fast path: compare the persisted PNG hash before loading the baseline bitmap.
                        Dim persistedBaselineHash As String = store.ComputeBaselineFileHash(scenario)
                        ' An empty hash skips the fast path. The comparison ignores letter case.
                        ' On a match, Passed is recorded with zero differing pixels and the
                        ' baseline bitmap is never loaded.
                        If persistedBaselineHash.Length > 0 AndAlso
                           String.Equals(persistedBaselineHash, snapshot.Hash, StringComparison.OrdinalIgnoreCase) Then
                            diffs.Add(New DRAVOLIORenderDiffResult(scenario,
                                                              DRAVOLIORenderVerificationOutcome.Passed,
                                                              actual.Width * actual.Height,
                                                              0,
                                                              0,
                                                              options.DiffSettings,
                                                              "Screenshot matches approved baseline by persisted PNG hash."))
                        Else
                            ' The baseline bitmap lives only for the comparison call and is
                            ' disposed straight after it. The comparer alone decides the outcome
                            ' here.
                            Using baseline = store.LoadBaseline(scenario)
                                diffs.Add(DRAVOLIORenderImageComparer.Compare(scenario, baseline, actual, options.DiffSettings))
                            End Using
                        End If
                        ' This increment covers both the hash-match path and the pixel-comparison
                        ' path. The earlier exits each increment before continuing.
                        completedCount += 1
                        DRAVOLIORenderVerification.ReportProgress(progress, completedCount, totalScenarioCount, "Compared " & scenario.DisplayName & ".", target.DisplayName, scenario.DisplayName, Double.NaN)
                    End Using
                Next
            Next

            Return New DRAVOLIORenderVerificationRunResult(snapshots, diffs, findings)
        End Function

        ''' <summary>
        ''' Returns 0 for a null targets sequence. It skips null targets and null scenarios with the
        ''' same rules as Run's loop.
        ''' </summary>
        Private Shared Function CountScenarios(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget)) As Integer
            If targets Is Nothing Then
                Return 0
            End If

            Dim total = 0
            For Each target In targets
                If target Is Nothing Then
                    Continue For
                End If

                For Each scenario In target.Scenarios
                    If scenario IsNot Nothing Then
                        total += 1
                    End If
                Next
            Next

            Return total
        End Function

    End Class

End Namespace
