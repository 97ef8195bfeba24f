' Checks a project folder for dead or parallel source paths and returns the result as an immutable
' report. Evaluate reads the project file's Compile, None, EmbeddedResource and Content items. It
' then flags, in turn, duplicate Include entries, declared files that do not exist, .vb files
' under the three active source folders that no Compile item lists, and bin or obj directories
' anywhere under the root. Each step helper appends to one shared findings list and returns its
' own count, and each problem becomes a finding with a severity, code, subject and message. The
' report combines those counts and findings, and IsClosed holds only when assets were found and no
' blocking count or error remains.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO

Namespace ZenleNor.Certification
    ''' <summary>
    ''' Immutable record of one audit result; the constructor is private, so findings come only from
    ''' the Info, Warning and Error factories below and carry one of those three severities.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODeadPathClosureFinding
        Private Sub New(severity As DRAVOLIODeadPathClosureFindingSeverity, code As String, subject As String, message As String)
            _Severity = severity
            ' Each text part is trimmed and a null becomes an empty string, so ToString and the
            ' report lines never contain a null part.
            _Code = NormalizeText(code)
            _Subject = NormalizeText(subject)
            _Message = NormalizeText(message)
        End Sub

        Friend Shared Function Info(code As String, subject As String, message As String) As DRAVOLIODeadPathClosureFinding
            Return New DRAVOLIODeadPathClosureFinding(DRAVOLIODeadPathClosureFindingSeverity.Info, code, subject, message)
        End Function

        Friend Shared Function Warning(code As String, subject As String, message As String) As DRAVOLIODeadPathClosureFinding
            Return New DRAVOLIODeadPathClosureFinding(DRAVOLIODeadPathClosureFindingSeverity.Warning, code, subject, message)
        End Function

        Friend Shared Function [Error](code As String, subject As String, message As String) As DRAVOLIODeadPathClosureFinding
            Return New DRAVOLIODeadPathClosureFinding(DRAVOLIODeadPathClosureFindingSeverity.Error, code, subject, message)
        End Function

        Friend ReadOnly Property Severity As DRAVOLIODeadPathClosureFindingSeverity
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Subject As String
        Friend ReadOnly Property Message As String

        ''' <summary>
        ''' Yields one line such as "Error | DRAVOLIODeadPathClosure.MissingDeclaredAsset |
        ''' Component/X.vb | The project declares this asset...", with the severity printed by its
        ''' enum name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"{Severity} | {Code} | {Subject} | {Message}"
        End Function

        Private Shared Function NormalizeText(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Read-only outcome of one Evaluate run: counts and findings are fixed at construction, while
    ''' ErrorCount, WarningCount, IsClosed and Summary are worked out again on each read.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODeadPathClosureReport
        Private ReadOnly _findings As ReadOnlyCollection(Of DRAVOLIODeadPathClosureFinding)

        Friend Sub New(projectAssetCount As Integer, compileAssetCount As Integer, activeSourceFileCount As Integer, unownedActiveSourceCount As Integer, missingDeclaredAssetCount As Integer, duplicateIncludeCount As Integer, blockingGeneratedOutputCount As Integer, monitoredGeneratedOutputCount As Integer, findings As IEnumerable(Of DRAVOLIODeadPathClosureFinding))
            ' Negative counts clamp to zero, so -3 is stored as 0, which IsClosed then treats the
            ' same as no problems.
            _ProjectAssetCount = Math.Max(0, projectAssetCount)
            _CompileAssetCount = Math.Max(0, compileAssetCount)
            _ActiveSourceFileCount = Math.Max(0, activeSourceFileCount)
            _UnownedActiveSourceCount = Math.Max(0, unownedActiveSourceCount)
            _MissingDeclaredAssetCount = Math.Max(0, missingDeclaredAssetCount)
            _DuplicateIncludeCount = Math.Max(0, duplicateIncludeCount)
            _BlockingGeneratedOutputCount = Math.Max(0, blockingGeneratedOutputCount)
            _MonitoredGeneratedOutputCount = Math.Max(0, monitoredGeneratedOutputCount)

            ' Null entries are dropped and the rest copied into a private list, so later changes
            ' to the caller's sequence do not reach the report; a null sequence gives an empty
            ' collection.
            Dim safeFindings As New List(Of DRAVOLIODeadPathClosureFinding)()
            If findings IsNot Nothing Then
                For Each finding As DRAVOLIODeadPathClosureFinding In findings
                    If finding IsNot Nothing Then
                        safeFindings.Add(finding)
                    End If
                Next
            End If
            _findings = New ReadOnlyCollection(Of DRAVOLIODeadPathClosureFinding)(safeFindings)
        End Sub

        Friend ReadOnly Property ProjectAssetCount As Integer
        Friend ReadOnly Property CompileAssetCount As Integer
        Friend ReadOnly Property ActiveSourceFileCount As Integer
        Friend ReadOnly Property UnownedActiveSourceCount As Integer
        Friend ReadOnly Property MissingDeclaredAssetCount As Integer
        Friend ReadOnly Property DuplicateIncludeCount As Integer
        Friend ReadOnly Property BlockingGeneratedOutputCount As Integer
        Friend ReadOnly Property MonitoredGeneratedOutputCount As Integer
        Friend ReadOnly Property Findings As ReadOnlyCollection(Of DRAVOLIODeadPathClosureFinding)
            Get
                Return _findings
            End Get
        End Property

        ''' <summary>
        ''' Recounted by a fresh scan of the findings every time it is read.
        ''' </summary>
        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return CountBySeverity(DRAVOLIODeadPathClosureFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return CountBySeverity(DRAVOLIODeadPathClosureFindingSeverity.Warning)
            End Get
        End Property

        ''' <summary>
        ''' Closure needs at least one declared asset, one Compile item and one active source file,
        ''' so the early-exit reports from Evaluate, with all counts zero, are never closed.
        ''' Warnings and MonitoredGeneratedOutputCount play no part: a tree whose only findings are
        ''' three monitored samples bin folders is still closed.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return ProjectAssetCount > 0 AndAlso CompileAssetCount > 0 AndAlso ActiveSourceFileCount > 0 AndAlso UnownedActiveSourceCount = 0 AndAlso MissingDeclaredAssetCount = 0 AndAlso DuplicateIncludeCount = 0 AndAlso BlockingGeneratedOutputCount = 0 AndAlso ErrorCount = 0
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                ' Invariant culture keeps the numbers free of locale group separators, so 1200
                ' prints as "1200" on every machine.
                Return $"Dead-path closure: {ProjectAssetCount.ToString(CultureInfo.InvariantCulture)} declared project asset(s), {CompileAssetCount.ToString(CultureInfo.InvariantCulture)} Compile item(s), {ActiveSourceFileCount.ToString(CultureInfo.InvariantCulture)} active source file(s), {UnownedActiveSourceCount.ToString(CultureInfo.InvariantCulture)} unowned active source file(s), {MissingDeclaredAssetCount.ToString(CultureInfo.InvariantCulture)} missing declared asset(s), {DuplicateIncludeCount.ToString(CultureInfo.InvariantCulture)} duplicate include(s), {BlockingGeneratedOutputCount.ToString(CultureInfo.InvariantCulture)} blocking generated-output path(s), {MonitoredGeneratedOutputCount.ToString(CultureInfo.InvariantCulture)} monitored generated-output path(s)."
            End Get
        End Property

        ''' <summary>
        ''' Returns the first findings in stored order as ToString lines. The limit is at least 1,
        ''' so maxItems 0 or -5 still gives one line when any finding exists; an empty report gives
        ''' an empty list.
        ''' </summary>
        Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
            Dim result As New List(Of String)()
            Dim limit As Integer = Math.Max(1, maxItems)
            For Each finding As DRAVOLIODeadPathClosureFinding In _findings
                If finding IsNot Nothing Then
                    result.Add(finding.ToString())
                    If result.Count >= limit Then
                        Exit For
                    End If
                End If
            Next

            Return New ReadOnlyCollection(Of String)(result)
        End Function

        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            ' The list opens with the summary and three fixed policy lines, so four entries are
            ' always present.
            Dim result As New List(Of String) From {
                Summary,
                "Project truth: ZenleNor.vbproj remains the single owner for active DRAVOLIOSystem, Component, and My Project VB source files.",
                "Source hygiene: declared project assets must exist and duplicate Include entries are blocking dead paths.",
                "Generated output hygiene: root-level build outputs are blocked; sample and .artifacts outputs remain monitored evidence only, not active source."
            }

            ' Only Warning and Error findings are appended, in stored order, and only while the
            ' list holds fewer than 24 entries, so at most 20 findings follow the four header
            ' lines; once full, the loop keeps running but adds nothing. Info findings such as
            ' Closed never appear here.
            For Each finding As DRAVOLIODeadPathClosureFinding In _findings
                If finding IsNot Nothing AndAlso finding.Severity <> DRAVOLIODeadPathClosureFindingSeverity.Info AndAlso result.Count < 24 Then
                    result.Add(finding.ToString())
                End If
            Next

            Return New ReadOnlyCollection(Of String)(result)
        End Function

        ''' <summary>
        ''' Linear count of stored findings whose severity matches exactly.
        ''' </summary>
        Private Function CountBySeverity(severity As DRAVOLIODeadPathClosureFindingSeverity) As Integer
            Dim count As Integer = 0
            For Each finding As DRAVOLIODeadPathClosureFinding In _findings
                If finding IsNot Nothing AndAlso finding.Severity = severity Then
                    count += 1
                End If
            Next

            Return count
        End Function
    End Class

    ''' <summary>
    ''' Holds one project item: its element name, such as "Compile", and its Include path with
    ''' backslashes turned to forward slashes, so "DRAVOLIOSystem\A.vb" becomes
    ''' "DRAVOLIOSystem/A.vb", the same form ToRelativePath gives for files found on disk.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOProjectAssetReference
        Friend Sub New(itemKind As String, relativePath As String)
            _ItemKind = NormalizeText(itemKind)
            _RelativePath = NormalizeRelativePath(relativePath)
        End Sub

        Friend ReadOnly Property ItemKind As String
        Friend ReadOnly Property RelativePath As String

        Private Shared Function NormalizeText(value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

        ''' <summary>
        ''' Null or whitespace-only input gives an empty path rather than a trimmed blank.
        ''' </summary>
        Private Shared Function NormalizeRelativePath(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If

            Return value.Trim().Replace("\"c, "/"c)
        End Function
    End Class

    ''' <summary>
    ''' Only Shared members are used; the private constructor keeps the class from being
    ''' instantiated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODeadPathClosureAudit
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The steps run in a fixed order, and each appends to the same findings list, so the
        ''' report lists duplicate, missing, unowned and generated-output findings grouped in that
        ''' order. The closing Info finding is decided only after every step has run.
        ''' </summary>
        Friend Shared Function Evaluate(projectRoot As String) As DRAVOLIODeadPathClosureReport
            Dim findings As New List(Of DRAVOLIODeadPathClosureFinding)()
            Dim root As String = NormalizeRoot(projectRoot)
            ' A missing or non-existent root ends the run with one error and all-zero counts,
            ' which also makes IsClosed false.
            If String.IsNullOrWhiteSpace(root) OrElse Not Directory.Exists(root) Then
                findings.Add(DRAVOLIODeadPathClosureFinding.[Error]("DRAVOLIODeadPathClosure.MissingProjectRoot", ".", "Project root is required for final dead-path closure."))
                Return New DRAVOLIODeadPathClosureReport(0, 0, 0, 0, 0, 0, 0, 0, findings)
            End If

            ' The project file name is fixed, and the file must sit directly in the root.
            Dim projectFile As String = Path.Combine(root, "ZenleNor.vbproj")
            If Not File.Exists(projectFile) Then
                findings.Add(DRAVOLIODeadPathClosureFinding.[Error]("DRAVOLIODeadPathClosure.MissingProjectFile", "ZenleNor.vbproj", "ZenleNor.vbproj must exist at the project root."))
                Return New DRAVOLIODeadPathClosureReport(0, 0, 0, 0, 0, 0, 0, 0, findings)
            End If

            ' If parsing fails, an error is recorded and the asset list holds nothing read after
            ' the failure, which is nothing at all when XDocument.Load itself throws. The later
            ' steps still run, so every active source file is then reported as unowned because the
            ' Compile set is empty.
            Dim projectAssets As IReadOnlyList(Of DRAVOLIOProjectAssetReference) = LoadProjectAssets(projectFile, findings)
            Dim compileAssets As IReadOnlyList(Of String) = FilterAssetPaths(projectAssets, "Compile")
            ' The Compile paths feed the lookup used for the ownership check, while compileAssets
            ' keeps duplicates, so a path listed twice adds 2 to CompileAssetCount.
            Dim compileSet As HashSet(Of String) = CreatePathSet(compileAssets)
            Dim duplicateIncludeCount As Integer = AddDuplicateIncludeFindings(projectAssets, findings)
            Dim missingDeclaredAssetCount As Integer = AddMissingDeclaredAssetFindings(root, projectAssets, findings)
            Dim activeSourceFiles As IReadOnlyList(Of String) = FindActiveSourceFiles(root)
            Dim unownedActiveSourceCount As Integer = AddUnownedActiveSourceFindings(activeSourceFiles, compileSet, findings)

            Dim blockingGeneratedOutputCount As Integer = 0
            Dim monitoredGeneratedOutputCount As Integer = 0
            ' Both counters are passed ByRef and set to zero inside, so their values come only
            ' from the scan.
            AddGeneratedOutputFindings(root, findings, blockingGeneratedOutputCount, monitoredGeneratedOutputCount)

            ' With no finding at all, a Closed note is added. When findings exist but none is an
            ' error, they can only be monitored generated-output warnings, and
            ' ClosedWithMonitoring is added. Any error adds no closing note.
            If findings.Count = 0 Then
                findings.Add(DRAVOLIODeadPathClosureFinding.Info("DRAVOLIODeadPathClosure.Closed", "ProjectRoot", "The active source tree is closed: project-declared assets exist, Compile ownership is complete, no duplicate Includes were found, and no root-level generated-output path is masquerading as source."))
            ElseIf CountErrors(findings) = 0 Then
                findings.Add(DRAVOLIODeadPathClosureFinding.Info("DRAVOLIODeadPathClosure.ClosedWithMonitoring", "ProjectRoot", "No blocking dead paths were found; generated proof outputs remain monitored because they are outside the active ZenleNor source tree."))
            End If

            ' Counts are taken from the lists themselves, so a duplicated Include adds to both
            ' ProjectAssetCount and DuplicateIncludeCount.
            Return New DRAVOLIODeadPathClosureReport(projectAssets.Count, compileAssets.Count, activeSourceFiles.Count, unownedActiveSourceCount, missingDeclaredAssetCount, duplicateIncludeCount, blockingGeneratedOutputCount, monitoredGeneratedOutputCount, findings)
        End Function

        Private Shared Function LoadProjectAssets(projectFile As String, findings As IList(Of DRAVOLIODeadPathClosureFinding)) As IReadOnlyList(Of DRAVOLIOProjectAssetReference)
            Dim assets As New List(Of DRAVOLIOProjectAssetReference)()
            Try
                Dim document As XDocument = XDocument.Load(projectFile)
                ' Elements are matched by local name at any depth, so the XML namespace on project
                ' elements does not affect matching; the item kind keeps the local name as
                ' written.
                For Each element As XElement In document.Descendants().Where(Function(item) IsProjectAssetElement(item.Name.LocalName))
                    Dim includeAttribute As XAttribute = element.Attribute("Include")
                    ' Items without an Include attribute, such as ones using only Update or
                    ' Remove, are skipped.
                    If includeAttribute Is Nothing Then
                        Continue For
                    End If

                    Dim relativePath As String = NormalizeRelativePath(includeAttribute.Value)
                    If relativePath.Length = 0 OrElse relativePath.Contains("$(") OrElse relativePath.Contains("*") Then
                        Continue For
                    End If

                    assets.Add(New DRAVOLIOProjectAssetReference(element.Name.LocalName, relativePath))
                Next
            Catch ex As Exception
                findings.Add(DRAVOLIODeadPathClosureFinding.[Error]("DRAVOLIODeadPathClosure.ProjectParseFailed", "ZenleNor.vbproj", If(ex.Message, String.Empty)))
            End Try

            Return New ReadOnlyCollection(Of DRAVOLIOProjectAssetReference)(assets)
        End Function

        ''' <summary>
        ''' Keeps project-file order and compares the kind ignoring case, so elements named
        ''' "compile" and "Compile" both match.
        ''' </summary>
        Private Shared Function FilterAssetPaths(projectAssets As IEnumerable(Of DRAVOLIOProjectAssetReference), itemKind As String) As IReadOnlyList(Of String)
            Dim paths As New List(Of String)()
            If projectAssets IsNot Nothing Then
                For Each item As DRAVOLIOProjectAssetReference In projectAssets
                    If item IsNot Nothing AndAlso String.Equals(item.ItemKind, itemKind, StringComparison.OrdinalIgnoreCase) Then
                        paths.Add(item.RelativePath)
                    End If
                Next
            End If

            Return New ReadOnlyCollection(Of String)(paths)
        End Function

        ''' <summary>
        ''' The key joins kind and path, as in "Compile|DRAVOLIOSystem/A.vb", compared ignoring
        ''' case; the same path listed once as Compile and once as None makes two keys and is not a
        ''' duplicate.
        ''' </summary>
        Private Shared Function AddDuplicateIncludeFindings(projectAssets As IEnumerable(Of DRAVOLIOProjectAssetReference), findings As IList(Of DRAVOLIODeadPathClosureFinding)) As Integer
            Dim counts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            If projectAssets IsNot Nothing Then
                For Each item As DRAVOLIOProjectAssetReference In projectAssets
                    If item Is Nothing Then
                        Continue For
                    End If

                    Dim key As String = item.ItemKind & "|" & item.RelativePath
                    If counts.ContainsKey(key) Then
                        counts(key) += 1
                    Else
                        counts.Add(key, 1)
                    End If
                Next
            End If

            ' One error is raised per repeated key, not per extra copy: a path listed three times
            ' reaches 3 under its key, gives one finding and adds 1 to the return value.
            Dim duplicateCount As Integer = 0
            For Each pair As KeyValuePair(Of String, Integer) In counts
                If pair.Value > 1 Then
                    duplicateCount += 1
                    findings.Add(DRAVOLIODeadPathClosureFinding.[Error]("DRAVOLIODeadPathClosure.DuplicateProjectInclude", pair.Key, "Duplicate project Include entries create parallel/dead ownership paths and must be merged."))
                End If
            Next

            Return duplicateCount
        End Function

        ''' <summary>
        ''' Every declared item is checked, duplicates included, so a missing file listed twice
        ''' yields two errors and a count of 2.
        ''' </summary>
        Private Shared Function AddMissingDeclaredAssetFindings(root As String, projectAssets As IEnumerable(Of DRAVOLIOProjectAssetReference), findings As IList(Of DRAVOLIODeadPathClosureFinding)) As Integer
            Dim missingCount As Integer = 0
            If projectAssets Is Nothing Then
                Return missingCount
            End If

            For Each item As DRAVOLIOProjectAssetReference In projectAssets
                If item Is Nothing Then
                    Continue For
                End If

                ' Forward slashes go back to the platform separator before joining with the root.
                ' File.Exists is false for a directory, so an Include that names a folder counts
                ' as missing.
                Dim fullPath As String = Path.Combine(root, item.RelativePath.Replace("/"c, Path.DirectorySeparatorChar))
                If Not File.Exists(fullPath) Then
                    missingCount += 1
                    findings.Add(DRAVOLIODeadPathClosureFinding.[Error]("DRAVOLIODeadPathClosure.MissingDeclaredAsset", item.RelativePath, "The project declares this asset, but the file is missing from the product tree."))
                End If
            Next

            Return missingCount
        End Function

        ''' <summary>
        ''' Only .vb files under DRAVOLIOSystem, Component and My Project count as active source. Files
        ''' below any bin or obj segment are excluded.
        ''' </summary>
        Private Shared Function FindActiveSourceFiles(root As String) As IReadOnlyList(Of String)
            ' The three folders are scanned in turn into one list. The list is then sorted
            ' ignoring case, so unowned findings come out in alphabetical order whatever order the
            ' file system returns.
            Dim files As New List(Of String)()
            AddSourceFilesUnder(root, "DRAVOLIOSystem", files)
            AddSourceFilesUnder(root, "Component", files)
            AddSourceFilesUnder(root, "My Project", files)
            files.Sort(StringComparer.OrdinalIgnoreCase)
            Return New ReadOnlyCollection(Of String)(files)
        End Function

        ''' <summary>
        ''' A folder that does not exist adds nothing and raises no finding.
        ''' </summary>
        Private Shared Sub AddSourceFilesUnder(root As String, relativeDirectory As String, files As IList(Of String))
            Dim directoryPath As String = Path.Combine(root, relativeDirectory.Replace("/"c, Path.DirectorySeparatorChar))
            If Not Directory.Exists(directoryPath) Then
                Return
            End If

            ' The search is recursive. Each kept file is stored as a root-relative forward-slash
            ' path, the same form as the Compile set, so the ownership check compares like with
            ' like.
            For Each fullPath As String In Directory.GetFiles(directoryPath, "*.vb", SearchOption.AllDirectories)
                If Not IsGeneratedOutputPath(root, fullPath) Then
                    files.Add(ToRelativePath(root, fullPath))
                End If
            Next
        End Sub

        ''' <summary>
        ''' A file is unowned when its relative path is not in the Compile set, with case ignored; a
        ''' null set makes every file unowned, and each unowned file adds one error.
        ''' </summary>
        Private Shared Function AddUnownedActiveSourceFindings(activeSourceFiles As IEnumerable(Of String), compileSet As HashSet(Of String), findings As IList(Of DRAVOLIODeadPathClosureFinding)) As Integer
            Dim unownedCount As Integer = 0
            If activeSourceFiles Is Nothing Then
                Return unownedCount
            End If

            For Each sourceFile As String In activeSourceFiles
                If compileSet Is Nothing OrElse Not compileSet.Contains(sourceFile) Then
                    unownedCount += 1
                    findings.Add(DRAVOLIODeadPathClosureFinding.[Error]("DRAVOLIODeadPathClosure.UnownedActiveSource", sourceFile, "Active ZenleNor source files must be owned by ZenleNor.vbproj Compile entries."))
                End If
            Next

            Return unownedCount
        End Function

        ''' <summary>
        ''' Walks every directory under the root recursively and looks only at those named bin or
        ''' obj, ignoring case. Each match counts on its own, so a bin nested inside another bin is
        ''' counted separately.
        ''' </summary>
        Private Shared Sub AddGeneratedOutputFindings(root As String, findings As IList(Of DRAVOLIODeadPathClosureFinding), ByRef blockingCount As Integer, ByRef monitoredCount As Integer)
            blockingCount = 0
            monitoredCount = 0
            For Each directoryPath As String In Directory.GetDirectories(root, "*", SearchOption.AllDirectories)
                Dim directoryName As String = Path.GetFileName(directoryPath)
                If Not String.Equals(directoryName, "bin", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(directoryName, "obj", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                ' Classification goes by path prefix: "samples/App/bin" gives a monitored warning,
                ' while a root-level "bin" or "Component/obj" gives a blocking error.
                Dim relativePath As String = ToRelativePath(root, directoryPath)
                If IsAllowedGeneratedProofPath(relativePath) Then
                    monitoredCount += 1
                    findings.Add(DRAVOLIODeadPathClosureFinding.Warning("DRAVOLIODeadPathClosure.MonitoredGeneratedProofOutput", relativePath, "Generated output exists only under sample/.artifacts proof paths; keep it out of active source and package payloads."))
                Else
                    blockingCount += 1
                    findings.Add(DRAVOLIODeadPathClosureFinding.[Error]("DRAVOLIODeadPathClosure.BlockingGeneratedOutput", relativePath, "Root product generated-output paths must not sit beside active source as dead or parallel ownership paths."))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds the ownership lookup; each path is normalized again, so any backslash left in a
        ''' Compile path becomes a forward slash before it is stored.
        ''' </summary>
        Private Shared Function CreatePathSet(paths As IEnumerable(Of String)) As HashSet(Of String)
            Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If paths Is Nothing Then
                Return result
            End If

            For Each pathValue As String In paths
                Dim normalized As String = NormalizeRelativePath(pathValue)
                ' Empty paths are skipped. The set ignores case, so "DRAVOLIOSystem/A.vb" matches
                ' "dravoliosystem/a.vb".
                If normalized.Length > 0 AndAlso Not result.Contains(normalized) Then
                    result.Add(normalized)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Counts Error findings in the working list, since Evaluate needs this before any report
        ''' object exists.
        ''' </summary>
        Private Shared Function CountErrors(findings As IEnumerable(Of DRAVOLIODeadPathClosureFinding)) As Integer
            Dim count As Integer = 0
            If findings Is Nothing Then
                Return count
            End If

            For Each finding As DRAVOLIODeadPathClosureFinding In findings
                If finding IsNot Nothing AndAlso finding.Severity = DRAVOLIODeadPathClosureFindingSeverity.[Error] Then
                    count += 1
                End If
            Next

            Return count
        End Function

        ''' <summary>
        ''' Only these four item types count as project assets; other elements that carry an Include
        ''' are ignored.
        ''' </summary>
        Private Shared Function IsProjectAssetElement(localName As String) As Boolean
            Return String.Equals(localName, "Compile", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(localName, "None", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(localName, "EmbeddedResource", StringComparison.OrdinalIgnoreCase) OrElse
                String.Equals(localName, "Content", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Matches bin or obj only as a whole path segment: "Component/bin/Debug/X.vb" is excluded,
        ''' while "Component/binary/X.vb" is kept. Active files always sit under a named folder, so
        ''' the segment is preceded by a slash.
        ''' </summary>
        Private Shared Function IsGeneratedOutputPath(root As String, fullPath As String) As Boolean
            Dim relativePath As String = ToRelativePath(root, fullPath)
            Return relativePath.IndexOf("/bin/", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                relativePath.IndexOf("/obj/", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                relativePath.EndsWith("/bin", StringComparison.OrdinalIgnoreCase) OrElse
                relativePath.EndsWith("/obj", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The prefix must start the normalized path: "eng/tests/Suite/obj" passes, but "eng/obj"
        ''' and "src/samples/bin" do not.
        ''' </summary>
        Private Shared Function IsAllowedGeneratedProofPath(relativePath As String) As Boolean
            Dim normalized As String = NormalizeRelativePath(relativePath)
            Return normalized.StartsWith("samples/", StringComparison.OrdinalIgnoreCase) OrElse
                normalized.StartsWith(".artifacts/", StringComparison.OrdinalIgnoreCase) OrElse
                normalized.StartsWith("eng/tests/", StringComparison.OrdinalIgnoreCase) OrElse
                normalized.StartsWith("eng/benchmarks/", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Null or whitespace gives an empty string, which lets Evaluate report a missing root.
        ''' Otherwise Path.GetFullPath resolves a relative root against the current working
        ''' directory and removes ".." segments.
        ''' </summary>
        Private Shared Function NormalizeRoot(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If

            Return Path.GetFullPath(value.Trim())
        End Function

        ''' <summary>
        ''' Same rule as the asset reference: trim, then turn backslashes into forward slashes;
        ''' blank input gives an empty path.
        ''' </summary>
        Private Shared Function NormalizeRelativePath(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then
                Return String.Empty
            End If

            Return value.Trim().Replace("\"c, "/"c)
        End Function

        ''' <summary>
        ''' Turns a full path into a root-relative path with forward slashes. For example, root
        ''' "C:\src\Dravolio" and "C:\src\Dravolio\DRAVOLIOSystem\A.vb" give "DRAVOLIOSystem/A.vb". A path outside the
        ''' root comes back whole, with only its slashes converted.
        ''' </summary>
        Private Shared Function ToRelativePath(root As String, fullPath As String) As String
            ' Both sides are resolved to full paths, so relative input and ".." segments compare
            ' correctly.
            Dim normalizedRoot As String = NormalizeRoot(root)
            Dim normalizedFull As String = Path.GetFullPath(fullPath)
            ' The trailing separator stops a sibling such as "C:\src\Dravolio2" from passing the prefix
            ' test for root "C:\src\Dravolio".
            If Not normalizedRoot.EndsWith(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal) Then
                normalizedRoot &= Path.DirectorySeparatorChar
            End If

            ' The prefix test ignores case, as path comparisons do elsewhere in the audit.
            If normalizedFull.StartsWith(normalizedRoot, StringComparison.OrdinalIgnoreCase) Then
                Return NormalizeRelativePath(normalizedFull.Substring(normalizedRoot.Length))
            End If

            ' The fallback uses the path as passed in, not the resolved normalizedFull.
            Return NormalizeRelativePath(fullPath)
        End Function
    End Class
End Namespace
