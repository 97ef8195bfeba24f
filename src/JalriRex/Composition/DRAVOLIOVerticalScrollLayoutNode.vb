Imports SkiaSharp

Namespace JalriRex.Composition

    ''' <summary>
    ''' Internal vertical scroll layout node used to host tall content inside an
    ''' already-established viewport.
    '''
    ''' Responsibilities:
    '''   - measure_child: convert the finite viewport request into a scroll-measure
    '''     request for a tall content child where height is unbounded.
    '''   - arrange_child: clip child placements to the viewport and expose scroll
    '''     metadata so the canvas can hide overflowing fixed overlays during scroll.
    '''
    ''' This node is intentionally internal. It should be composed by composite
    ''' controls such as DRAVOLIOForm, not used directly by page builders. Scrollbars and
    ''' the wheel hit rectangle belong to the owning composite control/layer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVerticalScrollLayoutNode
        Implements IMASLayoutNode

        Private ReadOnly _content As IMASLayoutNode
        Private ReadOnly _scrollKey As String
        Private ReadOnly _maxContentWidth As Single
        Private ReadOnly _padding As DRAVOLIOLayoutThickness
        ''' <summary>
        ''' Arrange reads the content height from the last Measure, so Measure must run first or the
        ''' fallback height is used.
        ''' </summary>
        Private _lastMeasuredContentSize As SKSize = SKSize.Empty
        Private _hasMeasuredContent As Boolean

        ''' <summary>
        ''' Null content throws. A non-finite or non-positive max width becomes 0, meaning no width
        ''' cap.
        ''' </summary>
        Public Sub New(content As IMASLayoutNode, scrollKey As String, Optional maxContentWidth As Single = 0.0F, Optional padding As DRAVOLIOLayoutThickness = Nothing)
            If content Is Nothing Then Throw New ArgumentNullException(NameOf(content))
            _content = content
            _scrollKey = NormalizeKey(scrollKey)
            _maxContentWidth = If(IsFinitePositive(maxContentWidth), maxContentWidth, 0.0F)
            _padding = padding
        End Sub

        ''' <summary>
        ''' Always reports the viewport size, never the content size, so parents size this node as a
        ''' viewport.
        ''' </summary>
        Public Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutNode.Measure
            If context Is Nothing Then Return SKSize.Empty

            ' Negative, NaN or infinite sizes become 0.
            Dim viewportWidth As Single = SafeSize(context.AvailableSize.Width)
            Dim viewportHeight As Single = SafeSize(context.AvailableSize.Height)
            ' Measure in the same padded area that Arrange uses.
            Dim padLeft, padTop, padRight, padBottom As Single
            ResolvePadding(padLeft, padTop, padRight, padBottom)
            Dim paddedWidth As Single = SafeSize(viewportWidth - padLeft - padRight)
            Dim paddedHeight As Single = SafeSize(viewportHeight - padTop - padBottom)
            Dim contentWidth As Single = ResolveContentWidth(paddedWidth)

            ' Scroll-measure request: the child receives a finite width and an
            ' unbounded height. Text wraps to contentWidth and composite controls
            ' such as DRAVOLIOForm can report their full natural height.
            Dim childMeasure As New SKSize(contentWidth, Single.PositiveInfinity)
            _lastMeasuredContentSize = _content.Measure(New DRAVOLIOLayoutMeasureContext(childMeasure, context.ThemeContext, context.Diagnostics))
            ' When the content overflows, Arrange reserves 13 units for the scrollbar, so measure again at that width.
            If SafeSize(_lastMeasuredContentSize.Height) > paddedHeight + 0.5F Then
                contentWidth = ResolveContentWidth(Math.Max(0.0F, paddedWidth - 13.0F))
                _lastMeasuredContentSize = _content.Measure(New DRAVOLIOLayoutMeasureContext(New SKSize(contentWidth, Single.PositiveInfinity), context.ThemeContext, context.Diagnostics))
            End If
            _hasMeasuredContent = True

            Return New SKSize(viewportWidth, viewportHeight)
        End Function

        Private Sub ResolvePadding(ByRef padLeft As Single, ByRef padTop As Single, ByRef padRight As Single, ByRef padBottom As Single)
            ' Viewport content padding. Enforce a safe baseline when the caller
            ' passes the default thickness (all zeros).
            padLeft = DRAVOLIOLayoutThickness.SafeValue(_padding.Left)
            padTop = DRAVOLIOLayoutThickness.SafeValue(_padding.Top)
            padRight = DRAVOLIOLayoutThickness.SafeValue(_padding.Right)
            padBottom = DRAVOLIOLayoutThickness.SafeValue(_padding.Bottom)
            ' The baseline applies only when every side is zero or less. Any single positive side,
            ' such as left 4, disables it and leaves the other sides at 0.
            If padLeft <= 0.0F AndAlso padRight <= 0.0F AndAlso padTop <= 0.0F AndAlso padBottom <= 0.0F Then
                padLeft = 24.0F
                padTop = 24.0F
                padRight = 24.0F
                padBottom = 32.0F
            End If
        End Sub

        Public Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult Implements IMASLayoutNode.Arrange
            Dim result As New DRAVOLIOLayoutArrangeResult()
            If context Is Nothing Then Return result

            Dim viewport As SKRect = context.BoundsLogical
            ' Even a degenerate viewport emits an empty scroll request for this key.
            If viewport.IsEmpty OrElse viewport.Width <= 1.0F OrElse viewport.Height <= 1.0F Then
                AddScrollRequest(result, SKRect.Empty, 0.0F, 0.0F)
                Return result
            End If

            Dim padLeft, padTop, padRight, padBottom As Single
            ResolvePadding(padLeft, padTop, padRight, padBottom)

            Dim paddedViewport As New SKRect(
                viewport.Left + padLeft,
                viewport.Top + padTop,
                viewport.Right - padRight,
                viewport.Bottom - padBottom)
            If paddedViewport.IsEmpty OrElse paddedViewport.Width <= 1.0F OrElse paddedViewport.Height <= 1.0F Then
                AddScrollRequest(result, SKRect.Empty, 0.0F, 0.0F)
                Return result
            End If
            Dim contentHeight As Single = SafeSize(_lastMeasuredContentSize.Height)
            If Not _hasMeasuredContent OrElse contentHeight <= 0.0F Then
                If context.Diagnostics IsNot Nothing Then
                    context.Diagnostics.AddWarning(
                        "DRAVOLIOLayout.ScrollArrangeWithoutMeasure",
                        "DRAVOLIOVerticalScrollLayoutNode.Arrange was called before a valid Measure result was available.",
                        "Arrange did not call Measure. It used the viewport height as a safe fallback content height.")
                End If
                contentHeight = paddedViewport.Height
            End If

            ' Reserve enough room for the scrollbar when the content overflows.
            ' Pre-reserving prevents text from wrapping one line too wide and
            ' immediately creating scroll overflow.
            Dim needsScroll As Boolean = contentHeight > paddedViewport.Height + 0.5F
            Dim scrollContentBounds As SKRect = paddedViewport
            If needsScroll Then
                ' The reservation is 13 units. A padded width of 500 becomes 487, and the right
                ' edge never moves left of the left edge.
                scrollContentBounds.Right = Math.Max(scrollContentBounds.Left, scrollContentBounds.Right - 13.0F)
            End If

            Dim childWidth As Single = ResolveContentWidth(scrollContentBounds.Width)
            ' Content shorter than the viewport is stretched to it, so the scroll range is zero.
            If contentHeight < paddedViewport.Height Then contentHeight = paddedViewport.Height

            AddScrollRequest(result, paddedViewport, contentHeight, paddedViewport.Height)
            ' The offset is looked up by key and is not clamped here.
            Dim scrollOffset As Single = context.ResolveScrollOffset(_scrollKey)

            ' Content is always measured and arranged in the padded content area.
            ' When no vertical scrollbar is needed, the visible area already keeps
            ' the configured margins on the right and bottom sides.
            Dim childLeft As Single = scrollContentBounds.Left + Math.Max(0.0F, (scrollContentBounds.Width - childWidth) / 2.0F)
            Dim childTop As Single = paddedViewport.Top - scrollOffset
            Dim childBounds As New SKRect(childLeft, childTop, childLeft + childWidth, childTop + contentHeight)
            Dim childResult As DRAVOLIOLayoutArrangeResult = _content.Arrange(context.WithBoundsLogical(childBounds))

            If childResult IsNot Nothing Then
                ' Only placements that carry a control are copied from the child result.
                For Each placement In childResult.Placements
                    If placement IsNot Nothing AndAlso placement.Control IsNot Nothing Then
                        ' Every placement keeps its own bounds and is clipped to the
                        ' padded viewport, whether or not it currently intersects it.
                        If RectsIntersect(placement.BoundsLogical, paddedViewport) Then
                            result.Add(New DRAVOLIOLayoutPlacement(placement.Control, placement.BoundsLogical, New Nullable(Of SKRect)(paddedViewport)))
                        Else
                            result.Add(New DRAVOLIOLayoutPlacement(placement.Control, placement.BoundsLogical, New Nullable(Of SKRect)(paddedViewport)))
                        End If
                    End If
                Next
            End If
            Return result
        End Function

        Private Sub AddScrollRequest(result As DRAVOLIOLayoutArrangeResult, viewport As SKRect, contentHeight As Single, viewportHeight As Single)
            If result Is Nothing Then Exit Sub
            result.AddScrollRequest(New DRAVOLIOLayoutScrollRequest(_scrollKey, viewport, contentHeight, viewportHeight))
        End Sub

        Private Function ResolveContentWidth(availableWidth As Single) As Single
            Dim viewportWidth As Single = SafeSize(availableWidth)
            If viewportWidth <= 0.0F Then Return 0.0F
            If IsFinitePositive(_maxContentWidth) Then
                Return Math.Min(viewportWidth, _maxContentWidth)
            End If
            Return viewportWidth
        End Function

        ''' <summary>
        ''' Blank keys map to a default, and others are trimmed, so " a " and "a" share a scroll
        ''' offset.
        ''' </summary>
        Private Shared Function NormalizeKey(value As String) As String
            If String.IsNullOrWhiteSpace(value) Then Return "DRAVOLIOPage.Form.Scroll"
            Return value.Trim()
        End Function

        Private Shared Function SafeSize(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        Private Shared Function IsFinitePositive(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value > 0.0F
        End Function

        ''' <summary>
        ''' Edges that only touch do not count. Rects spanning 0..10 and 10..20 return False.
        ''' </summary>
        Private Shared Function RectsIntersect(a As SKRect, b As SKRect) As Boolean
            If a.Right <= b.Left OrElse b.Right <= a.Left Then Return False
            If a.Bottom <= b.Top OrElse b.Bottom <= a.Top Then Return False
            Return True
        End Function
    End Class

End Namespace
