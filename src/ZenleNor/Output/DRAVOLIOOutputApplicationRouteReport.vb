' Holds the outcome of checking an output route: a set of counters plus a list of severity-tagged
' findings. Each finding is built through one of the three severity factories, and its text fields
' are trimmed, with null becoming an empty string. The report copies those findings into a
' read-only list when it is built. It then derives everything else from that list and the
' counters: error and warning totals, the IsClosed verdict, a one-line summary, and capped lists
' of detail strings. The findings list is fixed at construction, so the report never changes after
' it is built.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace ZenleNor.Output

    Friend NotInheritable Class DRAVOLIOOutputApplicationRouteFinding

        ''' <summary>
        ''' Private so that Info, Warning and Error are the only ways to create a finding. Each text
        ''' is trimmed, and null becomes String.Empty, so ToString and callers never meet Nothing.
        ''' </summary>
        Private Sub New(severity As DRAVOLIOOutputApplicationRouteFindingSeverity, code As String, subject As String, message As String)
            _Severity = severity
            _Code = NormalizeText(code)
            _Subject = NormalizeText(subject)
            _Message = NormalizeText(message)
        End Sub

        Friend ReadOnly Property Severity As DRAVOLIOOutputApplicationRouteFindingSeverity
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Subject As String
        Friend ReadOnly Property Message As String

        ''' <summary>
        ''' Info findings count toward neither ErrorCount nor WarningCount, and CreateSummaryDetails
        ''' leaves them out. Only CreateFindingDetails lists them.
        ''' </summary>
        Friend Shared Function Info(code As String, subject As String, message As String) As DRAVOLIOOutputApplicationRouteFinding
            Return New DRAVOLIOOutputApplicationRouteFinding(DRAVOLIOOutputApplicationRouteFindingSeverity.Info, code, subject, message)
        End Function

        Friend Shared Function Warning(code As String, subject As String, message As String) As DRAVOLIOOutputApplicationRouteFinding
            Return New DRAVOLIOOutputApplicationRouteFinding(DRAVOLIOOutputApplicationRouteFindingSeverity.Warning, code, subject, message)
        End Function

        Friend Shared Function [Error](code As String, subject As String, message As String) As DRAVOLIOOutputApplicationRouteFinding
            Return New DRAVOLIOOutputApplicationRouteFinding(DRAVOLIOOutputApplicationRouteFindingSeverity.Error, code, subject, message)
        End Function

        ''' <summary>
        ''' Builds a pipe-separated line from the four fields. For example, Warning("W1", " chart ",
        ''' "slow") gives "Warning | W1 | chart | slow". Both detail builders in the report use this
        ''' format.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Severity.ToString & " | " & Code & " | " & Subject & " | " & Message
        End Function

        ''' <summary>
        ''' Handles both null and surrounding whitespace, so "  x  " becomes "x" and Nothing becomes
        ''' "".
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty).Trim
        End Function

    End Class

    ''' <summary>
    ''' Counters and findings are fixed at construction. Every derived value is recomputed from them
    ''' on each read.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOOutputApplicationRouteReport

        ''' <summary>
        ''' Each counter is clamped so that negative input becomes zero. For example, -3 is stored
        ''' as 0, which means IsClosed treats a negative count the same as an absent one.
        ''' </summary>
        Friend Sub New(chartPlanCount As Integer, chartPrimitiveCount As Integer, reportPageCount As Integer, reportElementCount As Integer, visualCaptureByteCount As Integer, directoryArtifactCount As Integer, productBundleManifestCount As Integer, overwriteProtectionProofCount As Integer, probeCount As Integer, findings As IEnumerable(Of DRAVOLIOOutputApplicationRouteFinding))
            _ChartPlanCount = Math.Max(0, chartPlanCount)
            _ChartPrimitiveCount = Math.Max(0, chartPrimitiveCount)
            _ReportPageCount = Math.Max(0, reportPageCount)
            _ReportElementCount = Math.Max(0, reportElementCount)
            _VisualCaptureByteCount = Math.Max(0, visualCaptureByteCount)
            _DirectoryArtifactCount = Math.Max(0, directoryArtifactCount)
            _ProductBundleManifestCount = Math.Max(0, productBundleManifestCount)
            _OverwriteProtectionProofCount = Math.Max(0, overwriteProtectionProofCount)
            _ProbeCount = Math.Max(0, probeCount)

            Dim normalizedFindings As New List(Of DRAVOLIOOutputApplicationRouteFinding)
            ' A null findings sequence gives an empty list. Null entries are dropped here, so the
            ' stored list holds only real findings.
            If findings IsNot Nothing Then
                For Each finding As DRAVOLIOOutputApplicationRouteFinding In findings
                    If finding IsNot Nothing Then normalizedFindings.Add(finding)
                Next
            End If
            ' The findings are copied into a fresh list before wrapping it. Later changes to the
            ' caller's sequence therefore do not reach the report.
            _findings = New ReadOnlyCollection(Of DRAVOLIOOutputApplicationRouteFinding)(normalizedFindings)
        End Sub

        Friend ReadOnly Property ChartPlanCount As Integer
        Friend ReadOnly Property ChartPrimitiveCount As Integer
        Friend ReadOnly Property ReportPageCount As Integer
        Friend ReadOnly Property ReportElementCount As Integer
        Friend ReadOnly Property VisualCaptureByteCount As Integer
        Friend ReadOnly Property DirectoryArtifactCount As Integer
        Friend ReadOnly Property ProductBundleManifestCount As Integer
        Friend ReadOnly Property OverwriteProtectionProofCount As Integer
        Friend ReadOnly Property ProbeCount As Integer
        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIOOutputApplicationRouteFinding)

        ''' <summary>
        ''' Scans the whole findings list on every read rather than caching a total.
        ''' </summary>
        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOOutputApplicationRouteFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIOOutputApplicationRouteFindingSeverity.Warning)
            End Get
        End Property

        ''' <summary>
        ''' True only when every counter is at least 1, DirectoryArtifactCount is at least 4, and
        ''' there are no error findings. For example, DirectoryArtifactCount = 3 gives False even
        ''' when everything else passes. Warnings never block closure.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return ProbeCount > 0 AndAlso ChartPlanCount > 0 AndAlso ChartPrimitiveCount > 0 AndAlso ReportPageCount > 0 AndAlso ReportElementCount > 0 AndAlso VisualCaptureByteCount > 0 AndAlso DirectoryArtifactCount >= 4 AndAlso ProductBundleManifestCount > 0 AndAlso OverwriteProtectionProofCount > 0 AndAlso ErrorCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Numbers are formatted with the invariant culture, so the text reads the same on every
        ''' machine locale. ProbeCount is not part of this text, although IsClosed depends on it.
        ''' </summary>
        Friend ReadOnly Property Summary As String
            Get
                Return "Output product route closure: " & ChartPlanCount.ToString(CultureInfo.InvariantCulture) &
                       " chart plan(s), " & ChartPrimitiveCount.ToString(CultureInfo.InvariantCulture) &
                       " chart primitive(s), " & ReportPageCount.ToString(CultureInfo.InvariantCulture) &
                       " report page(s), " & ReportElementCount.ToString(CultureInfo.InvariantCulture) &
                       " report element(s), " & VisualCaptureByteCount.ToString(CultureInfo.InvariantCulture) &
                       " visual-capture byte(s), " & DirectoryArtifactCount.ToString(CultureInfo.InvariantCulture) &
                       " directory artifact(s), " & ProductBundleManifestCount.ToString(CultureInfo.InvariantCulture) &
                       " product-bundle manifest(s), " & OverwriteProtectionProofCount.ToString(CultureInfo.InvariantCulture) &
                       " overwrite-protection proof(s), " & ErrorCount.ToString(CultureInfo.InvariantCulture) &
                       " error(s), " & WarningCount.ToString(CultureInfo.InvariantCulture) & " warning(s)."
            End Get
        End Property

        ''' <summary>
        ''' Lists findings of every severity, Info included, in stored order. It stops once the cap
        ''' is reached.
        ''' </summary>
        Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
            Dim details As New List(Of String)
            ' The cap is never below one. A maxItems of 0 or less still returns the first finding
            ' when one exists.
            Dim safeMaxItems As Integer = Math.Max(1, maxItems)
            For Each finding As DRAVOLIOOutputApplicationRouteFinding In _findings
                If finding Is Nothing Then Continue For
                details.Add(finding.ToString)
                If details.Count >= safeMaxItems Then Exit For
            Next
            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' Starts with nine fixed lines: the Summary and eight route descriptions. It then appends
        ''' warning and error findings until the list reaches 18 lines. At most nine findings are
        ''' therefore included, in stored order.
        ''' </summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Dim details As New List(Of String) From {
                Summary,
                "Application route: DRAVOLIOApplication exposes a public DRAVOLIOApplicationOutput facade and retains a Friend DRAVOLIOApplicationOutputGateway runtime route.",
                "Chart route: DRAVOLIOApplication.Output exports chart foundation manifests without exposing DRAVOLIOChartFoundationBuilder.",
                "Report route: DRAVOLIOApplication.Output exports report preview manifests without invoking OS printing or claiming PDF support.",
                "Visual route: DRAVOLIOApplication.Output exports PNG visual capture through the official Render Verification capture catalog without exposing capture hosts or scenario internals.",
                "Catalog route: DRAVOLIOApplication.Output exposes a formal capability catalog with stable ids, default file names, supported targets, and supported/not-available statuses.",
                "Destination route: DRAVOLIOApplication.Output supports memory, direct file targets, and directory targets with stable product file names and overwrite protection.",
                "Bundle route: DRAVOLIOApplication.Output exports a product evidence bundle that materializes capability catalog, readiness, chart, report, visual capture, and a central JSON manifest together.",
                "Boundary route: public Output contracts are explicit; foundation builders and render capture internals remain Friend."
            }
            For Each finding As DRAVOLIOOutputApplicationRouteFinding In _findings
                ' Info findings are skipped, so only warnings and errors appear after the fixed
                ' lines.
                If finding Is Nothing OrElse finding.Severity = DRAVOLIOOutputApplicationRouteFindingSeverity.Info Then Continue For
                ' The limit is checked before adding, so the result never exceeds 18 entries.
                If details.Count >= 18 Then Exit For
                details.Add(finding.ToString)
            Next
            Return New ReadOnlyCollection(Of String)(details)
        End Function

        ''' <summary>
        ''' Linear count over the stored findings. ErrorCount and WarningCount both use it, and
        ''' IsClosed calls ErrorCount through it.
        ''' </summary>
        Private Function CountBySeverity(severity As DRAVOLIOOutputApplicationRouteFindingSeverity) As Integer
            Dim count As Integer = 0
            For Each finding As DRAVOLIOOutputApplicationRouteFinding In _findings
                If finding IsNot Nothing AndAlso finding.Severity = severity Then count += 1
            Next
            Return count
        End Function

    End Class

End Namespace
