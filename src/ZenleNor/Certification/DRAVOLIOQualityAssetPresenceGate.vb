' Decides whether a project tree holds a required set of files and reports each path as present or
' missing. Evaluate resolves the root to a full path. It builds a sorted list of required relative
' paths from a built-in set merged with the Compile, None and EmbeddedResource items read from
' ZenleNor.vbproj, then tests each path with File.Exists. Results are gathered as immutable
' entries inside a report, whose counts and status are recomputed from those entries on every
' read. The gate keeps no state between calls, so Evaluate can be called repeatedly on different
' roots.
Imports System.Collections.ObjectModel
Imports System.IO

Namespace ZenleNor.Certification
    ''' <summary>
    ''' Checks that a fixed list of release files, plus the files `ZenleNor.vbproj` declares, exist
    ''' under a project root. Paths are kept relative, use '/' and are unique regardless of case.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityAssetPresenceGate
        ''' <summary>
        ''' Each code is copied into an entry's Code, so callers can tell a missing root, a missing
        ''' asset and a found asset apart without parsing paths.
        ''' </summary>
        Friend Const MissingProjectRootCode As String = "DRAVOLIOQualityAssetPresence.MissingProjectRoot"
        Friend Const MissingProjectFileCode As String = "DRAVOLIOQualityAssetPresence.MissingProjectFile"
        Friend Const MissingAssetCode As String = "DRAVOLIOQualityAssetPresence.MissingAsset"
        Friend Const AssetPresentCode As String = "DRAVOLIOQualityAssetPresence.AssetPresent"

        ''' <summary>
        ''' Only shared members are exposed, and the private constructor keeps callers from creating
        ''' instances.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        Friend Shared Function Evaluate(projectRoot As String) As DRAVOLIOQualityAssetPresenceReport
            ' GetFullPath resolves a relative root against the process's current directory, so
            ' "src" and "./src" both become absolute; blank input becomes an empty string instead
            ' of throwing.
            Dim normalizedProjectRoot As String = NormalizeRoot(projectRoot)
            Dim entries As New List(Of DRAVOLIOQualityAssetPresenceEntry)()

            ' An unusable root yields a report with a single missing entry at ".", so the caller
            ' gets Status MissingAssets and a RequiredAssetCount of 1. An empty report would
            ' instead read as Verified.
            If String.IsNullOrWhiteSpace(normalizedProjectRoot) OrElse Not Directory.Exists(normalizedProjectRoot) Then
                entries.Add(DRAVOLIOQualityAssetPresenceEntry.Missing(".", "ProjectRoot", MissingProjectRootCode))
                Return New DRAVOLIOQualityAssetPresenceReport(entries)
            End If

            ' Paths arrive deduplicated and sorted, so entries are listed in case-insensitive
            ' alphabetical order.
            Dim requiredPaths As IReadOnlyList(Of String) = CreateRequiredAssetPaths(normalizedProjectRoot)
            For Each relativePath As String In requiredPaths
                ' Stored paths use '/', so they are converted to the platform separator before
                ' joining, while the entry keeps the '/' form and reads the same on Windows and
                ' Unix.
                Dim absolutePath As String = Path.Combine(normalizedProjectRoot, relativePath.Replace("/"c, Path.DirectorySeparatorChar))
                If File.Exists(absolutePath) Then
                    entries.Add(DRAVOLIOQualityAssetPresenceEntry.Present(relativePath, "RequiredAsset", AssetPresentCode))
                Else
                    entries.Add(DRAVOLIOQualityAssetPresenceEntry.Missing(relativePath, "RequiredAsset", MissingAssetCode))
                End If
            Next

            Return New DRAVOLIOQualityAssetPresenceReport(entries)
        End Function

        ''' <summary>
        ''' Built-in paths are added first, then the project file's items. Because AddUnique keeps
        ''' the first spelling it sees, a project item differing only in case from a built-in path
        ''' keeps the built-in spelling. Sorting last makes the order independent of item order in
        ''' the project file.
        ''' </summary>
        Friend Shared Function CreateRequiredAssetPaths(projectRoot As String) As IReadOnlyList(Of String)
            Dim paths As New List(Of String)()
            AddCanonicalAssets(paths)
            AddProjectDeclaredAssets(paths, projectRoot)
            paths.Sort(StringComparer.OrdinalIgnoreCase)
            Return New ReadOnlyCollection(Of String)(paths)
        End Function

        ''' <summary>
        ''' Fixed paths, relative to the root and written with '/', that are checked on every
        ''' evaluation whatever the project file declares.
        ''' </summary>
        Private Shared Sub AddCanonicalAssets(paths As List(Of String))
            AddUnique(paths, ".github/workflows/zenlenor-ci.yml")
            AddUnique(paths, "ZenleNor.vbproj")
            AddUnique(paths, "ZenleNor.nuspec")
            AddUnique(paths, "ZenleNor.sln")
            AddUnique(paths, "README.md")
            AddUnique(paths, "LICENSE.md")
            AddUnique(paths, "THIRD_PARTY_NOTICES.md")
            AddUnique(paths, "NuGet.Config")
            AddUnique(paths, "packages.config")
            AddUnique(paths, "package.version")
            AddUnique(paths, "app.config")
            AddUnique(paths, "buildTransitive/ZenleNor.targets")
            AddUnique(paths, "docs/QUALITY.md")
            AddUnique(paths, "docs/output/OUTPUT_PRODUCT_API.md")
            AddUnique(paths, "tools/quality/Run-ZenleNorQuality.ps1")
            AddUnique(paths, "eng/ci/Invoke-ZenleNorCommercialGate.ps1")
            AddUnique(paths, "eng/ci/Invoke-ZenleNorReleaseLockdown.ps1")
            AddUnique(paths, "eng/ci/Pack-ZenleNor.ps1")
            AddUnique(paths, "eng/ci/Test-ZenleNorPackedConsumer.ps1")
            AddUnique(paths, "eng/ci/Write-ZenleNorCiProof.ps1")
            AddUnique(paths, "eng/tests/ZenleNor.QualityManifest.json")
            AddUnique(paths, "eng/tests/Run-ZenleNorSdkHarness.ps1")
            AddUnique(paths, "eng/tests/Run-ZenleNorSampleProof.ps1")
            AddUnique(paths, "eng/tests/Run-ZenleNorTestSuite.ps1")
            AddUnique(paths, "samples/MinimalConsumerApp/MainForm.vb")
            AddUnique(paths, "samples/MinimalConsumerApp/MinimalConsumerApp.vbproj")
            AddUnique(paths, "samples/MinimalConsumerApp/README.md")
        End Sub

        Private Shared Sub AddProjectDeclaredAssets(paths As List(Of String), projectRoot As String)
            ' Guards direct callers of CreateRequiredAssetPaths, which can pass a blank root;
            ' Evaluate rejects a blank root before reaching here.
            If String.IsNullOrWhiteSpace(projectRoot) Then
                Return
            End If

            Dim projectPath As String = Path.Combine(projectRoot, "ZenleNor.vbproj")
            ' Without a project file there are no declared items to read, but the project file's
            ' own path stays required, so it shows as missing in the report.
            If Not File.Exists(projectPath) Then
                AddUnique(paths, "ZenleNor.vbproj")
                Return
            End If

            ' Load throws on a malformed project file, and neither this method nor Evaluate
            ' catches it, so the error reaches the caller instead of becoming a missing entry.
            Dim document As XDocument = XDocument.Load(projectPath)
            ' Matching on LocalName ignores the XML namespace, so items are found both in files
            ' without a namespace and in files that declare the MSBuild namespace; element names
            ' are compared case-insensitively.
            Dim assetElements As IEnumerable(Of XElement) = document.Descendants().Where(Function(element) IsProjectAssetElement(element.Name.LocalName))
            For Each assetElement As XElement In assetElements
                Dim includeAttribute As XAttribute = assetElement.Attribute("Include")
                ' Items that carry only Remove or Update and no Include attribute are skipped.
                If includeAttribute Is Nothing Then Continue For
                Dim relativePath As String = NormalizeRelativePath(includeAttribute.Value)
                If relativePath.Length = 0 Then Continue For
                ' Property references such as $(OutDir) and wildcard globs cannot be checked with
                ' one File.Exists call, so such items are left out rather than reported as
                ' missing.
                If relativePath.Contains("$(") Then Continue For
                If relativePath.Contains("*") Then Continue For
                AddUnique(paths, relativePath)
            Next
        End Sub

        ''' <summary>
        ''' Only these three item types are read; other item types, such as Content or
        ''' PackageReference, add no required paths.
        ''' </summary>
        Private Shared Function IsProjectAssetElement(localName As String) As Boolean
            Return String.Equals(localName, "Compile", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(localName, "None", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(localName, "EmbeddedResource", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function NormalizeRoot(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If

            ' Trimming first lets padded input resolve to the same root as the unpadded path.
            Return Path.GetFullPath(value.Trim())
        End Function

        Private Shared Function NormalizeRelativePath(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If

            ' Only backslashes change; case, a leading "./" and ".." segments stay as written, so
            ' "./README.md" and "README.md" count as different paths.
            Return value.Trim().Replace("\"c, "/"c)
        End Function

        ''' <summary>
        ''' Example: with "docs/QUALITY.md" already listed, adding "Docs\quality.md" normalizes to
        ''' "Docs/quality.md", matches case-insensitively and is not added. Blank values are
        ''' ignored, and each call scans the whole list.
        ''' </summary>
        Private Shared Sub AddUnique(paths As List(Of String), value As String)
            Dim normalized As String = NormalizeRelativePath(value)
            If normalized.Length = 0 Then
                Return
            End If

            Dim alreadyPresent As Boolean = False
            For Each existing As String In paths
                If existing.Equals(normalized, StringComparison.OrdinalIgnoreCase) Then
                    alreadyPresent = True
                    Exit For
                End If
            Next

            If Not alreadyPresent Then
                paths.Add(normalized)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Immutable result of one evaluation; counts and status are derived from Entries on each read
    ''' rather than stored.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityAssetPresenceReport
        Friend Sub New(entries As IEnumerable(Of DRAVOLIOQualityAssetPresenceEntry))
            Dim values As New List(Of DRAVOLIOQualityAssetPresenceEntry)()
            ' A null sequence gives an empty report and null entries are dropped, so members of
            ' Entries can be read without null checks.
            If entries IsNot Nothing Then
                For Each entry As DRAVOLIOQualityAssetPresenceEntry In entries
                    If entry IsNot Nothing Then
                        values.Add(entry)
                    End If
                Next
            End If

            ' Entries are copied into a new list before wrapping, so later changes to the caller's
            ' sequence do not alter the report.
            Me.Entries = New ReadOnlyCollection(Of DRAVOLIOQualityAssetPresenceEntry)(values)
        End Sub

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOQualityAssetPresenceEntry)

        ''' <summary>
        ''' Counts every entry, including the single root entry added when the root is missing, so
        ''' it is 1 in that case rather than the number of listed files.
        ''' </summary>
        Friend ReadOnly Property RequiredAssetCount As Integer
            Get
                Return Entries.Count
            End Get
        End Property

        Friend ReadOnly Property MissingAssetCount As Integer
            Get
                ' Recounted on each access; for entries present, missing, missing it returns 2.
                Dim count As Integer = 0
                For Each entry As DRAVOLIOQualityAssetPresenceEntry In Entries
                    If Not entry.Exists Then count += 1
                Next

                Return count
            End Get
        End Property

        Friend ReadOnly Property HasMissingAssets As Boolean
            Get
                Return MissingAssetCount > 0
            End Get
        End Property

        Friend ReadOnly Property Status As DRAVOLIOQualityAssetPresenceStatus
            Get
                ' An empty report has no missing entries and so reads as Verified; Evaluate avoids
                ' that for a bad root by adding an explicit missing entry.
                If HasMissingAssets Then
                    Return DRAVOLIOQualityAssetPresenceStatus.MissingAssets
                End If

                Return DRAVOLIOQualityAssetPresenceStatus.Verified
            End Get
        End Property

        ''' <summary>
        ''' Paths come out in Entries order, which for Evaluate is the sorted order; a missing root
        ''' appears as ".".
        ''' </summary>
        Friend Function CreateMissingAssetList() As IReadOnlyList(Of String)
            Dim values As New List(Of String)()
            For Each entry As DRAVOLIOQualityAssetPresenceEntry In Entries
                If Not entry.Exists Then
                    values.Add(entry.RelativePath)
                End If
            Next

            Return New ReadOnlyCollection(Of String)(values)
        End Function
    End Class

    ''' <summary>
    ''' Entries are built only through Present and Missing, which fix Exists; the constructor trims
    ''' all text and turns null into an empty string.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityAssetPresenceEntry
        Private Sub New(relativePath As String, source As String, code As String, exists As Boolean)
            Me.RelativePath = NormalizeText(relativePath)
            Me.Source = NormalizeText(source)
            Me.Code = NormalizeText(code)
            Me.Exists = exists
        End Sub

        Friend ReadOnly Property RelativePath As String
        Friend ReadOnly Property Source As String
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Exists As Boolean

        Friend Shared Function Present(relativePath As String, source As String, code As String) As DRAVOLIOQualityAssetPresenceEntry
            Return New DRAVOLIOQualityAssetPresenceEntry(relativePath, source, code, True)
        End Function

        Friend Shared Function Missing(relativePath As String, source As String, code As String) As DRAVOLIOQualityAssetPresenceEntry
            Return New DRAVOLIOQualityAssetPresenceEntry(relativePath, source, code, False)
        End Function

        Private Shared Function NormalizeText(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function
    End Class
End Namespace
