' Lays out child items in horizontal and vertical stacks, wraps content in a vertical scroll
' viewport, and provides a spacer, a factory and a label/value details row built from those nodes.
' The stack nodes share one pattern. Measure adds up the children's preferred sizes and margins
' along the main axis and takes the largest size across it. Arrange hands the main axis to
' DRAVOLIOLayoutAxisAllocator and then places each child on the cross axis through base-class
' helpers. The scroll node caches its content's measured size in Measure and reads that cache in
' Arrange, so Measure must run first. Arrange then shifts the content by the keyed scroll offset,
' clips every placement to the viewport and reports a scroll request.
' DRAVOLIODetailsRow.ToLayoutItem builds its row only through the DRAVOLIOComposition factory
' methods.
Imports System.ComponentModel
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Composition

    ''' <summary>
    ''' Stacks visible children left to right; height is the cross axis.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOHorizontalLayoutNode
        Inherits DRAVOLIOLayoutNodeBase

        ''' <summary>
        ''' All settings go to the base node. When no alignment is given, children stretch to the
        ''' full content height.
        ''' </summary>
        Friend Sub New(children As IEnumerable(Of DRAVOLIOLayoutItem), Optional spacing As Single = 0.0F, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional defaultAlignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch)
            MyBase.New(children, spacing, padding, defaultAlignment)
        End Sub

        Public Overrides Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize
            ' A missing context is replaced by one with an empty available size and no integration
            ' context or diagnostics, so validation and child measuring still run.
            If context Is Nothing Then
                context = New DRAVOLIOLayoutMeasureContext(SKSize.Empty, CType(Nothing, JalriRexContext), CType(Nothing, DRAVOLIOLayoutDiagnosticBag))
            End If

            ValidateCommon(context, "DRAVOLIOHorizontalLayoutNode")

            ' Children are offered the available size minus this node's padding, never less than
            ' zero on either axis.
            Dim contentAvailable As New SKSize(Math.Max(0.0F, FiniteOrZero(context.AvailableSize.Width) - Padding.Horizontal),
                                              Math.Max(0.0F, FiniteOrZero(context.AvailableSize.Height) - Padding.Vertical))
            Dim total As Single = 0.0F
            Dim maxHeight As Single = 0.0F
            Dim visibleCount = 0

            ' Null children and children that are not visible for layout are skipped, so they add
            ' no width, no margin and no spacing.
            For Each child In Items
                If child Is Nothing OrElse Not child.IsVisibleForLayout Then Continue For
                Dim preferred As SKSize = ChildPreferredSize(child, contentAvailable, context)
                ' Widths add up along the row, each with its left and right margins.
                total += preferred.Width + child.Margin.Horizontal
                ' The row is as tall as its tallest child, counting that child's vertical margins.
                maxHeight = Math.Max(maxHeight, preferred.Height + child.Margin.Vertical)
                visibleCount += 1
            Next

            ' Spacing goes only between visible children. For example, widths 40, 60 and 20 with
            ' no margins and spacing 8 give 120 + 2 × 8 = 136, before padding is added.
            If visibleCount > 1 Then total += Spacing * (visibleCount - 1)
            ' The result is the content size plus padding and is not clamped to the available
            ' size, so a parent may receive more than it offered.
            Return New SKSize(total + Padding.Horizontal, maxHeight + Padding.Vertical)
        End Function

        Public Overrides Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
            Dim result As New DRAVOLIOLayoutArrangeResult()
            ' An empty result means no placements. This covers a missing context and empty bounds.
            If context Is Nothing OrElse context.BoundsLogical.IsEmpty Then Return result

            ' Padding is removed before anything is placed; if nothing is left, nothing is
            ' arranged.
            Dim contentRect As SKRect = ResolveContentRect(context.BoundsLogical, Padding)
            If contentRect.IsEmpty Then Return result
            Dim visibleItems As List(Of DRAVOLIOLayoutItem) = CollectVisibleItems(Items)
            If visibleItems.Count = 0 Then Return result

            Dim arrangeSize As New SKSize(contentRect.Width, contentRect.Height)
            ' Preferred sizes are measured again against the arranged content size rather than the
            ' earlier Measure input, so a child's height can follow the width it actually
            ' receives.
            Dim measureContext As New DRAVOLIOLayoutMeasureContext(arrangeSize, context.IntegrationContext, context.Diagnostics)
            ' The allocator gets one entry per visible child for the horizontal axis (False), the
            ' content width to share and the spacing between items. It returns each child's
            ' assigned width and margins in order.
            Dim allocations = DRAVOLIOLayoutAxisAllocator.Allocate(
                BuildStackAxisAllocations(visibleItems, arrangeSize, measureContext, False, contentRect.Width),
                contentRect.Width,
                Spacing)
            ' Placement runs as a cursor that moves left to right from the content's left edge.
            Dim currentX As Single = contentRect.Left

            For Each allocation In allocations
                Dim item As DRAVOLIOLayoutItem = allocation.Item
                ' The leading margin is added before the child so it pushes the child away from
                ' the previous one.
                currentX += allocation.MarginBefore
                ' The assigned width is cut to whatever fits before the right edge, after
                ' reserving the trailing margin. For example, with Right 200, the cursor at 180,
                ' MarginAfter 4 and AssignedPrimary 50, the width becomes min(50, 16) = 16. A
                ' child beyond the edge gets 0.
                Dim assignedWidth As Single = Math.Max(0.0F, Math.Min(allocation.AssignedPrimary, Math.Max(0.0F, contentRect.Right - currentX - allocation.MarginAfter)))
                Dim preferred As SKSize = ChildPreferredSize(item, arrangeSize, measureContext)
                ' The cross-axis slot is the full content height minus the child's top and bottom
                ' margins.
                Dim targetHeight As Single = Math.Max(0.0F, contentRect.Height - item.Margin.Vertical)
                Dim itemAlignment As DRAVOLIOLayoutAlignment = EffectiveAlignment(item)
                ' Whether the child fills the slot height depends on its height policy, its
                ' effective alignment and whether it reports that it can grow in height at this
                ' size.
                Dim fillCross As Boolean = ShouldFillCrossAxis(item.HeightPolicy,
                                                               itemAlignment,
                                                               ChildCanGrowHeight(item, arrangeSize, measureContext))
                ' The cross length is either the slot height (when filling) or a length taken from
                ' the child's preferred height under its height policy.
                Dim crossLength As Single = ResolveCrossAxisLength(item.HeightPolicy, preferred.Height, targetHeight, fillCross)
                ' The child's top starts below its top margin. The last argument (False) tells the
                ' shared helper that height is the cross axis.
                Dim bounds As SKRect = ResolveCompositionStackCrossBounds(contentRect.Top + item.Margin.Top,
                                                                          currentX,
                                                                          targetHeight,
                                                                          assignedWidth,
                                                                          crossLength,
                                                                          itemAlignment,
                                                                          fillCross,
                                                                          False)

                ArrangeChild(item, bounds, context, result)
                ' The cursor moves past the child, its trailing margin and one spacing gap. The
                ' allocator is expected to have left room for these gaps.
                currentX += assignedWidth + allocation.MarginAfter + Spacing
            Next

            Return result
        End Function

    End Class

    ''' <summary>
    ''' Stacks visible children top to bottom; width is the cross axis. This mirrors the horizontal
    ''' node with the axes swapped.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOVerticalLayoutNode
        Inherits DRAVOLIOLayoutNodeBase

        Friend Sub New(children As IEnumerable(Of DRAVOLIOLayoutItem), Optional spacing As Single = 0.0F, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional defaultAlignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch)
            MyBase.New(children, spacing, padding, defaultAlignment)
        End Sub

        Public Overrides Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize
            If context Is Nothing Then
                ' A missing context is replaced with an empty one, so validation still runs and
                ' children are measured against zero space.
                context = New DRAVOLIOLayoutMeasureContext(SKSize.Empty, CType(Nothing, JalriRexContext), CType(Nothing, DRAVOLIOLayoutDiagnosticBag))
            End If

            ValidateCommon(context, "DRAVOLIOVerticalLayoutNode")

            ' Children are offered the available size minus padding, clamped at zero.
            Dim contentAvailable As New SKSize(Math.Max(0.0F, FiniteOrZero(context.AvailableSize.Width) - Padding.Horizontal),
                                              Math.Max(0.0F, FiniteOrZero(context.AvailableSize.Height) - Padding.Vertical))
            Dim maxWidth As Single = 0.0F
            Dim total As Single = 0.0F
            Dim visibleCount = 0

            ' Null or layout-invisible children add neither height, margin nor spacing.
            For Each child In Items
                If child Is Nothing OrElse Not child.IsVisibleForLayout Then Continue For
                Dim preferred As SKSize = ChildPreferredSize(child, contentAvailable, context)
                ' The column is as wide as its widest child plus that child's horizontal margins.
                maxWidth = Math.Max(maxWidth, preferred.Width + child.Margin.Horizontal)
                ' Heights add up down the column, margins included.
                total += preferred.Height + child.Margin.Vertical
                visibleCount += 1
            Next

            ' For example, children 30 and 50 tall with top and bottom margins of 4 each and
            ' spacing 10 give 38 + 58 + 10 = 106 before padding.
            If visibleCount > 1 Then total += Spacing * (visibleCount - 1)
            Return New SKSize(maxWidth + Padding.Horizontal, total + Padding.Vertical)
        End Function

        Public Overrides Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
            Dim result As New DRAVOLIOLayoutArrangeResult()
            ' Missing context or empty bounds produce no placements.
            If context Is Nothing OrElse context.BoundsLogical.IsEmpty Then Return result

            Dim contentRect As SKRect = ResolveContentRect(context.BoundsLogical, Padding)
            If contentRect.IsEmpty Then Return result
            Dim visibleItems As List(Of DRAVOLIOLayoutItem) = CollectVisibleItems(Items)
            If visibleItems.Count = 0 Then Return result

            ' Children are measured again at the real content size during arrange, not at the size
            ' Measure was given.
            Dim arrangeSize As New SKSize(contentRect.Width, contentRect.Height)
            Dim measureContext As New DRAVOLIOLayoutMeasureContext(arrangeSize, context.IntegrationContext, context.Diagnostics)
            ' True marks the vertical axis for the allocation entries. The allocator shares the
            ' content height minus gaps among the children.
            Dim allocations = DRAVOLIOLayoutAxisAllocator.Allocate(
                BuildStackAxisAllocations(visibleItems, arrangeSize, measureContext, True, contentRect.Height),
                contentRect.Height,
                Spacing)
            Dim currentY As Single = contentRect.Top

            For Each allocation In allocations
                Dim item As DRAVOLIOLayoutItem = allocation.Item
                currentY += allocation.MarginBefore
                ' The assigned height is cut to the room left above the bottom edge after the
                ' trailing margin. For example, Bottom 300, the cursor at 290, MarginAfter 0 and
                ' AssignedPrimary 40 give 10.
                Dim assignedHeight As Single = Math.Max(0.0F, Math.Min(allocation.AssignedPrimary, Math.Max(0.0F, contentRect.Bottom - currentY - allocation.MarginAfter)))
                Dim preferred As SKSize = ChildPreferredSize(item, arrangeSize, measureContext)
                ' The cross slot is the content width minus the child's left and right margins.
                Dim targetWidth As Single = Math.Max(0.0F, contentRect.Width - item.Margin.Horizontal)
                Dim itemAlignment As DRAVOLIOLayoutAlignment = EffectiveAlignment(item)
                ' Filling across follows the width policy, the alignment and whether the child can
                ' grow wider at this size.
                Dim fillCross As Boolean = ShouldFillCrossAxis(item.WidthPolicy,
                                                               itemAlignment,
                                                               ChildCanGrowWidth(item, arrangeSize, measureContext))
                Dim crossLength As Single = ResolveCrossAxisLength(item.WidthPolicy, preferred.Width, targetWidth, fillCross)
                ' The child's left edge starts after its left margin. True tells the shared helper
                ' that width is the cross axis.
                Dim bounds As SKRect = ResolveCompositionStackCrossBounds(contentRect.Left + item.Margin.Left,
                                                                          currentY,
                                                                          targetWidth,
                                                                          assignedHeight,
                                                                          crossLength,
                                                                          itemAlignment,
                                                                          fillCross,
                                                                          True)

                ArrangeChild(item, bounds, context, result)
                ' The cursor moves down past the child, its trailing margin and one spacing gap.
                currentY += assignedHeight + allocation.MarginAfter + Spacing
            Next

            Return result
        End Function

    End Class

    ''' <summary>
    ''' Wraps a single content node in a vertically scrolling viewport inside padding. The scroll
    ''' position is looked up by key from the arrange context.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVerticalScrollLayoutNode
        Implements IMASLayoutNode

        ''' <summary>
        ''' This is the only child. The constructor rejects Nothing for it.
        ''' </summary>
        Private ReadOnly _content As IMASLayoutNode
        ''' <summary>
        ''' The trimmed key, or the default key, under which the scroll offset is read and the
        ''' scroll request is reported.
        ''' </summary>
        Private ReadOnly _scrollKey As String
        ''' <summary>
        ''' Zero means no cap; any positive finite value caps the content width, and the content is
        ''' centred.
        ''' </summary>
        Private ReadOnly _maxContentWidth As Single
        Private ReadOnly _padding As DRAVOLIOLayoutThickness

        ''' <summary>
        ''' Diagnostic code reported when a large content surface is arranged in full instead of
        ''' being virtualized.
        ''' </summary>
        Friend Const NonVirtualizedScrollScalabilityWarningCode As String = "DRAVOLIOLayout.ScrollNonVirtualizedContent"

        ''' <summary>
        ''' A warning needs at least 128 placements, or at least 64 placements outside the viewport,
        ''' and only when the content actually overflows.
        ''' </summary>
        Private Const ScalabilityPlacementWarningThreshold As Integer = 128
        Private Const ScalabilityOffscreenWarningThreshold As Integer = 64

        ''' <summary>
        ''' Written only by Measure and read by Arrange. This cached state makes
        ''' Measure-then-Arrange the required order.
        ''' </summary>
        Private _lastMeasuredContentSize As SKSize = SKSize.Empty
        Private _hasMeasuredContent As Boolean

        ''' <summary>
        ''' A blank key falls back to a default. A NaN, infinite, zero or negative maximum width
        ''' turns into 0 (uncapped).
        ''' </summary>
        Friend Sub New(content As IMASLayoutNode, scrollKey As String, Optional maxContentWidth As Single = 0.0F, Optional padding As DRAVOLIOLayoutThickness = Nothing)
            If content Is Nothing Then
                Throw New ArgumentNullException(NameOf(content))
            End If

            _content = content
            _scrollKey = NormalizeKey(scrollKey)
            _maxContentWidth = If(IsFinitePositive(maxContentWidth), maxContentWidth, 0.0F)
            _padding = padding
        End Sub

        ''' <summary>
        ''' Measures the content at unbounded height for its natural height, but always returns the
        ''' whole available size to the parent. A missing context returns an empty size and leaves
        ''' the cached content size unchanged.
        ''' </summary>
        Public Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutNode.Measure
            If context Is Nothing Then
                Return SKSize.Empty
            End If

            Dim availableWidth As Single = SafeSize(context.AvailableSize.Width)
            Dim availableHeight As Single = SafeSize(context.AvailableSize.Height)
            ' Measure in the same padded area that Arrange uses.
            Dim innerLeft, innerTop, innerRight, innerBottom As Single
            ' The same padding rule as Arrange, including the defaults used when every side is
            ' zero.
            ResolvePadding(innerLeft, innerTop, innerRight, innerBottom)
            Dim paddedWidth As Single = SafeSize(availableWidth - innerLeft - innerRight)
            Dim paddedHeight As Single = SafeSize(availableHeight - innerTop - innerBottom)
            ' The content width is the padded width, capped by the maximum content width when one
            ' is set.
            Dim contentWidth As Single = ResolveContentWidth(paddedWidth)
            ' Unbounded height lets the content report its full height, which later sets the
            ' scroll range.
            Dim contentMeasureSize As New SKSize(contentWidth, Single.PositiveInfinity)
            _lastMeasuredContentSize = _content.Measure(New DRAVOLIOLayoutMeasureContext(contentMeasureSize, context.IntegrationContext, context.Diagnostics))
            ' When the content overflows, Arrange reserves 13 units for the scrollbar, so measure again at that width.
            If SafeSize(_lastMeasuredContentSize.Height) > paddedHeight + 0.5F Then
                ' The content overflows when it is more than 0.5 taller than the padded height.
                ' Arrange uses the same 0.5 tolerance, so both agree on whether the gutter is
                ' reserved and the width measured here matches the width arranged.
                contentMeasureSize = New SKSize(ResolveContentWidth(Math.Max(0.0F, paddedWidth - DRAVOLIOCompositionScrollState.ScrollbarGutterLogical)), Single.PositiveInfinity)
                _lastMeasuredContentSize = _content.Measure(New DRAVOLIOLayoutMeasureContext(contentMeasureSize, context.IntegrationContext, context.Diagnostics))
            End If
            ' Marks the cache valid so Arrange does not fall back to the viewport height.
            _hasMeasuredContent = True
            ' The scroll node claims all offered space; the content's real height stays inside the
            ' cache.
            Return New SKSize(availableWidth, availableHeight)
        End Function

        ''' <summary>
        ''' Reads the four padding sides through SafeValue. When no side is positive, it uses 24 for
        ''' left, top and right and 32 for bottom. For example, padding None gives 24/24/24/32,
        ''' while a padding with only Top 8 stays 0/8/0/0.
        ''' </summary>
        Private Sub ResolvePadding(ByRef innerLeft As Single, ByRef innerTop As Single, ByRef innerRight As Single, ByRef innerBottom As Single)
            innerLeft = DRAVOLIOLayoutThickness.SafeValue(_padding.Left)
            innerTop = DRAVOLIOLayoutThickness.SafeValue(_padding.Top)
            innerRight = DRAVOLIOLayoutThickness.SafeValue(_padding.Right)
            innerBottom = DRAVOLIOLayoutThickness.SafeValue(_padding.Bottom)
            If innerLeft <= 0.0F AndAlso innerRight <= 0.0F AndAlso innerTop <= 0.0F AndAlso innerBottom <= 0.0F Then
                innerLeft = 24.0F
                innerTop = 24.0F
                innerRight = 24.0F
                innerBottom = 32.0F
            End If
        End Sub

        Public Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult Implements IMASLayoutNode.Arrange
            Dim result As New DRAVOLIOLayoutArrangeResult()
            If context Is Nothing Then
                Return result
            End If

            Dim bounds As SKRect = context.BoundsLogical
            ' Bounds of one unit or less still report a scroll request, with an empty viewport and
            ' zero heights. The consumer of that request therefore still receives an update for
            ' this key even when nothing is arranged.
            If bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                AddScrollRequest(result, SKRect.Empty, 0.0F, 0.0F)
                Return result
            End If

            Dim innerLeft, innerTop, innerRight, innerBottom As Single
            ResolvePadding(innerLeft, innerTop, innerRight, innerBottom)

            ' The viewport is the bounds inset by padding. For example, bounds 0,0,400,300 with
            ' default padding give 24,24,376,268.
            Dim viewportRect As New SKRect(bounds.Left + innerLeft,
                                           bounds.Top + innerTop,
                                           bounds.Right - innerRight,
                                           bounds.Bottom - innerBottom)
            If viewportRect.IsEmpty OrElse viewportRect.Width <= 1.0F OrElse viewportRect.Height <= 1.0F Then
                AddScrollRequest(result, SKRect.Empty, 0.0F, 0.0F)
                Return result
            End If

            Dim measuredContentHeight As Single = SafeSize(_lastMeasuredContentSize.Height)
            ' Without a valid Measure, or with zero content height, the viewport height is used as
            ' the content height. That means no scroll range and no gutter; a warning is added
            ' when diagnostics exist.
            If Not _hasMeasuredContent OrElse measuredContentHeight <= 0.0F Then
                If context.Diagnostics IsNot Nothing Then
                    context.Diagnostics.AddWarning(
                        "DRAVOLIOLayout.ScrollArrangeWithoutMeasure",
                        "DRAVOLIOVerticalScrollLayoutNode.Arrange was called before a valid Measure result was available.",
                        "Arrange did not call Measure. It used the viewport height as a safe fallback content height.")
                End If
                measuredContentHeight = viewportRect.Height
            End If

            ' The 0.5 tolerance keeps rounding noise from creating a scroll range or a gutter.
            Dim scrollRangeRequested As Boolean = measuredContentHeight > viewportRect.Height + 0.5F
            Dim contentViewportRect As SKRect = viewportRect
            If scrollRangeRequested Then
                ' The gutter is taken from the right side only, and Right is clamped so it never
                ' passes Left.
                contentViewportRect.Right = Math.Max(contentViewportRect.Left, contentViewportRect.Right - DRAVOLIOCompositionScrollState.ScrollbarGutterLogical)
            End If

            ' Width is taken from the narrowed rect, so content is arranged narrower once a scroll
            ' range exists, at the same width that Measure used.
            Dim contentWidth As Single = ResolveContentWidth(contentViewportRect.Width)
            ' Content shorter than the viewport is stretched to the viewport height, so a scroll
            ' range exists only for real overflow.
            If measuredContentHeight < viewportRect.Height Then
                measuredContentHeight = viewportRect.Height
            End If
            ' The request uses the full viewport, gutter included, together with the content and
            ' viewport heights, so the reported range is their difference.
            AddScrollRequest(result, viewportRect, measuredContentHeight, viewportRect.Height)
            ' The offset comes from the context under this node's key. A positive offset moves the
            ' content up.
            Dim scrollOffset As Single = context.ResolveScrollOffset(_scrollKey)
            ' Capped content is centred in the narrowed viewport. For example, a width of 600 with
            ' a cap of 480 puts the content 60 in from the left.
            Dim contentX As Single = contentViewportRect.Left + Math.Max(0.0F, (contentViewportRect.Width - contentWidth) / 2.0F)
            Dim contentTop As Single = viewportRect.Top - scrollOffset
            Dim contentRect As New SKRect(contentX, contentTop, contentX + contentWidth, contentTop + measuredContentHeight)
            ' The content is arranged across its full height, including rows above and below the
            ' viewport; none of it is virtualized.
            Dim contentResult = _content.Arrange(context.WithBoundsLogical(contentRect))
            If contentResult IsNot Nothing Then
                Dim placements = contentResult.Placements
                Dim offscreenPlacementCount As Integer = 0

                ' Placements that are null or have no control are dropped. They still count in
                ' placements.Length for the warning threshold.
                For Each placement In placements
                    If placement Is Nothing OrElse placement.Control Is Nothing Then Continue For

                    ' Each kept placement is clipped to the full viewport, not the narrowed one,
                    ' so content under the gutter area stays visible.
                    Dim clipped As DRAVOLIOLayoutPlacement = placement.WithClipLogical(viewportRect)
                    ' Offscreen status is judged from the unclipped bounds. A rectangle that only
                    ' touches the viewport edge counts as offscreen.
                    If Not RectsIntersect(placement.BoundsLogical, viewportRect) Then
                        offscreenPlacementCount += 1
                    End If
                    ' Offscreen placements are still added, clipped, so their controls stay in the
                    ' result.
                    result.Add(clipped)
                Next

                AddScrollScalabilityDiagnosticIfNeeded(
                    context,
                    placements.Length,
                    offscreenPlacementCount,
                    viewportRect,
                    measuredContentHeight)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Adds the non-virtualized-content warning only when diagnostics exist, a threshold is
        ''' reached and the content overflows the viewport.
        ''' </summary>
        Private Shared Sub AddScrollScalabilityDiagnosticIfNeeded(context As DRAVOLIOLayoutArrangeContext,
                                                                  placementCount As Integer,
                                                                  offscreenPlacementCount As Integer,
                                                                  viewport As SKRect,
                                                                  contentHeight As Single)
            If context Is Nothing OrElse context.Diagnostics Is Nothing Then
                Return
            End If

            Dim shouldWarn = placementCount >= ScalabilityPlacementWarningThreshold OrElse
                             offscreenPlacementCount >= ScalabilityOffscreenWarningThreshold
            If Not shouldWarn Then
                Return
            End If

            Dim viewportHeight As Single = SafeSize(viewport.Height)
            ' Large content that fits in the viewport produces no warning, because nothing can
            ' scroll out of view.
            If viewportHeight <= 0.0F OrElse contentHeight <= viewportHeight + 0.5F Then
                Return
            End If

            ' Counts are written with the invariant culture, so the detail text is the same
            ' whatever the current culture.
            context.Diagnostics.AddWarning(
                NonVirtualizedScrollScalabilityWarningCode,
                "Composition vertical scroll is arranging a large non-virtualized content surface.",
                "Placements=" & placementCount.ToString(System.Globalization.CultureInfo.InvariantCulture) & "; " &
                "OffscreenPlacements=" & offscreenPlacementCount.ToString(System.Globalization.CultureInfo.InvariantCulture) & "; " &
                "VirtualizationOwner=Not DRAVOLIOVerticalScrollLayoutNode; " &
                "Policy=keep-attached-and-clipped")
        End Sub

        ''' <summary>
        ''' Reports this node's key with the viewport and heights; does nothing when there is no
        ''' result to add to.
        ''' </summary>
        Private Sub AddScrollRequest(result As DRAVOLIOLayoutArrangeResult, viewport As SKRect, contentHeight As Single, viewportHeight As Single)
            If result Is Nothing Then
                Return
            End If

            result.AddScrollRequest(New DRAVOLIOLayoutScrollRequest(_scrollKey, viewport, contentHeight, viewportHeight))
        End Sub

        ''' <summary>
        ''' NaN, infinite or negative widths become 0. For example, 800 available with a cap of 640
        ''' gives 640, and with no cap gives 800.
        ''' </summary>
        Private Function ResolveContentWidth(availableWidth As Single) As Single
            Dim safeAvailableWidth As Single = SafeSize(availableWidth)
            If safeAvailableWidth <= 0.0F Then Return 0.0F
            If IsFinitePositive(_maxContentWidth) Then Return Math.Min(safeAvailableWidth, _maxContentWidth)
            Return safeAvailableWidth
        End Function

        ''' <summary>
        ''' A blank key falls back to a fixed default. Trimming makes " a " and "a" share one scroll
        ''' offset.
        ''' </summary>
        Private Shared Function NormalizeKey(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return "DRAVOLIOPage.Form.Scroll"
            Return value.Trim()
        End Function

        ''' <summary>
        ''' Turns NaN, infinite and negative values into 0, so padding subtraction and infinite
        ''' measure heights cannot leak into the geometry.
        ''' </summary>
        Private Shared Function SafeSize(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        Private Shared Function IsFinitePositive(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value > 0.0F
        End Function

        ''' <summary>
        ''' Strict comparisons make rectangles that only share an edge count as not intersecting.
        ''' </summary>
        Private Shared Function RectsIntersect(a As SKRect, b As SKRect) As Boolean
            If a.Right <= b.Left OrElse b.Right <= a.Left Then Return False
            If a.Bottom <= b.Top OrElse b.Bottom <= a.Top Then Return False
            Return True
        End Function

    End Class

    ''' <summary>
    ''' Reserves a fixed preferred size in its parent stack and draws nothing.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSpacerLayoutNode
        Implements IMASLayoutNode

        Private ReadOnly _preferredWidth As Single
        Private ReadOnly _preferredHeight As Single

        ''' <summary>
        ''' NaN, infinite or negative sizes are stored as 0.
        ''' </summary>
        Friend Sub New(Optional preferredWidth As Single = 0.0F, Optional preferredHeight As Single = 0.0F)
            _preferredWidth = SafeNonNegative(preferredWidth)
            _preferredHeight = SafeNonNegative(preferredHeight)
        End Sub

        ''' <summary>
        ''' The context is ignored; the same stored size is always returned.
        ''' </summary>
        Public Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutNode.Measure
            Return New SKSize(_preferredWidth, _preferredHeight)
        End Function

        ''' <summary>
        ''' Has no placements of its own; it affects layout only through the size it measures.
        ''' </summary>
        Public Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult Implements IMASLayoutNode.Arrange
            Return New DRAVOLIOLayoutArrangeResult()
        End Function

        Private Shared Function SafeNonNegative(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

    End Class

    ''' <summary>
    ''' Shared factory methods that build layout items, size policies and nodes with the defaults
    ''' used throughout composition.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOComposition

        ''' <summary>
        ''' The private constructor stops instances from being created; only the shared members are
        ''' used.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Wraps a control as a stack item. Hidden controls take no space, and the dock is Center
        ''' because stacks do not use docking.
        ''' </summary>
        Friend Shared Function Item(control As DRAVOLIOControlBase,
                                    Optional width As DRAVOLIOSizePolicy = Nothing,
                                    Optional height As DRAVOLIOSizePolicy = Nothing,
                                    Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                    Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                    Optional key As String = "") As DRAVOLIOLayoutItem
            Return DRAVOLIOLayoutItem.FromControl(control, width, height, alignment, DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace, margin, DRAVOLIOLayoutDock.Center, key)
        End Function

        ''' <summary>
        ''' Same as Item, but with a dock side and a fixed Stretch alignment, for use in a dock
        ''' layout.
        ''' </summary>
        Friend Shared Function DockItem(control As DRAVOLIOControlBase,
                                        dock As DRAVOLIOLayoutDock,
                                        Optional width As DRAVOLIOSizePolicy = Nothing,
                                        Optional height As DRAVOLIOSizePolicy = Nothing,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "") As DRAVOLIOLayoutItem
            Return DRAVOLIOLayoutItem.FromControl(control, width, height, DRAVOLIOLayoutAlignment.Stretch, DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace, margin, dock, key)
        End Function

        ''' <summary>
        ''' Wraps a nested layout node as an item, so stacks can contain other stacks, spacers or
        ''' scroll nodes.
        ''' </summary>
        Friend Shared Function NodeItem(node As IMASLayoutNode,
                                        Optional width As DRAVOLIOSizePolicy = Nothing,
                                        Optional height As DRAVOLIOSizePolicy = Nothing,
                                        Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "") As DRAVOLIOLayoutItem
            Return DRAVOLIOLayoutItem.FromNode(node, width, height, alignment, DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace, margin, DRAVOLIOLayoutDock.Center, key)
        End Function

        Friend Shared Function DockNodeItem(node As IMASLayoutNode,
                                            dock As DRAVOLIOLayoutDock,
                                            Optional width As DRAVOLIOSizePolicy = Nothing,
                                            Optional height As DRAVOLIOSizePolicy = Nothing,
                                            Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                            Optional key As String = "") As DRAVOLIOLayoutItem
            Return DRAVOLIOLayoutItem.FromNode(node, width, height, DRAVOLIOLayoutAlignment.Stretch, DRAVOLIOLayoutVisibilityPolicy.HiddenDoesNotTakeSpace, margin, dock, key)
        End Function

        ''' <summary>
        ''' The brackets are needed because Auto is a Visual Basic keyword.
        ''' </summary>
        Friend Shared Function [Auto]() As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Auto()
        End Function

        ''' <summary>
        ''' With the default weight of 1, every Fill sibling has an equal weight.
        ''' </summary>
        Friend Shared Function Fill(Optional weight As Single = 1.0F) As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Fill(weight)
        End Function

        Friend Shared Function Fixed(value As Single) As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Fixed(value)
        End Function

        Friend Shared Function Range(Optional min As Single = 0.0F, Optional max As Single = Single.PositiveInfinity) As DRAVOLIOSizePolicy
            Return DRAVOLIOSizePolicy.Range(min, max)
        End Function

        ''' <summary>
        ''' Returns a spacer node that still has to be wrapped with NodeItem before it can go into a
        ''' stack.
        ''' </summary>
        Friend Shared Function Spacer(Optional preferredWidth As Single = 0.0F, Optional preferredHeight As Single = 0.0F) As IMASLayoutNode
            Return New DRAVOLIOSpacerLayoutNode(preferredWidth, preferredHeight)
        End Function

        Friend Shared Function Vertical(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                        Optional spacing As Single = 0.0F,
                                        Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                        Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch) As IMASLayoutNode
            Return New DRAVOLIOVerticalLayoutNode(children, spacing, padding, alignment)
        End Function

        Friend Shared Function Horizontal(children As IEnumerable(Of DRAVOLIOLayoutItem),
                                          Optional spacing As Single = 0.0F,
                                          Optional padding As DRAVOLIOLayoutThickness = Nothing,
                                          Optional alignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch) As IMASLayoutNode
            Return New DRAVOLIOHorizontalLayoutNode(children, spacing, padding, alignment)
        End Function

        ''' <summary>
        ''' Unlike the stacks, a dock node takes no spacing or default alignment.
        ''' </summary>
        Friend Shared Function Dock(children As IEnumerable(Of DRAVOLIOLayoutItem), Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode
            Return New DRAVOLIODockLayoutNode(children, padding)
        End Function

    End Class

    ''' <summary>
    ''' Holds the parts and policies of a label/value row and turns them into a nested layout item
    ''' on request.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIODetailsRow
        Friend ReadOnly Property Label As DRAVOLIOControlBase
        Friend ReadOnly Property ValueControl As DRAVOLIOControlBase
        Friend ReadOnly Property Description As DRAVOLIOControlBase
        Friend ReadOnly Property LabelColumnWidth As DRAVOLIOSizePolicy
        Friend ReadOnly Property ValueWidth As DRAVOLIOSizePolicy
        Friend ReadOnly Property ValueHeight As DRAVOLIOSizePolicy
        Friend ReadOnly Property RowHeight As DRAVOLIOSizePolicy
        Friend ReadOnly Property Spacing As Single
        Friend ReadOnly Property Padding As DRAVOLIOLayoutThickness
        Friend ReadOnly Property Margin As DRAVOLIOLayoutThickness
        Friend ReadOnly Property Key As String
        Friend ReadOnly Property UseDefaultVisualPolish As Boolean

        ''' <summary>
        ''' Label and value are required; every policy left out gets a default.
        ''' </summary>
        Friend Sub New(label As DRAVOLIOControlBase,
                       valueControl As DRAVOLIOControlBase,
                       Optional description As DRAVOLIOControlBase = Nothing,
                       Optional labelColumnWidth As DRAVOLIOSizePolicy = Nothing,
                       Optional valueWidth As DRAVOLIOSizePolicy = Nothing,
                       Optional valueHeight As DRAVOLIOSizePolicy = Nothing,
                       Optional rowHeight As DRAVOLIOSizePolicy = Nothing,
                       Optional spacing As Single = DRAVOLIOCompositionPageSizeTokens.DetailsRowSpacing,
                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional margin As DRAVOLIOLayoutThickness = Nothing,
                       Optional key As String = "",
                       Optional useDefaultVisualPolish As Boolean = True)
            If label Is Nothing Then Throw New ArgumentNullException(NameOf(label))
            If valueControl Is Nothing Then Throw New ArgumentNullException(NameOf(valueControl))
            Me.Label = label
            Me.ValueControl = valueControl
            Me.Description = description
            ' The label column width comes from the page size tokens unless one is given; the
            ' value fills by default.
            Me.LabelColumnWidth = If(labelColumnWidth, DRAVOLIOCompositionPageSizeTokens.DetailsLabelColumnWidthPolicy())
            Me.ValueWidth = If(valueWidth, DRAVOLIOSizePolicy.Fill(1.0F))
            Me.ValueHeight = If(valueHeight, DRAVOLIOSizePolicy.Auto())
            Me.RowHeight = If(rowHeight, DRAVOLIOSizePolicy.Auto())
            ' Spacing is cleaned by the page token rule before it is stored.
            Me.Spacing = SafeSpacing(spacing)
            Me.Padding = padding
            Me.Margin = margin
            ' A Nothing key is stored as an empty string.
            Me.Key = If(key, String.Empty)
            Me.UseDefaultVisualPolish = useDefaultVisualPolish
        End Sub

        ''' <summary>
        ''' Each call builds a new item tree from the stored controls. Placing the result twice
        ''' places the same controls twice.
        ''' </summary>
        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            ' The value control always fills the width of its column; only its height follows
            ' ValueHeight.
            Dim valueChildren As New List(Of DRAVOLIOLayoutItem) From {
                DRAVOLIOComposition.Item(ValueControl, DRAVOLIOSizePolicy.Fill(1.0F), ValueHeight)
            }
            If Description IsNot Nothing Then
                valueChildren.Add(DRAVOLIOComposition.Item(Description, DRAVOLIOSizePolicy.Fill(1.0F), DRAVOLIOSizePolicy.Auto()))
            End If

            ' A description adds the token description gap under the value. Without one, the
            ' single-child stack gets no spacing.
            Dim valueStack As IMASLayoutNode = DRAVOLIOComposition.Vertical(valueChildren.ToArray(),
                                                                        If(Description Is Nothing, 0.0F, DRAVOLIOCompositionPageSizeTokens.RowDescriptionSpacing),
                                                                        DRAVOLIOLayoutThickness.None(),
                                                                        DRAVOLIOLayoutAlignment.Stretch)

            ' The row is a horizontal stack of the label (top-aligned, sized by LabelColumnWidth)
            ' and the value stack (sized by ValueWidth). The row fills its parent's width with
            ' RowHeight and uses the resolved margin and the key.
            Return DRAVOLIOComposition.NodeItem(
                DRAVOLIOComposition.Horizontal(New DRAVOLIOLayoutItem() {
                    DRAVOLIOComposition.Item(Label, LabelColumnWidth, DRAVOLIOSizePolicy.Auto(), DRAVOLIOLayoutAlignment.Start),
                    DRAVOLIOComposition.NodeItem(valueStack, ValueWidth, DRAVOLIOSizePolicy.Auto())
                }, Spacing, ResolveRowPadding(Padding, UseDefaultVisualPolish), DRAVOLIOLayoutAlignment.Start),
                DRAVOLIOSizePolicy.Fill(1.0F), RowHeight, DRAVOLIOLayoutAlignment.Stretch, ResolveRowMargin(Margin, UseDefaultVisualPolish), Key)
        End Function

        ''' <summary>
        ''' Token padding replaces the value only when polish is on and the given thickness counts
        ''' as empty. For example, padding None with polish gives RowPadding(), but an explicit
        ''' padding is kept.
        ''' </summary>
        Private Shared Function ResolveRowPadding(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionPageSizeTokens.RowPadding()
            End If
            Return value
        End Function

        ''' <summary>
        ''' The same rule as the padding, using the row margin tokens.
        ''' </summary>
        Private Shared Function ResolveRowMargin(value As DRAVOLIOLayoutThickness, useDefaultVisualPolish As Boolean) As DRAVOLIOLayoutThickness
            If useDefaultVisualPolish AndAlso IsEmptyThickness(value) Then
                Return DRAVOLIOCompositionPageSizeTokens.RowMargin()
            End If
            Return value
        End Function

        Private Shared Function IsEmptyThickness(value As DRAVOLIOLayoutThickness) As Boolean
            Return DRAVOLIOCompositionPageSizeTokens.IsEmptyThickness(value)
        End Function

        Private Shared Function SafeSpacing(value As Single) As Single
            Return DRAVOLIOCompositionPageSizeTokens.SafeSpacing(value)
        End Function

    End Class

End Namespace
