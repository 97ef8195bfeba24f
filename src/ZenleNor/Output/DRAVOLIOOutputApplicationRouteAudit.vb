Imports System.IO
Imports ZenleNor.Application

Namespace ZenleNor.Output

    ''' <summary>
    ''' Runs the public Output route end to end through DRAVOLIOApplicationOutput: foundation facts,
    ''' the capability catalog (PDF and printer must stay not available), a visual capture, a
    ''' product evidence bundle in a temporary directory and the overwrite protection of that
    ''' directory. The temporary directory is removed afterwards.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOOutputApplicationRouteAudit

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs five probes in a fixed order and records each problem as a finding instead of
        ''' throwing, so one failing probe does not stop the later ones. An exception from a bundle
        ''' export leaves the method only after the Finally block has tried to remove the directory.
        ''' </summary>
        Friend Shared Function VerifyCurrent() As DRAVOLIOOutputApplicationRouteReport
            Dim findings As New List(Of DRAVOLIOOutputApplicationRouteFinding)()
            ' Incremented just before each probe, so it reaches five when all of them run.
            Dim probeCount As Integer = 0
            ' One output instance serves the catalog, the capture and both bundle exports, so the
            ' overwrite probe uses the same route as the first export.
            Dim output As New DRAVOLIOApplicationOutput(New DRAVOLIOApplicationOutputGateway())

            probeCount += 1
            ' The snapshot comes from the gateway's shared method, not from the output instance,
            ' and its four counts go into the report even when it is not ready.
            Dim foundation As DRAVOLIOApplicationOutputSnapshot = DRAVOLIOApplicationOutputGateway.CreateFoundationReadinessSnapshot()
            If Not foundation.IsReady Then
                findings.Add(DRAVOLIOOutputApplicationRouteFinding.Error("Output.FoundationNotReady", "DRAVOLIOApplicationOutputGateway", foundation.Summary))
            End If

            probeCount += 1
            Dim catalog As DRAVOLIOOutputCapabilityCatalog = output.GetCapabilityCatalog()
            ' A missing catalog and an open one give the same finding. The PDF and printer claims
            ' are checked only once the catalog is closed.
            If catalog Is Nothing OrElse Not catalog.IsProductCatalogClosed Then
                findings.Add(DRAVOLIOOutputApplicationRouteFinding.Error("Output.CatalogOpen", "DRAVOLIOOutputCapabilityCatalog", "The Output capability catalog is missing or not closed."))
            ElseIf catalog.CanExport(DRAVOLIOOutputArtifactKind.PdfDocument, DRAVOLIOOutputFormat.Pdf) OrElse
                   catalog.CanExport(DRAVOLIOOutputArtifactKind.PrintJob, DRAVOLIOOutputFormat.Printer) Then
                findings.Add(DRAVOLIOOutputApplicationRouteFinding.Error("Output.UnsupportedClaimed", "DRAVOLIOOutputCapabilityCatalog", "PDF or printer output is claimed without a connected route."))
            End If

            probeCount += 1
            Dim capture As DRAVOLIOOutputResult = output.ExportVisualCapturePng()
            ' A missing or failed result counts as zero bytes, so a successful but empty capture
            ' raises the same finding as a failed one.
            Dim visualCaptureByteCount As Integer = If(capture IsNot Nothing AndAlso capture.Succeeded, capture.ContentByteCount, 0)
            If visualCaptureByteCount = 0 Then
                findings.Add(DRAVOLIOOutputApplicationRouteFinding.Error("Output.VisualCaptureEmpty", "DRAVOLIOApplicationOutput.ExportVisualCapturePng", If(capture Is Nothing, "No result.", capture.Summary)))
            End If

            Dim directoryArtifactCount As Integer = 0
            Dim productBundleManifestCount As Integer = 0
            Dim overwriteProtectionProofCount As Integer = 0
            ' The GUID in format N adds 32 hex digits, giving each run its own directory under the
            ' temp path.
            Dim bundleRoot As String = Path.Combine(Path.GetTempPath(), "dravolio-output-route-audit-" & Guid.NewGuid().ToString("N"))
            Try
                probeCount += 1
                Dim bundle As DRAVOLIOOutputResult = output.ExportProductEvidenceBundle(bundleRoot)
                ' Success also needs the reported artifact to exist on disk. Directory.GetFiles is
                ' not recursive, so only files directly in the bundle root are counted.
                If bundle IsNot Nothing AndAlso bundle.Succeeded AndAlso File.Exists(bundle.ArtifactPath) Then
                    productBundleManifestCount = 1
                    directoryArtifactCount = Directory.GetFiles(bundleRoot).Length
                Else
                    findings.Add(DRAVOLIOOutputApplicationRouteFinding.Error("Output.BundleFailed", "DRAVOLIOApplicationOutput.ExportProductEvidenceBundle", If(bundle Is Nothing, "No result.", bundle.Summary)))
                End If

                probeCount += 1
                Dim again As DRAVOLIOOutputResult = output.ExportProductEvidenceBundle(bundleRoot, New DRAVOLIOOutputOptions(overwriteExisting:=False))
                ' The refusal is credited only after a first export produced a manifest. If the
                ' first export failed, a refused second one is still reported as
                ' OverwriteUnprotected.
                If again IsNot Nothing AndAlso Not again.Succeeded AndAlso productBundleManifestCount > 0 Then
                    overwriteProtectionProofCount = 1
                Else
                    findings.Add(DRAVOLIOOutputApplicationRouteFinding.Error("Output.OverwriteUnprotected", "DRAVOLIOOutputOptions.OverwriteExisting", "A second bundle export with overwriteExisting disabled was not refused."))
                End If
            Finally
                Try
                    ' Only IOException becomes a warning finding. Any other exception from the
                    ' delete, such as UnauthorizedAccessException, propagates out of the method.
                    If Directory.Exists(bundleRoot) Then Directory.Delete(bundleRoot, True)
                Catch ex As IOException
                    findings.Add(DRAVOLIOOutputApplicationRouteFinding.Warning("Output.AuditCleanup", bundleRoot, ex.Message))
                End Try
            End Try

            Return New DRAVOLIOOutputApplicationRouteReport(
                foundation.ChartPlanCount,
                foundation.ChartPrimitiveCount,
                foundation.ReportPageCount,
                foundation.ReportElementCount,
                visualCaptureByteCount,
                directoryArtifactCount,
                productBundleManifestCount,
                overwriteProtectionProofCount,
                probeCount,
                findings)
        End Function

    End Class

End Namespace
