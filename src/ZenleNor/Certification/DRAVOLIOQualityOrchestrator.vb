' CultureInfo.InvariantCulture formats every count that goes into a summary or detail line. The
' gate text then stays the same whatever culture the calling thread carries, so results from
' different machines compare line for line.
Imports System.Globalization

Namespace ZenleNor.Certification

    ''' <summary>
    ''' ZenleNor 품질 검증 Orchestrator입니다.
    ''' 기존 자산 존재, component/architecture, Application ownership closure, Size/Layout element closure, render/hit-bounds closure, Localization / RTL runtime ownership, Output product route, coverage,
    ''' Render Verification coverage/element coverage closure/readiness, dead-path closure, Size/Layout runtime verification audit,
    ''' Performance/Diagnostics orchestration audit, surface material proof, certification orchestration closure 증거를 CertificationSystem 하나로 묶는 가벼운 통합 게이트입니다.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityOrchestrator

        ''' <summary>
        ''' This identifier is given to every DRAVOLIOQualityReport that Run builds. It is a
        ''' constant, so reports from separate runs share it and differ only by their UTC timestamp
        ''' and their gate results.
        ''' </summary>
        Private Const RunId As String = "DRAVOLIO-QUALITY-ORCHESTRATOR-2026-07-01"

        ''' <summary>
        ''' The private constructor stops the class from being instantiated. Every entry point is
        ''' Shared, and no state survives from one call to the next.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' This entry point passes Nothing as the root. The asset-presence and dead-path gates then
        ''' rely only on probing the current directory and the application base directory for
        ''' ZenleNor.vbproj.
        ''' </summary>
        Friend Shared Function Run() As DRAVOLIOQualityReport
            ' The overload below treats Nothing and an empty or whitespace root the same way, so
            ' this call is equal to Run(String.Empty).
            Return Run(Nothing)
        End Function

        ''' <summary>
        ''' Runs each gate once, in a fixed order, and wraps the results in one report. Every gate
        ''' helper catches exceptions from its own audit and turns them into a Failed result. A
        ''' throwing audit therefore does not stop the gates after it, and each call below adds one
        ''' entry.
        ''' </summary>
        Friend Shared Function Run(projectRoot As String) As DRAVOLIOQualityReport
            ' This list is the only state shared within a run. It gathers gate results in call
            ' order, and the last gate reads it as its input, so the order of the Add calls
            ' matters.
            Dim results As New List(Of DRAVOLIOQualityGateResult)()

            ' The registration entry is always Passed and always first. It is built from literals
            ' alone, so it is one of the results the closure gate receives.
            results.Add(CreateSelfRegistrationResult())
            ' The root is resolved inside this gate. If no directory holding ZenleNor.vbproj is
            ' found, the gate adds a Skipped result rather than a Failed one.
            results.Add(RunAssetPresenceGate(projectRoot))
            ' The architecture validator takes no root, so this gate runs the same way whether or
            ' not a source tree is reachable.
            results.Add(RunArchitectureValidationGate())
            results.Add(RunApplicationOwnershipClosureGate())
            results.Add(RunSizeLayoutElementClosureGate())
            results.Add(RunRenderHitBoundsClosureGate())
            results.Add(RunLocalizationRuntimeOwnershipGate())
            results.Add(RunOutputApplicationRouteGate())
            ' Coverage, readiness and surface-material gates run after the closure gates, but none
            ' of them reads earlier results. Only the final gate depends on order.
            results.Add(RunComponentCoverageGate())
            results.Add(RunRenderVerificationCoverageGate())
            results.Add(RunRenderVerificationElementCoverageClosureGate())
            ' The same projectRoot argument is resolved again here, separately from the asset
            ' gate. Both source-tree gates skip when resolution returns an empty string.
            results.Add(RunDeadPathClosureGate(projectRoot))
            results.Add(RunSizeLayoutRuntimeVerificationGate())
            results.Add(RunPerformanceDiagnosticsOrchestrationGate())
            results.Add(RunRenderVerificationReadinessGate())
            results.Add(RunSurfaceMaterialProofGate())
            ' This call must stay last. VB evaluates the argument before Add runs, so the closure
            ' audit sees the sixteen earlier results but not its own. A gate inserted after this
            ' line would be invisible to it.
            results.Add(RunCertificationOrchestrationClosureGate(results))

            ' DateTime.UtcNow is read after all gates have finished, so the timestamp marks when
            ' the run completed. Using UTC keeps it independent of the host's time zone.
            Return New DRAVOLIOQualityReport(RunId, DateTime.UtcNow, results)
        End Function

        ''' <summary>
        ''' Builds a fixed Passed entry from literals and takes no input. Its detail sentence is
        ''' static text, so it does not follow changes to the set of gates that Run calls.
        ''' </summary>
        Private Shared Function CreateSelfRegistrationResult() As DRAVOLIOQualityGateResult
            Return DRAVOLIOQualityGateResult.Passed(
                "quality-orchestrator",
                "Quality Orchestrator Registration",
                "CertificationSystem",
                "quality-orchestrator",
                "The Quality Orchestrator is registered as the central lightweight evidence aggregator for certification gates.",
                New String() {
                    "Aggregates asset presence, architecture validation, Application ownership closure, Size/Layout element closure, render/hit-bounds closure, Localization / RTL runtime ownership, Output product route closure, component coverage, render-verification coverage, Render Verification element coverage closure, dead-path closure, Size/Layout runtime verification, render-verification readiness, and surface-material proof gates."})
        End Function

        ''' <summary>
        ''' Maps the asset-presence evaluation to one of three outcomes. It returns Skipped when no
        ''' project root is found, Failed with one error per missing asset, and Passed with the
        ''' required asset count. An exception during evaluation becomes a single-error failure.
        ''' </summary>
        Private Shared Function RunAssetPresenceGate(projectRoot As String) As DRAVOLIOQualityGateResult
            ' Root resolution runs before the Try. ResolveProjectRoot catches its own path
            ' exceptions and returns String.Empty, so a bad root ends in the Skipped branch rather
            ' than the catch block.
            Dim resolvedRoot = ResolveProjectRoot(projectRoot)
            ' Whitespace counts as absent here, which matches the String.Empty that
            ' ResolveProjectRoot returns when no probe finds the project file.
            If String.IsNullOrWhiteSpace(resolvedRoot) Then
                ' A Skipped result carries no error count. A process started outside the source
                ' tree still yields an entry for this gate instead of a failure.
                Return DRAVOLIOQualityGateResult.Skipped(
                    "quality-asset-presence",
                    "Quality Asset Presence Gate",
                    "CertificationSystem",
                    "quality-asset-presence",
                    "The repository root was not available in the current runtime context, so asset presence remains delegated to tools/quality.",
                    New String() {
                        "Run tools/quality/Run-ZenleNorQuality.ps1 from the repository root for a blocking file-system proof."})
            End If

            Try
                ' Evaluate receives the resolved full path, never the caller's raw argument. A
                ' relative or padded root has already been normalized at this point.
                Dim assetReport = DRAVOLIOQualityAssetPresenceGate.Evaluate(resolvedRoot)
                ' The error count equals MissingAssetCount and the warning count is fixed at 0.
                ' For example, three missing assets give Failed with 3 errors, the summary "3
                ' required asset(s) are missing…", and the list from CreateMissingAssetList as
                ' details.
                If assetReport.HasMissingAssets Then
                    Return DRAVOLIOQualityGateResult.Failed(
                        "quality-asset-presence",
                        "Quality Asset Presence Gate",
                        "CertificationSystem",
                        "quality-asset-presence",
                        assetReport.MissingAssetCount,
                        0,
                        assetReport.MissingAssetCount.ToString(CultureInfo.InvariantCulture) & " required asset(s) are missing from the product tree.",
                        assetReport.CreateMissingAssetList())
                End If

                ' This branch runs only when nothing is missing. The detail line records which
                ' root was resolved, which shows whether probing picked a directory other than the
                ' one passed in.
                Return DRAVOLIOQualityGateResult.Passed(
                    "quality-asset-presence",
                    "Quality Asset Presence Gate",
                    "CertificationSystem",
                    "quality-asset-presence",
                    assetReport.RequiredAssetCount.ToString(CultureInfo.InvariantCulture) & " required project and quality assets are present.",
                    New String() {"Project root: " & resolvedRoot})
            Catch ex As Exception
                ' Any exception counts as one error and no warnings, including one thrown while
                ' reading the report's counts. The If around ex.Message keeps the detail array
                ' free of Nothing.
                Return DRAVOLIOQualityGateResult.Failed(
                    "quality-asset-presence",
                    "Quality Asset Presence Gate",
                    "CertificationSystem",
                    "quality-asset-presence",
                    1,
                    0,
                    "Asset presence evaluation failed before certification evidence could be trusted.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Folds the architecture validator's issue list into a gate result. Errors take precedence
        ''' over warnings: any error makes the gate Failed even when warnings also exist, warnings
        ''' alone give PassedWithWarnings, and no counted issue gives Passed.
        ''' </summary>
        Private Shared Function RunArchitectureValidationGate() As DRAVOLIOQualityGateResult
            Try
                Dim validation = ZenleNor.Architecture.DRAVOLIOArchitectureValidator.Validate()
                ' Both counters start at zero and change only inside the loop. Their values after
                ' the loop alone choose which of the three results is returned.
                Dim errorCount As Integer = 0
                Dim warningCount As Integer = 0
                Dim details As New List(Of String)()

                ' The result and its Issues are each checked for Nothing before the loop. If
                ' either is Nothing, both counts stay at zero and the details stay empty.
                If validation IsNot Nothing AndAlso validation.Issues IsNot Nothing Then
                    For Each issue As ZenleNor.Architecture.DRAVOLIOArchitectureValidationIssue In validation.Issues
                        ' Nothing entries in the issue list are skipped without being counted or
                        ' listed.
                        If issue Is Nothing Then Continue For
                        ' Only the Error and Warning severities are counted. An issue of any other
                        ' severity still enters the detail list while there is room, but it
                        ' changes neither count.
                        If issue.Severity = ZenleNor.Architecture.DRAVOLIOArchitectureValidationSeverity.Error Then errorCount += 1
                        If issue.Severity = ZenleNor.Architecture.DRAVOLIOArchitectureValidationSeverity.Warning Then warningCount += 1
                        ' The detail list stops at 24 entries, but counting continues over every
                        ' issue. For example, 30 issues with 2 errors give errorCount 2 and only
                        ' the first 24 issue strings.
                        If details.Count < 24 Then details.Add(issue.ToString())
                    Next
                End If

                ' The error total goes out as the failure count, and warnings go along with it. A
                ' run with 2 errors and 5 warnings is reported as Failed with 2 and 5.
                If errorCount > 0 Then
                    Return DRAVOLIOQualityGateResult.Failed(
                        "architecture-validation",
                        "Architecture Registry Validation",
                        "ArchitectureSystem",
                        "final-architecture-closure",
                        errorCount,
                        warningCount,
                        errorCount.ToString(CultureInfo.InvariantCulture) & " architecture error(s) were found in the registered component catalog.",
                        details)
                End If

                ' This branch is reached only when errorCount is 0. The warning count becomes the
                ' result's warning figure, and the same capped detail list is attached.
                If warningCount > 0 Then
                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "architecture-validation",
                        "Architecture Registry Validation",
                        "ArchitectureSystem",
                        "final-architecture-closure",
                        warningCount,
                        warningCount.ToString(CultureInfo.InvariantCulture) & " architecture warning(s) remain under monitoring.",
                        details)
                End If

                ' A clean pass replaces the empty detail list with a single fixed sentence, so the
                ' Passed result never carries an empty detail array.
                Return DRAVOLIOQualityGateResult.Passed(
                    "architecture-validation",
                    "Architecture Registry Validation",
                    "ArchitectureSystem",
                    "final-architecture-closure",
                    "The registered component architecture catalog has no blocking validation issues.",
                    New String() {"DRAVOLIOArchitectureValidator.Validate completed without errors or warnings."})
            Catch ex As Exception
                ' As in the other gates, a throw becomes exactly one error. Issues counted before
                ' the exception are discarded because the counters are local to the Try.
                Return DRAVOLIOQualityGateResult.Failed(
                    "architecture-validation",
                    "Architecture Registry Validation",
                    "ArchitectureSystem",
                    "final-architecture-closure",
                    1,
                    0,
                    "Architecture validation threw before completing the catalog proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function


        ''' <summary>
        ''' Turns the application ownership closure report into a gate result using the three-way
        ''' mapping shared by most closure gates below. A missing or unclosed report fails, a closed
        ''' report with warnings passes with warnings, and any other report passes. Failure details
        ''' come from CreateFindingDetails and success details from CreateSummaryDetails.
        ''' </summary>
        Private Shared Function RunApplicationOwnershipClosureGate() As DRAVOLIOQualityGateResult
            Try
                Dim report = ZenleNor.Application.DRAVOLIOApplicationOwnershipClosureAudit.VerifyCurrent()
                ' Nothing and not-closed are handled together, so a missing report can never reach
                ' either passing branch.
                If report Is Nothing OrElse Not report.IsClosed Then
                    ' Math.Max(1, …) keeps a failed gate from reporting zero errors. A report that
                    ' is not closed but has ErrorCount 0 and WarningCount 2 fails with 1 error and
                    ' 2 warnings, and a Nothing report fails with 1 and 0.
                    Dim errors = If(report Is Nothing, 1, Math.Max(1, report.ErrorCount))
                    Dim warnings = If(report Is Nothing, 0, report.WarningCount)
                    ' This fallback detail is used only when no report came back. Otherwise the
                    ' next line replaces it with the report's own findings, built with the
                    ' argument 32.
                    Dim details As IReadOnlyList(Of String) = New String() {"Application ownership closure audit returned no report."}
                    If report IsNot Nothing Then details = report.CreateFindingDetails(32)

                    Return DRAVOLIOQualityGateResult.Failed(
                        "application-ownership-closure",
                        "Application Ownership Closure Gate",
                        "ApplicationSystem / SizeLayoutSystem / CertificationSystem",
                        "application-ownership-closure",
                        errors,
                        warnings,
                        "Application control admission, retained layout ownership, or raw geometry mutation routes are not fully closed.",
                        details)
                End If

                ' This line is reached only with a non-Nothing, closed report, so its members can
                ' be read here without another null check.
                If report.WarningCount > 0 Then
                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "application-ownership-closure",
                        "Application Ownership Closure Gate",
                        "ApplicationSystem / SizeLayoutSystem / CertificationSystem",
                        "application-ownership-closure",
                        report.WarningCount,
                        report.Summary,
                        report.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "application-ownership-closure",
                    "Application Ownership Closure Gate",
                    "ApplicationSystem / SizeLayoutSystem / CertificationSystem",
                    "application-ownership-closure",
                    report.Summary,
                    report.CreateSummaryDetails())
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "application-ownership-closure",
                    "Application Ownership Closure Gate",
                    "ApplicationSystem / SizeLayoutSystem / CertificationSystem",
                    "application-ownership-closure",
                    1,
                    0,
                    "Application ownership closure audit threw before completing the ownership proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Maps the localization and RTL runtime ownership report to a gate result with the same
        ''' closed, warnings and passed tiers as the application ownership gate. Only the audit
        ''' called and the result's id, title, system label and messages differ.
        ''' </summary>
        Private Shared Function RunLocalizationRuntimeOwnershipGate() As DRAVOLIOQualityGateResult
            Try
                Dim report = ZenleNor.Localization.DRAVOLIOLocalizationRuntimeOwnershipAudit.VerifyCurrent()
                ' As in the other closure gates, Nothing and not-closed both lead to failure, with
                ' errors kept at a minimum of 1 and warnings taken from the report when there is
                ' one.
                If report Is Nothing OrElse Not report.IsClosed Then
                    Dim errors = If(report Is Nothing, 1, Math.Max(1, report.ErrorCount))
                    Dim warnings = If(report Is Nothing, 0, report.WarningCount)
                    Dim details As IReadOnlyList(Of String) = New String() {"Localization / RTL runtime ownership audit returned no report."}
                    If report IsNot Nothing Then details = report.CreateFindingDetails(32)

                    Return DRAVOLIOQualityGateResult.Failed(
                        "localization-runtime-ownership",
                        "Localization / RTL Runtime Ownership Gate",
                        "LocalizationSystem / CertificationSystem",
                        "localization-runtime-ownership",
                        errors,
                        warnings,
                        "Localization / RTL is not fully closed against runtime text ownership, RTL culture facts, or public host-route boundary rules.",
                        details)
                End If

                ' A closed localization report with WarningCount above zero passes with warnings.
                ' The warning figure comes straight from the report, and the summary text is the
                ' report's own Summary.
                If report.WarningCount > 0 Then
                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "localization-runtime-ownership",
                        "Localization / RTL Runtime Ownership Gate",
                        "LocalizationSystem / CertificationSystem",
                        "localization-runtime-ownership",
                        report.WarningCount,
                        report.Summary,
                        report.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "localization-runtime-ownership",
                    "Localization / RTL Runtime Ownership Gate",
                    "LocalizationSystem / CertificationSystem",
                    "localization-runtime-ownership",
                    report.Summary,
                    report.CreateSummaryDetails())
            Catch ex As Exception
                ' A throw here becomes one error, with the exception message as the only detail.
                ' Warnings the report may already have produced are not carried over.
                Return DRAVOLIOQualityGateResult.Failed(
                    "localization-runtime-ownership",
                    "Localization / RTL Runtime Ownership Gate",
                    "LocalizationSystem / CertificationSystem",
                    "localization-runtime-ownership",
                    1,
                    0,
                    "Localization / RTL runtime ownership audit threw before completing the runtime text and RTL boundary proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Maps the output product route audit to a gate result using the closed, warnings and
        ''' passed tiers. The errors and warnings on failure come from the report, with errors
        ''' raised to at least 1.
        ''' </summary>
        Private Shared Function RunOutputApplicationRouteGate() As DRAVOLIOQualityGateResult
            Try
                Dim report = ZenleNor.Output.DRAVOLIOOutputApplicationRouteAudit.VerifyCurrent()
                ' Because Nothing is tested first and OrElse short-circuits, IsClosed is read only
                ' on a real report.
                If report Is Nothing OrElse Not report.IsClosed Then
                    Dim errors = If(report Is Nothing, 1, Math.Max(1, report.ErrorCount))
                    Dim warnings = If(report Is Nothing, 0, report.WarningCount)
                    Dim details As IReadOnlyList(Of String) = New String() {"Output product route audit returned no report."}
                    If report IsNot Nothing Then details = report.CreateFindingDetails(32)

                    Return DRAVOLIOQualityGateResult.Failed(
                        "output-application-route",
                        "Output Product Route Gate",
                        "ApplicationSystem / OutputSystem / CertificationSystem",
                        "output-application-route",
                        errors,
                        warnings,
                        "Output is not fully productized against the public Application-owned facade, formal capability catalog, internally governed Chart/Report/Render Verification foundations, and product evidence bundle route.",
                        details)
                End If

                ' Warnings on a closed route report do not block; they move the gate to
                ' PassedWithWarnings and keep the report's summary details.
                If report.WarningCount > 0 Then
                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "output-application-route",
                        "Output Product Route Gate",
                        "ApplicationSystem / OutputSystem / CertificationSystem",
                        "output-application-route",
                        report.WarningCount,
                        report.Summary,
                        report.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "output-application-route",
                    "Output Product Route Gate",
                    "ApplicationSystem / OutputSystem / CertificationSystem",
                    "output-application-route",
                    report.Summary,
                    report.CreateSummaryDetails())
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "output-application-route",
                    "Output Product Route Gate",
                    "ApplicationSystem / OutputSystem / CertificationSystem",
                    "output-application-route",
                    1,
                    0,
                    "Output product route audit threw before completing the public facade, capability catalog proof, Chart/Report/Render Verification foundation proof, and product evidence bundle proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' The component coverage gate has no warnings tier. The map either has blocking gaps and
        ''' fails with 0 warnings, or it passes with a sample of its entries.
        ''' </summary>
        Private Shared Function RunComponentCoverageGate() As DRAVOLIOQualityGateResult
            Try
                Dim report = DRAVOLIOQualityComponentCoverageMap.BuildCurrent()
                ' A Nothing map counts as a blocking gap. With no map, the gate fails with count 1
                ' and the fallback detail line.
                If report Is Nothing OrElse report.HasBlockingCoverageGaps Then
                    Dim blockingCount = 1
                    Dim details As IReadOnlyList(Of String) = New String() {"Component coverage map returned no report."}
                    If report IsNot Nothing Then
                        ' Math.Max keeps the count at least 1 even when HasBlockingCoverageGaps is
                        ' True but BlockingGapCount is 0. Details are replaced by up to the
                        ' report's gap list built with the argument 32.
                        blockingCount = Math.Max(1, report.BlockingGapCount)
                        details = report.CreateBlockingGapDetails(32)
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "component-coverage-map",
                        "Component Registry Coverage Map",
                        "CertificationSystem / ArchitectureSystem / RenderVerificationSystem",
                        "component-coverage-map",
                        blockingCount,
                        0,
                        "One or more registered component descriptors have no trusted Quality coverage classification.",
                        details)
                End If

                ' On success the details are a sample built with the argument 24 from the map, not
                ' a finding list, because a passing map has no blocking gaps to show.
                Return DRAVOLIOQualityGateResult.Passed(
                    "component-coverage-map",
                    "Component Registry Coverage Map",
                    "CertificationSystem / ArchitectureSystem / RenderVerificationSystem",
                    "component-coverage-map",
                    report.Summary,
                    report.CreateSampleDetails(24))
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "component-coverage-map",
                    "Component Registry Coverage Map",
                    "CertificationSystem / ArchitectureSystem / RenderVerificationSystem",
                    "component-coverage-map",
                    1,
                    0,
                    "Component coverage map evaluation threw before every descriptor could be classified.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Render-verification coverage uses IsComplete rather than IsClosed and has no warnings
        ''' tier. An incomplete report fails with its FindingCount as the error total, at least 1.
        ''' </summary>
        Private Shared Function RunRenderVerificationCoverageGate() As DRAVOLIOQualityGateResult
            Try
                Dim report = ZenleNor.Verification.DRAVOLIORenderVerificationCoverageAudit.BuildCurrent()
                If report Is Nothing OrElse Not report.IsComplete Then
                    Dim count = 1
                    Dim details As IReadOnlyList(Of String) = New String() {"Render-verification coverage audit returned no report."}
                    If report IsNot Nothing Then
                        ' FindingCount is the error figure here, not ErrorCount, and warnings stay
                        ' 0. For example, a report with four findings fails with 4 errors.
                        count = Math.Max(1, report.FindingCount)
                        details = report.CreateFindingDetails(32)
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "render-verification-coverage",
                        "Render Verification Coverage Graph",
                        "RenderVerificationSystem / CertificationSystem",
                        "render-verification-coverage",
                        count,
                        0,
                        "Render Verification catalog, capture scenes, and component coverage map are not fully aligned.",
                        details)
                End If

                ' A complete report passes directly with its summary details, whatever else the
                ' report holds.
                Return DRAVOLIOQualityGateResult.Passed(
                    "render-verification-coverage",
                    "Render Verification Coverage Graph",
                    "RenderVerificationSystem / CertificationSystem",
                    "render-verification-coverage",
                    report.Summary,
                    report.CreateSummaryDetails())
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "render-verification-coverage",
                    "Render Verification Coverage Graph",
                    "RenderVerificationSystem / CertificationSystem",
                    "render-verification-coverage",
                    1,
                    0,
                    "Render Verification coverage graph audit threw before completing the exact catalog comparison.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Maps the element coverage closure report to a gate result with the full three-tier
        ''' mapping, unlike the coverage graph gate just above, which has no warnings tier.
        ''' </summary>
        Private Shared Function RunRenderVerificationElementCoverageClosureGate() As DRAVOLIOQualityGateResult
            Try
                Dim report = ZenleNor.Verification.DRAVOLIORenderVerificationElementCoverageClosureAudit.VerifyCurrent()
                ' The closed check guards both the failure counts and the detail builder. A report
                ' that exists but is not closed still supplies its own findings instead of the
                ' fallback line.
                If report Is Nothing OrElse Not report.IsClosed Then
                    Dim errors = If(report Is Nothing, 1, Math.Max(1, report.ErrorCount))
                    Dim warnings = If(report Is Nothing, 0, report.WarningCount)
                    Dim details As IReadOnlyList(Of String) = New String() {"Render Verification element coverage closure audit returned no report."}
                    If report IsNot Nothing Then details = report.CreateFindingDetails(32)

                    Return DRAVOLIOQualityGateResult.Failed(
                        "render-verification-element-coverage-closure",
                        "Render Verification Element Coverage Closure Gate",
                        "RenderVerificationSystem / CertificationSystem / ArchitectureSystem",
                        "render-verification-element-coverage-closure",
                        errors,
                        warnings,
                        "Render Verification dashboard element coverage is not fully aligned with the component registry, coverage map, target catalog, and capture-scene registry.",
                        details)
                End If

                If report.WarningCount > 0 Then
                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "render-verification-element-coverage-closure",
                        "Render Verification Element Coverage Closure Gate",
                        "RenderVerificationSystem / CertificationSystem / ArchitectureSystem",
                        "render-verification-element-coverage-closure",
                        report.WarningCount,
                        report.Summary,
                        report.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "render-verification-element-coverage-closure",
                    "Render Verification Element Coverage Closure Gate",
                    "RenderVerificationSystem / CertificationSystem / ArchitectureSystem",
                    "render-verification-element-coverage-closure",
                    report.Summary,
                    report.CreateSummaryDetails())
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "render-verification-element-coverage-closure",
                    "Render Verification Element Coverage Closure Gate",
                    "RenderVerificationSystem / CertificationSystem / ArchitectureSystem",
                    "render-verification-element-coverage-closure",
                    1,
                    0,
                    "Render Verification element coverage closure threw before completing the dashboard/read-model proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' The size and layout element closure gate uses the same three-tier mapping. Run calls it
        ''' early, right after application ownership, but it reads no earlier result, so its
        ''' position only affects the order of the report's entries.
        ''' </summary>
        Private Shared Function RunSizeLayoutElementClosureGate() As DRAVOLIOQualityGateResult
            Try
                Dim report = ZenleNor.Layout.DRAVOLIOSizeLayoutElementClosureAudit.VerifyCurrent()
                ' An unclosed report fails with its ErrorCount raised to at least 1 and its
                ' WarningCount passed through unchanged.
                If report Is Nothing OrElse Not report.IsClosed Then
                    Dim errors = If(report Is Nothing, 1, Math.Max(1, report.ErrorCount))
                    Dim warnings = If(report Is Nothing, 0, report.WarningCount)
                    Dim details As IReadOnlyList(Of String) = New String() {"Size/Layout element closure audit returned no report."}
                    If report IsNot Nothing Then details = report.CreateFindingDetails(32)

                    Return DRAVOLIOQualityGateResult.Failed(
                        "size-layout-element-closure",
                        "Size/Layout Element Closure Gate",
                        "SizeLayoutSystem / ArchitectureSystem / CertificationSystem",
                        "size-layout-element-closure",
                        errors,
                        warnings,
                        "Registered elements are not fully closed against intrinsic size, layout participant, and responsive-consumption ownership.",
                        details)
                End If

                If report.WarningCount > 0 Then
                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "size-layout-element-closure",
                        "Size/Layout Element Closure Gate",
                        "SizeLayoutSystem / ArchitectureSystem / CertificationSystem",
                        "size-layout-element-closure",
                        report.WarningCount,
                        report.Summary,
                        report.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "size-layout-element-closure",
                    "Size/Layout Element Closure Gate",
                    "SizeLayoutSystem / ArchitectureSystem / CertificationSystem",
                    "size-layout-element-closure",
                    report.Summary,
                    report.CreateSummaryDetails())
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "size-layout-element-closure",
                    "Size/Layout Element Closure Gate",
                    "SizeLayoutSystem / ArchitectureSystem / CertificationSystem",
                    "size-layout-element-closure",
                    1,
                    0,
                    "Size/Layout element closure threw before completing the registry/intrinsic/responsive proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Maps the render and hit-bounds closure report to a gate result with the standard three
        ''' tiers. Failure reports the errors and warnings of the audit's report.
        ''' </summary>
        Private Shared Function RunRenderHitBoundsClosureGate() As DRAVOLIOQualityGateResult
            Try
                Dim report = ZenleNor.Layout.DRAVOLIORenderHitBoundsClosureAudit.VerifyCurrent()
                ' Nothing is treated as an unclosed report with one error and no warnings, so a
                ' missing audit result cannot pass.
                If report Is Nothing OrElse Not report.IsClosed Then
                    Dim errors = If(report Is Nothing, 1, Math.Max(1, report.ErrorCount))
                    Dim warnings = If(report Is Nothing, 0, report.WarningCount)
                    Dim details As IReadOnlyList(Of String) = New String() {"Render/hit-bounds closure audit returned no report."}
                    If report IsNot Nothing Then details = report.CreateFindingDetails(32)

                    Return DRAVOLIOQualityGateResult.Failed(
                        "render-hit-bounds-closure",
                        "Render / Hit Bounds Closure Gate",
                        "SizeLayoutSystem / CoreControls / CertificationSystem",
                        "render-hit-bounds-closure",
                        errors,
                        warnings,
                        "Render-time bounds, slot semantic rectangles, clip routing, or hit-test bounds are not fully closed against DRAVOLIOLayoutSlot ownership.",
                        details)
                End If

                If report.WarningCount > 0 Then
                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "render-hit-bounds-closure",
                        "Render / Hit Bounds Closure Gate",
                        "SizeLayoutSystem / CoreControls / CertificationSystem",
                        "render-hit-bounds-closure",
                        report.WarningCount,
                        report.Summary,
                        report.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "render-hit-bounds-closure",
                    "Render / Hit Bounds Closure Gate",
                    "SizeLayoutSystem / CoreControls / CertificationSystem",
                    "render-hit-bounds-closure",
                    report.Summary,
                    report.CreateSummaryDetails())
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "render-hit-bounds-closure",
                    "Render / Hit Bounds Closure Gate",
                    "SizeLayoutSystem / CoreControls / CertificationSystem",
                    "render-hit-bounds-closure",
                    1,
                    0,
                    "Render/hit-bounds closure threw before completing the slot/render/hit proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Combines the source-tree handling of the asset gate with the closure mapping. It skips
        ''' when no root resolves; otherwise it fails, passes with warnings or passes according to
        ''' the dead-path report.
        ''' </summary>
        Private Shared Function RunDeadPathClosureGate(projectRoot As String) As DRAVOLIOQualityGateResult
            ' The root is resolved again rather than shared with the asset gate. With the same
            ' argument and an unchanged file system, both resolve to the same directory.
            Dim resolvedRoot = ResolveProjectRoot(projectRoot)
            If String.IsNullOrWhiteSpace(resolvedRoot) Then
                Return DRAVOLIOQualityGateResult.Skipped(
                    "dead-path-closure",
                    "Dead Path / Parallel Path Closure Gate",
                    "CertificationSystem / SourceTree",
                    "dead-path-closure",
                    "The repository root was not available in the current runtime context, so final dead-path closure remains delegated to tools/quality.",
                    New String() {
                        "Run tools/quality/Run-ZenleNorQuality.ps1 -StaticOnly from the repository root for a blocking source-tree proof."})
            End If

            Try
                ' Evaluate receives the resolved root. Any exception from it or from reading the
                ' report falls to the catch block as one error.
                Dim report = DRAVOLIODeadPathClosureAudit.Evaluate(resolvedRoot)
                If report Is Nothing OrElse Not report.IsClosed Then
                    Dim errors = If(report Is Nothing, 1, Math.Max(1, report.ErrorCount))
                    Dim warnings = If(report Is Nothing, 0, report.WarningCount)
                    Dim details As IReadOnlyList(Of String) = New String() {"Dead-path closure audit returned no report."}
                    ' This gate passes 40 to CreateFindingDetails, where the other closure gates
                    ' pass 32.
                    If report IsNot Nothing Then details = report.CreateFindingDetails(40)

                    Return DRAVOLIOQualityGateResult.Failed(
                        "dead-path-closure",
                        "Dead Path / Parallel Path Closure Gate",
                        "CertificationSystem / SourceTree",
                        "dead-path-closure",
                        errors,
                        warnings,
                        "The source tree still contains missing declared assets, duplicate Includes, unowned active source, or root-level generated-output paths.",
                        details)
                End If

                If report.WarningCount > 0 Then
                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "dead-path-closure",
                        "Dead Path / Parallel Path Closure Gate",
                        "CertificationSystem / SourceTree",
                        "dead-path-closure",
                        report.WarningCount,
                        report.Summary,
                        report.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "dead-path-closure",
                    "Dead Path / Parallel Path Closure Gate",
                    "CertificationSystem / SourceTree",
                    "dead-path-closure",
                    report.Summary,
                    report.CreateSummaryDetails())
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "dead-path-closure",
                    "Dead Path / Parallel Path Closure Gate",
                    "CertificationSystem / SourceTree",
                    "dead-path-closure",
                    1,
                    0,
                    "Dead-path closure audit threw before completing the source-tree proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' The runtime verification gate tests IsVerified instead of IsClosed but otherwise follows
        ''' the three-tier mapping. Errors are at least 1 on failure, and warnings pass through.
        ''' </summary>
        Private Shared Function RunSizeLayoutRuntimeVerificationGate() As DRAVOLIOQualityGateResult
            Try
                Dim report = ZenleNor.Layout.DRAVOLIOSizeLayoutRuntimeVerificationAudit.VerifyCurrent()
                If report Is Nothing OrElse Not report.IsVerified Then
                    Dim errors = If(report Is Nothing, 1, Math.Max(1, report.ErrorCount))
                    Dim warnings = If(report Is Nothing, 0, report.WarningCount)
                    Dim details As IReadOnlyList(Of String) = New String() {"Size/Layout runtime verification audit returned no report."}
                    If report IsNot Nothing Then details = report.CreateFindingDetails(32)

                    Return DRAVOLIOQualityGateResult.Failed(
                        "size-layout-runtime-verification",
                        "Size/Layout Runtime Verification Gate",
                        "SizeLayoutSystem / CertificationSystem",
                        "size-layout-runtime-verification",
                        errors,
                        warnings,
                        "Size/Layout runtime resolver, profile, DPI, tiny-bounds, hit/visual overflow, or governance probes are not fully verified.",
                        details)
                End If

                ' A verified report with warnings passes with warnings. Only the report's
                ' WarningCount is recorded, not its error figure.
                If report.WarningCount > 0 Then
                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "size-layout-runtime-verification",
                        "Size/Layout Runtime Verification Gate",
                        "SizeLayoutSystem / CertificationSystem",
                        "size-layout-runtime-verification",
                        report.WarningCount,
                        report.Summary,
                        report.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "size-layout-runtime-verification",
                    "Size/Layout Runtime Verification Gate",
                    "SizeLayoutSystem / CertificationSystem",
                    "size-layout-runtime-verification",
                    report.Summary,
                    report.CreateSummaryDetails())
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "size-layout-runtime-verification",
                    "Size/Layout Runtime Verification Gate",
                    "SizeLayoutSystem / CertificationSystem",
                    "size-layout-runtime-verification",
                    1,
                    0,
                    "Size/Layout runtime verification threw before completing the resolver/profile/bounds proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' The performance and diagnostics orchestration gate also tests IsVerified and uses the
        ''' three-tier mapping, with details built by the report's own finding and summary methods.
        ''' </summary>
        Private Shared Function RunPerformanceDiagnosticsOrchestrationGate() As DRAVOLIOQualityGateResult
            Try
                Dim report = ZenleNor.Performance.DRAVOLIOPerformanceDiagnosticsOrchestrationAudit.VerifyCurrent()
                ' When the report is Nothing the fallback detail names the missing report, and the
                ' failure has 1 error and 0 warnings.
                If report Is Nothing OrElse Not report.IsVerified Then
                    Dim errors = If(report Is Nothing, 1, Math.Max(1, report.ErrorCount))
                    Dim warnings = If(report Is Nothing, 0, report.WarningCount)
                    Dim details As IReadOnlyList(Of String) = New String() {"Performance/Diagnostics orchestration audit returned no report."}
                    If report IsNot Nothing Then details = report.CreateFindingDetails(32)

                    Return DRAVOLIOQualityGateResult.Failed(
                        "performance-diagnostics-orchestration",
                        "Performance/Diagnostics Orchestration Gate",
                        "PerformanceSystem / DiagnosticsDashboardSystem / CertificationSystem",
                        "performance-diagnostics-orchestration",
                        errors,
                        warnings,
                        "PerformanceSystem counters, Diagnostics Dashboard availability facts, virtualization bridge, or release-certification chain are not fully verified.",
                        details)
                End If

                If report.WarningCount > 0 Then
                    Return DRAVOLIOQualityGateResult.PassedWithWarnings(
                        "performance-diagnostics-orchestration",
                        "Performance/Diagnostics Orchestration Gate",
                        "PerformanceSystem / DiagnosticsDashboardSystem / CertificationSystem",
                        "performance-diagnostics-orchestration",
                        report.WarningCount,
                        report.Summary,
                        report.CreateSummaryDetails())
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "performance-diagnostics-orchestration",
                    "Performance/Diagnostics Orchestration Gate",
                    "PerformanceSystem / DiagnosticsDashboardSystem / CertificationSystem",
                    "performance-diagnostics-orchestration",
                    report.Summary,
                    report.CreateSummaryDetails())
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "performance-diagnostics-orchestration",
                    "Performance/Diagnostics Orchestration Gate",
                    "PerformanceSystem / DiagnosticsDashboardSystem / CertificationSystem",
                    "performance-diagnostics-orchestration",
                    1,
                    0,
                    "Performance/Diagnostics orchestration threw before completing the snapshot/dashboard/certification proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Builds the full target catalog and a baseline store, then runs the readiness evaluation.
        ''' The gate fails unless the result is ready, and on failure the warning count is fixed at
        ''' 0.
        ''' </summary>
        Private Shared Function RunRenderVerificationReadinessGate() As DRAVOLIOQualityGateResult
            Try
                Dim targets = ZenleNor.Verification.DRAVOLIORenderVerificationTargetCatalog.CreateAllTargets()
                ' The baseline store is rooted in a fixed folder below Path.GetTempPath. The gate
                ' therefore needs no project root, and every run on the same machine and account
                ' points at the same folder.
                Dim baselineStore As New ZenleNor.Verification.DRAVOLIORenderBaselineStore(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ZenleNor", "QualityOrchestrator", "RenderVerification"))
                Dim reportData = ZenleNor.Verification.DRAVOLIORenderVerificationGate.Evaluate(targets, baselineStore)
                Dim details As New List(Of String)()
                ' Findings are gathered before the readiness test so that a failure can carry
                ' them. Nothing findings are skipped, and at most 24 are listed.
                If reportData IsNot Nothing AndAlso reportData.Findings IsNot Nothing Then
                    For Each finding As ZenleNor.Verification.DRAVOLIORenderVerificationFinding In reportData.Findings
                        If finding Is Nothing Then Continue For
                        If details.Count < 24 Then details.Add(finding.ToString())
                    Next
                End If

                ' The error count is ErrorCount raised to at least 1, or 1 when the result is
                ' Nothing. The findings gathered above become the failure details.
                If reportData Is Nothing OrElse Not reportData.IsReady Then
                    Dim errorCount = If(reportData Is Nothing, 1, Math.Max(1, reportData.ErrorCount))
                    Return DRAVOLIOQualityGateResult.Failed(
                        "render-verification-readiness",
                        "Render Verification Readiness Gate",
                        "RenderVerificationSystem",
                        "render-verification",
                        errorCount,
                        0,
                        "Render Verification target catalog is not ready for deterministic capture.",
                        details)
                End If

                ' On success the gathered findings are dropped in favour of one fixed line. The
                ' summary reads, for example, "12 target(s) and 30 scenario(s) passed readiness
                ' validation."
                Return DRAVOLIOQualityGateResult.Passed(
                    "render-verification-readiness",
                    "Render Verification Readiness Gate",
                    "RenderVerificationSystem",
                    "render-verification",
                    reportData.TargetCount.ToString(CultureInfo.InvariantCulture) & " target(s) and " & reportData.ScenarioCount.ToString(CultureInfo.InvariantCulture) & " scenario(s) passed readiness validation.",
                    New String() {"No render-verification readiness errors were found."})
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "render-verification-readiness",
                    "Render Verification Readiness Gate",
                    "RenderVerificationSystem",
                    "render-verification",
                    1,
                    0,
                    "Render Verification readiness evaluation threw before completing the catalog proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Maps the surface material proof audit to a gate result. The gate passes only with a
        ''' complete report, and on failure the details are built here from the report's counters
        ''' rather than from a finding list.
        ''' </summary>
        Private Shared Function RunSurfaceMaterialProofGate() As DRAVOLIOQualityGateResult
            Try
                Dim report = ZenleNor.Verification.DRAVOLIORenderVerificationSurfaceMaterialProofAudit.BuildCurrent()
                ' Failure always reports exactly 1 error and 0 warnings, however many proofs are
                ' missing.
                If report Is Nothing OrElse Not report.IsComplete Then
                    ' When the report is Nothing this list stays empty, so that failure carries no
                    ' detail lines.
                    Dim details As New List(Of String)()
                    If report IsNot Nothing Then
                        details.Add("Status: " & report.Status.ToString())
                        ' Each proof line pairs an achieved count with an expected count. For
                        ' example, 7 complete runtime proofs out of 9 expected read "Runtime
                        ' consumer proof count: 7 / 9".
                        details.Add("Runtime consumer proof count: " & report.CompleteProofCount.ToString(CultureInfo.InvariantCulture) & " / " & report.ExpectedRuntimeSurfaceVisualConsumerCount.ToString(CultureInfo.InvariantCulture))
                        details.Add("Public gateway proof count: " & report.ProofedPublicGatewayMemberCount.ToString(CultureInfo.InvariantCulture) & " / " & report.ExpectedPublicGatewayMemberCount.ToString(CultureInfo.InvariantCulture))
                        ' The two missing-count lines are added only when their counts are
                        ' positive, so a zero shortfall in one area does not add noise to the
                        ' details.
                        If report.MissingRuntimeConsumerProofCount > 0 Then
                            details.Add("Missing runtime consumer proof count: " & report.MissingRuntimeConsumerProofCount.ToString(CultureInfo.InvariantCulture))
                        End If
                        If report.MissingPublicGatewayProofCount > 0 Then
                            details.Add("Missing public gateway proof count: " & report.MissingPublicGatewayProofCount.ToString(CultureInfo.InvariantCulture))
                        End If
                    End If

                    Return DRAVOLIOQualityGateResult.Failed(
                        "surface-material-proof",
                        "Surface Material Render Proof Gate",
                        "RenderVerificationSystem",
                        "showcase-surface-materials",
                        1,
                        0,
                        "Surface material runtime/public gateway proof is incomplete.",
                        details)
                End If

                ' Success reports EntryCount in the summary and the report's Notes as the only
                ' detail line.
                Return DRAVOLIOQualityGateResult.Passed(
                    "surface-material-proof",
                    "Surface Material Render Proof Gate",
                    "RenderVerificationSystem",
                    "showcase-surface-materials",
                    report.EntryCount.ToString(CultureInfo.InvariantCulture) & " runtime surface material consumer(s) have catalog scenarios, registered capture scenes, and public gateway route proof.",
                    New String() {report.Notes})
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "surface-material-proof",
                    "Surface Material Render Proof Gate",
                    "RenderVerificationSystem",
                    "showcase-surface-materials",
                    1,
                    0,
                    "Surface material proof audit threw before completing the route proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Checks the results gathered so far against the certification manifest. Its input is the
        ''' shared list from Run, which holds every earlier gate but not this one. It has no
        ''' warnings tier and fails with the report's FindingCount as errors.
        ''' </summary>
        Private Shared Function RunCertificationOrchestrationClosureGate(results As IEnumerable(Of DRAVOLIOQualityGateResult)) As DRAVOLIOQualityGateResult
            Try
                ' The audit receives the live list as an IEnumerable. Results added after this
                ' call are not part of the check that this call performs.
                Dim report = DRAVOLIOCertificationOrchestrationClosureAudit.Verify(results)
                If report Is Nothing OrElse Not report.IsClosed Then
                    ' FindingCount is raised to at least 1, so an unclosed report with no findings
                    ' still fails with one error, and warnings are always 0.
                    Dim errors = If(report Is Nothing, 1, Math.Max(1, report.FindingCount))
                    Dim details As IReadOnlyList(Of String) = New String() {"Certification orchestration closure audit returned no report."}
                    If report IsNot Nothing Then details = report.CreateFindingDetails(32)

                    Return DRAVOLIOQualityGateResult.Failed(
                        "certification-orchestration-closure",
                        "Certification Orchestration Closure Gate",
                        "CertificationSystem / QualityOrchestrator",
                        "certification-orchestration-closure",
                        errors,
                        0,
                        "Certification Manifest is not fully closed against the Quality Orchestrator gate graph.",
                        details)
                End If

                Return DRAVOLIOQualityGateResult.Passed(
                    "certification-orchestration-closure",
                    "Certification Orchestration Closure Gate",
                    "CertificationSystem / QualityOrchestrator",
                    "certification-orchestration-closure",
                    report.Summary,
                    report.CreateSummaryDetails())
            Catch ex As Exception
                Return DRAVOLIOQualityGateResult.Failed(
                    "certification-orchestration-closure",
                    "Certification Orchestration Closure Gate",
                    "CertificationSystem / QualityOrchestrator",
                    "certification-orchestration-closure",
                    1,
                    0,
                    "Certification orchestration closure threw before completing the manifest/gate ownership proof.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' An explicit root is accepted only if it is an existing directory that holds
        ''' ZenleNor.vbproj. Anything else falls back to probing rather than failing, so a wrong
        ''' path can still resolve to a discovered root.
        ''' </summary>
        Private Shared Function ResolveProjectRoot(projectRoot As String) As String
            ' An explicit root is trimmed before normalization, so surrounding spaces in a
            ' caller's path do not stop it from matching.
            If Not String.IsNullOrWhiteSpace(projectRoot) Then
                Dim candidate As String = String.Empty
                ' A GetFullPath failure is swallowed and leaves candidate empty. Directory.Exists
                ' then returns False, and the code falls through to probing.
                Try
                    candidate = System.IO.Path.GetFullPath(projectRoot.Trim())
                Catch
                End Try
                ' Both checks must hold. An existing directory without ZenleNor.vbproj is
                ' rejected, and the probes below decide the root.
                If System.IO.Directory.Exists(candidate) AndAlso System.IO.File.Exists(System.IO.Path.Combine(candidate, "ZenleNor.vbproj")) Then
                    Return candidate
                End If
            End If

            ' The probe order is the current directory first, then the application base directory.
            ' The first probe whose upward walk finds the project file wins.
            Dim probes As New List(Of String)()
            ' Each probe is read in its own Try, so a failure reading one location still lets the
            ' other be tried.
            Try
                probes.Add(Environment.CurrentDirectory)
            Catch
            End Try
            Try
                probes.Add(AppDomain.CurrentDomain.BaseDirectory)
            Catch
            End Try

            For Each probe As String In probes
                Dim root As String = WalkForProjectRoot(probe)
                ' An empty result from one walk moves on to the next probe; only a non-blank path
                ' ends the search.
                If Not String.IsNullOrWhiteSpace(root) Then Return root
            Next

            ' String.Empty is the only "not found" signal. The asset and dead-path gates test it
            ' with IsNullOrWhiteSpace and return Skipped.
            Return String.Empty
        End Function

        ''' <summary>
        ''' Walks upward from startDirectory and returns the first directory that holds
        ''' ZenleNor.vbproj, or String.Empty if none is found.
        ''' </summary>
        Private Shared Function WalkForProjectRoot(startDirectory As String) As String
            ' A blank start, such as a probe that produced an empty string, ends the walk before
            ' any file-system access.
            If String.IsNullOrWhiteSpace(startDirectory) Then Return String.Empty

            Dim current As System.IO.DirectoryInfo = Nothing
            Try
                ' Normalizing and trimming the start can throw on a malformed path. That case
                ' returns String.Empty instead of passing the exception to the caller.
                current = New System.IO.DirectoryInfo(System.IO.Path.GetFullPath(startDirectory.Trim()))
            Catch
                Return String.Empty
            End Try

            ' At most ten directories are checked: the start and nine ancestors. Starting at
            ' a\b\c\d, the checks cover d, c, b and a, and so on upward; a project file eleven
            ' levels up is never found.
            For i As Integer = 0 To 9
                ' DirectoryInfo.Parent is Nothing above a file-system root, so the loop stops
                ' early for shallow start paths.
                If current Is Nothing Then Exit For
                If System.IO.File.Exists(System.IO.Path.Combine(current.FullName, "ZenleNor.vbproj")) Then
                    Return current.FullName
                End If
                ' The walk moves to the parent only after the current directory has failed the
                ' project-file test, so the nearest matching ancestor is returned.
                current = current.Parent
            Next

            Return String.Empty
        End Function

    End Class

End Namespace
