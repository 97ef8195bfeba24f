' Serves a small, fixed folder tree from memory through both file-system provider interfaces, so
' that browsing code can run without touching a disk. The constructor fills a dictionary that maps
' each normalized folder path to its child entries. Every query first passes its input through
' NormalizePath, so the stored keys and incoming paths must agree in that form. GetChildren hands
' out copies of stored entries, so the tree does not change after construction. The overloads that
' take no token forward to the cancellable ones with CancellationToken.None.
Imports System.Threading
Imports ZenleNor.FileSystem

Namespace ZenleNor.Verification

    Friend NotInheritable Class DRAVOLIORenderVerificationFixtureFileSystemProvider
        Implements IFileSystemProvider
        Implements IFileSystemCancellableProvider

        ''' <summary>
        ''' This is the root of every path in the tree. GetParentPath and DirectoryExists compare
        ''' against it, and its length is the cutoff at or below which a parent resolves to the
        ''' root.
        ''' </summary>
        Friend Const RootPath As String = "dravolio-render://workspace"

        ''' <summary>
        ''' Only folders that have a list here count as directories. Keys are case-insensitive, and
        ''' they are the CombinePath results built in BuildFixtureTree, which are already in
        ''' NormalizePath form.
        ''' </summary>
        Private ReadOnly _childrenByPath As New Dictionary(Of String, List(Of FileSystemEntry))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Every entry gets these fixed timestamps, so listings are identical on each run.
        ''' </summary>
        Private Shared ReadOnly StableCreatedUtc As New DateTime(2026, 1, 1, 8, 0, 0, DateTimeKind.Utc)
        Private Shared ReadOnly StableModifiedUtc As New DateTime(2026, 1, 2, 9, 30, 0, DateTimeKind.Utc)

        Friend Sub New()
            BuildFixtureTree()
        End Sub

        Public Function GetRoots() As List(Of FileSystemEntry) Implements IFileSystemProvider.GetRoots
            Return GetRoots(CancellationToken.None)
        End Function

        Public Function GetRoots(cancellationToken As CancellationToken) As List(Of FileSystemEntry) Implements IFileSystemCancellableProvider.GetRoots
            ' Cancellation is checked once, before the single root entry is built. Each call
            ' returns a fresh list and a fresh entry.
            cancellationToken.ThrowIfCancellationRequested()
            Return New List(Of FileSystemEntry) From {
                CreateFolder("DRAVOLIO Render Workspace", RootPath, FileSystemEntryType.Drive)
            }
        End Function

        Public Function GetChildren(path As String) As List(Of FileSystemEntry) Implements IFileSystemProvider.GetChildren
            Return GetChildren(path, CancellationToken.None)
        End Function

        Public Function GetChildren(path As String, cancellationToken As CancellationToken) As List(Of FileSystemEntry) Implements IFileSystemCancellableProvider.GetChildren
            cancellationToken.ThrowIfCancellationRequested()
            Dim normalizedPath = NormalizePath(path)
            Dim children As List(Of FileSystemEntry) = Nothing
            ' A path that is unknown, or that names a file, yields an empty list rather than an
            ' error.
            If Not _childrenByPath.TryGetValue(normalizedPath, children) Then Return New List(Of FileSystemEntry)()
            ' Entries are cloned so that callers who edit the returned objects cannot alter the
            ' fixture.
            Return children.Select(Function(entry) CloneEntry(entry)).ToList()
        End Function

        Public Function DirectoryExists(path As String) As Boolean Implements IFileSystemProvider.DirectoryExists
            Dim normalizedPath = NormalizePath(path)
            ' The root is matched explicitly, although BuildFixtureTree also gives it a dictionary
            ' key.
            Return String.Equals(normalizedPath, RootPath, StringComparison.OrdinalIgnoreCase) OrElse _
                   _childrenByPath.ContainsKey(normalizedPath)
        End Function

        Public Function FileExists(path As String) As Boolean Implements IFileSystemProvider.FileExists
            Dim normalizedPath = NormalizePath(path)
            ' Files are found by scanning every folder's list and comparing normalized full paths
            ' case-insensitively, so the cost grows with the total number of entries.
            Return _childrenByPath.Values.Any(Function(entries) entries.Any( _
                Function(entry) entry IsNot Nothing AndAlso entry.IsFile AndAlso _
                                String.Equals(NormalizePath(entry.FullPath), normalizedPath, StringComparison.OrdinalIgnoreCase)))
        End Function

        Public Function GetParentPath(path As String) As String Implements IFileSystemProvider.GetParentPath
            Dim normalizedPath = NormalizePath(path)
            If String.IsNullOrWhiteSpace(normalizedPath) OrElse _
               String.Equals(normalizedPath, RootPath, StringComparison.OrdinalIgnoreCase) Then Return String.Empty
            Dim separatorIndex = normalizedPath.LastIndexOf("/"c)
            If separatorIndex <= RootPath.Length Then Return RootPath
            Return normalizedPath.Substring(0, separatorIndex)
        End Function

        Public Function CombinePath(basePath As String, childName As String) As String Implements IFileSystemProvider.CombinePath
            Dim normalizedBase = NormalizePath(basePath)
            ' The child is trimmed of spaces and of outer slashes of either kind, but inner
            ' backslashes are kept. If either side is empty, the other side is returned as is.
            Dim normalizedChild = (If(childName, String.Empty)).Trim().Trim("/"c, "\"c)
            If String.IsNullOrWhiteSpace(normalizedBase) Then Return normalizedChild
            If String.IsNullOrWhiteSpace(normalizedChild) Then Return normalizedBase
            Return normalizedBase.TrimEnd("/"c) & "/" & normalizedChild
        End Function

        Public Function NormalizePath(path As String) As String Implements IFileSystemProvider.NormalizePath
            ' Backslashes become forward slashes first, so Windows-style input reaches the scheme
            ' checks below in slash form. Null or blank input gives an empty string.
            Dim value = (If(path, String.Empty)).Trim().Replace("\"c, "/"c)
            If value.Length = 0 Then Return String.Empty
            ' Repeated slashes are collapsed only when the value does not already begin with the
            ' full scheme, which keeps the scheme's own double slash intact.
            Do While value.Contains("//") AndAlso Not value.StartsWith("dravolio-render://", StringComparison.OrdinalIgnoreCase)
                value = value.Replace("//", "/")
            Loop
            If value.StartsWith("dravolio-render:/", StringComparison.OrdinalIgnoreCase) AndAlso _
               Not value.StartsWith("dravolio-render://", StringComparison.OrdinalIgnoreCase) Then
                value = "dravolio-render://" & value.Substring("dravolio-render:/".Length)
            End If
            Return value.TrimEnd("/"c)
        End Function

        ''' <summary>
        ''' The tree is two levels deep: the root holds three folders and two files, and each folder
        ''' holds only files, so no file has a dictionary key of its own. Folder paths are built
        ''' with CombinePath so the keys match what NormalizePath produces on lookup.
        ''' </summary>
        Private Sub BuildFixtureTree()
            Dim sourcePath = CombinePath(RootPath, "Source")
            Dim docsPath = CombinePath(RootPath, "docs")
            Dim assetsPath = CombinePath(RootPath, "Assets")

            _childrenByPath(RootPath) = New List(Of FileSystemEntry) From {
                CreateFolder("Source", sourcePath, FileSystemEntryType.Folder),
                CreateFolder("docs", docsPath, FileSystemEntryType.Folder),
                CreateFolder("Assets", assetsPath, FileSystemEntryType.Folder),
                CreateFile("DRAVOLIORenderVerification.vb", CombinePath(RootPath, "DRAVOLIORenderVerification.vb"), ".vb", 18420L),
                CreateFile("GalleryMatrix.md", CombinePath(RootPath, "GalleryMatrix.md"), ".md", 6420L)
            }

            _childrenByPath(sourcePath) = New List(Of FileSystemEntry) From {
                CreateFile("DRAVOLIOButton.vb", CombinePath(sourcePath, "DRAVOLIOButton.vb"), ".vb", 32140L),
                CreateFile("DRAVOLIODataGrid.vb", CombinePath(sourcePath, "DRAVOLIODataGrid.vb"), ".vb", 88410L),
                CreateFile("DRAVOLIORenderVerificationRunner.vb", CombinePath(sourcePath, "DRAVOLIORenderVerificationRunner.vb"), ".vb", 14200L)
            }

            _childrenByPath(docsPath) = New List(Of FileSystemEntry) From {
                CreateFile("ARCHITECTURE.md", CombinePath(docsPath, "ARCHITECTURE.md"), ".md", 7200L),
                CreateFile("CURRENT_BASELINE.md", CombinePath(docsPath, "CURRENT_BASELINE.md"), ".md", 5100L)
            }

            _childrenByPath(assetsPath) = New List(Of FileSystemEntry) From {
                CreateFile("showcase-real-buttons-light-1x.png", CombinePath(assetsPath, "showcase-real-buttons-light-1x.png"), ".png", 38400L),
                CreateFile("showcase-real-file-picker-light-1x.png", CombinePath(assetsPath, "showcase-real-file-picker-light-1x.png"), ".png", 41200L)
            }
        End Sub

        ''' <summary>
        ''' Folder entries set no extension or size. The entry type defaults to Folder and is set to
        ''' Drive for the root entry.
        ''' </summary>
        Private Shared Function CreateFolder(name As String,
                                             fullPath As String,
                                             Optional entryType As FileSystemEntryType = FileSystemEntryType.Folder) As FileSystemEntry
            Return New FileSystemEntry() With {
                .Name = If(name, String.Empty),
                .FullPath = If(fullPath, String.Empty),
                .EntryType = entryType,
                .CreatedUtc = StableCreatedUtc,
                .ModifiedUtc = StableModifiedUtc
            }
        End Function

        ''' <summary>
        ''' Negative sizes are clamped to zero, and null text becomes an empty string.
        ''' </summary>
        Private Shared Function CreateFile(name As String,
                                           fullPath As String,
                                           extension As String,
                                           sizeBytes As Long) As FileSystemEntry
            Return New FileSystemEntry() With {
                .Name = If(name, String.Empty),
                .FullPath = If(fullPath, String.Empty),
                .EntryType = FileSystemEntryType.FileItem,
                .Extension = If(extension, String.Empty),
                .SizeBytes = Math.Max(0L, sizeBytes),
                .CreatedUtc = StableCreatedUtc,
                .ModifiedUtc = StableModifiedUtc
            }
        End Function

        ''' <summary>
        ''' All listed fields are copied, including IsHidden and IsReadOnly, which the factory
        ''' methods leave unset. A null entry stays null.
        ''' </summary>
        Private Shared Function CloneEntry(entry As FileSystemEntry) As FileSystemEntry
            If entry Is Nothing Then Return Nothing
            Return New FileSystemEntry() With {
                .Name = entry.Name,
                .FullPath = entry.FullPath,
                .EntryType = entry.EntryType,
                .Extension = entry.Extension,
                .SizeBytes = entry.SizeBytes,
                .CreatedUtc = entry.CreatedUtc,
                .ModifiedUtc = entry.ModifiedUtc,
                .IsHidden = entry.IsHidden,
                .IsReadOnly = entry.IsReadOnly
            }
        End Function

    End Class

End Namespace
