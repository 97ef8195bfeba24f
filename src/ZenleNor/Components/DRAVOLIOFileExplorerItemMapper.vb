' Converts between file system entries and explorer items in both directions. FromFileSystemEntry
' builds an item and derives its location and icon from the entry type. ToFileSystemEntry rebuilds
' an entry type from the item's icon kind, location kind and folder flag, since items hold no
' entry type. Both return Nothing for Nothing input, and the last-write time is turned from UTC
' into local time, with failures reported and dropped.
Option Strict On
Option Explicit On
Option Infer On

Imports System

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOFileExplorerItemMapper

        ''' <summary>
        ''' The private constructor keeps the class from being created; only its shared members are
        ''' used.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function FromFileSystemEntry(ByVal entry As FileSystem.FileSystemEntry) As DRAVOLIOFileExplorerItem

            If entry Is Nothing Then
                Return Nothing
            End If

            ' Initializer order matters here. The constructor sets the kind from IsFolderLike,
            ' LocationKind may then override the kind and flags, and finally CanHaveChildren and
            ' ChildrenLoaded are reset from IsFolderLike. For example, a Computer entry becomes a
            ' virtual root, and a folder-like Drive ends as DriveRoot with CanHaveChildren True
            ' and ChildrenLoaded False. Size is kept only for files; every other entry gets
            ' Nothing.
            Return New DRAVOLIOFileExplorerItem(If(entry.Name, String.Empty), If(entry.IsFolderLike, DRAVOLIOFileExplorerItemKind.Folder, DRAVOLIOFileExplorerItemKind.FileItem)) With {
                .DisplayName = If(entry.Name, String.Empty),
                .FullPath = If(entry.FullPath, String.Empty),
                .ParsingPath = If(entry.FullPath, String.Empty),
                .LocationKind = ResolveLocationKind(entry),
                .IconKind = ResolveIconKind(entry),
                .CanHaveChildren = entry.IsFolderLike,
                .ChildrenLoaded = Not entry.IsFolderLike,
                .SizeBytes = If(entry.IsFile, CType(entry.SizeBytes, Long?), Nothing),
                .LastWriteTime = ResolveLastWriteTime(entry),
                .FileExtension = If(entry.Extension, String.Empty)
            }

        End Function

        Private Shared Function ResolveIconKind(ByVal entry As FileSystem.FileSystemEntry) As Icons.DRAVOLIOIconObjectKind

            If entry Is Nothing Then
                Return Icons.DRAVOLIOIconObjectKind.Unknown
            End If

            ' Entry types without a matching icon, the generic Special type among them, fall to
            ' Unknown.
            Select Case entry.EntryType

                Case FileSystem.FileSystemEntryType.Computer
                    Return Icons.DRAVOLIOIconObjectKind.Computer

                Case FileSystem.FileSystemEntryType.RecycleBin
                    Return Icons.DRAVOLIOIconObjectKind.RecycleBin

                Case FileSystem.FileSystemEntryType.ControlPanel
                    Return Icons.DRAVOLIOIconObjectKind.ControlPanel

                Case FileSystem.FileSystemEntryType.Network
                    Return Icons.DRAVOLIOIconObjectKind.Network

                Case FileSystem.FileSystemEntryType.UserProfile
                    Return Icons.DRAVOLIOIconObjectKind.UserProfile

                Case FileSystem.FileSystemEntryType.Desktop
                    Return Icons.DRAVOLIOIconObjectKind.Desktop

                Case FileSystem.FileSystemEntryType.Documents
                    Return Icons.DRAVOLIOIconObjectKind.Documents

                Case FileSystem.FileSystemEntryType.Downloads
                    Return Icons.DRAVOLIOIconObjectKind.Downloads

                Case FileSystem.FileSystemEntryType.Drive
                    Return Icons.DRAVOLIOIconObjectKind.Drive

                Case FileSystem.FileSystemEntryType.Folder
                    Return Icons.DRAVOLIOIconObjectKind.Folder

                Case FileSystem.FileSystemEntryType.FileItem
                    Return Icons.DRAVOLIOIconObjectKind.File

                Case Else
                    Return Icons.DRAVOLIOIconObjectKind.Unknown

            End Select

        End Function

        Friend Shared Function ToFileSystemEntry(ByVal item As DRAVOLIOFileExplorerItem) As FileSystem.FileSystemEntry

            If item Is Nothing Then
                Return Nothing
            End If

            ' Only the name, path, type, extension and size are copied; the modification time is
            ' not carried back.
            Dim entry As New FileSystem.FileSystemEntry() With {
            .Name = If(item.DisplayName, String.Empty),
            .FullPath = If(item.FullPath, item.BuildCanonicalPath()),
            .EntryType = ResolveEntryType(item),
            .Extension = If(item.FileExtension, String.Empty)
            }

            ' A missing size becomes 0, so a folder and an empty file both report 0 here.
            entry.SizeBytes = If(item.SizeBytes.HasValue, item.SizeBytes.Value, 0L)

            Return entry

        End Function

        Private Shared Function ResolveLocationKind(ByVal entry As FileSystem.FileSystemEntry) As DRAVOLIOFileExplorerLocationKind
            If entry Is Nothing Then
                Return DRAVOLIOFileExplorerLocationKind.Unknown
            End If

            ' Computer maps to VirtualRoot, Drive to DriveRoot and every named shell location to
            ' SpecialFolder. Anything else is Unknown, which the item's LocationKind setter
            ' accepts without side effects.
            Select Case entry.EntryType
                Case FileSystem.FileSystemEntryType.Computer
                    Return DRAVOLIOFileExplorerLocationKind.VirtualRoot

                Case FileSystem.FileSystemEntryType.Drive
                    Return DRAVOLIOFileExplorerLocationKind.DriveRoot

                Case FileSystem.FileSystemEntryType.Special,
                 FileSystem.FileSystemEntryType.RecycleBin,
                 FileSystem.FileSystemEntryType.ControlPanel,
                 FileSystem.FileSystemEntryType.Network,
                 FileSystem.FileSystemEntryType.UserProfile,
                 FileSystem.FileSystemEntryType.Desktop,
                 FileSystem.FileSystemEntryType.Documents,
                 FileSystem.FileSystemEntryType.Downloads
                    Return DRAVOLIOFileExplorerLocationKind.SpecialFolder

                Case FileSystem.FileSystemEntryType.Folder
                    Return DRAVOLIOFileExplorerLocationKind.Folder

                Case FileSystem.FileSystemEntryType.FileItem
                    Return DRAVOLIOFileExplorerLocationKind.FileItem

                Case Else
                    Return DRAVOLIOFileExplorerLocationKind.Unknown
            End Select
        End Function

        Private Shared Function ResolveEntryType(ByVal item As DRAVOLIOFileExplorerItem) As FileSystem.FileSystemEntryType
            ' Nothing input yields FileItem rather than failing.
            If item Is Nothing Then
                Return FileSystem.FileSystemEntryType.FileItem
            End If

            ' The icon kind is checked first because it is the only place on an item where the
            ' specific shell location survives. The Drive, Folder, File and Unknown icons fall
            ' through to the next step.
            Select Case item.IconKind
                Case Icons.DRAVOLIOIconObjectKind.Computer
                    Return FileSystem.FileSystemEntryType.Computer
                Case Icons.DRAVOLIOIconObjectKind.RecycleBin
                    Return FileSystem.FileSystemEntryType.RecycleBin
                Case Icons.DRAVOLIOIconObjectKind.ControlPanel
                    Return FileSystem.FileSystemEntryType.ControlPanel
                Case Icons.DRAVOLIOIconObjectKind.Network
                    Return FileSystem.FileSystemEntryType.Network
                Case Icons.DRAVOLIOIconObjectKind.UserProfile
                    Return FileSystem.FileSystemEntryType.UserProfile
                Case Icons.DRAVOLIOIconObjectKind.Desktop
                    Return FileSystem.FileSystemEntryType.Desktop
                Case Icons.DRAVOLIOIconObjectKind.Documents
                    Return FileSystem.FileSystemEntryType.Documents
                Case Icons.DRAVOLIOIconObjectKind.Downloads
                    Return FileSystem.FileSystemEntryType.Downloads
            End Select

            ' Next comes the location: DriveRoot becomes Drive and SpecialFolder the generic
            ' Special, while VirtualRoot and Unknown fall through. For example, an item with the
            ' Drive icon and DriveRoot location passes the first Select and maps to Drive here.
            Select Case item.LocationKind
                Case DRAVOLIOFileExplorerLocationKind.DriveRoot
                    Return FileSystem.FileSystemEntryType.Drive

                Case DRAVOLIOFileExplorerLocationKind.SpecialFolder
                    Return FileSystem.FileSystemEntryType.Special

                Case DRAVOLIOFileExplorerLocationKind.Folder
                    Return FileSystem.FileSystemEntryType.Folder

                Case DRAVOLIOFileExplorerLocationKind.FileItem
                    Return FileSystem.FileSystemEntryType.FileItem
            End Select

            ' As a last resort the folder flag decides, so a VirtualRoot item whose icon is not
            ' Computer comes back as Folder.
            Return If(item.IsFolder, FileSystem.FileSystemEntryType.Folder, FileSystem.FileSystemEntryType.FileItem)
        End Function

        Private Shared Function ResolveLastWriteTime(ByVal entry As FileSystem.FileSystemEntry) As DateTime?

            If entry Is Nothing Then
                Return Nothing
            End If

            ' A ModifiedUtc equal to its default value means no time is known, so Nothing is
            ' returned.
            If entry.ModifiedUtc = Nothing Then
                Return Nothing
            End If

            ' Any exception from the local-time conversion goes to the silencer with this method's
            ' name, and the item is left with no time.
            Try
                Return entry.ModifiedUtc.ToLocalTime()

            Catch ex As Exception

                Diagnostics.DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(ResolveLastWriteTime))

                Return Nothing

            End Try

        End Function

    End Class

End Namespace
