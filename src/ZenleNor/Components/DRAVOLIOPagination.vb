' Draws and drives a page navigation strip: a normalized current page and page count, plus a row
' of nodes for first, previous, numbered pages, ellipses, next and last, with pointer and keyboard
' handling that moves the current page. Each Render builds a layout plan and picks a full or
' compact node list that fits the content width. It then positions the nodes left to right or
' right to left and stores the drawn nodes, with their rectangles, in _lastNodes. Hit-testing, the
' hover and press indices and the focus ring all read that array, so they refer to the latest
' paint. Page changes go through Configure, SetCurrentPageInternal or SetTotalPagesInternal; each
' normalizes through DRAVOLIOPaginationNavigationPolicy and raises PageChanged only when a value
' actually changed.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components

    ' ============================================================
    ' PATH: Component/Navigation/Pagination/DRAVOLIOPagination.vb
    ' NAMESPACE: ZenleNor.Components
    ' SCOPE: Canonical pagination control shell
    ' ============================================================
    Public NotInheritable Class DRAVOLIOPagination
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

#Region "Resolved Component Contract"

        ''' <summary>
        ''' Set by the Shared initializer the first time the type is used, and shared by every
        ''' instance.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPagination))

        ''' <summary>
        ''' Both this and _totalPages start at 1 and are kept normalized by the policy helpers;
        ''' CanMovePrevious and CanMoveNext compare against them directly.
        ''' </summary>
        Private _currentPage As Integer = 1
        Private _totalPages As Integer = 1
        ''' <summary>
        ''' Number of numbered pages shown between the first and last page in the full layout.
        ''' MeasureDesiredWidthDip also reads it, so a change to it counts as size-affecting.
        ''' </summary>
        Private _pageWindow As Integer = PaginationTokens.DefaultPageWindow
        ''' <summary>
        ''' This and _pressedNodeIndex are indices into _lastNodes, or -1 for none. They only mean
        ''' something against the latest painted array, which is why every page change resets them.
        ''' </summary>
        Private _hoverNodeIndex As Integer = -1
        Private _pressedNodeIndex As Integer = -1
        ''' <summary>
        ''' Nodes as drawn by the last DrawNodes call, with their pixel rectangles. It starts empty,
        ''' so HitNodeIndex finds nothing before the first paint.
        ''' </summary>
        Private _lastNodes As PageNode() = Array.Empty(Of PageNode)()
        Private _lastLayoutPlan As DRAVOLIOPaginationLayoutPlan
        ''' <summary>
        ''' Direction used in the last paint, passed to the keyboard policy so arrow keys follow the
        ''' direction the user sees.
        ''' </summary>
        Private _lastRenderedRtl As Boolean
        ''' <summary>
        ''' Lets a second Dispose call return before it reaches MyBase.Dispose.
        ''' </summary>
        Private _disposedLocal As Boolean

        ''' <summary>
        ''' What activating a node does; None marks display-only nodes such as the ellipsis and the
        ''' compact "current / total" summary.
        ''' </summary>
        Private Enum PageNodeAction
            None = 0
            FirstPage
            PreviousPage
            PageNumber
            NextPage
            LastPage
        End Enum

        ''' <summary>
        ''' A value type: when DrawNodes assigns Rect it changes a copy, so only the copies stored
        ''' in _lastNodes carry real rectangles. Page is the target for navigation nodes, the number
        ''' for numbered nodes, 0 for an ellipsis and the current page for the summary.
        ''' </summary>
        Private Structure PageNode
            Friend Text As String
            Friend Action As PageNodeAction
            Friend Page As Integer
            Friend Enabled As Boolean
            Friend WidthPx As Single
            Friend Rect As SKRect
        End Structure

#End Region

#Region "Lifecycle"

        Public Sub New()

        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If _disposedLocal Then Return
            _disposedLocal = True

            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region "Public Surface"

        Public Event PageChanged As EventHandler

        ''' <summary>
        ''' Takes the current page first, but Configure takes the total first, so the arguments are
        ''' swapped in the call. Configure normalizes the total before clamping the current page
        ''' against it.
        ''' </summary>
        Public Shared Function Create(Optional ByVal currentPage As Integer = 1, Optional ByVal totalPages As Integer = 1) As DRAVOLIOPagination
            Dim control As New DRAVOLIOPagination()
            control.Configure(totalPages, currentPage)
            Return control
        End Function

        Public Property CurrentPage As Integer
            Get
                Return _currentPage
            End Get
            Set(value As Integer)
                ' Raises PageChanged only if the normalized value differs from the current page.
                SetCurrentPageInternal(value, raiseChanged:=True)
            End Set
        End Property

        Public Property TotalPages As Integer
            Get
                Return _totalPages
            End Get
            Set(value As Integer)
                ' Shrinking the total can also move the current page; SetTotalPagesInternal
                ' handles both in one update.
                SetTotalPagesInternal(value, raiseChanged:=True)
            End Set
        End Property

        Public Property PageWindow As Integer
            Get
                Return _pageWindow
            End Get
            Set(value As Integer)
                ' Normalized before the comparison, so a value that normalizes to the present
                ' window does nothing.
                Dim normalized As Integer = NormalizePageWindow(value)

                If _pageWindow <> normalized Then
                    _pageWindow = normalized
                    ' The window feeds MeasureDesiredWidthDip, so the host must re-measure as well
                    ' as repaint.
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPagination.PageWindow")
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public ReadOnly Property CanMovePrevious As Boolean
            Get
                Return _currentPage > 1
            End Get
        End Property

        Public ReadOnly Property CanMoveNext As Boolean
            Get
                Return _currentPage < _totalPages
            End Get
        End Property

        ''' <summary>
        ''' Unlike the setters, this resets pointer state, requests a layout refresh and repaints
        ''' even when nothing changed. PageChanged still fires only when the total or the current
        ''' page differs after normalization.
        ''' </summary>
        Public Function Configure(ByVal totalPages As Integer, Optional ByVal currentPage As Integer = 1) As DRAVOLIOPagination
            Dim normalizedTotal As Integer = NormalizeTotalPages(totalPages)
            Dim normalizedCurrent As Integer = NormalizeCurrentPage(currentPage, normalizedTotal)

            Dim changed As Boolean = _totalPages <> normalizedTotal OrElse _currentPage <> normalizedCurrent

            _totalPages = normalizedTotal
            _currentPage = normalizedCurrent
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPagination.Configure")
            InvalidateVisual()

            If changed Then RaisePageChangedSafe()

            Return Me
        End Function

        Public Function MoveFirst() As DRAVOLIOPagination
            SetCurrentPageInternal(1, raiseChanged:=True)
            Return Me
        End Function

        Public Function MovePrevious() As DRAVOLIOPagination
            ' Relies on normalization to keep the target in range; if page 0 normalizes back to
            ' the current page, nothing happens and no event fires.
            SetCurrentPageInternal(_currentPage - 1, raiseChanged:=True)
            Return Me
        End Function

        Public Function MoveNext() As DRAVOLIOPagination
            ' The same normalization handles a request past the last page.
            SetCurrentPageInternal(_currentPage + 1, raiseChanged:=True)
            Return Me
        End Function

        Public Function MoveLast() As DRAVOLIOPagination
            SetCurrentPageInternal(_totalPages, raiseChanged:=True)
            Return Me
        End Function

        Public Function WithPageWindow(ByVal pageWindow As Integer) As DRAVOLIOPagination
            Me.PageWindow = pageWindow
            Return Me
        End Function

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOPagination
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' This and GetMinLayoutSize run the full intrinsic measurement and each keep one field of
        ''' the result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desiredWidthDip As Single = MeasureDesiredWidthDip(resolvedContext)
            ' Desired width is clamped between PreferredMinWidthDip and PreferredMaxWidthDip.
            ' Height comes only from tokens, so page count never changes it.
            Dim defaultWidth As Single = Math.Max(PaginationTokens.PreferredMinWidthDip, Math.Min(PaginationTokens.PreferredMaxWidthDip, desiredWidthDip))

            ' The first size pairs the clamped width with HeightDip, and the third leaves the
            ' width unbounded at the same height; padding tokens form the inset.
            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(defaultWidth, PaginationTokens.HeightDip),
                New SKSize(PaginationTokens.MinWidthDip, PaginationTokens.MinHeightDip),
                New SKSize(Single.PositiveInfinity, PaginationTokens.HeightDip),
                intent,
                resolvedContext,
                True,
                False,
                New DRAVOLIOLayoutInset(PaginationTokens.PaddingHorizontalDip, PaginationTokens.PaddingVerticalDip, PaginationTokens.PaddingHorizontalDip, PaginationTokens.PaddingVerticalDip),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

