#Region "Usings"
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports ZenleNor.Output
Imports ZenleNor.Reporting
Imports ZenleNor.Visualization

#End Region

Namespace ZenleNor.Application

    ''' <summary>
    ''' Internal bridge to the product runtime. Every product call passes OfficialRouteName, so
    ''' readiness, catalog and export results all carry the same route label.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationOutputGateway
        ''' <summary>
        ''' This text is passed to the product runtime on every call and stored in foundation
        ''' snapshots. Snapshot IsReady needs it to be non-empty after trimming.
        ''' </summary>
        Friend Const OfficialRouteName As String = "DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations"

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Returns the foundation snapshot built here, not the product snapshot.
        ''' GetReadinessSnapshot on the public facade uses CreateProductReadinessSnapshot instead.
        ''' </summary>
        Friend Function CreateReadinessSnapshot() As DRAVOLIOApplicationOutputSnapshot
            Return CreateFoundationReadinessSnapshot()
        End Function

        Friend Function CreateProductReadinessSnapshot() As DRAVOLIOOutputReadinessSnapshot
            Return DRAVOLIOOutputProductRuntime.CreateReadinessSnapshot(OfficialRouteName)
        End Function

        Friend Function GetProductCapabilities() As IReadOnlyList(Of DRAVOLIOOutputCapability)
            Return DRAVOLIOOutputProductRuntime.GetCapabilityCatalog(OfficialRouteName).Capabilities
        End Function

        Friend Function CreateProductCapabilityCatalog() As DRAVOLIOOutputCapabilityCatalog
            Return DRAVOLIOOutputProductRuntime.GetCapabilityCatalog(OfficialRouteName)
        End Function

        Friend Function Export(ByVal request As DRAVOLIOOutputRequest) As DRAVOLIOOutputResult
            Return DRAVOLIOOutputProductRuntime.Export(request, OfficialRouteName)
        End Function

        ''' <summary>
        ''' Built from the sample dashboard and sample report builders on every call. Each side is
        ''' null-checked on its own, so a missing chart snapshot still keeps the report figures. A
        ''' missing side becomes an empty name, zero counts and a False ready flag rather than an
        ''' exception.
        ''' </summary>
        Friend Shared Function CreateFoundationReadinessSnapshot() As DRAVOLIOApplicationOutputSnapshot
            Dim chartSnapshot As DRAVOLIOChartFoundationSnapshot = DRAVOLIOChartFoundationBuilder.BuildBasicDashboardFoundationSnapshot()
            Dim reportSnapshot As DRAVOLIOReportPreviewSnapshot = DRAVOLIOReportPrintPlanBuilder.BuildSampleBusinessReportPreview()

            Return New DRAVOLIOApplicationOutputSnapshot(
                OfficialRouteName,
                If(chartSnapshot Is Nothing, String.Empty, chartSnapshot.SourceName),
                If(chartSnapshot Is Nothing, 0, chartSnapshot.PlanCount),
                If(chartSnapshot Is Nothing, 0, chartSnapshot.ReadyPlanCount),
                If(chartSnapshot Is Nothing, 0, chartSnapshot.PrimitiveCount),
                chartSnapshot IsNot Nothing AndAlso chartSnapshot.ReadyForDashboardVisualizationFoundation,
                If(reportSnapshot Is Nothing, String.Empty, reportSnapshot.DocumentTitle),
                If(reportSnapshot Is Nothing, 0, reportSnapshot.PageCount),
                If(reportSnapshot Is Nothing, 0, reportSnapshot.ElementCount),
                reportSnapshot IsNot Nothing AndAlso reportSnapshot.ReadyForSimplePrintableReports)
        End Function

    End Class

    ''' <summary>
    ''' Immutable once constructed. Text is never Nothing and counts are never negative, so readers
    ''' need no null or sign checks.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationOutputSnapshot
        Private _RouteName As String
        Private _ChartSourceName As String
        Private _ChartPlanCount As Integer
        Private _ChartReadyPlanCount As Integer
        Private _ChartPrimitiveCount As Integer
        Private _ChartReady As Boolean
        Private _ReportDocumentTitle As String
        Private _ReportPageCount As Integer
        Private _ReportElementCount As Integer
        Private _ReportReady As Boolean

        Friend Sub New(ByVal routeName As String,
                       ByVal chartSourceName As String,
                       ByVal chartPlanCount As Integer,
                       ByVal chartReadyPlanCount As Integer,
                       ByVal chartPrimitiveCount As Integer,
                       ByVal chartReady As Boolean,
                       ByVal reportDocumentTitle As String,
                       ByVal reportPageCount As Integer,
                       ByVal reportElementCount As Integer,
                       ByVal reportReady As Boolean)
            ' Nothing becomes an empty string and surrounding whitespace is removed. A route of "
            ' " therefore has length 0 and makes IsReady False.
            _RouteName = NormalizeText(routeName)
            _ChartSourceName = NormalizeText(chartSourceName)
            ' Negative counts clamp to zero, so -3 is stored as 0. The ready plan count is not
            ' capped at the plan count, so 5/3 can appear in Summary.
            _ChartPlanCount = Math.Max(0, chartPlanCount)
            _ChartReadyPlanCount = Math.Max(0, chartReadyPlanCount)
            _ChartPrimitiveCount = Math.Max(0, chartPrimitiveCount)
            _ChartReady = chartReady
            _ReportDocumentTitle = NormalizeText(reportDocumentTitle)
            _ReportPageCount = Math.Max(0, reportPageCount)
            _ReportElementCount = Math.Max(0, reportElementCount)
            _ReportReady = reportReady
        End Sub

        Friend ReadOnly Property RouteName As String
            Get
                Return _RouteName
            End Get
        End Property

        Friend ReadOnly Property ChartSourceName As String
            Get
                Return _ChartSourceName
            End Get
        End Property

        Friend ReadOnly Property ChartPlanCount As Integer
            Get
                Return _ChartPlanCount
            End Get
        End Property

        Friend ReadOnly Property ChartReadyPlanCount As Integer
            Get
                Return _ChartReadyPlanCount
            End Get
        End Property

        Friend ReadOnly Property ChartPrimitiveCount As Integer
            Get
                Return _ChartPrimitiveCount
            End Get
        End Property

        Friend ReadOnly Property ChartReady As Boolean
            Get
                Return _ChartReady
            End Get
        End Property

        Friend ReadOnly Property ReportDocumentTitle As String
            Get
                Return _ReportDocumentTitle
            End Get
        End Property

        Friend ReadOnly Property ReportPageCount As Integer
            Get
                Return _ReportPageCount
            End Get
        End Property

        Friend ReadOnly Property ReportElementCount As Integer
            Get
                Return _ReportElementCount
            End Get
        End Property

        Friend ReadOnly Property ReportReady As Boolean
            Get
                Return _ReportReady
            End Get
        End Property

        ''' <summary>
        ''' Only the route text and the two ready flags decide this. Counts are ignored, so a
        ''' snapshot with 0 plans and 0 pages is still ready if both flags are True.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return RouteName.Length > 0 AndAlso
                       ChartReady AndAlso
                       ReportReady
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                ' Invariant culture keeps digits free of culture-specific formatting. With 2 ready
                ' of 3 plans, 40 primitives, 1 page and 12 elements it reads "Application Output
                ' route: 2/3 chart plan(s) ready, 40 chart primitive(s), 1 report page(s), 12
                ' report element(s)."
                Return "Application Output route: " & ChartReadyPlanCount.ToString(CultureInfo.InvariantCulture) &
                       "/" & ChartPlanCount.ToString(CultureInfo.InvariantCulture) &
                       " chart plan(s) ready, " & ChartPrimitiveCount.ToString(CultureInfo.InvariantCulture) &
                       " chart primitive(s), " & ReportPageCount.ToString(CultureInfo.InvariantCulture) &
                       " report page(s), " & ReportElementCount.ToString(CultureInfo.InvariantCulture) &
                       " report element(s)."
            End Get
        End Property

        ''' <summary>
        ''' Builds a new read-only list on each call. Summary always comes first, followed by route,
        ''' chart, report and boundary lines in that fixed order.
        ''' </summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String) From {
                Summary,
                "Route: " & RouteName,
                "Chart foundation: " & ChartSourceName,
                "Report foundation: " & ReportDocumentTitle,
                "SDK boundary: chart/report foundation builders and render capture hosts remain Friend; public Output operations flow through DRAVOLIOApplication.Output and return DRAVOLIOOutputResult with explicit unsupported statuses for PDF and print routes."
            })
        End Function

        Private Shared Function NormalizeText(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

    End Class

    ''' <summary>
    ''' Public entry point. It holds nothing but the gateway, and its constructor is Friend, so only
    ''' code inside the assembly can create one.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationOutput
        Private ReadOnly _gateway As DRAVOLIOApplicationOutputGateway

        Friend Sub New(ByVal gateway As DRAVOLIOApplicationOutputGateway)
            ' Rejecting a null gateway here lets every member below dereference _gateway without
            ' further checks.
            If gateway Is Nothing Then Throw New ArgumentNullException("gateway")
            _gateway = gateway
        End Sub

        'DOC: EN: Gets Output readiness through the `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations` route.
        'DOC: VI: Lay readiness Output qua route `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations`.
        Public Function GetReadinessSnapshot() As DRAVOLIOOutputReadinessSnapshot
            Return _gateway.CreateProductReadinessSnapshot()
        End Function

        'DOC: EN: Gets supported Output capabilities for implemented chart/report artifacts.
        'DOC: VI: Lay capability Output da ho tro cho chart/report artifact da hien thuc.
        Public Function GetCapabilities() As IReadOnlyList(Of DRAVOLIOOutputCapability)
            Return _gateway.GetProductCapabilities()
        End Function

        'DOC: EN: Gets the full Output capability catalog contract with artifact, format, file-extension, support, and export flags.
        'DOC: VI: Lay catalog capability Output day du gom artifact, format, file extension, support va export flag.
        Public Function GetCapabilityCatalog() As DRAVOLIOOutputCapabilityCatalog
            Return _gateway.CreateProductCapabilityCatalog()
        End Function

        'DOC: EN: Checks whether a specific Output artifact/format pair is directly exportable.
        'DOC: VI: Kiem tra artifact/format Output cu the co the export truc tiep hay khong.
        Public Function CanExport(ByVal artifactKind As DRAVOLIOOutputArtifactKind,
                                  ByVal format As DRAVOLIOOutputFormat) As Boolean
            ' The catalog is fetched again on every call instead of being cached. A Nothing
            ' catalog answers False rather than throwing.
            Dim catalog As DRAVOLIOOutputCapabilityCatalog = GetCapabilityCatalog()
            Return catalog IsNot Nothing AndAlso
                   catalog.CanExport(artifactKind, format)
        End Function

        'DOC: EN: Gets the default export file name derived from the Output capability catalog.
        'DOC: VI: Lay file name export mac dinh derived tu catalog capability Output.
        Public Function GetDefaultArtifactFileName(ByVal artifactKind As DRAVOLIOOutputArtifactKind,
                                                   ByVal format As DRAVOLIOOutputFormat) As String
            ' With no catalog the caller gets an empty string, not Nothing, so the result can be
            ' concatenated or length-checked directly.
            Dim catalog As DRAVOLIOOutputCapabilityCatalog = GetCapabilityCatalog()
            Return If(catalog Is Nothing,
                      String.Empty,
                      catalog.GetDefaultFileName(artifactKind, format))
        End Function

        'DOC: EN: Exports a caller-created Output request through the `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations` route.
        'DOC: VI: Export request Output do caller tao qua route `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations`.
        Public Function Export(ByVal request As DRAVOLIOOutputRequest) As DRAVOLIOOutputResult
            Return _gateway.Export(request)
        End Function

        'DOC: EN: Exports the Output capability catalog manifest to JSON or Markdown through the `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations` route.
        'DOC: VI: Export manifest catalog capability Output sang JSON hoac Markdown qua route `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations`.
        Public Function ExportCapabilityCatalogManifest(ByVal format As DRAVOLIOOutputFormat,
                                                        Optional ByVal target As DRAVOLIOOutputTarget = Nothing,
                                                        Optional ByVal options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputResult
            ' A Nothing target falls back to an in-memory target. Options are passed through
            ' unchanged and may remain Nothing. The same defaulting applies to the other manifest
            ' and capture exports below.
            Return Export(DRAVOLIOOutputRequest.CapabilityCatalogManifest(
                format,
                If(target, DRAVOLIOOutputTarget.Memory()),
                options))
        End Function

        'DOC: EN: Exports Output product readiness to JSON or Markdown through the `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations` route.
        'DOC: VI: Export readiness product Output sang JSON hoac Markdown qua route `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations`.
        Public Function ExportReadinessManifest(ByVal format As DRAVOLIOOutputFormat,
                                                Optional ByVal target As DRAVOLIOOutputTarget = Nothing,
                                                Optional ByVal options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputResult
            Return Export(DRAVOLIOOutputRequest.ReadinessManifest(
                format,
                If(target, DRAVOLIOOutputTarget.Memory()),
                options))
        End Function

        'DOC: EN: Exports the Output chart foundation manifest to JSON or Markdown through the `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations` route.
        'DOC: VI: Export manifest nen tang chart Output sang JSON hoac Markdown qua route `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations`.
        Public Function ExportChartFoundationManifest(ByVal format As DRAVOLIOOutputFormat,
                                                      Optional ByVal target As DRAVOLIOOutputTarget = Nothing,
                                                      Optional ByVal options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputResult
            Return Export(DRAVOLIOOutputRequest.ChartFoundationManifest(
                format,
                If(target, DRAVOLIOOutputTarget.Memory()),
                options))
        End Function

        'DOC: EN: Exports the Output report preview manifest to JSON or Markdown through the `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations` route.
        'DOC: VI: Export manifest preview bao cao Output sang JSON hoac Markdown qua route `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations`.
        Public Function ExportReportPreviewManifest(ByVal format As DRAVOLIOOutputFormat,
                                                    Optional ByVal target As DRAVOLIOOutputTarget = Nothing,
                                                    Optional ByVal options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputResult
            Return Export(DRAVOLIOOutputRequest.ReportPreviewManifest(
                format,
                If(target, DRAVOLIOOutputTarget.Memory()),
                options))
        End Function

        'DOC: EN: Exports a full Application visual capture PNG through the `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations` package/product route.
        'DOC: VI: Export PNG visual capture toan bo Application qua route package/product `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations`.
        Public Function ExportVisualCapturePng(Optional ByVal target As DRAVOLIOOutputTarget = Nothing,
                                               Optional ByVal options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputResult
            Return Export(DRAVOLIOOutputRequest.VisualCapturePng(
                If(target, DRAVOLIOOutputTarget.Memory()),
                options))
        End Function

        'DOC: EN: Exports a complete public product evidence bundle into a caller-owned directory through the `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations` route.
        'DOC: VI: Export bo bang chung product public day du vao thu muc do caller so huu qua route `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations`.
        Public Function ExportProductEvidenceBundle(ByVal directoryPath As String,
                                                    Optional ByVal options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputResult
            ' Unlike the other exports there is no memory fallback here. The bundle always goes to
            ' a directory target built from directoryPath exactly as given.
            Return Export(DRAVOLIOOutputRequest.ProductEvidenceBundle(
                DRAVOLIOOutputTarget.Directory(directoryPath),
                options))
        End Function

        'DOC: EN: Exports the product evidence bundle manifest only to JSON or Markdown through the `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations` route.
        'DOC: VI: Chi export manifest bang chung product sang JSON hoac Markdown qua route `DRAVOLIOApplication.Output -> DRAVOLIOSystem.Output product facade -> DRAVOLIOSystem.Output foundations`.
        Public Function ExportProductEvidenceBundleManifest(Optional ByVal target As DRAVOLIOOutputTarget = Nothing,
                                                            Optional ByVal options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputResult
            ' Uses the same ProductEvidenceBundle request factory as ExportProductEvidenceBundle,
            ' with the target defaulting to memory. The runtime materializes the supporting
            ' artifacts only for a directory target, so a directory becomes a file target under the
            ' bundle manifest's default name there and the manifest alone is written.
            If target IsNot Nothing AndAlso target.Kind = DRAVOLIOOutputTargetKind.Directory AndAlso target.IsValid Then
                target = DRAVOLIOOutputTarget.File(IO.Path.Combine(target.DirectoryPath, GetDefaultArtifactFileName(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json)))
            End If
            Return Export(DRAVOLIOOutputRequest.ProductEvidenceBundle(
                If(target, DRAVOLIOOutputTarget.Memory()),
                options))
        End Function

    End Class

End Namespace
