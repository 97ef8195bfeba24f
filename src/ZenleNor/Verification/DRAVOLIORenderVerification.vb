' Public entry point that produces render-verification snapshots and attaches the dashboard.
' CreateSnapshot trims the theme id, rebuilds the showcase targets with that theme key, and picks
' an output folder with a per-theme subfolder. It then hands off to CreateSnapshotFromTargets,
' which runs the verification runner against a baseline store, writes diff artifacts and builds
' one entry per scenario that has a diff. Progress moves on one percent scale: 0 at the start,
' runner progress remapped to start at 5, diff artifact writing from 87 to 96, and 100 at the end.
' The baseline mode is chosen once for the whole run, before the runner starts.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports ZenleNor.Application
Imports ZenleNor.Verification

Namespace ZenleNor.Verification

    ''' <summary>
    ''' Gateway API that produces the DRAVOLIO cross-component screenshot verification snapshot.
    ''' </summary>
    Public NotInheritable Class DRAVOLIORenderVerification

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Resolves to LocalApplicationData\DRAVOLIO\ZenleNor\RenderVerification\ProductProof. When
        ''' that folder path comes back blank, the system temp path is used as the root instead.
        ''' </summary>
        Friend Shared ReadOnly Property DefaultOutputDirectory As String
            Get
                Dim root As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                If String.IsNullOrWhiteSpace(root) Then root = Path.GetTempPath()
                Return Path.Combine(root, "DRAVOLIO", "ZenleNor", "RenderVerification", "ProductProof")
            End Get
        End Property

        ''' <summary>
        ''' Captures current DRAVOLIO content, compares it with baselines, stores diff evidence, and returns local image paths without exposing the internal runner.
        ''' </summary>
        Public Shared Function CreateSnapshot(Optional outputDirectory As String = Nothing, Optional progress As IProgress(Of DRAVOLIORenderVerificationProgressInfo) = Nothing, Optional themeId As String = Nothing) As DRAVOLIORenderVerificationSnapshot
            ' A blank theme id leaves the showcase targets unchanged and writes directly under the
            ' output root, with no themes subfolder.
            Dim normalizedThemeId As String = NormalizeThemeId(themeId)
            Dim targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget) = CreateThemeScopedTargets(DRAVOLIORenderVerificationTargetCatalog.CreateShowcaseTargets(), normalizedThemeId)
            Dim outputRoot As String = ResolveOutputDirectory(outputDirectory, normalizedThemeId)
            ' The showcase capture is passed as the capture delegate, so the runner renders the
            ' live showcase content for each scenario.
            Return CreateSnapshotFromTargets(targets, AddressOf DRAVOLIORenderVerificationShowcaseCapture.Capture, outputRoot, progress)
        End Function

        ''' <summary>
        ''' Opens the DRAVOLIO Render Verification ProductProof dashboard for the given application window.
        ''' </summary>
        Public Shared Function AttachDashboard(window As ZenleNor.Application.DRAVOLIOApplicationWindow, Optional outputDirectory As String = Nothing, Optional themeId As String = Nothing) As IDisposable
            ' The page is built immediately against the window. It is returned as IDisposable, so
            ' the caller owns its lifetime.
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            Dim page As New DRAVOLIORenderVerificationDashboardPage(outputDirectory, themeId)
            page.Build(window)
            Return page
        End Function

        ''' <summary>
        ''' Projects the DRAVOLIO Render Verification ProductProof dashboard into an externally created application page.
        ''' </summary>
        Public Shared Function AttachDashboard(window As ZenleNor.Application.DRAVOLIOApplicationWindow, page As ZenleNor.Application.DRAVOLIOApplicationLayoutPageBuilder, Optional outputDirectory As String = Nothing, Optional themeId As String = Nothing) As IDisposable
            ' Unlike the other overload, this one renders into a page builder the caller already
            ' created instead of building its own page.
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

            Dim verificationPage As New DRAVOLIORenderVerificationDashboardPage(outputDirectory, themeId)
            verificationPage.Build(window, page)
            Return verificationPage
        End Function

        Friend Shared Function CreateSnapshotFromTargets(targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget), capture As DRAVOLIORenderCaptureHandler, outputDirectory As String, Optional progress As IProgress(Of DRAVOLIORenderVerificationProgressInfo) = Nothing) As DRAVOLIORenderVerificationSnapshot
            ' Only the capture delegate is required. A null target list gives zero scenarios and
            ' makes AllBaselinesExist return False.
            If capture Is Nothing Then Throw New ArgumentNullException(NameOf(capture))

            ' Internal callers that pass a blank directory get the default folder without a theme
            ' subfolder; theme scoping happens only in ResolveOutputDirectory.
            Dim root As String = If(String.IsNullOrWhiteSpace(outputDirectory), DefaultOutputDirectory, outputDirectory)
            Dim store As New DRAVOLIORenderBaselineStore(root)
            Dim totalScenarios As Integer = CountScenarios(targets)

            ReportProgress(progress, 0, totalScenarios, "Preparing Render Verification target catalog...", String.Empty, String.Empty, percentOverride:=0.0R)

            ' One missing baseline switches the whole run to CreateMissing, not just that
            ' scenario. A catalog with no scenarios also gets CreateMissing, because
            ' AllBaselinesExist returns False when it counts nothing.
            Dim mode As DRAVOLIORenderBaselineMode = If(AllBaselinesExist(targets, store), DRAVOLIORenderBaselineMode.CompareOnly, DRAVOLIORenderBaselineMode.CreateMissing)
            ' Every run uses the strict diff settings, whichever baseline mode was chosen.
            Dim options As New DRAVOLIORenderVerificationOptions(mode, DRAVOLIORenderDiffSettings.Strict)
            ' The runner receives the remapping wrapper, or Nothing when the caller supplied no
            ' progress sink.
            Dim runnerProgress As IProgress(Of DRAVOLIORenderVerificationProgressInfo) = CreateGatewayProgress(progress)
            Dim result As DRAVOLIORenderVerificationRunResult = DRAVOLIORenderVerificationRunner.Run(targets, store, capture, options, runnerProgress)
            ' Diff artifacts are written after the runner finishes and before entries are built,
            ' so the difference paths recorded in the entries refer to files written in this run.
            FinalizeDifferenceArtifacts(store, result.Diffs, progress, totalScenarios)
            Dim entries As IReadOnlyList(Of DRAVOLIORenderVerificationEntry) = CreateEntries(targets, store, result)

            ReportProgress(progress, totalScenarios, totalScenarios, "Render Verification snapshot is ready.", String.Empty, String.Empty, percentOverride:=100.0R)

            ' The snapshot reports the store's directories, which are derived from the resolved
            ' root.
            Return New DRAVOLIORenderVerificationSnapshot(store.RootDirectory, store.BaselineDirectory, store.CurrentDirectory, store.DifferenceDirectory, entries)
        End Function

        ''' <summary>
        ''' With a theme, the output goes under root\themes\&lt;theme&gt;, with characters that are
        ''' invalid in file names replaced. For example, theme "a/b" becomes root\themes\a_b, which
        ''' keeps each theme's baselines apart.
        ''' </summary>
        Private Shared Function ResolveOutputDirectory(outputDirectory As String, themeId As String) As String
            Dim root As String = If(String.IsNullOrWhiteSpace(outputDirectory), DefaultOutputDirectory, outputDirectory)
            Dim normalizedThemeId As String = NormalizeThemeId(themeId)
            If String.IsNullOrWhiteSpace(normalizedThemeId) Then Return root
            Return Path.Combine(root, "themes", SanitizePathSegment(normalizedThemeId))
        End Function

        Private Shared Function CreateThemeScopedTargets(targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget), themeId As String) As IReadOnlyList(Of DRAVOLIORenderVerificationTarget)
            Dim normalizedThemeId As String = NormalizeThemeId(themeId)
            ' Returns the same list instance unchanged when there is no theme or nothing to scope.
            If String.IsNullOrWhiteSpace(normalizedThemeId) OrElse targets Is Nothing OrElse targets.Count = 0 Then Return targets

            ' Null targets are dropped from the scoped copy.
            Dim scoped As New List(Of DRAVOLIORenderVerificationTarget)(targets.Count)
            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target IsNot Nothing Then scoped.Add(CreateThemeScopedTarget(target, normalizedThemeId))
            Next
            Return scoped
        End Function

        ''' <summary>
        ''' Rebuilds a target with the same Id and DisplayName but with theme-scoped copies of its
        ''' non-null scenarios.
        ''' </summary>
        Private Shared Function CreateThemeScopedTarget(target As DRAVOLIORenderVerificationTarget, themeId As String) As DRAVOLIORenderVerificationTarget
            Dim scenarios As New List(Of DRAVOLIORenderVerificationScenario)()
            For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                If scenario IsNot Nothing Then
                    scenarios.Add(CreateThemeScopedScenario(scenario, themeId))
                End If
            Next
            Return New DRAVOLIORenderVerificationTarget(target.Id, target.DisplayName, scenarios)
        End Function

        Private Shared Function CreateThemeScopedScenario(scenario As DRAVOLIORenderVerificationScenario, themeId As String) As DRAVOLIORenderVerificationScenario
            ' Every field is copied except the theme key, which is replaced by the requested
            ' theme. The scenario Id stays the same, so diffs still match their scenarios by Id.
            Return New DRAVOLIORenderVerificationScenario(scenario.Id, scenario.ComponentKey, scenario.DisplayName, scenario.StateKey, themeId, scenario.DpiScale, scenario.WidthPx, scenario.HeightPx, scenario.Tags)
        End Function

        Private Shared Function NormalizeThemeId(themeId As String) As String
            Return If(themeId, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Turns a theme id into one path segment: blank input becomes "default", and each invalid
        ''' file-name character becomes an underscore.
        ''' </summary>
        Private Shared Function SanitizePathSegment(value As String) As String
            Dim segment As String = If(value, String.Empty).Trim()
            If segment.Length = 0 Then Return "default"

            For Each invalid As Char In Path.GetInvalidFileNameChars()
                segment = segment.Replace(invalid, "_"c)
            Next

            If segment.Length = 0 Then segment = "default"
            Return segment
        End Function

        ''' <summary>
        ''' Counts non-null scenarios in non-null targets. This matches the scenarios
        ''' AllBaselinesExist checks and the total shown in progress.
        ''' </summary>
        Private Shared Function CountScenarios(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget)) As Integer
            If targets Is Nothing Then Return 0
            Dim total As Integer = 0
            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target Is Nothing Then Continue For
                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    If scenario IsNot Nothing Then total += 1
                Next
            Next
            Return total
        End Function

        ''' <summary>
        ''' Does nothing when no progress sink is given. When no override is passed, the NaN default
        ''' is forwarded unchanged to the progress info.
        ''' </summary>
        Friend Shared Sub ReportProgress(progress As IProgress(Of DRAVOLIORenderVerificationProgressInfo),
                                          completedScenarios As Integer,
                                          totalScenarios As Integer,
                                          statusText As String,
                                          currentTarget As String,
                                          currentScenario As String,
                                          Optional percentOverride As Double = Double.NaN)
            If progress IsNot Nothing Then
                progress.Report(New DRAVOLIORenderVerificationProgressInfo(completedScenarios, totalScenarios, statusText, currentTarget, currentScenario, percentOverride))
            End If
        End Sub

        Private Shared Function CreateGatewayProgress(progress As IProgress(Of DRAVOLIORenderVerificationProgressInfo)) As IProgress(Of DRAVOLIORenderVerificationProgressInfo)
            If progress Is Nothing Then Return Nothing
            Return New GatewayProgressReporter(progress)
        End Function

        ''' <summary>
        ''' Wraps the caller's progress sink so the runner's own percentages are squeezed into the
        ''' middle of the gateway's overall scale.
        ''' </summary>
        Private NotInheritable Class GatewayProgressReporter
            Implements IProgress(Of DRAVOLIORenderVerificationProgressInfo)

            Private ReadOnly _inner As IProgress(Of DRAVOLIORenderVerificationProgressInfo)

            Friend Sub New(inner As IProgress(Of DRAVOLIORenderVerificationProgressInfo))
                _inner = inner
            End Sub

            Public Sub Report(info As DRAVOLIORenderVerificationProgressInfo) Implements IProgress(Of DRAVOLIORenderVerificationProgressInfo).Report
                If _inner Is Nothing OrElse info Is Nothing Then Return
                ' Linear remap of the runner's percent: 0 becomes 5, 50 becomes 46 and 100 becomes
                ' 87, leaving 87 to 96 for diff artifacts. Counts and texts pass through
                ' unchanged.
                Dim mappedPercent As Double = 5.0R + info.Percent * 0.82R
                DRAVOLIORenderVerification.ReportProgress(_inner, info.CompletedScenarios, info.TotalScenarios, info.StatusText, info.CurrentTarget, info.CurrentScenario, mappedPercent)
            End Sub
        End Class

        ''' <summary>
        ''' Calls WriteDifference for every diff. RequiresDifferenceArtifact only decides which
        ''' writes get progress messages and how the 87 to 96 range is split.
        ''' </summary>
        Private Shared Sub FinalizeDifferenceArtifacts(store As DRAVOLIORenderBaselineStore, diffs As IReadOnlyList(Of DRAVOLIORenderDiffResult), progress As IProgress(Of DRAVOLIORenderVerificationProgressInfo), totalScenarios As Integer)
            If diffs Is Nothing OrElse diffs.Count = 0 Then
                ReportProgress(progress, totalScenarios, totalScenarios, "No render-verification results were available for diff artifact finalization.", String.Empty, String.Empty, percentOverride:=96.0R)
                Return
            End If

            ' Counted first because this number is the denominator of the progress split below.
            Dim requiredArtifacts As IReadOnlyList(Of DRAVOLIORenderDiffResult) = diffs.Where(Function(diff) DRAVOLIORenderDifferenceImageWriter.RequiresDifferenceArtifact(diff)).ToArray()
            If requiredArtifacts.Count = 0 Then
                ' No diff needs an artifact, but each is still passed to WriteDifference; the
                ' status text reports this as clearing stale artifacts.
                For Each diff As DRAVOLIORenderDiffResult In diffs
                    DRAVOLIORenderDifferenceImageWriter.WriteDifference(store, diff)
                Next
                ReportProgress(progress, totalScenarios, totalScenarios, "No visual-difference PNG artifacts are required; stale diff artifacts were cleared.", String.Empty, String.Empty, percentOverride:=96.0R)
                Return
            End If

            Dim processed As Integer = 0
            For Each diff As DRAVOLIORenderDiffResult In diffs
                ' Diffs that need no artifact are written without any progress message and do not
                ' advance the counter.
                If Not DRAVOLIORenderDifferenceImageWriter.RequiresDifferenceArtifact(diff) Then
                    DRAVOLIORenderDifferenceImageWriter.WriteDifference(store, diff)
                    Continue For
                End If

                Dim scenarioName As String = If(diff Is Nothing OrElse diff.Scenario Is Nothing, String.Empty, diff.Scenario.DisplayName)
                ' Each required artifact takes an equal slice of 87 to 96. With 4 required and 1
                ' already processed, this gives 87 + 0.25 * 9 = 89.25, and after the last one it
                ' reaches 96.
                Dim beforePercent As Double = 87.0R + CDbl(processed) / CDbl(requiredArtifacts.Count) * 9.0R
                ReportProgress(progress, totalScenarios, totalScenarios, "Writing visual-difference PNG artifact " & (processed + 1).ToString(CultureInfo.InvariantCulture) & "/" & requiredArtifacts.Count.ToString(CultureInfo.InvariantCulture) & "...", String.Empty, scenarioName, beforePercent)
                DRAVOLIORenderDifferenceImageWriter.WriteDifference(store, diff)
                processed += 1
                Dim afterPercent As Double = 87.0R + CDbl(processed) / CDbl(requiredArtifacts.Count) * 9.0R
                ReportProgress(progress, totalScenarios, totalScenarios, "Visual-difference PNG artifact written.", String.Empty, scenarioName, afterPercent)
            Next
        End Sub

        ''' <summary>
        ''' Orders entries by walking targets and scenarios in catalog order, not by the order of
        ''' the runner's diffs. Scenarios with no diff, a blank Id or a null value get no entry.
        ''' </summary>
        Private Shared Function CreateEntries(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget), store As DRAVOLIORenderBaselineStore, result As DRAVOLIORenderVerificationRunResult) As IReadOnlyList(Of DRAVOLIORenderVerificationEntry)
            Dim entries As New List(Of DRAVOLIORenderVerificationEntry)
            If targets Is Nothing OrElse result Is Nothing Then Return entries

            ' Ids are matched ignoring case, and the first diff for an Id wins. Two scenarios
            ' whose Ids differ only in case would therefore share one diff.
            Dim diffByScenarioId As New Dictionary(Of String, DRAVOLIORenderDiffResult)(StringComparer.OrdinalIgnoreCase)
            For Each diff As DRAVOLIORenderDiffResult In result.Diffs
                If diff Is Nothing OrElse diff.Scenario Is Nothing OrElse String.IsNullOrWhiteSpace(diff.Scenario.Id) Then Continue For
                If Not diffByScenarioId.ContainsKey(diff.Scenario.Id) Then diffByScenarioId.Add(diff.Scenario.Id, diff)
            Next

            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target Is Nothing Then Continue For
                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    If scenario Is Nothing OrElse String.IsNullOrWhiteSpace(scenario.Id) Then Continue For
                    Dim diff As DRAVOLIORenderDiffResult = Nothing
                    If diffByScenarioId.TryGetValue(scenario.Id, diff) Then entries.Add(CreateEntry(target, scenario, store, diff))
                Next
            Next

            Return entries
        End Function

        ''' <summary>
        ''' Stops at the first missing baseline. Returns False when nothing was counted, so an empty
        ''' catalog runs in CreateMissing mode.
        ''' </summary>
        Private Shared Function AllBaselinesExist(targets As IEnumerable(Of DRAVOLIORenderVerificationTarget), store As DRAVOLIORenderBaselineStore) As Boolean
            If targets Is Nothing OrElse store Is Nothing Then Return False
            Dim total As Integer = 0
            For Each target As DRAVOLIORenderVerificationTarget In targets
                If target Is Nothing Then Continue For
                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    If scenario Is Nothing Then Continue For
                    total += 1
                    If Not store.BaselineExists(scenario) Then Return False
                Next
            Next
            Return total > 0
        End Function

        ''' <summary>
        ''' Combines the scenario's fields, the store's baseline, current and difference paths, and
        ''' the diff's measurements into one entry. The diff is never Nothing here, because
        ''' CreateEntries only indexes non-null diffs.
        ''' </summary>
        Private Shared Function CreateEntry(target As DRAVOLIORenderVerificationTarget, scenario As DRAVOLIORenderVerificationScenario, store As DRAVOLIORenderBaselineStore, diff As DRAVOLIORenderDiffResult) As DRAVOLIORenderVerificationEntry
            Return New DRAVOLIORenderVerificationEntry(
                target.Id,
                target.DisplayName,
                scenario.Id,
                scenario.DisplayName,
                scenario.ComponentKey,
                scenario.StateKey,
                scenario.ThemeKey,
                scenario.DpiScale,
                scenario.WidthPx,
                scenario.HeightPx,
                store.GetBaselinePath(scenario),
                store.GetCurrentPath(scenario),
                store.GetDifferencePath(scenario),
                diff.Outcome,
                diff.PixelCount,
                diff.DifferentPixelCount,
                diff.MaxChannelDelta,
                diff.DifferenceRatio,
                diff.Message)
        End Function

    End Class

End Namespace