#End Region

#Region "Layout"

        ''' <summary>
        ''' Width is estimated from tokens and page counts only, never from rendered text. The
        ''' estimate therefore depends on _totalPages and _pageWindow, but not on the current page.
        ''' </summary>
        Private Function MeasureDesiredWidthDip(ByVal context As DRAVOLIOSizeContext) As Single
            ' تقدير ثابت بالـ DIP: المعطلة على المنصة أن قياس النمط لا يمر عبر Visual Tree أو Renderer
            Const previousWidth As Single = 16.0F
            Const pageWidth As Single = PaginationTokens.NodeMinWidthDip
            Const gapWidth As Single = PaginationTokens.NodeGapDip

            ' Example with window 5: 3 pages gives max(5, min(3, 9)) = 5 slots, and 100 pages
            ' gives 9 slots. The width is then 16 + 9 × NodeMinWidthDip + 8 × NodeGapDip.
            Dim pageCount As Integer = Math.Max(5, Math.Min(_totalPages, _pageWindow + 4))
            Return previousWidth + (pageCount * pageWidth) + (Math.Max(0, pageCount - 1) * gapWidth)
        End Function

        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' With no measure context, the same fallback context that EnsureContext builds for
            ' Nothing is used.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

#End Region

#Region "Rendering"

        ''' <summary>
        ''' Paint order matters: plan, surface, content rectangle, nodes, then focus ring. DrawNodes
        ''' replaces _lastNodes, and DrawFocusRing and hit-testing then use the rectangles just
        ''' drawn.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas,
                                       ctx As JalriRexContext,
                                       pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim layoutPlan As DRAVOLIOPaginationLayoutPlan = DRAVOLIOPaginationLayoutPlan.Create(ctx, pixelBounds, Me.SizeIntent)
            ' Cached as the plan from the latest paint.
            _lastLayoutPlan = layoutPlan

            Dim dpi As Single = layoutPlan.Dpi
            ' Snapping can shrink the rectangle, so the size check is repeated after it.
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)

            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            DrawSurface(canvas, ctx, bounds, layoutPlan)

            Dim content As SKRect = New SKRect(
                bounds.Left + layoutPlan.PaddingHorizontalPx,
                bounds.Top + layoutPlan.PaddingVerticalPx,
                bounds.Right - layoutPlan.PaddingHorizontalPx,
                bounds.Bottom - layoutPlan.PaddingVerticalPx)

            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return

            Dim isRtl As Boolean = ResolveRightToLeft()
            ' Stored for OnKeyDown, so keyboard direction matches what was drawn.
            _lastRenderedRtl = isRtl

            Dim nodes As List(Of PageNode) = BuildRenderNodes(ctx, content.Width, layoutPlan, isRtl)
            DrawNodes(canvas, ctx, content, nodes, layoutPlan, isRtl)
            ' Must follow DrawNodes because it looks up the current page's rectangle in
            ' _lastNodes.
            DrawFocusRing(canvas, ctx, layoutPlan)
        End Sub

        ''' <summary>
        ''' Fills a rounded panel and strokes a muted border around the whole control.
        ''' </summary>
        Private Sub DrawSurface(ByVal canvas As SKCanvas,
                                ByVal ctx As JalriRexContext,
                                ByVal bounds As SKRect,
                                ByVal plan As DRAVOLIOPaginationLayoutPlan)
            If plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            ' Two DIPs larger than the node radius, scaled by dpi.
            Dim radius As Single = PixelSnap.SafeRadius(plan.NodeRadiusPx + (2.0F * dpi))

            Dim fill As SKColor = ResolvePanelColor(ctx).WithAlpha(PaginationTokens.SurfaceFillAlpha)
            Dim border As SKColor = ResolveMutedTextColor(ctx).WithAlpha(PaginationTokens.SurfaceBorderAlpha)

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = fill
            }
                canvas.DrawRoundRect(bounds, radius, radius, paint)
            End Using

            Dim insetRect As SKRect = bounds
            ' The inset equals half the stroke width for dpi of at least 1, so the stroke lies
            ' inside bounds. At dpi 1.5, for example, the inset is 0.75 and the stroke is 1.5.
            insetRect.Inflate(-0.5F * dpi, -0.5F * dpi)

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = border
            }
                canvas.DrawRoundRect(insetRect, radius, radius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Chooses the node list in order: compact when there is no plan or the plan collapses
        ''' nodes; otherwise the plan's preferred list, dropping to compact if that list is wider
        ''' than maxWidthPx.
        ''' </summary>
        Private Function BuildRenderNodes(ByVal ctx As JalriRexContext,
                                          ByVal maxWidthPx As Single,
                                          ByVal plan As DRAVOLIOPaginationLayoutPlan,
                                          ByVal isRtl As Boolean) As List(Of PageNode)
            If plan Is Nothing OrElse plan.CollapseNodes Then
                ' Without a plan, the dpi falls back to the context dpi, or 1 with no context,
                ' passed through SafeDpi.
                Return BuildCompactNodes(ctx, If(plan Is Nothing, PixelSnap.SafeDpi(If(ctx Is Nothing, 1.0F, ctx.Dpi)), plan.MetricDpi), isRtl, plan)
            End If

            Dim nodes As List(Of PageNode) = If(plan.PreferCompactNodes,
                BuildCompactNodes(ctx, plan.MetricDpi, isRtl, plan),
                BuildFullNodes(ctx, plan.MetricDpi, isRtl, plan))

            If CalculateNodesWidth(nodes, plan) <= maxWidthPx Then Return nodes
            ' The compact fallback is returned without checking whether it fits.
            Return BuildCompactNodes(ctx, plan.MetricDpi, isRtl, plan)
        End Function

        ''' <summary>
        ''' Builds «, previous, the visible pages with ellipses, next and ». The first and previous
        ''' nodes share CanMovePrevious, and next and » share CanMoveNext. Targets are clamped, so
        ''' even disabled nodes hold a valid page.
        ''' </summary>
        Private Function BuildFullNodes(ByVal ctx As JalriRexContext,
                                        ByVal dpi As Single,
                                        ByVal isRtl As Boolean,
                                        ByVal plan As DRAVOLIOPaginationLayoutPlan) As List(Of PageNode)
            Dim nodes As New List(Of PageNode)()

            nodes.Add(CreateNode("«", PageNodeAction.FirstPage, 1, CanMovePrevious, ctx, dpi, navigation:=True, plan:=plan))
            nodes.Add(CreateNode(ResolvePreviousText(isRtl), PageNodeAction.PreviousPage, Math.Max(1, _currentPage - 1), CanMovePrevious, ctx, dpi, navigation:=True, plan:=plan))

            For Each page As Integer In BuildVisiblePages()
                ' BuildVisiblePages uses 0 to mark a gap, which becomes a disabled ellipsis node.
                If page = 0 Then
                    nodes.Add(CreateNode("…", PageNodeAction.None, 0, False, ctx, dpi, navigation:=False, plan:=plan))
                Else
                    nodes.Add(CreateNode(page.ToString(CultureInfo.InvariantCulture), PageNodeAction.PageNumber, page, True, ctx, dpi, navigation:=False, plan:=plan))
                End If
            Next

            nodes.Add(CreateNode(ResolveNextText(isRtl), PageNodeAction.NextPage, Math.Min(_totalPages, _currentPage + 1), CanMoveNext, ctx, dpi, navigation:=True, plan:=plan))
            nodes.Add(CreateNode("»", PageNodeAction.LastPage, _totalPages, CanMoveNext, ctx, dpi, navigation:=True, plan:=plan))

            Return nodes
        End Function

        ''' <summary>
        ''' Builds previous, a "current / total" summary and next, so the width does not grow with
        ''' the page count.
        ''' </summary>
        Private Function BuildCompactNodes(ByVal ctx As JalriRexContext,
                                           ByVal dpi As Single,
                                           ByVal isRtl As Boolean,
                                           ByVal plan As DRAVOLIOPaginationLayoutPlan) As List(Of PageNode)
            Dim nodes As New List(Of PageNode)() From {
                CreateNode(ResolvePreviousText(isRtl), PageNodeAction.PreviousPage, Math.Max(1, _currentPage - 1), CanMovePrevious, ctx, dpi, navigation:=True, plan:=plan)
            }

            ' The summary is disabled with action None, so it cannot be hovered, pressed or
            ' clicked. No numbered node exists, so the focus ring is not drawn in this layout.
            nodes.Add(CreateNode(_currentPage.ToString(CultureInfo.InvariantCulture) & " / " & _totalPages.ToString(CultureInfo.InvariantCulture), PageNodeAction.None, _currentPage, False, ctx, dpi, navigation:=False, plan:=plan, minimumWidthPx:=(If(plan Is Nothing, PaginationTokens.SummaryNodeMinWidthDip * dpi, plan.SummaryNodeMinWidthPx))))

            nodes.Add(CreateNode(ResolveNextText(isRtl), PageNodeAction.NextPage, Math.Min(_totalPages, _currentPage + 1), CanMoveNext, ctx, dpi, navigation:=True, plan:=plan))

            Return nodes
        End Function

        ''' <summary>
        ''' Returns page numbers in display order, with 0 for each ellipsis; the first and last
        ''' pages are always included.
        ''' </summary>
        Private Function BuildVisiblePages() As List(Of Integer)
            Dim pages As New List(Of Integer)()

            ' Every page is listed when all fit. Example: window 5 with 7 pages gives 1 to 7.
            If _totalPages <= _pageWindow + 2 Then
                For page As Integer = 1 To _totalPages
                    pages.Add(page)
                Next

                Return pages
            End If

            ' The effective window is at least MinimumPageWindow. Example, window 5, 20 pages,
            ' current 10: half 2, start 8, end min(19, 12) = 12, giving 1, 0, 8–12, 0, 20.
            Dim half As Integer = Math.Max(PaginationTokens.MinimumPageWindow, _pageWindow) \ 2
            Dim start As Integer = Math.Max(2, _currentPage - half)
            Dim [end] As Integer = Math.Min(_totalPages - 1, start + Math.Max(PaginationTokens.MinimumPageWindow, _pageWindow) - 1)
            ' Recomputing start from end shifts the window back near the last page. Example,
            ' current 19: end 19, start max(2, 15) = 15, giving 1, 0, 15–19, 20 with no trailing
            ' ellipsis.
            start = Math.Max(2, [end] - Math.Max(PaginationTokens.MinimumPageWindow, _pageWindow) + 1)

            pages.Add(1)

            If start > 2 Then pages.Add(0)

            For page As Integer = start To [end]
                pages.Add(page)
            Next

            If [end] < _totalPages - 1 Then pages.Add(0)

            pages.Add(_totalPages)

            Return pages
        End Function

        ''' <summary>
        ''' Width is the largest of the base width, minimumWidthPx, and the measured text plus
        ''' padding on both sides. Example: 20 px of text with 6 px padding needs 32 px, if the base
        ''' width is smaller.
        ''' </summary>
        Private Function CreateNode(ByVal text As String,
                                    ByVal action As PageNodeAction,
                                    ByVal page As Integer,
                                    ByVal isEnabled As Boolean,
                                    ByVal ctx As JalriRexContext,
                                    ByVal dpi As Single,
                                    ByVal navigation As Boolean,
                                    ByVal plan As DRAVOLIOPaginationLayoutPlan,
                                    Optional ByVal minimumWidthPx As Single = 0.0F) As PageNode
            ' Navigation nodes use the navigation width, and the others the node minimum width.
            ' Without a plan, these come from DIP tokens times dpi.
            Dim width As Single = If(plan Is Nothing,
                (If(navigation, PaginationTokens.NavigationNodeWidthDip * dpi, PaginationTokens.NodeMinWidthDip * dpi)),
                (If(navigation, plan.NavigationNodeWidthPx, plan.NodeMinWidthPx)))

            Dim horizontalPadding As Single = If(plan Is Nothing, PaginationTokens.NodePaddingHorizontalDip * dpi, plan.NodePaddingHorizontalPx)
            width = Math.Max(width, minimumWidthPx)
            width = Math.Max(width, MeasureTextWidthPx(ctx, text) + (horizontalPadding * 2.0F))

            Return New PageNode() With {
                .Text = If(text, String.Empty),
                .Action = action,
                .Page = page,
                .Enabled = isEnabled,
                .WidthPx = width,
                .Rect = SKRect.Empty
            }
        End Function

        ''' <summary>
        ''' Sums node widths plus one gap between each adjacent pair. Example: widths 30, 60 and 30
        ''' with a 4 px gap give 128; with no plan, no gaps are added.
        ''' </summary>
        Private Shared Function CalculateNodesWidth(ByVal nodes As List(Of PageNode),
                                                    ByVal plan As DRAVOLIOPaginationLayoutPlan) As Single
            If nodes Is Nothing OrElse nodes.Count = 0 Then Return 0.0F

            Dim width As Single = 0.0F

            For index As Integer = 0 To nodes.Count - 1
                width += nodes(index).WidthPx
                If index < nodes.Count - 1 Then width += If(plan Is Nothing, 0.0F, plan.NodeGapPx)
            Next

            Return width
        End Function

        ''' <summary>
        ''' Places nodes in one row centered in content, draws each, and publishes the positioned
        ''' copies to _lastNodes. _lastNodes is cleared first, so an early return leaves nothing
        ''' hittable.
        ''' </summary>
        Private Sub DrawNodes(ByVal canvas As SKCanvas,
                              ByVal ctx As JalriRexContext,
                              ByVal content As SKRect,
                              ByVal nodes As List(Of PageNode),
                              ByVal plan As DRAVOLIOPaginationLayoutPlan,
                              ByVal isRtl As Boolean)
            _lastNodes = Array.Empty(Of PageNode)()
            If nodes Is Nothing OrElse nodes.Count = 0 Then Return

            Dim rendered As New List(Of PageNode)()

            If plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            Dim totalWidth As Single = CalculateNodesWidth(nodes, plan)
            ' Half the spare width is added as an offset. When the row is wider than content, the
            ' offset is 0 and the row starts at the leading edge.
            Dim startX As Single = If(isRtl, content.Right, content.Left + Math.Max(0.0F, (content.Width - totalWidth) * 0.5F))
            ' In right-to-left mode the row starts that same offset in from the right edge.
            If isRtl Then startX = content.Right - Math.Max(0.0F, (content.Width - totalWidth) * 0.5F)

            ' Right-to-left places the first list node rightmost and walks left, so « and previous
            ' appear on the right.
            If isRtl Then
                Dim x As Single = startX
                For index As Integer = 0 To nodes.Count - 1
                    Dim node As PageNode = nodes(index)
                    node.Rect = New SKRect(x - node.WidthPx, content.Top, x, content.Bottom)
                    ' rendered.Count equals the list index, so the hover and press indices compare
                    ' against the same positions stored in _lastNodes.
                    DrawNode(canvas, ctx, node, rendered.Count, plan)
                    rendered.Add(node)
                    x = node.Rect.Left - plan.NodeGapPx
                Next
            Else
                Dim x As Single = startX
                For index As Integer = 0 To nodes.Count - 1
                    Dim node As PageNode = nodes(index)
                    node.Rect = New SKRect(x, content.Top, x + node.WidthPx, content.Bottom)
                    DrawNode(canvas, ctx, node, rendered.Count, plan)
                    rendered.Add(node)
                    x = node.Rect.Right + plan.NodeGapPx
                Next
            End If

            ' Hit-testing and the focus ring read these stored copies, not the original list.
            _lastNodes = rendered.ToArray()
        End Sub

        Private Sub DrawNode(ByVal canvas As SKCanvas,
                             ByVal ctx As JalriRexContext,
                             ByVal node As PageNode,
                             ByVal nodeIndex As Integer,
                             ByVal plan As DRAVOLIOPaginationLayoutPlan)
            If node.Rect.Width <= 1.0F OrElse node.Rect.Height <= 1.0F Then Return
            If plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            Dim bounds As SKRect = PixelSnap.SnapRect(node.Rect, dpi)
            ' The current page is highlighted regardless of pointer state. Hover and press apply
            ' only to enabled nodes.
            Dim isCurrent As Boolean = node.Action = PageNodeAction.PageNumber AndAlso node.Page = _currentPage
            Dim isHovered As Boolean = node.Enabled AndAlso nodeIndex = _hoverNodeIndex
            Dim isPressed As Boolean = node.Enabled AndAlso nodeIndex = _pressedNodeIndex
            Dim radius As Single = PixelSnap.SafeRadius(plan.NodeRadiusPx)
            Dim fillAlpha As Byte = 0
            Dim accent As SKColor = ResolveAccentColor(ctx)

            ' Fill priority is current, then pressed, then hovered; with none of these the node
            ' has no fill.
            If isCurrent Then
                fillAlpha = PaginationTokens.NodeSelectedAlpha
            ElseIf isPressed Then
                fillAlpha = PaginationTokens.NodePressedAlpha
            ElseIf isHovered Then
                fillAlpha = PaginationTokens.NodeHoverAlpha
            End If

            If fillAlpha > 0 Then
                Using paint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(fillAlpha)
                }
                    canvas.DrawRoundRect(bounds, radius, radius, paint)
                End Using
            End If

            Dim textRect As SKRect = New SKRect(
                bounds.Left + plan.NodePaddingHorizontalPx,
                bounds.Top,
                bounds.Right - plan.NodePaddingHorizontalPx,
                bounds.Bottom)
            ' Text is skipped when padding leaves no usable width.
            If textRect.Width <= 1.0F Then Return

            Dim textColor As SKColor = ResolveNodeTextColor(ctx, isCurrent, node.Enabled)

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                node.Text,
                textRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                textColor,
                TypographyTextPrimitives.TextAlign.Center,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Outlines the numbered node of the current page when the control has keyboard focus. If
        ''' that page is hidden behind an ellipsis, or the compact layout is shown, no node matches
        ''' and nothing is drawn.
        ''' </summary>
        Private Sub DrawFocusRing(ByVal canvas As SKCanvas,
                                  ByVal ctx As JalriRexContext,
                                  ByVal plan As DRAVOLIOPaginationLayoutPlan)
            If plan Is Nothing Then Return
            If Not HasKeyboardFocus OrElse _lastNodes Is Nothing OrElse _lastNodes.Length = 0 Then Return

            Dim dpi As Single = plan.Dpi
            Dim i As Integer
            For i = 0 To _lastNodes.Length - 1
                If _lastNodes(i).Enabled AndAlso _
                   _lastNodes(i).Action = PageNodeAction.PageNumber AndAlso _
                   _lastNodes(i).Page = _currentPage Then

                    Dim rect As SKRect = PixelSnap.SnapRect(_lastNodes(i).Rect, dpi)
                    ' The ring is pushed outward, and its radius grows by the same amount so the
                    ' corners stay concentric with the node.
                    rect.Inflate(plan.FocusInflatePx, plan.FocusInflatePx)
                    Dim radius As Single = PixelSnap.SafeRadius(plan.NodeRadiusPx + plan.FocusInflatePx)

                    Using paint As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = plan.FocusStrokePx,
                        .Color = ResolveAccentColor(ctx).WithAlpha(PaginationTokens.FocusAlpha)
                    }
                        canvas.DrawRoundRect(rect, radius, radius, paint)
                    End Using

                    Exit For
                End If
            Next
        End Sub

