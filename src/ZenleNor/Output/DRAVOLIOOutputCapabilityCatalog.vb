' Holds a fixed list of output capabilities for a named route and answers queries over it: lookup
' by artifact kind and format, filtering by status or artifact, counts per status, and a product
' closure check. The constructor copies the input once and drops null entries, so later changes to
' the caller's sequence do not reach the catalog. CanExport, GetDefaultFileName and the closure
' check all go through FindCapability, which returns the first entry matching kind and format.
' When the same pairing appears twice, these methods see only the earlier one. Counts and filtered
' lists are recomputed on each call.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace ZenleNor.Output

    ''' <summary>
    ''' Output capability catalog for ZenleNor.
    ''' It declares which output artifacts are available, declared, or not available in the current route.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOutputCapabilityCatalog

        ''' <summary>
        ''' Wraps a private list filled only in the constructor, so callers of Capabilities can read
        ''' entries but cannot add or remove them.
        ''' </summary>
        Private ReadOnly _capabilities As ReadOnlyCollection(Of DRAVOLIOOutputCapability)

        ''' <summary>
        ''' A Nothing sequence produces an empty catalog whose counts are all zero, rather than
        ''' raising an error.
        ''' </summary>
        Public Sub New(routeName As String, capabilities As IEnumerable(Of DRAVOLIOOutputCapability))
            ' A Nothing or blank route name becomes an empty string, which on its own makes
            ' IsProductCatalogClosed return False.
            Me.RouteName = NormalizeText(routeName)

            Dim items As List(Of DRAVOLIOOutputCapability) = New List(Of DRAVOLIOOutputCapability)()

            If capabilities IsNot Nothing Then
                For Each capability As DRAVOLIOOutputCapability In capabilities
                    If capability IsNot Nothing Then items.Add(capability)
                Next
            End If

            _capabilities = New ReadOnlyCollection(Of DRAVOLIOOutputCapability)(items)
        End Sub

        Public ReadOnly Property RouteName As String

        Public ReadOnly Property Capabilities As IReadOnlyList(Of DRAVOLIOOutputCapability)
            Get
                Return _capabilities
            End Get
        End Property

        Public ReadOnly Property CapabilityCount As Integer
            Get
                Return _capabilities.Count
            End Get
        End Property

        Public ReadOnly Property SupportedCapabilityCount As Integer
            Get
                ' Each of the three status counts walks the whole list on every read through
                ' CountByStatus.
                Return CountByStatus(DRAVOLIOOutputCapabilityStatus.Supported)
            End Get
        End Property

        Public ReadOnly Property DeclaredCapabilityCount As Integer
            Get
                Return CountByStatus(DRAVOLIOOutputCapabilityStatus.Declared)
            End Get
        End Property

        Public ReadOnly Property NotAvailableCapabilityCount As Integer
            Get
                Return CountByStatus(DRAVOLIOOutputCapabilityStatus.NotAvailable)
            End Get
        End Property

        Public ReadOnly Property IsProductCatalogClosed As Boolean
            Get
                ' Closed only when the route has a name and eight exact pairings are found with
                ' the expected status. The six JSON and PNG pairings must be Supported, while the
                ' PDF document and printer print job must be present and marked NotAvailable. A
                ' missing PDF entry fails the check just as a Supported one would, because
                ' HasCapability requires the entry to exist.
                Return RouteName.Length > 0 AndAlso
                       HasCapability(DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog, DRAVOLIOOutputFormat.Json, DRAVOLIOOutputCapabilityStatus.Supported) AndAlso
                       HasCapability(DRAVOLIOOutputArtifactKind.PlatformReadinessManifest, DRAVOLIOOutputFormat.Json, DRAVOLIOOutputCapabilityStatus.Supported) AndAlso
                       HasCapability(DRAVOLIOOutputArtifactKind.ChartFoundationManifest, DRAVOLIOOutputFormat.Json, DRAVOLIOOutputCapabilityStatus.Supported) AndAlso
                       HasCapability(DRAVOLIOOutputArtifactKind.ReportPreviewManifest, DRAVOLIOOutputFormat.Json, DRAVOLIOOutputCapabilityStatus.Supported) AndAlso
                       HasCapability(DRAVOLIOOutputArtifactKind.VisualCapture, DRAVOLIOOutputFormat.Png, DRAVOLIOOutputCapabilityStatus.Supported) AndAlso
                       HasCapability(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json, DRAVOLIOOutputCapabilityStatus.Supported) AndAlso
                       HasCapability(DRAVOLIOOutputArtifactKind.PdfDocument, DRAVOLIOOutputFormat.Pdf, DRAVOLIOOutputCapabilityStatus.NotAvailable) AndAlso
                       HasCapability(DRAVOLIOOutputArtifactKind.PrintJob, DRAVOLIOOutputFormat.Printer, DRAVOLIOOutputCapabilityStatus.NotAvailable)
            End Get
        End Property

        Public ReadOnly Property Summary As String
            Get
                ' With 8 entries, 6 supported and 2 not available, this reads "Output capability
                ' catalog: 8 total, 6 supported, 0 declared, 2 not available."; invariant culture
                ' keeps the numbers free of locale formatting.
                Return "Output capability catalog: " & CapabilityCount.ToString(CultureInfo.InvariantCulture) &
                       " total, " & SupportedCapabilityCount.ToString(CultureInfo.InvariantCulture) &
                       " supported, " & DeclaredCapabilityCount.ToString(CultureInfo.InvariantCulture) &
                       " declared, " & NotAvailableCapabilityCount.ToString(CultureInfo.InvariantCulture) & " not available."
            End Get
        End Property

        ''' <summary>
        ''' A Declared entry is not exportable, and a pairing absent from the catalog also gives
        ''' False.
        ''' </summary>
        Public Function CanExport(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As Boolean
            Dim capability As DRAVOLIOOutputCapability = FindCapability(artifactKind, format)
            Return capability IsNot Nothing AndAlso capability.Status = DRAVOLIOOutputCapabilityStatus.Supported
        End Function

        ''' <summary>
        ''' Linear scan in catalog order that returns on the first match, or Nothing when the
        ''' pairing is absent.
        ''' </summary>
        Public Function FindCapability(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As DRAVOLIOOutputCapability
            For Each capability As DRAVOLIOOutputCapability In _capabilities
                If capability IsNot Nothing AndAlso capability.ArtifactKind = artifactKind AndAlso capability.Format = format Then
                    Return capability
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns an empty string both when the pairing is absent and when it was declared without
        ''' a default name, so the two cases look the same to the caller.
        ''' </summary>
        Public Function GetDefaultFileName(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As String
            Dim capability As DRAVOLIOOutputCapability = FindCapability(artifactKind, format)
            Return If(capability Is Nothing, String.Empty, capability.DefaultFileName)
        End Function

        ''' <summary>
        ''' Builds a new read-only list on each call, keeping catalog order, and returns an empty
        ''' list when nothing matches.
        ''' </summary>
        Public Function GetCapabilitiesByStatus(status As DRAVOLIOOutputCapabilityStatus) As IReadOnlyList(Of DRAVOLIOOutputCapability)
            Dim items As List(Of DRAVOLIOOutputCapability) = New List(Of DRAVOLIOOutputCapability)()

            For Each capability As DRAVOLIOOutputCapability In _capabilities
                If capability IsNot Nothing AndAlso capability.Status = status Then items.Add(capability)
            Next

            Return New ReadOnlyCollection(Of DRAVOLIOOutputCapability)(items)
        End Function

        ''' <summary>
        ''' Collects every format entry for one artifact kind, in catalog order.
        ''' </summary>
        Public Function GetCapabilitiesForArtifact(artifactKind As DRAVOLIOOutputArtifactKind) As IReadOnlyList(Of DRAVOLIOOutputCapability)
            Dim items As List(Of DRAVOLIOOutputCapability) = New List(Of DRAVOLIOOutputCapability)()

            For Each capability As DRAVOLIOOutputCapability In _capabilities
                If capability IsNot Nothing AndAlso capability.ArtifactKind = artifactKind Then items.Add(capability)
            Next

            Return New ReadOnlyCollection(Of DRAVOLIOOutputCapability)(items)
        End Function

        Private Function CountByStatus(status As DRAVOLIOOutputCapabilityStatus) As Integer
            Dim count As Integer = 0

            For Each capability As DRAVOLIOOutputCapability In _capabilities
                If capability IsNot Nothing AndAlso capability.Status = status Then
                    count = count + 1
                End If
            Next

            Return count
        End Function

        ''' <summary>
        ''' The status must match exactly, and it is checked only on the first entry FindCapability
        ''' returns for the pairing.
        ''' </summary>
        Private Function HasCapability(artifactKind As DRAVOLIOOutputArtifactKind,
                                       format As DRAVOLIOOutputFormat,
                                       status As DRAVOLIOOutputCapabilityStatus) As Boolean
            Dim capability As DRAVOLIOOutputCapability = FindCapability(artifactKind, format)
            Return capability IsNot Nothing AndAlso capability.Status = status
        End Function

        Private Shared Function NormalizeText(value As String) As String
            Return If(value Is Nothing, String.Empty, value.Trim())
        End Function

    End Class

End Namespace
