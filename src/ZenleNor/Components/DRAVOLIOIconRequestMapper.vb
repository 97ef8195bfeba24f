' Turns list rows, tree nodes, explorer items and file system entries into icon requests that
' carry a path, a display name, an icon object kind and the requested size and DPI. The list and
' tree entry points look at the attached Tag first. An explorer item goes to FromExplorerItem and
' a FileSystemEntry goes to FromFileSystemEntry, and only when neither matches does the request
' fall back to the visible text. Two private resolvers pick the kind. Every path passes sizeDip
' and dpi through unchanged, and a null input never throws but yields an empty Unknown request.
Imports ZenleNor.FileSystem
Imports ZenleNor.Icons

Namespace ZenleNor.Components

    ''' <summary>
    ''' Holds only shared functions, and the private constructor keeps it from being instantiated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOIconRequestMapper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The explorer-item type is tested before FileSystemEntry. A Tag that is neither,
        ''' including Nothing, leads to a request built from the row itself.
        ''' </summary>
        Friend Shared Function FromListItem(item As DRAVOLIOListViewItem,
                                            sizeDip As Single,
                                            dpi As Single) As DRAVOLIOIconRequest

            If item Is Nothing Then
                Return New DRAVOLIOIconRequest(String.Empty, String.Empty, DRAVOLIOIconObjectKind.Unknown, sizeDip, dpi)
            End If

            Dim explorerItem As DRAVOLIOFileExplorerItem = TryCast(item.Tag, DRAVOLIOFileExplorerItem)
            If explorerItem IsNot Nothing Then
                Return FromExplorerItem(explorerItem, sizeDip, dpi)
            End If

            Dim entry As FileSystemEntry = TryCast(item.Tag, FileSystemEntry)
            If entry IsNot Nothing Then
                Return FromFileSystemEntry(entry, sizeDip, dpi)
            End If

            ' This fallback has no path, so the request carries only the row text and a Folder or
            ' File kind taken from IsFolder; Drive, Special and the other kinds can never come
            ' from here.
            Return New DRAVOLIOIconRequest(String.Empty,
                                      item.Text,
                                      If(item.IsFolder, DRAVOLIOIconObjectKind.Folder, DRAVOLIOIconObjectKind.File),
                                      sizeDip,
                                      dpi)
        End Function

        Friend Shared Function FromTreeNode(node As DRAVOLIOTreeNode,
                                            sizeDip As Single,
                                            dpi As Single) As DRAVOLIOIconRequest

            If node Is Nothing Then
                Return New DRAVOLIOIconRequest(String.Empty, String.Empty, DRAVOLIOIconObjectKind.Unknown, sizeDip, dpi)
            End If

            Dim explorerItem As DRAVOLIOFileExplorerItem = TryCast(node.Tag, DRAVOLIOFileExplorerItem)
            If explorerItem IsNot Nothing Then
                Return FromExplorerItem(explorerItem, sizeDip, dpi)
            End If

            Dim entry As FileSystemEntry = TryCast(node.Tag, FileSystemEntry)
            If entry IsNot Nothing Then
                Return FromFileSystemEntry(entry, sizeDip, dpi)
            End If

            ' Unlike the list fallback, the kind here comes from HasChildren: a node with children
            ' maps to Folder and a leaf node maps to File.
            Return New DRAVOLIOIconRequest(String.Empty,
                                      node.Text,
                                      If(node.HasChildren, DRAVOLIOIconObjectKind.Folder, DRAVOLIOIconObjectKind.File),
                                      sizeDip,
                                      dpi)
        End Function

        Friend Shared Function FromExplorerItem(item As DRAVOLIOFileExplorerItem,
                                                sizeDip As Single,
                                                dpi As Single) As DRAVOLIOIconRequest

            If item Is Nothing Then
                Return New DRAVOLIOIconRequest(String.Empty, String.Empty, DRAVOLIOIconObjectKind.Unknown, sizeDip, dpi)
            End If

            ' The path comes from EffectivePath and the name from DisplayName. The kind is
            ' resolved separately so that an explicit IconKind on the item can override what its
            ' location implies.
            Return New DRAVOLIOIconRequest(item.EffectivePath,
                                      item.DisplayName,
                                      ResolveExplorerKind(item),
                                      sizeDip,
                                      dpi)
        End Function

        Friend Shared Function FromFileSystemEntry(entry As FileSystemEntry,
                                                   sizeDip As Single,
                                                   dpi As Single) As DRAVOLIOIconRequest

            If entry Is Nothing Then
                Return New DRAVOLIOIconRequest(String.Empty, String.Empty, DRAVOLIOIconObjectKind.Unknown, sizeDip, dpi)
            End If

            ' FullPath and Name are used as they are, and the kind is a direct translation of
            ' EntryType.
            Return New DRAVOLIOIconRequest(entry.FullPath,
                                      entry.Name,
                                      ResolveEntryKind(entry),
                                      sizeDip,
                                      dpi)
        End Function

        ''' <summary>
        ''' Resolves in three tiers: an IconKind other than Unknown wins, then LocationKind decides
        ''' for its five handled values, then the IsFolder and IsFile flags apply, and Unknown comes
        ''' back only when all three fail. Example: IconKind Unknown with LocationKind DriveRoot
        ''' gives Drive, even when IsFolder is True.
        ''' </summary>
        Private Shared Function ResolveExplorerKind(item As DRAVOLIOFileExplorerItem) As DRAVOLIOIconObjectKind
            If item Is Nothing Then
                Return DRAVOLIOIconObjectKind.Unknown
            End If

            If item.IconKind <> DRAVOLIOIconObjectKind.Unknown Then
                Return item.IconKind
            End If

            ' Any LocationKind outside these five cases falls through to the boolean flags below.
            Select Case item.LocationKind
                Case DRAVOLIOFileExplorerLocationKind.DriveRoot
                    Return DRAVOLIOIconObjectKind.Drive
                Case DRAVOLIOFileExplorerLocationKind.VirtualRoot
                    Return DRAVOLIOIconObjectKind.Computer
                Case DRAVOLIOFileExplorerLocationKind.Folder
                    Return DRAVOLIOIconObjectKind.Folder
                Case DRAVOLIOFileExplorerLocationKind.FileItem
                    Return DRAVOLIOIconObjectKind.File
                Case DRAVOLIOFileExplorerLocationKind.SpecialFolder
                    Return DRAVOLIOIconObjectKind.Special
            End Select

            ' IsFolder is checked before IsFile, so an item that reports both maps to Folder.
            If item.IsFolder Then
                Return DRAVOLIOIconObjectKind.Folder
            End If

            If item.IsFile Then
                Return DRAVOLIOIconObjectKind.File
            End If

            Return DRAVOLIOIconObjectKind.Unknown
        End Function

        ''' <summary>
        ''' Translates each listed FileSystemEntryType to the icon kind of the same meaning. Any
        ''' other value yields Unknown, so a new entry type needs a case here to get its own icon
        ''' kind.
        ''' </summary>
        Private Shared Function ResolveEntryKind(entry As FileSystemEntry) As DRAVOLIOIconObjectKind
            If entry Is Nothing Then
                Return DRAVOLIOIconObjectKind.Unknown
            End If

            Select Case entry.EntryType
                Case FileSystemEntryType.Drive
                    Return DRAVOLIOIconObjectKind.Drive
                Case FileSystemEntryType.Folder
                    Return DRAVOLIOIconObjectKind.Folder
                Case FileSystemEntryType.Special
                    Return DRAVOLIOIconObjectKind.Special
                Case FileSystemEntryType.FileItem
                    Return DRAVOLIOIconObjectKind.File
                Case FileSystemEntryType.Computer
                    Return DRAVOLIOIconObjectKind.Computer
                Case FileSystemEntryType.RecycleBin
                    Return DRAVOLIOIconObjectKind.RecycleBin
                Case FileSystemEntryType.ControlPanel
                    Return DRAVOLIOIconObjectKind.ControlPanel
                Case FileSystemEntryType.Network
                    Return DRAVOLIOIconObjectKind.Network
                Case FileSystemEntryType.UserProfile
                    Return DRAVOLIOIconObjectKind.UserProfile
                Case FileSystemEntryType.Desktop
                    Return DRAVOLIOIconObjectKind.Desktop
                Case FileSystemEntryType.Documents
                    Return DRAVOLIOIconObjectKind.Documents
                Case FileSystemEntryType.Downloads
                    Return DRAVOLIOIconObjectKind.Downloads
            End Select

            Return DRAVOLIOIconObjectKind.Unknown
        End Function

    End Class

End Namespace
