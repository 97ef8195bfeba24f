' Reads the local disks through System.IO and turns drives, folders and files into FileSystemEntry
' lists, implementing both the plain and the cancellable provider interfaces. The overloads
' without a token pass CancellationToken.None to the cancellable ones. The methods catch errors
' here, pass them to DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary and return an empty or
' fallback value instead. Only cancellation from GetRoots and GetChildren reaches the caller.
Imports System.IO
Imports System.Threading
Imports ZenleNor.Diagnostics

Namespace ZenleNor.FileSystem

    Friend NotInheritable Class LocalFileSystemProvider
        Implements IFileSystemProvider, IFileSystemCancellableProvider

        Public Function GetRoots() As List(Of FileSystemEntry) Implements IFileSystemProvider.GetRoots
            Return GetRoots(CancellationToken.None)
        End Function

        ''' <summary>
        ''' Adds one entry per drive from DriveInfo.GetDrives, using the drive's root name, such as
        ''' 'C:\', as both Name and FullPath. No size, dates or attributes are read.
        ''' </summary>
        Public Function GetRoots(cancellationToken As CancellationToken) As List(Of FileSystemEntry) Implements IFileSystemCancellableProvider.GetRoots
            Dim ResultItems As New List(Of FileSystemEntry)

            Try
                cancellationToken.ThrowIfCancellationRequested()

                Dim AvailableDrives() As DriveInfo = DriveInfo.GetDrives()

                For Each Item In AvailableDrives
                    cancellationToken.ThrowIfCancellationRequested()

                    ResultItems.Add(New FileSystemEntry With {
                        .Name = Item.Name,
                        .FullPath = Item.Name,
                        .EntryType = FileSystemEntryType.Drive
                    })
                Next
            Catch ex As OperationCanceledException
                ' This catch must stay ahead of the general one, so cancellation reaches the
                ' caller instead of being swallowed.
                Throw
            Catch ex As Exception
                ' Any other failure ends the loop early, and the drives already added are still
                ' returned.
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try

            Return ResultItems
        End Function

        Public Function GetChildren(path As String) As List(Of FileSystemEntry) Implements IFileSystemProvider.GetChildren
            Return GetChildren(path, CancellationToken.None)
        End Function

        ''' <summary>
        ''' Returns folders first, then files, each in the order the enumerators yield them. A blank
        ''' path, or a folder that does not exist, gives an empty list.
        ''' </summary>
        Public Function GetChildren(path As String, cancellationToken As CancellationToken) As List(Of FileSystemEntry) Implements IFileSystemCancellableProvider.GetChildren
            Dim ResultItems As New List(Of FileSystemEntry)

            If String.IsNullOrWhiteSpace(path) Then Return ResultItems

            Try
                cancellationToken.ThrowIfCancellationRequested()

                Dim folder As New DirectoryInfo(path)

                If Not folder.Exists Then
                    Return ResultItems
                End If

                For Each SubDirectory In folder.EnumerateDirectories()
                    cancellationToken.ThrowIfCancellationRequested()

                    ResultItems.Add(New FileSystemEntry With {
                        .Name = SubDirectory.Name,
                        .FullPath = SubDirectory.FullName,
                        .EntryType = FileSystemEntryType.Folder,
                        .CreatedUtc = SubDirectory.CreationTimeUtc,
                        .ModifiedUtc = SubDirectory.LastWriteTimeUtc,
                        .IsHidden = (SubDirectory.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden,
                        .IsReadOnly = (SubDirectory.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly
                    })
                Next

                ' Only files get Extension and SizeBytes; folder entries keep the defaults of an
                ' empty string and 0.
                For Each FileItem In folder.EnumerateFiles()
                    cancellationToken.ThrowIfCancellationRequested()

                    ResultItems.Add(New FileSystemEntry With {
                        .Name = FileItem.Name,
                        .FullPath = FileItem.FullName,
                        .EntryType = FileSystemEntryType.FileItem,
                        .Extension = FileItem.Extension,
                        .SizeBytes = FileItem.Length,
                        .CreatedUtc = FileItem.CreationTimeUtc,
                        .ModifiedUtc = FileItem.LastWriteTimeUtc,
                        .IsHidden = (FileItem.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden,
                        .IsReadOnly = (FileItem.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly
                    })
                Next
            Catch ex As OperationCanceledException
                Throw
            Catch ex As Exception
                ' If a failure happens part-way, for example an access error during enumeration,
                ' the returned list still holds the entries gathered so far.
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try

            Return ResultItems
        End Function

        ''' <summary>
        ''' Blank input and any error both give False, so False does not tell a missing folder apart
        ''' from an unreadable path.
        ''' </summary>
        Public Function DirectoryExists(path As String) As Boolean Implements IFileSystemProvider.DirectoryExists
            If String.IsNullOrWhiteSpace(path) Then Return False

            Try
                Return Directory.Exists(path)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Same pattern as DirectoryExists, applied to files.
        ''' </summary>
        Public Function FileExists(path As String) As Boolean Implements IFileSystemProvider.FileExists
            If String.IsNullOrWhiteSpace(path) Then Return False

            Try
                Return File.Exists(path)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Example: 'C:\Data\a.txt' gives 'C:\Data'. A root such as 'C:\' has no parent, so
        ''' Directory.GetParent returns Nothing and the result is empty.
        ''' </summary>
        Public Function GetParentPath(path As String) As String Implements IFileSystemProvider.GetParentPath
            If String.IsNullOrWhiteSpace(path) Then Return String.Empty

            Try
                Dim ParentDirectory As DirectoryInfo = Directory.GetParent(path)

                If ParentDirectory Is Nothing Then
                    Return String.Empty
                End If

                Return ParentDirectory.FullName
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' If one side is blank, the other is returned unchanged; for example, ('', 'x') gives 'x'.
        ''' Otherwise Path.Combine joins them, and a rooted childName replaces basePath entirely.
        ''' </summary>
        Public Function CombinePath(basePath As String, childName As String) As String Implements IFileSystemProvider.CombinePath
            If String.IsNullOrWhiteSpace(basePath) Then Return childName
            If String.IsNullOrWhiteSpace(childName) Then Return basePath

            Try
                Return Path.Combine(basePath, childName)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                Return basePath
            End Try
        End Function

        ''' <summary>
        ''' Path.GetFullPath resolves relative input against the process's current directory. If
        ''' that throws, the input is returned unchanged rather than empty.
        ''' </summary>
        Public Function NormalizePath(inputPath As String) As String Implements IFileSystemProvider.NormalizePath
            If String.IsNullOrWhiteSpace(inputPath) Then Return String.Empty

            Try
                Return Path.GetFullPath(inputPath)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                Return inputPath
            End Try
        End Function

    End Class

End Namespace
