' A tree control drawn with SkiaSharp that keeps a list of root nodes, flattens the expanded nodes
' into display rows and draws only the rows inside the scrolled range. Each Render first creates
' or refreshes the renderer and scroll adapter. It then splits the bounds into a content rect and
' a rail rect, flattens the tree, passes the total height to the scroll adapter, builds hit rows
' for the visible range and turns them into visual rows for the renderer. Pointer handlers
' hit-test against the rows cached by the last render, and the scrollbar gets the first look at
' each event. Selection, hover/pressed state and double-click memory live in helper objects that
' are normalized or reset when the roots change. An optional icon resolver triggers repaints
' through its change notifications and is disposed only when this view was told it owns it.
Imports JalriRex.Components.ListPopup

Namespace JalriRex.Components
Public NotInheritable Class DRAVOLIOTreeView
    Inherits JalriRex.Controls.ControlsBase

    ''' <summary>
    ''' Resolved once for the type and shared by every instance; because it is a Shared initializer,
    ''' any exception it throws surfaces when the type is first used.
    ''' </summary>
    Private Shared ReadOnly _contract As JalriRex.Architecture.DRAVOLIOResolvedComponentContract =
        JalriRex.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTreeView))

    ''' <summary>
    ''' Resolved per instance in the constructor; it feeds row metrics in BuildVisibleRows, corner
    ''' radii in BuildVisualRows and every renderer created by EnsureRuntime.
    ''' </summary>
    Private ReadOnly _rowContract As JalriRex.Architecture.DRAVOLIOResolvedComponentContract

    ''' <summary>
    ''' Holds root nodes only, in display order; the layout engine reaches children through the
    ''' nodes themselves when it flattens the tree.
    ''' </summary>
    Private ReadOnly _nodes As New List(Of DRAVOLIOTreeNode)()
    Private ReadOnly _nodeCollection As DRAVOLIOTreeNodeCollection
    Private ReadOnly _layout As New DRAVOLIOTreeLayoutEngine()
    Private ReadOnly _selection As New DRAVOLIOTreeSelectionState()
    Private ReadOnly _interaction As New DRAVOLIOTreeInteractionController()
    Private ReadOnly _scrollInteraction As New JalriRex.SkiaScroll.DRAVOLIOScrollInteractionController()
    ''' <summary>
    ''' Keyed by node and point. It is reset when the roots change, when an expander toggles and
    ''' when a release misses the pressed node, so two clicks separated by such an event never pair
    ''' up as a double click.
    ''' </summary>
    Private ReadOnly _doubleClick As New JalriRex.Input.DRAVOLIODoubleClickTracker(Of DRAVOLIOTreeNode)()

    ''' <summary>
    ''' EnsureRuntime creates both lazily on the first render or input event; until then rendering,
    ''' wheel scrolling and EnsureSelectedVisible do nothing.
    ''' </summary>
    Private _renderer As DRAVOLIOTreeRenderer = Nothing
    Private _scroll As JalriRex.SkiaScroll.SkiaScrollAdapter = Nothing

    ''' <summary>
    ''' Expanded nodes in top-to-bottom order. It is rebuilt on each Render and after a keyboard
    ''' expansion, rebuilt on demand when empty, and cleared whenever the roots change.
    ''' </summary>
    Private _flattened As New List(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry)()
    ''' <summary>
    ''' Hit data only for the rows drawn by the last render. Every pointer hit test reads this list,
    ''' so clicks map to what was on screen rather than to later tree changes.
    ''' </summary>
    Private _lastRows As New List(Of DRAVOLIOTreeHitTestService.TreeRowHitInfo)()
    Private _lastHostRectPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
    Private _lastContentRectPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
    ''' <summary>
    ''' Rail rect from the last render; scrollbar move and press handling test the pointer against
    ''' it.
    ''' </summary>
    Private _lastRailRectPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty

    Private _iconResolver As JalriRex.Icons.IMASIconResolver = Nothing
    Private _iconInvalidationSource As JalriRex.Icons.IMASIconInvalidationSource = Nothing
    ''' <summary>
    ''' True only when the current resolver was handed over with ownsResolver set; it decides
    ''' whether that resolver is disposed on replacement or on Dispose.
    ''' </summary>
    Private _ownsIconResolver As Boolean = False
    Private _showNodeIcons As Boolean = False
    ''' <summary>
    ''' EnsureRuntime compares this by reference to decide when the renderer must be rebuilt.
    ''' </summary>
    Private _lastTypography As JalriRex.Values.Typography = Nothing
    Private _iconSizeMode As JalriRex.Values.DRAVOLIOListTreeIconSizeMode =
        JalriRex.Values.DRAVOLIOListTreeIconSizeMode.Medium
    ''' <summary>
    ''' Starts at the Medium token values so it agrees with the default mode without running the
    ''' IconSizeMode setter.
    ''' </summary>
    Private _rowHeightDip As Single =
        JalriRex.Values.CollectionTokens.RowHeightDip(JalriRex.Values.DRAVOLIOListTreeIconSizeMode.Medium)
    Private _nodeIconSizeDip As Single =
        JalriRex.Values.CollectionTokens.IconSizeDip(JalriRex.Values.DRAVOLIOListTreeIconSizeMode.Medium)
    ' Event
    Public Event SelectedNodeChanged As EventHandler
    Public Event NodeExpandedChanged As EventHandler
    Public Event NodeActivated As EventHandler

    Public Sub New()
        ' Nodes collection needs a reference back so colllection mutations can invalidate the view.
        _nodeCollection = New DRAVOLIOTreeNodeCollection(Me, _nodes)
        _rowContract = JalriRex.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(JalriRex.Components.ListRendering.DRAVOLIOTreeRowContract))
    End Sub


