' Builds icon requests (path, display name, object kind, size in DIPs, DPI) from list items, tree
' nodes, explorer items and file system entries. The list and tree entry points read the item's
' Tag: an explorer item wins first, then a file system entry, and otherwise the request falls back
' to the visible text with an empty path. Kind resolution is done by two private helpers, one per
' source type. Nothing is cached or shared, so any method can be called in any order.
Imports JalriRex.FileSystem
Imports JalriRex.Icons

Namespace JalriRex.Components
Friend NotInheritable Class DRAVOLIOIconRequestMapper

    ''' <summary>
    ''' Private constructor: the class is only used through its Shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Size and DPI pass through unchanged to the request; only path, name and kind depend on the
    ''' item.
    ''' </summary>
    Public Shared Function FromListItem(item As DRAVOLIOListViewItem,
                                        sizeDip As Single,
                                        dpi As Single) As DRAVOLIOIconRequest
        ' A null item still yields a request, with empty path and name and kind Unknown, so
        ' callers never receive Nothing.
        If item Is Nothing Then Return New DRAVOLIOIconRequest(String.Empty,
                                                           String.Empty,
                                                           DRAVOLIOIconObjectKind.Unknown,
                                                           sizeDip,
                                                           dpi)

        ' The explorer item type is tried before FileSystemEntry, so a Tag of that type never
        ' reaches the entry path.
        Dim explorerItem As DRAVOLIOFileExplorerItem = TryCast(item.Tag, DRAVOLIOFileExplorerItem)
        If explorerItem IsNot Nothing Then Return FromExplorerItem(explorerItem, sizeDip, dpi)

        Dim entry As FileSystemEntry = TryCast(item.Tag, FileSystemEntry)

        If entry IsNot Nothing Then Return FromFileSystemEntry(entry, sizeDip, dpi)

        ' Fallback for items whose Tag is neither type: no path is known, the kind comes only from
        ' IsFolder, and so it is Folder or File but never Unknown.
        Return New DRAVOLIOIconRequest(String.Empty,
                                  item.Text,
                                  If(item.IsFolder, DRAVOLIOIconObjectKind.Folder, DRAVOLIOIconObjectKind.File),
                                  sizeDip,
                                  dpi)
    End Function

    ''' <summary>
    ''' Same Tag order and null handling as FromListItem, applied to tree nodes.
    ''' </summary>
    Public Shared Function FromTreeNode(node As DRAVOLIOTreeNode,
                                        sizeDip As Single,
                                        dpi As Single) As DRAVOLIOIconRequest
        If node Is Nothing Then Return New DRAVOLIOIconRequest(String.Empty,
                                                          String.Empty,
                                                          DRAVOLIOIconObjectKind.Unknown,
                                                          sizeDip,
                                                          dpi)

        Dim explorerItem As DRAVOLIOFileExplorerItem = TryCast(node.Tag, DRAVOLIOFileExplorerItem)
        If explorerItem IsNot Nothing Then Return FromExplorerItem(explorerItem, sizeDip, dpi)

        Dim entry As FileSystemEntry = TryCast(node.Tag, FileSystemEntry)

        If entry IsNot Nothing Then Return FromFileSystemEntry(entry, sizeDip, dpi)

        ' Here the folder test is HasChildren: a node counts as Folder only while it has child
        ' nodes, otherwise File.
        Return New DRAVOLIOIconRequest(String.Empty,
                                  node.Text,
                                  If(node.HasChildren, DRAVOLIOIconObjectKind.Folder, DRAVOLIOIconObjectKind.File),
                                  sizeDip,
                                  dpi)
    End Function

    ''' <summary>
    ''' Uses EffectivePath and DisplayName for the request, with the kind chosen by
    ''' ResolveExplorerKind.
    ''' </summary>
    Public Shared Function FromExplorerItem(item As DRAVOLIOFileExplorerItem,
                                            sizeDip As Single,
                                            dpi As Single) As DRAVOLIOIconRequest
        If item Is Nothing Then Return New DRAVOLIOIconRequest(String.Empty,
                                                          String.Empty,
                                                          DRAVOLIOIconObjectKind.Unknown,
                                                          sizeDip,
                                                          dpi)

        Return New DRAVOLIOIconRequest(
            item.EffectivePath,
            item.DisplayName,
            ResolveExplorerKind(item),
            sizeDip,
            dpi
        )
    End Function

    ''' <summary>
    ''' Uses FullPath and Name, with the kind mapped from EntryType by ResolveEntryKind.
    ''' </summary>
    Public Shared Function FromFileSystemEntry(entry As FileSystemEntry,
                                               sizeDip As Single,
                                               dpi As Single) As DRAVOLIOIconRequest
        If entry Is Nothing Then Return New DRAVOLIOIconRequest(String.Empty,
                                                           String.Empty,
                                                           DRAVOLIOIconObjectKind.Unknown,
                                                           sizeDip,
                                                           dpi)

        Return New DRAVOLIOIconRequest(
            entry.FullPath,
            entry.Name,
            ResolveEntryKind(entry),
            sizeDip,
            dpi
        )
    End Function

    ''' <summary>
    ''' Priority is explicit IconKind, then LocationKind, then the IsFolder/IsFile flags; for
    ''' example IconKind Drive is returned even when LocationKind is Folder.
    ''' </summary>
    Private Shared Function ResolveExplorerKind(item As DRAVOLIOFileExplorerItem) As DRAVOLIOIconObjectKind
        If item Is Nothing Then Return DRAVOLIOIconObjectKind.Unknown
        If item.IconKind <> DRAVOLIOIconObjectKind.Unknown Then Return item.IconKind

        ' LocationKind values without a case here fall through to the flag checks below.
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

        ' IsFolder is tested before IsFile, so an item with both flags set resolves to Folder.
        If item.IsFolder Then Return DRAVOLIOIconObjectKind.Folder
        If item.IsFile Then Return DRAVOLIOIconObjectKind.File

        Return DRAVOLIOIconObjectKind.Unknown
    End Function

    ''' <summary>
    ''' One-to-one mapping from entry type to icon kind; the null check keeps the helper usable on
    ''' its own.
    ''' </summary>
    Private Shared Function ResolveEntryKind(entry As FileSystemEntry) As DRAVOLIOIconObjectKind
        If entry Is Nothing Then Return DRAVOLIOIconObjectKind.Unknown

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

        ' Any entry type without a case above maps to Unknown.
        Return DRAVOLIOIconObjectKind.Unknown
    End Function

End Class
End Namespace
