' Reads the local machine's drives and directories through System.IO and answers path questions
' for the picker behind the provider interface. No method lets an exception escape. The two
' listing methods report the exception to the exception silencer and return whatever entries were
' gathered so far. The check and path methods fall back to False, an empty string or an unchanged
' input. Blank paths are handled before any System.IO call is made.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports JalriRex.Diagnostics

Namespace JalriRex.FileSystem

    ''' <summary>
    ''' Local machine file system provider.
    ''' </summary>
    Friend NotInheritable Class LocalFileSystemProvider
        Implements IFileSystemProvider

        ''' <summary>
        ''' Passed with each swallowed exception, together with the method name and a fixed number,
        ''' to mark where the exception occurred.
        ''' </summary>
        Private Const SourceFilePath As String =
            "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\FileSystem\LocalFileSystemProvider.vb"

        ''' <summary>
        ''' Gets root entries.
        ''' </summary>
        Public Function GetRoots() As List(Of FileSystemEntry) Implements IFileSystemProvider.GetRoots
            Dim lstEntries As New List(Of FileSystemEntry)

            Try
                ' Every drive the system reports is listed, including drives that are not ready.
                ' Only Name and FullPath are filled, both with the root name such as "C:\", so
                ' size and dates stay at their defaults.
                Dim drives As DriveInfo() = DriveInfo.GetDrives()
                For Each drive As DriveInfo In drives
                    lstEntries.Add(
                        New FileSystemEntry() With {
                            .Name = drive.Name,
                            .FullPath = drive.Name,
                            .EntryType = FileSystemEntryType.Drive
                        })
                Next
            Catch ex As Exception
                ' After a failure the returned list may be empty, or it may hold the drives added
                ' before the exception.
                DRAVOLIOExceptionSilencer.Swallow(
                    ex,
                    Nothing,
                    "GetRoots",
                    SourceFilePath,
                    25)
            End Try

            Return lstEntries
        End Function

        ''' <summary>
        ''' Gets child entries for a directory path.
        ''' </summary>
        Public Function GetChildren(ByVal path As String) As List(Of FileSystemEntry) Implements IFileSystemProvider.GetChildren
            Dim lstEntries As New List(Of FileSystemEntry)

            If String.IsNullOrWhiteSpace(path) Then
                Return lstEntries
            End If

            Try
                ' A path that does not exist, or that names a file instead of a directory, gives
                ' an empty list rather than an error.
                Dim dirInfo As New DirectoryInfo(path)
                If Not dirInfo.Exists Then
                    Return lstEntries
                End If

                ' Folders are added before files, each group in the order System.IO returns them;
                ' hidden and read-only entries are included and only flagged, not filtered here.
                Dim directories As DirectoryInfo() = dirInfo.GetDirectories()
                For Each childDir As DirectoryInfo In directories
                    lstEntries.Add(
                        New FileSystemEntry() With {
                            .Name = childDir.Name,
                            .FullPath = childDir.FullName,
                            .EntryType = FileSystemEntryType.Folder,
                            .CreatedUtc = childDir.CreationTimeUtc,
                            .ModifiedUtc = childDir.LastWriteTimeUtc,
                            .IsHidden = ((childDir.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden),
                            .IsReadOnly = ((childDir.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly)
                        })
                Next

                ' Only file entries carry Extension (with its leading dot, such as ".txt") and
                ' SizeBytes; folder entries keep the empty and zero defaults.
                Dim files As FileInfo() = dirInfo.GetFiles()
                For Each childFile As FileInfo In files
                    lstEntries.Add(
                        New FileSystemEntry() With {
                            .Name = childFile.Name,
                            .FullPath = childFile.FullName,
                            .EntryType = FileSystemEntryType.FileItem,
                            .Extension = childFile.Extension,
                            .SizeBytes = childFile.Length,
                            .CreatedUtc = childFile.CreationTimeUtc,
                            .ModifiedUtc = childFile.LastWriteTimeUtc,
                            .IsHidden = ((childFile.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden),
                            .IsReadOnly = ((childFile.Attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly)
                        })
                Next

            Catch ex As Exception
                ' If enumeration fails partway, the caller still gets the folders and files
                ' collected before the exception.
                DRAVOLIOExceptionSilencer.Swallow(
                    ex,
                    Nothing,
                    "GetChildren",
                    SourceFilePath,
                    66)
            End Try

            Return lstEntries
        End Function

        ''' <summary>
        ''' Gets whether a directory exists.
        ''' </summary>
        Public Function DirectoryExists(ByVal path As String) As Boolean Implements IFileSystemProvider.DirectoryExists
            If String.IsNullOrWhiteSpace(path) Then
                Return False
            End If

            Try
                ' A path that names a file returns False here, and the catch only guarantees a
                ' Boolean result.
                Return Directory.Exists(path)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Gets whether a file exists.
        ''' </summary>
        Public Function FileExists(ByVal path As String) As Boolean Implements IFileSystemProvider.FileExists
            If String.IsNullOrWhiteSpace(path) Then
                Return False
            End If

            Try
                ' A path that names a directory returns False here.
                Return File.Exists(path)
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Gets parent path.
        ''' Empty string means no parent.
        ''' </summary>
        Public Function GetParentPath(ByVal path As String) As String Implements IFileSystemProvider.GetParentPath
            If String.IsNullOrWhiteSpace(path) Then
                Return String.Empty
            End If

            Try
                ' Directory.GetParent returns Nothing for a root such as "C:\", which becomes the
                ' empty no-parent result; "C:\Data\a.txt" gives "C:\Data".
                Dim dirInfo As DirectoryInfo = Directory.GetParent(path)
                If dirInfo Is Nothing Then
                    Return String.Empty
                End If

                Return dirInfo.FullName
            Catch
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Combines base path and child name.
        ''' </summary>
        Public Function CombinePath(ByVal basePath As String, ByVal childName As String) As String Implements IFileSystemProvider.CombinePath
            ' When one side is blank, the other is returned exactly as given, even if childName is
            ' Nothing or whitespace.
            If String.IsNullOrWhiteSpace(basePath) Then
                Return childName
            End If

            If String.IsNullOrWhiteSpace(childName) Then
                Return basePath
            End If

            Try
                ' If childName is rooted, such as "D:\x", Path.Combine returns it and basePath is
                ' dropped; if combining throws, basePath is returned unchanged.
                Return Path.Combine(basePath, childName)
            Catch
                Return basePath
            End Try
        End Function

        ''' <summary>
        ''' Normalizes input path.
        ''' </summary>
        Public Function NormalizePath(ByVal inputPath As String) As String Implements IFileSystemProvider.NormalizePath
            If String.IsNullOrWhiteSpace(inputPath) Then
                Return String.Empty
            End If

            Try
                ' Relative input resolves against the process's current directory, and "." and
                ' ".." segments collapse, so "C:\a\..\b" becomes "C:\b". On failure the input
                ' comes back unchanged and untrimmed.
                Return Path.GetFullPath(inputPath)
            Catch
                Return inputPath
            End Try
        End Function

    End Class

End Namespace
