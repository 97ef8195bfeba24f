' Implements a tree control that keeps its root nodes in a list, flattens the expanded hierarchy
' into a row projection, and paints and hit-tests only the rows that a virtualization plan
' realizes. Any structural or expansion change bumps _treeProjectionRevision, which invalidates
' the cached flattened list; EnsureFlattenedProjection rebuilds it on demand, and the
' virtualization coordinator receives that revision together with a layout key. Render runs a
' fixed sequence: runtime objects, layout plan, scroll rail, flattening, virtualization plan,
' scroll update, hit rows and then visual rows. Mouse and keyboard handlers work against
' _lastRows, the hit geometry captured by the latest Render, so pointer hits only find rows after
' a paint. Layout measurement reuses the same flattening to report sizes in DIPs.
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Components.ListRendering
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.Scroll
Imports ZenleNor.SkiaScroll
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Virtualization

Namespace ZenleNor.Components
    ''' <summary>
    ''' Hierarchical list control with unbounded node depth by DRAVOLIO-owned list rendering.
    ''' The component owns model, Skia overlay rendering, hit testing, selection, hover, pressed state, and scroll.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOTreeView
        Inherits DRAVOLIOControlBase
        Implements IMASIntrinsicSizeContract
        Implements IMASScrollContentSizeContract
        Implements IMASLayoutParticipant
        Implements IMASControlRuntimeServicesConsumer

        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTreeView))
        ''' <summary>
        ''' Contract for individual rows. It is passed to row metric building, to the surface radius
        ''' resolver and to every renderer instance that EnsureRuntime creates.
        ''' </summary>
        Private ReadOnly _rowContract As DRAVOLIOResolvedComponentContract

        ''' <summary>
        ''' VB runs field initializers before the constructor body, so _nodes already exists when
        ''' the collection wrapper is built over it.
        ''' </summary>
        Public Sub New()
            _nodeCollection = New DRAVOLIOTreeNodeCollection(Me, _nodes)
            _rowContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTreeRowContract))
        End Sub

        Private ReadOnly _nodes As List(Of DRAVOLIOTreeNode) = New List(Of DRAVOLIOTreeNode)()
        Private ReadOnly _nodeCollection As DRAVOLIOTreeNodeCollection
        Private ReadOnly _layout As DRAVOLIOTreeLayoutEngine = New DRAVOLIOTreeLayoutEngine()
        Private ReadOnly _selection As DRAVOLIOTreeSelectionState = New DRAVOLIOTreeSelectionState()
        Private ReadOnly _interaction As DRAVOLIOTreeInteractionController = New DRAVOLIOTreeInteractionController()
        Private ReadOnly _scrollInteraction As DRAVOLIOScrollInteractionController = New DRAVOLIOScrollInteractionController()
        Private ReadOnly _treeVirtualization As DRAVOLIOTreeViewVirtualizationCoordinator = New DRAVOLIOTreeViewVirtualizationCoordinator()
        Private ReadOnly _doubleClick As New Input.DRAVOLIODoubleClickTracker(Of DRAVOLIOTreeNode)()
        Private _renderer As DRAVOLIOTreeRenderer = Nothing
        Private _scroll As SkiaScrollAdapter = Nothing
        ''' <summary>
        ''' Rows of the flattened projection as returned by the layout engine. Indices into this
        ''' list are the row indices used by virtualization requests, hit info and keyboard
        ''' navigation.
        ''' </summary>
        Private _flattened As List(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry) = New List(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry)()
        ''' <summary>
        ''' Starts at -1 while _treeProjectionRevision starts at 0, so the first
        ''' EnsureFlattenedProjection call always flattens.
        ''' </summary>
        Private _flattenedProjectionRevision As Integer = -1
        ''' <summary>
        ''' Hit geometry of the rows realized by the latest Render. Any change to the projection or
        ''' to node visuals clears it, so input never hits stale rows; it is refilled on the next
        ''' paint.
        ''' </summary>
        Private _lastRows As List(Of DRAVOLIOTreeHitTestService.TreeRowHitInfo) = New List(Of DRAVOLIOTreeHitTestService.TreeRowHitInfo)()
        Private _treeProjectionRevision As Integer = 0
        ''' <summary>
        ''' These pixel rectangles and the layout plan are captured in Render and read between
        ''' paints by hit testing, scrolling and padding resolution.
        ''' </summary>
        Private _lastHostRectPx As SKRect = SKRect.Empty
        Private _lastContentRectPx As SKRect = SKRect.Empty
        Private _lastRailRectPx As SKRect = SKRect.Empty
        Private _lastLayoutPlan As DRAVOLIOTreeViewLayoutPlan = Nothing
        Private _iconResolver As Icons.IMASIconResolver = Nothing
        Private _iconInvalidationSource As Icons.IMASIconInvalidationSource = Nothing
        Private _runtimeServices As Controls.DRAVOLIOControlRuntimeServices = Nothing
        ''' <summary>
        ''' When True, the view disposes the resolver when it is replaced or when the view is
        ''' disposed. Otherwise the resolver is only forgotten.
        ''' </summary>
        Private _ownsIconResolver As Boolean = False
        Private _showNodeIcons As Boolean = False
        ''' <summary>
        ''' Compared by reference in EnsureRuntime to detect a typography change that requires a new
        ''' renderer.
        ''' </summary>
        Private _lastTypography As Values.DRAVOLIOTypography = Nothing
        Private _iconSizeMode As Values.DRAVOLIOListTreeIconSizeMode = Values.DRAVOLIOListTreeIconSizeMode.Medium
        ''' <summary>
        ''' Initial sizes come from the Medium tokens so that they match the initial _iconSizeMode.
        ''' </summary>
        Private _rowHeightDip As Single = Values.CollectionTokens.RowHeightDip(Values.DRAVOLIOListTreeIconSizeMode.Medium)
        Private _nodeIconSizeDip As Single = Values.CollectionTokens.IconSizeDip(Values.DRAVOLIOListTreeIconSizeMode.Medium)

        Public ReadOnly Property Nodes As DRAVOLIOTreeNodeCollection
            Get
                Return _nodeCollection
            End Get
        End Property

        ''' <summary>
        ''' Nodes that are not reachable from the current roots are turned into Nothing. Assigning a
        ''' detached node therefore clears the selection instead of storing it.
        ''' </summary>
        Public Property SelectedNode As DRAVOLIOTreeNode
            Get
                Return _selection.SelectedNode
            End Get
            Set(value As DRAVOLIOTreeNode)
                Dim normalized As DRAVOLIOTreeNode = value
                If normalized IsNot Nothing AndAlso Not ContainsNodeInTree(normalized) Then
                    normalized = Nothing
                End If

                ' Runs only when the selection state reports a change. The view scrolls the node
                ' into view before raising the event, so handlers already see the scrolled state.
                If _selection.SetSingle(normalized) Then
                    EnsureSelectedVisible()
                    RaiseEvent SelectedNodeChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property IconSizeMode As Values.DRAVOLIOListTreeIconSizeMode
            Get
                Return _iconSizeMode
            End Get
            Set(value As Values.DRAVOLIOListTreeIconSizeMode)
                ' Changing the mode resets both the row height and the icon size to that mode's
                ' tokens, which discards values set earlier through RowHeightDip or
                ' NodeIconSizeDip. Set those two properties after the mode.
                Dim normalized = Values.CollectionTokens.NormalizeMode(value)
                If _iconSizeMode = normalized Then Return
                _iconSizeMode = normalized
                _rowHeightDip = Values.CollectionTokens.RowHeightDip(normalized)
                _nodeIconSizeDip = Values.CollectionTokens.IconSizeDip(normalized)
                InvalidateVisual()
            End Set
        End Property

        Public Property RowHeightDip As Single
            Get
                Return _rowHeightDip
            End Get
            Set(value As Single)
                ' The value is clamped against the current mode and the tree's minimum row height.
                ' The 0.0001 tolerance skips repaints for changes that are only float noise.
                Dim normalized As Single = Values.CollectionTokens.ClampRowHeightDip(value, _iconSizeMode, Values.CollectionTokens.TreeRowMinHeightDip)
                If Math.Abs(_rowHeightDip - normalized) < 0.0001F Then Return
                _rowHeightDip = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property NodeIconSizeDip As Single
            Get
                ' The getter clamps again against the current mode, so callers always read a value
                ' that is valid for that mode.
                Return Values.CollectionTokens.ClampIconSizeDip(_nodeIconSizeDip, _iconSizeMode)
            End Get
            Set(value As Single)
                Dim normalized As Single = Values.CollectionTokens.ClampIconSizeDip(value, _iconSizeMode)
                If Math.Abs(_nodeIconSizeDip - normalized) < 0.0001F Then Return
                _nodeIconSizeDip = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowNodeIcons As Boolean
            Get
                Return _showNodeIcons
            End Get
            Set(value As Boolean)
                If _showNodeIcons = value Then Return
                _showNodeIcons = value
                InvalidateVisual()
            End Set
        End Property

        Public Property IconResolver As Icons.IMASIconResolver
            Get
                Return _iconResolver
            End Get
            Set(value As Icons.IMASIconResolver)
                ' Setting the property never transfers ownership. Use SetIconResolver or
                ' WithIconResolver with ownsResolver True when the view should dispose the
                ' resolver.
                SetIconResolver(value, ownsResolver:=False)
            End Set
        End Property

        Public Sub SetIconResolver(resolver As Icons.IMASIconResolver, ownsResolver As Boolean)
            ' Any owned resolver is disposed before the new one is stored; passing the resolver
            ' already held keeps it and only updates ownership. Events are detached from the old
            ' source before they are attached to the new one.
            If ReferenceEquals(resolver, _iconResolver) Then
                DetachIconResolverEvents()
            Else
                DisposeOwnedIconResolver()
            End If
            _iconResolver = resolver
            _ownsIconResolver = ownsResolver
            AttachIconResolverEvents()
            InvalidateVisual()
        End Sub

        Public Sub ClearNodes()
            ClearNodesInternal()
        End Sub

        Public Function AddRoot(text As String) As DRAVOLIOTreeNode
            Return _nodeCollection.Add(text)
        End Function

        Public Sub AddRoot(node As DRAVOLIOTreeNode)
            _nodeCollection.Add(node)
        End Sub

        Public Function RemoveRoot(node As DRAVOLIOTreeNode) As Boolean
            Return _nodeCollection.Remove(node)
        End Function

        Public Shared Function Create() As DRAVOLIOTreeView
            Return New DRAVOLIOTreeView()
        End Function

        ''' <summary>
        ''' Sets the same Medium mode and hidden icons that the field initializers already use, so
        ''' this yields a view in its initial configuration.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOTreeView
            Return Create() _
                .WithIconSizeMode(Values.DRAVOLIOListTreeIconSizeMode.Medium) _
                .WithNodeIcons(False)
        End Function

        Friend Function SetBounds(boundsRect As SKRect) As DRAVOLIOTreeView
            SetLocalLayoutBoundsInternal(boundsRect)
            Return Me
        End Function

        Friend Function WithBounds(boundsRect As SKRect) As DRAVOLIOTreeView
            Return SetBounds(boundsRect)
        End Function

        ''' <summary>
        ''' Negative sizes are floored at zero so the rectangle is never inverted. For example, x=10
        ''' with width=-5 gives a zero-width rectangle whose left and right are both 10.
        ''' </summary>
        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTreeView
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
            Return Me
        End Function

        Public Function WithIconSizeMode(mode As Values.DRAVOLIOListTreeIconSizeMode) As DRAVOLIOTreeView
            IconSizeMode = mode
            Return Me
        End Function

        Public Function WithRowHeight(valueDip As Single) As DRAVOLIOTreeView
            RowHeightDip = valueDip
            Return Me
        End Function

        Public Function WithNodeIconSize(valueDip As Single) As DRAVOLIOTreeView
            NodeIconSizeDip = valueDip
            Return Me
        End Function

        Public Function WithNodeIcons(Optional visible As Boolean = True) As DRAVOLIOTreeView
            ShowNodeIcons = visible
            Return Me
        End Function

        Public Function WithoutNodeIcons() As DRAVOLIOTreeView
            ShowNodeIcons = False
            Return Me
        End Function

        Public Function WithIconResolver(resolver As Icons.IMASIconResolver, Optional ownsResolver As Boolean = False) As DRAVOLIOTreeView
            SetIconResolver(resolver, ownsResolver)
            Return Me
        End Function

        Public Function WithRoots(nodes As IEnumerable(Of DRAVOLIOTreeNode)) As DRAVOLIOTreeView
            ' Existing roots are cleared even when nodes is Nothing. The nodes are copied first, so
            ' this view's Nodes or another node's Children can be passed.
            Dim incoming As List(Of DRAVOLIOTreeNode) = If(nodes Is Nothing, Nothing, New List(Of DRAVOLIOTreeNode)(nodes))
            ClearNodes()
            If incoming IsNot Nothing Then
                For Each node As DRAVOLIOTreeNode In incoming
                    AddRoot(node)
                Next
            End If

            Return Me
        End Function

        Public Function AddRootFluent(text As String) As DRAVOLIOTreeView
            AddRoot(text)
            Return Me
        End Function

        Public Function AddRootFluent(node As DRAVOLIOTreeNode) As DRAVOLIOTreeView
            AddRoot(node)
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOTreeView
            ClearNodes()
            Return Me
        End Function

        Public Function SelectNode(node As DRAVOLIOTreeNode) As DRAVOLIOTreeView
            SelectedNode = node
            Return Me
        End Function

        Public Function ClearSelection() As DRAVOLIOTreeView
            SelectedNode = Nothing
            Return Me
        End Function

        ''' <summary>
        ''' Nothing handlers are ignored. These chainable helpers only subscribe to the public
        ''' events.
        ''' </summary>
        Friend Function OnSelectedNodeChanged(handler As EventHandler) As DRAVOLIOTreeView
            If handler IsNot Nothing Then AddHandler SelectedNodeChanged, handler
            Return Me
        End Function

        Friend Function OnSelectedNodeChanged(action As Action(Of DRAVOLIOTreeView, DRAVOLIOTreeNode)) As DRAVOLIOTreeView
            ' The action receives SelectedNode as it is when the event fires, because the event
            ' arguments carry no node.
            If action IsNot Nothing Then AddHandler SelectedNodeChanged, Sub(sender As Object, e As EventArgs) action(Me, SelectedNode)
            Return Me
        End Function

        Friend Function OnNodeExpandedChanged(handler As EventHandler) As DRAVOLIOTreeView
            If handler IsNot Nothing Then AddHandler NodeExpandedChanged, handler
            Return Me
        End Function

        Friend Function OnNodeActivated(handler As EventHandler) As DRAVOLIOTreeView
            If handler IsNot Nothing Then AddHandler NodeActivated, handler
            Return Me
        End Function

        Friend Function OnNodeActivated(action As Action(Of DRAVOLIOTreeView, DRAVOLIOTreeNode)) As DRAVOLIOTreeView
            ' Activation is raised either after a double click, where the clicked node was just
            ' selected, or from the keyboard on the current selection. Reading SelectedNode
            ' therefore gives the activated node.
            If action IsNot Nothing Then AddHandler NodeActivated, Sub(sender As Object, e As EventArgs) action(Me, SelectedNode)
            Return Me
        End Function

        ''' <summary>
        ''' Shadows the base version so that chained calls keep the DRAVOLIOTreeView type.
        ''' </summary>
        Public Shadows Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTreeView
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Re-parents the node. It is first detached from its parent node, or from the root list of
        ''' another tree, and only then appended here.
        ''' </summary>
        Friend Sub AddRootInternal(node As DRAVOLIOTreeNode)
            If node Is Nothing Then Return
            If node.Parent IsNot Nothing Then
                node.Parent.RemoveChild(node)
            ElseIf node.OwnerTree IsNot Nothing AndAlso Not ReferenceEquals(node.OwnerTree, Me) Then
                node.OwnerTree.RemoveRootInternal(node)
            End If

            ' The duplicate check runs after detaching. A node that is already a root of this view
            ' returns early, with no revision bump and no repaint.
            If _nodes.Contains(node) Then Return
            _nodes.Add(node)
            node.AttachTreeOwner(Me)
            IncrementTreeProjectionRevision()
            ' Normalization runs without the raise flag, so adding a root never raises
            ' SelectedNodeChanged.
            NormalizeTreeStateAfterNodesChanged()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Returns False when the node is Nothing or is not a root here. Nested nodes are removed
        ''' through their parent instead.
        ''' </summary>
        Friend Function RemoveRootInternal(node As DRAVOLIOTreeNode) As Boolean
            If node Is Nothing Then Return False
            Dim removed As Boolean = _nodes.Remove(node)
            If removed Then
                node.AttachTreeOwner(Nothing)
                IncrementTreeProjectionRevision()
                ' Normalization runs with the raise flag, so SelectedNodeChanged fires whenever
                ' the removal leaves a different selected node than before.
                NormalizeTreeStateAfterNodesChanged(True)
                ResetClickMemory()
                InvalidateVisual()
            End If
            Return removed
        End Function

        Friend Sub ClearNodesInternal()
            ' Captured before any state is reset, because _selection.Clear below erases the
            ' evidence that something was selected.
            Dim raiseSelectionChanged As Boolean = _selection.SelectedNode IsNot Nothing
            ' Each root's owner link is cleared before the list is emptied. Nothing entries are
            ' tolerated.
            For Each node As DRAVOLIOTreeNode In _nodes
                If node IsNot Nothing Then node.AttachTreeOwner(Nothing)
            Next

            _nodes.Clear()
            IncrementTreeProjectionRevision()
            _flattened.Clear()
            _lastRows.Clear()
            _selection.Clear()
            _interaction.ClearAll()
            ResetClickMemory()
            CancelScrollInteraction()
            InvalidateVisual()
            ' Raised last, after all state is reset, so handlers observe an empty tree with no
            ' selection.
            If raiseSelectionChanged Then RaiseEvent SelectedNodeChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Text or icon changes affect only row drawing. Only the row cache is dropped and the
        ''' flattened projection is kept, because the row order is unchanged. Nodes outside this
        ''' tree are ignored.
        ''' </summary>
        Friend Sub NotifyNodeVisualChanged(node As DRAVOLIOTreeNode)
            If node Is Nothing OrElse Not ContainsNodeInTree(node) Then Return
            _lastRows.Clear()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Children were added or removed under a node, so the projection must be rebuilt. The
        ''' raise flag reports a selection that is lost in the process.
        ''' </summary>
        Friend Sub NotifyNodeStructureChanged(node As DRAVOLIOTreeNode)
            If node Is Nothing OrElse Not ContainsNodeInTree(node) Then Return
            IncrementTreeProjectionRevision()
            NormalizeTreeStateAfterNodesChanged(True)
            ResetClickMemory()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Expansion changes which rows are visible. The view rebuilds and raises
        ''' NodeExpandedChanged, but does not request a SelectedNodeChanged event from
        ''' normalization.
        ''' </summary>
        Friend Sub NotifyNodeExpansionChanged(node As DRAVOLIOTreeNode)
            If node Is Nothing OrElse Not ContainsNodeInTree(node) Then Return
            IncrementTreeProjectionRevision()
            NormalizeTreeStateAfterNodesChanged()
            ResetClickMemory()
            RaiseEvent NodeExpandedChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Both the selection state and the interaction state are reconciled against the current
        ''' roots, and both caches are cleared. The selection event compares references from before
        ''' and after normalization.
        ''' </summary>
        Private Sub NormalizeTreeStateAfterNodesChanged(Optional raiseSelectionChanged As Boolean = False)
            Dim previousSelection As DRAVOLIOTreeNode = _selection.SelectedNode
            _selection.NormalizeAfterNodesChanged(_nodes)
            _interaction.NormalizeAfterNodesChanged(_nodes)
            _flattened.Clear()
            _lastRows.Clear()
            If raiseSelectionChanged AndAlso Not ReferenceEquals(previousSelection, _selection.SelectedNode) Then RaiseEvent SelectedNodeChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Walks every root subtree, so the cost grows with the size of the whole tree. Node
        ''' notifications use it to ignore nodes that belong elsewhere.
        ''' </summary>
        Private Function ContainsNodeInTree(node As DRAVOLIOTreeNode) As Boolean
            If node Is Nothing Then Return False
            For Each root As DRAVOLIOTreeNode In _nodes
                If ContainsNodeRecursive(root, node) Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Depth-first reference search. The recursion depth equals the depth of the deepest branch
        ''' that is visited.
        ''' </summary>
        Private Shared Function ContainsNodeRecursive(current As DRAVOLIOTreeNode, target As DRAVOLIOTreeNode) As Boolean
            If current Is Nothing OrElse target Is Nothing Then Return False
            If ReferenceEquals(current, target) Then Return True
            For Each child As DRAVOLIOTreeNode In current.Children
                If ContainsNodeRecursive(child, target) Then Return True
            Next

            Return False
        End Function

        ''' <summary>
        ''' Detaching first makes repeated calls safe against double subscription. Only resolvers
        ''' that also implement IMASIconInvalidationSource deliver change events.
        ''' </summary>
        Private Sub AttachIconResolverEvents()
            DetachIconResolverEvents()
            _iconInvalidationSource = TryCast(_iconResolver, Icons.IMASIconInvalidationSource)
            If _iconInvalidationSource IsNot Nothing Then AddHandler _iconInvalidationSource.IconChanged, AddressOf OnTreeIconChanged
        End Sub

        ''' <summary>
        ''' Exceptions from unsubscribing are swallowed, and the source field is cleared regardless,
        ''' so later detaches become no-ops.
        ''' </summary>
        Private Sub DetachIconResolverEvents()
            If _iconInvalidationSource Is Nothing Then Return

            Try
                RemoveHandler _iconInvalidationSource.IconChanged, AddressOf OnTreeIconChanged
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try

            _iconInvalidationSource = Nothing
        End Sub

        Friend Sub BindControlRuntimeServices(services As Controls.DRAVOLIOControlRuntimeServices) _
            Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices

            _runtimeServices = services
        End Sub

        ''' <summary>
        ''' Icon changes may arrive from any thread. When runtime services accept the post, the
        ''' repaint runs later on the UI thread. Otherwise the view invalidates directly, and only
        ''' while it is attached.
        ''' </summary>
        Private Sub OnTreeIconChanged(sender As Object, e As EventArgs)
            If _runtimeServices IsNot Nothing AndAlso _runtimeServices.PostToUiThread(Sub()
                                                                                         InvalidateVisual()
                                                                                     End Sub, "DRAVOLIOTreeView.IconChanged") Then
                Return
            End If

            If Not IsAttached Then Return
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' A resolver the view does not own is only dropped. An owned resolver is disposed if it
        ''' implements IDisposable, and exceptions during disposal are swallowed. The field ends up
        ''' Nothing in both paths.
        ''' </summary>
        Private Sub DisposeOwnedIconResolver()
            DetachIconResolverEvents()
            If Not _ownsIconResolver Then
                _iconResolver = Nothing
                Return
            End If

            Dim disposable As IDisposable = TryCast(_iconResolver, IDisposable)
            If disposable IsNot Nothing Then
                Try
                    disposable.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If

            _iconResolver = Nothing
        End Sub

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Hosts narrower or shorter than about one pixel draw nothing and leave the previous
            ' row cache and rectangles in place.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' The renderer and scroll adapter are created lazily here, so input handlers also call
            ' this before they use _scroll.
            EnsureRuntime(ctx)
            Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
            _lastHostRectPx = pixelBounds
            _lastLayoutPlan = DRAVOLIOTreeViewLayoutPlan.Create(ctx, pixelBounds, SizeIntent, _rowHeightDip, _nodeIconSizeDip, _iconSizeMode)
            ' A collapsed layout blanks the content and rail rectangles and the row cache. Hit
            ' tests then find nothing until a non-collapsed render.
            If _lastLayoutPlan IsNot Nothing AndAlso _lastLayoutPlan.IsCollapsed Then
                _lastRows.Clear()
                _lastContentRectPx = SKRect.Empty
                _lastRailRectPx = SKRect.Empty
                Return
            End If

            Dim rail As ScrollRailPolicy.Metrics = ScrollRailPolicy.Build(pixelBounds, dpi)
            _lastContentRectPx = rail.ContentRect
            _lastRailRectPx = rail.RailRect

            EnsureFlattenedProjection()

            Dim rowH As Single = ResolveRowHeightPx(dpi)
            Dim treePlan As Virtualization.DRAVOLIOVirtualizationRealizationPlan = EnsureTreeVirtualizationPlan(ctx, rowH)
            ' The scroll range is the top padding, plus the virtualized row extent, plus the
            ' bottom padding. For example, 4 px paddings around a 280 px extent give 288 px. A
            ' missing plan contributes no rows.
            Dim totalContentH As Single = ResolveContentTopPaddingPx(dpi) + If(treePlan Is Nothing, 0.0F, treePlan.TotalExtentPx) + ResolveContentBottomPaddingPx(dpi)
            ' The adapter is updated before BuildVisibleRows reads its offset, so the realized
            ' rows match the current rail and extent.
            If _scroll IsNot Nothing Then _scroll.Update(_lastRailRectPx, dpi, totalContentH)

            BuildVisibleRows(ctx, rowH)
            Dim rows As List(Of DRAVOLIOTreeRenderer.TreeRowVisual) = BuildVisualRows(dpi)
            _renderer.Render(canvas, ctx, _lastHostRectPx, _lastContentRectPx, _lastRailRectPx, rows, _scroll, _scrollInteraction.IsHover)
        End Sub

        ''' <summary>
        ''' Converts virtualization requests into hit geometry. Each row's top is the content top,
        ''' plus the top padding, minus the scroll offset, plus the request offset. For example, 0 +
        ''' 4 - 60 + 56 = 0 puts that row at the top edge.
        ''' </summary>
        Private Sub BuildVisibleRows(ctx As JalriRexContext, rowH As Single)
            _lastRows.Clear()
            If _scroll Is Nothing OrElse _flattened Is Nothing OrElse _flattened.Count = 0 OrElse _lastContentRectPx.Width <= 1.0F OrElse _lastContentRectPx.Height <= 1.0F Then Return

            Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim contentTopPaddingPx As Single = ResolveContentTopPaddingPx(dpi)
            Dim scrollOffsetPx As Single = ResolveScrollOffsetPx()
            Dim plan As Virtualization.DRAVOLIOVirtualizationRealizationPlan = EnsureTreeVirtualizationPlan(ctx, rowH)
            If plan Is Nothing OrElse plan.IsEmpty Then Return

            For Each request As Virtualization.DRAVOLIOVirtualizationItemRequest In plan.Requests
                Dim i As Integer = request.Index
                ' Guards against a plan that still refers to more rows than the current flattened
                ' list holds.
                If i < 0 OrElse i >= _flattened.Count Then Continue For

                Dim y As Single = _lastContentRectPx.Top + contentTopPaddingPx - scrollOffsetPx + request.OffsetPx
                ' Each row is at least one pixel tall, so zero or negative extents still produce
                ' hittable geometry.
                Dim itemH As Single = Math.Max(1.0F, request.ExtentPx)
                If y + itemH < _lastContentRectPx.Top Then Continue For
                ' The early Return relies on requests arriving in increasing offset order. Once
                ' one row starts below the content area, so do all later ones.
                If y > _lastContentRectPx.Bottom Then Return

                Dim entry As DRAVOLIOTreeLayoutEngine.VisibleNodeEntry = _flattened(i)
                Dim metrics As ListRowLayout.RowMetrics = ListRowLayout.BuildRowMetrics(_rowContract, _lastContentRectPx, y, itemH, dpi, i, _flattened.Count)
                Dim hit As DRAVOLIOTreeHitTestService.TreeRowHitInfo = DRAVOLIOTreeHitTestService.BuildRowHitInfo(entry, i, metrics, dpi, _showNodeIcons, ResolveNodeIconSizeDip(), _iconSizeMode)
                _lastRows.Add(hit)
            Next
        End Sub

        ''' <summary>
        ''' Combines cached hit geometry with the current interaction state. This lets hover and
        ''' press changes repaint without rebuilding the row layout. Both SlotRect and BodyRect take
        ''' the hit body rectangle.
        ''' </summary>
        Private Function BuildVisualRows(dpi As Single) As List(Of DRAVOLIOTreeRenderer.TreeRowVisual)
            Dim result As New List(Of DRAVOLIOTreeRenderer.TreeRowVisual)(_lastRows.Count)
            For Each hit As DRAVOLIOTreeHitTestService.TreeRowHitInfo In _lastRows
                Dim state As DRAVOLIOTreeRenderer.TreeRowState = ResolveRowState(hit.Node)
                Dim metrics As New ListRowLayout.RowMetrics() With {
                    .SlotRect = hit.BodyRect,
                    .BodyRect = hit.BodyRect,
                    .TextRect = hit.TextRect,
                    .RadiusPx = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(_rowContract, hit.BodyRect, dpi)
                }

                Dim icon As Icons.DRAVOLIOIconResult = Nothing
                ' Icons are resolved only while icons are shown. Otherwise the visual carries
                ' Nothing and no resolver call is made.
                If _showNodeIcons Then icon = DRAVOLIOTreeIconService.ResolveNodeIcon(hit.Node, _iconResolver, ResolveNodeIconSizeDip(), dpi)

                result.Add(New DRAVOLIOTreeRenderer.TreeRowVisual() With {
                    .Index = hit.Index,
                    .Node = hit.Node,
                    .Depth = hit.Depth,
                    .Metrics = metrics,
                    .ExpanderRect = hit.ExpanderRect,
                    .TextRect = hit.TextRect,
                    .HasExpander = hit.HasExpander,
                    .IconRect = hit.IconRect,
                    .Icon = icon,
                    .State = state
                })
            Next

            Return result
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            ' The scrollbar gets first claim on the pointer. Row hover is updated only when the
            ' pointer is not over or dragging the rail.
            Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(Performance.DRAVOLIOPerformanceConsumerKind.TreeView, "DRAVOLIOTreeView.OnMouseMove")
            EnsureRuntime(ctx)
            If HandleScrollbarMove(ptPx) Then Return

            Dim hit As DRAVOLIOTreeHitTestService.TreeRowHitInfo? = HitTestRow(ptPx)
            Dim hover As DRAVOLIOTreeNode = Nothing
            If hit.HasValue Then hover = hit.Value.Node
            If _interaction.SetHover(hover) Then InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(Performance.DRAVOLIOPerformanceConsumerKind.TreeView, "DRAVOLIOTreeView.OnMouseDown")
            EnsureRuntime(ctx)
            ' The button is compared with WinForms MouseButtons flag values, so the caller must
            ' pass those values. Only the left button can start a scrollbar action.
            If button = MouseButtons.Left AndAlso HandleScrollbarMouseDown(ptPx, ctx.Dpi) Then Return True

            Dim hit As DRAVOLIOTreeHitTestService.TreeRowHitInfo? = HitTestRow(ptPx)
            ' A press on empty space or on a row without a node clears the pressed row and returns
            ' False, leaving the event unhandled.
            If Not hit.HasValue Then
                If _interaction.ClearPressed() Then InvalidateVisual()
                Return False
            End If

            Dim node As DRAVOLIOTreeNode = hit.Value.Node
            If node Is Nothing Then
                If _interaction.ClearPressed() Then InvalidateVisual()
                Return False
            End If

            If button = MouseButtons.Right Then
                ' A right click selects the row unless it is already selected, which keeps the
                ' existing selection. It does not mark the row as pressed.
                If Not _selection.IsSelected(node) Then SelectedNode = node
                Return True
            End If

            If button <> MouseButtons.Left Then Return False

            _interaction.SetPressed(node)
            ' The node is selected before the expander test, so a click on the expander also
            ' selects its row.
            SelectedNode = node

            If hit.Value.HasExpander AndAlso hit.Value.ExpanderRect.Contains(ptPx.X, ptPx.Y) Then
                ' Here the view performs the revision bump, normalization and NodeExpandedChanged
                ' itself when the node reports that its expansion changed. Click memory is reset
                ' so the toggle cannot pair with a later click as a double click.
                If node.SetExpandedFromOwner(Not node.IsExpanded) Then
                    IncrementTreeProjectionRevision()
                    NormalizeTreeStateAfterNodesChanged()
                    ResetClickMemory()
                    RaiseEvent NodeExpandedChanged(Me, EventArgs.Empty)
                End If

                ' Clearing the pressed node means the following mouse up is not treated as a row
                ' click. The selection is assigned again because the normalization above runs
                ' without raising. If normalization changed the selection, this restores it and
                ' raises the event.
                _interaction.ClearPressed()
                SelectedNode = node
                InvalidateVisual()
                Return True
            End If

            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            EnsureRuntime(ctx)
            Dim changed As Boolean = False
            If button = MouseButtons.Left Then
                ' Releasing the left button ends any scrollbar drag. Other buttons only report
                ' whether that produced a change.
                If _scrollInteraction.HandleMouseUp(_scroll) Then changed = True
            End If

            If button <> MouseButtons.Left Then
                If changed Then InvalidateVisual()
                Return changed
            End If

            Dim pressedNode As DRAVOLIOTreeNode = _interaction.PressedNode
            If pressedNode IsNot Nothing Then
                Dim releaseHit As DRAVOLIOTreeHitTestService.TreeRowHitInfo? = HitTestRow(ptPx)
                _interaction.ClearPressed()
                ' A click completes only when the button is released over the same node that was
                ' pressed. The tracker then decides whether it pairs with the previous click on
                ' that node to form an activation.
                If releaseHit.HasValue AndAlso ReferenceEquals(releaseHit.Value.Node, pressedNode) Then
                    If _doubleClick.IsDoubleClick(pressedNode, ptPx) Then RaiseEvent NodeActivated(Me, EventArgs.Empty)
                Else
                    ' A press that is released elsewhere forgets earlier click history, so the
                    ' next click cannot pair with an older one.
                    ResetClickMemory()
                End If

                changed = True
            End If

            If changed Then InvalidateVisual()
            Return changed
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            Dim changed As Boolean = False
            If _interaction.ClearHover() Then changed = True
            ' During a scrollbar drag the pressed and rail state are kept, so the drag continues
            ' when the pointer leaves the control. Only the row hover is dropped.
            If Not _scrollInteraction.IsDragging Then
                If _interaction.ClearPressed() Then changed = True
                If _scrollInteraction.HandleMouseLeave(_scroll) Then changed = True
            End If

            If changed Then InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clears hover, pressed and scroll interaction state together. Losing host focus is
        ''' handled the same way.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            Dim changed As Boolean = False
            If _interaction.ClearAll() Then changed = True
            If _scrollInteraction.Cancel(_scroll) Then changed = True
            If changed Then InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            OnMouseCancel(ctx)
        End Sub

        Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            Return ctx IsNot Nothing AndAlso _scroll IsNot Nothing
        End Function

        ''' <summary>
        ''' Scrolls by TreeScrollWheelStepRows rows at the current row height, which is the same
        ''' step OnMouseWheel uses. The adapter gives the answer.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
            If Not WantsPointerWheel(ctx, ptPx) Then Return False
            EnsureRuntime(ctx)
            If _scroll Is Nothing Then Return False
            Dim wheelStep As Single = ResolveRowHeightPx(ctx.Dpi)
            wheelStep *= Values.CollectionTokens.TreeScrollWheelStepRows
            Return _scroll.CanMouseWheel(delta, wheelStep)
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
            ' Focus is requested before scrolling, so the wheel also moves keyboard focus to the
            ' tree.
            RequestFocus()
            EnsureRuntime(ctx)
            If _scroll Is Nothing Then Return
            Dim wheelStep As Single = ResolveRowHeightPx(ctx.Dpi)
            wheelStep *= Values.CollectionTokens.TreeScrollWheelStepRows
            If _scroll.MouseWheel(delta, wheelStep) Then InvalidateVisual()
        End Sub

        Private Function HandleScrollbarMove(ptPx As SKPoint) As Boolean
            Dim wasHover As Boolean = _scrollInteraction.IsHover
            ' When the rail consumes the move, row hover is cleared. A move that is not consumed
            ' still repaints if the rail's hover state toggled.
            If _scrollInteraction.HandleMove(_scroll, _lastRailRectPx, ptPx) Then
                _interaction.ClearHover()
                InvalidateVisual()
                Return True
            End If

            If wasHover <> _scrollInteraction.IsHover Then InvalidateVisual()
            Return False
        End Function

        Private Function HandleScrollbarMouseDown(ptPx As SKPoint, dpi As Single) As Boolean
            Dim rowStep As Single = ResolveRowHeightPx(dpi)
            ' One row height is the step for rail clicks.
            Dim result As Boolean = _scrollInteraction.HandleMouseDown(_scroll, _lastRailRectPx, ptPx, rowStep, 0.9F)
            If result Then
                _interaction.ClearHover()
                InvalidateVisual()
            End If

            Return result
        End Function

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            ' The navigator works on the freshly ensured flattened projection and the current
            ' selection. The view then applies the result that the navigator reports.
            Dim keyResult As DRAVOLIOTreeKeyboardResult = DRAVOLIOTreeKeyboardNavigator.HandleKeyFromFlattened(EnsureFlattenedProjection(), _selection.SelectedNode, keyCode)

            Select Case keyResult.Action
                Case DRAVOLIOTreeKeyboardAction.SelectionChanged
                    ' Goes through the SelectedNode setter, so the new node is scrolled into view
                    ' and the change event fires.
                    SelectedNode = keyResult.SelectedNode
                    Return True

                Case DRAVOLIOTreeKeyboardAction.ExpansionChanged
                    ' The view bumps the revision and flattens immediately, so the next key press
                    ' navigates over the new visible rows.
                    IncrementTreeProjectionRevision()
                    EnsureFlattenedProjection()
                    ResetClickMemory()
                    RaiseEvent NodeExpandedChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                    Return True

                Case DRAVOLIOTreeKeyboardAction.Activated
                    ' Activation keeps the current selection. Handlers read SelectedNode to find
                    ' the node.
                    RaiseEvent NodeActivated(Me, EventArgs.Empty)
                    Return True

                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' The plan from the latest Render takes precedence. Before any render, the DIP token is
        ''' scaled by the DPI and floored at zero.
        ''' </summary>
        Private Function ResolveContentTopPaddingPx(dpi As Single) As Single
            If _lastLayoutPlan IsNot Nothing Then Return _lastLayoutPlan.TopPaddingPx
            Return Math.Max(0.0F, Values.CollectionTokens.TreeContentTopPaddingDip * General.PixelSnap.SafeDpi(dpi))
        End Function

        Private Function ResolveContentBottomPaddingPx(dpi As Single) As Single
            If _lastLayoutPlan IsNot Nothing Then Return _lastLayoutPlan.BottomPaddingPx
            Return Math.Max(0.0F, Values.CollectionTokens.TreeContentBottomPaddingDip * General.PixelSnap.SafeDpi(dpi))
        End Function

        Private Function ResolveScrollOffsetPx() As Single
            If _scroll Is Nothing Then Return 0.0F
            Try
                Dim value As Single = _scroll.Offset
                ' Negative, NaN and infinite offsets are treated as 0, and adapter exceptions are
                ' swallowed, so row placement never receives an invalid offset.
                If value < 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
                Return value
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
                Return 0.0F
            End Try
        End Function

        Private Function ResolveNodeIconSizeDip() As Single
            If _lastLayoutPlan IsNot Nothing Then Return _lastLayoutPlan.NodeIconSizeDip
            Return Values.CollectionTokens.ClampIconSizeDip(_nodeIconSizeDip, _iconSizeMode)
        End Function

        Private Function ResolveRowHeightPx(dpi As Single) As Single
            Dim d As Single = General.PixelSnap.SafeDpi(dpi)
            If _lastLayoutPlan IsNot Nothing Then Return _lastLayoutPlan.RowHeightPx
            ' Before the first render the row height is at least 28 DIP. For example, DPI 1.5 with
            ' a 24 DIP row gives Max(42, 36) = 42 px.
            Return Math.Max(28.0F * d, _rowHeightDip * d)
        End Function

        Private Sub EnsureRuntime(ctx As JalriRexContext)
            If ctx Is Nothing Then Return
            ' A new renderer is built only on first use or when the context carries a different
            ' typography object. The old renderer is disposed first. The scroll adapter is created
            ' once and only re-themed after that.
            If _renderer Is Nothing OrElse Not ReferenceEquals(_lastTypography, ctx.Typography) Then
                Try
                    _renderer?.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowTextShapingFallback(ex)
                End Try
                _renderer = New DRAVOLIOTreeRenderer(ctx.Typography, _rowContract)
                _lastTypography = ctx.Typography
            End If
            If _scroll Is Nothing Then
                _scroll = ZenleNor.Scroll.ScrollFactory.Create(ctx, AddressOf InvalidateVisual, 10.0F, 36.0F)
            Else
                _scroll.UpdateThemeContext(ctx)
            End If
        End Sub

        ''' <summary>
        ''' States are resolved in priority order: disabled, pressed, selected, hover, normal. A
        ''' hovered row that is also selected therefore draws as Selected.
        ''' </summary>
        Private Function ResolveRowState(node As DRAVOLIOTreeNode) As DRAVOLIOTreeRenderer.TreeRowState
            If Not Enabled Then Return DRAVOLIOTreeRenderer.TreeRowState.Disabled
            If ReferenceEquals(node, _interaction.PressedNode) Then Return DRAVOLIOTreeRenderer.TreeRowState.Pressed
            If _selection.IsSelected(node) Then Return DRAVOLIOTreeRenderer.TreeRowState.Selected
            If ReferenceEquals(node, _interaction.HoverNode) Then Return DRAVOLIOTreeRenderer.TreeRowState.Hover
            Return DRAVOLIOTreeRenderer.TreeRowState.Normal
        End Function

        ''' <summary>
        ''' Tries the coordinator's row index for the point first. It accepts that index only if a
        ''' cached row with that index actually contains the point, and otherwise falls back to
        ''' scanning every cached row.
        ''' </summary>
        Private Function HitTestRow(ptPx As SKPoint) As DRAVOLIOTreeHitTestService.TreeRowHitInfo?
            If _lastRows Is Nothing OrElse _lastRows.Count = 0 Then Return Nothing

            ' Outside a render pass the DPI comes from the host context, defaulting to 1.0 when no
            ' host is available.
            Dim dpi As Single = General.PixelSnap.SafeDpi(TryGetContextDpi().GetValueOrDefault(1.0F))
            Dim visibleHitIndex As Integer = _treeVirtualization.ResolveVisibleHitIndex(
                ptPx,
                _lastContentRectPx,
                ResolveVisibleProjectionOffsetPx(dpi))

            If visibleHitIndex >= 0 Then
                For Each row As DRAVOLIOTreeHitTestService.TreeRowHitInfo In _lastRows
                    If row.Index = visibleHitIndex AndAlso row.BodyRect.Contains(ptPx.X, ptPx.Y) Then
                        Return row
                    End If
                Next
            End If

            Return DRAVOLIOTreeHitTestService.HitTestRow(_lastRows, ptPx)
        End Function

        ''' <summary>
        ''' Linear search by reference. Returns -1 when the node is not in the given projection.
        ''' </summary>
        Private Function IndexOfNode(items As IReadOnlyList(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry), node As DRAVOLIOTreeNode) As Integer
            If items Is Nothing OrElse node Is Nothing Then Return -1
            For i As Integer = 0 To items.Count - 1
                If ReferenceEquals(items(i).Node, node) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Does nothing before the first render, when there is no scroll adapter. It also does
        ''' nothing when the selected node is hidden under a collapsed ancestor, because the node
        ''' then has no row index.
        ''' </summary>
        Private Sub EnsureSelectedVisible()
            If _scroll Is Nothing Then Return
            Dim selected As DRAVOLIOTreeNode = _selection.SelectedNode
            If selected Is Nothing Then Return

            Dim visibleEntries As List(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry) = EnsureFlattenedProjection()
            If visibleEntries Is Nothing OrElse visibleEntries.Count = 0 Then Return

            Dim idx As Integer = IndexOfNode(visibleEntries, selected)
            If idx < 0 Then Return

            Dim dpi As Single = General.PixelSnap.SafeDpi(TryGetContextDpi().GetValueOrDefault(1.0F))
            Dim rowH As Single = ResolveRowHeightPx(dpi)
            Dim ctx As JalriRexContext = TryGetThemeContext()
            If EnsureTreeVirtualizationPlan(ctx, rowH) Is Nothing Then Return

            Dim scrollOffsetPx As Single = ResolveScrollOffsetPx()
            Dim topPaddingPx As Single = ResolveContentTopPaddingPx(dpi)
            ' Nearest alignment scrolls only as far as needed. The request is computed in row
            ' space, which excludes the top padding, and is converted back to an absolute offset
            ' below.
            Dim request As Virtualization.DRAVOLIOVirtualizationScrollRequest = _treeVirtualization.CreateScrollToVisibleIndexRequest(
                idx,
                ResolveVisibleProjectionOffsetPx(dpi),
                Math.Max(0.0F, _lastContentRectPx.Height),
                Virtualization.DRAVOLIOVirtualizationAlignment.Nearest)

            _scroll.ScrollToOffset(ResolveAbsoluteScrollOffsetFromTreeRequest(request, scrollOffsetPx, topPaddingPx))
        End Sub

        ''' <summary>
        ''' Returns Nothing when there is no host or context, and swallows errors raised while
        ''' reading them. Callers substitute 1.0.
        ''' </summary>
        Private Function TryGetContextDpi() As Single?
            Dim themeHost = MyBase.Host
            If themeHost Is Nothing Then Return Nothing

            Try
                Dim ctx = themeHost.Context
                If ctx Is Nothing Then Return Nothing
                Return ctx.Dpi
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
                Return Nothing
            End Try
        End Function

        Private Function TryGetThemeContext() As JalriRexContext
            Dim themeHost = MyBase.Host
            If themeHost Is Nothing Then Return Nothing
            Try
                Return themeHost.Context
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' The row count comes from the ensured projection and the row height is floored at one
        ''' pixel. The offset is measured from the first row rather than from the content top. Both
        ''' revision numbers are passed along with this geometry.
        ''' </summary>
        Private Function EnsureTreeVirtualizationPlan(ctx As JalriRexContext, rowHeightPx As Single) As Virtualization.DRAVOLIOVirtualizationRealizationPlan
            Dim visibleEntries As List(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry) = EnsureFlattenedProjection()
            Dim dpi As Single = General.PixelSnap.SafeDpi(If(ctx Is Nothing, TryGetContextDpi().GetValueOrDefault(1.0F), ctx.Dpi))
            Return _treeVirtualization.PrepareVisibleProjectionPlan(
                ctx,
                If(visibleEntries Is Nothing, 0, visibleEntries.Count),
                Math.Max(1.0F, rowHeightPx),
                _lastContentRectPx,
                ResolveVisibleProjectionOffsetPx(dpi),
                _treeProjectionRevision,
                ResolveTreeVirtualizationLayoutRevision(rowHeightPx))
        End Function

        ''' <summary>
        ''' Offset into the row area: the scroll offset minus the top padding, floored at zero. With
        ''' 4 px padding, a scroll of 10 gives 6 and a scroll of 2 gives 0.
        ''' </summary>
        Private Function ResolveVisibleProjectionOffsetPx(dpi As Single) As Single
            Return Math.Max(0.0F, ResolveScrollOffsetPx() - ResolveContentTopPaddingPx(dpi))
        End Function

        ''' <summary>
        ''' Maps a row-space target back to an absolute scroll offset. A target within 0.001 of the
        ''' current row offset keeps the current offset. Otherwise the result is the padding plus
        ''' the target, so padding 4 and target 56 give 60.
        ''' </summary>
        Private Function ResolveAbsoluteScrollOffsetFromTreeRequest(request As Virtualization.DRAVOLIOVirtualizationScrollRequest,
                                                                    currentScrollOffsetPx As Single,
                                                                    topPaddingPx As Single) As Single
            If request Is Nothing Then Return Math.Max(0.0F, currentScrollOffsetPx)

            Dim currentVisibleOffsetPx As Single = Math.Max(0.0F, currentScrollOffsetPx - topPaddingPx)
            If Math.Abs(request.TargetOffsetPx - currentVisibleOffsetPx) < 0.001F Then
                Return Math.Max(0.0F, currentScrollOffsetPx)
            End If

            Return Math.Max(0.0F, topPaddingPx + request.TargetOffsetPx)
        End Function

        ''' <summary>
        ''' Packs the inputs that change row geometry into one non-negative key. Row height times
        ''' 100 is rounded and clamped to 0..32767, the mode is shifted left 8 bits, and the icon
        ''' flag is shifted 16 bits. For example, 28 px with mode value 0 and icons on gives 2800
        ''' Xor 65536 = 68336.
        ''' </summary>
        Private Function ResolveTreeVirtualizationLayoutRevision(rowHeightPx As Single) As Integer
            Dim rowHeightKey As Integer = CInt(Math.Max(0.0,
                Math.Min(CDbl(Short.MaxValue),
                Math.Round(Virtualization.DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(rowHeightPx) * 100.0))))
            Dim iconModeKey As Integer = CInt(_iconSizeMode)
            Dim iconKey As Integer = If(_showNodeIcons, 1, 0)
            Return (rowHeightKey Xor (iconModeKey << 8) Xor (iconKey << 16)) And Integer.MaxValue
        End Function

        ''' <summary>
        ''' Re-flattens only when the stored revision differs from the current one. Rebuilding also
        ''' drops the row cache, because cached indices refer to the old list.
        ''' </summary>
        Private Function EnsureFlattenedProjection() As List(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry)
            If _flattened Is Nothing OrElse _flattenedProjectionRevision <> _treeProjectionRevision Then
                _flattened = _layout.Flatten(_nodes)
                _flattenedProjectionRevision = _treeProjectionRevision
                _lastRows.Clear()
            End If

            Return _flattened
        End Function

        ''' <summary>
        ''' Wraps to 1 at Integer.MaxValue instead of overflowing. Forcing the cached revision to -1
        ''' guarantees a rebuild even if the wrap lands on a value seen before.
        ''' </summary>
        Private Sub IncrementTreeProjectionRevision()
            If _treeProjectionRevision = Integer.MaxValue Then
                _treeProjectionRevision = 1
            Else
                _treeProjectionRevision += 1
            End If
            _flattenedProjectionRevision = -1
        End Sub

        Private Sub CancelScrollInteraction()
            _scrollInteraction.Cancel(_scroll)
        End Sub

        Private Sub ResetClickMemory()
            _doubleClick.Reset()
        End Sub

        ''' <summary>
        ''' Both layout participant queries measure through MeasureIntrinsicSize with the current
        ''' SizeIntent and differ only in which result size they return.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetPreferredLayoutSize

            Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(context)
            Return MeasureIntrinsicSize(sizeContext, SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetMinLayoutSize

            Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(context)
            Return MeasureIntrinsicSize(sizeContext, SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' The viewport is derived from the available width and the visible row count, and the
        ''' content size from that viewport. The desired size comes from both, and the maximum is
        ''' unbounded in both directions.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
            Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim visibleEntries As List(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry) = EnsureFlattenedProjection()
            Dim viewport As SKSize = ResolveIntrinsicViewportSize(sizeContext, visibleEntries.Count)
            Dim contentSize As SKSize = GetDesiredScrollContentSize(sizeContext, viewport)
            Dim desired As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTreeDesiredSize(viewport, contentSize)
            Dim minimum As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTreeMinimumSize()
            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                sizeContext,
                True,
                True,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTreeContentInset(),
                DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(6.0F),
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' Reports sizes in DIPs. Pixel values from the plan are divided by the plan's DPI: 42 px
        ''' at 1.5 becomes 28 DIP, so 10 rows with 4 DIP paddings give 288. Without a plan, the
        ''' tokens are used directly.
        ''' </summary>
        Friend Function GetDesiredScrollContentSize(context As DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize _
            Implements IMASScrollContentSizeContract.GetDesiredScrollContentSize

            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim visibleEntries As List(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry) = EnsureFlattenedProjection()
            Dim layoutPlan As DRAVOLIOTreeViewLayoutPlan = DRAVOLIOTreeViewLayoutPlan.Create(
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(sizeContext.IntegrationContext, viewportSize, SizeIntent, DRAVOLIOTreeViewLayoutPlan.Thresholds),
                _rowHeightDip,
                _nodeIconSizeDip,
                _iconSizeMode)
            Dim scale As Single = If(layoutPlan Is Nothing OrElse layoutPlan.Dpi <= 0.0F, 1.0F, layoutPlan.Dpi)
            Dim rowHeight As Single = If(layoutPlan Is Nothing, Math.Max(Values.CollectionTokens.TreeRowMinHeightDip, _rowHeightDip), layoutPlan.RowHeightPx / scale)
            Dim topPaddingDip As Single = If(layoutPlan Is Nothing, Values.CollectionTokens.TreeContentTopPaddingDip, layoutPlan.TopPaddingPx / scale)
            Dim bottomPaddingDip As Single = If(layoutPlan Is Nothing, Values.CollectionTokens.TreeContentBottomPaddingDip, layoutPlan.BottomPaddingPx / scale)
            Dim height As Single = topPaddingDip + rowHeight * Math.Max(0, visibleEntries.Count) + bottomPaddingDip
            Dim width As Single = ResolveTreeContentWidth(sizeContext, visibleEntries)
            Return New SKSize(width, height)
        End Function

        Private Function ResolveIntrinsicViewportSize(context As DRAVOLIOSizeContext, visibleCount As Integer) As SKSize
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveTreeViewportSize(context.AvailableSize.Width, visibleCount, _rowHeightDip)
        End Function

        ''' <summary>
        ''' A missing context means infinite available space, default density and scale 1.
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
        ''' The width is the widest visible row, with a floor of 80 DIP. A row's width is the left
        ''' padding, plus depth times the indent, plus the expander box and gap, plus the icon and
        ''' its gap when icons are shown, plus the measured text and the right padding. Every
        ''' visible row's text is measured on each call.
        ''' </summary>
        Private Function ResolveTreeContentWidth(context As DRAVOLIOSizeContext, visibleEntries As IReadOnlyList(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry)) As Single
            Dim width As Single = 80.0F
            If visibleEntries Is Nothing Then Return width

            For Each entry As DRAVOLIOTreeLayoutEngine.VisibleNodeEntry In visibleEntries
                If entry.Node Is Nothing Then Continue For
                Dim measured As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context.IntegrationContext,
                    entry.Node.Text,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                    Single.PositiveInfinity,
                    False)
                Dim indent As Single = Math.Max(0, entry.Depth) * Values.CollectionTokens.TreeIndentWidthDip
                Dim iconWidth As Single = If(_showNodeIcons, _nodeIconSizeDip + Values.CollectionTokens.TreeIconTextGapDip, 0.0F)
                width = Math.Max(width, Values.CollectionTokens.TreeContentPadLeftDip + indent + Values.CollectionTokens.TreeExpanderBoxDip + Values.CollectionTokens.TreeExpanderGapDip + iconWidth + measured.Size.Width + Values.CollectionTokens.TreeContentPadRightDip)
            Next

            Return width
        End Function

        ''' <summary>
        ''' Detaching cancels any scrollbar drag and clears hover and pressed state, so a view that
        ''' is attached again starts without stale interaction.
        ''' </summary>
        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            CancelScrollInteraction()
            _interaction.ClearAll()
        End Sub

        ''' <summary>
        ''' The renderer and the scroll adapter are disposed in separate guarded blocks, so a
        ''' failure in one does not skip the other. The owned icon resolver follows, and the base
        ''' class is disposed last.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Try
                    _renderer?.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
                Try
                    _scroll?.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
                _renderer = Nothing
                _scroll = Nothing
                _lastTypography = Nothing
                DisposeOwnedIconResolver()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' All three events are raised with EventArgs.Empty, so handlers query SelectedNode or the
        ''' nodes themselves for details.
        ''' </summary>
        Public Event SelectedNodeChanged As EventHandler

        Public Event NodeExpandedChanged As EventHandler

        Public Event NodeActivated As EventHandler
    End Class
End Namespace
