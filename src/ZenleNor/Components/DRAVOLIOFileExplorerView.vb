' Hosts a two-pane file browser inside a drawn panel shell: a folder tree, a file list, and a
' navigation bar with back, forward, up, refresh, view and search controls above them. Folder
' state, history, search and sorting live in the coordinator; the view forwards child events to it
' and, when it reports a change, raises CurrentFolderChanged, NavigationStateChanged or
' SelectedItemChanged and repaints. Layout is computed during Render from the shell content
' rectangle and cached in _layout, which hit testing and wheel routing then read, so pointer
' routing follows the last painted frame. Context menu commands, inline rename and clipboard paste
' act directly on the file system and refresh the current folder after a change. File activation
' reaches the host as ExplorerItemActivated, posted to the current synchronization context when
' one exists.
Imports System.Windows.Forms
Imports System.Threading
Imports SkiaSharp

Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Composition
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Icons
Imports ZenleNor.General
Imports ZenleNor.Interaction
Imports ZenleNor.Animation
Imports System.IO

' ============================================================
'  File Explorer Layout + Render Pipeline
' ============================================================

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOFileExplorerView
        Inherits DRAVOLIOControlBase
        Implements IMASPanelShellHostedContent
        Implements IMASIntrinsicSizeContract
        Implements IMASFloatSurfaceSizeContract
        Implements IMASLayoutParticipant
        Implements ZenleNor.Controls.IMASControlRuntimeServicesConsumer

        ''' <summary>
        ''' The tree, list and command bar are created once in the constructor and never replaced,
        ''' so the handlers attached there stay valid until Dispose removes them.
        ''' </summary>
        Private ReadOnly _tree As DRAVOLIOTreeView
        Private ReadOnly _list As DRAVOLIOListView
        Private ReadOnly _commandBar As DRAVOLIOFileExplorerNavigationBar
        ''' <summary>
        ''' Owns folder state, navigation history, search filtering and sorting for both the tree
        ''' and the list; most public state properties simply read through to it.
        ''' </summary>
        Private ReadOnly _coordinator As DRAVOLIOFileExplorerCoordinator
        ''' <summary>
        ''' Used only in Render, to turn the shell content rectangle into toolbar, tree, list and
        ''' splitter rectangles in pixels.
        ''' </summary>
        Private ReadOnly _layoutCalculator As New DRAVOLIOFileExplorerLayoutCalculator()
        ''' <summary>
        ''' Kept so that binding the same services instance twice can be skipped; the coordinator
        ''' receives each new instance.
        ''' </summary>
        Private _runtimeServices As DRAVOLIOControlRuntimeServices

        ''' <summary>
        ''' Binding the same services instance again returns at once and the coordinator is not
        ''' rebound; a different instance, including Nothing, replaces the stored one and is passed
        ''' on to the coordinator.
        ''' </summary>
        Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices)
            If ReferenceEquals(_runtimeServices, services) Then Return
            _runtimeServices = services
            If _coordinator IsNot Nothing Then
                _coordinator.BindRuntimeServices(services)
            End If
        End Sub

        ''' <summary>
        ''' Explicit interface member that forwards to the Friend method, so the interface
        ''' implementation stays private while the same logic remains callable inside the assembly.
        ''' </summary>
        Private Sub IMASControlRuntimeServicesConsumer_BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements ZenleNor.Controls.IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            BindControlRuntimeServices(services)
        End Sub

        ''' <summary>
        ''' Preferred and minimum sizes both come from one intrinsic measurement with the control's
        ''' current SizeIntent; they differ only in which field of the result is read.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        ''' <summary>
        ''' The intent is normalized before measuring, so callers may pass an unnormalized size; the
        ''' dimensions come from the shared float-surface resolver for the FileExplorer kind, not
        ''' from the children.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            Return MeasureFileExplorerSurface(context, DRAVOLIOSize.Normalize(intent))
        End Function

        Private Function IMASIntrinsicSizeContract_MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureIntrinsicSize(context, intent)
        End Function

        ''' <summary>
        ''' Used when the control is measured as a floating surface; a missing context is replaced
        ''' by one built from availableSize, so a float measure without a context still sees the
        ''' caller's space.
        ''' </summary>
        Private Function IMASFloatSurfaceSizeContract_MeasureFloatSurface(context As DRAVOLIOSizeContext, availableSize As SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASFloatSurfaceSizeContract.MeasureFloatSurface
            Return MeasureFileExplorerSurface(EnsureSurfaceSizeContext(context, availableSize), DRAVOLIOSize.Normalize(intent))
        End Function

        ''' <summary>
        ''' Shared because the result depends only on the context and the intent; EnsureContext
        ''' yields a usable context before its AvailableSize is handed to the resolver.
        ''' </summary>
        Private Shared Function MeasureFileExplorerSurface(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            Dim effectiveContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Return DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(
                DRAVOLIOFloatSurfaceKind.FileExplorer,
                effectiveContext,
                effectiveContext.AvailableSize,
                intent)
        End Function

        ''' <summary>
        ''' A supplied context wins and availableSize is then ignored; only when context is Nothing
        ''' is a new context built from availableSize with default density.
        ''' </summary>
        Private Shared Function EnsureSurfaceSizeContext(context As DRAVOLIOSizeContext, availableSize As SKSize) As DRAVOLIOSizeContext
            If context IsNot Nothing Then Return context
            Return New DRAVOLIOSizeContext(
                DRAVOLIOIntrinsicControlSizeMetrics.ResolveAvailableSize(Nothing, availableSize),
                DRAVOLIOControlDensity.Default,
                1.0F,
                Nothing)
        End Function

        ''' <summary>
        ''' A missing layout context becomes an unbounded one, with infinite width and height and
        ''' default density, so the resolver measures without any size constraint.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(
                    New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                    DRAVOLIOControlDensity.Default,
                    1.0F,
                    Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Default explorer metrics from the theme tokens: the tree width ratio and split gap are
        ''' applied by Default(), the row, icon and header sizes by the constructor.
        ''' </summary>
        Private Const DefaultTreeWidthRatioValue As Single = FileBrowserTokens.ExplorerTreeWidthRatio
        Private Const DefaultSplitGapDipValue As Single = FileBrowserTokens.ExplorerSplitGap
        Private Const DefaultTreeRowHeightDip As Single = FileBrowserTokens.ExplorerTreeRowHeight
        Private Const DefaultListRowHeightDip As Single = FileBrowserTokens.ExplorerListRowHeight
        Private Const DefaultExplorerIconSizeDip As Single = FileBrowserTokens.ExplorerIconSize
        Private Const DefaultListHeaderHeightDip As Single = FileBrowserTokens.ExplorerListHeaderHeight

        ' --------------------------------------------------------
        ' Layout State
        ' Layout geometry cache inside the DRAVOLIO panel shell
        ' --------------------------------------------------------

        Private _layout As DRAVOLIOFileExplorerLayout

        ''' <summary>
        ''' Result of the last shell draw, exposed through
        ''' IMASPanelShellHostedContent.LastPanelShellResult so the host can inspect the most
        ''' recently drawn shell.
        ''' </summary>
        Private _lastShellResult As DRAVOLIOPanelShellResult
        ''' <summary>
        ''' Close-button state: visibility, plus the hover and pressed flags that the host sets
        ''' through SetPanelShellCloseButtonInteraction and that Render passes into the shell draw.
        ''' </summary>
        Private _showPanelShellCloseButton As Boolean = True
        Private _panelShellCloseHover As Boolean
        Private _panelShellClosePressed As Boolean

        ''' <summary>
        ''' Construction order matters: one icon resolver is set on both panes before the
        ''' coordinator wraps them, and the _splitter field initializer has already run when the
        ''' splitter control is built from it.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            _tree = New DRAVOLIOTreeView() With {
                .Name = "ExplorerTree",
                .IconSizeMode = DRAVOLIOListTreeIconSizeMode.Medium,
                .RowHeightDip = DefaultTreeRowHeightDip,
                .NodeIconSizeDip = DefaultExplorerIconSizeDip
            }
            _list = New DRAVOLIOListView() With {
                .Name = "ExplorerList",
                .ViewMode = DRAVOLIOListViewMode.Details,
                .IconSizeMode = DRAVOLIOListTreeIconSizeMode.Medium,
                .RowHeightDip = DefaultListRowHeightDip,
                .ItemIconSizeDip = DefaultExplorerIconSizeDip,
                .HeaderHeightDip = DefaultListHeaderHeightDip
            }
            ' One resolver instance is shared by the list and the tree so both panes resolve icons
            ' the same way.
            Dim iconResolver As IMASIconResolver = DRAVOLIOIconResolverFactory.CreateDefault()
            _list.SetIconResolver(iconResolver, False)

            _tree.ShowNodeIcons = True
            _tree.SetIconResolver(iconResolver, True)

            _commandBar = New DRAVOLIOFileExplorerNavigationBar() With {
                .Name = "ExplorerCommandBar",
                .SearchPlaceholder = "Search in current folder..."
            }

            ' The coordinator is given the tree and list it drives; its async completion handler
            ' is attached right away so loads started later report back to the view.
            _coordinator = New DRAVOLIOFileExplorerCoordinator(_tree, _list)
            AddHandler _coordinator.FolderAsyncLoadCompleted, AddressOf OnCoordinatorFolderAsyncLoadCompleted
            ' The splitter control wraps the _splitter controller, so drag state lives in the same
            ' object that TreeWidthRatio and SplitGapDip read and write.
            _splitterControl = New DRAVOLIOFileExplorerSplitterControl(_splitter) With {
                .Name = "ExplorerSplitter"
            }
            ' The focus controller gets delegates instead of a view reference: one asks whether
            ' the view holds keyboard focus, one moves focus to a given control, and one repaints.
            _focusController = New DRAVOLIOFileExplorerFocusController(
                _commandBar,
                _tree,
                _list,
                Function() HasKeyboardFocus,
                Sub(ctrl) RequestFocus(ctrl),
                Sub() InvalidateVisual())

            ' Registering makes the four parts children of this control; ApplyChildBounds later
            ' gives them local logical bounds.
            RegisterChild(_tree)
            RegisterChild(_list)
            RegisterChild(_commandBar)
            RegisterChild(_splitterControl)

            ' Each handler attached here has a matching RemoveHandler in Dispose; a new
            ' subscription needs both.
            AddHandler _tree.SelectedNodeChanged, AddressOf OnTreeSelectionChanged
            AddHandler _tree.NodeActivated, AddressOf OnTreeNodeActivated
            AddHandler _list.ItemActivated, AddressOf OnListItemActivated
            AddHandler _list.SelectedIndexChanged, AddressOf OnListSelectionChanged
            AddHandler _list.ColumnHeaderClicked, AddressOf OnListColumnHeaderClicked
            AddHandler _list.ItemContextMenuRequested, AddressOf OnListItemContextMenuRequested
            AddHandler _list.EmptySpaceContextMenuRequested, AddressOf OnListEmptySpaceContextMenuRequested
            AddHandler _list.InlineRenameCommitted, AddressOf OnListInlineRenameCommitted
            AddHandler _commandBar.BackRequested, AddressOf OnBackClick
            AddHandler _commandBar.ForwardRequested, AddressOf OnForwardClick
            AddHandler _commandBar.UpRequested, AddressOf OnUpClick
            AddHandler _commandBar.RefreshRequested, AddressOf OnRefreshClick
            AddHandler _commandBar.SearchTextChanged, AddressOf OnCommandBarSearchTextChanged
            AddHandler _commandBar.ViewRequested, AddressOf OnViewRequested
            AddHandler _commandBar.GotFocus, AddressOf OnCommandBarGotFocus
            AddHandler _tree.GotFocus, AddressOf OnTreeGotFocus
            AddHandler _list.GotFocus, AddressOf OnListGotFocus
        End Sub

        ' --------------------------------------------------------
        ' Explorer Shell
        ' DRAVOLIO panel shell close button
        ' --------------------------------------------------------

        Public Property ShowCloseButton As Boolean
            Get
                Return _showPanelShellCloseButton
            End Get
            Set(value As Boolean)
                ' An unchanged value returns without a repaint; hiding the button also clears
                ' hover and pressed, so showing it again does not draw it in a stale hot or
                ' pressed state.
                If _showPanelShellCloseButton = value Then Return
                _showPanelShellCloseButton = value
                If Not _showPanelShellCloseButton Then
                    _panelShellCloseHover = False
                    _panelShellClosePressed = False
                End If
                InvalidateVisual()
            End Set
        End Property

        ' --------------------------------------------------------
        ' Controls
        ' TreeView, ListView, CommandBar, SearchBox access
        ' --------------------------------------------------------

        Public ReadOnly Property TreeView As DRAVOLIOTreeView
            Get
                Return _tree
            End Get
        End Property

        Public ReadOnly Property ListView As DRAVOLIOListView
            Get
                Return _list
            End Get
        End Property

        Friend ReadOnly Property CommandBar As DRAVOLIOFileExplorerNavigationBar
            Get
                Return _commandBar
            End Get
        End Property

        ''' <summary>
        ''' The search box belongs to the command bar, so this returns the bar's control rather than
        ''' a view field.
        ''' </summary>
        Public ReadOnly Property SearchBox As DRAVOLIOSearchTextBox
            Get
                Return _commandBar.SearchControl
            End Get
        End Property

        ' --------------------------------------------------------
        ' Layout
        ' Splitter ratio, split gap
        ' --------------------------------------------------------

        Public Property TreeWidthRatio As Single
            Get
                ' The splitter controller is the only store for the ratio and the gap; the view
                ' keeps no copy.
                Return _splitter.TreeWidthRatio
            End Get
            Set(value As Single)
                ' The old value is compared with the value read back after assignment, not with
                ' the argument, so a value the controller turns into the current one counts as no
                ' change. For example, if the controller caps the ratio and it already sits at the
                ' cap, a larger value reads back the same ratio and no layout refresh follows.
                Dim oldValue As Single = _splitter.TreeWidthRatio
                _splitter.TreeWidthRatio = value
                ' Differences below 0.0001 count as equal, so float noise does not trigger a
                ' relayout.
                If Math.Abs(oldValue - _splitter.TreeWidthRatio) < 0.0001F Then Return
                ' A ratio change alters the children's sizes, so a size layout refresh is
                ' requested before the repaint; the composed name identifies the property that
                ' caused it.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOFileExplorerView) & "." & NameOf(TreeWidthRatio))
                InvalidateVisual()
            End Set
        End Property

        Public Property SplitGapDip As Single
            Get
                Return _splitter.SplitGapDip
            End Get
            Set(value As Single)
                ' Same read-back comparison as TreeWidthRatio: only a gap that actually changed
                ' once the controller stored it triggers the layout refresh and repaint.
                Dim oldValue As Single = _splitter.SplitGapDip
                _splitter.SplitGapDip = value
                If Math.Abs(oldValue - _splitter.SplitGapDip) < 0.0001F Then Return
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOFileExplorerView) & "." & NameOf(SplitGapDip))
                InvalidateVisual()
            End Set
        End Property

        ' --------------------------------------------------------
        ' State
        ' Current folder/item snapshot, path, navigation availability, selection
        ' --------------------------------------------------------

        Public ReadOnly Property CurrentFolder As DRAVOLIOFileExplorerItem
            Get
                ' The state properties read the coordinator on every call; the view caches none of
                ' these values.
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

        ''' <summary>
        ''' Resets the view-side state along with the coordinator's items: splitter interaction,
        ''' search text, cached layout and focus tracking. Only NavigationStateChanged is raised,
        ''' not CurrentFolderChanged.
        ''' </summary>
        Public Sub ClearExplorerItems()
            _coordinator.ClearExplorerItems()
            _splitter.ResetInteraction()
            _commandBar.SearchText = String.Empty
            ' Dropping the cached layout makes the next Render rebuild it from the shell content.
            _layout = Nothing
            _focusController.Reset()

            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Adding a root changes what the tree offers but not the current folder, so only
        ''' NavigationStateChanged is raised; the root created by the coordinator is returned.
        ''' </summary>
        Public Function AddRootFolder(name As String) As DRAVOLIOFileExplorerItem
            Dim root As DRAVOLIOFileExplorerItem = _coordinator.AddRootFolder(name)

            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
            Return root
        End Function

        Public Sub AddRoot(root As DRAVOLIOFileExplorerItem)
            _coordinator.AddRoot(root)

            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Rebuilds the tree and list from the coordinator's model and raises only
        ''' NavigationStateChanged.
        ''' </summary>
        Public Sub RebuildFromModel()
            _coordinator.RebuildFromModel()

            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The coordinator call returns no result here, and both CurrentFolderChanged and
        ''' NavigationStateChanged are raised unconditionally afterwards.
        ''' </summary>
        Public Sub LoadDefaultComputerRoot()
            _coordinator.LoadDefaultComputerRoot()

            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Events and a repaint follow only when the coordinator reports that navigation happened;
        ''' a rejected navigation raises nothing.
        ''' </summary>
        Public Sub NavigateToFolder(folder As DRAVOLIOFileExplorerItem)
            If _coordinator.NavigateToFolder(folder) Then
                RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
                RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' The navigation methods share one pattern: the coordinator decides success; on False
        ''' nothing is raised and False is returned, on True both events fire, the view repaints and
        ''' True is returned. OnKeyDown uses that result to decide whether a key was consumed.
        ''' </summary>
        Public Function NavigateUp() As Boolean
            If Not _coordinator.NavigateUp() Then Return False

            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
            Return True
        End Function

        Public Function GoBack() As Boolean
            If Not _coordinator.GoBack() Then Return False

            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
            Return True
        End Function

        Public Function GoForward() As Boolean
            If Not _coordinator.GoForward() Then Return False

            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' A refresh also raises CurrentFolderChanged, so listeners see it like a navigation;
        ''' rename, delete and paste finish by calling this.
        ''' </summary>
        Public Function RefreshCurrentFolder() As Boolean
            If Not _coordinator.RefreshCurrentFolder() Then Return False

            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
            Return True
        End Function

        ' --------------------------------------------------------
        ' Fluent
        ' --------------------------------------------------------

        Public Shared Function Create() As DRAVOLIOFileExplorerView
            Return New DRAVOLIOFileExplorerView()
        End Function

        ''' <summary>
        ''' Builds a ready explorer in a fixed order: the computer root is loaded first, then the
        ''' token ratio and gap go through the property setters, so each can request its layout
        ''' refresh.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOFileExplorerView
            Return Create().
                WithDefaultComputerRoot().
                WithTreeWidthRatio(DefaultTreeWidthRatioValue).
                WithSplitGap(DefaultSplitGapDipValue)
        End Function

        ''' <summary>
        ''' Sets the local layout bounds directly and returns the view for chaining; the first
        ''' WithBounds overload is an alias for it.
        ''' </summary>
        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOFileExplorerView
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOFileExplorerView
            Return SetBounds(bounds)
        End Function

        ''' <summary>
        ''' Negative width or height is clamped to zero so the rectangle never inverts:
        ''' WithBounds(10, 20, -5, 30) gives left 10, top 20, right 10, bottom 50.
        ''' </summary>
        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOFileExplorerView
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0F, width), y + Math.Max(0F, height)))
            Return Me
        End Function

        ''' <summary>
        ''' Moves the control while keeping its current logical width and height, each clamped at
        ''' zero.
        ''' </summary>
        Public Function WithLocation(x As Single, y As Single) As DRAVOLIOFileExplorerView
            Dim current As SKRect = BoundsLogical
            Dim w As Single = Math.Max(0F, current.Width)
            Dim h As Single = Math.Max(0F, current.Height)
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + w, y + h))
            Return Me
        End Function

        ''' <summary>
        ''' Resizes while keeping the current top-left corner; negative sizes become zero.
        ''' </summary>
        Public Function WithSize(width As Single, height As Single) As DRAVOLIOFileExplorerView
            Dim current As SKRect = BoundsLogical
            SetLocalLayoutBoundsInternal(New SKRect(current.Left, current.Top, current.Left + Math.Max(0F, width), current.Top + Math.Max(0F, height)))
            Return Me
        End Function

        Public Function WithDefaultComputerRoot() As DRAVOLIOFileExplorerView
            LoadDefaultComputerRoot()
            Return Me
        End Function

        Public Function WithComputerRoot() As DRAVOLIOFileExplorerView
            Return WithDefaultComputerRoot()
        End Function

        ''' <summary>
        ''' A Nothing root is ignored. AddRoot and RebuildFromModel each raise
        ''' NavigationStateChanged, so listeners see two notifications for one call.
        ''' </summary>
        Public Function WithRoot(root As DRAVOLIOFileExplorerItem) As DRAVOLIOFileExplorerView
            If root IsNot Nothing Then
                AddRoot(root)
                RebuildFromModel()
            End If
            Return Me
        End Function

        ''' <summary>
        ''' The coordinator creates the root from the name, then the tree and list are rebuilt from
        ''' the model.
        ''' </summary>
        Public Function WithRootFolder(name As String) As DRAVOLIOFileExplorerView
            AddRootFolder(name)
            RebuildFromModel()
            Return Me
        End Function

        Public Function WithTreeWidthRatio(value As Single) As DRAVOLIOFileExplorerView
            Me.TreeWidthRatio = value
            Return Me
        End Function

        Public Function WithSplitGap(valueDip As Single) As DRAVOLIOFileExplorerView
            Me.SplitGapDip = valueDip
            Return Me
        End Function

        Public Function WithCloseButton(Optional visible As Boolean = True) As DRAVOLIOFileExplorerView
            Me.ShowCloseButton = visible
            Return Me
        End Function

        Public Function WithoutCloseButton() As DRAVOLIOFileExplorerView
            Me.ShowCloseButton = False
            Return Me
        End Function

        ''' <summary>
        ''' A Nothing text becomes an empty placeholder.
        ''' </summary>
        Public Function WithSearchPlaceholder(text As String) As DRAVOLIOFileExplorerView
            _commandBar.SearchPlaceholder = If(text, String.Empty)
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Both the bar text and the coordinator query are set, and unlike typing into the search
        ''' box no NavigationStateChanged is raised. Nothing is treated as an empty query.
        ''' </summary>
        Public Function WithSearchText(text As String) As DRAVOLIOFileExplorerView
            Dim query As String = If(text, String.Empty)
            _commandBar.SearchText = query
            _coordinator.SetSearchQuery(query)
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Empties the bar text and the coordinator query together; as in WithSearchText, only a
        ''' repaint follows.
        ''' </summary>
        Public Function ClearSearch() As DRAVOLIOFileExplorerView
            _commandBar.SearchText = String.Empty
            _coordinator.SetSearchQuery(String.Empty)
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Goes through SetViewMode, so choosing the mode already shown raises nothing.
        ''' </summary>
        Public Function WithViewMode(mode As DRAVOLIOListViewMode) As DRAVOLIOFileExplorerView
            SetViewMode(mode)
            Return Me
        End Function

        Public Function WithDetailsView() As DRAVOLIOFileExplorerView
            Return WithViewMode(DRAVOLIOListViewMode.Details)
        End Function

        Public Function WithListView() As DRAVOLIOFileExplorerView
            Return WithViewMode(DRAVOLIOListViewMode.List)
        End Function

        Public Function WithTilesView() As DRAVOLIOFileExplorerView
            Return WithViewMode(DRAVOLIOListViewMode.Tiles)
        End Function

        Public Function WithLargeIconsView() As DRAVOLIOFileExplorerView
            Return WithViewMode(DRAVOLIOListViewMode.LargeIcon)
        End Function

        ''' <summary>
        ''' A Nothing folder is skipped before NavigateToFolder; the fluent wrappers below discard
        ''' the Boolean results, so a failed navigation is silent here.
        ''' </summary>
        Public Function NavigateTo(folder As DRAVOLIOFileExplorerItem) As DRAVOLIOFileExplorerView
            If folder IsNot Nothing Then NavigateToFolder(folder)
            Return Me
        End Function

        Public Function RefreshExplorer() As DRAVOLIOFileExplorerView
            RefreshCurrentFolder()
            Return Me
        End Function

        Public Function Reload() As DRAVOLIOFileExplorerView
            RebuildFromModel()
            Return Me
        End Function

        Public Function ClearExplorer() As DRAVOLIOFileExplorerView
            ClearExplorerItems()
            Return Me
        End Function

        Public Function GoBackFluent() As DRAVOLIOFileExplorerView
            GoBack()
            Return Me
        End Function

        Public Function GoForwardFluent() As DRAVOLIOFileExplorerView
            GoForward()
            Return Me
        End Function

        Public Function NavigateUpFluent() As DRAVOLIOFileExplorerView
            NavigateUp()
            Return Me
        End Function

        ''' <summary>
        ''' Focus requests go through RequestFocus; the GotFocus handlers of the parts then tell the
        ''' focus controller which one is active. FocusSearch targets the search control inside the
        ''' bar, not the bar.
        ''' </summary>
        Public Function FocusExplorer() As DRAVOLIOFileExplorerView
            RequestFocus(Me)
            Return Me
        End Function

        Public Function FocusTree() As DRAVOLIOFileExplorerView
            RequestFocus(_tree)
            Return Me
        End Function

        Public Function FocusList() As DRAVOLIOFileExplorerView
            RequestFocus(_list)
            Return Me
        End Function

        Public Function FocusSearch() As DRAVOLIOFileExplorerView
            RequestFocus(_commandBar.SearchControl)
            Return Me
        End Function

        ''' <summary>
        ''' The EventHandler overloads attach the delegate directly and ignore Nothing, so the
        ''' caller can later remove it with RemoveHandler.
        ''' </summary>
        Friend Function OnCurrentFolderChanged(handler As EventHandler) As DRAVOLIOFileExplorerView
            If handler IsNot Nothing Then AddHandler CurrentFolderChanged, handler
            Return Me
        End Function

        Friend Function OnSelectionChanged(handler As EventHandler) As DRAVOLIOFileExplorerView
            If handler IsNot Nothing Then AddHandler SelectedItemChanged, handler
            Return Me
        End Function

        Friend Function OnItemActivated(handler As EventHandler(Of DRAVOLIOFileExplorerItemActivatedEventArgs)) As DRAVOLIOFileExplorerView
            If handler IsNot Nothing Then AddHandler ExplorerItemActivated, handler
            Return Me
        End Function

        Friend Function OnNavigationStateChanged(handler As EventHandler) As DRAVOLIOFileExplorerView
            If handler IsNot Nothing Then AddHandler NavigationStateChanged, handler
            Return Me
        End Function

        Friend Function OnCloseRequested(handler As EventHandler) As DRAVOLIOFileExplorerView
            If handler IsNot Nothing Then AddHandler CloseRequested, handler
            Return Me
        End Function

        ''' <summary>
        ''' The action overloads wrap the delegate in a lambda that reads CurrentFolder or
        ''' SelectedItem when the event fires, not at subscription; the wrapper is not kept, so
        ''' these subscriptions cannot be removed one by one.
        ''' </summary>
        Friend Function OnCurrentFolderChanged(action As Action(Of DRAVOLIOFileExplorerView, DRAVOLIOFileExplorerItem)) As DRAVOLIOFileExplorerView
            If action Is Nothing Then Return Me
            AddHandler CurrentFolderChanged, Sub(sender, e) action(Me, CurrentFolder)
            Return Me
        End Function

        Friend Function OnSelectionChanged(action As Action(Of DRAVOLIOFileExplorerView, DRAVOLIOFileExplorerItem)) As DRAVOLIOFileExplorerView
            If action Is Nothing Then Return Me
            AddHandler SelectedItemChanged, Sub(sender, e) action(Me, SelectedItem)
            Return Me
        End Function

        ''' <summary>
        ''' Passes the item carried by the event args; when the args are Nothing, the current
        ''' selection is passed instead.
        ''' </summary>
        Friend Function OnItemActivated(action As Action(Of DRAVOLIOFileExplorerView, DRAVOLIOFileExplorerItem)) As DRAVOLIOFileExplorerView
            If action Is Nothing Then Return Me
            AddHandler ExplorerItemActivated, Sub(sender, e)
                                                  If e IsNot Nothing Then
                                                      action(Me, e.Item)
                                                  Else
                                                      action(Me, SelectedItem)
                                                  End If
                                              End Sub
            Return Me
        End Function

        Friend Function OnCloseRequested(action As Action(Of DRAVOLIOFileExplorerView)) As DRAVOLIOFileExplorerView
            If action Is Nothing Then Return Me
            AddHandler CloseRequested, Sub(sender, e) action(Me)
            Return Me
        End Function

        ' --------------------------------------------------------
        ' Render
        ' --------------------------------------------------------

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Nothing is drawn for a missing canvas or context or for bounds of 1 pixel or less in
            ' either direction; the cached layout and child bounds then stay as they were.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' dpi acts as the pixels-per-logical-unit scale: pixel rectangles are later divided by
            ' it to get child logical bounds.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            ' Draw the shared DRAVOLIO explorer panel shell, then keep all file explorer internals inside the shell content area.
            Dim shellOptions As DRAVOLIOPanelShellDialogOptions = DRAVOLIOPanelShellDialogOptions.FileExplorer("File Explorer")
            ' The shell is drawn first with the current close-button visibility and interaction
            ' state, and its content rectangle limits where the explorer parts may go.
            shellOptions.ShowCloseButton = _showPanelShellCloseButton
            Dim shellResult As DRAVOLIOPanelShellResult = DRAVOLIOPanelShellDialogHost.Draw(canvas, ctx, dpi, pixelBounds, shellOptions, _panelShellCloseHover, _panelShellClosePressed)
            ' Stored before the empty check, so the host sees the latest shell result even when no
            ' content area was produced.
            _lastShellResult = shellResult
            ' With no content area the cached layout is cleared and the panes are not laid out for
            ' this frame.
            If shellResult Is Nothing OrElse shellResult.ContentRectPx.IsEmpty Then
                _layout = Nothing
                ApplyChildBounds(dpi, 1.0F)
                Return
            End If

            ' The responsive plan supplies LayoutScale, which the toolbar, pane and splitter steps
            ' all receive so they scale together.
            Dim layoutPlan As DRAVOLIOFileExplorerResponsiveLayoutPlan = DRAVOLIOFileExplorerResponsiveLayoutPlan.Create(ctx, shellResult.ContentRectPx, SizeIntent)
            ' Layout is built in stages, each taking the previous result: base rectangles from the
            ' shell content, then the toolbar band, then the tree, list and splitter panes further
            ' down.
            _layout = _layoutCalculator.CreateBaseLayout(shellResult.ContentRectPx, dpi)
            _layout = _layoutCalculator.ApplyToolbarLayout(_layout, dpi, layoutPlan.LayoutScale)

            ' When the area left after the toolbar is 1 pixel or less in either direction, pane
            ' layout is skipped and the children get bounds from the base and toolbar stages only.
            If _layout.ContentRectPx.Width <= 1.0F OrElse _layout.ContentRectPx.Height <= 1.0F Then
                ApplyChildBounds(dpi, layoutPlan.LayoutScale)
                Return
            End If

            ' Pane widths come from the splitter's current ratio and gap, so a drag that changes
            ' the ratio shows up on the next Render.
            _layout = _layoutCalculator.CalculatePaneLayout(_layout, dpi, _splitter.TreeWidthRatio, _splitter.SplitGapDip, layoutPlan.LayoutScale)

            ' Bar state and zone widths are synced before child bounds are applied, so the bar is
            ' placed with the current button availability and path spacer.
            SyncCommandBarState()
            SyncCommandBarZones(dpi)

            ' Children use local logical bounds inside the shell content area, matching the panel shell content coordinate model.
            ApplyChildBounds(dpi, layoutPlan.LayoutScale)
        End Sub

        ''' <summary>
        ''' Copies navigation availability and the display path from the coordinator into the bar on
        ''' each full render; refresh is offered only while a current folder exists.
        ''' </summary>
        Private Sub SyncCommandBarState()
            _commandBar.CanGoBack = _coordinator.CanGoBack
            _commandBar.CanGoForward = _coordinator.CanGoForward
            _commandBar.CanGoUp = _coordinator.CanNavigateUp
            _commandBar.CanRefresh = _coordinator.CurrentFolder IsNot Nothing
            _commandBar.PathText = _coordinator.CurrentDisplayPath
        End Sub

        ''' <summary>
        ''' The three panes get logical bounds, while the splitter control receives the usable area,
        ''' the splitter rectangle and its center X in pixels, plus the layout scale.
        ''' </summary>
        Private Sub ApplyChildBounds(dpi As Single, layoutScale As Single)
            dpi = PixelSnap.SafeDpi(dpi)
            ApplyChildLogicalBounds(_commandBar, _layout.ToolbarRectPx, dpi)
            ApplyChildLogicalBounds(_tree, _layout.TreeRectPx, dpi)
            ApplyChildLogicalBounds(_list, _layout.ListRectPx, dpi)
            _splitterControl.UpdateLayout(_layout.UsableRectPx, _layout.SplitterRectPx, _layout.SplitterCenterXPx, dpi, layoutScale)
        End Sub

        ''' <summary>
        ''' Converts a pixel rectangle to local logical units by dividing each edge by dpi; a
        ''' rectangle of 1 pixel or less in either direction sets the child to SKRect.Empty.
        ''' Example: at dpi 1.5, pixel edges 30 and 330 become logical 20 and 220.
        ''' </summary>
        Private Sub ApplyChildLogicalBounds(ctrl As DRAVOLIOControlBase, rectPx As SKRect, dpi As Single)
            If ctrl Is Nothing Then Return

            Dim snappedDpi As Single = PixelSnap.SafeDpi(dpi)
            If rectPx.IsEmpty OrElse rectPx.Width <= 1.0F OrElse rectPx.Height <= 1.0F Then
                ctrl.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return
            End If

            ctrl.SetLocalLayoutBoundsInternal(New SKRect(
                rectPx.Left / snappedDpi,
                rectPx.Top / snappedDpi,
                rectPx.Right / snappedDpi,
                rectPx.Bottom / snappedDpi))
        End Sub

        ''' <summary>
        ''' Sizes the spacer between the navigation buttons and the path so the path starts where
        ''' the list pane starts. The zone runs from the toolbar's left edge to the list's left
        ''' edge; padding, the buttons and one more gap than there are buttons are subtracted, and
        ''' the rest becomes the width of the NavigationToPathGap item, never below the token
        ''' minimum.
        ''' </summary>
        Private Sub SyncCommandBarZones(dpi As Single)
            dpi = PixelSnap.SafeDpi(dpi)
            ' Without toolbar or list rectangles there is nothing to align to, and the previous
            ' spacer width is kept.
            If _layout.ToolbarRectPx.IsEmpty OrElse _layout.ListRectPx.IsEmpty Then Return

            Dim toolbarLeftDip As Single = _layout.ToolbarRectPx.Left / dpi
            Dim listLeftDip As Single = _layout.ListRectPx.Left / dpi
            Dim navigationZoneWidthDip As Single = listLeftDip - toolbarLeftDip

            Const navigationButtonWidthDip As Single = 28F
            Dim buttonGapDip As Single = _commandBar.GapDip
            Const navigationItemCount As Single = FileBrowserTokens.ExplorerCommandButtonsBeforePathCount
            ' Example: a 240 dip zone, 8 dip padding, 4 dip gaps and three buttons give 8 + 84 +
            ' 16 = 108 dip of content and a 132 dip spacer. A zone narrower than its content
            ' yields a negative width, which the minimum replaces.
            Dim navigationZoneContentWidthDip As Single = _commandBar.HorizontalPaddingDip +
                                                         (navigationButtonWidthDip * navigationItemCount) +
                                                         (buttonGapDip * (navigationItemCount + 1.0F))

            Const minPathWidthDip As Single = FileBrowserTokens.ExplorerNavigationSpacerMinWidth
            Dim pathWidthDip As Single = navigationZoneWidthDip - navigationZoneContentWidthDip
            If pathWidthDip < minPathWidthDip Then pathWidthDip = minPathWidthDip
            _commandBar.SetItemWidth("NavigationToPathGap", pathWidthDip)
        End Sub

        ''' <summary>
        ''' The host gets the first chance to handle the view button, with the button's pixel anchor
        ''' and the current mode; only when no handler sets Handled does the view cycle to the next
        ''' mode itself.
        ''' </summary>
        Private Sub OnViewRequested(sender As Object, e As EventArgs)
            Dim anchorRectPx As SKRect = ResolveViewButtonAnchorRectPx()
            Dim args As New DRAVOLIOFileExplorerViewModeRequestedEventArgs(anchorRectPx, _list.ViewMode)
            RaiseEvent ViewModeRequested(Me, args)
            If args.Handled Then Return
            CycleViewMode()
        End Sub

        ''' <summary>
        ''' Returns False and raises nothing when the mode is already active; a real change raises
        ''' NavigationStateChanged and repaints.
        ''' </summary>
        Public Function SetViewMode(mode As DRAVOLIOListViewMode) As Boolean
            If _list.ViewMode = mode Then Return False
            _list.ViewMode = mode
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Cycles Details, List, Tiles, LargeIcon and back to Details; any other mode also moves to
        ''' Details.
        ''' </summary>
        Private Sub CycleViewMode()
            Dim nextMode As DRAVOLIOListViewMode
            Select Case _list.ViewMode
                Case DRAVOLIOListViewMode.Details
                    nextMode = DRAVOLIOListViewMode.List
                Case DRAVOLIOListViewMode.List
                    nextMode = DRAVOLIOListViewMode.Tiles
                Case DRAVOLIOListViewMode.Tiles
                    nextMode = DRAVOLIOListViewMode.LargeIcon
                Case Else
                    nextMode = DRAVOLIOListViewMode.Details
            End Select
            SetViewMode(nextMode)
        End Sub

        ''' <summary>
        ''' Converts the view button's logical bounds from the bar into pixels with the host's dpi,
        ''' or a scale of 1 when there is no host or context. Returns SKRect.Empty when the bar
        ''' cannot report the button, so ViewModeRequested handlers can receive an empty anchor.
        ''' </summary>
        Private Function ResolveViewButtonAnchorRectPx() As SKRect
            Dim ctx As JalriRexContext = Nothing
            If Me.Host IsNot Nothing Then ctx = Me.Host.Context
            Dim dpi As Single = 1.0F
            If ctx IsNot Nothing Then dpi = PixelSnap.SafeDpi(ctx.Dpi)

            Dim viewLogicalRectDip As SKRect = SKRect.Empty
            If Not _commandBar.TryGetViewButtonBoundsLogical(viewLogicalRectDip) Then Return SKRect.Empty
            Return New SKRect(viewLogicalRectDip.Left * dpi, viewLogicalRectDip.Top * dpi, viewLogicalRectDip.Right * dpi, viewLogicalRectDip.Bottom * dpi)
        End Function

        ''' <summary>
        ''' Sorting is delegated to the coordinator; events and a repaint happen only when it
        ''' reports that the sort changed.
        ''' </summary>
        Private Sub OnListColumnHeaderClicked(sender As Object, e As DRAVOLIOListViewColumnClickEventArgs)
            If e Is Nothing OrElse Not _coordinator.SetSort(e.ColumnIndex, e.Direction) Then Return

            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Runs a context menu command by its string id. The id is trimmed and matched exactly,
        ''' case included; empty or unknown ids do nothing, and nothing runs while the view is
        ''' disposed or disabled or when no item is given.
        ''' </summary>
        Friend Sub ExecuteItemContextMenuCommand(commandId As String, item As DRAVOLIOFileExplorerItem)
            If _isDisposed OrElse Not Enabled OrElse item Is Nothing Then Return

            Dim normalizedId As String = (If(commandId, String.Empty)).Trim()
            If normalizedId.Length = 0 Then Return

            Select Case normalizedId
                Case "fileExplorer.item.open"
                    OpenItem(item)
                Case "fileExplorer.item.openInWindows"
                    OpenItemInWindowsShell(item)
                ' Copy and cut share one method; the flag only chooses the drop effect written to
                ' the clipboard.
                Case "fileExplorer.item.copy"
                    CopyItemToClipboard(item, False)
                Case "fileExplorer.item.cut"
                    CopyItemToClipboard(item, True)
                Case "fileExplorer.item.copyPath"
                    CopyItemPathToClipboard(item)
                Case "fileExplorer.item.delete"
                    DeleteItemToRecycleBin(item)
                Case "fileExplorer.item.properties"
                    ShowItemProperties(item)
                Case "fileExplorer.item.rename"
                    BeginInlineRenameItem(item)
            End Select
        End Sub

        ''' <summary>
        ''' The background menu knows one command, paste into the current folder; other ids are
        ''' ignored.
        ''' </summary>
        Friend Sub ExecuteBackgroundContextMenuCommand(commandId As String)
            If _isDisposed OrElse Not Enabled Then Return

            Dim normalizedId As String = (If(commandId, String.Empty)).Trim()
            If normalizedId.Length = 0 Then Return

            Select Case normalizedId
                Case "fileExplorer.folder.paste"
                    PasteClipboardIntoCurrentFolder()
            End Select
        End Sub

        ''' <summary>
        ''' Finds the list row whose Tag is this exact item instance (reference equality, not path),
        ''' moves focus to the list and starts editing there. Returns False when the item is not in
        ''' the current list, cannot be modified, or the view is disposed or disabled.
        ''' </summary>
        Friend Function BeginInlineRenameItem(item As DRAVOLIOFileExplorerItem) As Boolean
            If _isDisposed OrElse Not Enabled Then Return False
            If item Is Nothing Then Return False
            If Not CanModifyPhysicalItem(item) Then Return False

            For Each listItem As DRAVOLIOListViewItem In _list.Items
                If listItem Is Nothing Then Continue For
                If Not ReferenceEquals(TryCast(listItem.Tag, DRAVOLIOFileExplorerItem), item) Then Continue For

                RequestFocus(_list)
                Return _list.BeginInlineRename(listItem, True)
            Next

            Return False
        End Function

        ''' <summary>
        ''' Renames a file or folder inside its own parent folder and refreshes the listing on
        ''' success. Checks run in order (availability, item, modifiability, existence, name, parent
        ''' folder, collision), and every False result comes with a non-empty errorMessage.
        ''' </summary>
        Friend Function TryRenameItem(item As DRAVOLIOFileExplorerItem, newName As String, ByRef errorMessage As String) As Boolean
            errorMessage = String.Empty
            If _isDisposed OrElse Not Enabled Then
                errorMessage = "File Explorer is not available."
                Return False
            End If
            If item Is Nothing Then
                errorMessage = "No item was selected for rename."
                Return False
            End If
            If Not CanModifyPhysicalItem(item) Then
                errorMessage = "This item cannot be renamed from File Explorer."
                Return False
            End If

            ' The path must exist on disk now; an item whose file was removed after the listing
            ' was built fails here.
            Dim sourcePath As String = ResolveExistingPhysicalPath(item)
            If sourcePath.Length <= 0 Then
                errorMessage = "The selected item no longer exists."
                Return False
            End If

            ' The new name is trimmed before validation, so leading or trailing spaces never reach
            ' the file system.
            Dim validatedName As String = (If(newName, String.Empty)).Trim()
            If Not ValidateFileSystemName(validatedName, errorMessage) Then Return False

            Dim parentDirectory As String = String.Empty
            Try
                ' GetDirectoryName can throw for a malformed path and returns Nothing for a root;
                ' both end with the same parent-folder message.
                parentDirectory = System.IO.Path.GetDirectoryName(sourcePath)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "TryRenameItem")
                errorMessage = "Could not resolve the parent folder."
                Return False
            End Try

            If String.IsNullOrWhiteSpace(parentDirectory) OrElse Not Directory.Exists(parentDirectory) Then
                errorMessage = "Could not resolve the parent folder."
                Return False
            End If

            ' After validation the name holds no path separator and is not "." or "..", so the
            ' target always stays in the same parent folder.
            Dim targetPath As String = Path.Combine(parentDirectory, validatedName)
            ' If the source and target paths are exactly equal, the rename counts as success.
            ' Nothing is moved on disk and no refresh happens.
            If String.Equals(sourcePath, targetPath, StringComparison.Ordinal) Then
                Return True
            End If
            ' A case-only change finds the item itself, unless the folder already holds a separate
            ' item spelled exactly like the new name (a case-sensitive file system).
            Dim caseOnlyChange As Boolean = String.Equals(sourcePath, targetPath, StringComparison.OrdinalIgnoreCase) AndAlso
                Not Directory.GetFileSystemEntries(parentDirectory).Any(Function(entryPath) String.Equals(Path.GetFileName(entryPath), validatedName, StringComparison.Ordinal))

            ' A case-only rename skips the collision check because the existence checks would find
            ' the item itself under the new spelling; any other existing target blocks the rename.
            If Not caseOnlyChange AndAlso (File.Exists(targetPath) OrElse Directory.Exists(targetPath)) Then
                errorMessage = "An item with the same name already exists."
                Return False
            End If

            Try
                ' Files are moved directly, even for a case-only change; folders take the branch
                ' below.
                If File.Exists(sourcePath) Then
                    File.Move(sourcePath, targetPath)
                ElseIf Directory.Exists(sourcePath) Then
                    ' A case-only folder rename passes through a unique temporary name in the same
                    ' parent, so the final Directory.Move has source and target that differ in
                    ' more than letter case. Example: Docs to docs becomes Docs to a 32-digit hex
                    ' GUID name, then that name to docs.
                    If caseOnlyChange Then
                        Dim tempPath As String = Path.Combine(parentDirectory, Guid.NewGuid().ToString("N"))
                        Directory.Move(sourcePath, tempPath)
                        sourcePath = tempPath
                    End If
                    Directory.Move(sourcePath, targetPath)
                Else
                    errorMessage = "The selected item no longer exists."
                    Return False
                End If

                ' The listing is refreshed only after a move; the exact-match case earlier returns
                ' True before reaching here.
                RefreshCurrentFolder()
                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "TryRenameItem")
                ' The exception's message becomes the error text shown to the caller, with a
                ' generic fallback when it is blank.
                errorMessage = If(String.IsNullOrWhiteSpace(ex.Message), "Rename failed.", ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' External shell folders open in the system shell, folders are navigated to inside the
        ''' view, and files go to the host through the activation path.
        ''' </summary>
        Private Sub OpenItem(item As DRAVOLIOFileExplorerItem)
            If item Is Nothing Then Return
            If _coordinator.IsExternalShellFolder(item) Then
                OpenExternalShellFolder(item)
                Return
            End If
            If item.IsFolder Then
                NavigateToFolder(item)
            Else
                BeginSafeFileActivation(item)
            End If
        End Sub

        ''' <summary>
        ''' Shared, so it detects shell locations by icon kind instead of asking the coordinator. A
        ''' file opens explorer.exe with /select so its folder opens with the file highlighted; a
        ''' folder is opened directly, and paths are quoted so spaces survive.
        ''' </summary>
        Private Shared Sub OpenItemInWindowsShell(item As DRAVOLIOFileExplorerItem)
            If item Is Nothing Then Return
            If IsExternalShellLocation(item) Then
                OpenExternalShellFolder(item)
                Return
            End If

            Dim physicalPath As String = ResolveExistingPhysicalPath(item)
            If physicalPath.Length <= 0 Then Return

            Try
                Dim arguments As String
                If File.Exists(physicalPath) Then
                    arguments = "/select," & QuoteShellPath(physicalPath)
                Else
                    arguments = QuoteShellPath(physicalPath)
                End If

                Dim startInfo As New ProcessStartInfo() With {
                    .FileName = "explorer.exe",
                    .Arguments = arguments,
                    .UseShellExecute = True
                }
                ' The started process is disposed at once; the view never tracks or waits for it,
                ' and a Nothing result is tolerated.
                Process.Start(startInfo)?.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "OpenItemInWindowsShell")
            End Try
        End Sub

        ''' <summary>
        ''' The shell properties helper is tried first; only when it reports failure is the path
        ''' launched with the properties verb through shell execute. Items without an existing
        ''' physical path do nothing.
        ''' </summary>
        Private Shared Sub ShowItemProperties(item As DRAVOLIOFileExplorerItem)
            If item Is Nothing Then Return

            Dim propertiesPath As String = ResolveExistingPhysicalPath(item)
            If propertiesPath.Length <= 0 Then Return

            If DRAVOLIOWindowsShellProperties.ShowProperties(propertiesPath) Then
                Return
            End If

            Try
                Dim startInfo As New ProcessStartInfo(propertiesPath) With {
                    .Verb = "properties",
                    .UseShellExecute = True
                }
                Process.Start(startInfo)?.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "ShowItemProperties")
            End Try
        End Sub

        ''' <summary>
        ''' Uses the resolved item path without checking that it exists, so items whose path is not
        ''' on disk can still be copied as text.
        ''' </summary>
        Private Shared Sub CopyItemPathToClipboard(item As DRAVOLIOFileExplorerItem)
            If item Is Nothing Then Return

            Dim path As String = ResolveItemPath(item)
            If path.Length <= 0 Then Return

            Try
                Clipboard.SetText(path)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, "CopyItemPathToClipboard")
            End Try
        End Sub

        ''' <summary>
        ''' Puts the item on the clipboard as a one-entry file drop list, marked as a copy or a move
        ''' for programs that paste it. A cut also requires the item to be modifiable, so drive
        ''' roots and non-file locations can only be copied.
        ''' </summary>
        Private Shared Sub CopyItemToClipboard(item As DRAVOLIOFileExplorerItem, cut As Boolean)
            If item Is Nothing Then Return

            Dim path As String = ResolveExistingPhysicalPath(item)
            If path.Length <= 0 Then Return

            If cut AndAlso Not CanModifyPhysicalItem(item) Then Return

            Try
                Dim paths As New Specialized.StringCollection()
                paths.Add(path)

                Dim dataObject As New DataObject()
                dataObject.SetFileDropList(paths)

                ' The shell's Preferred DropEffect format holds a 4-byte integer, 1 for copy and 2
                ' for move; IsClipboardCutOperation reads it back the same way.
                Dim effect As Integer = If(cut, 2, 1)
                Dim effectBytes As Byte() = BitConverter.GetBytes(effect)
                dataObject.SetData("Preferred DropEffect", New IO.MemoryStream(effectBytes))

                ' Passing True keeps the data on the clipboard after this process exits.
                Clipboard.SetDataObject(dataObject, True)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, "CopyItemToClipboard")
            End Try
        End Sub

        ''' <summary>
        ''' Deletes through the Visual Basic FileSystem helpers with all dialogs shown, sending the
        ''' item to the Recycle Bin rather than erasing it. Drive roots and non-file locations are
        ''' refused up front, and an exception skips the refresh.
        ''' </summary>
        Private Sub DeleteItemToRecycleBin(item As DRAVOLIOFileExplorerItem)
            If item Is Nothing OrElse Not CanModifyPhysicalItem(item) Then Return

            Dim path As String = ResolveExistingPhysicalPath(item)
            If path.Length <= 0 Then Return

            Try
                ' Existence is checked again because the item may have changed since its path was
                ' resolved; if it is neither a file nor a folder, nothing is deleted but the
                ' folder is still refreshed.
                If File.Exists(path) Then
                    FileIO.FileSystem.DeleteFile(path, FileIO.UIOption.AllDialogs, FileIO.RecycleOption.SendToRecycleBin)
                ElseIf Directory.Exists(path) Then
                    FileIO.FileSystem.DeleteDirectory(path, FileIO.UIOption.AllDialogs, FileIO.RecycleOption.SendToRecycleBin)
                End If

                RefreshCurrentFolder()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "DeleteItemToRecycleBin")
            End Try
        End Sub

        ''' <summary>
        ''' Pastes the clipboard's file drop list into the current folder, only when that folder
        ''' exists on disk. Each entry is copied or moved on its own; after a cut the clipboard is
        ''' cleared only when at least one entry was pasted and none failed, so a partly failed cut
        ''' can be repeated. The folder is refreshed when anything was pasted.
        ''' </summary>
        Private Sub PasteClipboardIntoCurrentFolder()
            Dim targetFolder As String = ResolveCurrentFolderPhysicalPath()
            If targetFolder.Length <= 0 Then Return

            Dim paths As Specialized.StringCollection = Nothing
            Dim cutOperation As Boolean = False

            ' Clipboard access can throw while another process holds the clipboard; any failure
            ' while reading ends the paste before the file system is touched.
            Try
                If Not Clipboard.ContainsFileDropList() Then Return
                paths = Clipboard.GetFileDropList()
                cutOperation = IsClipboardCutOperation()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, "PasteClipboardIntoCurrentFolder")
                Return
            End Try

            If paths Is Nothing OrElse paths.Count = 0 Then Return

            Dim pastedCount As Integer = 0
            Dim hasFailures As Boolean = False

            For Each sourcePath As String In paths
                ' Blank entries are skipped without counting as failures.
                Dim normalizedSource As String = If(sourcePath, String.Empty).Trim()
                If normalizedSource.Length <= 0 Then Continue For

                If CopyOrMoveFileSystemEntry(normalizedSource, targetFolder, cutOperation) Then
                    pastedCount += 1
                Else
                    hasFailures = True
                End If
            Next

            If cutOperation AndAlso pastedCount > 0 AndAlso Not hasFailures Then
                Try
                    Clipboard.Clear()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, "PasteClipboardIntoCurrentFolder")
                End Try
            End If

            If pastedCount > 0 Then
                RefreshCurrentFolder()
            End If
        End Sub

        ''' <summary>
        ''' Copies or moves one file or folder into targetFolder under its own name, with the shell
        ''' progress and conflict dialogs shown. Returns False for blank inputs, a missing target
        ''' folder, a source that is neither a file nor a folder, or any exception; a cancelled
        ''' dialog throws because of ThrowException and so also returns False.
        ''' </summary>
        Private Shared Function CopyOrMoveFileSystemEntry(sourcePath As String, targetFolder As String, cutOperation As Boolean) As Boolean
            If String.IsNullOrWhiteSpace(sourcePath) Then Return False
            If String.IsNullOrWhiteSpace(targetFolder) Then Return False
            If Not Directory.Exists(targetFolder) Then Return False

            Try
                ' Trailing backslashes are trimmed first, so a folder path such as C:\Data\Photos\
                ' yields the name Photos instead of an empty string.
                Dim itemName As String = System.IO.Path.GetFileName(sourcePath.TrimEnd("\"c))
                If String.IsNullOrWhiteSpace(itemName) Then Return False

                Dim targetPath As String = IO.Path.Combine(targetFolder, itemName)

                If File.Exists(sourcePath) Then
                    If cutOperation Then
                        FileIO.FileSystem.MoveFile(sourcePath, targetPath, FileIO.UIOption.AllDialogs, FileIO.UICancelOption.ThrowException)
                    Else
                        FileIO.FileSystem.CopyFile(sourcePath, targetPath, FileIO.UIOption.AllDialogs, FileIO.UICancelOption.ThrowException)
                    End If

                    Return True
                End If

                If Directory.Exists(sourcePath) Then
                    If cutOperation Then
                        FileIO.FileSystem.MoveDirectory(sourcePath, targetPath, FileIO.UIOption.AllDialogs, FileIO.UICancelOption.ThrowException)
                    Else
                        FileIO.FileSystem.CopyDirectory(sourcePath, targetPath, FileIO.UIOption.AllDialogs, FileIO.UICancelOption.ThrowException)
                    End If

                    Return True
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, "CopyOrMoveFileSystemEntry")
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Returns the current folder's path only when it is a folder that exists on disk; any
        ''' other folder gives an empty string, and paste then does nothing.
        ''' </summary>
        Private Function ResolveCurrentFolderPhysicalPath() As String
            Dim folder As DRAVOLIOFileExplorerItem = CurrentFolder
            If folder Is Nothing OrElse Not folder.IsFolder Then Return String.Empty

            Dim path As String = ResolveItemPath(folder)
            If path.Length <= 0 Then Return String.Empty

            Try
                If System.IO.Directory.Exists(path) Then Return path
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "ResolveCurrentFolderPhysicalPath")
            End Try

            Return String.Empty
        End Function

        ''' <summary>
        ''' Reads the Preferred DropEffect entry as a stream, a byte array or an integer; data
        ''' shorter than 4 bytes counts as 0. Only the value 2 counts as a cut, and any error counts
        ''' as a copy.
        ''' </summary>
        Private Shared Function IsClipboardCutOperation() As Boolean
            Try
                Dim dataObject As IDataObject = Clipboard.GetDataObject()
                If dataObject Is Nothing Then Return False

                Dim value As Object = dataObject.GetData("Preferred DropEffect")
                If value Is Nothing Then Return False

                Dim effectValue As Integer = 0
                If TypeOf value Is System.IO.MemoryStream Then
                    ' The Using block disposes the stream taken from the clipboard once its bytes
                    ' are copied out.
                    Using stream As System.IO.MemoryStream = CType(value, System.IO.MemoryStream)
                        Dim bytes As Byte() = stream.ToArray()
                        If bytes.Length >= 4 Then
                            effectValue = BitConverter.ToInt32(bytes, 0)
                        End If
                    End Using
                ElseIf TypeOf value Is Byte() Then
                    Dim bytes As Byte() = CType(value, Byte())
                    If bytes.Length >= 4 Then
                        effectValue = BitConverter.ToInt32(bytes, 0)
                    End If
                ElseIf TypeOf value Is Integer Then
                    effectValue = CInt(value)
                End If

                Return effectValue = 2
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, "IsClipboardCutOperation")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Accepts a trimmed name that is not empty, is not "." or "..", and holds none of the
        ''' characters Path reports as invalid in file names. errorMessage is empty on success and
        ''' set on every failure.
        ''' </summary>
        Private Shared Function ValidateFileSystemName(name As String, ByRef errorMessage As String) As Boolean
            errorMessage = String.Empty

            Dim nameText As String = (If(name, String.Empty)).Trim()
            If nameText.Length = 0 Then
                errorMessage = "Name cannot be empty."
                Return False
            End If
            If nameText = "." OrElse nameText = ".." Then
                errorMessage = "This name is reserved."
                Return False
            End If
            If nameText.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then
                errorMessage = "The name contains characters that are not allowed in file names."
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Prefers EffectivePath and falls back to the canonical path built from the item; the
        ''' result is trimmed and never Nothing, but may name a location that is not on disk.
        ''' </summary>
        Private Shared Function ResolveItemPath(item As DRAVOLIOFileExplorerItem) As String
            If item Is Nothing Then Return String.Empty
            Dim path As String = item.EffectivePath
            If String.IsNullOrWhiteSpace(path) Then path = item.BuildCanonicalPath()
            Return (If(path, String.Empty)).Trim()
        End Function

        ''' <summary>
        ''' Narrows ResolveItemPath to paths that exist right now as a file or folder; an empty
        ''' string means missing, and exceptions from the checks count as missing.
        ''' </summary>
        Private Shared Function ResolveExistingPhysicalPath(item As DRAVOLIOFileExplorerItem) As String
            Dim path As String = ResolveItemPath(item)
            If path.Length <= 0 Then Return String.Empty
            Try
                If System.IO.File.Exists(path) OrElse System.IO.Directory.Exists(path) Then Return path
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "ResolveExistingPhysicalPath")
            End Try
            Return String.Empty
        End Function

        ''' <summary>
        ''' An item is modifiable only when its location kind is Folder or FileItem, its path exists
        ''' on disk, and it is not a drive root. Example: for D:\ the root is D:\, both trim to D:,
        ''' they match, and False is returned; D:\Work trims to D:\Work and passes.
        ''' </summary>
        Private Shared Function CanModifyPhysicalItem(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then Return False

            Select Case item.LocationKind
                ' Folder and FileItem fall through to the path checks; every other kind returns
                ' False here.
                Case DRAVOLIOFileExplorerLocationKind.Folder,
                     DRAVOLIOFileExplorerLocationKind.FileItem
                Case Else
                    Return False
            End Select

            Dim path As String = ResolveExistingPhysicalPath(item)
            If path.Length <= 0 Then Return False

            Try
                Dim root As String = System.IO.Path.GetPathRoot(path)
                Dim normalizedPath As String = path.TrimEnd("\"c)
                Dim normalizedRoot As String = If(root, String.Empty).TrimEnd("\"c)
                If normalizedRoot.Length > 0 AndAlso String.Equals(normalizedPath, normalizedRoot, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "CanModifyPhysicalItem")
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Recycle Bin, Control Panel and Network items count as shell locations by icon kind;
        ''' OpenExternalShellFolder opens them with shell commands instead of a path.
        ''' </summary>
        Private Shared Function IsExternalShellLocation(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then Return False
            Select Case item.IconKind
                Case DRAVOLIOIconObjectKind.RecycleBin,
                     DRAVOLIOIconObjectKind.ControlPanel,
                     DRAVOLIOIconObjectKind.Network
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Wraps the path in double quotes for a command line; Nothing becomes an empty quoted
        ''' string.
        ''' </summary>
        Private Shared Function QuoteShellPath(path As String) As String
            Dim p As String = If(path, String.Empty)
            Return """" & p & """"
        End Function


        ' --------------------------------------------------------
        ' Interaction
        ' Mouse leave/cancel, wheel routing, keyboard focus, hit testing
        ' --------------------------------------------------------

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' Clears close-button hover and pressed state, and splitter hover unless a drag is
            ' running, so a drag that leaves the control keeps going. Repaints only if something
            ' changed.
            If ctx Is Nothing OrElse Not Enabled Then Return

            Dim changed As Boolean = False
            If _panelShellCloseHover OrElse _panelShellClosePressed Then
                _panelShellCloseHover = False
                _panelShellClosePressed = False
                changed = True
            End If

            If _splitter.IsHover AndAlso Not _splitter.IsDragging Then
                _splitter.ResetInteraction()
                changed = True
            End If

            If changed Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' A cancelled pointer sequence ends any splitter interaction, including a drag.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            If ctx Is Nothing Then Return

            _splitter.CancelInteraction()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Losing host focus cancels splitter interaction and tells the focus controller the view
        ''' no longer owns keyboard focus.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            If ctx Is Nothing Then Return
            _splitter.CancelInteraction()
            _focusController.OnOwnerLostKeyboardFocus()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Wheel input is wanted only over the tree or list rectangle as placed by the last Render.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing OrElse Not Enabled Then Return False
            Return _layout.TreeRectPx.Contains(ptPx.X, ptPx.Y) OrElse _layout.ListRectPx.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Picks the pane under the pointer, checking the tree first, and asks that pane whether it
        ''' can take the wheel.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
            If Not WantsPointerWheel(ctx, ptPx) Then Return False
            If _layout.TreeRectPx.Contains(ptPx.X, ptPx.Y) Then Return _tree IsNot Nothing AndAlso _tree.CanHandlePointerWheel(ctx, delta, ptPx)
            If _layout.ListRectPx.Contains(ptPx.X, ptPx.Y) Then Return _list IsNot Nothing AndAlso _list.CanHandlePointerWheel(ctx, delta, ptPx)
            Return False
        End Function

        ''' <summary>
        ''' Moves keyboard focus to the pane under the pointer before forwarding the wheel, and
        ''' repaints only when the pane reports that it handled it.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
            If ctx Is Nothing OrElse Not Enabled Then Return

            If _layout.TreeRectPx.Contains(ptPx.X, ptPx.Y) Then
                RequestFocus(_tree)
                If _tree IsNot Nothing AndAlso _tree.MouseWheelInternal(ctx, delta, ptPx) Then
                    InvalidateVisual()
                End If
                Return
            End If

            If _layout.ListRectPx.Contains(ptPx.X, ptPx.Y) Then
                RequestFocus(_list)
                If _list IsNot Nothing AndAlso _list.MouseWheelInternal(ctx, delta, ptPx) Then
                    InvalidateVisual()
                End If
            End If
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The base handler runs first, then the focus controller learns that the view gained
        ''' focus.
        ''' </summary>
        Protected Overrides Sub OnGotKeyboardFocus()
            MyBase.OnGotKeyboardFocus()
            _focusController.OnOwnerGotKeyboardFocus()
        End Sub

        Protected Overrides Sub OnLostKeyboardFocus()
            MyBase.OnLostKeyboardFocus()
            _focusController.OnOwnerLostKeyboardFocus()
        End Sub

        ''' <summary>
        ''' Back, BrowserBack, BrowserForward and F5 map to up, back, forward and refresh; such a
        ''' key counts as handled only when the navigation succeeded. Otherwise, and for every other
        ''' key, the focus controller decides.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If ctx Is Nothing OrElse Not Enabled Then Return False

            Select Case keyCode
                Case Keys.Back
                    If NavigateUp() Then Return True
                Case Keys.BrowserBack
                    If GoBack() Then Return True
                Case Keys.BrowserForward
                    If GoForward() Then Return True
                Case Keys.F5
                    If RefreshCurrentFolder() Then Return True
            End Select

            Return _focusController.HandleKeyDown(keyCode)
        End Function

        ''' <summary>
        ''' Beyond the base hit test, the splitter rectangle from the last layout also belongs to
        ''' this control, so pointer input over the splitter reaches it.
        ''' </summary>
        Protected Overrides Function HitTest(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If Not Enabled Then Return False
            If MyBase.HitTest(ctx, ptPx) Then Return True
            If _layout.SplitterRectPx.Contains(ptPx.X, ptPx.Y) Then Return True
            Return False
        End Function

        ' --------------------------------------------------------
        ' Enabled State
        ' Propagate disabled state to child controls and reset local pointer state
        ' --------------------------------------------------------

        Protected Overrides Sub OnEnabledChanged()
            ' Enabled is pushed down to each child; disabling also cancels splitter interaction
            ' and releases the focus controller's owner focus state.
            MyBase.OnEnabledChanged()

            _tree.Enabled = Enabled
            _list.Enabled = Enabled
            _commandBar.Enabled = Enabled
            _splitterControl.Enabled = Enabled
            If Not Enabled Then
                _splitter.CancelInteraction()
                _focusController.OnOwnerLostKeyboardFocus()
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The coordinator decides whether a tree selection also changes the current folder; folder
        ''' and navigation events are raised only then, while SelectedItemChanged is raised for
        ''' every selection change.
        ''' </summary>
        Private Sub OnTreeSelectionChanged(sender As Object, e As EventArgs)
            If _coordinator.TryHandleTreeSelectionChanged() Then
                RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
                RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            End If

            RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Only folder nodes with a model in their Tag are navigated to; a node with no model or a
        ''' non-folder model does nothing.
        ''' </summary>
        Private Sub OnTreeNodeActivated(sender As Object, e As EventArgs)
            Dim node As DRAVOLIOTreeNode = _tree.SelectedNode
            If node Is Nothing Then Return
            Dim model As DRAVOLIOFileExplorerItem = TryCast(node.Tag, DRAVOLIOFileExplorerItem)
            If model IsNot Nothing AndAlso model.IsFolder Then
                NavigateToFolder(model)
            End If
        End Sub


        ''' <summary>
        ''' Translates the list row into its explorer model and re-raises the request with the same
        ''' anchor and point; rows without a model are ignored.
        ''' </summary>
        Private Sub OnListItemContextMenuRequested(sender As Object, e As DRAVOLIOListViewItemContextMenuRequestedEventArgs)
            If e Is Nothing OrElse e.Item Is Nothing Then Return
            Dim model As DRAVOLIOFileExplorerItem = TryCast(e.Item.Tag, DRAVOLIOFileExplorerItem)
            If model Is Nothing Then Return

            RaiseEvent ItemContextMenuRequested(Me, New DRAVOLIOFileExplorerItemContextMenuRequestedEventArgs(model, e.AnchorRectPx, e.PointPx))
        End Sub


        ''' <summary>
        ''' Forwarded with the anchor and point unchanged; no model is involved.
        ''' </summary>
        Private Sub OnListEmptySpaceContextMenuRequested(sender As Object, e As DRAVOLIOListViewEmptySpaceContextMenuRequestedEventArgs)
            If e Is Nothing Then Return
            RaiseEvent EmptySpaceContextMenuRequested(Me, New DRAVOLIOFileExplorerEmptySpaceContextMenuRequestedEventArgs(e.AnchorRectPx, e.PointPx))
        End Sub

        ''' <summary>
        ''' Applies a rename committed in the list. Setting Cancel with an ErrorMessage rejects the
        ''' edit in the list, and a failed rename also raises InlineRenameFailed with the model, the
        ''' typed text and the message. On success TryRenameItem refreshes the folder unless the
        ''' path is unchanged.
        ''' </summary>
        Private Sub OnListInlineRenameCommitted(sender As Object, e As DRAVOLIOListViewInlineRenameCommittedEventArgs)
            If e Is Nothing OrElse e.Item Is Nothing Then Return

            Dim model As DRAVOLIOFileExplorerItem = TryCast(e.Item.Tag, DRAVOLIOFileExplorerItem)
            If model Is Nothing Then
                e.Cancel = True
                e.ErrorMessage = "The selected item is no longer available."
                Return
            End If

            Dim renameError As String = String.Empty
            If Not TryRenameItem(model, e.NewText, renameError) Then
                e.Cancel = True
                e.ErrorMessage = If(String.IsNullOrWhiteSpace(renameError), "Rename failed.", renameError)
                RaiseEvent InlineRenameFailed(Me, New DRAVOLIOFileExplorerInlineRenameFailedEventArgs(model, e.NewText, e.ErrorMessage))
            End If
        End Sub


        ''' <summary>
        ''' A list selection never changes the current folder, so only SelectedItemChanged is
        ''' raised.
        ''' </summary>
        Private Sub OnListSelectionChanged(sender As Object, e As EventArgs)
            RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Acts on the coordinator's selected list model, not on the event args; shell locations
        ''' open in the system shell, folders navigate in place, and files go to the host through
        ''' BeginSafeFileActivation.
        ''' </summary>
        Private Sub OnListItemActivated(sender As Object, e As EventArgs)
            If _isDisposed OrElse Not Enabled Then Return

            Dim model As DRAVOLIOFileExplorerItem = _coordinator.GetSelectedListModel()
            If model Is Nothing Then Return
            If _coordinator.IsExternalShellFolder(model) Then
                OpenExternalShellFolder(model)
                Return
            End If
            If model.IsFolder Then
                NavigateToFolder(model)
            Else
                BeginSafeFileActivation(model)
            End If
        End Sub

        ''' <summary>
        ''' Allows at most one pending file activation: the flag is taken atomically, and an
        ''' activation while it is set is dropped. With a synchronization context the event is
        ''' posted, so it runs after the current input handling returns; without one it is raised at
        ''' once.
        ''' </summary>
        Private Sub BeginSafeFileActivation(model As DRAVOLIOFileExplorerItem)
            If _isDisposed OrElse model Is Nothing Then Return
            If Interlocked.Exchange(_activationInProgress, 1) = 1 Then Return

            ' The item is captured before posting, so the deferred call raises the item that was
            ' activated even if the selection changes meanwhile.
            Dim snapshot As DRAVOLIOFileExplorerItem = model
            Dim syncContext As SynchronizationContext = SynchronizationContext.Current
            If syncContext IsNot Nothing Then
                syncContext.Post(Sub(state) RaiseExplorerItemActivated(snapshot), Nothing)
                Return
            End If

            RaiseExplorerItemActivated(snapshot)
        End Sub

        ''' <summary>
        ''' Raises ExplorerItemActivated unless the view was disposed since posting; handler
        ''' exceptions are swallowed, and the Finally releases the activation flag on every path,
        ''' including the early disposed return.
        ''' </summary>
        Private Sub RaiseExplorerItemActivated(snapshot As DRAVOLIOFileExplorerItem)
            Try
                If _isDisposed Then Return
                RaiseEvent ExplorerItemActivated(Me, New DRAVOLIOFileExplorerItemActivatedEventArgs(snapshot))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "RaiseExplorerItemActivated")
            Finally
                Interlocked.Exchange(_activationInProgress, 0)
            End Try
        End Sub

        ''' <summary>
        ''' Opens the matching shell location: Recycle Bin and Network through explorer.exe shell
        ''' folders, Control Panel through control.exe. Other icon kinds do nothing, and launch
        ''' failures are swallowed.
        ''' </summary>
        Private Shared Sub OpenExternalShellFolder(model As DRAVOLIOFileExplorerItem)
            If model Is Nothing Then Return

            Try
                Select Case model.IconKind
                    Case DRAVOLIOIconObjectKind.RecycleBin
                        Dim startInfo As New ProcessStartInfo() With {
                            .FileName = "explorer.exe",
                            .Arguments = "shell:RecycleBinFolder",
                            .UseShellExecute = True
                        }
                        Process.Start(startInfo)?.Dispose()
                    Case DRAVOLIOIconObjectKind.ControlPanel
                        Dim startInfo As New ProcessStartInfo() With {
                            .FileName = "control.exe",
                            .UseShellExecute = True
                        }
                        Process.Start(startInfo)?.Dispose()
                    Case DRAVOLIOIconObjectKind.Network
                        Dim startInfo As New ProcessStartInfo() With {
                            .FileName = "explorer.exe",
                            .Arguments = "shell:NetworkPlacesFolder",
                            .UseShellExecute = True
                        }
                        Process.Start(startInfo)?.Dispose()
                End Select
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "OpenExternalShellFolder")
            End Try
        End Sub

        ''' <summary>
        ''' The bar buttons call the same methods as the public API and the keyboard; their Boolean
        ''' results are not used here.
        ''' </summary>
        Private Sub OnBackClick(sender As Object, e As EventArgs)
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

        ''' <summary>
        ''' The bar's text becomes the coordinator query; NavigationStateChanged and a repaint
        ''' follow only when the coordinator reports that the query changed.
        ''' </summary>
        Private Sub OnCommandBarSearchTextChanged(sender As Object, e As EventArgs)
            If _coordinator.SetSearchQuery(_commandBar.SearchText) Then
                RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' The three GotFocus handlers tell the focus controller which part now holds focus.
        ''' </summary>
        Private Sub OnCommandBarGotFocus(sender As Object, e As EventArgs)
            _focusController.NotifyCommandBarGotFocus()
        End Sub

        Private Sub OnTreeGotFocus(sender As Object, e As EventArgs)
            _focusController.NotifyTreeGotFocus()
        End Sub
        ''' <summary>
        ''' Raised by the coordinator when a background folder load finishes; the view re-announces
        ''' the folder and navigation state unless it has been disposed.
        ''' </summary>
        Private Sub OnCoordinatorFolderAsyncLoadCompleted(sender As Object, e As EventArgs)
            If _isDisposed Then Return

            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        Private Sub OnListGotFocus(sender As Object, e As EventArgs)
            _focusController.NotifyListGotFocus()
        End Sub

        ''' <summary>
        ''' Set at the start of Dispose and checked by handlers and deferred work that can run
        ''' afterwards.
        ''' </summary>
        Private _isDisposed As Boolean

        ''' <summary>
        ''' This overload passes a size intent to SetSize, while the width and height overload sets
        ''' the layout bounds directly.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOFileExplorerView
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Holds the splitter ratio, gap and drag state; the splitter control wraps it and Render
        ''' reads it for pane layout.
        ''' </summary>
        Private ReadOnly _splitter As New DRAVOLIOFileExplorerSplitterController()
        Private ReadOnly _splitterControl As DRAVOLIOFileExplorerSplitterControl
        Private ReadOnly _focusController As DRAVOLIOFileExplorerFocusController
        ''' <summary>
        ''' 0 while no file activation is pending and 1 while one is; changed only through
        ''' Interlocked.Exchange.
        ''' </summary>
        Private _activationInProgress As Integer

        ''' <summary>
        ''' Public events serve any host; ViewModeRequested, the two context menu requests and
        ''' InlineRenameFailed are Friend and reach only code in the same assembly.
        ''' </summary>
        Public Event CurrentFolderChanged As EventHandler
        Public Event ExplorerItemActivated As EventHandler(Of DRAVOLIOFileExplorerItemActivatedEventArgs)
        Public Event SelectedItemChanged As EventHandler
        Public Event NavigationStateChanged As EventHandler
        Friend Event ViewModeRequested As EventHandler(Of DRAVOLIOFileExplorerViewModeRequestedEventArgs)
        Friend Event ItemContextMenuRequested As EventHandler(Of DRAVOLIOFileExplorerItemContextMenuRequestedEventArgs)
        Friend Event EmptySpaceContextMenuRequested As EventHandler(Of DRAVOLIOFileExplorerEmptySpaceContextMenuRequestedEventArgs)
        Friend Event InlineRenameFailed As EventHandler(Of DRAVOLIOFileExplorerInlineRenameFailedEventArgs)
        Public Event CloseRequested As EventHandler


        Private ReadOnly Property LastPanelShellResult As DRAVOLIOPanelShellResult Implements IMASPanelShellHostedContent.LastPanelShellResult
            Get
                Return _lastShellResult
            End Get
        End Property

        ''' <summary>
        ''' The shell is always reported as draggable.
        ''' </summary>
        Private ReadOnly Property PanelShellDragEnabled As Boolean Implements IMASPanelShellHostedContent.PanelShellDragEnabled
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Close is enabled exactly when the close button is shown.
        ''' </summary>
        Private ReadOnly Property PanelShellCloseEnabled As Boolean Implements IMASPanelShellHostedContent.PanelShellCloseEnabled
            Get
                Return _showPanelShellCloseButton
            End Get
        End Property

        ''' <summary>
        ''' The host reports pointer state over the close button; a hidden button or a disabled view
        ''' forces both flags off, and the view repaints only when a flag changes.
        ''' </summary>
        Private Sub SetPanelShellCloseButtonInteraction(isHover As Boolean, isPressed As Boolean) Implements IMASPanelShellHostedContent.SetPanelShellCloseButtonInteraction
            If Not _showPanelShellCloseButton OrElse Not Enabled Then
                isHover = False
                isPressed = False
            End If
            If _panelShellCloseHover <> isHover OrElse _panelShellClosePressed <> isPressed Then
                _panelShellCloseHover = isHover
                _panelShellClosePressed = isPressed
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Clears the close button state and raises CloseRequested; the view does not remove
        ''' itself, and True is always returned to the host.
        ''' </summary>
        Private Function RequestPanelShellClose() As Boolean Implements IMASPanelShellHostedContent.RequestPanelShellClose
            _panelShellCloseHover = False
            _panelShellClosePressed = False
            RaiseEvent CloseRequested(Me, EventArgs.Empty)
            Return True
        End Function

        ''' <summary>
        ''' Raises CurrentFolderChanged only when asked, then NavigationStateChanged, then repaints.
        ''' </summary>
        Private Sub RaiseNavigationChanged(Optional folderChanged As Boolean = False)
            If folderChanged Then RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

    End Class
End Namespace

' ============================================================
'  File Explorer View
' ------------------------------------------------------------
'  Architecture
'  - The view owns one DRAVOLIOTreeView for directories.
'  - The view owns one DRAVOLIOListView for current-directory items.
'  - The view owns the explorer toolbar/path controls.
'
'  Final role
'  - DRAVOLIO explorer panel shell with close button.
'  - Main folder tree area for drives and child folders.
'  - Main file list area for files and folders in the current folder.
' ============================================================
