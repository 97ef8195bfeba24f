' Defines a file browser control that wraps one embedded details list view. It lists a folder from
' an IFileSystemProvider and tracks a path-based selection under a selection policy. Configuration
' goes through properties and fluent With methods. Changing the provider, path, hidden flag or
' filter reloads the listing, and changing the policy or multi-select flag reconciles the current
' selection. Sizing combines the list view's own measurements with file-browser metrics.
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.FileSystem
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
    Partial Friend NotInheritable Class DRAVOLIOFileBrowser
        Inherits DRAVOLIOControlBase
        Implements IMASIntrinsicSizeContract
        Implements IMASScrollContentSizeContract
        Implements IMASLayoutParticipant
        Implements IMASControlRuntimeServicesConsumer

        ''' <summary>
        ''' The embedded list is created and registered in the constructor and disposed together
        ''' with the browser.
        ''' </summary>
        Private ReadOnly _list As DRAVOLIOListView
        Private _provider As IFileSystemProvider
        ''' <summary>
        ''' The loader and the root builder are both built from _provider and are replaced together
        ''' whenever the provider changes.
        ''' </summary>
        Private _childrenLoader As FileSystemEntryChildrenLoader
        Private _computerRootBuilder As FileSystemComputerRootBuilder
        Private ReadOnly _items As New List(Of FileSystemEntry)()
        ''' <summary>
        ''' This is resolved once for the type, the first time the class is used.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFileBrowser))


        Private _currentPath As String = String.Empty
        ''' <summary>
        ''' Full paths are compared ignoring case, so "C:\A" and "c:\a" count as one selection.
        ''' </summary>
        Private ReadOnly _selectedPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' These are dirty flags for the cached sorted paths and the signature. Both start dirty so
        ''' the first read builds them.
        ''' </summary>
        Private _selectedPathsSnapshotDirty As Boolean = True
        Private _selectedPathsSnapshot As IReadOnlyList(Of String) = New List(Of String)().AsReadOnly()
        Private _selectionSignatureDirty As Boolean = True
        Private _selectionSignatureSnapshot As String = String.Empty
        ''' <summary>
        ''' Index of the primary item, or -1. It points only at an item whose path is in
        ''' _selectedPaths, never at a row the policy refuses.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _showHidden As Boolean = False
        ''' <summary>
        ''' The default filter, which ApplyFilter treats as showing every file.
        ''' </summary>
        Private _filter As String = "*.*"
        ''' <summary>
        ''' The argument is the multi-select flag, as the AllowMultiSelect setter shows, so the
        ''' browser starts in single-select mode.
        ''' </summary>
        Private _selectionPolicy As DRAVOLIOFileBrowserSelectionPolicy = DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(False)
        ''' <summary>
        ''' True while the browser itself sets the list's selection, so OnListSelectionChanged
        ''' ignores those changes.
        ''' </summary>
        Private _syncingListSelection As Boolean = False

        ''' <summary>
        ''' Guards _loadCancellation, _loadGeneration and _isLoadingItems when a load starts, is
        ''' cancelled or completes.
        ''' </summary>
        Private ReadOnly _loadGate As New Object()
        ''' <summary>
        ''' Captured at construction, so constructing the browser on the UI thread gives PostToUi
        ''' its fallback target.
        ''' </summary>
        Private ReadOnly _uiContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Private _runtimeServices As DRAVOLIOControlRuntimeServices
        Private _loadCancellation As Threading.CancellationTokenSource = Nothing
        ''' <summary>
        ''' Increases on every load start and every cancel. A completion applies only if its
        ''' generation still equals this value.
        ''' </summary>
        Private _loadGeneration As Integer = 0
        ''' <summary>
        ''' While this is true, PopulateListFromItems shows the loading row instead of the items.
        ''' </summary>
        Private _isLoadingItems As Boolean = False
        Private _disposedLocal As Boolean = False

        Friend Event CurrentPathChanged As EventHandler
        Friend Event ItemsChanged As EventHandler
        Friend Event SelectionChanged As EventHandler
        Friend Event ItemActivated As EventHandler(Of FileSystemEntryEventArgs)
        Friend Event ItemContextMenuRequested As EventHandler(Of DRAVOLIOFilePickerItemContextMenuRequestedEventArgs)
        Friend Event EmptySpaceContextMenuRequested As EventHandler(Of DRAVOLIOFilePickerEmptySpaceContextMenuRequestedEventArgs)
        Friend Event InlineRenameCommitted As EventHandler(Of DRAVOLIOFilePickerInlineRenameCommittedEventArgs)

        ''' <summary>
        ''' The list is configured before it is registered. No listing is loaded until a path or a
        ''' refresh is requested.
        ''' </summary>
        Friend Sub New()
            _provider = New LocalFileSystemProvider()
            _childrenLoader = New FileSystemEntryChildrenLoader(_provider)
            _computerRootBuilder = New FileSystemComputerRootBuilder(_provider)

            _list = New DRAVOLIOListView() With {
                .Name = "FileBrowserList",
                .ViewMode = DRAVOLIOListViewMode.Details,
                .ChromeMode = DRAVOLIOListViewChromeMode.Embedded
            }

            ConfigureList()
            RegisterChild(_list)
        End Sub

        ''' <summary>
        ''' A Nothing path leaves the browser empty. Otherwise the CurrentPath setter applies the
        ''' value.
        ''' </summary>
        Friend Shared Function Create(Optional currentPath As String = Nothing) As DRAVOLIOFileBrowser
            Dim browser As New DRAVOLIOFileBrowser()
            If currentPath IsNot Nothing Then browser.CurrentPath = currentPath
            Return browser
        End Function

        Friend Sub SetBounds(bounds As SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        ''' <summary>
        ''' Negative sizes are clamped to zero, so a width of -5 gives an empty rect at x.
        ''' </summary>
        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
        End Sub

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

        ''' <summary>
        ''' Both layout queries run the full intrinsic measure with the current SizeIntent and take
        ''' one part of the result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' The desired size combines the list's own measure, its scroll content size and the item
        ''' count. The maximum size is unbounded.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim safeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim safeIntent = DRAVOLIOSize.Normalize(intent)
            Dim listResult = _list.MeasureIntrinsicSize(safeContext, safeIntent)
            Dim contentSize = GetDesiredScrollContentSize(safeContext, safeContext.AvailableSize)
            Dim desiredSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveFileBrowserDesiredSize(
            listResult.DesiredSize,
            contentSize,
            _items.Count,
            safeContext.AvailableSize)
            Dim minimumSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveFileBrowserMinimumSize()

            Return DRAVOLIOSizeResolver.FromMeasured(
            desiredSize,
            minimumSize,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            safeIntent,
            safeContext,
            True,
            True,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateFileBrowserContentInset(),
            DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(6.0F),
            DRAVOLIOLayoutInset.Empty,
            False)
        End Function

        Friend Function GetDesiredScrollContentSize(context As DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize Implements IMASScrollContentSizeContract.GetDesiredScrollContentSize
            If _list Is Nothing Then Return SKSize.Empty
            Return _list.GetDesiredScrollContentSize(DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context), viewportSize)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' With no layout context, measuring assumes unlimited space, default density and a
            ' scale of 1.
            If context Is Nothing Then Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            Return context.ToSizeContext()
        End Function

        Friend Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOFileBrowser
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function WithDefaultSize() As DRAVOLIOFileBrowser
            SetSize(DRAVOLIOSize.Default)
            Return Me
        End Function

        Friend Function WithCompactSize() As DRAVOLIOFileBrowser
            SetSize(DRAVOLIOSize.Compact)
            Return Me
        End Function

        Friend Function WithLargeSize() As DRAVOLIOFileBrowser
            SetSize(DRAVOLIOSize.Large)
            Return Me
        End Function

        Friend Function WithFillWidthSize() As DRAVOLIOFileBrowser
            SetSize(DRAVOLIOSize.FillWidth)
            Return Me
        End Function

        Friend Function WithHugContentSize() As DRAVOLIOFileBrowser
            SetSize(DRAVOLIOSize.HugContent)
            Return Me
        End Function

        ''' <summary>
        ''' Null and the current instance are ignored. Any pending load is cancelled before the
        ''' swap, so a result from the old provider cannot land. The selection is then cleared and
        ''' the current path reloaded through the new provider.
        ''' </summary>
        Friend Property Provider As IFileSystemProvider
            Get
                Return _provider
            End Get
            Set(value As IFileSystemProvider)
                If value Is Nothing Then Exit Property
                If Object.ReferenceEquals(_provider, value) Then Exit Property

                CancelPendingItemLoad()
                _provider = value
                _childrenLoader = New FileSystemEntryChildrenLoader(_provider)
                _computerRootBuilder = New FileSystemComputerRootBuilder(_provider)
                ClearSelectionInternal(False)
                RefreshItems()
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' A null value falls back to the single-select default. With multi-select off, a
        ''' multi-path selection collapses to its primary path. The whole selection is then
        ''' reconciled, raising SelectionChanged if reconciliation changed it.
        ''' </summary>
        Friend Property SelectionPolicy As DRAVOLIOFileBrowserSelectionPolicy
            Get
                Return _selectionPolicy
            End Get
            Set(value As DRAVOLIOFileBrowserSelectionPolicy)
                _selectionPolicy = If(value, DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(False))
                If Not _selectionPolicy.AllowMultiSelect AndAlso _selectedPaths.Count > 1 Then
                    Dim primarySelectedPath = GetPrimarySelectedPath()
                    _selectedPaths.Clear()
                    If Not String.IsNullOrWhiteSpace(primarySelectedPath) Then _selectedPaths.Add(primarySelectedPath)
                    MarkFileBrowserSelectionSnapshotDirty()
                End If

                ReconcileSelectionWithItems(True)
                SyncListSelectionFromSelectionState()
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' The provider normalizes the value first, and a path equal to the current one, ignoring
        ''' case, does nothing. Otherwise the selection is cleared without an event,
        ''' CurrentPathChanged is raised, and the listing reloads: synchronously for an empty path,
        ''' in the background otherwise.
        ''' </summary>
        Friend Property CurrentPath As String
            Get
                Return _currentPath
            End Get
            Set(value As String)
                Dim normalized = If(value, String.Empty)
                If _provider IsNot Nothing Then normalized = _provider.NormalizePath(normalized)
                If String.Equals(_currentPath, normalized, StringComparison.OrdinalIgnoreCase) Then Exit Property

                _currentPath = normalized
                ClearSelectionInternal(False)
                RaiseEvent CurrentPathChanged(Me, EventArgs.Empty)
                RefreshItems()
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' Returns the internal list itself, so its contents change with every load.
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
                If _showHidden = value Then Exit Property
                _showHidden = value
                RefreshItems()
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' The comparison ignores case, so changing "*.TXT" to "*.txt" does not reload.
        ''' </summary>
        Friend Property Filter As String
            Get
                Return _filter
            End Get
            Set(value As String)
                Dim normalized = NormalizeFilter(value)
                If String.Equals(_filter, normalized, StringComparison.OrdinalIgnoreCase) Then Exit Property
                _filter = normalized
                RefreshItems()
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' The value is -1 when nothing is selected.
        ''' </summary>
        Friend ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        Friend ReadOnly Property SelectedItem As FileSystemEntry
            Get
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then Return Nothing
                Return _items(_selectedIndex)
            End Get
        End Property

        ''' <summary>
        ''' Built fresh on every read in listing order, and it holds each item whose path is
        ''' selected.
        ''' </summary>
        Friend ReadOnly Property SelectedItems As IReadOnlyList(Of FileSystemEntry)
            Get
                Dim selected As New List(Of FileSystemEntry)()
                For Each item In _items
                    If item Is Nothing Then Continue For
                    If _selectedPaths.Contains(If(item.FullPath, String.Empty)) Then selected.Add(item)
                Next
                Return selected
            End Get
        End Property

        ''' <summary>
        ''' Sorted ignoring case and cached. The same instance is returned until the selection
        ''' changes.
        ''' </summary>
        Friend ReadOnly Property SelectedPaths As IReadOnlyList(Of String)
            Get
                Return EnsureSelectedPathSnapshot()
            End Get
        End Property

        ''' <summary>
        ''' Changes the flag on the current policy object rather than replacing the object. Turning
        ''' the flag off collapses a multi-path selection to its primary path before reconciling.
        ''' </summary>
        Friend Property AllowMultiSelect As Boolean
            Get
                Return _selectionPolicy IsNot Nothing AndAlso _selectionPolicy.AllowMultiSelect
            End Get
            Set(value As Boolean)
                If _selectionPolicy Is Nothing Then
                    _selectionPolicy = DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(value)
                End If

                If _selectionPolicy.AllowMultiSelect = value Then Exit Property
                _selectionPolicy.AllowMultiSelect = value
                If Not value AndAlso _selectedPaths.Count > 1 Then
                    Dim primarySelectedPath = GetPrimarySelectedPath()
                    _selectedPaths.Clear()
                    If Not String.IsNullOrWhiteSpace(primarySelectedPath) Then _selectedPaths.Add(primarySelectedPath)
                    MarkFileBrowserSelectionSnapshotDirty()
                End If

                ReconcileSelectionWithItems(True)
                SyncListSelectionFromSelectionState()
                SafeInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' Trims the value and maps blank input to "*.*".
        ''' </summary>
        Private Shared Function NormalizeFilter(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return "*.*"

            Dim normalized = value.Trim()
            If String.IsNullOrWhiteSpace(normalized) Then Return "*.*"
            Return normalized
        End Function

    End Class
End Namespace
