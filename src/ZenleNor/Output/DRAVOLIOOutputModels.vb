' Defines immutable request models for output work: a target saying memory, file or directory, an
' options bag for overwrite, diagnostics, visual scenario, theme and image quality, and a request
' pairing an artifact kind and format with them. Factory methods fill in defaults, so a request
' always has a non-null target and options. The output is memory when no target is given, and
' default options apply when none are given. The System.Math import lets the options constructor
' call Max and Min unqualified.
Imports System.Math

Namespace ZenleNor.Output
''' <summary>
''' Describes where an output artifact should be captured or written.
''' </summary>
Public NotInheritable Class DRAVOLIOOutputTarget
    ''' <summary>
    ''' The constructor is private, so targets come only from the Memory, File and Directory
    ''' factories. The path is trimmed, and null becomes an empty string.
    ''' </summary>
    Private Sub New(kind As DRAVOLIOOutputTargetKind, filePath As String)
        Me.Kind = kind
        Me.FilePath = NormalizeText(filePath)
    End Sub

    Public ReadOnly Property Kind As DRAVOLIOOutputTargetKind
    Public ReadOnly Property FilePath As String

    ''' <summary>
    ''' A directory target keeps its path in FilePath. This property exposes that path only for the
    ''' Directory kind and returns an empty string for File and Memory.
    ''' </summary>
    Public ReadOnly Property DirectoryPath As String
        Get
            Return If(Kind = DRAVOLIOOutputTargetKind.Directory, FilePath, String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Memory needs no path. File and Directory need a non-blank path, checked after trimming, so "
    ''' " is invalid. Any other kind value is invalid.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            If Kind = DRAVOLIOOutputTargetKind.Memory Then Return True
            If Kind = DRAVOLIOOutputTargetKind.File Then Return FilePath.Length > 0
            Return Kind = DRAVOLIOOutputTargetKind.Directory AndAlso FilePath.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' Creates an in-memory output target.
    ''' </summary>
    Public Shared Function Memory() As DRAVOLIOOutputTarget
        Return New DRAVOLIOOutputTarget(DRAVOLIOOutputTargetKind.Memory, String.Empty)
    End Function

    ''' <summary>
    ''' Creates a specific file output target.
    ''' </summary>
    Public Shared Function File(filePath As String) As DRAVOLIOOutputTarget
        Return New DRAVOLIOOutputTarget(DRAVOLIOOutputTargetKind.File, filePath)
    End Function

    ''' <summary>
    ''' Creates a directory output target.
    ''' </summary>
    Public Shared Function Directory(directoryPath As String) As DRAVOLIOOutputTarget
        Return New DRAVOLIOOutputTarget(DRAVOLIOOutputTargetKind.Directory, directoryPath)
    End Function

    Private Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function
End Class

''' <summary>
''' Supplies optional writing and capture settings.
''' </summary>
Public NotInheritable Class DRAVOLIOOutputOptions
    ''' <summary>
    ''' Text ids are trimmed, and null becomes an empty string. Image quality is clamped to the
    ''' range 0 to 100, so 150 becomes 100 and -5 becomes 0.
    ''' </summary>
    Public Sub New(Optional overwriteExisting As Boolean = True, Optional includeDiagnosticDetails As Boolean = True, Optional visualScenarioId As String = Nothing, Optional themeId As String = Nothing, Optional imageQuality As Integer = 100)
        Me.OverwriteExisting = overwriteExisting
        Me.IncludeDiagnosticDetails = includeDiagnosticDetails
        Me.VisualScenarioId = NormalizeText(visualScenarioId)
        Me.ThemeId = NormalizeText(themeId)
        Me.ImageQuality = Max(0, Min(100, imageQuality))
    End Sub

    Public ReadOnly Property OverwriteExisting As Boolean
    Public ReadOnly Property IncludeDiagnosticDetails As Boolean
    Public ReadOnly Property VisualScenarioId As String
    Public ReadOnly Property ThemeId As String
    Public ReadOnly Property ImageQuality As Integer

    ''' <summary>
    ''' Creates the default output option set.
    ''' </summary>
    Public Shared Function DefaultOptions() As DRAVOLIOOutputOptions
        ' Same values as calling the constructor with no arguments: overwrite on, diagnostics on,
        ' empty ids and quality 100.
        Return New DRAVOLIOOutputOptions(True, True, Nothing, Nothing, 100)
    End Function

    ''' <summary>
    ''' Creates options suitable for visual capture.
    ''' </summary>
    Public Shared Function ForVisualCapture(Optional scenarioId As String = Nothing, Optional themeId As String = Nothing, Optional imageQuality As Integer = 100, Optional overwriteExisting As Boolean = True, Optional includeDiagnosticDetails As Boolean = True) As DRAVOLIOOutputOptions
        Return New DRAVOLIOOutputOptions(overwriteExisting, includeDiagnosticDetails, scenarioId, themeId, imageQuality)
    End Function

    Private Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function
