' Keeps an in-memory tree of explorer items and mirrors it into two views: a tree that shows only
' folders, and a details list that shows the current folder's children. Children are loaded lazily
' the first time a folder is needed, from one of three sources: the file-system provider, the
' shell namespace, or the computer-root builder. Every navigation path ends in
' NavigateToFolderInternal, which records history, loads children, refills the list and selects
' the matching tree node. The current folder, the two node/item maps, the search text and the sort
' state are shared by all the population steps. Roots added through AddRoot or AddRootFolder stay
' invisible until RebuildFromModel runs.
Imports JalriRex.FileSystem
Imports JalriRex.General
Imports JalriRex.Platform
Imports JalriRex.Diagnostics
Imports JalriRex.Icons

Namespace JalriRex.Components

    ''' <summary>
    ''' Coordinates the displayed File Explorer model between <see cref="DRAVOLIOTreeView"/> and <see cref="DRAVOLIOListView"/>.
    ''' 
    ''' This coordinator is intentionally logic-oriented:
    ''' - Owns the in-memory <see cref="DRAVOLIOFileExplorerItem"/> model and loading rules
    ''' - Builds tree nodes with a 1:1 mapping to models for predictable navigation
    ''' - Populates DRAVOLIOListView in Details mode (name/type/size/date modified columns)
    ''' - Maintains back/forward/up + refresh navigation state
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerCoordinator

        ''' <summary>
        ''' Target for folder nodes; RebuildTree and RefreshTreeNodeChildren are the only places
        ''' that put nodes into it.
        ''' </summary>
        Private ReadOnly _tree As DRAVOLIOTreeView
        ''' <summary>
        ''' Details list, filled only by PopulateListFromCurrentFolder. Its four columns are created
        ''' once in the constructor.
        ''' </summary>
        Private ReadOnly _list As DRAVOLIOListView

        ''' <summary>
        ''' Top-level items, in insertion order. Non-folder roots are kept here but never get a tree
        ''' node. The first folder root is where EnsureCurrentFolderValid falls back.
        ''' </summary>
        Private ReadOnly _roots As New List(Of DRAVOLIOFileExplorerItem)

        ''' <summary>
        ''' Resolves a selected tree node back to its model in TryHandleTreeSelectionChanged. It is
        ''' cleared and refilled together with _itemToTreeNode, so both always describe the same set
        ''' of nodes.
        ''' </summary>
        Private ReadOnly _treeNodeMap As New Dictionary(Of DRAVOLIOTreeNode, DRAVOLIOFileExplorerItem)
        ''' <summary>
        ''' Reverse lookup used to select the current folder's node and to refresh one node's
        ''' children in place. A missing entry makes RefreshTreeNodeChildren fall back to a full
        ''' RebuildTree.
        ''' </summary>
        Private ReadOnly _itemToTreeNode As New Dictionary(Of DRAVOLIOFileExplorerItem, DRAVOLIOTreeNode)

        ''' <summary>
        ''' Back/forward stack of previously visited folders. NavigateToFolderInternal writes to it
        ''' when recordHistory is True; GoBack and GoForward read from it.
        ''' </summary>
        Private ReadOnly _history As New DRAVOLIONavigationHistory(Of DRAVOLIOFileExplorerItem)(
            Function(item) item Is Nothing
        )
        ''' <summary>
        ''' Used only by LoadShellNamespaceChildren, for folders reached through a shell: path
        ''' rather than a file-system path.
        ''' </summary>
        Private ReadOnly _shellChildrenProvider As WindowsShellNamespaceChildrenProvider

        ''' <summary>
        ''' Either injected or a LocalFileSystemProvider. Both the computer-root builder and the
        ''' children loader are built over this same instance.
        ''' </summary>
        Private ReadOnly _fileSystemProvider As IFileSystemProvider
        Private ReadOnly _computerRootBuilder As FileSystemComputerRootBuilder
        Private ReadOnly _childrenLoader As FileSystemEntryChildrenLoader
        ''' <summary>
        ''' True only while the model came from LoadDefaultComputerRoot. RefreshCurrentFolder uses
        ''' it to decide whether a virtual folder is refreshed by regenerating the Computer root or
        ''' by re-rendering the existing model.
        ''' </summary>
        Private _usesDefaultComputerRoot As Boolean = False

        ''' <summary>
        ''' Folder whose children the list shows. It is Nothing until a root is added, and it is
        ''' reset by ClearExplorerItems.
        ''' </summary>
        Private _currentFolder As DRAVOLIOFileExplorerItem = Nothing
        ''' <summary>
        ''' Held already trimmed, because SetSearchQuery trims before storing and compares ordinally
        ''' to detect changes.
        ''' </summary>
        Private _searchQuery As String = String.Empty
        ''' <summary>
        ''' Indexes match the column order built in EnsureExplorerColumns: 0 name, 1 type, 2 size, 3
        ''' date modified. The default is name, ascending.
        ''' </summary>
        Private _sortColumnIndex As Integer = 0
        Private _sortDirection As DRAVOLIOListViewSortDirection = DRAVOLIOListViewSortDirection.Ascending

        ''' <summary>
        ''' Convenience overload that reads from the local file system.
        ''' </summary>
        Friend Sub New(tree As DRAVOLIOTreeView, list As DRAVOLIOListView)
            Me.New(tree, list, New LocalFileSystemProvider())
        End Sub

        ''' <summary>
        ''' Both views are required; a Nothing provider falls back to the local one. The list's
        ''' existing columns are replaced here, so the list should not be configured with other
        ''' columns before construction.
        ''' </summary>
        Friend Sub New(tree As DRAVOLIOTreeView, list As DRAVOLIOListView, provider As IFileSystemProvider)
            If tree Is Nothing Then Throw New ArgumentNullException(NameOf(tree))
            If list Is Nothing Then Throw New ArgumentNullException(NameOf(list))

            _tree = tree
            _list = list

            _fileSystemProvider = If(provider, New LocalFileSystemProvider())
            _computerRootBuilder = New FileSystemComputerRootBuilder(_fileSystemProvider)
            _childrenLoader = New FileSystemEntryChildrenLoader(_fileSystemProvider)
            _shellChildrenProvider = New WindowsShellNamespaceChildrenProvider()
            EnsureExplorerColumns()
        End Sub

        ''' <summary>
        ''' Fills a shell-namespace folder such as Control Panel, Recycle Bin or Network from the
        ''' shell provider instead of the file-system loader. Its children are marked as special
        ''' folders and loaded lazily in turn.
        ''' </summary>
        Private Sub LoadShellNamespaceChildren(folder As DRAVOLIOFileExplorerItem)
            If folder Is Nothing Then Return

            ' Cleared first so repeated loads replace the children rather than append duplicates.
            folder.ClearChildren()

            Dim shellPath As String = folder.EffectivePath

            ' With no usable EffectivePath, a fixed shell: path is chosen from the folder's
            ' IconKind. Any other kind leaves the path empty.
            If String.IsNullOrWhiteSpace(shellPath) Then
                Select Case folder.IconKind
                    Case DRAVOLIOIconObjectKind.ControlPanel
                        shellPath = "shell:::{26EE0668-A00A-44D7-9371-BEB064C98683}"
                    Case DRAVOLIOIconObjectKind.RecycleBin
                        shellPath = "shell:::{645FF040-5081-101B-9F08-00AA002F954E}"
                    Case DRAVOLIOIconObjectKind.Network
                        shellPath = "shell:::{F02C1A0D-BE21-4350-88B0-7367FC96EF3C}"
                    Case Else
                        shellPath = String.Empty
                End Select
            End If

            ' No path to query: the folder is still marked loaded, so EnsureFolderChildrenLoaded
            ' will not retry it, and it stays empty.
            If String.IsNullOrWhiteSpace(shellPath) Then
                folder.ChildrenLoaded = True
                Return
            End If

            Dim entries As List(Of FileSystemEntry) = _shellChildrenProvider.GetChildren(shellPath)
            For Each child In entries
                Dim item As DRAVOLIOFileExplorerItem = DRAVOLIOFileExplorerItemMapper.FromFileSystemEntry(child)
                If item Is Nothing Then Continue For

                ' Every shell child is tagged SpecialFolder whatever the mapper set. As a result
                ' GetTypeText reports "Special Folder" for these children, including non-folders.
                item.LocationKind = DRAVOLIOFileExplorerLocationKind.SpecialFolder
                item.CanHaveChildren = item.IsFolder
                ' Non-folder children are marked loaded so nothing ever tries to expand them.
                item.ChildrenLoaded = Not item.IsFolder
                folder.AddChild(item)
            Next

            folder.ChildrenLoaded = True
            ' Updates only this folder's tree node when one exists; otherwise the whole tree is
            ' rebuilt.
            RefreshTreeNodeChildren(folder)
        End Sub

        Friend ReadOnly Property SortColumnIndex As Integer
            Get
                Return _sortColumnIndex
            End Get
        End Property

        Friend ReadOnly Property SortDirection As DRAVOLIOListViewSortDirection
            Get
                Return _sortDirection
            End Get
        End Property

        Friend ReadOnly Property CurrentFolder As DRAVOLIOFileExplorerItem
            Get
                Return _currentFolder
            End Get
        End Property

        ''' <summary>
        ''' Canonical form meant for comparison and path building, as opposed to CurrentDisplayPath,
        ''' which is meant for showing.
        ''' </summary>
        Friend ReadOnly Property CurrentPath As String
            Get
                If _currentFolder Is Nothing Then Return String.Empty
                Return _currentFolder.BuildCanonicalPath()
            End Get
        End Property

        ''' <summary>
        ''' Fallback order is FullPath, then ParsingPath, then DisplayName. For the Computer root,
        ''' FullPath is empty and ParsingPath is "Computer", so it shows "Computer".
        ''' </summary>
        Friend ReadOnly Property CurrentDisplayPath As String
            Get
                If _currentFolder Is Nothing Then Return String.Empty

                If Not String.IsNullOrWhiteSpace(_currentFolder.FullPath) Then
                    Return _currentFolder.FullPath
                End If

                If Not String.IsNullOrWhiteSpace(_currentFolder.ParsingPath) Then
                    Return _currentFolder.ParsingPath
                End If

                Return _currentFolder.DisplayName
            End Get
        End Property

        ''' <summary>
        ''' False at any root, because roots have no Parent.
        ''' </summary>
        Friend ReadOnly Property CanNavigateUp As Boolean
            Get
                Return _currentFolder IsNot Nothing AndAlso _currentFolder.Parent IsNot Nothing
            End Get
        End Property

        Friend ReadOnly Property CanGoBack As Boolean
            Get
                Return _history.CanGoBack
            End Get
        End Property

        Friend ReadOnly Property CanGoForward As Boolean
            Get
                Return _history.CanGoForward
            End Get
        End Property

        Friend ReadOnly Property SearchQuery As String
            Get
                Return _searchQuery
            End Get
        End Property

        Friend ReadOnly Property SelectedItem As DRAVOLIOFileExplorerItem
            Get
                Return GetSelectedListModel()
            End Get
        End Property

        ''' <summary>
        ''' The list exposes a single SelectedItem, so this contains at most one model and is empty
        ''' when nothing is selected.
        ''' </summary>
        Friend ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem)
            Get
                Dim items As New List(Of DRAVOLIOFileExplorerItem)()
                Dim item As DRAVOLIOFileExplorerItem = GetSelectedListModel()
                If item IsNot Nothing Then items.Add(item)
                Return items
            End Get
        End Property

        ''' <summary>
        ''' Returns False and leaves everything unchanged for a negative column, a None direction,
        ''' or the current column and direction. Indexes above 3 are accepted and sort by name. When
        ''' it returns True, the list is refilled.
        ''' </summary>
        Friend Function SetSort(columnIndex As Integer, direction As DRAVOLIOListViewSortDirection) As Boolean
            If columnIndex < 0 Then Return False
            If direction = DRAVOLIOListViewSortDirection.None Then Return False

            If _sortColumnIndex = columnIndex AndAlso _sortDirection = direction Then
                Return False
            End If

            _sortColumnIndex = columnIndex
            _sortDirection = direction

            PopulateListFromCurrentFolder()

            Return True
        End Function

        ''' <summary>
        ''' Resets the model, both maps, history, search and the default-root flag. Exceptions from
        ''' clearing the views are swallowed so the model reset always completes.
        ''' </summary>
        Friend Sub ClearExplorerItems()
            _roots.Clear()
            _treeNodeMap.Clear()
            _itemToTreeNode.Clear()
            _history.Clear()
            _currentFolder = Nothing
            _searchQuery = String.Empty
            _usesDefaultComputerRoot = False

            Try
                _tree.ClearNodes()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "ClearExplorerItems")
            End Try

            Try
                _list.ClearItems()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "ClearExplorerItems")
            End Try
        End Sub

        ''' <summary>
        ''' Add a root folder to the model. The coordinator builds tree nodes for folders and mirrors children lists.
        ''' </summary>
        Friend Function AddRootFolder(name As String) As DRAVOLIOFileExplorerItem
            ' The new folder is marked loaded, so it is never queried from the provider; its
            ' children come only through AddChild. It becomes current only if nothing was current,
            ' and nothing is shown until RebuildFromModel.
            Dim folder As New DRAVOLIOFileExplorerItem(name, DRAVOLIOFileExplorerItemKind.Folder) With {
                .DisplayName = If(name, String.Empty),
                .LocationKind = DRAVOLIOFileExplorerLocationKind.Folder,
                .CanHaveChildren = True,
                .ChildrenLoaded = True
            }
            _roots.Add(folder)

            If _currentFolder Is Nothing Then
                _currentFolder = folder
            End If

            Return folder
        End Function

        ''' <summary>
        ''' Ignores Nothing. A missing LocationKind is derived from IsFolder. Only a folder root can
        ''' become current, and nothing is redrawn until RebuildFromModel.
        ''' </summary>
        Friend Sub AddRoot(root As DRAVOLIOFileExplorerItem)
            If root Is Nothing Then Return

            If root.LocationKind = DRAVOLIOFileExplorerLocationKind.None Then
                root.LocationKind = If(root.IsFolder, DRAVOLIOFileExplorerLocationKind.Folder, DRAVOLIOFileExplorerLocationKind.FileItem)
            End If

            _roots.Add(root)

            If _currentFolder Is Nothing AndAlso root.IsFolder Then
                _currentFolder = root
            End If
        End Sub

        Friend Sub LoadDefaultComputerRoot()
            ' ClearExplorerItems resets _usesDefaultComputerRoot to False, so the flag must be set
            ' after this call, not before.
            ClearExplorerItems()

            _usesDefaultComputerRoot = True

            Dim computerRoot As DRAVOLIOFileExplorerItem = BuildComputerRootItem(True, True)
            ' Because the clear left _currentFolder as Nothing, AddRoot makes the new Computer
            ' root the current folder.
            AddRoot(computerRoot)
            RebuildFromModel()
        End Sub

        ''' <summary>
        ''' Rebuild the tree + list view from the current model.
        ''' This is intentionally a full rebuild for deterministic behavior after bulk model edits.
        ''' </summary>
        Friend Sub RebuildFromModel()
            EnsureCurrentFolderValid()
            EnsureFolderChildrenLoaded(_currentFolder)
            RebuildTree()
            PopulateListFromCurrentFolder()
            SyncTreeSelectionToCurrentFolder()
        End Sub

        Friend Function NavigateToFolder(folder As DRAVOLIOFileExplorerItem) As Boolean
            Return NavigateToFolderInternal(folder, True, True)
        End Function

        ''' <summary>
        ''' Moving up counts as a new navigation, so the folder being left is pushed onto history.
        ''' </summary>
        Friend Function NavigateUp() As Boolean
            If Not CanNavigateUp Then Return False
            Return NavigateToFolderInternal(_currentFolder.Parent, True, True)
        End Function

        ''' <summary>
        ''' Uses recordHistory False so moving back does not push a new entry. It returns False when
        ''' there is no earlier entry, or when that entry is not a folder or is already current.
        ''' </summary>
        Friend Function GoBack() As Boolean
            Dim previous As DRAVOLIOFileExplorerItem = Nothing
            If Not _history.TryMoveBack(_currentFolder, previous) Then
                Return False
            End If

            Return NavigateToFolderInternal(previous, False, True)
        End Function

        ''' <summary>
        ''' Mirror of GoBack, using the forward side of the history.
        ''' </summary>
        Friend Function GoForward() As Boolean
            Dim [next] As DRAVOLIOFileExplorerItem = Nothing
            If Not _history.TryMoveForward(_currentFolder, [next]) Then
                Return False
            End If

            Return NavigateToFolderInternal([next], False, True)
        End Function

        ''' <summary>
        ''' Virtual folders have no provider path to reload. Under the default root, the whole
        ''' Computer model is regenerated, which also clears history and the search and makes the
        ''' new Computer root current.
        ''' </summary>
        Friend Function RefreshCurrentFolder() As Boolean
            If _currentFolder Is Nothing Then Return False

            If _currentFolder.IsVirtual Then
                If _usesDefaultComputerRoot Then
                    LoadDefaultComputerRoot()
                Else
                    RebuildFromModel()
                End If

                Return True
            End If

            ' Dropping the children and the loaded flag forces EnsureFolderChildrenLoaded to query
            ' the provider again instead of returning early.
            _currentFolder.ClearChildren()
            _currentFolder.ChildrenLoaded = False
            EnsureFolderChildrenLoaded(_currentFolder)
            ' A full rebuild is used because the old tree nodes still refer to the child items
            ' that were just discarded.
            RebuildTree()
            PopulateListFromCurrentFolder()
            SyncTreeSelectionToCurrentFolder()
            Return True
        End Function

        ''' <summary>
        ''' Nothing becomes empty and the text is trimmed, so "  a " and "a" count as equal. The
        ''' comparison is ordinal, so a change in case alone still refills the list. Returns True
        ''' only when the stored query changed.
        ''' </summary>
        Friend Function SetSearchQuery(query As String) As Boolean
            Dim value As String = If(query, String.Empty).Trim()
            If String.Equals(_searchQuery, value, StringComparison.Ordinal) Then
                Return False
            End If

            _searchQuery = value
            PopulateListFromCurrentFolder()
            Return True
        End Function

        ''' <summary>
        ''' Ignores nodes that are not in _treeNodeMap and items that are not folders. Reselecting
        ''' the current folder returns False through NavigateToFolderInternal, without adding a
        ''' history entry.
        ''' </summary>
        Friend Function TryHandleTreeSelectionChanged() As Boolean
            Dim treeNode As DRAVOLIOTreeNode = _tree.SelectedNode
            If treeNode Is Nothing Then Return False

            Dim item As DRAVOLIOFileExplorerItem = Nothing
            If Not _treeNodeMap.TryGetValue(treeNode, item) Then Return False
            If item Is Nothing Then Return False
            If Not item.IsFolder Then Return False

            Return NavigateToFolderInternal(item, True, True)
        End Function

        ''' <summary>
        ''' Group header rows and any row whose Tag is not a DRAVOLIOFileExplorerItem produce
        ''' Nothing.
        ''' </summary>
        Friend Function GetSelectedListModel() As DRAVOLIOFileExplorerItem
            Dim item As DRAVOLIOListViewItem = _list.SelectedItem
            If item Is Nothing Then Return Nothing
            Return TryCast(item.Tag, DRAVOLIOFileExplorerItem)
        End Function

        ''' <summary>
        ''' Walks Parent links from the current folder, then reverses, so the result is root first.
        ''' For example, Computer &gt; C:\ &gt; Users yields [Computer, C:\, Users]. An empty list
        ''' means there is no current folder.
        ''' </summary>
        Friend Function BuildCurrentPathChain() As List(Of DRAVOLIOFileExplorerItem)
            Dim chain As New List(Of DRAVOLIOFileExplorerItem)()
            Dim item As DRAVOLIOFileExplorerItem = _currentFolder

            While item IsNot Nothing
                chain.Add(item)
                item = item.Parent
            End While

            chain.Reverse()
            Return chain
        End Function

        Friend Function BuildPathString(item As DRAVOLIOFileExplorerItem) As String
            If item Is Nothing Then Return String.Empty
            Return item.BuildCanonicalPath()
        End Function

        ''' <summary>
        ''' Builds a virtual "Computer" folder whose children are created immediately, hence
        ''' ChildrenLoaded = True. Special-folder and drive children are left unloaded so their
        ''' contents are fetched only when navigated to.
        ''' </summary>
        Private Function BuildComputerRootItem(includeSpecialFolders As Boolean, includeDrives As Boolean) As DRAVOLIOFileExplorerItem
            Dim computerRoot As New DRAVOLIOFileExplorerItem("Computer", DRAVOLIOFileExplorerItemKind.Folder) With {
                .DisplayName = "Computer",
                .LocationKind = DRAVOLIOFileExplorerLocationKind.VirtualRoot,
                .IsVirtual = True,
                .CanHaveChildren = True,
                .FullPath = String.Empty,
                .ParsingPath = "Computer",
                .ChildrenLoaded = True
            }

            Dim children As List(Of FileSystemEntry) = _computerRootBuilder.BuildChildren(includeSpecialFolders, includeDrives)
            For Each childEntry In children
                Dim child As DRAVOLIOFileExplorerItem = DRAVOLIOFileExplorerItemMapper.FromFileSystemEntry(childEntry)
                If child Is Nothing Then Continue For

                If child.LocationKind = DRAVOLIOFileExplorerLocationKind.SpecialFolder OrElse
                   child.LocationKind = DRAVOLIOFileExplorerLocationKind.DriveRoot Then
                    child.CanHaveChildren = True
                    child.ChildrenLoaded = False
                End If

                computerRoot.AddChild(child)
            Next

            Return computerRoot
        End Function

        ''' <summary>
        ''' The column order here fixes the indexes used by CompareItems and by the sub-item order
        ''' in CreateListViewItem. Reordering the columns requires changing both.
        ''' </summary>
        Private Sub EnsureExplorerColumns()
            _list.ClearColumns()
            _list.ViewMode = DRAVOLIOListViewMode.Details

            Dim nameColumn As DRAVOLIOListViewColumn = _list.AddColumn("Name", 220.0F)
            nameColumn.MinWidthDip = 140.0F
            ' Only the Name column has a fill weight, so it absorbs the extra width when the list
            ' is wider than the column total.
            nameColumn.FillWeight = 1.0F
            nameColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Left

            Dim typeColumn As DRAVOLIOListViewColumn = _list.AddColumn("Type", 130.0F)
            typeColumn.MinWidthDip = 90.0F
            typeColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Left

            Dim sizeColumn As DRAVOLIOListViewColumn = _list.AddColumn("Size", 90.0F)
            sizeColumn.MinWidthDip = 70.0F
            ' Right-aligned so that size values line up at their unit suffix.
            sizeColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Right

            Dim modifiedColumn As DRAVOLIOListViewColumn = _list.AddColumn("Date modified", 150.0F)
            modifiedColumn.MinWidthDip = 110.0F
            modifiedColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Left
        End Sub

        ''' <summary>
        ''' Keeps a valid current folder; otherwise switches to the first folder root. With no
        ''' folder root, the current folder stays as it was, possibly Nothing.
        ''' </summary>
        Private Sub EnsureCurrentFolderValid()
            If _currentFolder IsNot Nothing AndAlso _currentFolder.IsFolder Then
                Return
            End If

            For Each root In _roots
                If root IsNot Nothing AndAlso root.IsFolder Then
                    _currentFolder = root
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Decides where a folder's children come from. Computer-like or virtual-root folders go to
        ''' the shell loader when their icon is a shell kind, and to LoadComputerChildren otherwise.
        ''' Any other virtual folder is left as is. Everything else is read through the provider.
        ''' Already-loaded folders and non-folders return immediately.
        ''' </summary>
        Private Sub EnsureFolderChildrenLoaded(folder As DRAVOLIOFileExplorerItem)
            If folder Is Nothing Then Return
            If Not folder.IsFolder Then Return
            If folder.ChildrenLoaded Then Return

            If folder.IconKind = DRAVOLIOIconObjectKind.Computer OrElse
               folder.LocationKind = DRAVOLIOFileExplorerLocationKind.VirtualRoot Then

                If folder.IconKind = DRAVOLIOIconObjectKind.ControlPanel OrElse
                   folder.IconKind = DRAVOLIOIconObjectKind.RecycleBin OrElse
                   folder.IconKind = DRAVOLIOIconObjectKind.Network Then

                    LoadShellNamespaceChildren(folder)
                    Return
                End If

                LoadComputerChildren(folder)
                Return
            End If

            If folder.IsVirtual Then Return

            Dim model As FileSystemEntry = DRAVOLIOFileExplorerItemMapper.ToFileSystemEntry(folder)
            ' The folder is converted back to a provider entry so the loader knows which directory
            ' to read.
            Dim children As List(Of FileSystemEntry) = _childrenLoader.GetChildren(model, False)

            ' Children are replaced rather than appended, so an unexpected second load cannot
            ' produce duplicates.
            folder.ClearChildren()

            For Each childEntry In children
                Dim child As DRAVOLIOFileExplorerItem = DRAVOLIOFileExplorerItemMapper.FromFileSystemEntry(childEntry)
                If child Is Nothing Then Continue For
                folder.AddChild(child)
            Next

            folder.ChildrenLoaded = True
            RefreshTreeNodeChildren(folder)
        End Sub

        ''' <summary>
        ''' Regenerates the same entries the Computer root is built from. Entries of type Computer
        ''' are skipped so the folder does not list itself. Folder children are marked unloaded so
        ''' they load lazily.
        ''' </summary>
        Private Sub LoadComputerChildren(folder As DRAVOLIOFileExplorerItem)
            If folder Is Nothing Then Return

            folder.ClearChildren()

            Dim children As List(Of FileSystemEntry) = _computerRootBuilder.BuildChildren(True, True)

            For Each childEntry In children
                If childEntry Is Nothing Then Continue For
                If childEntry.EntryType = FileSystemEntryType.Computer Then Continue For

                Dim child As DRAVOLIOFileExplorerItem = DRAVOLIOFileExplorerItemMapper.FromFileSystemEntry(childEntry)
                If child Is Nothing Then Continue For

                If child.IsFolder Then
                    child.CanHaveChildren = True
                    child.ChildrenLoaded = False
                End If

                folder.AddChild(child)
            Next

            folder.ChildrenLoaded = True
            RefreshTreeNodeChildren(folder)
        End Sub

        ''' <summary>
        ''' Both maps are cleared with the nodes so that no stale node remains resolvable. A failure
        ''' in ClearNodes is swallowed and the rebuild continues.
        ''' </summary>
        Private Sub RebuildTree()
            _treeNodeMap.Clear()
            _itemToTreeNode.Clear()

            Try
                _tree.ClearNodes()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "RebuildTree")
            End Try

            For Each root In _roots
                If root Is Nothing Then Continue For
                If Not root.IsFolder Then Continue For

                Dim treeNode As DRAVOLIOTreeNode = BuildTreeNodeRecursive(root)
                If treeNode IsNot Nothing Then
                    _tree.AddRoot(treeNode)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Registers each node in both maps and recurses only through children already in the
        ''' model. A folder that is not yet loaded therefore shows as a leaf until its children are
        ''' loaded. Labels fall back from DisplayName to the canonical path, then to "(Unnamed)".
        ''' </summary>
        Private Function BuildTreeNodeRecursive(item As DRAVOLIOFileExplorerItem) As DRAVOLIOTreeNode
            If item Is Nothing Then Return Nothing
            If Not item.IsFolder Then Return Nothing

            Dim text As String = item.DisplayName
            If String.IsNullOrWhiteSpace(text) Then text = item.BuildCanonicalPath()
            If String.IsNullOrWhiteSpace(text) Then text = "(Unnamed)"

            Dim node As New DRAVOLIOTreeNode(text)
            node.Tag = item

            _treeNodeMap(node) = item
            _itemToTreeNode(item) = node

            If item.Children IsNot Nothing AndAlso item.Children.Count > 0 Then
                For Each child In item.Children
                    If child Is Nothing Then Continue For
                    If Not child.IsFolder Then Continue For

                    Dim childNode As DRAVOLIOTreeNode = BuildTreeNodeRecursive(child)
                    If childNode IsNot Nothing Then
                        node.AddChild(childNode)
                    End If
                Next
            End If

            Return node
        End Function

        ''' <summary>
        ''' The pipeline is clear, filter, sort, then either grouped or flat output. It always
        ''' clears first, so a missing or non-folder current folder leaves the list empty. Because
        ''' sorting happens before grouping, each group keeps the chosen sort order.
        ''' </summary>
        Private Sub PopulateListFromCurrentFolder()
            _list.ClearItems()

            If _currentFolder Is Nothing Then Return
            If Not _currentFolder.IsFolder Then Return
            If _currentFolder.Children Is Nothing Then Return

            Dim filteredItems As New List(Of DRAVOLIOFileExplorerItem)()

            For Each item In _currentFolder.Children
                If item Is Nothing Then Continue For
                If Not MatchesSearch(item) Then Continue For
                filteredItems.Add(item)
            Next

            SortItems(filteredItems)

            ' Computer-like folders are shown in titled groups instead of a flat list.
            If _currentFolder.LocationKind = DRAVOLIOFileExplorerLocationKind.VirtualRoot OrElse
               _currentFolder.IconKind = DRAVOLIOIconObjectKind.Computer Then

                PopulateComputerRootGroups(filteredItems)
            Else
                For Each item In filteredItems
                    _list.AddItem(CreateListViewItem(item))
                Next
            End If

            ' The sort indicator is pushed every time, so the header always reflects
            ' _sortColumnIndex and _sortDirection, even when the list is empty.
            _list.SetSortState(_sortColumnIndex, _sortDirection)
        End Sub

        ''' <summary>
        ''' Sorts items into buckets where the first matching test wins: Computer icon, quick-access
        ''' icon, DriveRoot location, shell system icon, then everything else. For example, a
        ''' DriveRoot item with a Computer icon lands under "This PC". Groups come out in a fixed
        ''' order, and empty groups are omitted.
        ''' </summary>
        Private Sub PopulateComputerRootGroups(items As List(Of DRAVOLIOFileExplorerItem))
            If items Is Nothing Then Return

            Dim thisPcItems As New List(Of DRAVOLIOFileExplorerItem)()
            Dim quickAccessItems As New List(Of DRAVOLIOFileExplorerItem)()
            Dim drives As New List(Of DRAVOLIOFileExplorerItem)()
            Dim systemItems As New List(Of DRAVOLIOFileExplorerItem)()
            Dim otherItems As New List(Of DRAVOLIOFileExplorerItem)()

            For Each item In items
                If item Is Nothing Then Continue For

                If item.IconKind = DRAVOLIOIconObjectKind.Computer Then
                    thisPcItems.Add(item)
                ElseIf IsQuickAccessItem(item) Then
                    quickAccessItems.Add(item)
                ElseIf item.LocationKind = DRAVOLIOFileExplorerLocationKind.DriveRoot Then
                    drives.Add(item)
                ElseIf IsSystemShellItem(item) Then
                    systemItems.Add(item)
                Else
                    otherItems.Add(item)
                End If
            Next

            AddListGroup("This PC", thisPcItems)
            AddListGroup("Quick access", quickAccessItems)
            AddListGroup("Drives", drives)
            AddListGroup("System locations", systemItems)
            AddListGroup("Other", otherItems)
        End Sub

        ''' <summary>
        ''' A header row is added only when the group has at least one item, followed by the items
        ''' in the order received.
        ''' </summary>
        Private Sub AddListGroup(title As String, items As List(Of DRAVOLIOFileExplorerItem))
            If items Is Nothing OrElse items.Count = 0 Then Return

            _list.AddItem(DRAVOLIOListViewItem.CreateGroupHeader(title))

            For Each item As DRAVOLIOFileExplorerItem In items
                If item Is Nothing Then Continue For
                _list.AddItem(CreateListViewItem(item))
            Next
        End Sub

        ''' <summary>
        ''' The Tag holds the model so GetSelectedListModel can recover it. The item must not be
        ''' Nothing, because IsFolder is read directly; all callers filter out Nothing first.
        ''' </summary>
        Private Shared Function CreateListViewItem(item As DRAVOLIOFileExplorerItem) As DRAVOLIOListViewItem
            Dim listItem As New DRAVOLIOListViewItem(GetListPrimaryText(item)) With {
                .Tag = item,
                .IsFolder = item.IsFolder,
                .Enabled = True
            }

            ' Order is Type, Size, Date modified, matching columns 1 to 3 built in
            ' EnsureExplorerColumns.
            listItem.SetSubItems(New String() {
                GetTypeText(item),
                GetSizeText(item),
                GetDateModifiedText(item)
            })

            Return listItem
        End Function

        Private Sub SortItems(items As List(Of DRAVOLIOFileExplorerItem))
            If items Is Nothing OrElse items.Count <= 1 Then Return
            items.Sort(AddressOf CompareItems)
        End Sub

        ''' <summary>
        ''' Nothing sorts first, and folders always come before files. These early returns happen
        ''' before the direction is applied, so descending order still keeps folders on top. Only
        ''' the column comparison is inverted.
        ''' </summary>
        Private Function CompareItems(a As DRAVOLIOFileExplorerItem, b As DRAVOLIOFileExplorerItem) As Integer
            If a Is Nothing AndAlso b Is Nothing Then Return 0
            If a Is Nothing Then Return -1
            If b Is Nothing Then Return 1

            If a.IsFolder AndAlso Not b.IsFolder Then
                Return -1
            End If

            If Not a.IsFolder AndAlso b.IsFolder Then
                Return 1
            End If

            Dim result As Integer = 0

            Select Case _sortColumnIndex
                Case 0
                    result = StringComparer.OrdinalIgnoreCase.Compare(GetListPrimaryText(a), GetListPrimaryText(b))
                Case 1
                    result = StringComparer.OrdinalIgnoreCase.Compare(GetTypeText(a), GetTypeText(b))
                Case 2
                    ' Size is compared for folders too, even though GetSizeText hides folder
                    ' sizes.
                    result = CompareNullableLong(a.SizeBytes, b.SizeBytes)
                Case 3
                    result = CompareNullableDate(a.LastWriteTime, b.LastWriteTime)
                Case Else
                    result = StringComparer.OrdinalIgnoreCase.Compare(GetListPrimaryText(a), GetListPrimaryText(b))
            End Select

            If _sortDirection = DRAVOLIOListViewSortDirection.Descending Then
                result = -result
            End If

            Return result
        End Function

        ''' <summary>
        ''' A missing value counts as smaller than any value. In ascending order, items without a
        ''' size come first; in descending order they come last.
        ''' </summary>
        Private Shared Function CompareNullableLong(a As Long?, b As Long?) As Integer
            If a.HasValue AndAlso b.HasValue Then Return a.Value.CompareTo(b.Value)
            If a.HasValue Then Return 1
            If b.HasValue Then Return -1
            Return 0
        End Function

        ''' <summary>
        ''' Same ordering as CompareNullableLong: an unknown modification time sorts below every
        ''' known one.
        ''' </summary>
        Private Shared Function CompareNullableDate(a As Date?, b As Date?) As Integer
            If a.HasValue AndAlso b.HasValue Then Return Date.Compare(a.Value, b.Value)
            If a.HasValue Then Return 1
            If b.HasValue Then Return -1
            Return 0
        End Function

        Private Shared Function GetSizeText(item As DRAVOLIOFileExplorerItem) As String
            If item Is Nothing Then Return String.Empty
            If item.IsFolder Then Return String.Empty
            If Not item.SizeBytes.HasValue Then Return String.Empty
            Return FormatFileSize(item.SizeBytes.Value)
        End Function

        Private Shared Function GetDateModifiedText(item As DRAVOLIOFileExplorerItem) As String
            If item Is Nothing Then Return String.Empty
            If Not item.LastWriteTime.HasValue Then Return String.Empty
            ' Shows a 24-hour clock to minute precision; seconds are dropped.
            Return item.LastWriteTime.Value.ToString("yyyy-MM-dd HH:mm")
        End Function

        ''' <summary>
        ''' Divides by 1024 until the value is under 1024 or the unit reaches TB. For example, 1536
        ''' becomes "1.5 KB", 1023 becomes "1023 B", and 1048576 becomes "1 MB". Values of 1024 TB
        ''' or more stay in TB. A negative size gives an empty string.
        ''' </summary>
        Private Shared Function FormatFileSize(sizeBytes As Long) As String
            If sizeBytes < 0 Then Return String.Empty

            Dim value As Double = CDbl(sizeBytes)
            Dim units() As String = {"B", "KB", "MB", "GB", "TB"}
            Dim unitIndex As Integer = 0

            While value >= 1024.0R AndAlso unitIndex < units.Length - 1
                value /= 1024.0R
                unitIndex += 1
            End While

            If unitIndex = 0 Then
                ' Bytes are always whole numbers, so no decimals are shown for them.
                Return CLng(value).ToString() & " " & units(unitIndex)
            End If

            ' "0.##" gives at most two decimals and drops trailing zeros, using the current
            ' culture's decimal separator.
            Return value.ToString("0.##") & " " & units(unitIndex)
        End Function

        ''' <summary>
        ''' Case-insensitive substring match against display name, canonical path or type text.
        ''' Matching on type text means the query "pdf" matches every FileItem with a .pdf
        ''' extension, because its type text is "PDF File". An empty query matches everything.
        ''' </summary>
        Private Function MatchesSearch(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(_searchQuery) Then Return True

            Dim query As String = _searchQuery.Trim()
            If query.Length <= 0 Then Return True

            If ContainsText(item.DisplayName, query) Then Return True
            If ContainsText(item.BuildCanonicalPath(), query) Then Return True
            If ContainsText(GetTypeText(item), query) Then Return True

            Return False
        End Function

        ''' <summary>
        ''' An empty or blank source never matches, while an empty or blank value matches any
        ''' non-blank source.
        ''' </summary>
        Private Shared Function ContainsText(source As String, value As String) As Boolean
            If String.IsNullOrWhiteSpace(source) Then Return False
            If String.IsNullOrWhiteSpace(value) Then Return True
            Return source.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' Does nothing when the current folder has no node, for example a folder that only appears
        ''' in the list.
        ''' </summary>
        Private Sub SyncTreeSelectionToCurrentFolder()
            If _currentFolder Is Nothing Then Return
            If _itemToTreeNode.Count <= 0 Then Return

            Dim node As DRAVOLIOTreeNode = Nothing
            If _itemToTreeNode.TryGetValue(_currentFolder, node) Then
                _tree.SelectedNode = node
            End If
        End Sub

        ''' <summary>
        ''' Rejects Nothing, non-folders and the folder that is already current. The previous folder
        ''' is recorded before switching so history holds where the user came from. Every caller
        ''' passes syncTreeAfter as True.
        ''' </summary>
        Private Function NavigateToFolderInternal(folder As DRAVOLIOFileExplorerItem, recordHistory As Boolean, Optional syncTreeAfter As Boolean = True) As Boolean
            If folder Is Nothing Then Return False
            If Not folder.IsFolder Then Return False
            If ReferenceEquals(_currentFolder, folder) Then Return False

            Dim previous As DRAVOLIOFileExplorerItem = _currentFolder

            If recordHistory AndAlso previous IsNot Nothing Then
                _history.RecordNavigation(previous)
            End If

            _currentFolder = folder

            ' Loading may call RefreshTreeNodeChildren, which itself selects and expands this
            ' folder's node, or may rebuild the whole tree.
            EnsureFolderChildrenLoaded(_currentFolder)
            PopulateListFromCurrentFolder()

            If syncTreeAfter Then
                SyncTreeSelectionToCurrentFolder()
            End If

            Return True
        End Function

        ''' <summary>
        ''' Falls back to the last segment of the canonical path; a trailing backslash is trimmed
        ''' first, so "D:\Data\Reports\" gives "Reports". If GetFileName throws, the whole path is
        ''' shown instead.
        ''' </summary>
        Private Shared Function GetListPrimaryText(item As DRAVOLIOFileExplorerItem) As String
            If item Is Nothing Then Return String.Empty
            If Not String.IsNullOrWhiteSpace(item.DisplayName) Then Return item.DisplayName

            Dim path As String = item.BuildCanonicalPath()
            If Not String.IsNullOrWhiteSpace(path) Then
                Try
                    Return IO.Path.GetFileName(path.TrimEnd("\"c))
                Catch
                    Return path
                End Try
            End If

            Return "(Unnamed)"
        End Function

        ''' <summary>
        ''' This text feeds the Type column, sorting on column 1 and search. A FileItem with
        ''' extension ".pdf" yields "PDF File". Items without a LocationKind fall back to "Folder"
        ''' or "File" based on IsFolder.
        ''' </summary>
        Private Shared Function GetTypeText(item As DRAVOLIOFileExplorerItem) As String
            If item Is Nothing Then Return String.Empty

            Select Case item.LocationKind
                Case DRAVOLIOFileExplorerLocationKind.VirtualRoot
                    Return "Virtual Root"
                Case DRAVOLIOFileExplorerLocationKind.DriveRoot
                    Return "Drive"
                Case DRAVOLIOFileExplorerLocationKind.SpecialFolder
                    Return "Special Folder"
                Case DRAVOLIOFileExplorerLocationKind.Folder
                    Return "Folder"
                Case DRAVOLIOFileExplorerLocationKind.FileItem
                    If Not String.IsNullOrWhiteSpace(item.FileExtension) Then
                        Return item.FileExtension.ToUpperInvariant().TrimStart("."c) & " File"
                    End If
                    Return "File"
                Case Else
                    Return If(item.IsFolder, "Folder", "File")
            End Select
        End Function

        ''' <summary>
        ''' True for the Control Panel, Recycle Bin and Network icon kinds, the same kinds that
        ''' EnsureFolderChildrenLoaded sends to the shell loader.
        ''' </summary>
        Friend Function IsExternalShellFolder(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then Return False
            Select Case item.IconKind
                Case DRAVOLIOIconObjectKind.ControlPanel,
                     DRAVOLIOIconObjectKind.RecycleBin,
                     DRAVOLIOIconObjectKind.Network
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' True for drive roots or items with the Computer icon.
        ''' </summary>
        Private Shared Function IsDriveOrComputer(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then Return False
            If item.LocationKind = DRAVOLIOFileExplorerLocationKind.DriveRoot Then Return True
            If item.IconKind = DRAVOLIOIconObjectKind.Computer Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Decides membership in the "System locations" group in PopulateComputerRootGroups, using
        ''' the same three icon kinds as IsExternalShellFolder.
        ''' </summary>
        Private Shared Function IsSystemShellItem(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then Return False

            Select Case item.IconKind
                Case DRAVOLIOIconObjectKind.ControlPanel,
                     DRAVOLIOIconObjectKind.RecycleBin,
                     DRAVOLIOIconObjectKind.Network
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Replaces one node's children with fresh nodes for the item's folder children, then
        ''' expands and selects that node. An item with no node triggers a full RebuildTree instead.
        ''' </summary>
        Private Sub RefreshTreeNodeChildren(item As DRAVOLIOFileExplorerItem)
            If item Is Nothing Then Return
            Dim treeNode As DRAVOLIOTreeNode = Nothing
            If Not _itemToTreeNode.TryGetValue(item, treeNode) Then
                Me.RebuildTree()
                Return
            End If
            treeNode.ClearChildren()
            If item.Children IsNot Nothing Then
                For Each child In item.Children
                    If child Is Nothing Then Continue For
                    If Not child.IsFolder Then Continue For
                    Dim childNode As DRAVOLIOTreeNode = BuildTreeNodeRecursive(child)
                    If childNode IsNot Nothing Then
                        treeNode.AddChild(childNode)
                    End If
                Next
            End If
            treeNode.IsExpanded = True
            _tree.SelectedNode = treeNode
        End Sub

        ''' <summary>
        ''' Home, Documents, Pictures and Downloads icons go into the "Quick access" group, which is
        ''' checked before drives and system locations.
        ''' </summary>
        Private Shared Function IsQuickAccessItem(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then Return False

            Select Case item.IconKind
                Case DRAVOLIOIconObjectKind.Home,
                     DRAVOLIOIconObjectKind.Documents,
                     DRAVOLIOIconObjectKind.Pictures,
                     DRAVOLIOIconObjectKind.Downloads
                    Return True
                Case Else
                    Return False
            End Select
        End Function

    End Class

End Namespace