#Region "Public Property"
    Public ReadOnly Property Nodes As DRAVOLIOTreeNodeCollection
        Get
            Return _nodeCollection
        End Get
    End Property

    Public Property SelectedNode As DRAVOLIOTreeNode
        Get
            Return _selection.SelectedNode
        End Get
        Set(value As DRAVOLIOTreeNode)
            ' The setter acts only when SetSingle reports a change. It then scrolls the node into
            ' view, raises SelectedNodeChanged and repaints, so handlers already see the new
            ' value; assigning Nothing clears the selection.
            If _selection.SetSingle(value) Then
                EnsureSelectedVisible()
                RaiseEvent SelectedNodeChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Controls icon scale and row height through CollectionTokens.
    ''' Defaults to Medium.
    ''' </summary>
    Public Property IconSizeMode As JalriRex.Values.DRAVOLIOListTreeIconSizeMode
        Get
            Return _iconSizeMode
        End Get
        Set(Value As JalriRex.Values.DRAVOLIOListTreeIconSizeMode)
            ' Compared after normalization, so a value that normalizes to the current mode changes
            ' nothing. A real change resets both row height and icon size to the mode's tokens,
            ' discarding values set earlier through RowHeightDip or NodeIconSizeDip, so set the
            ' mode before those.
            Dim normalized = JalriRex.Values.CollectionTokens.NormalizeMode(Value)
            If _iconSizeMode <> normalized Then
                _iconSizeMode = normalized
                _rowHeightDip = JalriRex.Values.CollectionTokens.RowHeightDip(normalized)
                _nodeIconSizeDip = JalriRex.Values.CollectionTokens.IconSizeDip(normalized)
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property RowHeightDip As Single
        Get
            Return _rowHeightDip
        End Get
        Set(Value As Single)
            ' Clamped for the current mode with 28 passed as the floor argument. The tolerance
            ' compare avoids a repaint for float noise, and ResolveRowHeightPx still enforces a 28
            ' dip minimum when converting to pixels.
            Dim normalized = JalriRex.Values.CollectionTokens.ClampRowHeightDip(Value, _iconSizeMode, 28.0F)
            If Not (Math.Abs(_rowHeightDip - normalized) < 0.0001F) Then
                _rowHeightDip = normalized
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property NodeIconSizeDip As Single
        Get
            ' Re-clamped on read against the current mode, the same value ResolveNodeIconSizeDip
            ' feeds into layout and icon resolution.
            Return JalriRex.Values.CollectionTokens.ClampIconSizeDip(_nodeIconSizeDip, _iconSizeMode)
        End Get
        Set(value As Single)
            Dim normalized = JalriRex.Values.CollectionTokens.ClampIconSizeDip(value, _iconSizeMode)
            If Not (Math.Abs(_nodeIconSizeDip - normalized) < 0.0001F) Then
                _nodeIconSizeDip = normalized
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property ShowNodeIcons As Boolean
        Get
            Return _showNodeIcons
        End Get
        Set(value As Boolean)
            ' Affects both the icon slot passed to BuildRowHitInfo and whether BuildVisualRows
            ' resolves icons at all.
            If _showNodeIcons <> value Then
                _showNodeIcons = value
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Legacy icon-resolver assignment path.
    ''' This assignment does not transfer resolver ownership, so the view will resolve commands
    ''' but will not dispose the resolver when detached or disposed. Prefer param SetIconResolver
    ''' when the view should own a per-view resolver.
    ''' </summary>
    Public Property IconResolver As JalriRex.Icons.IMASIconResolver
        Get
            Return _iconResolver
        End Get
        Set(value As JalriRex.Icons.IMASIconResolver)
            SetIconResolver(value, False)
        End Set
    End Property

    ''' <summary>
    ''' Assigns the icon resolver and explicitly states whether TreeView owns it.
    ''' Pass ownsResolver=True for a per-view resolver created by a product project.
    ''' </summary>
    Public Sub SetIconResolver(resolver As JalriRex.Icons.IMASIconResolver, ownsResolver As Boolean)
        ' The previous resolver is always detached and dropped, but it is disposed only if this
        ' view owned it. The new ownership flag then applies to the new resolver alone.
        ' Assigning the resolver already held keeps it alive and only updates ownership.
        If Object.ReferenceEquals(resolver, _iconResolver) Then
            DetachIconResolverEvents()
        Else
            DisposeOwnedIconResolver()
        End If
        _iconResolver = resolver
        _ownsIconResolver = ownsResolver
        ' Hooks change notifications for the new resolver, if it offers them, so icon updates
        ' repaint the view.
        AttachIconResolverEvents()
        InvalidateVisual()
    End Sub