#End Region

#Region "Interaction"

        ''' <summary>
        ''' Repaints only when the hovered node changes, not on every move.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim index As Integer = HitNodeIndex(ptPx)
            If index <> _hoverNodeIndex Then
                _hoverNodeIndex = index
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the button code &H100000 is handled; any other button returns False so the
            ' event is not consumed.
            If button <> &H100000 Then Return False

            Dim index As Integer = HitNodeIndex(ptPx)
            ' Presses on empty space or disabled nodes are not consumed.
            If index < 0 Then Return False

            RequestFocus()
            _pressedNodeIndex = index
            _hoverNodeIndex = index
            InvalidateVisual()

            Return True
        End Function

        ''' <summary>
        ''' A click is a press and release over the same node index. A release elsewhere cancels the
        ''' press but is still consumed because this control owned the press.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> &H100000 Then Return False

            Dim pressed As Integer = _pressedNodeIndex
            _pressedNodeIndex = -1

            Dim currentIndex As Integer = HitNodeIndex(ptPx)

            If pressed >= 0 AndAlso pressed = currentIndex Then
                ' The index refers to the _lastNodes from the paint seen at press time;
                ' ActivateNode then changes the page through the normal setters.
                ActivateNode(_lastNodes(pressed))
                InvalidateVisual()
                Return True
            End If

            If pressed >= 0 Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' Repaints only if some pointer highlight was actually showing.
            If _hoverNodeIndex <> -1 OrElse _pressedNodeIndex <> -1 Then
                ResetPointerState()
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ' A cancelled gesture or lost host focus drops any pending press, so a later release
            ' cannot activate a node.
            ResetPointerState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The policy maps the six navigation keys to a target page using the last rendered
        ''' direction, so Left and Right follow what is on screen.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            Select Case keyCode
                Case Keys.Home,
                     Keys.End,
                     Keys.PageUp,
                     Keys.PageDown,
                     Keys.Left,
                     Keys.Right
                    SetCurrentPageInternal(DRAVOLIOPaginationNavigationPolicy.ResolveKeyboardPage(keyCode, _currentPage, _totalPages, _lastRenderedRtl), raiseChanged:=True)
                    ' Returns True even when the page does not change, such as Home on page 1.
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' With a single page there is nothing to navigate, so the control takes no keyboard
            ' focus.
            Return Visible AndAlso Enabled AndAlso _totalPages > 1
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        ''' <summary>
        ''' Disabled nodes do nothing. Action None, used by the ellipsis and summary, matches no
        ''' case and is ignored.
        ''' </summary>
        Private Sub ActivateNode(ByVal node As PageNode)
            If Not node.Enabled Then Return

            Select Case node.Action
                Case PageNodeAction.FirstPage
                    MoveFirst()
                Case PageNodeAction.PreviousPage
                    MovePrevious()
                Case PageNodeAction.PageNumber
                    SetCurrentPageInternal(node.Page, raiseChanged:=True)
                Case PageNodeAction.NextPage
                    MoveNext()
                Case PageNodeAction.LastPage
                    MoveLast()
            End Select
        End Sub

        ''' <summary>
        ''' Returns the first enabled node whose last painted rectangle contains the point, or -1.
        ''' Disabled nodes can never be hovered or pressed.
        ''' </summary>
        Private Function HitNodeIndex(ByVal ptPx As SKPoint) As Integer
            If _lastNodes Is Nothing Then Return -1

            For index As Integer = 0 To _lastNodes.Length - 1
                If _lastNodes(index).Enabled AndAlso _lastNodes(index).Rect.Contains(ptPx.X, ptPx.Y) Then Return index
            Next

            Return -1
        End Function

