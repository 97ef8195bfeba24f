' Records whether the output facade and its chart and report foundations are available, and keeps
' a copy of a route's output capabilities. From these it derives a readiness flag and per-status
' counts. The constructor copies the sequence once and drops null entries. IsProductReady needs
' all three availability flags and six specific artifact and format pairings marked Supported.
' Unlike the catalog's closure check, it ignores the route name and the PDF and print entries.
' Counts and readiness are recomputed from the stored list on each read.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace ZenleNor.Output

    ''' <summary>
    ''' Readiness snapshot of the ZenleNor output product facade.
    ''' It verifies that the minimum output exporting route is declared and ready for later product deliverables.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOutputReadinessSnapshot

        ''' <summary>
        ''' Read-only wrapper over a list filled only in the constructor.
        ''' </summary>
        Private ReadOnly _capabilities As ReadOnlyCollection(Of DRAVOLIOOutputCapability)

        ''' <summary>
        ''' A Nothing capability sequence gives an empty snapshot, in which IsProductReady is always
        ''' False because no required pairing can be found.
        ''' </summary>
        Public Sub New(routeName As String,
                       publicFacadeAvailable As Boolean,
                       chartFoundationAvailable As Boolean,
                       reportFoundationAvailable As Boolean,
                       capabilities As IEnumerable(Of DRAVOLIOOutputCapability))
            Me.RouteName = NormalizeText(routeName)
            Me.PublicFacadeAvailable = publicFacadeAvailable
            Me.ChartFoundationAvailable = chartFoundationAvailable
            Me.ReportFoundationAvailable = reportFoundationAvailable

            Dim items As List(Of DRAVOLIOOutputCapability) = New List(Of DRAVOLIOOutputCapability)()

            If capabilities IsNot Nothing Then
                For Each capability As DRAVOLIOOutputCapability In capabilities
                    If capability IsNot Nothing Then items.Add(capability)
                Next
            End If

            _capabilities = New ReadOnlyCollection(Of DRAVOLIOOutputCapability)(items)
        End Sub

        Public ReadOnly Property RouteName As String
        Public ReadOnly Property PublicFacadeAvailable As Boolean
        Public ReadOnly Property ChartFoundationAvailable As Boolean
        Public ReadOnly Property ReportFoundationAvailable As Boolean

        Public ReadOnly Property Capabilities As IReadOnlyList(Of DRAVOLIOOutputCapability)
            Get
                Return _capabilities
            End Get
        End Property

        Public ReadOnly Property SupportedCapabilityCount As Integer
            Get
                ' The three count properties scan the whole list on each read and differ only in
                ' the status they compare against.
                Dim count As Integer = 0

                For Each capability As DRAVOLIOOutputCapability In _capabilities
                    If capability IsNot Nothing AndAlso capability.Status = DRAVOLIOOutputCapabilityStatus.Supported Then
                        count = count + 1
                    End If
                Next

                Return count
            End Get
        End Property

        Public ReadOnly Property DeclaredCapabilityCount As Integer
            Get
                Dim count As Integer = 0

                For Each capability As DRAVOLIOOutputCapability In _capabilities
                    If capability IsNot Nothing AndAlso capability.Status = DRAVOLIOOutputCapabilityStatus.Declared Then
                        count = count + 1
                    End If
                Next

                Return count
            End Get
        End Property

        Public ReadOnly Property NotAvailableCapabilityCount As Integer
            Get
                Dim count As Integer = 0

                For Each capability As DRAVOLIOOutputCapability In _capabilities
                    If capability IsNot Nothing AndAlso capability.Status = DRAVOLIOOutputCapabilityStatus.NotAvailable Then
                        count = count + 1
                    End If
                Next

                Return count
            End Get
        End Property

        Public ReadOnly Property IsProductReady As Boolean
            Get
                ' The flags are checked first and AndAlso short-circuits, so a False flag skips
                ' the capability scans. Even with all six pairings Supported,
                ' ReportFoundationAvailable set to False makes the result False.
                Return PublicFacadeAvailable AndAlso
                       ChartFoundationAvailable AndAlso
                       ReportFoundationAvailable AndAlso
                       HasSupportedCapability(DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog, DRAVOLIOOutputFormat.Json) AndAlso
                       HasSupportedCapability(DRAVOLIOOutputArtifactKind.PlatformReadinessManifest, DRAVOLIOOutputFormat.Json) AndAlso
                       HasSupportedCapability(DRAVOLIOOutputArtifactKind.ChartFoundationManifest, DRAVOLIOOutputFormat.Json) AndAlso
                       HasSupportedCapability(DRAVOLIOOutputArtifactKind.ReportPreviewManifest, DRAVOLIOOutputFormat.Json) AndAlso
                       HasSupportedCapability(DRAVOLIOOutputArtifactKind.VisualCapture, DRAVOLIOOutputFormat.Png) AndAlso
                       HasSupportedCapability(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json)
            End Get
        End Property

        Public ReadOnly Property Summary As String
            Get
                ' With 6 supported, 1 declared and 2 not available, this reads "Output product
                ' facade: 6 supported capability/capabilities, 1 declared, 2 not available."; no
                ' total is included.
                Return "Output product facade: " & SupportedCapabilityCount.ToString(CultureInfo.InvariantCulture) &
                       " supported capability/capabilities, " & DeclaredCapabilityCount.ToString(CultureInfo.InvariantCulture) &
                       " declared, " & NotAvailableCapabilityCount.ToString(CultureInfo.InvariantCulture) & " not available."
            End Get
        End Property

        ''' <summary>
        ''' Unlike the catalog's first-match lookup, this keeps scanning past non-matching entries.
        ''' A Supported entry later in the list therefore counts even when an earlier entry for the
        ''' same pairing has another status.
        ''' </summary>
        Private Function HasSupportedCapability(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As Boolean
            For Each capability As DRAVOLIOOutputCapability In _capabilities
                If capability IsNot Nothing AndAlso
                   capability.ArtifactKind = artifactKind AndAlso
                   capability.Format = format AndAlso
                   capability.Status = DRAVOLIOOutputCapabilityStatus.Supported Then
                    Return True
                End If
            Next

            Return False
        End Function

        Private Shared Function NormalizeText(value As String) As String
            Return If(value Is Nothing, String.Empty, value.Trim())
        End Function

    End Class

End Namespace