#End Region

    ' Public method
    Public Sub ClearNodes()
        ' SelectedNodeChanged is raised only if a node was selected before clearing.
        ClearNodesInternal()
    End Sub
#Region "Public Public Add + Remove Root"

    Public Function AddRoot(text As String) As DRAVOLIOTreeNode
        ' Goes through the Nodes collection, so roots added here and through Nodes share one path.
        Return _nodeCollection.Add(text)
    End Function

    Public Sub AddRoot(node As DRAVOLIOTreeNode)
        _nodeCollection.Add(node)
    End Sub

    Public Function RemoveRoot(node As DRAVOLIOTreeNode) As Boolean
        Return _nodeCollection.Remove(node)
    End Function
#End Region

#Region "Public Optional Property Method  / Factory"
    Public Shared Function Create() As DRAVOLIOTreeView
        Return New DRAVOLIOTreeView()
    End Function

    Public Shared Function [Default]() As DRAVOLIOTreeView
        ' Medium mode and hidden icons match the values a fresh instance already has, so this
        ' yields the same state as Create.
        Return Create().WithIconSizeMode(JalriRex.Values.DRAVOLIOListTreeIconSizeMode.Medium).WithNodeIcons(False)
    End Function

    Public Function SetBounds(bounds As SkiaSharp.SKRect) As DRAVOLIOTreeView
        Me.BoundsLogical = bounds
        Return Me
    End Function

    Public Function WithBounds(bounds As SkiaSharp.SKRect) As DRAVOLIOTreeView
        Return SetBounds(bounds)
    End Function

    Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTreeView
        ' A negative width or height collapses to zero: x=10 with width=-5 gives a rect from 10 to
        ' 10.
        Me.BoundsLogical = New SkiaSharp.SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height))
        Return Me
    End Function

    Public Function WithIconSizeMode(mode As JalriRex.Values.DRAVOLIOListTreeIconSizeMode) As DRAVOLIOTreeView
        Me.IconSizeMode = mode
        Return Me
    End Function

    Public Function WithRowHeight(valueDip As Single) As DRAVOLIOTreeView
        Me.RowHeightDip = valueDip
        Return Me
    End Function

    Public Function WithNodeIconSize(valueDip As Single) As DRAVOLIOTreeView
        Me.NodeIconSizeDip = valueDip
        Return Me
    End Function

    Public Function WithNodeIcons(Optional visible As Boolean = True) As DRAVOLIOTreeView
        Me.ShowNodeIcons = visible
        Return Me
    End Function

    Public Function WithoutNodeIcons() As DRAVOLIOTreeView
        Me.ShowNodeIcons = False
        Return Me
    End Function

    Public Function WithIconResolver(resolver As JalriRex.Icons.IMASIconResolver,
                                     Optional ownsResolver As Boolean = False) As DRAVOLIOTreeView
        SetIconResolver(resolver, ownsResolver)
        Return Me
    End Function

    Public Function WithRoots(nodes As IEnumerable(Of DRAVOLIOTreeNode)) As DRAVOLIOTreeView
        ' The sequence is copied before ClearNodes, so a sequence backed by this view's own roots
        ' is read before they are removed; Nothing simply clears the roots.
        Dim incoming As List(Of DRAVOLIOTreeNode) = If(nodes Is Nothing, Nothing, New List(Of DRAVOLIOTreeNode)(nodes))
        Me.ClearNodes()
        If incoming IsNot Nothing Then
            For Each node As DRAVOLIOTreeNode In incoming
                Me.AddRoot(node)
            Next
        End If
        Return Me
    End Function

    Public Function AddRootFluent(text As String) As DRAVOLIOTreeView
        Me.AddRoot(text)
        Return Me
    End Function

    Public Function AddRootFluent(node As DRAVOLIOTreeNode) As DRAVOLIOTreeView
        Me.AddRoot(node)
        Return Me
    End Function

    Public Function Clear() As DRAVOLIOTreeView
        Me.ClearNodes()
        Return Me
    End Function

    Public Function SelectNode(node As DRAVOLIOTreeNode) As DRAVOLIOTreeView
        Me.SelectedNode = node
        Return Me
    End Function

    Public Function ClearSelection() As DRAVOLIOTreeView
        Me.SelectedNode = Nothing
        Return Me
    End Function

    Public Function OnSelectedNodeChanged(handler As EventHandler) As DRAVOLIOTreeView
        If handler IsNot Nothing Then AddHandler Me.SelectedNodeChanged, handler
        Return Me
    End Function

    Public Function OnSelectedNodeChanged(action As Action(Of DRAVOLIOTreeView, DRAVOLIOTreeNode)) As DRAVOLIOTreeView
        If action Is Nothing Then Return Me
        AddHandler Me.SelectedNodeChanged,
            Sub(sender, e)
                ' The action reads SelectedNode when the event fires, so it gets the new
                ' selection, or Nothing after clearing. The wrapping lambda is not returned, so it
                ' cannot be removed later with RemoveHandler.
                action(Me, Me.SelectedNode)
            End Sub
        Return Me
    End Function

    Public Function OnNodeExpandedChanged(handler As EventHandler) As DRAVOLIOTreeView
        If handler IsNot Nothing Then AddHandler Me.NodeExpandedChanged, handler
        Return Me
    End Function

    Public Function OnNodeActivated(handler As EventHandler) As DRAVOLIOTreeView
        If handler IsNot Nothing Then AddHandler Me.NodeActivated, handler
        Return Me
    End Function

    Public Function OnNodeActivated(action As Action(Of DRAVOLIOTreeView, DRAVOLIOTreeNode)) As DRAVOLIOTreeView
        If action Is Nothing Then Return Me
        AddHandler Me.NodeActivated,
            Sub(sender, e)
                ' Receives SelectedNode at activation time; for a mouse activation the press
                ' already selected the node, so this is the activated node.
                action(Me, Me.SelectedNode)
            End Sub
        Return Me
    End Function
