' Lists the contents of one folder, or a set of roots, from a pluggable file system provider,
' shows them in a details-mode list view, and tracks selection and activation. Changing the path,
' filter, hidden-file flag or provider goes through RefreshItems. RefreshItems loads entries,
' filters and sorts them, reconciles the selection, rebuilds the list and raises ItemsChanged and
' SelectionChanged. Selection is held as a case-insensitive set of full paths plus a primary index
' into the items. It flows both ways: list events rebuild it, and programmatic changes push it
' back into the list. A guard flag stops those pushes from echoing back as list events.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports SkiaSharp

Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.FileSystem
Imports JalriRex.General
Imports JalriRex.Icons
Imports JalriRex.Theming

Namespace JalriRex.Components
    ''' <summary>
    ''' Canonical internal single-pane file browser.
    '''
    ''' Responsibilities
    ''' - Hosts an internal DRAVOLIOListView in Details mode.
    ''' - Uses the live system file system provider by default.
    ''' - Supports selection, activation, current path state, and root selection.
    ''' - Remains a pure browser component with no dialog/window chrome.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileBrowser
        Inherits ControlsBase

        ''' <summary>
        ''' The only child control. Its SelectedIndexChanged and ItemActivated handlers are attached
        ''' in ConfigureList and detached in Dispose.
        ''' </summary>
        Private ReadOnly _list As DRAVOLIOListView

        ''' <summary>
        ''' The provider, the children loader and the root builder are replaced together whenever
        ''' the provider changes, so the two helpers always wrap the current provider.
        ''' </summary>
        Private _provider As IFileSystemProvider
        Private _childrenLoader As FileSystemEntryChildrenLoader
        Private _computerRootBuilder As FileSystemComputerRootBuilder

        ''' <summary>
        ''' The ordered entries currently shown; indexes used by SelectIndex, SelectOnly,
        ''' ToggleSelection and _selectedIndex all refer to this list.
        ''' </summary>
        Private ReadOnly _items As New List(Of FileSystemEntry)
        ''' <summary>
        ''' An empty or blank path means the root view rather than a folder.
        ''' </summary>
        Private _currentPath As String = String.Empty

        ''' <summary>
        ''' Selection is keyed by full path, compared case-insensitively, so it can survive a
        ''' refresh that creates new entry objects for the same files.
        ''' </summary>
        Private ReadOnly _selectedPaths As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Primary index into _items, or -1. It can point at an entry that is not in
        ''' _selectedPaths, for example a non-selectable folder the user clicked.
        ''' </summary>
        Private _selectedIndex As Integer = -1

        Private _showHidden As Boolean = False
        ''' <summary>
        ''' "*.*" (or "*") disables filtering in ApplyFilter; see NormalizeFilter for how blank
        ''' input maps here.
        ''' </summary>
        Private _filter As String = "*.*"

        ''' <summary>
        ''' The policy decides which entries CanSelect accepts and whether several can be selected
        ''' at once.
        ''' </summary>
        Private _selectionPolicy As DRAVOLIOFileBrowserSelectionPolicy = DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(False)

        ''' <summary>
        ''' Set while this class writes the list's SelectedIndex or rebuilds its items, so
        ''' OnListSelectionChanged ignores the resulting events instead of reading back a
        ''' half-updated list.
        ''' </summary>
        Private _syncingListSelection As Boolean = False

        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFileBrowser))

        Friend Event CurrentPathChanged As EventHandler
        Friend Event ItemsChanged As EventHandler
        Friend Event SelectionChanged As EventHandler
        Friend Event ItemActivated As EventHandler(Of FileSystemEntryEventArgs)

        ''' <summary>
        ''' Starts on the local file system. No items are loaded here; the list stays empty until
        ''' CurrentPath, RefreshItems or LoadRoots is called.
        ''' </summary>
        Friend Sub New()
            _provider = New LocalFileSystemProvider()
            _childrenLoader = New FileSystemEntryChildrenLoader(_provider)
            _computerRootBuilder = New FileSystemComputerRootBuilder(_provider)

            ' The list must exist before ConfigureList adds its columns and handlers, and before
            ' RegisterChild attaches it to this component.
            _list = New DRAVOLIOListView() With {
                .Name = "FileBrowserList",
                .ViewMode = DRAVOLIOListViewMode.Details,
                .ChromeMode = DRAVOLIOListViewChromeMode.Embedded
            }

            ConfigureList()
            RegisterChild(_list)
        End Sub

        ''' <summary>
        ''' Passing Nothing leaves the path empty and triggers no load, so the caller must load
        ''' roots or items separately.
        ''' </summary>
        Friend Shared Function Create(Optional currentPath As String = Nothing) As DRAVOLIOFileBrowser
            Dim component As New DRAVOLIOFileBrowser()

            If currentPath IsNot Nothing Then
                component.CurrentPath = currentPath
            End If

            Return component
        End Function

        Friend Sub SetBounds(bounds As SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        ''' <summary>
        ''' A negative width or height is clamped to zero, so (10, 20, -5, 30) gives a rectangle
        ''' from (10, 20) to (10, 50).
        ''' </summary>
        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            BoundsLogical = New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height))
        End Sub

        ''' <summary>
        ''' The With* methods wrap the matching setters and return this instance so calls can be
        ''' chained.
        ''' </summary>
        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOFileBrowser
            SetBounds(bounds)
            Return Me
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOFileBrowser
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Friend Function WithCurrentPath(value As String) As DRAVOLIOFileBrowser
            CurrentPath = value
            Return Me
        End Function

        Friend Function WithFilter(value As String) As DRAVOLIOFileBrowser
            Filter = value
            Return Me
        End Function

        Friend Function WithShowHidden(Optional value As Boolean = True) As DRAVOLIOFileBrowser
            ShowHidden = value
            Return Me
        End Function

        Friend Function WithMultiSelect(Optional value As Boolean = True) As DRAVOLIOFileBrowser
            AllowMultiSelect = value
            Return Me
        End Function

        Friend Property Provider As IFileSystemProvider
            Get
                Return _provider
            End Get
            Set(value As IFileSystemProvider)
                ' Nothing and the same instance are ignored, so the provider cannot be cleared
                ' through this setter and reassigning it does not reload.
                If value Is Nothing Then Return
                If ReferenceEquals(_provider, value) Then Return

                _provider = value
                _childrenLoader = New FileSystemEntryChildrenLoader(_provider)
                _computerRootBuilder = New FileSystemComputerRootBuilder(_provider)

                ' Cleared without notification because RefreshItems raises SelectionChanged
                ' unconditionally. The current path is kept as it was and is not re-normalized by
                ' the new provider.
                ClearSelectionInternal(False)
                RefreshItems()

                SafeInvalidate()
            End Set
        End Property

        Friend Property SelectionPolicy As DRAVOLIOFileBrowserSelectionPolicy
            Get
                Return _selectionPolicy
            End Get
            Set(value As DRAVOLIOFileBrowserSelectionPolicy)
                ' Nothing falls back to the default files-only, single-select policy.
                _selectionPolicy = If(value, DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(False))

                ' When the new policy is single-select, the selection is collapsed to one path,
                ' preferring the entry at _selectedIndex.
                If Not _selectionPolicy.AllowMultiSelect AndAlso _selectedPaths.Count > 1 Then
                    Dim primary As String = GetPrimarySelectedPath()

                    _selectedPaths.Clear()

                    If Not String.IsNullOrWhiteSpace(primary) Then
                        _selectedPaths.Add(primary)
                    End If
                End If

                ' Drops any selected paths the new policy no longer accepts and recomputes the
                ' primary index. This may raise SelectionChanged.
                ReconcileSelectionWithItems(True)
                SyncListSelectionFromSelectionState()
                SafeInvalidate()
            End Set
        End Property

        Friend Property CurrentPath As String
            Get
                Return _currentPath
            End Get
            Set(value As String)
                ' Nothing becomes empty, which means the root view. The value is normalized by the
                ' provider before the comparison, so an equivalent spelling of the current path
                ' does nothing.
                Dim normalized As String = If(value, String.Empty)

                If _provider IsNot Nothing Then
                    normalized = _provider.NormalizePath(normalized)
                End If

                ' The comparison ignores case, so switching from "C:\Temp" to "c:\temp" neither
                ' reloads nor raises events.
                If String.Equals(_currentPath, normalized, StringComparison.OrdinalIgnoreCase) Then Return

                _currentPath = normalized
                ' The selection is cleared silently because RefreshItems raises SelectionChanged.
                ' CurrentPathChanged fires before the reload, so handlers see the new path while
                ' Items still holds the old entries.
                ClearSelectionInternal(False)

                RaiseEvent CurrentPathChanged(Me, EventArgs.Empty)

                RefreshItems()

                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' Returns the internal list itself, so later refreshes show through the same reference.
        ''' </summary>
        Friend ReadOnly Property Items As IReadOnlyList(Of FileSystemEntry)
            Get
                Return _items
            End Get
        End Property

        Friend Property ShowHidden As Boolean
            Get
                Return _showHidden
            End Get
            Set(value As Boolean)
                If _showHidden = value Then Return

                _showHidden = value
                RefreshItems()

                SafeInvalidate()
            End Set
        End Property

        Friend Property Filter As String
            Get
                Return _filter
            End Get
            Set(value As String)
                ' Input is trimmed, and blank input becomes "*.*". Filters that differ only in
                ' case are treated as unchanged.
                Dim normalized As String = NormalizeFilter(value)

                If String.Equals(_filter, normalized, StringComparison.OrdinalIgnoreCase) Then Return

                _filter = normalized
                RefreshItems()

                SafeInvalidate()
            End Set
        End Property

        Friend ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        Friend ReadOnly Property SelectedItem As FileSystemEntry
            Get
                ' Guards against -1 and against an index left out of range.
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then
                    Return Nothing
                End If

                Return _items(_selectedIndex)
            End Get
        End Property

        ''' <summary>
        ''' Built fresh on each call, in display order rather than selection order. Selected paths
        ''' with no matching entry in _items are left out.
        ''' </summary>
        Friend ReadOnly Property SelectedItems As IReadOnlyList(Of FileSystemEntry)
            Get
                Dim results As New List(Of FileSystemEntry)

                For Each item As FileSystemEntry In _items
                    If item Is Nothing Then Continue For
                    If _selectedPaths.Contains(If(item.FullPath, String.Empty)) Then
                        results.Add(item)
                    End If
                Next

                Return results
            End Get
        End Property

        ''' <summary>
        ''' Returns a new list sorted case-insensitively, skipping blank paths. Unlike
        ''' SelectedItems, it does not check the paths against _items.
        ''' </summary>
        Friend ReadOnly Property SelectedPaths As IReadOnlyList(Of String)
            Get
                Return _selectedPaths _
                    .Where(Function(x) Not String.IsNullOrWhiteSpace(x)) _
                    .OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase) _
                    .ToList()
            End Get
        End Property

        Friend Property AllowMultiSelect As Boolean
            Get
                ' A missing policy reads as single-select.
                Return _selectionPolicy IsNot Nothing AndAlso _selectionPolicy.AllowMultiSelect
            End Get
            Set(value As Boolean)
                ' Changes the current policy object in place, so a policy instance that was passed
                ' to SelectionPolicy is changed as well.
                If _selectionPolicy Is Nothing Then
                    _selectionPolicy = DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(value)
                End If

                If _selectionPolicy.AllowMultiSelect = value Then Return

                _selectionPolicy.AllowMultiSelect = value

                ' Turning multi-select off collapses the selection to one primary path, following
                ' the same rule as the SelectionPolicy setter.
                If Not value AndAlso _selectedPaths.Count > 1 Then
                    Dim primary As String = GetPrimarySelectedPath()

                    _selectedPaths.Clear()

                    If Not String.IsNullOrWhiteSpace(primary) Then
                        _selectedPaths.Add(primary)
                    End If
                End If

                ReconcileSelectionWithItems(True)
                SyncListSelectionFromSelectionState()
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' Shows the roots from the root builder (with both flags passed as True). No filter or
        ''' sort is applied, unlike RefreshItems, which uses _provider.GetRoots for an empty path.
        ''' Any later RefreshItems, for example from toggling ShowHidden, replaces this list with
        ''' the provider's roots.
        ''' </summary>
        Friend Sub LoadRoots()
            ' The field is written directly, skipping the setter's normalization and equality
            ' check, so CurrentPathChanged fires even when the path was already empty.
            _currentPath = String.Empty
            ClearSelectionInternal(False)

            _items.Clear()

            If _computerRootBuilder IsNot Nothing Then
                _items.AddRange(_computerRootBuilder.BuildChildren(True, True))
            End If

            PopulateListFromItems()

            RaiseEvent CurrentPathChanged(Me, EventArgs.Empty)
            RaiseEvent ItemsChanged(Me, EventArgs.Empty)
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            SafeInvalidate()
        End Sub

        Friend Sub RefreshItems()
            _items.Clear()

            ' Without a provider the view is emptied, and every event still fires so listeners see
            ' a consistent empty state.
            If _provider Is Nothing Then
                ClearSelectionInternal(False)
                PopulateListFromItems()
                RaiseEvent ItemsChanged(Me, EventArgs.Empty)
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
                Return
            End If

            If String.IsNullOrWhiteSpace(_currentPath) Then
                _items.AddRange(_provider.GetRoots())
            Else
                ' The children loader takes an entry rather than a path, so a folder entry is
                ' built for the current path, using the full path as its name.
                Dim folderEntry As New FileSystemEntry() With {
                    .Name = _currentPath,
                    .FullPath = _currentPath,
                    .EntryType = FileSystemEntryType.Folder
                }

                Dim children As List(Of FileSystemEntry) = _childrenLoader.GetChildren(folderEntry, _showHidden)
                ' Hidden entries are excluded by the loader before the name filter runs.
                ' ApplyFilter always keeps folder-like entries.
                children = ApplyFilter(children, _filter)

                ' Folder-like entries sort first (key 0), then files, each group by name ignoring
                ' case. For example, "b.txt", folder "Alpha" and "a.txt" become Alpha, a.txt,
                ' b.txt.
                _items.AddRange(children _
                    .OrderBy(Function(x) If(x.IsFolderLike, 0, 1)) _
                    .ThenBy(Function(x) x.Name, StringComparer.CurrentCultureIgnoreCase) _
                    .ToList())
            End If

            ' Keeps only selected paths that still exist and are selectable, and moves the primary
            ' index to their new position. No notification is sent here because SelectionChanged
            ' is raised below anyway.
            ReconcileSelectionWithItems(False)
            PopulateListFromItems()
            SyncListSelectionFromSelectionState()

            RaiseEvent ItemsChanged(Me, EventArgs.Empty)
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Does nothing at the root view. If the provider reports no parent, as for a drive root,
        ''' the view switches to LoadRoots instead of setting an empty path.
        ''' </summary>
        Friend Sub NavigateUp()
            If _provider Is Nothing Then Return
            If String.IsNullOrWhiteSpace(_currentPath) Then Return

            Dim parent As String = _provider.GetParentPath(_currentPath)

            If String.IsNullOrWhiteSpace(parent) Then
                LoadRoots()
                Return
            End If

            CurrentPath = parent
        End Sub

        Friend Sub SelectIndex(index As Integer)
            ' -1 clears the selection; any other out-of-range index is ignored silently.
            If index < -1 OrElse index >= _items.Count Then Return

            If index = -1 Then
                ClearSelection()
                Return
            End If

            SelectOnly(index)
        End Sub

        ''' <summary>
        ''' Entries the policy rejects, and entries without a path, are ignored. SelectionChanged
        ''' fires only if the path set or the primary index actually changed.
        ''' </summary>
        Friend Sub SelectOnly(index As Integer)
            If index < 0 OrElse index >= _items.Count Then Return

            Dim item As FileSystemEntry = _items(index)
            If item Is Nothing Then Return
            If Not CanSelect(item) Then Return

            Dim itemPath As String = If(item.FullPath, String.Empty)
            If String.IsNullOrWhiteSpace(itemPath) Then Return

            Dim changed As Boolean = False

            If _selectedPaths.Count <> 1 OrElse Not _selectedPaths.Contains(itemPath) Then
                _selectedPaths.Clear()
                _selectedPaths.Add(itemPath)
                changed = True
            End If

            If _selectedIndex <> index Then
                _selectedIndex = index
                changed = True
            End If

            ' The list is synced even when nothing changed, so a list that drifted, for example
            ' through EnsureVisible, is brought back in line.
            SyncListSelectionFromSelectionState()

            If changed Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' In single-select mode this replaces the selection with the item. In multi-select mode it
        ''' adds or removes the item, and it always counts as a change.
        ''' </summary>
        Friend Sub ToggleSelection(index As Integer)
            If index < 0 OrElse index >= _items.Count Then Return

            Dim item As FileSystemEntry = _items(index)
            If item Is Nothing Then Return
            If Not CanSelect(item) Then Return

            Dim itemPath As String = If(item.FullPath, String.Empty)
            If String.IsNullOrWhiteSpace(itemPath) Then Return

            Dim changed As Boolean = False

            If _selectionPolicy Is Nothing OrElse Not _selectionPolicy.AllowMultiSelect Then
                If _selectedPaths.Count <> 1 OrElse Not _selectedPaths.Contains(itemPath) Then
                    _selectedPaths.Clear()
                    _selectedPaths.Add(itemPath)
                    changed = True
                End If
            Else
                If _selectedPaths.Contains(itemPath) Then
                    _selectedPaths.Remove(itemPath)
                Else
                    _selectedPaths.Add(itemPath)
                End If

                changed = True
            End If

            ' Sets the primary index to the first selected entry in display order, not to the
            ' toggled one. With items 2 and 5 selected, toggling 2 off makes 5 primary, and then
            ' toggling 0 on makes 0 primary.
            ReconcileSelectionWithItems(False)
            SyncListSelectionFromSelectionState()

            If changed Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
            End If
        End Sub

        Friend Sub ClearSelection()
            ' ClearSelectionInternal(True) raises SelectionChanged itself; the list is synced only
            ' when something was actually cleared.
            If ClearSelectionInternal(True) Then
                SyncListSelectionFromSelectionState()
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Checks the path set only, so the entry at SelectedIndex reports False if the policy did
        ''' not let it be selected.
        ''' </summary>
        Friend Function IsSelected(index As Integer) As Boolean
            If index < 0 OrElse index >= _items.Count Then Return False

            Dim item As FileSystemEntry = _items(index)
            If item Is Nothing Then Return False

            Return _selectedPaths.Contains(If(item.FullPath, String.Empty))
        End Function

        ''' <summary>
        ''' Moves only the list's highlighted index under the guard flag. _selectedPaths and
        ''' _selectedIndex are left untouched, so the list can differ from the browser's selection
        ''' until the next sync.
        ''' </summary>
        Friend Sub EnsureVisible(index As Integer)
            If index < 0 OrElse index >= _items.Count Then Return
            If _list Is Nothing Then Return

            If _list.SelectedIndex <> index Then
                _syncingListSelection = True
                Try
                    _list.SelectedIndex = index
                Finally
                    _syncingListSelection = False
                End Try
            End If
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Focus received by the browser is passed straight to the inner list, which handles
        ''' keyboard input.
        ''' </summary>
        Protected Overrides Sub OnGotKeyboardFocus()
            MyBase.OnGotKeyboardFocus()

            If _list IsNot Nothing Then
                RequestFocus(_list)
            End If
        End Sub

        ''' <summary>
        ''' Draws nothing itself; each render only positions the list to the current pixel bounds.
        ''' Bounds of half a pixel or less are skipped, which leaves the list where it was.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 0.5F OrElse pixelBounds.Height <= 0.5F Then Return

            ApplyListLayout(pixelBounds, PixelSnap.SafeDpi(ctx.Dpi))
        End Sub

        ''' <summary>
        ''' A point inside the browser's pixel bounds counts as a hit, including the area covered by
        ''' the list.
        ''' </summary>
        Protected Overrides Function HitTest(ctx As ThemeContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then Return False
            Return GetPixelBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Sub OnBoundsChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Each step is wrapped separately so a failure in one does not stop the rest. Handlers are
        ''' removed before the list is disposed, so events raised during disposal do not reach this
        ''' browser.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Try : RemoveHandler _list.SelectedIndexChanged, AddressOf OnListSelectionChanged : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.vb", 539) : End Try
                Try : RemoveHandler _list.ItemActivated, AddressOf OnListItemActivated : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.vb", 545) : End Try

                Try : UnregisterChild(_list) : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.vb", 551) : End Try
                Try : _list.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.vb", 557) : End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' The column order Name, Size, Type must match the sub-item order set in
        ''' PopulateListFromItems. Name alone has a fill weight, so it takes the spare width.
        ''' </summary>
        Private Sub ConfigureList()
            _list.ClearColumns()

            Dim nameColumn As DRAVOLIOListViewColumn = _list.AddColumn("Name", 260.0F)
            nameColumn.MinWidthDip = 160.0F
            nameColumn.FillWeight = 1.0F
            nameColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Left

            Dim sizeColumn As DRAVOLIOListViewColumn = _list.AddColumn("Size", 96.0F)
            sizeColumn.MinWidthDip = 70.0F
            sizeColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Right

            Dim typeColumn As DRAVOLIOListViewColumn = _list.AddColumn("Type", 120.0F)
            typeColumn.MinWidthDip = 80.0F
            typeColumn.TextAlign = DRAVOLIOListViewColumnTextAlign.Left

            _list.SetIconResolver(DRAVOLIOIconResolverFactory.CreateDefault(), True)

            AddHandler _list.SelectedIndexChanged, AddressOf OnListSelectionChanged
            AddHandler _list.ItemActivated, AddressOf OnListItemActivated
        End Sub

        ''' <summary>
        ''' Converts pixel bounds to logical units by dividing by the DPI scale; at a scale of 1.5,
        ''' pixel bounds 0,0,300,150 become 0,0,200,100.
        ''' </summary>
        Private Sub ApplyListLayout(pixelBounds As SKRect, dpi As Single)
            If _list Is Nothing Then Return

            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)

            _list.BoundsLogical = New SKRect(
                pixelBounds.Left / safeDpi,
                pixelBounds.Top / safeDpi,
                pixelBounds.Right / safeDpi,
                pixelBounds.Bottom / safeDpi)
        End Sub

        ''' <summary>
        ''' Clearing and adding items can move the list's selected index, so the whole rebuild runs
        ''' under the guard. The core sync is called directly because the guard is already held.
        ''' </summary>
        Private Sub PopulateListFromItems()
            If _list Is Nothing Then Return

            _syncingListSelection = True
            Try
                _list.ClearItems()

                For Each entry As FileSystemEntry In _items
                    If entry Is Nothing Then Continue For

                    ' Tag keeps the entry so list events can be mapped back to _items through
                    ' IndexOf.
                    Dim listItem As New DRAVOLIOListViewItem(If(entry.Name, String.Empty)) With {
                        .Tag = entry,
                        .IsFolder = entry.IsFolderLike,
                        .Enabled = True
                    }

                    ' The size column is blank for anything that is not a file, such as folders
                    ' and drives.
                    listItem.SetSubItems(New String() {
                        If(entry.IsFile, FormatFileSize(entry.SizeBytes), String.Empty),
                        ResolveTypeText(entry)
                    })

                    _list.AddItem(listItem)
                Next

                SyncListSelectionFromSelectionStateCore()
            Finally
                _syncingListSelection = False
            End Try
        End Sub

        ''' <summary>
        ''' Only user-driven list changes reach RebuildSelectionFromList; changes made by this class
        ''' are filtered out by the guard.
        ''' </summary>
        Private Sub OnListSelectionChanged(sender As Object, e As EventArgs)
            If _syncingListSelection Then Return
            RebuildSelectionFromList()
        End Sub

        ''' <summary>
        ''' Reads the list's current selected item rather than the event arguments. The browser does
        ''' not navigate on activation; handlers of ItemActivated decide what to do, for example
        ''' setting CurrentPath for a folder.
        ''' </summary>
        Private Sub OnListItemActivated(sender As Object, e As EventArgs)
            If _list Is Nothing Then Return

            Dim listItem As DRAVOLIOListViewItem = _list.SelectedItem
            If listItem Is Nothing Then Return

            Dim entry As FileSystemEntry = TryCast(listItem.Tag, FileSystemEntry)
            If entry Is Nothing Then Return

            Dim index As Integer = _items.IndexOf(entry)
            If index >= 0 Then
                ' The primary index is set even for entries the policy rejects, so SelectOnly
                ' below sees no index change and raises SelectionChanged only if the path set
                ' changes.
                _selectedIndex = index
            End If

            If CanSelect(entry) AndAlso index >= 0 Then
                SelectOnly(index)
            End If

            ' Raised whether or not the policy allows selecting the entry, so folders can be
            ' activated under a files-only policy.
            InvokeItem(entry)
        End Sub

        ''' <summary>
        ''' Rebuilds the path set and primary index from the list. The signatures taken before and
        ''' after decide whether SelectionChanged is raised, so a click that repeats the current
        ''' selection stays silent.
        ''' </summary>
        Private Sub RebuildSelectionFromList()
            If _list Is Nothing Then Return

            Dim previousSignature As String = BuildSelectionSignature()

            _selectedPaths.Clear()
            _selectedIndex = -1

            Dim selectedListItems As IReadOnlyList(Of DRAVOLIOListViewItem) = _list.SelectedItems

            If _selectionPolicy Is Nothing OrElse Not _selectionPolicy.AllowMultiSelect Then
                Dim listItem As DRAVOLIOListViewItem = _list.SelectedItem
                If listItem IsNot Nothing Then
                    Dim entry As FileSystemEntry = TryCast(listItem.Tag, FileSystemEntry)
                    Dim index As Integer = _items.IndexOf(entry)

                    If entry IsNot Nothing AndAlso index >= 0 Then
                        _selectedIndex = index

                        If CanSelect(entry) AndAlso Not String.IsNullOrWhiteSpace(entry.FullPath) Then
                            _selectedPaths.Add(entry.FullPath)
                        End If
                    End If
                End If

                ' In single-select mode, a list that reports several selected items is forced back
                ' to the one primary index.
                If selectedListItems IsNot Nothing AndAlso selectedListItems.Count > 1 Then
                    SyncListSelectionFromSelectionState()
                End If
            Else
                If selectedListItems IsNot Nothing Then
                    For Each listItem As DRAVOLIOListViewItem In selectedListItems
                        Dim entry As FileSystemEntry = TryCast(listItem.Tag, FileSystemEntry)
                        Dim index As Integer = _items.IndexOf(entry)
                        If entry Is Nothing OrElse index < 0 Then Continue For

                        ' In multi-select mode the first item in the list's selection order
                        ' becomes primary, even if the policy rejects it.
                        If _selectedIndex < 0 Then
                            _selectedIndex = index
                        End If

                        If CanSelect(entry) AndAlso Not String.IsNullOrWhiteSpace(entry.FullPath) Then
                            _selectedPaths.Add(entry.FullPath)
                        End If
                    Next
                End If
            End If

            Dim currentSignature As String = BuildSelectionSignature()
            If Not String.Equals(previousSignature, currentSignature, StringComparison.Ordinal) Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
            End If
        End Sub

        Private Sub SyncListSelectionFromSelectionState()
            If _list Is Nothing Then Return

            _syncingListSelection = True
            Try
                SyncListSelectionFromSelectionStateCore()
            Finally
                _syncingListSelection = False
            End Try
        End Sub

        ''' <summary>
        ''' Writes only the primary index to the list. Other paths in a multi-selection are not
        ''' pushed, so the list shows at most one highlighted item from this side.
        ''' </summary>
        Private Sub SyncListSelectionFromSelectionStateCore()
            If _list Is Nothing Then Return

            If _selectedIndex >= 0 AndAlso _selectedIndex < _items.Count Then
                _list.SelectedIndex = _selectedIndex
            Else
                _list.SelectedIndex = -1
            End If
        End Sub

        ''' <summary>
        ''' Without a policy nothing is selectable.
        ''' </summary>
        Private Function CanSelect(item As FileSystemEntry) As Boolean
            If item Is Nothing Then Return False
            If _selectionPolicy Is Nothing Then Return False

            Return _selectionPolicy.CanSelect(item)
        End Function

        ''' <summary>
        ''' Returns whether anything was cleared. Passing False lets callers that raise
        ''' SelectionChanged themselves avoid raising it twice.
        ''' </summary>
        Private Function ClearSelectionInternal(notifySelectionChanged As Boolean) As Boolean
            Dim hadSelection As Boolean = _selectedPaths.Count > 0 OrElse _selectedIndex <> -1

            _selectedPaths.Clear()
            _selectedIndex = -1

            If hadSelection AndAlso notifySelectionChanged Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If

            Return hadSelection
        End Function

        ''' <summary>
        ''' Enforces three rules in order: every selected path is a selectable entry in _items,
        ''' single-select keeps at most one path, and the primary index is the first selected entry
        ''' in display order. For example, {a.txt, b.txt} with b.txt gone after a refresh becomes
        ''' {a.txt}, and the index moves to a.txt's position.
        ''' </summary>
        Private Sub ReconcileSelectionWithItems(notifySelectionChanged As Boolean)
            Dim selectionChanged As Boolean = False

            If _selectedPaths.Count > 0 Then
                Dim visiblePathSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                For Each item As FileSystemEntry In _items
                    If item Is Nothing Then Continue For

                    Dim itemPath As String = If(item.FullPath, String.Empty)
                    If String.IsNullOrWhiteSpace(itemPath) Then Continue For
                    If Not _selectedPaths.Contains(itemPath) Then Continue For
                    If Not CanSelect(item) Then Continue For

                    visiblePathSet.Add(itemPath)
                Next

                ' The count check is a quick test; SetEquals catches sets of equal size with
                ' different members.
                If visiblePathSet.Count <> _selectedPaths.Count OrElse Not _selectedPaths.SetEquals(visiblePathSet) Then
                    _selectedPaths.Clear()

                    For Each path As String In visiblePathSet
                        _selectedPaths.Add(path)
                    Next

                    selectionChanged = True
                End If
            End If

            ' Runs after the visibility pass, so the primary path chosen here is always an entry
            ' that is currently shown.
            If _selectionPolicy Is Nothing OrElse Not _selectionPolicy.AllowMultiSelect Then
                If _selectedPaths.Count > 1 Then
                    Dim primary As String = GetPrimarySelectedPath()

                    _selectedPaths.Clear()

                    If Not String.IsNullOrWhiteSpace(primary) Then
                        _selectedPaths.Add(primary)
                    End If

                    selectionChanged = True
                End If
            End If

            ' Stays -1 when no selected path matches an entry, which also covers an empty
            ' selection.
            Dim newSelectedIndex As Integer = -1

            If _selectedPaths.Count > 0 Then
                For i As Integer = 0 To _items.Count - 1
                    Dim item As FileSystemEntry = _items(i)
                    If item Is Nothing Then Continue For
                    If _selectedPaths.Contains(If(item.FullPath, String.Empty)) Then
                        newSelectedIndex = i
                        Exit For
                    End If
                Next
            End If

            If _selectedIndex <> newSelectedIndex Then
                _selectedIndex = newSelectedIndex
                selectionChanged = True
            End If

            If notifySelectionChanged AndAlso selectionChanged Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Prefers the entry at _selectedIndex when it is selected, then the first selected entry
        ''' in display order. It returns empty when no selected path is currently shown.
        ''' </summary>
        Private Function GetPrimarySelectedPath() As String
            If _selectedIndex >= 0 AndAlso _selectedIndex < _items.Count Then
                Dim selectedItem As FileSystemEntry = _items(_selectedIndex)
                If selectedItem IsNot Nothing AndAlso _selectedPaths.Contains(If(selectedItem.FullPath, String.Empty)) Then
                    Return selectedItem.FullPath
                End If
            End If

            For Each item As FileSystemEntry In _items
                If item Is Nothing Then Continue For
                If _selectedPaths.Contains(If(item.FullPath, String.Empty)) Then
                    Return item.FullPath
                End If
            Next

            Return String.Empty
        End Function

        Private Sub InvokeItem(item As FileSystemEntry)
            If item Is Nothing Then Return
            RaiseEvent ItemActivated(Me, New FileSystemEntryEventArgs(item))
        End Sub

        ''' <summary>
        ''' Builds a text such as "3|C:\a.txt;C:\b.txt". The paths are sorted, so the same set
        ''' always gives the same text regardless of insertion order.
        ''' </summary>
        Private Function BuildSelectionSignature() As String
            Dim paths As String() = _selectedPaths _
                .Where(Function(x) Not String.IsNullOrWhiteSpace(x)) _
                .OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase) _
                .ToArray()

            Return _selectedIndex.ToString() & "|" & String.Join(";", paths)
        End Function

        ''' <summary>
        ''' Redraw failures are swallowed, so a state change never throws just because invalidation
        ''' failed.
        ''' </summary>
        Private Sub SafeInvalidate()
            Try
                InvalidateVisual()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "SafeInvalidate", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.vb", 861)
            End Try
        End Sub

        ''' <summary>
        ''' Trims the input and maps blank or whitespace-only input to "*.*", so the stored filter
        ''' is never blank.
        ''' </summary>
        Private Shared Function NormalizeFilter(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return "*.*"

            Dim normalized As String = value.Trim()

            If String.IsNullOrWhiteSpace(normalized) Then
                Return "*.*"
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' Tokens are separated by semicolons and trimmed. Folder-like entries always pass. "*.ext"
        ''' matches the extension ignoring case, and any other token must equal the whole name;
        ''' there is no other wildcard matching. With "*.txt; readme.md", report.TXT and readme.md
        ''' are kept and notes.doc is dropped.
        ''' </summary>
        Private Shared Function ApplyFilter(items As List(Of FileSystemEntry), filter As String) As List(Of FileSystemEntry)
            If items Is Nothing Then Return New List(Of FileSystemEntry)

            Dim normalizedFilter As String = NormalizeFilter(filter)

            If String.IsNullOrWhiteSpace(normalizedFilter) Then
                Return items
            End If

            If String.Equals(normalizedFilter, "*.*", StringComparison.Ordinal) OrElse
               String.Equals(normalizedFilter, "*", StringComparison.Ordinal) Then
                Return items
            End If

            Dim tokens As String() = normalizedFilter.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            If tokens.Length = 0 Then
                Return items
            End If

            Dim results As New List(Of FileSystemEntry)

            For Each item As FileSystemEntry In items
                If item Is Nothing Then Continue For

                If item.IsFolderLike Then
                    results.Add(item)
                    Continue For
                End If

                Dim matched As Boolean = False

                For Each token As String In tokens
                    Dim normalizedToken As String = If(token, String.Empty).Trim()
                    If String.IsNullOrWhiteSpace(normalizedToken) Then Continue For

                    If String.Equals(normalizedToken, "*.*", StringComparison.Ordinal) OrElse
                       String.Equals(normalizedToken, "*", StringComparison.Ordinal) Then
                        matched = True
                        Exit For
                    End If

                    If normalizedToken.StartsWith("*.", StringComparison.Ordinal) Then
                        ' Keeps the leading dot, so "*.txt" compares against ".txt". An entry with
                        ' no extension never matches an extension token.
                        Dim extension As String = normalizedToken.Substring(1)
                        If String.Equals(item.Extension, extension, StringComparison.OrdinalIgnoreCase) Then
                            matched = True
                            Exit For
                        End If

                        Continue For
                    End If

                    If String.Equals(item.Name, normalizedToken, StringComparison.OrdinalIgnoreCase) Then
                        matched = True
                        Exit For
                    End If
                Next

                If matched Then
                    results.Add(item)
                End If
            Next

            Return results
        End Function

        ''' <summary>
        ''' File types come from the extension without its dot, in upper case; ".jpeg" gives "JPEG
        ''' File", and a file with no extension gives "File".
        ''' </summary>
        Private Shared Function ResolveTypeText(entry As FileSystemEntry) As String
            If entry Is Nothing Then Return String.Empty

            Select Case entry.EntryType
                Case FileSystemEntryType.Drive
                    Return "Drive"
                Case FileSystemEntryType.Folder
                    Return "Folder"
                Case FileSystemEntryType.Special
                    Return "Special"
                Case FileSystemEntryType.FileItem
                    If Not String.IsNullOrWhiteSpace(entry.Extension) Then
                        Return entry.Extension.TrimStart(New Char() {"."c}).ToUpperInvariant() & " File"
                    End If
                    Return "File"
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Uses 1024-based units with at most one decimal, in the current culture's format. 1023
        ''' gives "1023 B", 1536 gives "1.5 KB" and 1048576 gives "1 MB". Negative sizes give blank
        ''' text, and GB is the largest unit, so 5 TiB shows as "5120 GB".
        ''' </summary>
        Private Shared Function FormatFileSize(sizeBytes As Long) As String
            If sizeBytes < 0L Then Return String.Empty

            If sizeBytes < 1024L Then
                Return sizeBytes.ToString() & " B"
            End If

            If sizeBytes < 1024L * 1024L Then
                Return (sizeBytes / 1024.0R).ToString("0.#") & " KB"
            End If

            If sizeBytes < 1024L * 1024L * 1024L Then
                Return (sizeBytes / (1024.0R * 1024.0R)).ToString("0.#") & " MB"
            End If

            Return (sizeBytes / (1024.0R * 1024.0R * 1024.0R)).ToString("0.#") & " GB"
        End Function
    End Class
End Namespace