#End Region

#Region "State Management"

        ''' <summary>
        ''' The current page is renormalized against the new total, so one call can change both
        ''' values. It returns early if neither changes, and otherwise needs a layout refresh
        ''' because the desired width depends on the total.
        ''' </summary>
        Private Sub SetTotalPagesInternal(ByVal value As Integer, ByVal raiseChanged As Boolean)
            Dim normalizedTotal As Integer = NormalizeTotalPages(value)
            Dim normalizedCurrent As Integer = NormalizeCurrentPage(_currentPage, normalizedTotal)
            Dim changed As Boolean = _totalPages <> normalizedTotal OrElse _currentPage <> normalizedCurrent

            If Not changed Then Return

            _totalPages = normalizedTotal
            _currentPage = normalizedCurrent
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPagination.TotalPages")
            InvalidateVisual()

            If raiseChanged Then RaisePageChangedSafe()
        End Sub

        ''' <summary>
        ''' There is no layout refresh because MeasureDesiredWidthDip ignores the current page; a
        ''' repaint is enough.
        ''' </summary>
        Private Sub SetCurrentPageInternal(ByVal value As Integer, ByVal raiseChanged As Boolean)
            Dim normalizedCurrent As Integer = NormalizeCurrentPage(value, _totalPages)
            If _currentPage = normalizedCurrent Then Return

            _currentPage = normalizedCurrent
            ' Pointer indices refer to the old layout, so they are cleared before the repaint.
            ResetPointerState()
            InvalidateVisual()

            If raiseChanged Then RaisePageChangedSafe()
        End Sub

        Private Sub ResetPointerState()
            _hoverNodeIndex = -1
            _pressedNodeIndex = -1
        End Sub

        ''' <summary>
        ''' These wrappers forward to DRAVOLIOPaginationNavigationPolicy, which also resolves
        ''' keyboard targets.
        ''' </summary>
        Private Shared Function NormalizeTotalPages(ByVal value As Integer) As Integer
            Return DRAVOLIOPaginationNavigationPolicy.NormalizeTotalPages(value)
        End Function

        Private Shared Function NormalizeCurrentPage(ByVal value As Integer, ByVal totalPageCount As Integer) As Integer
            Return DRAVOLIOPaginationNavigationPolicy.NormalizeCurrentPage(value, totalPageCount)
        End Function

        Private Shared Function NormalizePageWindow(ByVal value As Integer) As Integer
            Return DRAVOLIOPaginationNavigationPolicy.NormalizePageWindow(value)
        End Function

        ''' <summary>
        ''' Shared and argument-free, so every instance gets the same direction from the policy.
        ''' </summary>
        Private Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOPaginationNavigationPolicy.ResolveRightToLeft()
        End Function

        Private Shared Function ResolvePreviousText(ByVal isRtl As Boolean) As String
            Return DRAVOLIOPaginationNavigationPolicy.ResolvePreviousText(isRtl)
        End Function

        Private Shared Function ResolveNextText(ByVal isRtl As Boolean) As String
            Return DRAVOLIOPaginationNavigationPolicy.ResolveNextText(isRtl)
        End Function

