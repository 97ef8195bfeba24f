' Drives a tree view and a list view as one file explorer over a model of DRAVOLIOFileExplorerItem
' objects. Top-level items live in _roots; the tree is rebuilt from them, with two dictionaries
' mapping nodes to items and back, and the list shows the current folder's children, filtered by
' the search query and sorted by the chosen column. Every move between folders goes through
' NavigateToFolderInternal, which records history, loads children on demand and refreshes both
' views. Real folders load their children on a thread-pool task; a generation counter and a
' cancellation source, guarded by _loadGate, let only the latest load apply its result, and that
' result is posted back to the UI thread. The computer root and shell namespace folders load
' synchronously.
Imports System.Threading
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.FileSystem
Imports ZenleNor.Icons
Imports ZenleNor.General
Imports ZenleNor.Performance
Imports ZenleNor.Platform

Namespace ZenleNor.Components

    ''' <summary>
    ''' Construct this on the UI thread: the constructor captures SynchronizationContext.Current,
    ''' and async load results are posted back through it when no runtime services are bound.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerCoordinator
        Implements IDisposable

        Private ReadOnly _tree As DRAVOLIOTreeView
        Private ReadOnly _list As DRAVOLIOListView

        ''' <summary>
        ''' Order matters here: tree roots appear in this order, and EnsureCurrentFolderValid picks
        ''' the first folder in this list when no valid current folder exists.
        ''' </summary>
        Private ReadOnly _roots As New List(Of DRAVOLIOFileExplorerItem)()
        ''' <summary>
        ''' Maps tree nodes to items and is filled together with _itemToTreeNode in
        ''' BuildTreeNodeRecursive. RebuildTree clears both maps together, so tree selection can be
        ''' turned back into a model item.
        ''' </summary>
        Private ReadOnly _treeNodeMap As New Dictionary(Of DRAVOLIOTreeNode, DRAVOLIOFileExplorerItem)()
        ''' <summary>
        ''' Reverse of _treeNodeMap. SyncTreeSelectionToCurrentFolder and RefreshTreeNodeChildren
        ''' use it to find the node that shows a given item.
        ''' </summary>
        Private ReadOnly _itemToTreeNode As New Dictionary(Of DRAVOLIOFileExplorerItem, DRAVOLIOTreeNode)()

        ''' <summary>
        ''' Back/forward stack of folders. Entries are pushed only by NavigateToFolderInternal when
        ''' recordHistory is True, and GoBack/GoForward move through it.
        ''' </summary>
        Private ReadOnly _history As New DRAVOLIONavigationHistory(Of DRAVOLIOFileExplorerItem)(Function(item) item Is Nothing)
        Private ReadOnly _shellChildrenProvider As WindowsShellNamespaceChildrenProvider
        Private ReadOnly _fileSystemProvider As IFileSystemProvider
        Private ReadOnly _computerRootBuilder As FileSystemComputerRootBuilder
        Private ReadOnly _childrenLoader As FileSystemEntryChildrenLoader

        ''' <summary>
        ''' Lock object for _loadCancellation, _loadGeneration and _loadingFolder, which both
        ''' starting and completing an async load read and change.
        ''' </summary>
        Private ReadOnly _loadGate As New Object()
        Private ReadOnly _uiContext As SynchronizationContext
        Private _runtimeServices As DRAVOLIOControlRuntimeServices
        Private _loadCancellation As CancellationTokenSource = Nothing
        ''' <summary>
        ''' Bumped on every load start and every cancel. A completion whose captured generation
        ''' differs is discarded. Example: a load of A takes 1; navigating to B cancels (2) and
        ''' starts B's load (3); A's late result carries 1 and is ignored.
        ''' </summary>
        Private _loadGeneration As Integer = 0
        ''' <summary>
        ''' Folder whose async load is in flight. While it is also the current folder,
        ''' PopulateListFromCurrentFolder shows only a placeholder row.
        ''' </summary>
        Private _loadingFolder As DRAVOLIOFileExplorerItem = Nothing
        ''' <summary>
        ''' Set by Dispose. It is checked before a load starts and before a posted completion is
        ''' applied.
        ''' </summary>
        Private _disposed As Boolean = False

        ''' <summary>
        ''' Raised on the UI-thread path after a load's children have been applied to the model. It
        ''' is not raised for stale, cancelled or post-dispose completions.
        ''' </summary>
        Friend Event FolderAsyncLoadCompleted As EventHandler

        ''' <summary>
        ''' Set only by LoadDefaultComputerRoot. With it set, RefreshCurrentFolder on a virtual
        ''' folder rebuilds the whole computer root instead of only re-rendering the model.
        ''' </summary>
        Private _usesDefaultComputerRoot As Boolean = False

        Private _currentFolder As DRAVOLIOFileExplorerItem = Nothing
        Private _searchQuery As String = String.Empty
        Private _sortColumnIndex As Integer = 0
        Private _sortDirection As DRAVOLIOListViewSortDirection = DRAVOLIOListViewSortDirection.Ascending

        Friend Sub New(ByVal tree As DRAVOLIOTreeView, ByVal list As DRAVOLIOListView)
            MyClass.New(tree, list, New LocalFileSystemProvider())
        End Sub

        ''' <summary>
        ''' Throws on a null tree or list; a null provider is replaced by a local one. The root
        ''' builder and the children loader share that provider, and the columns are laid out at
        ''' once so the list is ready before anything is populated.
        ''' </summary>
        Friend Sub New(ByVal tree As DRAVOLIOTreeView, ByVal list As DRAVOLIOListView, ByVal provider As IFileSystemProvider)
            MyBase.New()

            If tree Is Nothing Then
                Throw New ArgumentNullException("tree")
            End If
            If list Is Nothing Then
                Throw New ArgumentNullException("list")
            End If

            Me._tree = tree
            Me._list = list
            ' Nothing when constructed off a thread with a context. In that case PostToUi can
            ' deliver completions only through bound runtime services.
            Me._uiContext = SynchronizationContext.Current
            Me._fileSystemProvider = If(provider, New LocalFileSystemProvider())
            Me._computerRootBuilder = New FileSystemComputerRootBuilder(_fileSystemProvider)
            Me._childrenLoader = New FileSystemEntryChildrenLoader(_fileSystemProvider)
            Me._shellChildrenProvider = New WindowsShellNamespaceChildrenProvider()

            Call EnsureExplorerColumns()
        End Sub

        ''' <summary>
        ''' Optional. Once bound, PostToUi tries these services first and falls back to the captured
        ''' context only when they decline or are absent. A later call replaces the earlier binding.
        ''' </summary>
        Friend Sub BindRuntimeServices(ByVal services As DRAVOLIOControlRuntimeServices)
            Me._runtimeServices = services
        End Sub

        Friend ReadOnly Property SortColumnIndex() As Integer
            Get
                Return Me._sortColumnIndex
            End Get
        End Property

        Friend ReadOnly Property SortDirection() As DRAVOLIOListViewSortDirection
            Get
                Return Me._sortDirection
            End Get
        End Property

        Friend ReadOnly Property CurrentFolder() As DRAVOLIOFileExplorerItem
            Get
                Return Me._currentFolder
            End Get
        End Property

        Friend ReadOnly Property CurrentPath() As String
            Get
                If Me._currentFolder Is Nothing Then
                    Return String.Empty
                End If
                Return Me._currentFolder.BuildCanonicalPath()
            End Get
        End Property


        ''' <summary>
        ''' Falls back from FullPath to ParsingPath to DisplayName. For example, the computer root
        ''' built here has an empty FullPath and ParsingPath "Computer", so it shows "Computer".
        ''' </summary>
        Friend ReadOnly Property CurrentDisplayPath() As String
            Get
                If Me._currentFolder Is Nothing Then
                    Return String.Empty
                End If

                If Not String.IsNullOrWhiteSpace(Me._currentFolder.FullPath) Then
                    Return Me._currentFolder.FullPath
                End If

                If Not String.IsNullOrWhiteSpace(Me._currentFolder.ParsingPath) Then
                    Return Me._currentFolder.ParsingPath
                End If

                Return Me._currentFolder.DisplayName
            End Get
        End Property


        Friend ReadOnly Property CanNavigateUp() As Boolean
            Get
                Return (Me._currentFolder IsNot Nothing AndAlso Me._currentFolder.Parent IsNot Nothing)
            End Get
        End Property

        Friend ReadOnly Property CanGoBack() As Boolean
            Get
                Return Me._history.CanGoBack
            End Get
        End Property

        Friend ReadOnly Property CanGoForward() As Boolean
            Get
                Return Me._history.CanGoForward
            End Get
        End Property

        Friend ReadOnly Property SearchQuery() As String
            Get
                Return Me._searchQuery
            End Get
        End Property

        ''' <summary>
        ''' Reads the list's single selected row, so it reflects the list and not the tree.
        ''' </summary>
        Friend ReadOnly Property SelectedItem() As DRAVOLIOFileExplorerItem
            Get
                Return Me.GetSelectedListModel()
            End Get
        End Property

        ''' <summary>
        ''' Built from the single list selection, so the result holds zero or one item.
        ''' </summary>
        Friend ReadOnly Property SelectedItems() As IReadOnlyList(Of DRAVOLIOFileExplorerItem)
            Get
                Dim items As New List(Of DRAVOLIOFileExplorerItem)()

                Dim selection As DRAVOLIOFileExplorerItem = Me.GetSelectedListModel()
                If selection IsNot Nothing Then
                    items.Add(selection)
                End If

                Return items
            End Get
        End Property

        ''' <summary>
        ''' Returns False and changes nothing for a negative column, a None direction or an
        ''' unchanged sort; otherwise it re-renders the list. Indexes above 3 are accepted and sort
        ''' by name through the Case Else in CompareItems.
        ''' </summary>
        Friend Function SetSort(ByVal columnIndex As Integer, ByVal direction As DRAVOLIOListViewSortDirection) As Boolean
            If columnIndex < 0 Then
                Return False
            End If

            If direction = DRAVOLIOListViewSortDirection.None Then
                Return False
            End If

            If Me._sortColumnIndex = columnIndex AndAlso Me._sortDirection = direction Then
                Return False
            End If

            Me._sortColumnIndex = columnIndex
            Me._sortDirection = direction

            Call PopulateListFromCurrentFolder()

            Return True
        End Function

        ''' <summary>
        ''' Returns Nothing when no row is selected or when the row's Tag is not an explorer item,
        ''' since TryCast yields Nothing instead of throwing.
        ''' </summary>
        Friend Function GetSelectedListModel() As DRAVOLIOFileExplorerItem
            Dim selectedListItem As DRAVOLIOListViewItem = Me._list.SelectedItem
            If selectedListItem Is Nothing Then
                Return Nothing
            End If

            Return TryCast(selectedListItem.Tag, DRAVOLIOFileExplorerItem)
        End Function

        ''' <summary>
        ''' Walks Parent links up from the current folder, then reverses, so index 0 is the topmost
        ''' ancestor and the last entry is the current folder. For example, Root &gt; Users &gt; Me
        ''' gives [Root, Users, Me]. With no current folder the list is empty.
        ''' </summary>
        Friend Function BuildCurrentPathChain() As List(Of DRAVOLIOFileExplorerItem)
            Dim chain As New List(Of DRAVOLIOFileExplorerItem)()
            Dim lookup As DRAVOLIOFileExplorerItem = Me._currentFolder

            Do While lookup IsNot Nothing
                chain.Add(lookup)
                lookup = lookup.Parent
            Loop

            chain.Reverse()
            Return chain
        End Function

        Friend Function BuildPathString(ByVal item As DRAVOLIOFileExplorerItem) As String
            If item Is Nothing Then
                Return String.Empty
            End If

            Return item.BuildCanonicalPath()
        End Function

        ''' <summary>
        ''' Uses the same three icon kinds as IsSystemShellItem.
        ''' </summary>
        Friend Function IsExternalShellFolder(ByVal item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then
                Return False
            End If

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
        ''' Runs synchronously on the calling thread and replaces the folder's children from the
        ''' shell namespace provider. Child folders are marked not loaded so opening one loads it
        ''' later; files are marked loaded. The folder's tree node is then rebuilt.
        ''' </summary>
        Private Sub LoadShellNamespaceChildren(ByVal folder As DRAVOLIOFileExplorerItem)
            If folder Is Nothing Then Return

            folder.ClearChildren()

            Dim parsingPath As String = folder.EffectivePath

            ' When the item carries no path, a fixed shell parsing path is chosen by its icon
            ' kind. Other kinds get no path.
            If String.IsNullOrWhiteSpace(parsingPath) Then
                Select Case folder.IconKind
                    Case DRAVOLIOIconObjectKind.ControlPanel
                        parsingPath = "shell:::{26EE0668-A00A-44D7-9371-BEB064C98683}"
                    Case DRAVOLIOIconObjectKind.RecycleBin
                        parsingPath = "shell:::{645FF040-5081-101B-9F08-00AA002F954E}"
                    Case DRAVOLIOIconObjectKind.Network
                        parsingPath = "shell:::{F02C1A0D-BE21-4350-88B0-7367FC96EF3C}"
                    Case Else
                        parsingPath = String.Empty
                End Select
            End If

            ' Even with no path the folder is flagged as loaded, so EnsureFolderChildrenLoaded
            ' will not try it again and the list shows it empty.
            If String.IsNullOrWhiteSpace(parsingPath) Then
                folder.ChildrenLoaded = True
                Return
            End If

            Dim children As List(Of FileSystemEntry) = _shellChildrenProvider.GetChildren(parsingPath)

            For Each entry As FileSystemEntry In children
                Dim item As DRAVOLIOFileExplorerItem = DRAVOLIOFileExplorerItemMapper.FromFileSystemEntry(entry)
                If item Is Nothing Then Continue For

                item.LocationKind = DRAVOLIOFileExplorerLocationKind.SpecialFolder
                item.CanHaveChildren = item.IsFolder
                item.ChildrenLoaded = Not item.IsFolder
                folder.AddChild(item)
            Next

            folder.ChildrenLoaded = True
            Call RefreshTreeNodeChildren(folder)
        End Sub

        ''' <summary>
        ''' Resets the model, both node maps, history, current folder, search text and the
        ''' computer-root flag, then empties both views. Exceptions from the views are swallowed so
        ''' the reset always finishes. The sort column and direction are kept.
        ''' </summary>
        Friend Sub ClearExplorerItems()
            Call Me._roots.Clear()
            Call Me._treeNodeMap.Clear()
            Call Me._itemToTreeNode.Clear()

            Call Me._history.Clear()
            Me._currentFolder = Nothing
            Me._searchQuery = String.Empty
            Me._usesDefaultComputerRoot = False

            Try
                Call Me._tree.ClearNodes()
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try

            Try
                Call Me._list.ClearItems()
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Creates an empty root that is already marked loaded, so it never triggers an async load.
        ''' It becomes current only if none is set. The views are not refreshed; call
        ''' RebuildFromModel afterwards.
        ''' </summary>
        Friend Function AddRootFolder(ByVal name As String) As DRAVOLIOFileExplorerItem
            Dim root As New DRAVOLIOFileExplorerItem(name, DRAVOLIOFileExplorerItemKind.Folder) With {
        .DisplayName = If(name, String.Empty),
        .LocationKind = DRAVOLIOFileExplorerLocationKind.Folder,
        .CanHaveChildren = True,
        .ChildrenLoaded = True
    }

            Call Me._roots.Add(root)

            If Me._currentFolder Is Nothing Then
                Me._currentFolder = root
            End If

            Return root
        End Function

        ''' <summary>
        ''' Ignores Nothing. An Unknown location kind is inferred from IsFolder, and only a folder
        ''' root can become the current folder. The views are not refreshed here.
        ''' </summary>
        Friend Sub AddRoot(ByVal root As DRAVOLIOFileExplorerItem)
            If root Is Nothing Then Return

            If root.LocationKind = DRAVOLIOFileExplorerLocationKind.Unknown Then
                root.LocationKind = If(root.IsFolder, DRAVOLIOFileExplorerLocationKind.Folder, DRAVOLIOFileExplorerLocationKind.FileItem)
            End If

            Call Me._roots.Add(root)

            If Me._currentFolder Is Nothing AndAlso root.IsFolder Then
                Me._currentFolder = root
            End If
        End Sub

        ''' <summary>
        ''' The flag is set after ClearExplorerItems, because that method resets it to False.
        ''' </summary>
        Friend Sub LoadDefaultComputerRoot()
            Call Me.ClearExplorerItems()

            Me._usesDefaultComputerRoot = True

            Dim computerRoot As DRAVOLIOFileExplorerItem = Me.BuildComputerRootItem(True, True)
            Call Me.AddRoot(computerRoot)

            Call Me.RebuildFromModel()
        End Sub

        ''' <summary>
        ''' Order matters: validate the current folder, load its children (which may start an async
        ''' load), build the tree, fill the list, then select the tree node. Selection must come
        ''' after RebuildTree because it looks up _itemToTreeNode.
        ''' </summary>
        Friend Sub RebuildFromModel()
            Call Me.EnsureCurrentFolderValid()
            Call Me.EnsureFolderChildrenLoaded(Me._currentFolder)
            Call Me.RebuildTree()
            Call Me.PopulateListFromCurrentFolder()
            Call Me.SyncTreeSelectionToCurrentFolder()
        End Sub

        ''' <summary>
        ''' Builds a virtual root, marked loaded because its children are filled right here. Special
        ''' folders and drive roots among the children are marked not loaded, so opening one loads
        ''' its contents later.
        ''' </summary>
        Private Function BuildComputerRootItem(ByVal includeSpecialFolders As Boolean, ByVal includeDrives As Boolean) As DRAVOLIOFileExplorerItem
            Dim computerItem As New DRAVOLIOFileExplorerItem("Computer", DRAVOLIOFileExplorerItemKind.Folder) With {
        .DisplayName = "Computer",
        .LocationKind = DRAVOLIOFileExplorerLocationKind.VirtualRoot,
        .IsVirtual = True,
        .CanHaveChildren = True,
        .FullPath = String.Empty,
        .ParsingPath = "Computer",
        .ChildrenLoaded = True
    }

            Dim children As List(Of FileSystemEntry) = Me._computerRootBuilder.BuildChildren(includeSpecialFolders, includeDrives)

            For Each entry As FileSystemEntry In children
                Dim child As DRAVOLIOFileExplorerItem = DRAVOLIOFileExplorerItemMapper.FromFileSystemEntry(entry)
                If child Is Nothing Then
                    Continue For
                End If

                If child.LocationKind = DRAVOLIOFileExplorerLocationKind.SpecialFolder OrElse child.LocationKind = DRAVOLIOFileExplorerLocationKind.DriveRoot Then
                    child.CanHaveChildren = True
                    child.ChildrenLoaded = False
                End If

                computerItem.AddChild(child)
            Next

            Return computerItem
        End Function

        ''' <summary>
        ''' Refills a computer-style folder with special folders and drives. Computer-type entries
        ''' are skipped so the computer item does not list itself, and child folders are left
        ''' unloaded for lazy loading.
        ''' </summary>
        Private Sub LoadComputerChildren(ByVal folder As DRAVOLIOFileExplorerItem)
            If folder Is Nothing Then
                Return
            End If

            folder.ClearChildren()

            Dim children As List(Of FileSystemEntry) = Me._computerRootBuilder.BuildChildren(True, True)

            For Each entry As FileSystemEntry In children
                If entry Is Nothing Then
                    Continue For
                End If

                If entry.EntryType = FileSystemEntryType.Computer Then
                    Continue For
                End If

                Dim item As DRAVOLIOFileExplorerItem = DRAVOLIOFileExplorerItemMapper.FromFileSystemEntry(entry)
                If item Is Nothing Then
                    Continue For
                End If

                If item.IsFolder Then
                    item.CanHaveChildren = True
                    item.ChildrenLoaded = False
                End If

                folder.AddChild(item)
            Next

            folder.ChildrenLoaded = True

            Call Me.RefreshTreeNodeChildren(folder)
        End Sub

        Friend Function NavigateToFolder(ByVal folder As DRAVOLIOFileExplorerItem) As Boolean
            Return Me.NavigateToFolderInternal(
        folder,
        recordHistory:=True,
        syncTreeAfter:=True
    )
        End Function

        Friend Function NavigateUp() As Boolean
            If Not Me.CanNavigateUp Then
                Return False
            End If

            Return Me.NavigateToFolderInternal(
        Me._currentFolder.Parent,
        recordHistory:=True,
        syncTreeAfter:=True
    )
        End Function

        ''' <summary>
        ''' The history takes the current folder and fills target. recordHistory is False so this
        ''' move does not push onto the back stack again.
        ''' </summary>
        Friend Function GoBack() As Boolean
            Dim target As DRAVOLIOFileExplorerItem = Nothing

            If Not Me._history.TryMoveBack(Me._currentFolder, target) Then
                Return False
            End If

            Return Me.NavigateToFolderInternal(
        target,
        recordHistory:=False,
        syncTreeAfter:=True
    )
        End Function

        Friend Function GoForward() As Boolean
            Dim target As DRAVOLIOFileExplorerItem = Nothing

            If Not Me._history.TryMoveForward(Me._currentFolder, target) Then
                Return False
            End If

            Return Me.NavigateToFolderInternal(
        target,
        recordHistory:=False,
        syncTreeAfter:=True
    )
        End Function

        ''' <summary>
        ''' For a virtual current folder, a default computer root is rebuilt from scratch, which
        ''' also clears history and search; any other virtual root only re-renders. For a real
        ''' folder, its children are dropped and reloaded, normally through a new async load, and
        ''' both views are redrawn.
        ''' </summary>
        Friend Function RefreshCurrentFolder() As Boolean
            If Me._currentFolder Is Nothing Then Return False

            If Me._currentFolder.IsVirtual Then
                If Me._usesDefaultComputerRoot Then
                    Me.LoadDefaultComputerRoot()
                Else
                    Call Me.RebuildFromModel()
                End If
                Return True
            End If

            Me._currentFolder.ClearChildren()
            Me._currentFolder.ChildrenLoaded = False

            Call Me.EnsureFolderChildrenLoaded(Me._currentFolder)
            Call Me.RebuildTree()
            Call Me.PopulateListFromCurrentFolder()
            Call Me.SyncTreeSelectionToCurrentFolder()
            Return True
        End Function

        ''' <summary>
        ''' Nothing counts as empty and the text is trimmed. The ordinal comparison skips a
        ''' re-render when nothing changed, and True is returned only on a change.
        ''' </summary>
        Friend Function SetSearchQuery(ByVal query As String) As Boolean
            Dim normalized As String = If(query, String.Empty).Trim()
            If String.Equals(Me._searchQuery, normalized, StringComparison.Ordinal) Then
                Return False
            End If

            Me._searchQuery = normalized

            Call Me.PopulateListFromCurrentFolder()

            Return True
        End Function

        ''' <summary>
        ''' Maps the selected node back to its item and navigates only to folders, recording
        ''' history. When the node already maps to the current folder, NavigateToFolderInternal
        ''' returns False, so selections made by SyncTreeSelectionToCurrentFolder do not navigate
        ''' again.
        ''' </summary>
        Friend Function TryHandleTreeSelectionChanged() As Boolean
            Dim selectedNode As DRAVOLIOTreeNode = Me._tree.SelectedNode
            If selectedNode Is Nothing Then
                Return False
            End If

            Dim target As DRAVOLIOFileExplorerItem = Nothing
            If Not Me._treeNodeMap.TryGetValue(selectedNode, target) Then
                Return False
            End If

            If target Is Nothing Then
                Return False
            End If

            If Not target.IsFolder Then
                Return False
            End If

            Return Me.NavigateToFolderInternal(
        target,
        recordHistory:=True,
        syncTreeAfter:=True
    )
        End Function

        ''' <summary>
        ''' Keeps a current folder that is a folder. Otherwise it takes the first folder root. With
        ''' no folder root, the current folder is left as it was.
        ''' </summary>
        Private Sub EnsureCurrentFolderValid()
            If Me._currentFolder IsNot Nothing AndAlso Me._currentFolder.IsFolder Then
                Return
            End If

            For Each root As DRAVOLIOFileExplorerItem In Me._roots
                If root Is Nothing OrElse Not root.IsFolder Then
                    Continue For
                End If

                Me._currentFolder = root
                Return
            Next
        End Sub

        ''' <summary>
        ''' Does nothing for Nothing, files or folders already loaded. Computer and virtual-root
        ''' folders are filled synchronously, other virtual folders are left as they are, and real
        ''' folders start an async load.
        ''' </summary>
        Private Sub EnsureFolderChildrenLoaded(ByVal folder As DRAVOLIOFileExplorerItem)
            If folder Is Nothing Then
                Return
            End If

            If Not folder.IsFolder Then
                Return
            End If

            If folder.ChildrenLoaded Then
                Return
            End If

            If folder.IconKind = DRAVOLIOIconObjectKind.Computer OrElse
               folder.LocationKind = DRAVOLIOFileExplorerLocationKind.VirtualRoot Then

                If folder.IconKind = DRAVOLIOIconObjectKind.ControlPanel OrElse
                   folder.IconKind = DRAVOLIOIconObjectKind.RecycleBin OrElse
                   folder.IconKind = DRAVOLIOIconObjectKind.Network Then

                    Call Me.LoadShellNamespaceChildren(folder)
                Else
                    Call Me.LoadComputerChildren(folder)
                End If

                Return
            End If

            If folder.IsVirtual Then
                Return
            End If

            Call Me.BeginAsyncFolderLoad(folder)
        End Sub

        ''' <summary>
        ''' Runs on the UI thread. It replaces any pending load, shows the placeholder, then reads
        ''' children on a pool thread and posts the result back with the generation it started
        ''' under.
        ''' </summary>
        Private Sub BeginAsyncFolderLoad(ByVal folder As DRAVOLIOFileExplorerItem)
            If folder Is Nothing Then
                Return
            End If

            If _disposed Then
                Return
            End If

            Dim cancellationSource As CancellationTokenSource
            Dim generation As Integer

            ' Under the lock, the previous load is cancelled, the generation is bumped and the new
            ' source and folder are recorded. This must happen before
            ' PopulateListFromCurrentFolder so the placeholder appears.
            SyncLock Me._loadGate
                Me.CancelPendingFolderLoadNoLock()

                Me._loadGeneration += 1
                generation = Me._loadGeneration

                cancellationSource = New CancellationTokenSource()
                Me._loadCancellation = cancellationSource
                Me._loadingFolder = folder
            End SyncLock

            ' Emptying the folder and re-rendering shows "Loading folder..." when this folder is
            ' the current one.
            folder.ClearChildren()
            Me.PopulateListFromCurrentFolder()

            ' The provider entry and the token are obtained on the calling thread before the task
            ' is queued.
            Dim sourceProviderEntry As FileSystemEntry = DRAVOLIOFileExplorerItemMapper.ToFileSystemEntry(folder)
            Dim loadToken As CancellationToken = cancellationSource.Token

            ' Paired in the task body with a completed, cancelled or failed record.
            DRAVOLIOPerformanceSystem.RecordAsyncLoadStarted()

            ' Passing the token to Task.Run means a cancel before the task starts keeps the body
            ' from running, so no completion is posted. The generation bump has already made that
            ' load stale.
            Task.Run(
        Sub()
            Dim resultChildren As List(Of FileSystemEntry) = Nothing
            Dim isCanceled As Boolean = False

            Try
                resultChildren = Me._childrenLoader.GetChildren(
            sourceProviderEntry,
            False,
            loadToken
        )

                ' Throwing here turns a load that returned normally after cancellation into the
                ' cancelled path, so its result is flagged and not applied.
                loadToken.ThrowIfCancellationRequested()
                DRAVOLIOPerformanceSystem.RecordAsyncLoadCompleted()

            Catch ex As OperationCanceledException
                isCanceled = True
                DRAVOLIOPerformanceSystem.RecordAsyncLoadCancelled()

            Catch ex As Exception
                DRAVOLIOPerformanceSystem.RecordAsyncLoadFailed()
                Call DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                resultChildren = New List(Of FileSystemEntry)()
            End Try

            ' The closure carries the captured generation, so CompleteAsyncFolderLoad can tell
            ' whether a newer load or a cancel happened in between.
            Me.PostToUi(
                Sub()
                    Call Me.CompleteAsyncFolderLoad(
                        generation,
                        folder,
                        resultChildren,
                        isCanceled
                    )
                End Sub
            )
        End Sub,
        loadToken
    )
        End Sub

        ''' <summary>
        ''' Runs through PostToUi. It drops the result after Dispose, for a stale generation, or
        ''' when cancelled. Otherwise it clears the in-flight state, rebuilds the folder's children
        ''' from the entries, marks the folder loaded, refreshes its tree node, redraws the list if
        ''' the folder is still current, and raises FolderAsyncLoadCompleted.
        ''' </summary>
        Private Sub CompleteAsyncFolderLoad(ByVal generation As Integer, ByVal folder As DRAVOLIOFileExplorerItem, ByVal children As List(Of FileSystemEntry), ByVal canceled As Boolean)
            If _disposed Then
                Return
            End If

            SyncLock Me._loadGate
                If generation <> Me._loadGeneration Then
                    Return
                End If

                If canceled Then
                    Return
                End If

                Me._loadingFolder = Nothing

                ' The source is no longer needed. Clearing the field keeps a later
                ' CancelPendingFolderLoadNoLock from cancelling a disposed source.
                If Me._loadCancellation IsNot Nothing Then
                    Me._loadCancellation.Dispose()
                    Me._loadCancellation = Nothing
                End If
            End SyncLock

            If folder Is Nothing Then
                Return
            End If

            ' Cleared again so the result replaces, instead of adding to, whatever children the
            ' folder holds at this point.
            folder.ClearChildren()

            If children IsNot Nothing Then
                For Each entry As FileSystemEntry In children
                    Dim item As DRAVOLIOFileExplorerItem = DRAVOLIOFileExplorerItemMapper.FromFileSystemEntry(entry)
                    If item Is Nothing Then
                        Continue For
                    End If

                    folder.AddChild(item)
                Next
            End If

            folder.ChildrenLoaded = True

            Call Me.RefreshTreeNodeChildren(folder)

            ' The list and tree selection are redrawn only if the user is still in this folder;
            ' otherwise only its tree node is updated.
            If Object.ReferenceEquals(Me._currentFolder, folder) Then
                Call Me.PopulateListFromCurrentFolder()
                Call Me.SyncTreeSelectionToCurrentFolder()
            End If

            RaiseEvent FolderAsyncLoadCompleted(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Besides cancelling, this bumps the generation so any completion already posted is stale.
        ''' It also clears _loadingFolder so the list stops showing the placeholder.
        ''' </summary>
        Private Sub CancelPendingFolderLoad()
            SyncLock Me._loadGate
                Me.CancelPendingFolderLoadNoLock()
                Me._loadGeneration += 1
                Me._loadingFolder = Nothing
            End SyncLock
        End Sub

        ''' <summary>
        ''' The caller must hold _loadGate. The source is taken out of the field before cancelling.
        ''' Exceptions from Cancel, such as those thrown by registered callbacks, are swallowed, and
        ''' the source is disposed in every case.
        ''' </summary>
        Private Sub CancelPendingFolderLoadNoLock()
            Dim cancellation As CancellationTokenSource = Me._loadCancellation
            Me._loadCancellation = Nothing

            If cancellation IsNot Nothing Then
                Try
                    cancellation.Cancel()
                Catch ex As Exception
                    Call DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                Finally
                    cancellation.Dispose()
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Tries the bound runtime services first. If they are not bound or return False, it posts
        ''' through the captured SynchronizationContext, passing the action as state. With neither
        ''' available, the action is not run. Errors from Post are swallowed.
        ''' </summary>
        Private Sub PostToUi(ByVal action As Action)
            If action Is Nothing Then
                Return
            End If

            If Me._runtimeServices IsNot Nothing AndAlso
               Me._runtimeServices.PostToUiThread(action, "DRAVOLIOFileExplorerCoordinator.AsyncCompletion") Then
                Return
            End If

            Dim context As SynchronizationContext = Me._uiContext
            If context Is Nothing Then
                Return
            End If

            Try
                context.Post(Sub(state) Call DirectCast(state, Action).Invoke(), action)
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Returns False without touching history for Nothing, a non-folder or the folder already
        ''' current. Otherwise it pushes the previous folder when asked, switches, loads children if
        ''' needed, redraws the list and optionally syncs the tree.
        ''' </summary>
        Private Function NavigateToFolderInternal(ByVal folder As DRAVOLIOFileExplorerItem, ByVal recordHistory As Boolean, Optional ByVal syncTreeAfter As Boolean = True) As Boolean
            If folder Is Nothing Then
                Return False
            End If

            If Not folder.IsFolder Then
                Return False
            End If

            If Object.ReferenceEquals(Me._currentFolder, folder) Then
                Return False
            End If

            Dim previousFolder As DRAVOLIOFileExplorerItem = Me._currentFolder

            If recordHistory AndAlso previousFolder IsNot Nothing Then
                Me._history.RecordNavigation(previousFolder)
            End If

            Me._currentFolder = folder

            ' A load already running for the target is kept instead of restarted, for example when
            ' going back to a folder that is still loading. A load for any other folder is
            ' cancelled.
            If Not Object.ReferenceEquals(Me._loadingFolder, folder) Then
                Call Me.CancelPendingFolderLoad()
            End If

            ' An already loaded folder needs nothing here. An unloaded real folder starts a new
            ' async load, which shows the placeholder.
            Call Me.EnsureFolderChildrenLoaded(Me._currentFolder)
            Call Me.PopulateListFromCurrentFolder()

            If syncTreeAfter Then
                Call Me.SyncTreeSelectionToCurrentFolder()
            End If

            Return True
        End Function

        ''' <summary>
        ''' Rebuilds the whole tree and both maps from _roots. Only children already in the model
        ''' appear, so unloaded folders show as leaves until their load finishes and
        ''' RefreshTreeNodeChildren fills them in.
        ''' </summary>
        Private Sub RebuildTree()
            Call Me._treeNodeMap.Clear()
            Call Me._itemToTreeNode.Clear()

            Try
                Call Me._tree.ClearNodes()
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            End Try

            For Each root As DRAVOLIOFileExplorerItem In Me._roots
                If root Is Nothing OrElse Not root.IsFolder Then
                    Continue For
                End If

                Dim rootNode As DRAVOLIOTreeNode = Me.BuildTreeNodeRecursive(root)
                If rootNode IsNot Nothing Then
                    Call Me._tree.AddRoot(rootNode)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Node text falls back from DisplayName to the canonical path to "(Unnamed)". Each node is
        ''' registered in both maps, and the method recurses only into folder children, so files
        ''' never appear in the tree.
        ''' </summary>
        Private Function BuildTreeNodeRecursive(ByVal item As DRAVOLIOFileExplorerItem) As DRAVOLIOTreeNode
            If item Is Nothing Then
                Return Nothing
            End If

            If Not item.IsFolder Then
                Return Nothing
            End If

            Dim nodeText As String = item.DisplayName
            If String.IsNullOrWhiteSpace(nodeText) Then
                nodeText = item.BuildCanonicalPath()
            End If
            If String.IsNullOrWhiteSpace(nodeText) Then
                nodeText = "(Unnamed)"
            End If

            Dim node As New DRAVOLIOTreeNode(nodeText) With {
        .Tag = item
    }

            Me._treeNodeMap(node) = item
            Me._itemToTreeNode(item) = node

            If item.Children IsNot Nothing AndAlso item.Children.Count > 0 Then
                For Each child As DRAVOLIOFileExplorerItem In item.Children
                    If child Is Nothing OrElse Not child.IsFolder Then
                        Continue For
                    End If

                    Dim childNode As DRAVOLIOTreeNode = Me.BuildTreeNodeRecursive(child)
                    If childNode IsNot Nothing Then
                        node.AddChild(childNode)
                    End If
                Next
            End If

            Return node
        End Function

        ''' <summary>
        ''' Does nothing when the tree is empty or when the current folder has no node, for example
        ''' a folder that is not reachable through folder children of the roots.
        ''' </summary>
        Private Sub SyncTreeSelectionToCurrentFolder()
            If Me._currentFolder Is Nothing Then
                Return
            End If

            If Me._itemToTreeNode.Count <= 0 Then
                Return
            End If

            Dim targetNode As DRAVOLIOTreeNode = Nothing
            If Not Me._itemToTreeNode.TryGetValue(Me._currentFolder, targetNode) Then
                Return
            End If

            Me._tree.SelectedNode = targetNode
        End Sub

        ''' <summary>
        ''' If the item has no node yet, the whole tree is rebuilt instead. Otherwise only this
        ''' node's children are replaced from the model, and the node is expanded and selected.
        ''' </summary>
        Private Sub RefreshTreeNodeChildren(ByVal item As DRAVOLIOFileExplorerItem)
            If item Is Nothing Then Return

            Dim folderNode As DRAVOLIOTreeNode = Nothing

            If Not Me._itemToTreeNode.TryGetValue(item, folderNode) Then
                Call Me.RebuildTree()
                Return
            End If

            folderNode.ClearChildren()

            If item.Children IsNot Nothing Then
                For Each child As DRAVOLIOFileExplorerItem In item.Children
                    If child Is Nothing OrElse Not child.IsFolder Then
                        Continue For
                    End If

                    Dim childNode As DRAVOLIOTreeNode = Me.BuildTreeNodeRecursive(child)
                    If childNode IsNot Nothing Then
                        folderNode.AddChild(childNode)
                    End If
                Next
            End If

            folderNode.IsExpanded = True
            Me._tree.SelectedNode = folderNode
        End Sub

        ''' <summary>
        ''' Column order fixes the sort indexes used by CompareItems (0 Name, 1 Type, 2 Size, 3 Date
        ''' modified) and the subitem order in CreateListViewItem. Only Name has a fill weight, so
        ''' it takes up any extra width.
        ''' </summary>
        Private Sub EnsureExplorerColumns()
            Me._list.ClearColumns()
            Me._list.ViewMode = DRAVOLIOListViewMode.Details

            Dim nameColumn As DRAVOLIOListViewColumn = Me._list.AddColumn("Name", ZenleNor.Values.FileBrowserTokens.ExplorerNameColumnWidth)
            nameColumn.MinWidthDip = ZenleNor.Values.FileBrowserTokens.ExplorerNameColumnMinWidth
            nameColumn.FillWeight = 1.0F
            nameColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Left

            Dim typeColumn As DRAVOLIOListViewColumn = Me._list.AddColumn("Type", ZenleNor.Values.FileBrowserTokens.ExplorerTypeColumnWidth)
            typeColumn.MinWidthDip = ZenleNor.Values.FileBrowserTokens.ExplorerTypeColumnMinWidth
            typeColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Left

            Dim sizeColumn As DRAVOLIOListViewColumn = Me._list.AddColumn("Size", ZenleNor.Values.FileBrowserTokens.ExplorerSizeColumnWidth)
            sizeColumn.MinWidthDip = ZenleNor.Values.FileBrowserTokens.ExplorerSizeColumnMinWidth
            sizeColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Right

            Dim dateModifiedColumn As DRAVOLIOListViewColumn = Me._list.AddColumn("Date modified", ZenleNor.Values.FileBrowserTokens.ExplorerDateModifiedColumnWidth)
            dateModifiedColumn.MinWidthDip = ZenleNor.Values.FileBrowserTokens.ExplorerDateModifiedColumnMinWidth
            dateModifiedColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Left
        End Sub

        ''' <summary>
        ''' Shows only a placeholder row while the current folder is loading. Otherwise it filters
        ''' children by the search, sorts them, and renders them either grouped (for the computer
        ''' root) or flat. The sort state is then pushed to the list header in both cases.
        ''' </summary>
        Private Sub PopulateListFromCurrentFolder()
            Call Me._list.ClearItems()

            If Me._loadingFolder IsNot Nothing AndAlso Object.ReferenceEquals(Me._loadingFolder, Me._currentFolder) Then
                Call Me._list.AddItem(DRAVOLIOListViewItem.CreateGroupHeader("Loading folder..."))
                Return
            End If

            If Me._currentFolder Is Nothing Then
                Return
            End If

            If Not Me._currentFolder.IsFolder Then
                Return
            End If

            If Me._currentFolder.Children Is Nothing Then
                Return
            End If

            Dim filteredChildren As New List(Of DRAVOLIOFileExplorerItem)()

            For Each child As DRAVOLIOFileExplorerItem In Me._currentFolder.Children
                If child Is Nothing Then
                    Continue For
                End If

                If Not Me.MatchesSearch(child) Then
                    Continue For
                End If

                filteredChildren.Add(child)
            Next

            Me.SortItems(filteredChildren)

            ' Groups are filled from the already sorted list, so the sort order holds within each
            ' group.
            If Me._currentFolder.LocationKind = DRAVOLIOFileExplorerLocationKind.VirtualRoot OrElse
               Me._currentFolder.IconKind = DRAVOLIOIconObjectKind.Computer Then

                Me.PopulateComputerRootGroups(filteredChildren)
                Call Me._list.SetSortState(Me._sortColumnIndex, Me._sortDirection)

                Return
            End If

            For Each child As DRAVOLIOFileExplorerItem In filteredChildren
                Call Me._list.AddItem(CreateListViewItem(child))
            Next

            Call Me._list.SetSortState(Me._sortColumnIndex, Me._sortDirection)
        End Sub

        ''' <summary>
        ''' The first matching test decides each item's group: Computer icon, quick access kinds,
        ''' drive root, shell system kinds, then Other. Groups appear in this fixed order, and
        ''' AddListGroup skips empty ones along with their headers.
        ''' </summary>
        Private Sub PopulateComputerRootGroups(ByVal items As List(Of DRAVOLIOFileExplorerItem))
            If items Is Nothing Then Return

            Dim thisPCItems As New List(Of DRAVOLIOFileExplorerItem)()
            Dim quickAccessItems As New List(Of DRAVOLIOFileExplorerItem)()
            Dim drivesItems As New List(Of DRAVOLIOFileExplorerItem)()
            Dim systemItems As New List(Of DRAVOLIOFileExplorerItem)()
            Dim otherItems As New List(Of DRAVOLIOFileExplorerItem)()

            For Each item As DRAVOLIOFileExplorerItem In items
                If item Is Nothing Then Continue For

                If item.IconKind = DRAVOLIOIconObjectKind.Computer Then
                    thisPCItems.Add(item)

                ElseIf IsQuickAccessItem(item) Then
                    quickAccessItems.Add(item)

                ElseIf item.LocationKind = DRAVOLIOFileExplorerLocationKind.DriveRoot Then
                    drivesItems.Add(item)

                ElseIf IsSystemShellItem(item) Then
                    systemItems.Add(item)

                Else
                    otherItems.Add(item)

                End If
            Next

            Call Me.AddListGroup("This PC", thisPCItems)
            Call Me.AddListGroup("Quick access", quickAccessItems)
            Call Me.AddListGroup("Drives", drivesItems)
            Call Me.AddListGroup("System locations", systemItems)
            Call Me.AddListGroup("Other", otherItems)
        End Sub

        Private Sub AddListGroup(ByVal title As String, ByVal items As List(Of DRAVOLIOFileExplorerItem))
            If items Is Nothing OrElse items.Count <= 0 Then
                Return
            End If

            Call Me._list.AddItem(DRAVOLIOListViewItem.CreateGroupHeader(title))

            For Each item As DRAVOLIOFileExplorerItem In items
                If item Is Nothing Then
                    Continue For
                End If

                Call Me._list.AddItem(CreateListViewItem(item))
            Next
        End Sub

        ''' <summary>
        ''' The model goes in Tag so GetSelectedListModel can recover it. The subitems follow
        ''' columns 1 to 3. Callers skip Nothing before calling, since model is read without a
        ''' check.
        ''' </summary>
        Private Shared Function CreateListViewItem(ByVal model As DRAVOLIOFileExplorerItem) As DRAVOLIOListViewItem
            Dim item As New DRAVOLIOListViewItem(GetListPrimaryText(model)) With {
        .Tag = model,
        .IsFolder = model.IsFolder,
        .Enabled = True
    }

            item.SetSubItems(New String() {
        GetTypeText(model),
        GetSizeText(model),
        GetDateModifiedText(model)
    })

            Return item
        End Function

        ''' <summary>
        ''' Sorts in place and leaves lists of zero or one item untouched. List.Sort is not stable,
        ''' so items that compare equal may change relative order.
        ''' </summary>
        Private Sub SortItems(ByVal items As List(Of DRAVOLIOFileExplorerItem))
            If items Is Nothing OrElse items.Count <= 1 Then Return

            items.Sort(AddressOf Me.CompareItems)
        End Sub

        ''' <summary>
        ''' Nothing sorts first, and folders come before files in both directions, because those
        ''' checks return before the direction is applied. For example, when sorting by size
        ''' descending, folders still sit on top. Text columns compare ordinally and ignore case.
        ''' </summary>
        Private Function CompareItems(ByVal first As DRAVOLIOFileExplorerItem, ByVal second As DRAVOLIOFileExplorerItem) As Integer
            If first Is Nothing AndAlso second Is Nothing Then Return 0
            If first Is Nothing Then Return -1
            If second Is Nothing Then Return 1

            If first.IsFolder AndAlso Not second.IsFolder Then Return -1
            If Not first.IsFolder AndAlso second.IsFolder Then Return 1

            Dim compareResult As Integer

            Select Case Me._sortColumnIndex
                Case 0
                    compareResult = StringComparer.OrdinalIgnoreCase.Compare(
                GetListPrimaryText(first),
                GetListPrimaryText(second)
            )
                Case 1
                    compareResult = StringComparer.OrdinalIgnoreCase.Compare(
                GetTypeText(first),
                GetTypeText(second)
            )
                Case 2
                    compareResult = CompareNullableLong(
                first.SizeBytes,
                second.SizeBytes
            )
                Case 3
                    compareResult = CompareNullableDate(
                first.LastWriteTime,
                second.LastWriteTime
            )
                Case Else
                    compareResult = StringComparer.OrdinalIgnoreCase.Compare(
                GetListPrimaryText(first),
                GetListPrimaryText(second)
            )
            End Select

            If Me._sortDirection = DRAVOLIOListViewSortDirection.Descending Then
                compareResult = -compareResult
            End If

            Return compareResult
        End Function

        ''' <summary>
        ''' A missing value sorts before any value when ascending. For example, sizes {Nothing, 10,
        ''' 5} become Nothing, 5, 10.
        ''' </summary>
        Private Shared Function CompareNullableLong(ByVal first As Long?, ByVal second As Long?) As Integer
            If first.HasValue AndAlso second.HasValue Then
                Return first.Value.CompareTo(second.Value)
            End If

            If first.HasValue Then
                Return 1
            End If

            If second.HasValue Then
                Return -1
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Same rule as CompareNullableLong: a missing date sorts before any date when ascending.
        ''' </summary>
        Private Shared Function CompareNullableDate(ByVal first As Date?, ByVal second As Date?) As Integer
            If first.HasValue AndAlso second.HasValue Then
                Return Date.Compare(first.Value, second.Value)
            End If

            If first.HasValue Then
                Return 1
            End If

            If second.HasValue Then
                Return -1
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Folders and items with no known size show a blank cell.
        ''' </summary>
        Private Shared Function GetSizeText(ByVal item As DRAVOLIOFileExplorerItem) As String
            If item Is Nothing Then
                Return String.Empty
            End If

            If item.IsFolder Then
                Return String.Empty
            End If

            If Not item.SizeBytes.HasValue Then
                Return String.Empty
            End If

            Return FormatFileSize(item.SizeBytes.Value)
        End Function

        Private Shared Function GetDateModifiedText(ByVal item As DRAVOLIOFileExplorerItem) As String
            If item Is Nothing Then
                Return String.Empty
            End If

            If Not item.LastWriteTime.HasValue Then
                Return String.Empty
            End If

            ' Uses a fixed year-month-day, 24-hour pattern with no seconds.
            Return item.LastWriteTime.Value.ToString("yyyy-MM-dd HH:mm")
        End Function

        ''' <summary>
        ''' Negative sizes give an empty string. The value is divided by 1024 until it is below 1024
        ''' or reaches TB. Bytes show as a whole number and larger units show up to two decimals:
        ''' 1023 gives "1023 B", 1536 gives "1.5 KB", 1048576 gives "1 MB".
        ''' </summary>
        Private Shared Function FormatFileSize(ByVal sizeBytes As Long) As String
            If sizeBytes < 0L Then
                Return String.Empty
            End If

            Dim size As Double = sizeBytes
            Dim units() As String = {"B", "KB", "MB", "GB", "TB"}
            Dim unitIndex As Integer = 0

            While size >= 1024.0 AndAlso unitIndex < units.Length - 1
                size /= 1024.0
                unitIndex += 1
            End While

            If unitIndex = 0 Then
                Return CLng(size).ToString() & " " & units(unitIndex)
            End If

            Return size.ToString("0.##") & " " & units(unitIndex)
        End Function

        ''' <summary>
        ''' An empty query matches everything. Otherwise an item matches when its display name,
        ''' canonical path or type text contains the query, ignoring case; for example, "pdf"
        ''' matches a ".pdf" file through its "PDF File" type text.
        ''' </summary>
        Private Function MatchesSearch(ByVal item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then
                Return False
            End If

            If String.IsNullOrWhiteSpace(Me._searchQuery) Then
                Return True
            End If

            Dim query As String = Me._searchQuery.Trim()
            If query.Length <= 0 Then
                Return True
            End If

            If ContainsText(item.DisplayName, query) Then
                Return True
            End If

            If ContainsText(item.BuildCanonicalPath(), query) Then
                Return True
            End If

            If ContainsText(GetTypeText(item), query) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' A blank source never matches, while a blank value always matches a non-blank source.
        ''' </summary>
        Private Shared Function ContainsText(ByVal source As String, ByVal value As String) As Boolean
            If String.IsNullOrWhiteSpace(source) Then
                Return False
            End If

            If String.IsNullOrWhiteSpace(value) Then
                Return True
            End If

            Return (source.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0)
        End Function

        ''' <summary>
        ''' Uses DisplayName, otherwise the last segment of the canonical path after trailing
        ''' backslashes are trimmed (for example, "C:\Data\" gives "Data"). If GetFileName throws,
        ''' the full path is shown instead, and "(Unnamed)" is used when there is no path at all.
        ''' </summary>
        Private Shared Function GetListPrimaryText(ByVal item As DRAVOLIOFileExplorerItem) As String
            If item Is Nothing Then
                Return String.Empty
            End If

            If Not String.IsNullOrWhiteSpace(item.DisplayName) Then
                Return item.DisplayName
            End If

            Dim canonicalPath As String = item.BuildCanonicalPath()

            If Not String.IsNullOrWhiteSpace(canonicalPath) Then
                Try
                    Return System.IO.Path.GetFileName(canonicalPath.TrimEnd("\"c))
                Catch ex As Exception
                    Call DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                    Return canonicalPath
                End Try
            End If

            Return "(Unnamed)"
        End Function

        ''' <summary>
        ''' Chooses the text by location kind. A file with an extension gets it upper-cased without
        ''' the leading dot plus " File" (".txt" gives "TXT File"). Kinds not listed fall back to
        ''' IsFolder.
        ''' </summary>
        Private Shared Function GetTypeText(ByVal item As DRAVOLIOFileExplorerItem) As String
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
            End Select

            Return If(item.IsFolder, "Folder", "File")
        End Function

        Private Shared Function IsDriveOrComputer(ByVal item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then
                Return False
            End If

            If item.LocationKind = DRAVOLIOFileExplorerLocationKind.DriveRoot Then
                Return True
            End If

            If item.IconKind = DRAVOLIOIconObjectKind.Computer Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Decides the "System locations" group on the computer root.
        ''' </summary>
        Private Shared Function IsSystemShellItem(ByVal item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then
                Return False
            End If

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
        ''' These icon kinds go into the "Quick access" group, which PopulateComputerRootGroups
        ''' checks before drive roots.
        ''' </summary>
        Private Shared Function IsQuickAccessItem(ByVal item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then
                Return False
            End If

            Select Case item.IconKind
                Case DRAVOLIOIconObjectKind.KnownFolder,
                     DRAVOLIOIconObjectKind.MusicFolder,
                     DRAVOLIOIconObjectKind.PicturesFolder,
                     DRAVOLIOIconObjectKind.VideosFolder
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' The flag is set before cancelling, so a completion already posted is dropped by
        ''' CompleteAsyncFolderLoad and BeginAsyncFolderLoad starts nothing new.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
            Call Me.CancelPendingFolderLoad()
        End Sub


    End Class

End Namespace
