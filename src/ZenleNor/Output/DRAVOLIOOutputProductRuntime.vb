' Turns public Output requests into artifacts: a fixed capability catalog, readiness, chart and
' report manifests rendered as JSON or plain text, a PNG capture of a Render Verification
' scenario, and an evidence bundle that gathers the others. Export checks the request first, then
' checks the artifact/format pair against IsSupported. It then hands off to the bundle route, to
' the visual-capture route, or to BuildContent for text. Every route builds its content in memory
' first. For file or directory targets, the content is then written through
' ResolveArtifactFilePath and EnsureWritableArtifactPath, and the full path is returned in the
' result; memory targets keep only the content. No state is kept between calls, so each call
' rebuilds the catalog and foundation snapshots, and caught exceptions come back as Failed results
' rather than propagating.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports ZenleNor.Reporting
Imports ZenleNor.Verification
Imports ZenleNor.Visualization

Namespace ZenleNor.Output

    ''' <summary>
    ''' Internal runtime coordinator for the public Output product facade.
    '''
    ''' It maps stable public Output requests to existing governed runtime foundations without making
    ''' internal builders the public API. Visual capture routes through the existing Render
    ''' Verification capture host so exported images stay connected to the same real production
    ''' component rendering path used by verification.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOOutputProductRuntime

        ''' <summary>
        ''' Stable default Render Verification scenario used by the public visual-capture route when
        ''' the caller does not provide a scenario id.
        ''' </summary>
        Private Const DefaultVisualCaptureScenarioId As String = "showcase-real-buttons-light-1x"

        ''' <summary>
        ''' All members are Shared, and the private constructor stops callers from creating
        ''' instances of this coordinator.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads the current Output capability inventory without exposing internal builder shapes.
        ''' </summary>
        Friend Shared Function GetCapabilities() As IReadOnlyList(Of DRAVOLIOOutputCapability)
            ' The route name only labels the catalog, so an empty one yields the same twelve
            ' entries every route gets. Callers that need the route label should call
            ' GetCapabilityCatalog instead.
            Return GetCapabilityCatalog(String.Empty).Capabilities
        End Function

        ''' <summary>
        ''' Builds the route-aware public capability catalog for SDK/product inventory consumers.
        ''' </summary>
        Friend Shared Function GetCapabilityCatalog(routeName As String) As DRAVOLIOOutputCapabilityCatalog
            ' A fresh list is built on each call, in the order the JSON and text catalogs print
            ' it: ten Supported entries, one for each pair IsSupported accepts, then the
            ' NotAvailable PDF and printer entries with every target flag False. Adding an entry
            ' here does not make it exportable, because IsSupported and BuildContent or a
            ' dedicated route decide that. CreateArtifactFileStem falls back to a generic stem for
            ' kinds it does not list.
            Dim capabilities As New List(Of DRAVOLIOOutputCapability) From {
                    CreateCapability(
                        capabilityId:="output-capability-catalog-json",
                        name:="Output capability catalog",
                        artifactKind:=DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog,
                        format:=DRAVOLIOOutputFormat.Json,
                        status:=DRAVOLIOOutputCapabilityStatus.Supported,
                        description:="Exports the public Output capability catalog as JSON for SDK consumers, dashboards, and certification evidence.",
                        supportsMemoryTarget:=True,
                        supportsFileTarget:=True,
                        supportsDirectoryTarget:=True),
                    CreateCapability(
                        capabilityId:="output-capability-catalog-text",
                        name:="Output capability catalog",
                        artifactKind:=DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog,
                        format:=DRAVOLIOOutputFormat.PlainText,
                        status:=DRAVOLIOOutputCapabilityStatus.Supported,
                        description:="Exports the public Output capability catalog as plain text.",
                        supportsMemoryTarget:=True,
                        supportsFileTarget:=True,
                        supportsDirectoryTarget:=True),
                    CreateCapability(
                        capabilityId:="platform-readiness-json",
                        name:="Platform readiness manifest",
                        artifactKind:=DRAVOLIOOutputArtifactKind.PlatformReadinessManifest,
                        format:=DRAVOLIOOutputFormat.Json,
                        status:=DRAVOLIOOutputCapabilityStatus.Supported,
                        description:="Exports public Output readiness facts as JSON.",
                        supportsMemoryTarget:=True,
                        supportsFileTarget:=True,
                        supportsDirectoryTarget:=True),
                    CreateCapability(
                        capabilityId:="platform-readiness-text",
                        name:="Platform readiness manifest",
                        artifactKind:=DRAVOLIOOutputArtifactKind.PlatformReadinessManifest,
                        format:=DRAVOLIOOutputFormat.PlainText,
                        status:=DRAVOLIOOutputCapabilityStatus.Supported,
                        description:="Exports public Output readiness facts as plain text.",
                        supportsMemoryTarget:=True,
                        supportsFileTarget:=True,
                        supportsDirectoryTarget:=True),
                    CreateCapability(
                        capabilityId:="chart-foundation-json",
                        name:="Chart foundation manifest",
                        artifactKind:=DRAVOLIOOutputArtifactKind.ChartFoundationManifest,
                        format:=DRAVOLIOOutputFormat.Json,
                        status:=DRAVOLIOOutputCapabilityStatus.Supported,
                        description:="Exports chart/visualization foundation facts without exposing internal chart builders.",
                        supportsMemoryTarget:=True,
                        supportsFileTarget:=True,
                        supportsDirectoryTarget:=True),
                    CreateCapability(
                        capabilityId:="chart-foundation-text",
                        name:="Chart foundation manifest",
                        artifactKind:=DRAVOLIOOutputArtifactKind.ChartFoundationManifest,
                        format:=DRAVOLIOOutputFormat.PlainText,
                        status:=DRAVOLIOOutputCapabilityStatus.Supported,
                        description:="Exports chart/visualization foundation facts as plain text.",
                        supportsMemoryTarget:=True,
                        supportsFileTarget:=True,
                        supportsDirectoryTarget:=True),
                    CreateCapability(
                        capabilityId:="report-preview-json",
                        name:="Report preview manifest",
                        artifactKind:=DRAVOLIOOutputArtifactKind.ReportPreviewManifest,
                        format:=DRAVOLIOOutputFormat.Json,
                        status:=DRAVOLIOOutputCapabilityStatus.Supported,
                        description:="Exports report/print preview facts without invoking OS printing.",
                        supportsMemoryTarget:=True,
                        supportsFileTarget:=True,
                        supportsDirectoryTarget:=True),
                    CreateCapability(
                        capabilityId:="report-preview-text",
                        name:="Report preview manifest",
                        artifactKind:=DRAVOLIOOutputArtifactKind.ReportPreviewManifest,
                        format:=DRAVOLIOOutputFormat.PlainText,
                        status:=DRAVOLIOOutputCapabilityStatus.Supported,
                        description:="Exports report/print preview facts as plain text.",
                        supportsMemoryTarget:=True,
                        supportsFileTarget:=True,
                        supportsDirectoryTarget:=True),
                    CreateCapability(
                        capabilityId:="visual-capture-png",
                        name:="Visual capture image",
                        artifactKind:=DRAVOLIOOutputArtifactKind.VisualCapture,
                        format:=DRAVOLIOOutputFormat.Png,
                        status:=DRAVOLIOOutputCapabilityStatus.Supported,
                        description:="Exports an official Render Verification visual-capture scenario as PNG through the governed capture host.",
                        supportsMemoryTarget:=True,
                        supportsFileTarget:=True,
                        supportsDirectoryTarget:=True),
                    CreateCapability(
                        capabilityId:="output-evidence-bundle-json",
                        name:="Output evidence bundle",
                        artifactKind:=DRAVOLIOOutputArtifactKind.ProductEvidenceBundle,
                        format:=DRAVOLIOOutputFormat.Json,
                        status:=DRAVOLIOOutputCapabilityStatus.Supported,
                        description:="Exports a central JSON manifest and, for directory targets, materializes the supported Output evidence artifacts together.",
                        supportsMemoryTarget:=True,
                        supportsFileTarget:=True,
                        supportsDirectoryTarget:=True),
                    CreateCapability(
                        capabilityId:="pdf-document",
                        name:="PDF document",
                        artifactKind:=DRAVOLIOOutputArtifactKind.PdfDocument,
                        format:=DRAVOLIOOutputFormat.Pdf,
                        status:=DRAVOLIOOutputCapabilityStatus.NotAvailable,
                        description:="Not claimed until a real PDF encoder is connected.",
                        supportsMemoryTarget:=False,
                        supportsFileTarget:=False,
                        supportsDirectoryTarget:=False),
                    CreateCapability(
                        capabilityId:="printer-job",
                        name:="Printer job",
                        artifactKind:=DRAVOLIOOutputArtifactKind.PrintJob,
                        format:=DRAVOLIOOutputFormat.Printer,
                        status:=DRAVOLIOOutputCapabilityStatus.NotAvailable,
                        description:="Not claimed until a deliberate OS printing route is connected.",
                        supportsMemoryTarget:=False,
                        supportsFileTarget:=False,
                        supportsDirectoryTarget:=False)
                }

            ' A Nothing route name is passed on as an empty string.
            Return New DRAVOLIOOutputCapabilityCatalog(If(routeName, String.Empty), capabilities)
        End Function

        ''' <summary>
        ''' Creates a typed capability fact and resolves any supported default file name.
        ''' </summary>
        Private Shared Function CreateCapability(
            capabilityId As String,
            name As String,
            artifactKind As DRAVOLIOOutputArtifactKind,
            format As DRAVOLIOOutputFormat,
            status As DRAVOLIOOutputCapabilityStatus,
            description As String,
            Optional supportsMemoryTarget As Boolean = True,
            Optional supportsFileTarget As Boolean = True,
            Optional supportsDirectoryTarget As Boolean = True) As DRAVOLIOOutputCapability

            ' Only supported, non-printer capabilities get a default file name. For example,
            ' visual-capture-png gets "dravolio-visual-capture.png", while the NotAvailable PDF and
            ' printer entries get an empty string.
            Dim defaultFileName As String = If(status = DRAVOLIOOutputCapabilityStatus.Supported AndAlso format <> DRAVOLIOOutputFormat.Printer,
                                               CreateDefaultArtifactFileName(artifactKind, format),
                                               String.Empty)

            ' The three target flags are passed through unchanged; only the default file name is
            ' derived in this method.
            Return New DRAVOLIOOutputCapability(
                capabilityId,
                name,
                artifactKind,
                format,
                status,
                description,
                defaultFileName,
                supportsMemoryTarget,
                supportsFileTarget,
                supportsDirectoryTarget)
        End Function

        ''' <summary>
        ''' Builds the public readiness snapshot by combining current chart and report foundations.
        ''' </summary>
        Friend Shared Function CreateReadinessSnapshot(routeName As String) As DRAVOLIOOutputReadinessSnapshot
            ' Both foundation builders run on every call, so each readiness snapshot reflects what
            ' the builders return now rather than a cached result.
            Dim chartSnapshot = DRAVOLIOChartFoundationBuilder.BuildBasicDashboardFoundationSnapshot()
            Dim reportSnapshot = DRAVOLIOReportPrintPlanBuilder.BuildSampleBusinessReportPreview()

            ' The public-facade flag is always True here. Chart and report availability are False
            ' when a builder returns Nothing or reports it is not ready. The capability list is
            ' rebuilt for the same route.
            Return New DRAVOLIOOutputReadinessSnapshot(
                If(routeName, String.Empty),
                True,
                chartSnapshot IsNot Nothing AndAlso chartSnapshot.ReadyForDashboardVisualizationFoundation,
                reportSnapshot IsNot Nothing AndAlso reportSnapshot.ReadyForSimplePrintableReports,
                GetCapabilityCatalog(routeName).Capabilities)
        End Function

        ''' <summary>
        ''' Exports one public Output request and resolves supported artifact routes.
        ''' </summary>
        Friend Shared Function Export(request As DRAVOLIOOutputRequest, routeName As String) As DRAVOLIOOutputResult
            ' With no request to read from, the failure is reported under
            ' PlatformReadinessManifest and Json with InvalidRequest.
            If request Is Nothing Then
                Return DRAVOLIOOutputResult.Failed(
                    DRAVOLIOOutputArtifactKind.PlatformReadinessManifest,
                    DRAVOLIOOutputFormat.Json,
                    DRAVOLIOOutputFailureReason.InvalidRequest,
                    "Output request was Nothing.",
                    Nothing)
            End If

            ' Validity is checked before support, so a request with no usable target reports
            ' MissingTarget even when its artifact/format pair is also unsupported.
            If Not request.IsValid Then
                Return DRAVOLIOOutputResult.Failed(
                    request.ArtifactKind,
                    request.Format,
                    DRAVOLIOOutputFailureReason.MissingTarget,
                    "Output request target is missing or invalid.",
                    Nothing)
            End If

            ' Pairs outside the ten that IsSupported accepts stop here with an Unsupported result
            ' and two detail lines naming the requested artifact and format. Nothing is built or
            ' written.
            If Not IsSupported(request.ArtifactKind, request.Format) Then
                Return DRAVOLIOOutputResult.Unsupported(
                    request.ArtifactKind,
                    request.Format,
                    ResolveUnsupportedReason(request.ArtifactKind, request.Format),
                    "The requested Output artifact/format is not supported by the current product facade.",
                    New String() {
                        "Requested artifact: " & request.ArtifactKind.ToString(),
                        "Requested format: " & request.Format.ToString()
                    })
            End If

            ' The bundle route is handled before the visual route and the text builders. It calls
            ' Export again for its supporting artifacts, none of which is a bundle, so recursion
            ' stops after one level.
            If request.ArtifactKind = DRAVOLIOOutputArtifactKind.ProductEvidenceBundle Then
                Return ExportProductEvidenceBundle(request, routeName)
            End If

            ' PNG capture produces bytes rather than text, so it leaves through its own route,
            ' with its own error handling, before the text Try block below.
            If request.ArtifactKind = DRAVOLIOOutputArtifactKind.VisualCapture Then
                Return ExportVisualCapture(request)
            End If

            Try
                ' This point is reached only for the four manifest kinds in Json or PlainText.
                ' Missing options are replaced with the defaults here and again for the write
                ' below.
                Dim content = BuildContent(request.ArtifactKind, request.Format, routeName, If(request.Options, DRAVOLIOOutputOptions.DefaultOptions()))
                ' An empty string means the chart or report builder returned Nothing or was not
                ' ready. That is reported as FoundationNotReady instead of writing an empty file.
                If content.Length = 0 Then
                    Return DRAVOLIOOutputResult.Failed(
                        request.ArtifactKind,
                        request.Format,
                        DRAVOLIOOutputFailureReason.FoundationNotReady,
                        "The selected Output foundation produced no artifact content.",
                        Nothing)
                End If

                Dim artifactPath = String.Empty
                ' Memory targets are never written to disk, so their result carries the content
                ' with an empty artifact path. File and directory targets get the full path that
                ' was written.
                If request.Target.Kind <> DRAVOLIOOutputTargetKind.Memory Then
                    artifactPath = WriteTextArtifact(
                        request.Target,
                        request.ArtifactKind,
                        request.Format,
                        content,
                        If(request.Options, DRAVOLIOOutputOptions.DefaultOptions()))
                End If

                ' The success result carries both the content and the path, plus three detail
                ' lines naming the artifact, format and target kind.
                Return DRAVOLIOOutputResult.Success(
                    request.ArtifactKind,
                    request.Format,
                    request.Target.Kind,
                    artifactPath,
                    content,
                    "Output artifact exported successfully.",
                    New String() {
                        "Artifact: " & request.ArtifactKind.ToString(),
                        "Format: " & request.Format.ToString(),
                        "Target: " & request.Target.Kind.ToString()
                    })
            Catch ex As IOException
                ' IOException covers filesystem errors and also the IOExceptions this class throws
                ' itself: empty paths, non-file targets, and existing files when overwriting is
                ' disabled.
                Return DRAVOLIOOutputResult.Failed(
                    request.ArtifactKind,
                    request.Format,
                    DRAVOLIOOutputFailureReason.DestinationWriteFailed,
                    "Output destination write failed.",
                    New String() {If(ex.Message, String.Empty)})
            Catch ex As UnauthorizedAccessException
                ' UnauthorizedAccessException does not derive from IOException, so it needs its
                ' own catch to be reported as DestinationWriteFailed instead of InternalError.
                Return DRAVOLIOOutputResult.Failed(
                    request.ArtifactKind,
                    request.Format,
                    DRAVOLIOOutputFailureReason.DestinationWriteFailed,
                    "Output destination was not writable.",
                    New String() {If(ex.Message, String.Empty)})
            Catch ex As Exception
                ' Anything else, including exceptions raised by the foundation builders, becomes
                ' InternalError with the exception message as the only detail.
                Return DRAVOLIOOutputResult.Failed(
                    request.ArtifactKind,
                    request.Format,
                    DRAVOLIOOutputFailureReason.InternalError,
                    "Output export failed before completion.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Exports the public visual-capture PNG route and writes it through the normal Output target
        ''' rules. It always goes through Render Verification's production capture host.
        ''' </summary>
        Private Shared Function ExportVisualCapture(request As DRAVOLIOOutputRequest) As DRAVOLIOOutputResult
            Try
                ' Options are resolved once and shared by the scenario lookup, the theme override,
                ' the encoding quality and the overwrite check.
                Dim options = If(request.Options, DRAVOLIOOutputOptions.DefaultOptions())
                ' Capture may throw InvalidDataException when no scenario can be chosen; that is
                ' caught below and mapped to ScenarioNotFound.
                Dim contentBytes = BuildVisualCapturePng(options)
                ' Empty bytes come from a missing or zero-sized bitmap or from an encode that
                ' returned nothing. Both are reported as OutputEncodingFailed.
                If contentBytes Is Nothing OrElse contentBytes.Length = 0 Then
                    Return DRAVOLIOOutputResult.Failed(
                        request.ArtifactKind,
                        request.Format,
                        DRAVOLIOOutputFailureReason.OutputEncodingFailed,
                        "The visual-capture route produced no PNG bytes.",
                        Nothing)
                End If

                Dim artifactPath = String.Empty
                ' WriteBinaryArtifact rejects an empty payload itself, but that cannot happen here
                ' because empty bytes have already returned above.
                If request.Target.Kind <> DRAVOLIOOutputTargetKind.Memory Then
                    artifactPath = WriteBinaryArtifact(
                        request.Target,
                        request.ArtifactKind,
                        request.Format,
                        contentBytes,
                        options)
                End If

                ' The Scenario detail is recomputed from the options, so it shows the requested
                ' id, or the default id when none was given. The Bytes detail uses invariant
                ' culture, so a length such as 12345 prints without group separators.
                Return DRAVOLIOOutputResult.SuccessBinary(
                    request.ArtifactKind,
                    request.Format,
                    request.Target.Kind,
                    artifactPath,
                    contentBytes,
                    "Visual capture PNG exported successfully.",
                    New String() {
                        "Artifact: " & request.ArtifactKind.ToString(),
                        "Format: " & request.Format.ToString(),
                        "Scenario: " & ResolveVisualScenarioId(options),
                        "Bytes: " & contentBytes.Length.ToString(CultureInfo.InvariantCulture)
                    })
            Catch ex As InvalidDataException
                ' This catch comes before the general Exception handler. It receives the
                ' InvalidDataException that BuildVisualCapturePng or ResolveVisualScenario throws
                ' when no scenario can be chosen.
                Return DRAVOLIOOutputResult.Failed(
                    request.ArtifactKind,
                    request.Format,
                    DRAVOLIOOutputFailureReason.ScenarioNotFound,
                    "Visual-capture scenario could not be resolved.",
                    New String() {If(ex.Message, String.Empty)})
            Catch ex As IOException
                ' Same mapping as in Export: write failures and this class's own path errors
                ' become DestinationWriteFailed.
                Return DRAVOLIOOutputResult.Failed(
                    request.ArtifactKind,
                    request.Format,
                    DRAVOLIOOutputFailureReason.DestinationWriteFailed,
                    "Output destination write failed.",
                    New String() {If(ex.Message, String.Empty)})
            Catch ex As UnauthorizedAccessException
                Return DRAVOLIOOutputResult.Failed(
                    request.ArtifactKind,
                    request.Format,
                    DRAVOLIOOutputFailureReason.DestinationWriteFailed,
                    "Output destination was not writable.",
                    New String() {If(ex.Message, String.Empty)})
            Catch ex As Exception
                ' Other exceptions, including any from the capture host or the PNG encoder, become
                ' InternalError.
                Return DRAVOLIOOutputResult.Failed(
                    request.ArtifactKind,
                    request.Format,
                    DRAVOLIOOutputFailureReason.InternalError,
                    "Visual capture export failed before completion.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Materializes the supported Output evidence suite under one root. Non-directory targets keep
        ''' this route as a JSON manifest only so memory/file output stays deterministic and simple.
        ''' </summary>
        Private Shared Function ExportProductEvidenceBundle(request As DRAVOLIOOutputRequest, routeName As String) As DRAVOLIOOutputResult
            Try
                ' The same resolved options are handed to every nested export and to the manifest,
                ' so all bundle files share one overwrite rule.
                Dim options = If(request.Options, DRAVOLIOOutputOptions.DefaultOptions())
                ' This list stays empty for memory and file targets, so their manifest lists no
                ' supporting artifacts.
                Dim supportingResults As New List(Of DRAVOLIOOutputResult)
                ' The root is computed for every target, but only the directory branch below uses
                ' it. For a directory target it is the trimmed directory path.
                Dim bundleRootPath = ResolveBundleRootPath(request.Target)

                ' Only directory targets produce the supporting files; memory and file targets get
                ' the manifest alone.
                If request.Target.Kind = DRAVOLIOOutputTargetKind.Directory Then
                    ' Creating the root first means the five nested exports and the final manifest
                    ' all write into one existing directory.
                    Directory.CreateDirectory(bundleRootPath)
                    ' Each supporting artifact goes through the public Export path with a
                    ' directory target at the bundle root and the same options. Each is therefore
                    ' validated again and written under the default file name for its kind and
                    ' format.
                    supportingResults.Add(Export(DRAVOLIOOutputRequest.CapabilityCatalogManifest(DRAVOLIOOutputFormat.Json, DRAVOLIOOutputTarget.Directory(bundleRootPath), options), routeName))
                    supportingResults.Add(Export(DRAVOLIOOutputRequest.ReadinessManifest(DRAVOLIOOutputFormat.Json, DRAVOLIOOutputTarget.Directory(bundleRootPath), options), routeName))
                    supportingResults.Add(Export(DRAVOLIOOutputRequest.ChartFoundationManifest(DRAVOLIOOutputFormat.Json, DRAVOLIOOutputTarget.Directory(bundleRootPath), options), routeName))
                    ' The report preview is the one supporting artifact requested as PlainText, so
                    ' it is written with a .txt name while the other manifests use .json.
                    supportingResults.Add(Export(DRAVOLIOOutputRequest.ReportPreviewManifest(DRAVOLIOOutputFormat.PlainText, DRAVOLIOOutputTarget.Directory(bundleRootPath), options), routeName))
                    ' The visual-capture request takes no format argument. Its export runs through
                    ' ExportVisualCapture and can fail with ScenarioNotFound, which then aborts
                    ' the bundle below.
                    supportingResults.Add(Export(DRAVOLIOOutputRequest.VisualCapturePng(DRAVOLIOOutputTarget.Directory(bundleRootPath), options), routeName))

                    ' Results are checked only after all five exports have run, so files that did
                    ' succeed stay on disk when one fails. A Nothing result, a failure, or a
                    ' missing path stops the bundle before the manifest is written.
                    For Each result In supportingResults
                        If result Is Nothing OrElse Not result.Succeeded OrElse result.ArtifactPath.Length = 0 Then
                            Return DRAVOLIOOutputResult.Failed(
                                DRAVOLIOOutputArtifactKind.ProductEvidenceBundle,
                                DRAVOLIOOutputFormat.Json,
                                DRAVOLIOOutputFailureReason.FoundationNotReady,
                                "The Output evidence bundle could not materialize all supporting artifacts.",
                                CreateBundleFailureDetails(supportingResults))
                        End If
                    Next
                End If

                ' The manifest is built after the supporting exports so it can list their kinds,
                ' statuses, paths and byte counts.
                Dim manifestContent = BuildProductEvidenceBundleManifest(routeName, request.Target, supportingResults, options)
                If manifestContent.Length = 0 Then
                    Return DRAVOLIOOutputResult.Failed(
                        DRAVOLIOOutputArtifactKind.ProductEvidenceBundle,
                        DRAVOLIOOutputFormat.Json,
                        DRAVOLIOOutputFailureReason.OutputEncodingFailed,
                        "The Output evidence bundle manifest was empty.",
                        Nothing)
                End If

                Dim artifactPath = String.Empty
                ' For a directory target this writes dravolio-output-product-bundle.json into the same
                ' root as the supporting files. It is written last, so it can describe the files
                ' that came before it.
                If request.Target.Kind <> DRAVOLIOOutputTargetKind.Memory Then
                    ' For a file target the manifest goes to the caller's exact file path; the
                    ' bundle kind and Json format pick the file name only for directory targets.
                    artifactPath = WriteTextArtifact(
                        request.Target,
                        DRAVOLIOOutputArtifactKind.ProductEvidenceBundle,
                        DRAVOLIOOutputFormat.Json,
                        manifestContent,
                        options)
                End If

                ' The result kind is always ProductEvidenceBundle with Json. Its details name the
                ' target kind and, for each supporting artifact, its path or, when there is no
                ' path, its status.
                Return DRAVOLIOOutputResult.Success(
                    DRAVOLIOOutputArtifactKind.ProductEvidenceBundle,
                    DRAVOLIOOutputFormat.Json,
                    request.Target.Kind,
                    artifactPath,
                    manifestContent,
                    "Output evidence bundle manifest exported successfully.",
                    CreateBundleSuccessDetails(request.Target, supportingResults))
            Catch ex As IOException
                ' Errors reaching these handlers come from creating the bundle root or writing the
                ' manifest. Exceptions inside the nested exports have already been turned into
                ' results by those calls.
                Return DRAVOLIOOutputResult.Failed(
                    DRAVOLIOOutputArtifactKind.ProductEvidenceBundle,
                    DRAVOLIOOutputFormat.Json,
                    DRAVOLIOOutputFailureReason.DestinationWriteFailed,
                    "Output evidence bundle destination write failed.",
                    New String() {If(ex.Message, String.Empty)})
            Catch ex As UnauthorizedAccessException
                Return DRAVOLIOOutputResult.Failed(
                    DRAVOLIOOutputArtifactKind.ProductEvidenceBundle,
                    DRAVOLIOOutputFormat.Json,
                    DRAVOLIOOutputFailureReason.DestinationWriteFailed,
                    "Output evidence bundle destination was not writable.",
                    New String() {If(ex.Message, String.Empty)})
            Catch ex As Exception
                Return DRAVOLIOOutputResult.Failed(
                    DRAVOLIOOutputArtifactKind.ProductEvidenceBundle,
                    DRAVOLIOOutputFormat.Json,
                    DRAVOLIOOutputFailureReason.InternalError,
                    "Output evidence bundle export failed before completion.",
                    New String() {If(ex.Message, String.Empty)})
            End Try
        End Function

        ''' <summary>
        ''' Builds the exact text content for non-image Output artifacts.
        ''' </summary>
        Private Shared Function BuildContent(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, routeName As String, options As DRAVOLIOOutputOptions) As String
            ' Only the four text manifest kinds have builders. Any other kind returns an empty
            ' string, which Export reports as FoundationNotReady.
            Select Case artifactKind
                Case DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog
                    Return BuildCapabilityCatalogContent(format, routeName)

                Case DRAVOLIOOutputArtifactKind.PlatformReadinessManifest
                    Return BuildReadinessContent(format, routeName)

                Case DRAVOLIOOutputArtifactKind.ChartFoundationManifest
                    ' Chart content takes no route or options. Report content uses the options
                    ' only for its plain-text diagnostic lines.
                    Return BuildChartContent(format)

                Case DRAVOLIOOutputArtifactKind.ReportPreviewManifest
                    Return BuildReportContent(format, options)

                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Builds JSON or plain-text content for the public catalog of every known Output capability.
        ''' </summary>
        Private Shared Function BuildCapabilityCatalogContent(format As DRAVOLIOOutputFormat, routeName As String) As String
            ' The catalog is rebuilt here, so the exported content lists the same entries, in the
            ' same order, as GetCapabilityCatalog.
            Dim catalog = GetCapabilityCatalog(routeName)

            ' Any format other than Json falls through to the plain-text layout; IsSupported has
            ' already limited callers to Json or PlainText.
            If format = DRAVOLIOOutputFormat.Json Then
                Dim json As New StringBuilder()
                json.AppendLine("{")
                ' Top-level properties sit at indent level 1, which is two spaces. Each carries a
                ' trailing comma because the capabilities array follows them.
                AppendJsonProperty(json, "artifact", "output-capability-catalog", True, 1)
                AppendJsonProperty(json, "route", catalog.RouteName, True, 1)
                AppendJsonProperty(json, "capabilityCount", catalog.CapabilityCount, True, 1)
                AppendJsonProperty(json, "supportedCapabilityCount", catalog.SupportedCapabilityCount, True, 1)
                AppendJsonProperty(json, "declaredCapabilityCount", catalog.DeclaredCapabilityCount, True, 1)
                AppendJsonProperty(json, "notAvailableCapabilityCount", catalog.NotAvailableCapabilityCount, True, 1)
                AppendJsonProperty(json, "productCatalogClosed", catalog.IsProductCatalogClosed, True, 1)
                ' The array key is written by hand at two spaces because AppendJsonProperty only
                ' writes scalar values.
                json.Append(New String(" "c, 2))
                json.AppendLine("""capabilities"": [")
                ' Each capability object opens at four spaces, with its properties at level 3,
                ' which is six spaces. A comma follows every object except the last: with twelve
                ' entries, objects 0 through 10 get one and object 11 does not.
                For i As Integer = 0 To catalog.Capabilities.Count - 1
                    Dim capability = catalog.Capabilities(i)
                    json.Append(New String(" "c, 4))
                    json.AppendLine("{")
                    AppendJsonProperty(json, "id", capability.CapabilityId, True, 3)
                    AppendJsonProperty(json, "name", capability.Name, True, 3)
                    AppendJsonProperty(json, "artifactKind", capability.ArtifactKind.ToString(), True, 3)
                    AppendJsonProperty(json, "format", capability.Format.ToString(), True, 3)
                    AppendJsonProperty(json, "status", capability.Status.ToString(), True, 3)
                    AppendJsonProperty(json, "defaultFileName", capability.DefaultFileName, True, 3)
                    AppendJsonProperty(json, "targets", capability.TargetSummary, True, 3)
                    ' Description is the last property, so it is written without a comma before
                    ' the closing brace.
                    AppendJsonProperty(json, "description", capability.Description, False, 3)
                    json.Append(New String(" "c, 4))
                    json.Append("}")
                    If i < catalog.Capabilities.Count - 1 Then json.Append(",")
                    json.AppendLine()
                Next
                json.Append(New String(" "c, 2))
                json.AppendLine("]")
                json.AppendLine("}")
                Return json.ToString()
            End If

            Dim text As New StringBuilder()
            text.AppendLine("ZenleNor Output capability catalog")
            text.AppendLine("Route: " & catalog.RouteName)
            text.AppendLine(catalog.Summary)
            For Each capability In catalog.Capabilities
                If capability IsNot Nothing Then
                    ' Each line joins id, status, kind/format, target summary and default file
                    ' name with " | ", using enum names. The PNG entry, for example, starts "-
                    ' visual-capture-png | Supported | VisualCapture/Png" and ends with
                    ' "dravolio-visual-capture.png". The NotAvailable entries end with an empty
                    ' name after the last separator.
                    text.AppendLine("- " & capability.CapabilityId & " | " & capability.Status.ToString() & " | " & capability.ArtifactKind.ToString() & "/" & capability.Format.ToString() & " | " & capability.TargetSummary & " | " & capability.DefaultFileName)
                End If
            Next
            Return text.ToString()
        End Function

        ''' <summary>
        ''' Builds JSON or plain-text content for the public readiness manifest.
        ''' </summary>
        Private Shared Function BuildReadinessContent(format As DRAVOLIOOutputFormat, routeName As String) As String
            ' The snapshot runs both foundation builders again and rebuilds the catalog, so this
            ' manifest reflects their current output.
            Dim snapshot = CreateReadinessSnapshot(routeName)

            If format = DRAVOLIOOutputFormat.Json Then
                Dim json As New StringBuilder()
                json.AppendLine("{")
                AppendJsonProperty(json, "artifact", "platform-readiness", True, 1)
                AppendJsonProperty(json, "route", snapshot.RouteName, True, 1)
                ' JSON Booleans are written in lowercase by AppendJsonProperty, while the text
                ' layout below prints True or False.
                AppendJsonProperty(json, "publicFacadeAvailable", snapshot.PublicFacadeAvailable, True, 1)
                AppendJsonProperty(json, "chartFoundationAvailable", snapshot.ChartFoundationAvailable, True, 1)
                AppendJsonProperty(json, "reportFoundationAvailable", snapshot.ReportFoundationAvailable, True, 1)
                AppendJsonProperty(json, "supportedCapabilityCount", snapshot.SupportedCapabilityCount, True, 1)
                AppendJsonProperty(json, "declaredCapabilityCount", snapshot.DeclaredCapabilityCount, True, 1)
                ' The last property is written without a comma so the object closes cleanly.
                AppendJsonProperty(json, "notAvailableCapabilityCount", snapshot.NotAvailableCapabilityCount, False, 1)
                json.AppendLine("}")
                Return json.ToString()
            End If

            ' Boolean.ToString gives "True" or "False" here, so a ready chart foundation prints
            ' "Chart foundation: True".
            Return "ZenleNor Output readiness" & Environment.NewLine &
                   "Route: " & snapshot.RouteName & Environment.NewLine &
                   "Public facade: " & snapshot.PublicFacadeAvailable.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                   "Chart foundation: " & snapshot.ChartFoundationAvailable.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                   "Report foundation: " & snapshot.ReportFoundationAvailable.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                   snapshot.Summary & Environment.NewLine
        End Function

        ''' <summary>
        ''' Builds JSON or plain-text content for the public chart foundation manifest.
        ''' </summary>
        Private Shared Function BuildChartContent(format As DRAVOLIOOutputFormat) As String
            ' The readiness manifest records a not-ready chart foundation as False, but this
            ' manifest refuses to build at all. The empty string becomes FoundationNotReady in
            ' Export.
            Dim snapshot = DRAVOLIOChartFoundationBuilder.BuildBasicDashboardFoundationSnapshot()
            If snapshot Is Nothing OrElse snapshot.ReadyForDashboardVisualizationFoundation = False Then
                Return String.Empty
            End If

            If format = DRAVOLIOOutputFormat.Json Then
                Dim json As New StringBuilder()
                json.AppendLine("{")
                AppendJsonProperty(json, "artifact", "chart-foundation", True, 1)
                AppendJsonProperty(json, "sourceName", snapshot.SourceName, True, 1)
                AppendJsonProperty(json, "planCount", snapshot.PlanCount, True, 1)
                AppendJsonProperty(json, "readyPlanCount", snapshot.ReadyPlanCount, True, 1)
                AppendJsonProperty(json, "primitiveCount", snapshot.PrimitiveCount, True, 1)
                AppendJsonProperty(json, "lineChartCount", snapshot.LineChartCount, True, 1)
                AppendJsonProperty(json, "barChartCount", snapshot.BarChartCount, True, 1)
                AppendJsonProperty(json, "pieChartCount", snapshot.PieChartCount, True, 1)
                AppendJsonProperty(json, "donutChartCount", snapshot.DonutChartCount, True, 1)
                AppendJsonProperty(json, "kpiChartCount", snapshot.KpiChartCount, True, 1)
                AppendJsonProperty(json, "sparklineChartCount", snapshot.SparklineChartCount, False, 1)
                json.AppendLine("}")
                Return json.ToString()
            End If

            ' The Plans line shows ready plans over total plans; a snapshot with 5 of 6 plans
            ' ready prints "Plans: 5/6".
            Return "ZenleNor Chart foundation manifest" & Environment.NewLine &
                   "Source: " & snapshot.SourceName & Environment.NewLine &
                   "Plans: " & snapshot.ReadyPlanCount.ToString(CultureInfo.InvariantCulture) & "/" & snapshot.PlanCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                   "Primitives: " & snapshot.PrimitiveCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                   "Coverage: line=" & snapshot.LineChartCount.ToString(CultureInfo.InvariantCulture) &
                   ", bar=" & snapshot.BarChartCount.ToString(CultureInfo.InvariantCulture) &
                   ", pie=" & snapshot.PieChartCount.ToString(CultureInfo.InvariantCulture) &
                   ", donut=" & snapshot.DonutChartCount.ToString(CultureInfo.InvariantCulture) &
                   ", kpi=" & snapshot.KpiChartCount.ToString(CultureInfo.InvariantCulture) &
                   ", sparkline=" & snapshot.SparklineChartCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine
        End Function

        ''' <summary>
        ''' Builds JSON or plain-text content for the public report preview manifest.
        ''' </summary>
        Private Shared Function BuildReportContent(format As DRAVOLIOOutputFormat, options As DRAVOLIOOutputOptions) As String
            ' As with the chart manifest, a missing or not-ready report snapshot yields an empty
            ' string and therefore FoundationNotReady.
            Dim snapshot = DRAVOLIOReportPrintPlanBuilder.BuildSampleBusinessReportPreview()
            If snapshot Is Nothing OrElse snapshot.ReadyForSimplePrintableReports = False Then
                Return String.Empty
            End If

            ' The JSON layout always includes the three coverage flags, whatever
            ' IncludeDiagnosticDetails says.
            If format = DRAVOLIOOutputFormat.Json Then
                Dim json As New StringBuilder()
                json.AppendLine("{")
                AppendJsonProperty(json, "artifact", "report-preview", True, 1)
                AppendJsonProperty(json, "documentTitle", snapshot.DocumentTitle, True, 1)
                AppendJsonProperty(json, "pageCount", snapshot.PageCount, True, 1)
                AppendJsonProperty(json, "elementCount", snapshot.ElementCount, True, 1)
                AppendJsonProperty(json, "tableReportCount", snapshot.TableReportCount, True, 1)
                AppendJsonProperty(json, "hasHeaderFooterCoverage", snapshot.HasHeaderFooterCoverage, True, 1)
                AppendJsonProperty(json, "hasTableReportCoverage", snapshot.HasTableReportCoverage, True, 1)
                AppendJsonProperty(json, "hasPrintPreviewFacts", snapshot.HasPrintPreviewFacts, True, 1)
                AppendJsonProperty(json, "pdfExportDeferred", snapshot.PdfExportDeferred, False, 1)
                json.AppendLine("}")
                Return json.ToString()
            End If

            Dim text = "ZenleNor Report preview manifest" & Environment.NewLine &
                       "Document: " & snapshot.DocumentTitle & Environment.NewLine &
                       "Pages: " & snapshot.PageCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                       "Elements: " & snapshot.ElementCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                       "Tables: " & snapshot.TableReportCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                       "PDF export deferred: " & snapshot.PdfExportDeferred.ToString(CultureInfo.InvariantCulture) & Environment.NewLine

            ' Only the plain-text layout depends on IncludeDiagnosticDetails. When it is set, the
            ' three coverage lines are appended after the PDF line.
            If options IsNot Nothing AndAlso options.IncludeDiagnosticDetails Then
                text &= "Header/footer coverage: " & snapshot.HasHeaderFooterCoverage.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                        "Table coverage: " & snapshot.HasTableReportCoverage.ToString(CultureInfo.InvariantCulture) & Environment.NewLine &
                        "Print-preview facts: " & snapshot.HasPrintPreviewFacts.ToString(CultureInfo.InvariantCulture) & Environment.NewLine
            End If

            Return text
        End Function

        ''' <summary>
        ''' Captures the selected official Render Verification scenario as PNG bytes through the real
        ''' production component rendering and GPU capture host used by visual verification.
        ''' </summary>
        Private Shared Function BuildVisualCapturePng(options As DRAVOLIOOutputOptions) As Byte()
            ' Resolution may itself throw InvalidDataException for an explicit id that is not in
            ' the catalog. Nothing here means the catalog offered no scenario at all.
            Dim scenario = ResolveVisualScenario(options)
            If scenario Is Nothing Then
                Throw New InvalidDataException("No visual-capture scenario was available in the official Render Verification target catalog.")
            End If

            ' The theme override is applied to the resolved scenario before capture. The Using
            ' block disposes the bitmap on every return path below.
            Using bitmap = DRAVOLIORenderVerificationShowcaseCapture.Capture(ApplyThemeOverride(scenario, options))
                ' A missing or zero-sized bitmap yields an empty array, which ExportVisualCapture
                ' reports as OutputEncodingFailed.
                If bitmap Is Nothing OrElse bitmap.Width <= 0 OrElse bitmap.Height <= 0 Then
                    Return Array.Empty(Of Byte)()
                End If

                ' SkiaSharp encodes the bitmap into an SKData buffer using the clamped quality
                ' value. Nothing from the encoder is treated like an empty capture.
                Using encoded = bitmap.Encode(SkiaSharp.SKEncodedImageFormat.Png, NormalizeImageQuality(options))
                    If encoded Is Nothing Then
                        Return Array.Empty(Of Byte)()
                    End If

                    ' The encoded data is copied into a MemoryStream and then into a new array, so
                    ' the returned bytes remain valid after the SKData and its stream are
                    ' disposed.
                    Using stream = encoded.AsStream()
                        Using memory As New MemoryStream()
                            stream.CopyTo(memory)
                            Return memory.ToArray()
                        End Using
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Resolves the visual-capture route to an Official Render Verification scenario. The public
        ''' route defaults to the stable real-production button showcase and accepts an explicit
        ''' scenario id from output options.
        ''' </summary>
        Private Shared Function ResolveVisualScenario(options As DRAVOLIOOutputOptions) As DRAVOLIORenderVerificationScenario
            ' The id comes from the options or from the default constant. Matching below ignores
            ' case, so "SHOWCASE-REAL-BUTTONS-LIGHT-1X" finds the default scenario.
            Dim scenarioId = ResolveVisualScenarioId(options)
            ' The catalog is asked for its showcase targets on every call; a Nothing list means no
            ' scenario can be chosen.
            Dim targets As IReadOnlyList(Of DRAVOLIORenderVerificationTarget) = DRAVOLIORenderVerificationTargetCatalog.CreateShowcaseTargets()
            If targets Is Nothing Then
                Return Nothing
            End If

            ' First pass: targets and their scenarios are scanned in catalog order, and the first
            ' scenario whose id matches wins. Nothing targets, scenario lists and scenarios are
            ' skipped.
            For Each target In targets
                If target Is Nothing OrElse target.Scenarios Is Nothing Then Continue For
                For Each scenario In target.Scenarios
                    If scenario IsNot Nothing AndAlso String.Equals(scenario.Id, scenarioId, StringComparison.OrdinalIgnoreCase) Then
                        Return scenario
                    End If
                Next
            Next

            ' An explicit id that matched nothing is an error rather than a silent fallback, so a
            ' caller asking for a specific scenario does not get a different one.
            If options IsNot Nothing AndAlso options.VisualScenarioId.Length > 0 Then
                Throw New InvalidDataException("Visual-capture scenario id was not found in the official catalog: " & options.VisualScenarioId)
            End If

            ' This second pass is reached only when no id was given and the default id is absent.
            ' The first non-Nothing scenario in catalog order is used instead.
            For Each target In targets
                If target Is Nothing OrElse target.Scenarios Is Nothing Then Continue For
                For Each scenario In target.Scenarios
                    If scenario IsNot Nothing Then
                        Return scenario
                    End If
                Next
            Next

            ' Nothing means the catalog held no usable scenario; BuildVisualCapturePng turns that
            ' into InvalidDataException.
            Return Nothing
        End Function

        ''' <summary>
        ''' Normalizes the public visual-capture scenario id. The default route remains stable for SDK
        ''' and product commands that request visual-capture without passing a scenario id.
        ''' </summary>
        Private Shared Function ResolveVisualScenarioId(options As DRAVOLIOOutputOptions) As String
            ' An empty VisualScenarioId counts as not given, so Nothing options and an empty id
            ' both select the default constant.
            If options IsNot Nothing AndAlso options.VisualScenarioId.Length > 0 Then
                Return options.VisualScenarioId
            End If

            Return DefaultVisualCaptureScenarioId
        End Function

        ''' <summary>
        ''' Applies the public ThemeId option as a Render Verification theme override while preserving
        ''' the official scenario dimensions, DPI, state, tags, and component mapping.
        ''' </summary>
        Private Shared Function ApplyThemeOverride(scenario As DRAVOLIORenderVerificationScenario, options As DRAVOLIOOutputOptions) As DRAVOLIORenderVerificationScenario
            If scenario Is Nothing Then
                Return Nothing
            End If

            ' When no theme is requested, the scenario object is returned as is, without copying.
            If options Is Nothing OrElse options.ThemeId.Length = 0 Then
                Return scenario
            End If

            ' The new scenario takes every constructor argument from the original except the
            ' theme, which becomes options.ThemeId. The catalog's own scenario object is not
            ' modified.
            Return New DRAVOLIORenderVerificationScenario(
                scenario.Id,
                scenario.ComponentKey,
                scenario.DisplayName,
                scenario.StateKey,
                options.ThemeId,
                scenario.DpiScale,
                scenario.WidthPx,
                scenario.HeightPx,
                scenario.Tags)
        End Function

        ''' <summary>
        ''' Normalizes public quality options into the PNG encoder quality range.
        ''' </summary>
        Private Shared Function NormalizeImageQuality(options As DRAVOLIOOutputOptions) As Integer
            ' Nothing options mean full quality, 100.
            If options Is Nothing Then
                Return 100
            End If

            ' The value is clamped to the range 0 through 100: 150 becomes 100, -5 becomes 0, and
            ' 80 passes through unchanged.
            Return Math.Max(0, Math.Min(100, options.ImageQuality))
        End Function

        ''' <summary>
        ''' Determines whether the requested artifact/format pair has a real runtime route.
        ''' </summary>
        Private Shared Function IsSupported(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As Boolean
            ' The accepted pairs are the same ten that GetCapabilityCatalog marks Supported: the
            ' four manifest kinds in Json or PlainText, VisualCapture in Png, and the bundle in
            ' Json only. Any other pair returns False, including PdfDocument and PrintJob in any
            ' format.
            If artifactKind = DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog AndAlso (format = DRAVOLIOOutputFormat.Json OrElse format = DRAVOLIOOutputFormat.PlainText) Then
                Return True
            End If

            If artifactKind = DRAVOLIOOutputArtifactKind.PlatformReadinessManifest AndAlso (format = DRAVOLIOOutputFormat.Json OrElse format = DRAVOLIOOutputFormat.PlainText) Then
                Return True
            End If

            If artifactKind = DRAVOLIOOutputArtifactKind.ChartFoundationManifest AndAlso (format = DRAVOLIOOutputFormat.Json OrElse format = DRAVOLIOOutputFormat.PlainText) Then
                Return True
            End If

            If artifactKind = DRAVOLIOOutputArtifactKind.ReportPreviewManifest AndAlso (format = DRAVOLIOOutputFormat.Json OrElse format = DRAVOLIOOutputFormat.PlainText) Then
                Return True
            End If

            If artifactKind = DRAVOLIOOutputArtifactKind.VisualCapture AndAlso format = DRAVOLIOOutputFormat.Png Then
                Return True
            End If

            ' The bundle has no plain-text form, so a PlainText bundle request is rejected here
            ' and later reported as UnsupportedFormat.
            Return artifactKind = DRAVOLIOOutputArtifactKind.ProductEvidenceBundle AndAlso format = DRAVOLIOOutputFormat.Json
        End Function

        ''' <summary>
        ''' Selects the public failure reason for a requested artifact/format pair that has not shipped yet.
        ''' </summary>
        Private Shared Function ResolveUnsupportedReason(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As DRAVOLIOOutputFailureReason
            ' PDF and print requests are rejected by kind, whatever their format. Every other
            ' rejected pair, such as VisualCapture with Json, is treated as a format mismatch.
            If artifactKind = DRAVOLIOOutputArtifactKind.PdfDocument OrElse
               artifactKind = DRAVOLIOOutputArtifactKind.PrintJob Then
                Return DRAVOLIOOutputFailureReason.UnsupportedArtifact
            End If

            Return DRAVOLIOOutputFailureReason.UnsupportedFormat
        End Function

        ''' <summary>
        ''' Resolves the directory root that will hold a product evidence bundle without making filesystem
        ''' probes. File targets materialize the bundle manifest into the file's containing directory.
        ''' </summary>
        Private Shared Function ResolveBundleRootPath(target As DRAVOLIOOutputTarget) As String
            ' With no target there is no root, and the empty string is returned without touching
            ' the filesystem.
            If target Is Nothing Then
                Return String.Empty
            End If

            If target.Kind = DRAVOLIOOutputTargetKind.Directory Then
                ' A directory target's root is its trimmed path, so " out " becomes "out".
                Return (If(target.DirectoryPath, String.Empty)).Trim()
            End If

            If target.Kind = DRAVOLIOOutputTargetKind.File Then
                ' A file target's root is the folder part of its trimmed path: "out/bundle.json"
                ' gives "out". A bare "bundle.json" gives an empty string because
                ' Path.GetDirectoryName finds no folder in it.
                Return (If(Path.GetDirectoryName((If(target.FilePath, String.Empty)).Trim()), String.Empty)).Trim()
            End If

            ' Memory targets, and any other kind, have no root.
            Return String.Empty
        End Function

        ''' <summary>
        ''' Builds the central JSON manifest for a product evidence bundle after supporting artifacts have
        ''' been requested through the normal Output routes.
        ''' </summary>
        Private Shared Function BuildProductEvidenceBundleManifest(
            routeName As String,
            target As DRAVOLIOOutputTarget,
            supportingResults As IEnumerable(Of DRAVOLIOOutputResult),
            options As DRAVOLIOOutputOptions) As String

            ' Nothing results are dropped first, so the count and the array below agree and each
            ' item can be read without a null check.
            Dim supportingItems As New List(Of DRAVOLIOOutputResult)
            If supportingResults IsNot Nothing Then
                For Each item In supportingResults
                    If item IsNot Nothing Then
                        supportingItems.Add(item)
                    End If
                Next
            End If

            ' The readiness snapshot supplies the capability counts. It runs both foundation
            ' builders again, even when the supporting manifests were just built from them.
            Dim readiness = CreateReadinessSnapshot(routeName)
            Dim json As New StringBuilder()
            json.AppendLine("{")
            AppendJsonProperty(json, "artifact", "output-evidence-bundle", True, 1)
            AppendJsonProperty(json, "route", If(routeName, String.Empty), True, 1)
            ' With no target, the kind is reported as Memory.
            AppendJsonProperty(json, "targetKind", If(target Is Nothing, DRAVOLIOOutputTargetKind.Memory.ToString(), target.Kind.ToString()), True, 1)
            Dim catalog = GetCapabilityCatalog(routeName)
            AppendJsonProperty(json, "supportedCapabilityCount", readiness.SupportedCapabilityCount, True, 1)
            AppendJsonProperty(json, "notAvailableCapabilityCount", readiness.NotAvailableCapabilityCount, True, 1)
            ' The closed flag is read from a freshly built catalog for the same route.
            AppendJsonProperty(json, "capabilityCatalogClosed", catalog IsNot Nothing AndAlso catalog.IsProductCatalogClosed, True, 1)
            ' For memory and file targets this count is 0 and the array below is empty; for a
            ' directory bundle that reached this point it is 5.
            AppendJsonProperty(json, "supportingArtifactCount", supportingItems.Count, True, 1)
            ' Nothing options are reported as overwriting, which matches what
            ' EnsureWritableArtifactPath does when it receives Nothing options.
            AppendJsonProperty(json, "overwriteExisting", options Is Nothing OrElse options.OverwriteExisting, True, 1)
            json.Append(New String(" "c, 2))
            json.AppendLine("""supportingArtifacts"": [")

            ' The comma rule is the same as in the catalog array: every object except the last is
            ' followed by a comma.
            For i As Integer = 0 To supportingItems.Count - 1
                Dim item = supportingItems(i)
                json.Append(New String(" "c, 4))
                json.AppendLine("{")
                AppendJsonProperty(json, "artifactKind", item.ArtifactKind.ToString(), True, 3)
                AppendJsonProperty(json, "format", item.Format.ToString(), True, 3)
                AppendJsonProperty(json, "status", item.Status.ToString(), True, 3)
                AppendJsonProperty(json, "path", item.ArtifactPath, True, 3)
                ' byteCount is the last property, so it is written without a comma.
                AppendJsonProperty(json, "byteCount", ResolveArtifactByteCount(item), False, 3)
                json.Append(New String(" "c, 4))
                json.Append("}")
                If i < supportingItems.Count - 1 Then json.Append(",")
                json.AppendLine()
            Next

            json.Append(New String(" "c, 2))
            json.AppendLine("]")
            json.AppendLine("}")
            Return json.ToString()
        End Function

        ''' <summary>
        ''' Produces the best byte-count fact available for a completed supporting artifact.
        ''' </summary>
        Private Shared Function ResolveArtifactByteCount(result As DRAVOLIOOutputResult) As Integer
            ' A Nothing result counts as zero bytes.
            If result Is Nothing Then
                Return 0
            End If

            ' A written file is measured on disk. Text artifacts therefore include the UTF-8 byte
            ' order mark that File.WriteAllText adds with Encoding.UTF8, so a 100-byte JSON string
            ' reports 103.
            If result.ArtifactPath.Length > 0 AndAlso File.Exists(result.ArtifactPath) Then
                Dim fileLength = New FileInfo(result.ArtifactPath).Length
                ' Files larger than Integer.MaxValue bytes are clamped instead of overflowing
                ' CInt, so a 3 GiB file reports 2147483647.
                If fileLength > Integer.MaxValue Then
                    Return Integer.MaxValue
                End If
                Return CInt(Math.Max(0L, fileLength))
            End If

            ' Without a file on disk, the result's own ContentByteCount is used when it is
            ' positive.
            If result.ContentByteCount > 0 Then
                Return result.ContentByteCount
            End If

            ' Otherwise the text content is measured as UTF-8 without a preamble: "é" counts as 2
            ' bytes and Nothing counts as 0.
            Return Encoding.UTF8.GetByteCount(If(result.Content, String.Empty))
        End Function

        ''' <summary>
        ''' Summarizes failed supporting artifact results in stable details.
        ''' </summary>
        Private Shared Function CreateBundleFailureDetails(results As IEnumerable(Of DRAVOLIOOutputResult)) As IEnumerable(Of String)
            ' Every supporting result gets a line, successful ones included, so the failing result
            ' appears in order among the others. A Nothing result gets a fixed message.
            Dim details As New List(Of String)
            If results IsNot Nothing Then
                For Each result In results
                    If result Is Nothing Then
                        details.Add("Supporting artifact result was Nothing.")
                        Continue For
                    End If

                    ' Each line reads "Kind: Status / FailureReason / Summary", using enum names.
                    details.Add(result.ArtifactKind.ToString() & ": " & result.Status.ToString() & " / " & result.FailureReason.ToString() & " / " & result.Summary)
                Next
            End If

            Return details
        End Function

        ''' <summary>
        ''' Summarizes successful supporting artifact results in stable details.
        ''' </summary>
        Private Shared Function CreateBundleSuccessDetails(target As DRAVOLIOOutputTarget, results As IEnumerable(Of DRAVOLIOOutputResult)) As IEnumerable(Of String)
            ' The first detail names the bundle target kind, or Memory when there is no target.
            Dim details As New List(Of String) From {
                "Bundle target: " & If(target Is Nothing, DRAVOLIOOutputTargetKind.Memory.ToString(), target.Kind.ToString())
            }

            If results IsNot Nothing Then
                For Each result In results
                    If result Is Nothing Then Continue For
                    ' Each later line reads "Kind -> path", or "Kind -> Status" when the artifact
                    ' has no path.
                    details.Add(result.ArtifactKind.ToString() & " -> " & If(result.ArtifactPath.Length = 0, result.Status.ToString(), result.ArtifactPath))
                Next
            End If

            Return details
        End Function

        ''' <summary>
        ''' Writes text artifact content to a concrete file path while preserving memory-target result
        ''' semantics for callers.
        ''' </summary>
        Private Shared Function WriteTextArtifact(target As DRAVOLIOOutputTarget, artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, content As String, options As DRAVOLIOOutputOptions) As String
            ' For a file target the caller's path is used regardless of kind and format; directory
            ' targets get the default file name.
            Dim artifactPath = ResolveArtifactFilePath(target, artifactKind, format)

            ' This runs before the write so that a missing parent folder is created and an
            ' existing file is rejected when overwriting is off.
            EnsureWritableArtifactPath(artifactPath, options)

            ' File.WriteAllText replaces the content of any existing file once the overwrite check
            ' has passed.
            File.WriteAllText(artifactPath, content, Encoding.UTF8)
            ' The path is returned as an absolute path, so a relative target such as "out"
            ' resolves against the process's current directory.
            Return Path.GetFullPath(artifactPath)
        End Function

        ''' <summary>
        ''' Writes binary artifact content to a concrete file path while preserving memory-target result
        ''' semantics for callers.
        ''' </summary>
        Private Shared Function WriteBinaryArtifact(target As DRAVOLIOOutputTarget, artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, contentBytes As Byte(), options As DRAVOLIOOutputOptions) As String
            ' An empty payload is refused before any path is resolved or any directory is created.
            If contentBytes Is Nothing OrElse contentBytes.Length = 0 Then
                Throw New IOException("Output binary payload is empty.")
            End If

            Dim artifactPath = ResolveArtifactFilePath(target, artifactKind, format)
            EnsureWritableArtifactPath(artifactPath, options)
            ' WriteAllBytes replaces an existing file once EnsureWritableArtifactPath has allowed
            ' it.
            File.WriteAllBytes(artifactPath, contentBytes)
            Return Path.GetFullPath(artifactPath)
        End Function

        ''' <summary>
        ''' Resolves the concrete file path for file and directory targets. Directory targets use the
        ''' stable default file name for artifact kind and format.
        ''' </summary>
        Private Shared Function ResolveArtifactFilePath(target As DRAVOLIOOutputTarget, artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As String
            ' A Nothing target raises IOException so that the callers' IO handlers report
            ' DestinationWriteFailed.
            If target Is Nothing Then
                Throw New IOException("Output target is missing.")
            End If

            Select Case target.Kind
                Case DRAVOLIOOutputTargetKind.File
                    ' The file path is trimmed and used as given, with no default name or
                    ' extension added.
                    Dim filePath = (If(target.FilePath, String.Empty)).Trim()
                    If filePath.Length = 0 Then Throw New IOException("Output file path is empty.")
                    Return filePath

                Case DRAVOLIOOutputTargetKind.Directory
                    Dim directoryPath = (If(target.DirectoryPath, String.Empty)).Trim()
                    If directoryPath.Length = 0 Then Throw New IOException("Output directory path is empty.")
                    ' The directory is created here as well as in EnsureWritableArtifactPath;
                    ' CreateDirectory does nothing when the directory already exists.
                    Directory.CreateDirectory(directoryPath)
                    ' For example, a directory target "out" with ReportPreviewManifest and
                    ' PlainText resolves to "out" combined with "dravolio-report-preview.txt".
                    Return Path.Combine(directoryPath, CreateDefaultArtifactFileName(artifactKind, format))

                Case Else
                    ' Export and the bundle route skip writing for Memory targets, so this branch
                    ' is reached only when a non-file target is passed to a writer.
                    Throw New IOException("Output target is not a file-backed target: " & target.Kind.ToString())
            End Select
        End Function

        ''' <summary>
        ''' Ensures the output parent directory exists and honors the overwrite option for existing files.
        ''' </summary>
        Private Shared Sub EnsureWritableArtifactPath(artifactPath As String, options As DRAVOLIOOutputOptions)
            ' Nothing and whitespace-only paths are rejected with an IOException.
            Dim normalized = (If(artifactPath, String.Empty)).Trim()
            If normalized.Length = 0 Then
                Throw New IOException("Output artifact path is empty.")
            End If

            ' A bare file name has no directory part, so nothing is created and the file is
            ' written to the current directory.
            Dim directoryName = Path.GetDirectoryName(normalized)
            If Not String.IsNullOrWhiteSpace(directoryName) Then
                Directory.CreateDirectory(directoryName)
            End If

            ' An existing file is refused only when options are present and OverwriteExisting is
            ' False; with Nothing options it is overwritten.
            If File.Exists(normalized) AndAlso options IsNot Nothing AndAlso Not options.OverwriteExisting Then
                Throw New IOException("Output file already exists and overwriteExisting is disabled: " & normalized)
            End If
        End Sub

        ''' <summary>
        ''' Creates the default artifact file name for a public artifact kind and format.
        ''' </summary>
        Private Shared Function CreateDefaultArtifactFileName(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As String
            ' The file name is the stem plus the extension; for example, ReportPreviewManifest
            ' with PlainText gives "dravolio-report-preview.txt".
            Return CreateArtifactFileStem(artifactKind) & GetFormatExtension(format)
        End Function

        ''' <summary>
        ''' Returns the stable default file stem for the artifact kind.
        ''' </summary>
        Private Shared Function CreateArtifactFileStem(artifactKind As DRAVOLIOOutputArtifactKind) As String
            ' There is a stem for every artifact kind this class names, including the NotAvailable
            ' PDF and print kinds. Any other kind falls back to a generic stem.
            Select Case artifactKind
                Case DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog
                    Return "dravolio-output-capabilities"
                Case DRAVOLIOOutputArtifactKind.PlatformReadinessManifest
                    Return "dravolio-output-readiness"
                Case DRAVOLIOOutputArtifactKind.ChartFoundationManifest
                    Return "dravolio-chart-foundation"
                Case DRAVOLIOOutputArtifactKind.ReportPreviewManifest
                    Return "dravolio-report-preview"
                Case DRAVOLIOOutputArtifactKind.VisualCapture
                    Return "dravolio-visual-capture"
                Case DRAVOLIOOutputArtifactKind.ProductEvidenceBundle
                    Return "dravolio-output-product-bundle"
                Case DRAVOLIOOutputArtifactKind.PdfDocument
                    Return "dravolio-document"
                Case DRAVOLIOOutputArtifactKind.PrintJob
                    Return "dravolio-print-job"
                Case Else
                    Return "dravolio-output-artifact"
            End Select
        End Function

        ''' <summary>
        ''' Returns the stable default file extension for the requested output format.
        ''' </summary>
        Private Shared Function GetFormatExtension(format As DRAVOLIOOutputFormat) As String
            ' Every format used in the catalog maps to its own extension, and unknown formats fall
            ' back to ".artifact".
            Select Case format
                Case DRAVOLIOOutputFormat.Json
                    Return ".json"
                Case DRAVOLIOOutputFormat.PlainText
                    Return ".txt"
                Case DRAVOLIOOutputFormat.Png
                    Return ".png"
                Case DRAVOLIOOutputFormat.Pdf
                    Return ".pdf"
                Case DRAVOLIOOutputFormat.Printer
                    Return ".print"
                Case Else
                    Return ".artifact"
            End Select
        End Function

        ''' <summary>
        ''' Appends one stable JSON string property.
        ''' </summary>
        Private Shared Sub AppendJsonProperty(builder As StringBuilder, name As String, value As String, comma As Boolean, indentLevel As Integer)
            ' Indentation is two spaces per level, so level 1 gives 2 spaces and level 3 gives 6.
            ' The name and value are both escaped and quoted, so a Nothing value is written as an
            ' empty string.
            builder.Append(New String(" "c, indentLevel * 2))
            builder.Append(""""c)
            builder.Append(EscapeJson(name))
            builder.Append(""""c)
            builder.Append(": ")
            builder.Append(""""c)
            builder.Append(EscapeJson(value))
            builder.Append(""""c)
            ' The caller decides the comma, and the JSON stays valid only if the last property of
            ' each object is written with False.
            If comma Then builder.Append(",")
            builder.AppendLine()
        End Sub

        ''' <summary>
        ''' Appends one stable JSON integer property.
        ''' </summary>
        Private Shared Sub AppendJsonProperty(builder As StringBuilder, name As String, value As Integer, comma As Boolean, indentLevel As Integer)
            ' Integer values are written unquoted, at the same indentation as string properties.
            builder.Append(New String(" "c, indentLevel * 2))
            builder.Append(""""c)
            builder.Append(EscapeJson(name))
            builder.Append(""""c)
            builder.Append(": ")
            ' Invariant culture keeps numbers free of culture-specific group separators, so 1234
            ' is written as 1234.
            builder.Append(value.ToString(CultureInfo.InvariantCulture))
            If comma Then builder.Append(",")
            builder.AppendLine()
        End Sub

        ''' <summary>
        ''' Appends one stable JSON Boolean property.
        ''' </summary>
        Private Shared Sub AppendJsonProperty(builder As StringBuilder, name As String, value As Boolean, comma As Boolean, indentLevel As Integer)
            ' Boolean values are written unquoted, at the same indentation as the other overloads.
            builder.Append(New String(" "c, indentLevel * 2))
            builder.Append(""""c)
            builder.Append(EscapeJson(name))
            builder.Append(""""c)
            builder.Append(": ")
            ' JSON needs lowercase literals, which Boolean.ToString would not produce.
            builder.Append(If(value, "true", "false"))
            If comma Then builder.Append(",")
            builder.AppendLine()
        End Sub

        ''' <summary>
        ''' Minimal JSON string escaping for the current manifest shapes.
        ''' </summary>
        Private Shared Function EscapeJson(value As String) As String
            ' A Nothing value is escaped as an empty string.
            Dim input = If(value, String.Empty)
            ' Eight extra characters of capacity leave room for a few escapes before the builder
            ' has to grow.
            Dim builder As New StringBuilder(input.Length + 8)

            ' Quote, backslash, CR, LF and tab are replaced by their two-character escapes, so a"b
            ' becomes a\"b. Every other character is copied unchanged.
            For Each ch As Char In input
                Select Case ch
                    Case """"c
                        builder.Append("\""")
                    Case "\"c
                        builder.Append("\\")
                    Case ControlChars.Cr
                        builder.Append("\r")
                    Case ControlChars.Lf
                        builder.Append("\n")
                    Case ControlChars.Tab
                        builder.Append("\t")
                    Case Else
                        builder.Append(ch)
                End Select
            Next

            Return builder.ToString()
        End Function

    End Class

End Namespace
