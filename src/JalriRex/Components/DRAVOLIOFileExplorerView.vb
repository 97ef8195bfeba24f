' Builds a two-pane file browser control with a navigation and search bar on top, a folder tree on
' the left and an item list on the right, separated by a draggable splitter. Input from the child
' controls goes through private handlers into a coordinator that holds folder, history, selection,
' search and sort state. When the coordinator reports a change, the view raises
' CurrentFolderChanged and/or NavigationStateChanged and then repaints. Render draws the framed
' panel shell and gets toolbar, tree, list and splitter rectangles in pixels from the layout
' calculator. It then pushes navigation state into the bar and converts the rectangles into
' logical bounds for the children. A callback-driven focus controller tracks which child owns the
' keyboard, and a fluent With/On API wraps the same public operations for chained setup.
Imports SkiaSharp

Namespace JalriRex.Components
Public NotInheritable Class DRAVOLIOFileExplorerView
    Inherits JalriRex.Controls.ControlsBase

    ''' <summary>
    ''' Resolved once, the first time this type is used, and passed to the shell renderer on every
    ''' Render; if resolution throws here, the exception surfaces as a type-initialization failure
    ''' and no instance of the view can be created.
    ''' </summary>
    Private Shared ReadOnly _shellContract As JalriRex.Architecture.DRAVOLIOResolvedComponentContract =
        JalriRex.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(JalriRex.Rendering.DRAVOLIOPanelShellContract))

    ''' <summary>
    ''' Resolved per instance while the field initializers run inside the constructor, so a failed
    ''' resolution aborts construction before any child control exists.
    ''' </summary>
    Private ReadOnly _contract As JalriRex.Architecture.DRAVOLIOResolvedComponentContract =
        JalriRex.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFileExplorerView))

    ' -- Child controls ---------------------------------------------------------

    Private ReadOnly _tree As JalriRex.Components.DRAVOLIOTreeView
    ''' <summary>
    ''' The list shows the contents of the current folder; the coordinator fills it and reads its
    ''' selection back when an item is activated.
    ''' </summary>
    Private ReadOnly _list As JalriRex.Components.DRAVOLIOListView
    Private ReadOnly _commandBar As DRAVOLIOFileExplorerNavigationBar
    ''' <summary>
    ''' Owns the navigation model (current folder, back/forward history, search query, sort) over
    ''' the tree and list it was constructed with; every public navigation member below delegates to
    ''' it.
    ''' </summary>
    Private ReadOnly _coordinator As DRAVOLIOFileExplorerCoordinator
    Private ReadOnly _layoutCalculator As DRAVOLIOFileExplorerLayoutCalculator
    ''' <summary>
    ''' Holds the tree width ratio, the split gap and the hover/drag interaction state; Render reads
    ''' the ratio and gap from here on every pass.
    ''' </summary>
    Private ReadOnly _splitter As DRAVOLIOFileExplorerSplitterController
    Private ReadOnly _splitterControl As DRAVOLIOFileExplorerSplitterControl
    ''' <summary>
    ''' Decides which of the bar, tree or list gets keyboard focus and handles keys the view does
    ''' not consume itself.
    ''' </summary>
    Private ReadOnly _focusController As DRAVOLIOFileExplorerFocusController

    ' -- State ------------------------------------------------------------------

    Private _layout As DRAVOLIOFileExplorerLayout
    ''' <summary>
    ''' Last shell drawing result, kept so LastShellResult can expose it after Render; it is Nothing
    ''' until the first successful draw.
    ''' </summary>
    Private _lastShellResult As JalriRex.Rendering.DRAVOLIOPanelShellResult
    ''' <summary>
    ''' An Integer rather than a Boolean so Interlocked.Exchange can use it as a 0/1 gate for file
    ''' activation; 1 means an activation event is still being raised.
    ''' </summary>
    Private _activationInProgress As Integer
    ''' <summary>
    ''' Set at the very start of Dispose so that activations arriving late are ignored by
    ''' OnListItemActivated.
    ''' </summary>
    Private _isDisposed As Boolean

    ' -- Events -----------------------------------------------------------------

    Public Event CurrentFolderChanged As EventHandler
    ''' <summary>
    ''' Raised from a thread-pool task by BeginSafeFileActivation, so subscribers do not run on the
    ''' UI thread.
    ''' </summary>
    Public Event ExplorerItemActivated As EventHandler
    Public Event SelectedItemChanged As EventHandler
    Public Event NavigationStateChanged As EventHandler
    ''' <summary>
    ''' Friend-only hook for the View button; if no subscriber sets Handled, the view cycles the
    ''' list mode itself.
    ''' </summary>
    Friend Event ViewModeRequested As EventHandler(Of DRAVOLIOFileExplorerViewModeRequestedEventArgs)
    Public Event CloseRequested As EventHandler

    ' -----------------------------------------------------------------------------
    ' C'tor
    ' -----------------------------------------------------------------------------
    Public Sub New()
        ' Creates and configures every child, registers the children with the base control and
        ' only then attaches handlers, so no child event can reach a handler before all
        ' collaborators exist.
        _layoutCalculator = New DRAVOLIOFileExplorerLayoutCalculator()
        _splitter = New DRAVOLIOFileExplorerSplitterController()

        _tree = New JalriRex.Components.DRAVOLIOTreeView() With {
            .Name = "ExplorerTree",
            .IconSizeMode = JalriRex.Values.DRAVOLIOListTreeIconSizeMode.Large
        }

        ' The list starts in Details mode, which is also where CycleViewMode restarts for any mode
        ' outside its known rotation.
        _list = New JalriRex.Components.DRAVOLIOListView() With {
            .Name = "ExplorerList",
            .ViewMode = DRAVOLIOListViewMode.Details,
            .IconSizeMode = JalriRex.Values.DRAVOLIOListTreeIconSizeMode.Large
        }

        ' Non-scoped icon resolver for the list.
        Dim explorerIconResolver As JalriRex.Icons.IMASIconResolver =
            JalriRex.Icons.DRAVOLIOIconResolverFactory.CreateDefault()
        ' One resolver instance is shared by the list and the tree; the second argument differs
        ' between the two calls and is passed through as given.
        _list.SetIconResolver(explorerIconResolver, False)

        ' Icon resolver for the tree nodes.
        _tree.ShowNodeIcons = True
        _tree.SetIconResolver(explorerIconResolver, True)

        _commandBar = New DRAVOLIOFileExplorerNavigationBar() With {
            .Name = "ExplorerCommandBar",
            .SearchPlaceholder = "Search in current folder..."
        }
        ' Hidden by default here; the ShowCloseButton property flips it later and also changes the
        ' gap count used in SyncCommandBarZones.
        _commandBar.ShowCloseButton = False

        ' The coordinator is given the tree and list directly, so it can populate and select
        ' within them without going through this view.
        _coordinator = New DRAVOLIOFileExplorerCoordinator(_tree, _list)

        _splitterControl = New DRAVOLIOFileExplorerSplitterControl(_splitter) With {
            .Name = "ExplorerSplitter"
        }

        ' The focus controller receives delegates instead of a reference to this view: one reads
        ' whether the view has keyboard focus, one moves focus to a given control, and one
        ' requests a repaint.
        _focusController = New DRAVOLIOFileExplorerFocusController(
            _commandBar,
            _tree,
            _list,
            Function() HasKeyboardFocus,
            Sub(ctrl)       RequestFocus(ctrl),
            Sub()           InvalidateVisual())

        ' Registration makes the four children part of this control's child set; the base class
        ' then uses them for its own hit testing and focus handling.
        RegisterChild(_tree)
        RegisterChild(_list)
        RegisterChild(_commandBar)
        RegisterChild(_splitterControl)

        ' Wire child control events → coordinator
        AddHandler _tree.SelectedNodeChanged, AddressOf OnTreeSelectionChanged
        ' Tree activation and list activation are wired separately because a tree node can only
        ' open folders, while a list item can also be a file or an external shell folder.
        AddHandler _tree.NodeActivated, AddressOf OnTreeNodeActivated
        AddHandler _list.ItemActivated, AddressOf OnListItemActivated
        AddHandler _list.SelectedIndexChanged, AddressOf OnListSelectionChanged
        AddHandler _list.ColumnHeaderClicked, AddressOf OnListColumnHeaderClicked
        ' Wire shared navigation bar events → coordinator
        AddHandler _commandBar.BackRequested, AddressOf OnBackClick
        ' Each bar button maps to the same public navigation method a caller would use, so button
        ' clicks and API calls raise the same events.
        AddHandler _commandBar.ForwardRequested, AddressOf OnForwardClick
        AddHandler _commandBar.UpRequested, AddressOf OnUpClick
        AddHandler _commandBar.RefreshRequested, AddressOf OnRefreshClick
        AddHandler _commandBar.SearchTextChanged, AddressOf OnCommandBarSearchTextChanged
        AddHandler _commandBar.ViewRequested, AddressOf OnViewRequested
        AddHandler _commandBar.CloseRequested, AddressOf OnCloseRequested
        ' GotFocus from each child is reported to the focus controller so its idea of the focused
        ' child stays in step with clicks and programmatic focus changes.
        AddHandler _commandBar.GotFocus, AddressOf OnCommandBarGotFocus
        AddHandler _tree.GotFocus, AddressOf OnTreeGotFocus
        AddHandler _list.GotFocus, AddressOf OnListGotFocus
    End Sub

    ''' <summary>
    ''' Sets or gets whether the Close (X) button is visible in the top navigation bar.
    ''' </summary>
    Public Property ShowCloseButton As Boolean
        Get
            ' Stored only on the command bar; the view keeps no copy of its own.
            Return _commandBar.ShowCloseButton
        End Get
        Set(value As Boolean)
            ' Changing visibility changes the bar's gap count in SyncCommandBarZones, so the view
            ' is repainted to recompute that spacing.
            _commandBar.ShowCloseButton = value
            InvalidateVisual()
        End Set
    End Property

    ' -- Public properties ------------------------------------------------------

    Public ReadOnly Property TreeView As JalriRex.Components.DRAVOLIOTreeView
        Get
            Return _tree
        End Get
    End Property

    Public ReadOnly Property ListView As JalriRex.Components.DRAVOLIOListView
        Get
            Return _list
        End Get
    End Property

    Friend ReadOnly Property CommandBar As DRAVOLIOFileExplorerNavigationBar
        Get
            Return _commandBar
        End Get
    End Property

    Public ReadOnly Property SearchBox As JalriRex.Components.DRAVOLIOSearchTextBox
        Get
            ' Exposes the bar's own search control; text typed there reaches the coordinator
            ' through OnCommandBarSearchTextChanged.
            Return Me._commandBar.SearchControl
        End Get
    End Property

    Public Property TreeWidthRatio As Single
        Get
            Return _splitter.TreeWidthRatio
        End Get
        Set(value As Single)
            ' The new value is compared with what the splitter reports after the assignment, not
            ' with the argument, so any adjustment the splitter makes is taken into account; a
            ' difference under 0.0001 (for example setting 0.30 when it already holds 0.30) skips
            ' the repaint.
            Dim oldValue = _splitter.TreeWidthRatio
            _splitter.TreeWidthRatio = value
            If Not (Math.Abs(oldValue - _splitter.TreeWidthRatio) < 0.0001F) Then
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property SplitGapDip As Single
        Get
            Return _splitter.SplitGapDip
        End Get
        Set(value As Single)
            ' Uses the same read-back comparison and 0.0001 tolerance as TreeWidthRatio before
            ' repainting.
            Dim oldValue = _splitter.SplitGapDip
            _splitter.SplitGapDip = value
            If Not (Math.Abs(oldValue - _splitter.SplitGapDip) < 0.0001F) Then
                InvalidateVisual()
            End If
        End Set
    End Property
    Public ReadOnly Property CurrentFolder As DRAVOLIOFileExplorerItem
        Get
            ' All navigation-state properties below are read live from the coordinator, so they
            ' are current between renders as well.
            Return _coordinator.CurrentFolder
        End Get
    End Property

    Public ReadOnly Property CurrentPath As String
        Get
            Return _coordinator.CurrentPath
        End Get
    End Property

    Public ReadOnly Property CurrentDisplayPath As String
        Get
            Return _coordinator.CurrentDisplayPath
        End Get
    End Property

    Public ReadOnly Property CanNavigateUp As Boolean
        Get
            Return _coordinator.CanNavigateUp
        End Get
    End Property
    Public ReadOnly Property CanGoBack As Boolean
        Get
            Return _coordinator.CanGoBack
        End Get
    End Property

    Public ReadOnly Property CanGoForward As Boolean
        Get
            Return _coordinator.CanGoForward
        End Get
    End Property

    Public ReadOnly Property SelectedItem As DRAVOLIOFileExplorerItem
        Get
            Return _coordinator.SelectedItem
        End Get
    End Property

    Public ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem)
        Get
            Return _coordinator.SelectedItems
        End Get
    End Property


    ' -----------------------------------------------------------------------------
    ' Public API — delegates to coordinator / model
    ' -----------------------------------------------------------------------------

    Public Sub ClearExplorerItems()
        ' Order: clear the model, drop any splitter hover or drag, empty the search text, forget
        ' the last layout until the next Render, and reset focus tracking. Only
        ' NavigationStateChanged is raised here, not CurrentFolderChanged.
        _coordinator.ClearExplorerItems()
        _splitter.ResetInteraction()
        Me._commandBar.SearchText = String.Empty
        _layout = Nothing
        _focusController.Reset()
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    Public Function AddRootFolder(ByVal name As String) As DRAVOLIOFileExplorerItem
        ' Returns whatever folder item the coordinator created, so callers can attach children to
        ' it before calling RebuildFromModel.
        Dim folder = _coordinator.AddRootFolder(name)
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
        Return folder
    End Function

    Public Sub AddRoot(ByVal root As DRAVOLIOFileExplorerItem)
        ' Only the model is updated here; WithRoot follows this with RebuildFromModel so that the
        ' tree reflects the new root.
        _coordinator.AddRoot(root)
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    Public Sub RebuildFromModel()
        _coordinator.RebuildFromModel()
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    Public Sub LoadDefaultComputerRoot()
        ' Raises CurrentFolderChanged unconditionally, unlike the navigation methods below, which
        ' raise it only when the coordinator reports success.
        _coordinator.LoadDefaultComputerRoot()
        RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    Public Sub NavigateToFolder(ByVal folder As DRAVOLIOFileExplorerItem)
        ' Events and the repaint happen only when the coordinator returns True, so a rejected or
        ' no-op navigation is silent.
        If _coordinator.NavigateToFolder(folder) Then
            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End If
    End Sub
    Public Function NavigateUp() As Boolean
        ' The Boolean result lets OnKeyDown pass Back to the focus controller when the view is
        ' already at a root.
        If _coordinator.NavigateUp() Then
            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
            Return True
        End If
        Return False
    End Function

    Public Function GoBack() As Boolean
        ' Returns False when the history has nothing behind the current folder, so callers and
        ' OnKeyDown can tell a move from a no-op.
        If _coordinator.GoBack() Then
            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
            Return True
        End If
        Return False
    End Function

    Public Function GoForward() As Boolean
        If _coordinator.GoForward() Then
            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
            Return True
        End If
        Return False
    End Function

    Public Function RefreshCurrentFolder() As Boolean
        ' Refresh raises CurrentFolderChanged too, so subscribers re-read the folder contents even
        ' though the path is unchanged.
        If _coordinator.RefreshCurrentFolder() Then
            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Creates a new File Explorer with an empty tree.
    ''' </summary>
    Public Shared Function Create() As DRAVOLIOFileExplorerView
        Return New DRAVOLIOFileExplorerView()
    End Function

    ''' <summary>
    ''' Creates a new File Explorer with the production baseline configuration.
    ''' </summary>
    Public Shared Function [Default]() As DRAVOLIOFileExplorerView
        ' The chain runs left to right on one instance: it loads the computer root (raising events
        ' before any caller can subscribe), sets a 30% tree pane and an 8 DIP gap, then hides the
        ' close button.
        Return Create().WithDefaultComputerRoot().WithTreeWidthRatio(0.30F).WithSplitGap(8F).WithoutCloseButton()
    End Function

    Public Function SetBounds(ByVal bounds As SkiaSharp.SKRect) As DRAVOLIOFileExplorerView
        ' Bounds are in logical units; Render converts child rectangles back from pixels with the
        ' same DPI.
        Me.BoundsLogical = bounds
        Return Me
    End Function

    Public Function WithBounds(ByVal bounds As SkiaSharp.SKRect) As DRAVOLIOFileExplorerView
        Return Me.SetBounds(bounds)
    End Function

    Public Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIOFileExplorerView
        ' Negative sizes are clamped to zero, so WithBounds(10, 20, -5, 30) yields the rectangle
        ' (10, 20, 10, 50) rather than an inverted one.
        Me.BoundsLogical = New SkiaSharp.SKRect(x, y, x + Math.Max(0F, width), y + Math.Max(0F, height))
        Return Me
    End Function

    Public Function WithLocation(ByVal x As Single, ByVal y As Single) As DRAVOLIOFileExplorerView
        Dim current = Me.BoundsLogical
        ' Keeps the current size and moves only the origin; an inverted current rectangle
        ' collapses to zero width or height.
        Dim width As Single = Math.Max(0F, current.Width)
        Dim height As Single = Math.Max(0F, current.Height)
        Me.BoundsLogical = New SkiaSharp.SKRect(x, y, x + width, y + height)
        Return Me
    End Function

    Public Function WithSize(ByVal width As Single, ByVal height As Single) As DRAVOLIOFileExplorerView
        Dim current = Me.BoundsLogical
        ' Keeps the current top-left corner and replaces only the size, again clamping negatives
        ' to zero.
        Me.BoundsLogical = New SkiaSharp.SKRect(current.Left, current.Top, current.Left + Math.Max(0F, width), current.Top + Math.Max(0F, height))
        Return Me
    End Function

    Public Function WithDefaultComputerRoot() As DRAVOLIOFileExplorerView
        Me.LoadDefaultComputerRoot()
        Return Me
    End Function

    Public Function WithComputerRoot() As DRAVOLIOFileExplorerView
        Return Me.WithDefaultComputerRoot()
    End Function

    Public Function WithRoot(ByVal root As DRAVOLIOFileExplorerItem) As DRAVOLIOFileExplorerView
        ' A null root is ignored; otherwise the root is added and the tree is rebuilt at once,
        ' which raises NavigationStateChanged twice.
        If root IsNot Nothing Then
            Me.AddRoot(root)
            Me.RebuildFromModel()
        End If
        Return Me
    End Function

    Public Function WithRootFolder(ByVal name As String) As DRAVOLIOFileExplorerView
        ' Unlike WithRoot there is no null check here; the name goes to the coordinator as given.
        Me.AddRootFolder(name)
        Me.RebuildFromModel()
        Return Me
    End Function

    Public Function WithTreeWidthRatio(ByVal value As Single) As DRAVOLIOFileExplorerView
        Me.TreeWidthRatio = value
        Return Me
    End Function

    Public Function WithSplitGap(ByVal valueDip As Single) As DRAVOLIOFileExplorerView
        Me.SplitGapDip = valueDip
        Return Me
    End Function

    Public Function WithCloseButton(Optional ByVal visible As Boolean = True) As DRAVOLIOFileExplorerView
        Me.ShowCloseButton = visible
        Return Me
    End Function

    Public Function WithoutCloseButton() As DRAVOLIOFileExplorerView
        Me.ShowCloseButton = False
        Return Me
    End Function

    Public Function WithSearchPlaceholder(ByVal text As String) As DRAVOLIOFileExplorerView
        ' A null placeholder becomes an empty string before reaching the bar.
        Me._commandBar.SearchPlaceholder = If(text, String.Empty)
        Me.InvalidateVisual()
        Return Me
    End Function

    Public Function WithSearchText(ByVal text As String) As DRAVOLIOFileExplorerView
        ' The bar text and the coordinator query are set directly; unlike typing in the box, this
        ' path does not raise NavigationStateChanged.
        Dim value As String = If(text, String.Empty)
        Me._commandBar.SearchText = value
        Me._coordinator.SetSearchQuery(value)
        Me.InvalidateVisual()
        Return Me
    End Function

    Public Function ClearSearch() As DRAVOLIOFileExplorerView
        ' Clears both the visible text and the coordinator's query so the list stops filtering.
        Me._commandBar.SearchText = String.Empty
        Me._coordinator.SetSearchQuery(String.Empty)
        Me.InvalidateVisual()
        Return Me
    End Function

    Public Function WithViewMode(ByVal mode As DRAVOLIOListViewMode) As DRAVOLIOFileExplorerView
        ' The Boolean from SetViewMode is dropped; a request for the mode already active does
        ' nothing.
        Me.SetViewMode(mode)
        Return Me
    End Function

    Public Function WithDetailsView() As DRAVOLIOFileExplorerView
        Return Me.WithViewMode(DRAVOLIOListViewMode.Details)
    End Function

    Public Function WithListView() As DRAVOLIOFileExplorerView
        Return Me.WithViewMode(DRAVOLIOListViewMode.List)
    End Function

    Public Function WithTilesView() As DRAVOLIOFileExplorerView
        Return Me.WithViewMode(DRAVOLIOListViewMode.Tiles)
    End Function

    Public Function WithLargeIconsView() As DRAVOLIOFileExplorerView
        Return Me.WithViewMode(DRAVOLIOListViewMode.LargeIcon)
    End Function

    Public Function NavigateTo(ByVal folder As DRAVOLIOFileExplorerItem) As DRAVOLIOFileExplorerView
        ' Null folders are skipped here, whereas NavigateToFolder passes any argument straight to
        ' the coordinator.
        If folder IsNot Nothing Then
            Me.NavigateToFolder(folder)
        End If
        Return Me
    End Function

    Public Function RefreshExplorer() As DRAVOLIOFileExplorerView
        Me.RefreshCurrentFolder()
        Return Me
    End Function

    Public Function Reload() As DRAVOLIOFileExplorerView
        Me.RebuildFromModel()
        Return Me
    End Function

    Public Function ClearExplorer() As DRAVOLIOFileExplorerView
        Me.ClearExplorerItems()
        Return Me
    End Function

    Public Function GoBackFluent() As DRAVOLIOFileExplorerView
        ' The fluent navigation helpers discard the success flag; use GoBack, GoForward or
        ' NavigateUp directly when the result matters.
        Me.GoBack()
        Return Me
    End Function

    Public Function GoForwardFluent() As DRAVOLIOFileExplorerView
        Me.GoForward()
        Return Me
    End Function

    Public Function NavigateUpFluent() As DRAVOLIOFileExplorerView
        Me.NavigateUp()
        Return Me
    End Function

    Public Function FocusExplorer() As DRAVOLIOFileExplorerView
        ' Focus requests go through the base control, which raises the child GotFocus events that
        ' keep the focus controller in step.
        Me.RequestFocus(Me)
        Return Me
    End Function

    Public Function FocusTree() As DRAVOLIOFileExplorerView
        Me.RequestFocus(Me._tree)
        Return Me
    End Function

    Public Function FocusList() As DRAVOLIOFileExplorerView
        Me.RequestFocus(Me._list)
        Return Me
    End Function

    Public Function FocusSearch() As DRAVOLIOFileExplorerView
        Me.RequestFocus(Me._commandBar.SearchControl)
        Return Me
    End Function

    Public Function OnCurrentFolderChanged(ByVal handler As EventHandler) As DRAVOLIOFileExplorerView
        If handler IsNot Nothing Then
            ' Handlers added through these helpers can be removed later with RemoveHandler,
            ' because the caller keeps the delegate.
            AddHandler Me.CurrentFolderChanged, handler
        End If
        Return Me
    End Function

    Public Function OnSelectionChanged(ByVal handler As EventHandler) As DRAVOLIOFileExplorerView
        If handler IsNot Nothing Then
            AddHandler Me.SelectedItemChanged, handler
        End If
        Return Me
    End Function

    Public Function OnItemActivated(ByVal handler As EventHandler) As DRAVOLIOFileExplorerView
        If handler IsNot Nothing Then
            AddHandler Me.ExplorerItemActivated, handler
        End If
        Return Me
    End Function

    Public Function OnNavigationStateChanged(ByVal handler As EventHandler) As DRAVOLIOFileExplorerView
        If handler IsNot Nothing Then
            AddHandler Me.NavigationStateChanged, handler
        End If
        Return Me
    End Function

    Public Function OnCloseRequested(ByVal handler As EventHandler) As DRAVOLIOFileExplorerView
        If handler IsNot Nothing Then
            AddHandler Me.CloseRequested, handler
        End If
        Return Me
    End Function

    Public Function OnCurrentFolderChanged(ByVal action As Action(Of DRAVOLIOFileExplorerView, DRAVOLIOFileExplorerItem)) As DRAVOLIOFileExplorerView
        If action IsNot Nothing Then
            ' The lambda is not stored, so this subscription cannot be removed; it passes the view
            ' and the coordinator's current folder at the moment the event fires.
            AddHandler Me.CurrentFolderChanged,
                Sub(sender, e)
                    action(Me, Me.CurrentFolder)
                End Sub
        End If
        Return Me
    End Function

    Public Function OnSelectionChanged(ByVal action As Action(Of DRAVOLIOFileExplorerView, DRAVOLIOFileExplorerItem)) As DRAVOLIOFileExplorerView
        If action IsNot Nothing Then
            AddHandler Me.SelectedItemChanged,
                Sub(sender, e)
                    ' The selection is read when the event fires, so a later change to the
                    ' selection before the handler runs is what the handler sees.
                    action(Me, Me.SelectedItem)
                End Sub
        End If
        Return Me
    End Function

    Public Function OnItemActivated(ByVal action As Action(Of DRAVOLIOFileExplorerView, DRAVOLIOFileExplorerItem)) As DRAVOLIOFileExplorerView
        If action IsNot Nothing Then
            AddHandler Me.ExplorerItemActivated,
                Sub(sender, e)
                    ' Activations from BeginSafeFileActivation carry their item in the args; for
                    ' any other args the current selection is used instead, which may already
                    ' differ from the activated item.
                    Dim activation = TryCast(e, DRAVOLIOFileExplorerItemActivatedEventArgs)
                    If activation IsNot Nothing Then
                        action(Me, activation.Item)
                    Else
                        action(Me, Me.SelectedItem)
                    End If
                End Sub
        End If
        Return Me
    End Function

    Public Function OnCloseRequested(ByVal action As Action(Of DRAVOLIOFileExplorerView)) As DRAVOLIOFileExplorerView
        If action IsNot Nothing Then
            AddHandler Me.CloseRequested,
                Sub(sender, e)
                    action(Me)
                End Sub
        End If
        Return Me
    End Function

    Friend ReadOnly Property LastShellResult As JalriRex.Rendering.DRAVOLIOPanelShellResult
        Get
            ' Nothing until Render has drawn the shell at least once; after that it holds the
            ' result of the latest draw, even when that result had empty content.
            Return _lastShellResult
        End Get
    End Property

    Private Sub RaiseNavigationChanged(Optional ByVal currentFolderChanged As Boolean = False)
        ' Helper that collapses the common pattern: optionally raise CurrentFolderChanged, then
        ' always raise NavigationStateChanged and repaint.
        If currentFolderChanged Then
            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
        End If

        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    ' -----------------------------------------------------------------------------
    ' Render
    ' -----------------------------------------------------------------------------

    Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As JalriRex.Theming.ThemeContext, ByVal pixelBounds As SkiaSharp.SKRect)
        ' Skips drawing entirely for a missing canvas or context, or for bounds of one pixel or
        ' less in either direction, so the layout from the previous frame stays in place.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Exit Sub
        End If

        ' SafeDpi normalizes the context DPI before every pixel/logical conversion below.
        Dim dpi As Single = JalriRex.General.PixelSnap.SafeDpi(ctx.Dpi)

        Dim shellSpec = JalriRex.Rendering.DRAVOLIOPanelShellSpec.Create(pixelBounds).WithDensity(JalriRex.Rendering.DRAVOLIOPanelShellDensity.Normal).WithHeader("File Explorer", "", JalriRex.Icons.DRAVOLIOIconKind.Folder, True, False, JalriRex.Rendering.DRAVOLIOPanelShellHeaderSize.Compact).WithPadding(8.0F, 8.0F, 8.0F, 8.0F).WithStrengths(JalriRex.Rendering.DRAVOLIOPanelShellStrength.Level5, JalriRex.Rendering.DRAVOLIOPanelShellStrength.Level5).WithSurfaceMaterialKey("theme.frame").Build()

        ' The shell draws the frame and header and reports the inner content rectangle in pixels;
        ' the contract resolved for the shell is passed along with the spec.
        Dim shellResult As JalriRex.Rendering.DRAVOLIOPanelShellResult = JalriRex.Rendering.DRAVOLIOPanelShellRenderer.Draw(canvas, ctx, dpi, shellSpec, _shellContract)
        _lastShellResult = shellResult
        ' With no usable content area the layout is dropped and children are still pushed their
        ' bounds, so they do not keep stale positions from a larger frame.
        If shellResult Is Nothing OrElse shellResult.ContentRectPx.IsEmpty Then
            _layout = Nothing
            ApplyChildBounds(dpi)
            Exit Sub
        End If

        ' The layout is built in three passes: base rectangles from the content area, then the
        ' toolbar strip, then the tree, splitter and list split using the current ratio and gap.
        _layout = _layoutCalculator.CreateBaseLayout(shellResult.ContentRectPx, dpi)
        _layout = _layoutCalculator.ApplyToolbarLayout(_layout, dpi)

        ' If the toolbar leaves no room below it, the pane split is not calculated; only the
        ' rectangles produced so far are applied.
        If _layout.ContentRectPx.Width <= 1.0F OrElse _layout.ContentRectPx.Height <= 1.0F Then
            ApplyChildBounds(dpi)
            Exit Sub
        End If

        _layout = _layoutCalculator.CalculatePaneLayout(_layout, dpi, _splitter.TreeWidthRatio, _splitter.SplitGapDip)

        ' Bar state and zone widths are set before ApplyChildBounds assigns the bar its bounds for
        ' this frame.
        SyncCommandBarState()
        SyncCommandBarZones(dpi)
        ApplyChildBounds(dpi)
    End Sub


    Private Sub SyncCommandBarState()
        _commandBar.CanGoBack = _coordinator.CanGoBack
        _commandBar.CanGoForward = _coordinator.CanGoForward
        _commandBar.CanGoUp = _coordinator.CanNavigateUp
        ' Refresh is offered only when a current folder exists; back, forward and up mirror the
        ' coordinator's own checks.
        _commandBar.CanRefresh = _coordinator.CurrentFolder IsNot Nothing
        _commandBar.PathText = _coordinator.CurrentDisplayPath

    End Sub

    Private Sub ApplyChildBounds(ByVal dpi As Single)
        ' Every pixel rectangle is divided by DPI to get logical bounds; at DPI 1.5 a tree
        ' rectangle from x=30 to x=330 px becomes 20 to 220.
        dpi = JalriRex.General.PixelSnap.SafeDpi(dpi)

        ' ── Command bar ──
        If _layout.ToolbarRectPx.Width > 1.0F AndAlso _layout.ToolbarRectPx.Height > 1.0F Then
            Me._commandBar.BoundsLogical = New SKRect(
                _layout.ToolbarRectPx.Left / dpi,
                _layout.ToolbarRectPx.Top / dpi,
                _layout.ToolbarRectPx.Right / dpi,
                _layout.ToolbarRectPx.Bottom / dpi)
        Else
            Me._commandBar.BoundsLogical = SKRect.Empty
        End If

        ' ── Tree ──
        If _layout.TreeRectPx.Width > 1.0F AndAlso _layout.TreeRectPx.Height > 1.0F Then
            _tree.BoundsLogical = New SKRect(
                _layout.TreeRectPx.Left / dpi,
                _layout.TreeRectPx.Top / dpi,
                _layout.TreeRectPx.Right / dpi,
                _layout.TreeRectPx.Bottom / dpi)
        Else
            _tree.BoundsLogical = SKRect.Empty
        End If

        ' ── List ──
        If _layout.ListRectPx.Width > 1.0F AndAlso _layout.ListRectPx.Height > 1.0F Then
            _list.BoundsLogical = New SKRect(
                _layout.ListRectPx.Left / dpi,
                _layout.ListRectPx.Top / dpi,
                _layout.ListRectPx.Right / dpi,
                _layout.ListRectPx.Bottom / dpi)
        Else
            _list.BoundsLogical = SKRect.Empty
        End If

        ' ── Splitter ──
        _splitterControl.UpdateLayout(_layout.UsableRectPx, _layout.SplitterRectPx, _layout.SplitterCenterXPx, dpi)
    End Sub

    Private Sub SyncCommandBarZones(ByVal dpi As Single)
        ' Sizes the spacer between the navigation buttons and the path so that the bar's fixed
        ' items end at the list's left edge, aligning the path with the list pane.
        dpi = JalriRex.General.PixelSnap.SafeDpi(dpi)
        ' Without both a toolbar and a list rectangle there is no edge to align to, so the spacer
        ' keeps its previous width.
        If _layout.ToolbarRectPx.IsEmpty OrElse _layout.ListRectPx.IsEmpty Then Exit Sub

        Dim toolbarLeftDip As Single = _layout.ToolbarRectPx.Left / dpi
        Dim listLeftDip As Single = _layout.ListRectPx.Left / dpi
        ' Width from the toolbar's left edge to the list's left edge in DIPs; at DPI 2, 16 px and
        ' 520 px give 8 and 260, so 252 DIPs.
        Dim totalAvailableWidthDip As Single = listLeftDip - toolbarLeftDip

        Dim horizontalMarginDip As Single = _commandBar.HorizontalPaddingDip
        Dim searchBoxMinWidthDip As Single = 28.0F
        Dim contentCount As Single = _commandBar.GapDip
        Dim contentGapCount As Single = 5.0F
        ' Showing the close button adds one more fixed item to the count, which increases both the
        ' fixed widths and the gaps.
        If _commandBar.ShowCloseButton Then
            contentGapCount = 6.0F
        End If

        ' Fixed widths are padding plus 28 DIPs per counted item plus one more gap than items.
        ' With padding 8, gap 4 and five items: 8 + 140 + 24 = 172, leaving 80 of the 252 DIPs for
        ' the spacer; with the close button shown it is 8 + 168 + 28 = 204, leaving 48.
        Dim fixedButtonsWidth As Single =
            horizontalMarginDip +
            (searchBoxMinWidthDip * contentGapCount) +
            (contentCount * (contentGapCount + 1.0F))

        Dim resolvedPaddingWidth As Single = totalAvailableWidthDip - fixedButtonsWidth
        ' The spacer never goes below 6 DIPs, even when the list edge is closer than the fixed
        ' items need.
        If resolvedPaddingWidth < 6.0F Then resolvedPaddingWidth = 6.0F

        _commandBar.SetItemWidth("NavigationToPathGap", resolvedPaddingWidth)
    End Sub

    ' -------------------------------------------------------------------------
    ' Event handlers
    ' -------------------------------------------------------------------------

    ''' <summary>
    ''' Bridge for <see cref="DRAVOLIOFileExplorerNavigationBar.ViewRequested"/> —
    ''' resolves the anchor rect in PIXEL coordinates and raises the
    ''' <see cref="ViewModeRequested"/> event. When no handler marks the
    ''' request as handled, the view falls back to cycling the active mode.
    ''' </summary>
    Private Sub OnViewRequested(ByVal sender As Object, ByVal e As EventArgs)
        Dim anchorPx As SKRect = ResolveViewButtonAnchorRectPx()
        ' The args carry the button anchor in pixels and the list's current mode, so a subscriber
        ' can show a picker at the button with the active mode marked.
        Dim args As New DRAVOLIOFileExplorerViewModeRequestedEventArgs(anchorPx, _list.ViewMode)

        RaiseEvent ViewModeRequested(Me, args)

        If Not args.Handled Then
            ' Default fallback: rotate the view mode in place.
            CycleViewMode()
        End If
    End Sub

    ''' <summary>
    ''' Applies the requested view mode to the child list view. Returns
    ''' <see langword="True"/> when the value actually changed.
    ''' </summary>
    Public Function SetViewMode(ByVal mode As DRAVOLIOListViewMode) As Boolean
        ' Returns early when the mode is unchanged, so repeated requests raise no events and cause
        ' no repaints.
        If _list.ViewMode = mode Then Return False
        _list.ViewMode = mode
        ' Raise NavigationStateChanged (not CurrentFolderChanged).
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
        Return True
    End Function

    Private Sub CycleViewMode()
        Dim [next] As DRAVOLIOListViewMode
        ' Rotation is Details → List → Tiles → LargeIcon → Details; any mode outside those four
        ' also goes to Details.
        Select Case _list.ViewMode
            Case DRAVOLIOListViewMode.Details
                [next] = DRAVOLIOListViewMode.List
            Case DRAVOLIOListViewMode.List
                [next] = DRAVOLIOListViewMode.Tiles
            Case DRAVOLIOListViewMode.Tiles
                [next] = DRAVOLIOListViewMode.LargeIcon
            Case Else
                [next] = DRAVOLIOListViewMode.Details
        End Select
        SetViewMode([next])
    End Sub

    ''' <summary>
    ''' Resolves the View button rectangle and converts it to pixel coordinates
    ''' so the consumer can use it as the popup anchor.
    ''' Returns <see cref="SKRect.Empty"/> when the button isn't laid out yet.
    ''' </summary>
    Private Function ResolveViewButtonAnchorRectPx() As SKRect
        Dim ctx As JalriRex.Theming.ThemeContext = Nothing
        ' Without a host or context the DPI stays 1, so the anchor is returned in logical units
        ' unchanged.
        If Me.Host IsNot Nothing Then ctx = Me.Host.Context
        Dim dpi As Single = 1.0F
        If ctx IsNot Nothing Then dpi = JalriRex.General.PixelSnap.SafeDpi(ctx.Dpi)

        Dim viewBtnBoundsDip As SKRect = SKRect.Empty
        ' Empty is returned when the bar cannot report the button's bounds; subscribers to
        ' ViewModeRequested need to handle an empty anchor.
        If Not _commandBar.TryGetViewButtonBoundsLogical(viewBtnBoundsDip) Then
            Return SKRect.Empty
        End If

        ' Converts from logical to pixels by multiplying by DPI, the reverse of ApplyChildBounds;
        ' a button at 100..124 DIPs becomes 150..186 px at DPI 1.5.
        Return New SKRect(
            viewBtnBoundsDip.Left * dpi,
            viewBtnBoundsDip.Top * dpi,
            viewBtnBoundsDip.Right * dpi,
            viewBtnBoundsDip.Bottom * dpi)
    End Function

    Private Sub OnListColumnHeaderClicked(sender As Object,
                                          e As DRAVOLIOListViewColumnClickEventArgs)
        ' Null args are ignored, and a sort the coordinator rejects or already has raises nothing.
        If e Is Nothing Then Exit Sub
        If Not _coordinator.SetSort(e.ColumnIndex, e.Direction) Then Exit Sub
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    ' -----------------------------------------------------------------------------
    ' Mouse / keyboard
    ' -----------------------------------------------------------------------------
    Protected Overrides Sub OnMouseLeave(ByVal ctx As JalriRex.Theming.ThemeContext)
        ' Resets only when the splitter is hovered or being dragged, so ordinary mouse leaves over
        ' a disabled or idle view cause no repaint.
        If ctx Is Nothing OrElse Not Enabled OrElse (Not _splitter.IsHover AndAlso Not _splitter.IsDragging) Then
            Exit Sub
        End If
        _splitter.ResetInteraction()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseCancel(ByVal ctx As JalriRex.Theming.ThemeContext)
        ' A cancelled mouse sequence aborts any splitter interaction whether or not the view is
        ' enabled.
        If ctx Is Nothing Then Exit Sub
        _splitter.CancelInteraction()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ByVal ctx As JalriRex.Theming.ThemeContext)
        If ctx Is Nothing Then
            Exit Sub
        End If

        ' Losing host focus cancels any splitter drag first, so a drag cannot continue after focus
        ' returns, then tells the focus controller the view has lost the keyboard.
        _splitter.CancelInteraction()

        _focusController.OnOwnerLostKeyboardFocus()

        InvalidateVisual()
    End Sub
    Protected Overrides Sub OnMouseWheel(ByVal ctx As JalriRex.Theming.ThemeContext, ByVal delta As Integer, ByVal ptPx As SkiaSharp.SKPoint)
        If ctx Is Nothing OrElse Not Enabled Then Exit Sub
        ' The wheel only moves keyboard focus to the pane under the pointer; the tree is checked
        ' first, and a point over neither pane does nothing.
        If _layout.TreeRectPx.Contains(ptPx.X, ptPx.Y) Then
            RequestFocus(_tree)
            Exit Sub
        End If
        If _layout.ListRectPx.Contains(ptPx.X, ptPx.Y) Then
            RequestFocus(_list)
        End If
    End Sub

    Protected Overrides Sub OnEnabledChanged()
        MyBase.OnEnabledChanged()

        ' Enabled is copied to all four children so none of them can keep reacting while the view
        ' is disabled.
        _tree.Enabled = Enabled
        _list.Enabled = Enabled
        _commandBar.Enabled = Enabled
        _splitterControl.Enabled = Enabled

        ' Disabling also cancels any splitter drag and clears focus tracking, the same cleanup
        ' done when host focus is lost.
        If Not Enabled Then
            _splitter.CancelInteraction()
            _focusController.OnOwnerLostKeyboardFocus()
        End If

        InvalidateVisual()
    End Sub

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        ' The view always accepts keyboard focus so it can act on global shortcuts before any
        ' child does.
        Return True
    End Function

    Protected Overrides Sub OnGotKeyboardFocus()
        MyBase.OnGotKeyboardFocus()
        ' The base class runs first, then the focus controller is told the view now has the
        ' keyboard.
        _focusController.OnOwnerGotKeyboardFocus()
    End Sub

    Protected Overrides Sub OnLostKeyboardFocus()
        MyBase.OnLostKeyboardFocus()
        _focusController.OnOwnerLostKeyboardFocus()
    End Sub

    Protected Overrides Function OnKeyDown(ByVal ctx As JalriRex.Theming.ThemeContext, ByVal keyCode As Keys) As Boolean
        ' Returning False when disabled or without context leaves the key to the host.
        If ctx Is Nothing OrElse Not Enabled Then Return False

        ' Global navigation shortcuts are handled before the focus controller.
        Select Case keyCode
            ' Each shortcut counts as handled only when its navigation succeeds; for example Back
            ' at a root returns False from NavigateUp and falls through to the focus controller.
            Case Keys.Back
                If NavigateUp() Then Return True
            Case Keys.BrowserBack
                If GoBack() Then Return True
            Case Keys.BrowserForward
                If GoForward() Then Return True
            Case Keys.F5
                If RefreshCurrentFolder() Then Return True
        End Select

        ' Keys other than the four shortcuts, and shortcuts that did nothing, go to the focus
        ' controller, whose result decides whether the key counts as handled.
        Return _focusController.HandleKeyDown(keyCode)
    End Function

    Protected Overrides Function HitTest(ByVal ctx As JalriRex.Theming.ThemeContext, ByVal ptPx As SkiaSharp.SKPoint) As Boolean
        ' A disabled view never reports a hit; otherwise the base test runs first and the splitter
        ' strip from the last layout is checked after it.
        If Not Enabled Then Return False
        If MyBase.HitTest(ctx, ptPx) Then Return True
        If _layout.SplitterRectPx.Contains(ptPx.X, ptPx.Y) Then Return True
        Return False
    End Function

    ' -----------------------------------------------------------------------------
    ' Event handlers — wire new explorer events to coordinator
    ' -----------------------------------------------------------------------------

    Private Sub OnCloseRequested(ByVal sender As Object,
                                 ByVal e As EventArgs)
        ' The bar's close request is re-raised with this view as the sender.
        RaiseEvent CloseRequested(Me, EventArgs.Empty)
    End Sub

    ''' <summary>Syncs tree and list selection when user picks a node.</summary>
    Private Sub OnTreeSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        ' The coordinator decides whether the tree selection changed the current folder; only then
        ' are the folder and navigation events raised.
        If _coordinator.TryHandleTreeSelectionChanged() Then
            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        End If

        ' SelectedItemChanged is raised on every tree selection change, including ones that leave
        ' the current folder unchanged.
        RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    Private Sub OnTreeNodeActivated(ByVal sender As Object, ByVal e As EventArgs)
        Dim node As DRAVOLIOTreeNode = _tree.SelectedNode
        If node Is Nothing Then Exit Sub

        ' Only nodes whose Tag holds a folder item navigate; nodes with other tags or file items
        ' are ignored.
        Dim model As DRAVOLIOFileExplorerItem = TryCast(node.Tag, DRAVOLIOFileExplorerItem)
        If model IsNot Nothing AndAlso model.IsFolder Then
            NavigateToFolder(model)
        End If
    End Sub

    Private Sub OnListSelectionChanged(ByVal sender As Object,
                                       ByVal e As EventArgs)
        RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    Private Sub OnListItemActivated(ByVal sender As Object,
                                    ByVal e As EventArgs)
        ' Activations that arrive after Dispose has started, or while the view is disabled, are
        ' dropped.
        If _isDisposed OrElse Not Enabled Then Exit Sub
        Dim model As DRAVOLIOFileExplorerItem = _coordinator.GetSelectedListModel()
        If model Is Nothing Then Exit Sub

        ' External shell folders are checked before IsFolder, so such an item is opened outside
        ' the view instead of navigated into.
        If _coordinator.IsExternalShellFolder(model) Then
            OpenExternalShellFolder(model)
        ElseIf model.IsFolder Then
            NavigateToFolder(model)
        Else
            BeginSafeFileActivation(model)
        End If
    End Sub

    Private Sub BeginSafeFileActivation(ByVal model As DRAVOLIOFileExplorerItem)
        If model Is Nothing Then Exit Sub
        ' Exchange returns the previous value: 1 means an earlier activation is still being
        ' raised, so this one is dropped rather than queued.
        If System.Threading.Interlocked.Exchange(_activationInProgress, 1) = 1 Then Exit Sub
        ' Raise the event off the UI click stack so a slow consumer doesn't block input.
        Task.Run(
            Sub()
                Try
                    ' The event runs on a thread-pool thread, so subscribers that touch UI state
                    ' have to marshal back to the UI thread themselves.
                    RaiseEvent ExplorerItemActivated(Me, New DRAVOLIOFileExplorerItemActivatedEventArgs(model))
                Catch ex As Exception
                    JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "BeginSafeFileActivation")
                Finally
                    ' The gate is reopened in Finally, so a handler that throws does not block
                    ' later activations.
                    System.Threading.Interlocked.Exchange(_activationInProgress, 0)
                End Try
            End Sub)
    End Sub


    Private Shared Sub OpenExternalShellFolder(ByVal model As DRAVOLIOFileExplorerItem)
        If model Is Nothing Then Exit Sub

        Try
            ' Only the recycle bin, control panel and network kinds launch anything; any other
            ' icon kind returns without action.
            Select Case model.IconKind
                Case JalriRex.Icons.DRAVOLIOIconObjectKind.RecycleBin
                    ' UseShellExecute lets the shell resolve explorer.exe and the shell: folder
                    ' names.
                    System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() With {
                        .FileName = "explorer.exe",
                        .Arguments = "shell:RecycleBinFolder",
                        .UseShellExecute = True
                    })
                Case JalriRex.Icons.DRAVOLIOIconObjectKind.ControlPanel
                    System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() With {
                        .FileName = "control.exe",
                        .UseShellExecute = True
                    })
                Case JalriRex.Icons.DRAVOLIOIconObjectKind.Network
                    System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo() With {
                        .FileName = "explorer.exe",
                        .Arguments = "shell:NetworkPlacesFolder",
                        .UseShellExecute = True
                    })
            End Select
        Catch ex As Exception
            ' Launch failures are swallowed, so activating an external item never throws into the
            ' list's event.
            JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "OpenExternalShellFolder")
        End Try
    End Sub

    Private Sub OnBackClick(sender As Object, e As EventArgs)
        ' Toolbar handlers drop the success flag; a button used at the edge of the history simply
        ' does nothing.
        GoBack()
    End Sub

    Private Sub OnForwardClick(sender As Object, e As EventArgs)
        GoForward()
    End Sub

    Private Sub OnUpClick(sender As Object, e As EventArgs)
        NavigateUp()
    End Sub

    Private Sub OnRefreshClick(sender As Object, e As EventArgs)
        RefreshCurrentFolder()
    End Sub

    Private Sub OnCommandBarSearchTextChanged(sender As Object, e As EventArgs)
        ' Events and the repaint depend on the coordinator reporting a query change, so identical
        ' text does not re-trigger them.
        If _coordinator.SetSearchQuery(_commandBar.SearchText) Then
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End If
    End Sub

    Private Sub OnCommandBarGotFocus(ByVal sender As Object, ByVal e As EventArgs)
        _focusController.NotifyCommandBarGotFocus()
    End Sub

    Private Sub OnTreeGotFocus(ByVal sender As Object, ByVal e As EventArgs)
        _focusController.NotifyTreeGotFocus()
    End Sub

    Private Sub OnListGotFocus(ByVal sender As Object, ByVal e As EventArgs)
        _focusController.NotifyListGotFocus()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Flagged before anything else so activation handlers that are already queued see the view
        ' as disposed.
        _isDisposed = True
        If disposing Then
            ' Detach event handlers, then dispose children
            Try
                ' Each handler is detached in its own Try, so one failure does not stop the rest
                ' from being removed.
                RemoveHandler _tree.NodeActivated, AddressOf OnTreeNodeActivated
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _tree.SelectedNodeChanged, AddressOf OnTreeSelectionChanged
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _list.ItemActivated, AddressOf OnListItemActivated
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _list.SelectedIndexChanged, AddressOf OnListSelectionChanged
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _list.ColumnHeaderClicked, AddressOf OnListColumnHeaderClicked
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _commandBar.BackRequested, AddressOf OnBackClick
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _commandBar.ForwardRequested, AddressOf OnForwardClick
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _commandBar.UpRequested, AddressOf OnUpClick
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _commandBar.RefreshRequested, AddressOf OnRefreshClick
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _commandBar.SearchTextChanged, AddressOf OnCommandBarSearchTextChanged
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _commandBar.ViewRequested, AddressOf OnViewRequested
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _commandBar.CloseRequested, AddressOf OnCloseRequested
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _commandBar.GotFocus, AddressOf OnCommandBarGotFocus
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _tree.GotFocus, AddressOf OnTreeGotFocus
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                RemoveHandler _list.GotFocus, AddressOf OnListGotFocus
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                ' Children are disposed only after all handlers have been detached, so they cannot
                ' call back into this view while being torn down.
                _splitterControl.Dispose()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                _tree.Dispose()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                _list.Dispose()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
            Try
                _commandBar.Dispose()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose")
            End Try
        End If

        ' The base Dispose runs for both disposing and finalizer paths, after the children in the
        ' disposing case.
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
