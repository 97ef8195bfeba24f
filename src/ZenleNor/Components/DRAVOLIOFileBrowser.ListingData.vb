' Loads and holds the browser's listing and its selection. Root listings are built synchronously.
' A folder's contents are read, filtered and sorted on a background task, and
' CompleteAsyncItemLoad is posted back through PostToUi. There a generation number kept under
' _loadGate discards results from any load that was cancelled or superseded. Selection is a
' case-insensitive set of full paths plus a primary index into _items. ReconcileSelectionWithItems
' re-derives that index after each reload. The list control's selection is pushed from this state
' under the _syncingListSelection guard, so its change events do not echo back into
' RebuildSelectionFromList.
Imports ZenleNor.Diagnostics
Imports ZenleNor.FileSystem
Imports ZenleNor.Performance
Imports ZenleNor.Theming

Namespace ZenleNor.Components
    Partial Friend NotInheritable Class DRAVOLIOFileBrowser

        ''' <summary>
        ''' Shows the computer root level. The path is cleared directly, bypassing the CurrentPath
        ''' setter and its normalization. The entries come from the root builder, not from the
        ''' provider's GetRoots that RefreshItems uses for an empty path.
        ''' </summary>
        Friend Sub LoadRoots()
            ' Cancelling first makes any folder load still in flight stale, so it cannot overwrite
            ' these roots when it completes.
            CancelPendingItemLoad()
            _currentPath = String.Empty
            _isLoadingItems = False
            ClearSelectionInternal(False)
            _items.Clear()
            If _computerRootBuilder IsNot Nothing Then
                _items.AddRange(_computerRootBuilder.BuildChildren(True, True))
            End If
            PopulateListFromItems()
            ' The events follow the repopulated list, so handlers that read Items or the selection
            ' see the new state.
            RaiseEvent CurrentPathChanged(Me, EventArgs.Empty)
            RaiseEvent ItemsChanged(Me, EventArgs.Empty)
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Takes one of three routes: with no provider the listing is emptied, an empty path loads
        ''' roots synchronously, and any other path starts a background load. On that last route,
        ''' ItemsChanged is raised only when the load completes.
        ''' </summary>
        Friend Sub RefreshItems()
            If _provider Is Nothing Then
                CancelPendingItemLoad()
                _isLoadingItems = False
                _items.Clear()
                ClearSelectionInternal(False)
                PopulateListFromItems()
                RaiseEvent ItemsChanged(Me, EventArgs.Empty)
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
                Exit Sub
            End If

            If String.IsNullOrWhiteSpace(_currentPath) Then
                CancelPendingItemLoad()
                _isLoadingItems = False
                _items.Clear()

                ' Providers that support cancellation get CancellationToken.None, because this
                ' root read is synchronous and never cancelled.
                Dim cancellableProvider = TryCast(_provider, IFileSystemCancellableProvider)
                If cancellableProvider IsNot Nothing Then
                    _items.AddRange(cancellableProvider.GetRoots(Threading.CancellationToken.None))
                Else
                    _items.AddRange(_provider.GetRoots())
                End If

                ' Reconciling before populating keeps the selected paths that are still present,
                ' so a selection survives a refresh when the same roots come back.
                ReconcileSelectionWithItems(False)
                PopulateListFromItems()
                SyncListSelectionFromSelectionState()
                RaiseEvent ItemsChanged(Me, EventArgs.Empty)
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
                Exit Sub
            End If

            ' The hidden flag and filter are captured now and passed by value. Changing them later
            ' starts a new load rather than affecting this one.
            BeginAsyncItemLoad(_currentPath, _showHidden, _filter)
        End Sub

        ''' <summary>
        ''' The listing is cleared and the loading row shown at once on the calling thread. Only the
        ''' child read, the filter and the sort run on the thread pool.
        ''' </summary>
        Private Sub BeginAsyncItemLoad(path As String, includeHidden As Boolean, filterText As String)
            Dim normalized = If(path, String.Empty)
            If String.IsNullOrWhiteSpace(normalized) Then Exit Sub

            Dim cancellation As Threading.CancellationTokenSource
            Dim generation As Integer
            ' Cancelling the previous source, bumping the generation and installing the new source
            ' happen under one lock. For example, if a load at generation 5 is superseded by one
            ' at 6, the completion for 5 sees 6 and exits.
            SyncLock _loadGate
                CancelPendingItemLoadNoLock()
                _loadGeneration += 1
                generation = _loadGeneration
                cancellation = New Threading.CancellationTokenSource()
                _loadCancellation = cancellation
                _isLoadingItems = True
            End SyncLock

            _items.Clear()
            PopulateListFromItems()
            SafeInvalidate()

            Dim ct = cancellation.Token
            DRAVOLIOPerformanceSystem.RecordAsyncLoadStarted()
            ' Passing ct to Task.Run means a load cancelled before it starts never runs and posts
            ' no completion. The generation bump from that cancel already covers this case.
            Threading.Tasks.Task.Run(Sub()
                                         Dim children As List(Of FileSystemEntry) = Nothing
                                         Dim canceled = False
                                         Try
                                             ct.ThrowIfCancellationRequested()
                                             ' A bare folder entry is built from the path alone,
                                             ' because the loader only needs its path to return
                                             ' the children.
                                             Dim folderEntry As New FileSystemEntry() With {
                                            .Name = normalized,
                                            .FullPath = normalized,
                                            .EntryType = FileSystemEntryType.Folder
                                        }
                                             children = _childrenLoader.GetChildren(folderEntry, includeHidden, ct)
                                             ct.ThrowIfCancellationRequested()
                                             ' ApplyFilter turns a null child list into an empty
                                             ' one, so the sort below never receives Nothing.
                                             children = ApplyFilter(children, filterText)
                                             ' Folder-like entries sort before files, then by name
                                             ' using the current culture and ignoring case. For
                                             ' example, the order is folder "Docs", then "a.txt",
                                             ' then "B.txt".
                                             children = children.OrderBy(Function(x) If(x.IsFolderLike, 0, 1)).
                    ThenBy(Function(x) x.Name, StringComparer.CurrentCultureIgnoreCase).
                    ToList()
                                             ct.ThrowIfCancellationRequested()
                                             DRAVOLIOPerformanceSystem.RecordAsyncLoadCompleted()
                                         Catch ex As OperationCanceledException
                                             canceled = True
                                             DRAVOLIOPerformanceSystem.RecordAsyncLoadCancelled()
                                         Catch ex As Exception
                                             DRAVOLIOPerformanceSystem.RecordAsyncLoadFailed()
                                             DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(BeginAsyncItemLoad), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.Loading.vb", 162)
                                             children = New List(Of FileSystemEntry)()
                                         End Try

                                         ' Every outcome is posted back, cancellation included,
                                         ' and the UI side decides whether it still applies.
                                         PostToUi(Sub()
                                                      CompleteAsyncItemLoad(generation, normalized, children, canceled)
                                                  End Sub)
                                     End Sub, ct)
        End Sub

        ''' <summary>
        ''' Applies results only when the browser is not disposed, the generation still matches, the
        ''' load was not cancelled, and the current path still equals the loaded path ignoring case.
        ''' </summary>
        Private Sub CompleteAsyncItemLoad(generation As Integer, path As String, children As List(Of FileSystemEntry), canceled As Boolean)
            If _disposedLocal Then Exit Sub
            SyncLock _loadGate
                If generation <> _loadGeneration Then Exit Sub
                If canceled Then Exit Sub

                _isLoadingItems = False
                ' The source is disposed here only when the generation matches. A superseded
                ' source was already cancelled and disposed by CancelPendingItemLoadNoLock.
                If _loadCancellation IsNot Nothing Then
                    _loadCancellation.Dispose()
                    _loadCancellation = Nothing
                End If
            End SyncLock

            If Not String.Equals(_currentPath, path, StringComparison.OrdinalIgnoreCase) Then Exit Sub

            _items.Clear()
            If children IsNot Nothing Then _items.AddRange(children)
            ' This follows the same order as the synchronous root route: prune the selection to
            ' the new items, rebuild the rows, then push the primary index to the list.
            ReconcileSelectionWithItems(False)
            PopulateListFromItems()
            SyncListSelectionFromSelectionState()
            RaiseEvent ItemsChanged(Me, EventArgs.Empty)
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Besides cancelling, the generation bump invalidates a completion that is already queued
        ''' on the UI thread, which the token alone could not stop.
        ''' </summary>
        Private Sub CancelPendingItemLoad()
            SyncLock _loadGate
                CancelPendingItemLoadNoLock()
                _loadGeneration += 1
                _isLoadingItems = False
            End SyncLock
        End Sub

        ''' <summary>
        ''' Callers must hold _loadGate. The field is cleared before Cancel, so the source is
        ''' cancelled and disposed exactly once even if Cancel throws. Failures from both calls are
        ''' swallowed.
        ''' </summary>
        Private Sub CancelPendingItemLoadNoLock()
            Dim c = _loadCancellation
            _loadCancellation = Nothing
            If c Is Nothing Then Exit Sub
            Try
                c.Cancel()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(CancelPendingItemLoadNoLock), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.Loading.vb", 231)
            Finally
                Try
                    c.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(CancelPendingItemLoadNoLock), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.Loading.vb", 236)
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Prefers the runtime services. It falls back to the SynchronizationContext captured at
        ''' construction only when those services are absent or decline the post. With neither
        ''' available, the action is not run.
        ''' </summary>
        Private Sub PostToUi(action As Action)
            If action Is Nothing Then Exit Sub

            If _runtimeServices IsNot Nothing AndAlso _runtimeServices.PostToUiThread(action, NameOf(DRAVOLIOFileBrowser) & ".AsyncCompletion") Then
                Exit Sub
            End If

            Dim sc = _uiContext
            If sc Is Nothing Then Exit Sub

            Try
                ' The action travels as the post state and is cast back inside the callback.
                sc.Post(Sub(state As Object)
                            Dim callback = TryCast(state, Action)
                            If callback IsNot Nothing Then callback()
                        End Sub, action)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(PostToUi), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FilePicker\Browser\DRAVOLIOFileBrowser.Loading.vb", 262)
            End Try
        End Sub

        ''' <summary>
        ''' Does nothing when there is no provider or the browser already shows the roots. A blank
        ''' parent path means the current folder is a root, so the computer root level is shown.
        ''' Otherwise the CurrentPath setter loads the parent.
        ''' </summary>
        Friend Sub NavigateUp()
            If _provider Is Nothing Then Exit Sub
            If String.IsNullOrWhiteSpace(_currentPath) Then Exit Sub

            Dim parentPath = _provider.GetParentPath(_currentPath)
            If String.IsNullOrWhiteSpace(parentPath) Then
                LoadRoots()
                Exit Sub
            End If
            CurrentPath = parentPath
        End Sub

        ''' <summary>
        ''' An index of -1 clears the selection, and any other value outside the item range is
        ''' ignored.
        ''' </summary>
        Friend Sub SelectIndex(index As Integer)
            If index < -1 OrElse index >= _items.Count Then Exit Sub
            If index = -1 Then
                ClearSelection()
                Exit Sub
            End If

            SelectOnly(index)
        End Sub

        ''' <summary>
        ''' Makes the item at index the only selection and the primary index. Refused items and
        ''' items with a blank path are ignored. The list is synced even when nothing changed, so a
        ''' list row selected by other means is put back in line.
        ''' </summary>
        Friend Sub SelectOnly(index As Integer)
            If index < 0 OrElse index >= _items.Count Then Exit Sub
            Dim item = _items(index)
            If item Is Nothing OrElse Not CanSelect(item) Then Exit Sub

            Dim path = If(item.FullPath, String.Empty)
            If String.IsNullOrWhiteSpace(path) Then Exit Sub

            Dim changed = False
            ' For example, with {a} selected and the index on a, nothing changes and no event is
            ' raised. With {a, b} selected, selecting a reduces the set to {a}.
            If _selectedPaths.Count <> 1 OrElse Not _selectedPaths.Contains(path) Then
                _selectedPaths.Clear()
                _selectedPaths.Add(path)
                changed = True
            End If

            If _selectedIndex <> index Then
                _selectedIndex = index
                changed = True
            End If

            If changed Then MarkFileBrowserSelectionSnapshotDirty()
            SyncListSelectionFromSelectionState()

            If changed Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' In single-select mode this replaces the selection with the item. In multi-select mode it
        ''' adds or removes the item's path. ReconcileSelectionWithItems then recomputes the primary
        ''' index as the first selected item in _items order. For example, with items [a, b, c] and
        ''' {c} selected, toggling a gives {a, c} and a primary index of 0.
        ''' </summary>
        Friend Sub ToggleSelection(index As Integer)
            If index < 0 OrElse index >= _items.Count Then Exit Sub
            Dim item = _items(index)
            If item Is Nothing OrElse Not CanSelect(item) Then Exit Sub

            Dim path = If(item.FullPath, String.Empty)
            If String.IsNullOrWhiteSpace(path) Then Exit Sub

            Dim changed = False

            If _selectionPolicy Is Nothing OrElse Not _selectionPolicy.AllowMultiSelect Then
                If _selectedPaths.Count <> 1 OrElse Not _selectedPaths.Contains(path) Then
                    _selectedPaths.Clear()
                    _selectedPaths.Add(path)
                    changed = True
                End If
            Else
                If _selectedPaths.Contains(path) Then
                    _selectedPaths.Remove(path)
                Else
                    _selectedPaths.Add(path)
                End If
                ' Toggling always changes the set, so in multi-select mode an event is raised on
                ' every call.
                changed = True
            End If

            If changed Then MarkFileBrowserSelectionSnapshotDirty()
            ReconcileSelectionWithItems(False)
            SyncListSelectionFromSelectionState()

            If changed Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' SelectionChanged is raised inside ClearSelectionInternal before the list is resynced, so
        ''' handlers run while the list row is still selected.
        ''' </summary>
        Friend Sub ClearSelection()
            Dim changed = ClearSelectionInternal(True)
            If Not changed Then Exit Sub

            SyncListSelectionFromSelectionState()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Membership is by path, so two items with the same full path report the same state.
        ''' </summary>
        Friend Function IsSelected(index As Integer) As Boolean
            If index < 0 OrElse index >= _items.Count Then Return False
            Dim item = _items(index)
            If item Is Nothing Then Return False
            Return _selectedPaths.Contains(If(item.FullPath, String.Empty))
        End Function

        ''' <summary>
        ''' Moves the list's own selected row without changing the browser's selection state. The
        ''' guard flag stops OnListSelectionChanged from rebuilding the selection from this change.
        ''' </summary>
        Friend Sub EnsureVisible(index As Integer)
            If index < 0 OrElse index >= _items.Count Then Exit Sub
            If _list Is Nothing Then Exit Sub
            If _list.SelectedIndex = index Then Exit Sub
            _syncingListSelection = True
            Try
                _list.SelectedIndex = index
            Finally
                _syncingListSelection = False
            End Try
        End Sub

        ''' <summary>
        ''' Finds the row by reference, so only the same instance handed out by Items matches, not
        ''' merely an equal path. Only drives and folders with a path can be renamed, and focus
        ''' moves to the list before the editor opens.
        ''' </summary>
        Friend Function BeginInlineRenameEntry(entry As FileSystemEntry) As Boolean
            If entry Is Nothing Then Return False
            If _list Is Nothing Then Return False
            If Not CanInlineRename(entry) Then Return False

            For Each item In _list.Items
                If item Is Nothing Then Continue For
                If Not Object.ReferenceEquals(TryCast(item.Tag, FileSystemEntry), entry) Then Continue For

                RequestFocus(_list)
                Return _list.BeginInlineRename(item, True)
            Next

            Return False
        End Function

        ''' <summary>
        ''' Runs when the user changes the list's selection. It rebuilds the paths and the primary
        ''' index from the list rows, keeping only entries still in _items that the policy accepts.
        ''' SelectionChanged is raised only if the signature differs before and after.
        ''' </summary>
        Private Sub RebuildSelectionFromList()
            If _list Is Nothing Then Exit Sub

            ' The signature joins the primary index and the sorted paths, so a rebuild that lands
            ' on the same selection raises no event.
            Dim previousSignature = BuildSelectionSignature()
            _selectedPaths.Clear()
            _selectedIndex = -1
            MarkFileBrowserSelectionSnapshotDirty()

            Dim selectedListItems = _list.SelectedItems
            If _selectionPolicy Is Nothing OrElse Not _selectionPolicy.AllowMultiSelect Then
                Dim selectedListItem = _list.SelectedItem
                If selectedListItem IsNot Nothing Then
                    Dim selectedEntry = TryCast(selectedListItem.Tag, FileSystemEntry)
                    ' An entry the policy refuses is neither added nor made the primary index.
                    Dim index = _items.IndexOf(selectedEntry)
                    If selectedEntry IsNot Nothing AndAlso index >= 0 Then
                        If CanSelect(selectedEntry) AndAlso Not String.IsNullOrWhiteSpace(selectedEntry.FullPath) Then
                            _selectedIndex = index
                            _selectedPaths.Add(selectedEntry.FullPath)
                        End If
                    End If
                End If

                If selectedListItems IsNot Nothing AndAlso selectedListItems.Count > 1 Then
                    ' Single selection mode drops extra list selections
                    SyncListSelectionFromSelectionState()
                End If
            ElseIf selectedListItems IsNot Nothing Then
                For Each listItem In selectedListItems
                    Dim e = TryCast(listItem.Tag, FileSystemEntry)
                    Dim index = _items.IndexOf(e)
                    If e IsNot Nothing AndAlso index >= 0 Then
                        ' The primary index is the first row the policy allows, in the order the
                        ' list reports them.
                        If CanSelect(e) AndAlso Not String.IsNullOrWhiteSpace(e.FullPath) Then
                            If _selectedIndex < 0 Then _selectedIndex = index
                            _selectedPaths.Add(e.FullPath)
                        End If
                    End If
                Next
            End If

            MarkFileBrowserSelectionSnapshotDirty()
            Dim newSignature = BuildSelectionSignature()
            If Not String.Equals(previousSignature, newSignature, StringComparison.Ordinal) Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' The guard keeps the SelectedIndexChanged caused by this assignment from re-entering
        ''' RebuildSelectionFromList.
        ''' </summary>
        Private Sub SyncListSelectionFromSelectionState()
            If _list Is Nothing Then Exit Sub

            _syncingListSelection = True
            Try
                SyncListSelectionFromSelectionStateCore()
            Finally
                _syncingListSelection = False
            End Try
        End Sub

        ''' <summary>
        ''' Only the primary index is pushed to the list, used as a row number. This relies on
        ''' PopulateListFromItems adding rows in _items order. A missing or out-of-range index
        ''' deselects the list.
        ''' </summary>
        Private Sub SyncListSelectionFromSelectionStateCore()
            If _list Is Nothing Then Exit Sub

            If _selectedIndex >= 0 AndAlso _selectedIndex < _items.Count Then
                _list.SelectedIndex = _selectedIndex
                Exit Sub
            End If

            _list.SelectedIndex = -1
        End Sub

        Private Shared Function CanInlineRename(item As FileSystemEntry) As Boolean
            If item Is Nothing Then Return False
            Select Case item.EntryType
                Case FileSystemEntryType.Drive, FileSystemEntryType.Folder
                    Return Not String.IsNullOrWhiteSpace(item.FullPath)
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' With no policy, nothing is selectable.
        ''' </summary>
        Private Function CanSelect(item As FileSystemEntry) As Boolean
            If item Is Nothing Then Return False
            If _selectionPolicy Is Nothing Then Return False
            Return _selectionPolicy.CanSelect(item)
        End Function

        ''' <summary>
        ''' Returns whether anything was cleared. Callers that pass False raise their own events
        ''' later or skip them.
        ''' </summary>
        Private Function ClearSelectionInternal(notifySelectionChanged As Boolean) As Boolean
            Dim changed = _selectedPaths.Count > 0 OrElse _selectedIndex <> -1
            _selectedPaths.Clear()
            _selectedIndex = -1
            If changed Then MarkFileBrowserSelectionSnapshotDirty()

            If changed AndAlso notifySelectionChanged Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If

            Return changed
        End Function

        ''' <summary>
        ''' Realigns the selection with the current items in three steps. It drops paths no longer
        ''' listed or now refused, collapses to one path when multi-select is off, and sets the
        ''' primary index to the first item in _items whose path is selected.
        ''' </summary>
        Private Sub ReconcileSelectionWithItems(notifySelectionChanged As Boolean)
            Dim changed = False

            If _selectedPaths.Count > 0 Then
                Dim reconciledPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                For Each item In _items
                    If item Is Nothing Then Continue For
                    Dim path = If(item.FullPath, String.Empty)
                    If String.IsNullOrWhiteSpace(path) Then Continue For
                    If Not _selectedPaths.Contains(path) Then Continue For
                    If Not CanSelect(item) Then Continue For
                    reconciledPaths.Add(path)
                Next

                ' For example, {a, b} selected with only a in the new listing becomes {a}.
                If reconciledPaths.Count <> _selectedPaths.Count OrElse Not _selectedPaths.SetEquals(reconciledPaths) Then
                    _selectedPaths.Clear()
                    For Each path In reconciledPaths
                        _selectedPaths.Add(path)
                    Next
                    changed = True
                    MarkFileBrowserSelectionSnapshotDirty()
                End If
            End If

            If _selectionPolicy Is Nothing OrElse Not _selectionPolicy.AllowMultiSelect Then
                If _selectedPaths.Count > 1 Then
                    ' The primary path is read before clearing, because GetPrimarySelectedPath
                    ' relies on the old index and the old set.
                    Dim primarySelectedPath = GetPrimarySelectedPath()
                    _selectedPaths.Clear()
                    If Not String.IsNullOrWhiteSpace(primarySelectedPath) Then _selectedPaths.Add(primarySelectedPath)
                    changed = True
                    MarkFileBrowserSelectionSnapshotDirty()
                End If
            End If

            ' For example, items [b, a] with {a, b} selected give index 0, and an empty set gives
            ' -1.
            Dim newIndex = -1
            If _selectedPaths.Count > 0 Then
                For index = 0 To _items.Count - 1
                    Dim item = _items(index)
                    If item Is Nothing Then Continue For
                    Dim path = If(item.FullPath, String.Empty)
                    If _selectedPaths.Contains(path) Then
                        newIndex = index
                        Exit For
                    End If
                Next
            End If

            If _selectedIndex <> newIndex Then
                _selectedIndex = newIndex
                changed = True
                MarkFileBrowserSelectionSnapshotDirty()
            End If

            If Not notifySelectionChanged Then Exit Sub
            If changed Then RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Prefers the item at the current primary index if its path is still selected, otherwise
        ''' the first selected item in listing order. An empty string means nothing is selected.
        ''' </summary>
        Private Function GetPrimarySelectedPath() As String
            If _selectedIndex >= 0 AndAlso _selectedIndex < _items.Count Then
                Dim primaryItem = _items(_selectedIndex)
                If primaryItem IsNot Nothing Then
                    Dim selectedPath = If(primaryItem.FullPath, String.Empty)
                    If _selectedPaths.Contains(selectedPath) Then Return primaryItem.FullPath
                End If
            End If

            For Each item In _items
                If item Is Nothing Then Continue For
                Dim path = If(item.FullPath, String.Empty)
                If _selectedPaths.Contains(path) Then Return item.FullPath
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Returns the cached read-only list while it is clean. Otherwise it copies the set, drops
        ''' blank paths and sorts ignoring case, so the order does not depend on how the hash set
        ''' enumerates.
        ''' </summary>
        Private Function EnsureSelectedPathSnapshot() As IReadOnlyList(Of String)
            If Not _selectedPathsSnapshotDirty Then Return _selectedPathsSnapshot

            Dim snapshot As New List(Of String)(_selectedPaths.Count)
            For Each path In _selectedPaths
                If String.IsNullOrWhiteSpace(path) Then Continue For
                snapshot.Add(path)
            Next

            snapshot.Sort(StringComparer.OrdinalIgnoreCase)
            _selectedPathsSnapshot = snapshot.AsReadOnly()
            _selectedPathsSnapshotDirty = False
            Return _selectedPathsSnapshot
        End Function

        ''' <summary>
        ''' Both caches depend on the selection. Every change to _selectedPaths or _selectedIndex
        ''' must call this, or SelectedPaths and the signature go stale.
        ''' </summary>
        Private Sub MarkFileBrowserSelectionSnapshotDirty()
            _selectedPathsSnapshotDirty = True
            _selectionSignatureDirty = True
        End Sub

        ''' <summary>
        ''' For example, a primary index of 2 with paths b and a gives "2|a;b".
        ''' </summary>
        Private Function BuildSelectionSignature() As String
            If _selectionSignatureDirty Then
                Dim paths = EnsureSelectedPathSnapshot()
                _selectionSignatureSnapshot = _selectedIndex.ToString() & "|" & String.Join(";", paths)
                _selectionSignatureDirty = False
            End If

            Return _selectionSignatureSnapshot
        End Function

    End Class
End Namespace