#End Region

#Region "Friend Node collection mutation methods"
    Friend Sub AddRootInternal(node As DRAVOLIOTreeNode)
        If node Is Nothing Then Return

        ' A node that still has a parent is detached from it first, so one node never sits both
        ' under a parent and at root level.
        If node.Parent IsNot Nothing Then
            node.Parent.RemoveChild(node)
        End If

        ' Add Node
        If Not _nodes.Contains(node) Then
            _nodes.Add(node)
            NormalizeTreeStateAfterNodesChanged()
            InvalidateVisual()
        End If
    End Sub

    Friend Function RemoveRootInternal(node As DRAVOLIOTreeNode) As Boolean
        If node Is Nothing Then Return False

        Dim removed As Boolean = _nodes.Remove(node)
        If removed Then
            ' Normalization hands the new root list to the selection and interaction state.
            ' Clearing the cached rows keeps hit tests from reaching the removed node before the
            ' next render.
            NormalizeTreeStateAfterNodesChanged()
            ResetClickMemory()
            InvalidateVisual()
        End If

        Return removed
    End Function

    Friend Sub ClearNodesInternal()
        ' Captured before clearing so SelectedNodeChanged fires only when a selection actually
        ' disappears.
        Dim hadSelection As Boolean = _selection.SelectedNode IsNot Nothing
        '1. Clear Node State Value
        _nodes.Clear()
        _flattened.Clear()
        _lastRows.Clear()

        '2. Clear 
        _selection.Clear()
        _interaction.ClearAll()
        ResetClickMemory()
        ' Any scrollbar drag in progress is cancelled because the content it scrolled is gone.
        CancelScrollInteraction()
        If hadSelection Then RaiseEvent SelectedNodeChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Shared by add and remove. Both cached row lists are emptied so nothing refers to the old
    ''' tree shape until the next Render or key press rebuilds them.
    ''' </summary>
    Private Sub NormalizeTreeStateAfterNodesChanged()
        _selection.NormalizeAfterNodesChanged(_nodes)
        _interaction.NormalizeAfterNodesChanged(_nodes)
        _flattened.Clear()
        _lastRows.Clear()
    End Sub

    Private Sub AttachIconResolverEvents()
        ' Detaching first keeps repeated calls from subscribing the handler twice.
        DetachIconResolverEvents()
        ' Only resolvers that also implement the invalidation interface are hooked; any other
        ' resolver never triggers a repaint by itself.
        _iconInvalidationSource = TryCast(_iconResolver, JalriRex.Icons.IMASIconInvalidationSource)
        If _iconInvalidationSource IsNot Nothing Then
            AddHandler _iconInvalidationSource.IconChanged, AddressOf OnTreeIconChanged
        End If
    End Sub

    Private Sub DetachIconResolverEvents()
        If _iconInvalidationSource IsNot Nothing Then
            Try
                ' Exceptions from unhooking are swallowed, and the source is cleared below so
                ' later calls do nothing.
                RemoveHandler _iconInvalidationSource.IconChanged, AddressOf OnTreeIconChanged
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
            _iconInvalidationSource = Nothing
        End If
    End Sub

    Private Sub OnTreeIconChanged(sender As Object, e As EventArgs)
        InvalidateVisual()
    End Sub

    Private Sub DisposeOwnedIconResolver()
        DetachIconResolverEvents()
        ' A resolver this view does not own is only released, never disposed.
        If Not _ownsIconResolver Then
            _iconResolver = Nothing
            Return
        End If

        ' An owned resolver without IDisposable is likewise only released; a failing Dispose is
        ' swallowed so replacement and teardown continue.
        Dim disposable = TryCast(_iconResolver, IDisposable)
        If disposable IsNot Nothing Then
            Try
                disposable.Dispose()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End If
        _iconResolver = Nothing

    End Sub

#End Region

