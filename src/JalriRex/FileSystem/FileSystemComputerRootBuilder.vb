' Builds the top-level "This PC" view for a file picker: a root entry and its ordered child list.
' The children mix real folder paths taken from Environment, drive roots supplied by an
' IFileSystemProvider, and virtual entries whose FullPath is empty. A failing provider does not
' abort the list: the exception goes to DRAVOLIOExceptionSilencer.Swallow and the remaining
' entries are still added.
Imports System.IO
Imports JalriRex.Diagnostics

Namespace JalriRex.FileSystem
Friend NotInheritable Class FileSystemComputerRootBuilder

    Private ReadOnly _provider As IFileSystemProvider

    Public Sub New()
        Me.New(New LocalFileSystemProvider())
    End Sub

    ''' <summary>
    ''' A Nothing provider is replaced with a LocalFileSystemProvider, so _provider is never Nothing
    ''' after construction.
    ''' </summary>
    Public Sub New(provider As IFileSystemProvider)
        _provider = If(provider, New LocalFileSystemProvider())
    End Sub

    ''' <summary>
    ''' Returns a new Computer-typed entry named "This PC" with an empty FullPath on each call.
    ''' </summary>
    Public Function Build(includeSpecialFolders As Boolean,
                          includeDrives As Boolean) As FileSystemEntry

        Return New FileSystemEntry With {
            .Name = "This PC",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.Computer
        }

    End Function

    ''' <summary>
    ''' The order is fixed. First come the special folders that resolve to a non-blank path, then
    ''' This PC, then the drive roots, then Network, Control Panel and Recycle Bin. The special
    ''' folders and the drives each depend on their flag. This PC and the three trailing virtual
    ''' entries are added on every call.
    ''' </summary>
    Public Function BuildChildren(includeSpecialFolders As Boolean,
                                  includeDrives As Boolean) As List(Of FileSystemEntry)

        Dim result As New List(Of FileSystemEntry)()

        If includeSpecialFolders Then
            AddSpecialFolderPath(result,
                                 "Desktop",
                                 Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                                 FileSystemEntryType.Desktop)

            AddSpecialFolderPath(result,
                                 "Documents",
                                 Environment.GetFolderPath(Environment.SpecialFolder.Personal),
                                 FileSystemEntryType.Documents)

            AddSpecialFolderPath(result,
                                 "Downloads",
                                 GetDownloadsPath(),
                                 FileSystemEntryType.Downloads)

            AddSpecialFolderPath(result,
                                 "User Profile",
                                 Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
                                 FileSystemEntryType.UserProfile)
        End If

        result.Add(New FileSystemEntry With {
            .Name = "This PC",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.Computer
        })

        If includeDrives Then
            ' If the provider throws, the list simply has no drives, and the trailing virtual
            ' entries are still appended. A Nothing result is skipped the same way.
            Try
                Dim roots As List(Of FileSystemEntry) = _provider.GetRoots()
                If roots IsNot Nothing Then
                    result.AddRange(roots)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "BuildChildren")
            End Try
        End If

        ' These virtual entries carry an empty FullPath, so
        ' FileSystemEntryChildrenLoader.GetChildren returns no children for them.
        result.Add(New FileSystemEntry With {
            .Name = "Network",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.Network
        })

        result.Add(New FileSystemEntry With {
            .Name = "Control Panel",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.ControlPanel
        })

        result.Add(New FileSystemEntry With {
            .Name = "Recycle Bin",
            .FullPath = String.Empty,
            .EntryType = FileSystemEntryType.RecycleBin
        })

        Return result

    End Function

    ''' <summary>
    ''' A blank path skips the entry entirely, so a folder that cannot be resolved never appears
    ''' with an empty path.
    ''' </summary>
    Private Shared Sub AddSpecialFolderPath(result As List(Of FileSystemEntry),
                                            displayName As String,
                                            path As String,
                                            entryType As FileSystemEntryType)

        If result Is Nothing Then Exit Sub

        ' Empty path means "folder not configured/available".
        If String.IsNullOrWhiteSpace(path) Then
            Exit Sub
        End If

        result.Add(New FileSystemEntry With {
            .Name = If(displayName, String.Empty),
            .FullPath = path,
            .EntryType = entryType
        })

    End Sub

    ''' <summary>
    ''' The path is the user profile with "Downloads" appended by Path.Combine, so a profile at P
    ''' gives P\Downloads. A blank profile or any exception yields an empty string, which
    ''' AddSpecialFolderPath then skips.
    ''' </summary>
    Private Shared Function GetDownloadsPath() As String

        Try
            Dim userProfile As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)

            If String.IsNullOrWhiteSpace(userProfile) Then
                Return String.Empty
            End If

            Return Path.Combine(userProfile, "Downloads")

        Catch
            Return String.Empty
        End Try

    End Function

End Class
End Namespace