End Class

''' <summary>
''' Request model describing one unified output operation.
''' </summary>
Public NotInheritable Class DRAVOLIOOutputRequest
    ''' <summary>
    ''' A null target becomes a memory target and null options become the defaults, so callers can
    ''' always read Target and Options without null checks.
    ''' </summary>
    Public Sub New(artifactKind As DRAVOLIOOutputArtifactKind, format As DRAVOLIOOutputFormat, target As DRAVOLIOOutputTarget, Optional options As DRAVOLIOOutputOptions = Nothing)
        Me.ArtifactKind = artifactKind
        Me.Format = format
        Me.Target = If(target, DRAVOLIOOutputTarget.Memory())
        Me.Options = If(options, DRAVOLIOOutputOptions.DefaultOptions())
    End Sub

    Public ReadOnly Property ArtifactKind As DRAVOLIOOutputArtifactKind
    Public ReadOnly Property Format As DRAVOLIOOutputFormat
    Public ReadOnly Property Target As DRAVOLIOOutputTarget
    Public ReadOnly Property Options As DRAVOLIOOutputOptions

    ''' <summary>
    ''' Because the constructor never leaves Target null, validity depends only on the target's own
    ''' IsValid rules.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            Return Target IsNot Nothing AndAlso Target.IsValid
        End Get
    End Property

    ''' <summary>
    ''' Creates a readiness manifest output request.
    ''' </summary>
    Public Shared Function ReadinessManifest(format As DRAVOLIOOutputFormat, Optional target As DRAVOLIOOutputTarget = Nothing, Optional options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputRequest
        ' The factories fix the artifact kind. VisualCapturePng also fixes Png and
        ' ProductEvidenceBundle fixes Json, while the manifest factories let the caller pick the
        ' format.
        Return New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.PlatformReadinessManifest, format, If(target, DRAVOLIOOutputTarget.Memory()), options)
    End Function

    ''' <summary>
    ''' Creates a capability catalog manifest output request.
    ''' </summary>
    Public Shared Function CapabilityCatalogManifest(format As DRAVOLIOOutputFormat, Optional target As DRAVOLIOOutputTarget = Nothing, Optional options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputRequest
        Return New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.OutputCapabilityCatalog, format, If(target, DRAVOLIOOutputTarget.Memory()), options)
    End Function

    ''' <summary>
    ''' Creates a chart foundation manifest output request.
    ''' </summary>
    Public Shared Function ChartFoundationManifest(format As DRAVOLIOOutputFormat, Optional target As DRAVOLIOOutputTarget = Nothing, Optional options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputRequest
        Return New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.ChartFoundationManifest, format, If(target, DRAVOLIOOutputTarget.Memory()), options)
    End Function

    ''' <summary>
    ''' Creates a report preview manifest output request.
    ''' </summary>
    Public Shared Function ReportPreviewManifest(format As DRAVOLIOOutputFormat, Optional target As DRAVOLIOOutputTarget = Nothing, Optional options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputRequest
        Return New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.ReportPreviewManifest, format, If(target, DRAVOLIOOutputTarget.Memory()), options)
    End Function

    ''' <summary>
    ''' Creates a PNG visual capture output request.
    ''' </summary>
    Public Shared Function VisualCapturePng(Optional target As DRAVOLIOOutputTarget = Nothing, Optional options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputRequest
        Return New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.VisualCapture, DRAVOLIOOutputFormat.Png, If(target, DRAVOLIOOutputTarget.Memory()), options)
    End Function

    ''' <summary>
    ''' Creates a product evidence bundle output request.
    ''' </summary>
    Public Shared Function ProductEvidenceBundle(Optional target As DRAVOLIOOutputTarget = Nothing, Optional options As DRAVOLIOOutputOptions = Nothing) As DRAVOLIOOutputRequest
        Return New DRAVOLIOOutputRequest(DRAVOLIOOutputArtifactKind.ProductEvidenceBundle, DRAVOLIOOutputFormat.Json, If(target, DRAVOLIOOutputTarget.Memory()), options)
    End Function
End Class
End Namespace