#Region "Protected render API"

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        ' Opts into keyboard focus, which OnKeyDown navigation relies on.
        Return True
    End Function

    Protected Overrides Sub Render(canvas As SkiaSharp.SKCanvas, ctx As JalriRex.Theming.ThemeContext, pixelBounds As SkiaSharp.SKRect)

        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        ' Surfaces of one pixel or less in either direction are skipped entirely.
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        ' Must run before anything touches _renderer or _scroll, which it creates or refreshes.
        EnsureRuntime(ctx)
        Dim dpi As Single = JalriRex.General.PixelSnap.SafeDpi(ctx.Dpi)

        ' Build scroll metrics
        _lastHostRectPx = pixelBounds
        Dim metrics = JalriRex.Scroll.ScrollRailPolicy.Build(pixelBounds, dpi)
        _lastContentRectPx = metrics.ContentRect
        _lastRailRectPx = metrics.RailRect

        ' Flatten visible nodes and compute rows.
        _flattened = _layout.Flatten(_nodes)

        Dim rowH As Single = ResolveRowHeightPx(dpi)
        ' With 10 flattened nodes and 42 px rows, the scroll adapter is told the content is 420 px
        ' tall. This update comes before BuildVisibleRows so the visible range reflects the
        ' current content height.
        Dim contentH As Single = rowH * Math.Max(0, _flattened.Count)
        If _scroll IsNot Nothing Then
            _scroll.Update(_lastRailRectPx, dpi, contentH)
        End If

        BuildVisibleRows(ctx, rowH)

        ' Renderer only receives prepared visual rows and shared scroll state.
        Dim visualRows = BuildVisualRows(dpi)

        _renderer.Render(canvas,
                         ctx,
                         _lastHostRectPx,
                         _lastContentRectPx,
                         _lastRailRectPx,
                         visualRows,
                         _scroll,
                         _scrollInteraction.IsHover)
    End Sub
    ''' <summary>
    ''' Builds visible row metrics from the current flattened tree.
    ''' </summary>
    Private Sub BuildVisibleRows(ctx As JalriRex.Theming.ThemeContext,
                                 rowH As Single)
        ' Cleared first so any early return leaves no stale hit rows; an empty list means no row
        ' can be hit.
        _lastRows.Clear()

        If _scroll Is Nothing OrElse _flattened Is Nothing OrElse _flattened.Count = 0 Then Return
        If _lastContentRectPx.Width <= 1.0F OrElse _lastContentRectPx.Height <= 1.0F Then Return

        Dim vr As JalriRex.SkiaScroll.SkiaScrollAdapter.VisibleRange = _scroll.GetVisibleRange(rowH, _flattened.Count)
        ' A missing or inverted range produces no rows instead of indexing outside the flattened
        ' list.
        If vr Is Nothing OrElse vr.FirstIndex < 0 OrElse vr.LastIndex < vr.FirstIndex Then Return

        ' Starts at the adapter's offset for the first visible row and advances one row height per
        ' entry, so rows sit back to back.
        Dim y As Single = vr.StartY
        For index As Integer = vr.FirstIndex To vr.LastIndex

            Dim entry As DRAVOLIOTreeLayoutEngine.VisibleNodeEntry = _flattened(index)

            ' The index and total count are passed so the layout knows where the row sits in the
            ' whole list, not only in the visible slice.
            Dim metric = JalriRex.Components.ListPopup.ListRowLayout.BuildRowMetrics(_rowContract, _lastContentRectPx, y, rowH, ctx.Dpi, index, _flattened.Count)

            Dim hitem As DRAVOLIOTreeHitTestService.TreeRowHitInfo =
                DRAVOLIOTreeHitTestService.BuildRowHitInfo(
                        entry,
                        index,
                        metric,
                        ctx.Dpi,
                        _showNodeIcons,
                        ResolveNodeIconSizeDip(),
                        _iconSizeMode)
            _lastRows.Add(hitem)
            y += rowH
        Next
    End Sub
    ''' <summary>
    ''' Tells the renderer how to draw each row.
    ''' </summary>
    Private Function BuildVisualRows(dpi As Single) As List(Of DRAVOLIOTreeRenderer.TreeRowVisual)
        Dim listRows As New List(Of DRAVOLIOTreeRenderer.TreeRowVisual)()

        For Each row As DRAVOLIOTreeHitTestService.TreeRowHitInfo In _lastRows
            Dim state = ResolveRowState(row.Node)
            ' SlotRect and BodyRect both use the hit-tested body rect, so the drawn row matches
            ' the clickable area; the radius comes from the row contract at the current dpi.
            Dim metrics As JalriRex.Components.ListPopup.ListRowLayout.RowMetrics = New JalriRex.Components.ListPopup.ListRowLayout.RowMetrics() With {
                .SlotRect = row.BodyRect,
                .BodyRect = row.BodyRect,
                .TextRect = row.TextRect,
                .RadiusPx = JalriRex.Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(_rowContract, row.BodyRect, dpi)
            }

            Dim icon As JalriRex.Icons.DRAVOLIOIconResult = Nothing
            'Only if ShowNodeIcons
            If _showNodeIcons Then
                ' Icons are resolved for every visible row on every render, and only while icons
                ' are shown; otherwise Icon stays Nothing.
                icon = DRAVOLIOTreeIconService.ResolveNodeIcon(row.Node, _iconResolver, ResolveNodeIconSizeDip(), dpi)
            End If

            listRows.Add(New DRAVOLIOTreeRenderer.TreeRowVisual() With {
                .Index = row.Index,
                .Node = row.Node,
                .Depth = row.Depth,
                .Metrics = metrics,
                .ExpanderRect = row.ExpanderRect,
                .TextRect = row.TextRect,
                .HasExpander = row.HasExpander,
                .IconRect = row.IconRect,
                .Icon = icon,
                .State = state
            })
        Next

        Return listRows
    End Function

    Protected Overrides Sub OnMouseMove(ctx As JalriRex.Theming.ThemeContext, ptPx As SkiaSharp.SKPoint)
        EnsureRuntime(ctx)

        ' Forward scrollbar move first to resolve if pointer in railrect
        If HandleScrollbarMove(ptPx) Then Return

        ' The hover node is Nothing when the pointer is over no row; SetHover reports a change, so
        ' a repaint happens only when hover moves to another row.
        Dim hit = HitTestRow(ptPx)
        Dim hoverNode As DRAVOLIOTreeNode = Nothing
        If hit.HasValue Then hoverNode = hit.Value.Node

        If _interaction.SetHover(hoverNode) Then
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Function OnMouseDown(ctx As JalriRex.Theming.ThemeContext, ptPx As SkiaSharp.SKPoint, button As Integer) As Boolean
        EnsureRuntime(ctx)

        '1. Scrollbar interaction first.
        ' Scrollbar path must not select tree items.
        If button = 1048576 Then
            If HandleScrollbarMouseDown(ptPx, ctx.Dpi) Then
                Return True
            End If
        End If

        '2. Then tree row interaction.
        Dim hit = HitTestRow(ptPx)
        ' A press outside every row clears the pressed state and returns False, leaving the event
        ' unhandled.
        If Not hit.HasValue Then
            If _interaction.ClearPressed() Then InvalidateVisual()
            Return False
        End If

        Dim node As DRAVOLIOTreeNode = hit.Value.Node
        If node Is Nothing Then
            If _interaction.ClearPressed() Then InvalidateVisual()
            Return False
        End If

        ' With button code 2097152 the row under the pointer is selected unless it already is, but
        ' it is not marked pressed, so the release cannot lead to activation.
        If button = 2097152 Then
            If Not _selection.IsSelected(node) Then
                Me.SelectedNode = node
            End If
            Return True
        End If

        ' Any other button code is left unhandled.
        If button <> 1048576 Then
            Return False
        End If

        ' Press and selection happen before the expander check, so clicking an expander also
        ' selects its row.
        _interaction.SetPressed(node)
        Me.SelectedNode = node

        ' An expander hit toggles expansion, drops the pressed state so the release cannot count
        ' toward activation, and resets click memory so quick toggles never activate. The row list
        ' refreshes on the next Render.
        If hit.Value.HasExpander AndAlso hit.Value.ExpanderRect.Contains(ptPx.X, ptPx.Y) Then
            node.IsExpanded = Not node.IsExpanded
            _interaction.ClearPressed()
            ResetClickMemory()
            RaiseEvent NodeExpandedChanged(Me, EventArgs.Empty)
            Me.SelectedNode = node
            InvalidateVisual()
            Return True
        End If

        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ctx As JalriRex.Theming.ThemeContext, ptPx As SkiaSharp.SKPoint, button As Integer) As Boolean
        EnsureRuntime(ctx)
        Dim changed As Boolean = False

        'Scrollbar interaction must finish before tree item activation handling.
        If button = 1048576 Then
            If _scrollInteraction.HandleMouseUp(_scroll) Then changed = True
        End If

        ' For any other button code nothing beyond the scrollbar result is reported, so those
        ' releases never activate a node.
        If button <> 1048576 Then
            If changed Then InvalidateVisual()
            Return changed
        End If
        Dim pressedNode As DRAVOLIOTreeNode = _interaction.PressedNode
        If pressedNode IsNot Nothing Then
            Dim hit = HitTestRow(ptPx)
            ' Finish click only when release lands on the same pressed node.
            _interaction.ClearPressed()

            ' Activation needs the release on the same node as the press and the double-click
            ' tracker accepting the node and point. A release elsewhere wipes click memory, so a
            ' press-drag-release cannot pair with a later click.
            If hit.HasValue AndAlso Object.ReferenceEquals(hit.Value.Node, pressedNode) Then
                If _doubleClick.IsDoubleClick(pressedNode, ptPx) Then
                    RaiseEvent NodeActivated(Me, EventArgs.Empty)
                End If
            Else
                ResetClickMemory()
            End If

            ' Reported as changed whenever a press was pending, because the pressed look has to be
            ' cleared.
            changed = True
        End If

        If changed Then InvalidateVisual()
        Return changed
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As JalriRex.Theming.ThemeContext)
        Dim changed As Boolean = False
        If _interaction.ClearHover() Then changed = True

        'MouseLeave/capture clear during live drag must not liquidate drag state.
        If Not _scrollInteraction.IsDragging Then
            If _interaction.ClearPressed() Then changed = True
            If _scrollInteraction.HandleMouseLeave(_scroll) Then changed = True
        End If

        If changed Then InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As JalriRex.Theming.ThemeContext)
        Dim changed As Boolean = False
        ' Unlike OnMouseLeave, this clears hover and pressed state and cancels scroll interaction
        ' even during a drag.
        If _interaction.ClearAll() Then changed = True
        If _scrollInteraction.Cancel(_scroll) Then changed = True

        If changed Then InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As JalriRex.Theming.ThemeContext)
        'cancel pointer-derived interaction on focus loss
        OnMouseCancel(ctx)
    End Sub
    Protected Overrides Sub OnMouseWheel(ctx As JalriRex.Theming.ThemeContext, delta As Integer, ptPx As SkiaSharp.SKPoint)
        ' Focus is requested first so later keys reach OnKeyDown.
        Me.RequestFocus()
        EnsureRuntime(ctx)

        If _scroll Is Nothing Then Return

        'Wheel step = 3 rows.
        Dim stepPx As Single = ResolveRowHeightPx(ctx.Dpi)
        ' At dpi 1.5 with 24 dip rows, the row height is 42 px, giving a 126 px step per wheel
        ' call.
        stepPx *= 3.0F

        If _scroll.MouseWheel(delta, stepPx) Then InvalidateVisual()
    End Sub

