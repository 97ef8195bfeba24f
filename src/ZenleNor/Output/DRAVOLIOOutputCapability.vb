' Describes one output artifact and format pairing, with its support status and the target kinds
' (memory, file, directory) it may be written to. Instances are immutable: both constructors trim
' text inputs and turn Nothing into an empty string. The short constructor passes an empty default
' file name to the full one and enables all three targets. When no usable identifier is given, one
' is built from the artifact kind and format names joined by a colon. SupportsTarget and
' TargetSummary read only the three target flags, and IsSupported reads only the status.
Namespace ZenleNor.Output

    ''' <summary>
    ''' Minimum stable output capability declaration for ZenleNor.
    ''' This object declares whether an output artifact can be supported by the current product route.
    ''' It is not an exporter and it does not own rendering behavior.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOOutputCapability

        ''' <summary>
        ''' The identifier is generated from kind and format, so a VisualCapture/Png pairing gets
        ''' "VisualCapture:Png", and every target kind is accepted.
        ''' </summary>
        Public Sub New(name As String, artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, status As DRAVOLIOOutputCapabilityStatus, description As String)
            Me.New(CreateCapabilityId(artifactKind, format), name, artifactKind, format, status, description, String.Empty, True, True, True)
        End Sub

        Public Sub New(capabilityId As String,
                       name As String,
                       artifactKind As DRAVOLIOOutputArtifactKind,
                       format As DRAVOLIOOutputFormat,
                       status As DRAVOLIOOutputCapabilityStatus,
                       description As String,
                       defaultFileName As String,
                       supportsMemoryTarget As Boolean,
                       supportsFileTarget As Boolean,
                       supportsDirectoryTarget As Boolean)
            Dim normalizedCapabilityId As String

            ' A Nothing, empty or whitespace-only id trims to length zero and falls back to the
            ' generated kind:format id, so CapabilityId is never empty.
            normalizedCapabilityId = NormalizeText(capabilityId)
            If normalizedCapabilityId.Length = 0 Then
                normalizedCapabilityId = CreateCapabilityId(artifactKind, format)
            End If

            Me.CapabilityId = normalizedCapabilityId
            ' Name, Description and DefaultFileName are stored trimmed and never Nothing, so
            ' callers can test Length without a null check.
            Me.Name = NormalizeText(name)
            Me.ArtifactKind = artifactKind
            Me.Format = format
            Me.Status = status
            Me.Description = NormalizeText(description)
            Me.DefaultFileName = NormalizeText(defaultFileName)
            Me.SupportsMemoryTarget = supportsMemoryTarget
            Me.SupportsFileTarget = supportsFileTarget
            Me.SupportsDirectoryTarget = supportsDirectoryTarget
        End Sub

        Public ReadOnly Property CapabilityId As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property ArtifactKind As DRAVOLIOOutputArtifactKind
        Public ReadOnly Property Format As DRAVOLIOOutputFormat
        Public ReadOnly Property Status As DRAVOLIOOutputCapabilityStatus
        Public ReadOnly Property Description As String
        Public ReadOnly Property DefaultFileName As String
        Public ReadOnly Property SupportsMemoryTarget As Boolean
        Public ReadOnly Property SupportsFileTarget As Boolean
        Public ReadOnly Property SupportsDirectoryTarget As Boolean

        Public ReadOnly Property IsSupported As Boolean
            Get
                ' Only the Supported status gives True; Declared, NotAvailable or any other status
                ' gives False.
                Return Status = DRAVOLIOOutputCapabilityStatus.Supported
            End Get
        End Property

        ''' <summary>
        ''' Maps a target kind to its flag; any value outside the three named kinds, such as an
        ''' undefined value cast to the enum, returns False.
        ''' </summary>
        Public Function SupportsTarget(targetKind As DRAVOLIOOutputTargetKind) As Boolean
            Select Case targetKind
                Case DRAVOLIOOutputTargetKind.Memory
                    Return SupportsMemoryTarget
                Case DRAVOLIOOutputTargetKind.File
                    Return SupportsFileTarget
                Case DRAVOLIOOutputTargetKind.Directory
                    Return SupportsDirectoryTarget
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Targets are listed in the fixed order Memory, File, Directory, so memory plus directory
        ''' gives "Memory, Directory"; with all three flags off the text is "No targets".
        ''' </summary>
        Public ReadOnly Property TargetSummary As String
            Get
                Dim targets As List(Of String) = New List(Of String)()

                If SupportsMemoryTarget Then targets.Add(DRAVOLIOOutputTargetKind.Memory.ToString())
                If SupportsFileTarget Then targets.Add(DRAVOLIOOutputTargetKind.File.ToString())
                If SupportsDirectoryTarget Then targets.Add(DRAVOLIOOutputTargetKind.Directory.ToString())

                If targets.Count = 0 Then
                    Return "No targets"
                End If

                Return String.Join(", ", targets.ToArray())
            End Get
        End Property

        ''' <summary>
        ''' Built from enum names, so two capabilities with the same kind and format and no explicit
        ''' id end up with the same id.
        ''' </summary>
        Private Shared Function CreateCapabilityId(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat) As String
            Return artifactKind.ToString() & ":" & format.ToString()
        End Function

        Private Shared Function NormalizeText(value As String) As String
            Return If(value Is Nothing, String.Empty, value.Trim())
        End Function

    End Class

End Namespace
