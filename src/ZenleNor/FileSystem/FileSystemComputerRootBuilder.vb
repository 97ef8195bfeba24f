' Builds the "This PC" root entry and the ordered list of entries shown beneath it. The list holds
' the optional known user folders, an entry for This PC itself, the optional drive roots from the
' provider, and then fixed Network, Control Panel and Recycle Bin entries. Failures while listing
' drives or working out the Downloads path are passed to the exception silencer, so the rest of
' the list is still built.
Imports System.Collections.Generic
Imports ZenleNor.Diagnostics

Namespace ZenleNor.FileSystem
Friend NotInheritable Class FileSystemComputerRootBuilder
    Private ReadOnly _provider As IFileSystemProvider

    Friend Sub New()
        Me.New(New LocalFileSystemProvider())
    End Sub

    Friend Sub New(provider As IFileSystemProvider)
        ' A Nothing provider is replaced with a LocalFileSystemProvider, so _provider is never
        ' Nothing afterwards.
        _provider = If(provider, New LocalFileSystemProvider())
    End Sub

    ''' <summary>
    ''' Both parameters are ignored here. The root is always a Computer entry with an empty
    ''' FullPath.
    ''' </summary>
    Friend Function Build(includeSpecialFolders As Boolean, includeDrives As Boolean) As FileSystemEntry
        Return New FileSystemEntry() With {
            .Name = "This PC",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.Computer
        }
    End Function

    Friend Function BuildChildren(includeSpecialFolders As Boolean, includeDrives As Boolean) As List(Of FileSystemEntry)
        Dim result As New List(Of FileSystemEntry)()

        If includeSpecialFolders Then
            ' SpecialFolder.Personal is the user's documents folder. A folder whose path resolves
            ' to blank is skipped by AddSpecialFolderPath.
            AddSpecialFolderPath(result, "Desktop", Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), FileSystemEntryType.Desktop)
            AddSpecialFolderPath(result, "Documents", Environment.GetFolderPath(Environment.SpecialFolder.Personal), FileSystemEntryType.Documents)
            AddSpecialFolderPath(result, "Downloads", GetDownloadsPath(), FileSystemEntryType.Downloads)
            AddSpecialFolderPath(result, "User Profile", Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), FileSystemEntryType.UserProfile)
        End If

        ' The This PC entry is repeated inside its own child list, after the user folders and
        ' before the drives.
        result.Add(New FileSystemEntry() With {
            .Name = "This PC",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.Computer
        })

        If includeDrives Then
            ' If the provider throws, the error is swallowed and the drives are left out. A
            ' Nothing roots list is skipped in the same way.
            Try
                Dim roots As List(Of FileSystemEntry) = _provider.GetRoots()
                If roots IsNot Nothing Then
                    result.AddRange(roots)
                End If
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "BuildChildren", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\FileSystem\FileSystemComputerRootBuilder.vb", 58)
            End Try
        End If

        ' This entry and the two after it have an empty FullPath, so
        ' FileSystemEntryChildrenLoader.GetChildren returns an empty list for them.
        result.Add(New FileSystemEntry() With {
            .Name = "Network",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.Network
        })

        result.Add(New FileSystemEntry() With {
            .Name = "Control Panel",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.ControlPanel
        })

        result.Add(New FileSystemEntry() With {
            .Name = "Recycle Bin",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.RecycleBin
        })

        Return result
    End Function

    Private Shared Sub AddSpecialFolderPath(result As List(Of FileSystemEntry),
                                            displayName As String,
                                            path As String,
                                            entryType As FileSystemEntryType)
        ' A blank path adds nothing. For example, if no user profile path resolves, the Downloads
        ' entry is also omitted. A Nothing display name becomes an empty string.
        If result Is Nothing OrElse String.IsNullOrWhiteSpace(path) Then
            Return
        End If

        result.Add(New FileSystemEntry() With {
            .Name = If(displayName, String.Empty),
            .FullPath = path,
            .EntryType = entryType
        })
    End Sub

    ''' <summary>
    ''' The Downloads path is built from the profile path plus "Downloads", for example
    ''' "&lt;profile&gt;\Downloads", without checking that the folder exists. Any failure returns an
    ''' empty string, so the entry is skipped.
    ''' </summary>
    Private Shared Function GetDownloadsPath() As String
        Try
            Dim userProfilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            If String.IsNullOrWhiteSpace(userProfilePath) Then
                Return String.Empty
            End If

            Return IO.Path.Combine(userProfilePath, "Downloads")
        Catch ex As Exception
            Call DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "GetDownloadsPath", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\FileSystem\FileSystemComputerRootBuilder.vb", 104)
            Return String.Empty
        End Try
    End Function
End Class
End Namespace