#End Region

#Region "Resolvers"

        ''' <summary>
        ''' With no typography or paint, it falls back to 7 px per character, at least 1; "12" gives
        ''' 14. Otherwise it measures shaped text in the Small style.
        ''' </summary>
        Private Function MeasureTextWidthPx(ByVal ctx As JalriRexContext,
                                            ByVal text As String) As Single
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return Math.Max(1.0F, (If(text, String.Empty)).Length * 7.0F)

            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolvePrimaryTextColor(ctx))
            If paint Is Nothing Then Return Math.Max(1.0F, (If(text, String.Empty)).Length * 7.0F)

            Return Math.Max(1.0F, DRAVOLIOShapedText.MeasureWidth(If(text, String.Empty), paint))
        End Function

        Private Shared Function ResolvePrimaryTextColor(ByVal ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText
            Return ZenleNor.Values.Color.Text.Primary
        End Function

        Private Shared Function ResolveMutedTextColor(ByVal ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.MutedText
            Return SKColors.Gray
        End Function

        Private Shared Function ResolvePanelColor(ByVal ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then Return ctx.SurfaceTheme.SurfaceMid
            Return SKColors.White
        End Function

        ''' <summary>
        ''' Fallback order: brand primary, then the semantic info color, then DodgerBlue when no
        ''' theme is available.
        ''' </summary>
        Private Shared Function ResolveAccentColor(ByVal ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return SKColors.DodgerBlue
        End Function

        ''' <summary>
        ''' Priority: no context gives gray, disabled gives muted with reduced alpha, current gives
        ''' white, and everything else gives primary text.
        ''' </summary>
        Private Shared Function ResolveNodeTextColor(ByVal ctx As JalriRexContext,
                                                     ByVal active As Boolean,
                                                     ByVal isEnabled As Boolean) As SKColor
            If ctx Is Nothing Then Return SKColors.Gray
            If Not isEnabled Then Return ResolveMutedTextColor(ctx).WithAlpha(PaginationTokens.DisabledTextAlpha)
            If active Then Return SKColors.White.WithAlpha(PaginationTokens.NodeSelectedTextAlpha)
            Return ResolvePrimaryTextColor(ctx).WithAlpha(PaginationTokens.TextAlpha)
        End Function

        ''' <summary>
        ''' State is already updated when this runs. Any exception from a subscriber goes to the
        ''' silencer instead of escaping the input or setter path that raised it.
        ''' </summary>
        Private Sub RaisePageChangedSafe()
            Try
                RaiseEvent PageChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOPagination.PageChanged", "RaisePageChangedSafe")
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' يحدد المنشئ الآمن ضمن manifest الجاهزية الخاص بـ Pagination دون أن يختار التطبيق طريقة البناء داخل الحالة أو ضمن dependencies.
        ''' يضمن أن قراءة الجاهزية لا ترفع إلى واجهة public أو أن تصبح متطلبات الصيانة شرطًا لتشغيل الشاشة.
        ''' </summary>
        Friend Shared Function CreatePaginationReadinessManifest() As DRAVOLIOPaginationReadinessManifest
            ' Returns a new manifest from CreateCurrent; being Shared, it reads no state of any
            ' control instance.
            Return DRAVOLIOPaginationReadinessManifest.CreateCurrent()
        End Function

    End Class

End Namespace