#End Region

#Region "Utilities methods"
    ''' <summary>
    ''' Forwards pointer movement to the shared scrollbar interaction controller.
    ''' </summary>
    Private Function HandleScrollbarMove(ptPx As SkiaSharp.SKPoint) As Boolean
        Dim oldHover As Boolean = _scrollInteraction.IsHover

        ' The scroll controller gets the first look; if it takes the move, row hover is cleared so
        ' no row stays highlighted while the pointer is on the scrollbar.
        If _scrollInteraction.HandleMove(_scroll, _lastRailRectPx, ptPx) Then
            _interaction.ClearHover()
            InvalidateVisual()
            Return True
        End If

        ' Even when the move is not consumed, a change in scrollbar hover still needs a repaint.
        If oldHover <> _scrollInteraction.IsHover Then
            InvalidateVisual()
        End If

        Return False
    End Function

    ''' <summary>
    ''' Forwards pointer down to the shared scrollbar interaction controller.
    ''' </summary>
    Private Function HandleScrollbarMouseDown(ptPx As SkiaSharp.SKPoint, dpi As Single) As Boolean
        Dim rowH As Single = ResolveRowHeightPx(dpi)

        ' The row height in pixels and 0.9 are passed through to the controller unchanged.
        If _scrollInteraction.HandleMouseDown(_scroll, _lastRailRectPx, ptPx, rowH, 0.9F) Then
            _interaction.ClearHover()
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    Protected Overrides Function OnKeyDown(ctx As JalriRex.Theming.ThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
        ' Keys can arrive before the first render or after a root change cleared the list, so it
        ' is built on demand; an empty tree still reaches the navigator with an empty list.
        If _flattened Is Nothing OrElse _flattened.Count = 0 Then
            _flattened = _layout.Flatten(_nodes)
        End If

        Dim result As DRAVOLIOTreeKeyboardResult = DRAVOLIOTreeKeyboardNavigator.HandleKeyFromFlattened(
                          _flattened,
                          _selection.SelectedNode,
                          keyCode)

        Select Case result.Action

            Case DRAVOLIOTreeKeyboardAction.SelectionChanged
                ' Goes through the SelectedNode setter so scroll-into-view, the event and the
                ' repaint all happen.
                Me.SelectedNode = result.SelectedNode
                Return True

            Case DRAVOLIOTreeKeyboardAction.ExpansionChanged
                ' Re-flattened at once so the next key navigates the new row set without waiting
                ' for a render.
                _flattened = _layout.Flatten(_nodes)
                RaiseEvent NodeExpandedChanged(Me, EventArgs.Empty)
                InvalidateVisual()
                Return True

            Case DRAVOLIOTreeKeyboardAction.Activated
                RaiseEvent NodeActivated(Me, EventArgs.Empty)
                Return True

            Case Else
                ' Unhandled keys return False so the host can process them.
                Return False

        End Select
    End Function

    Private Function ResolveNodeIconSizeDip() As Single
        Return JalriRex.Values.CollectionTokens.ClampIconSizeDip(_nodeIconSizeDip, _iconSizeMode)
    End Function

    Private Function ResolveRowHeightPx(dpi As Single) As Single
        Dim scale As Single = JalriRex.General.PixelSnap.SafeDpi(dpi)
        ' Never below 28 dip: at dpi 1.5, 24 dip yields Max(42, 36) = 42 px, while 32 dip yields
        ' 48 px.
        Return Math.Max(28.0F * scale, _rowHeightDip * scale)
    End Function

    ''' <summary>
    ''' Ensures renderer = > Re create when Typography changes
    ''' </summary>
    Private Sub EnsureRuntime(ctx As JalriRex.Theming.ThemeContext)
        If ctx Is Nothing Then Return

        ' The check is by reference, so a new Typography object with equal values still rebuilds
        ' the renderer; the old one is disposed and its errors are swallowed.
        If _renderer Is Nothing OrElse Not Object.ReferenceEquals(_lastTypography, ctx.Typography) Then
            Try
                _renderer?.Dispose()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            ' Create ListTreeRenderer
            _renderer = New DRAVOLIOTreeRenderer(ctx.Typography, _rowContract)
            _lastTypography = ctx.Typography
        End If

        ' Calculate sroll Area
        If _scroll Is Nothing Then
            _scroll = JalriRex.Scroll.ScrollFactory.Create(ctx, AddressOf InvalidateVisual,
                                                            10.0F, 36.0F)
        Else
            _scroll.UpdateThemeContext(ctx)
        End If
    End Sub

    Private Function ResolveRowState(node As DRAVOLIOTreeNode) As DRAVOLIOTreeRenderer.TreeRowState
        ' Precedence is Disabled, Pressed, Selected, Hover, Normal, so a pressed selected row
        ' shows as pressed and a hovered selected row shows as selected.
        If Not Enabled Then Return DRAVOLIOTreeRenderer.TreeRowState.Disabled
        If Object.ReferenceEquals(node, _interaction.PressedNode) Then Return DRAVOLIOTreeRenderer.TreeRowState.Pressed
        If _selection.IsSelected(node) Then Return DRAVOLIOTreeRenderer.TreeRowState.Selected
        If Object.ReferenceEquals(node, _interaction.HoverNode) Then Return DRAVOLIOTreeRenderer.TreeRowState.Hover
        Return DRAVOLIOTreeRenderer.TreeRowState.Normal
    End Function

    Private Function HitTestRow(ptPx As SkiaSharp.SKPoint) As DRAVOLIOTreeHitTestService.TreeRowHitInfo?
        ' Tests only against rows cached by the last render.
        Return DRAVOLIOTreeHitTestService.HitTestRow(_lastRows, ptPx)
    End Function

    Private Function IndexOfNode(items As IReadOnlyList(Of DRAVOLIOTreeLayoutEngine.VisibleNodeEntry), node As DRAVOLIOTreeNode) As Integer
        If items Is Nothing OrElse node Is Nothing Then Return -1

        For i As Integer = 0 To items.Count - 1
            ' Matches by reference in a linear scan and returns -1 when the node or list is
            ' missing or the node is not found.
            If Object.ReferenceEquals(items(i).Node, node) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Private Sub EnsureSelectedVisible()
        ' Does nothing before EnsureRuntime has created the scroll adapter.
        If _scroll Is Nothing Then Return
        Dim sel = _selection.SelectedNode
        If sel Is Nothing Then Return
        If _flattened Is Nothing OrElse _flattened.Count = 0 Then
            _flattened = _layout.Flatten(_nodes)
        End If
        If _flattened Is Nothing OrElse _flattened.Count = 0 Then Return

        Dim idx As Integer = IndexOfNode(_flattened, sel)
        ' A node that is not in the flattened list is not scrolled to.
        If idx < 0 Then Return

        'scroll must work in visual positions, not raw flattened row indexes.
        Dim rowH As Single = ResolveRowHeightPx(TryGetContextDpi().GetValueOrDefault(1.0F))
        ' Positions are content coordinates from the top: index 4 with 42 px rows asks the adapter
        ' to show 168 to 210. DPI falls back to 1.0 when no host context is available.
        Dim y As Single = idx * rowH
        Dim bottom As Single = y + rowH

        _scroll.EnsureVisible(y, bottom)
    End Sub

    Private Function TryGetContextDpi() As Single?
        ' Returns Nothing when there is no host, when the host has no context or when reading the
        ' context throws.
        Dim themeHost As JalriRex.Theming.ThemeHost = Me.Host
        If themeHost Is Nothing Then Return Nothing

        Try
            Dim context As JalriRex.Theming.ThemeContext = themeHost.Context
            If context Is Nothing Then Return Nothing
            Return context.Dpi
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub CancelScrollInteraction()
        _scrollInteraction.Cancel(_scroll)
    End Sub

    Private Sub ResetClickMemory()
        _doubleClick.Reset()
    End Sub

    Protected Overrides Sub OnDetached()
        MyBase.OnDetached()

        ' Host may disappear while hover or scrollbar drag capture is active.
        CancelScrollInteraction()
        ' Hover and pressed rows are cleared too, so a reattached view shows no stale row states.
        _interaction.ClearAll()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Each disposal step swallows its own exception so one failure does not skip the rest; the
        ' resolver is disposed last, and only if owned.
        If disposing Then
            'dispose renderer
            Try
                _renderer?.Dispose()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            'dispose scroll
            Try
                _scroll?.Dispose()
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            _renderer = Nothing
            _scroll = Nothing
            _lastTypography = Nothing
            DisposeOwnedIconResolver()
        End If
        MyBase.Dispose(disposing)
    End Sub


#End Region
End Class
End Namespace
