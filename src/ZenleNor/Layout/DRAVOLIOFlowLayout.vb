' Computes and applies a wrapping row layout, placing children left to right and starting a new
' row when the next child would pass the available width. Measure and Arrange each measure every
' child through the measure engine. Both skip null children and children whose desired width and
' height are both zero or less. Both record the largest child width and height, so that the
' equal-width and equal-size group modes can give every child those maxima. Measure returns the
' widest row and the summed row heights plus padding. Arrange walks rows the same way with an x/y
' cursor, passes each child's rectangle to the arrange engine, stops once a row would start at or
' below the bottom, and reports overflow at most once per call.
Imports SkiaSharp
Imports ZenleNor.Controls

Namespace ZenleNor.Layout
Friend NotInheritable Class DRAVOLIOFlowLayout
    ''' <summary>
    ''' All members are Shared; the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    '''     Measures left-to-right, top-to-bottom flow rows using the current spacing model.
    ''' </summary>
    Friend Shared Function Measure(node As DRAVOLIOLayoutNode, context As DRAVOLIOLayoutContext, measureEngine As DRAVOLIOLayoutMeasureEngine) As SKSize
        ' With no children the measured size is just the padding totals.
        If node.ChildCount = 0 Then
            Return New SKSize(node.Padding.Horizontal, node.Padding.Vertical)
        End If

        Dim available As SKSize = DRAVOLIOLayoutMeasureEngine.AvailableInside(context, node.Padding)
        ' Zero, negative, NaN or infinite widths count as unbounded. Children are then measured
        ' with infinite width, and the row loop below never wraps.
        Dim finiteWidth As Boolean = IsFinitePositive(available.Width)
        Dim availableWidth As Single = If(finiteWidth, available.Width, Single.PositiveInfinity)
        ' The child rectangle has infinite height, so children report their height without any
        ' vertical limit.
        Dim childContext As DRAVOLIOLayoutContext = context.WithBounds(New SKRect(0.0F, 0.0F, availableWidth, Single.PositiveInfinity))
        Dim measuredChildren As New List(Of DRAVOLIOFlowMeasuredChild)(node.ChildCount)
        Dim maxChildWidth As Single = 0.0F
        Dim maxChildHeight As Single = 0.0F
        ' EqualSize also switches on equal width, because UsesEqualWidth accepts both modes.
        Dim equalWidth As Boolean = UsesEqualWidth(node)
        Dim equalSize As Boolean = UsesEqualSize(node)

        For i As Integer = 0 To node.ChildCount - 1
            Dim child As DRAVOLIOLayoutNode = node.GetChild(i)
            If child Is Nothing Then
                Continue For
            End If

            Dim desired As SKSize = measureEngine.Measure(child, childContext)
            ' A child with no positive extent on either axis takes no row space and adds no
            ' spacing. Arrange applies the same filter.
            If desired.Width <= 0.0F AndAlso desired.Height <= 0.0F Then
                Continue For
            End If

            measuredChildren.Add(New DRAVOLIOFlowMeasuredChild(child, desired))
            maxChildWidth = Math.Max(maxChildWidth, desired.Width)
            maxChildHeight = Math.Max(maxChildHeight, desired.Height)
        Next

        ' If every child was filtered out, the result falls back to padding only, as for an empty
        ' node.
        If measuredChildren.Count = 0 Then
            Return New SKSize(node.Padding.Horizontal, node.Padding.Vertical)
        End If

        Dim contentWidth As Single = 0.0F
        Dim contentHeight As Single = 0.0F
        Dim currentRowWidth As Single = 0.0F
        Dim currentRowHeight As Single = 0.0F

        For Each item As DRAVOLIOFlowMeasuredChild In measuredChildren
            Dim itemWidth As Single = ResolveItemWidth(item.Desired, equalWidth, maxChildWidth, finiteWidth, available.Width)
            Dim itemHeight As Single = ResolveItemHeight(item.Desired, equalSize, maxChildHeight)
            ' The first item of a row adds no spacing. For example, a row at width 100 with
            ' spacing 8 and an item of width 50 gives a candidate width of 158.
            Dim candidateWidth As Single = If(currentRowWidth <= 0.0F, itemWidth, currentRowWidth + node.Spacing + itemWidth)

            ' A row wraps only when the width is bounded and the row already holds an item, so a
            ' lone oversized item stays on its row. For example, with 200 available, a row at 158
            ' and a next item of 60 gives 226 > 200: the row closes, its height plus spacing is
            ' added, and the new row starts at 60.
            If finiteWidth AndAlso currentRowWidth > 0.0F AndAlso candidateWidth > available.Width Then
                contentWidth = Math.Max(contentWidth, currentRowWidth)
                contentHeight += currentRowHeight + node.Spacing
                currentRowWidth = itemWidth
                currentRowHeight = itemHeight
            Else
                currentRowWidth = candidateWidth
                currentRowHeight = Math.Max(currentRowHeight, itemHeight)
            End If
        Next

        ' The last row is never closed inside the loop, so it is folded in here, and no trailing
        ' spacing is added after it.
        contentWidth = Math.Max(contentWidth, currentRowWidth)
        contentHeight += currentRowHeight
        Return New SKSize(contentWidth + node.Padding.Horizontal, contentHeight + node.Padding.Vertical)
    End Function

    ''' <summary>
    '''     Arranges child controls left-to-right and wraps into the next row when needed.
    ''' </summary>
    Friend Shared Sub Arrange(node As DRAVOLIOLayoutNode,
                              bounds As SKRect,
                              context As DRAVOLIOLayoutContext,
                              measureEngine As DRAVOLIOLayoutMeasureEngine,
                              arrangeEngine As DRAVOLIOLayoutArrangeEngine,
                              slots As System.Collections.Generic.IDictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot))
        ' Padding is removed before the checks. An empty or non-positive content area, or no
        ' children, leaves every child without an arranged slot from this call.
        Dim contentBounds As SKRect = DRAVOLIOLayoutInset.ApplyInside(bounds, node.Padding)
        If contentBounds.IsEmpty OrElse contentBounds.Width <= 0.0F OrElse contentBounds.Height <= 0.0F OrElse node.ChildCount = 0 Then
            Return
        End If

        ' Unlike Measure, children are measured against the real content rectangle, so their
        ' desired sizes can differ from those seen during Measure.
        Dim childContext As DRAVOLIOLayoutContext = context.WithBounds(contentBounds)
        Dim measuredChildren As New List(Of DRAVOLIOFlowMeasuredChild)(node.ChildCount)
        Dim maxChildWidth As Single = 0.0F
        Dim maxChildHeight As Single = 0.0F
        Dim equalWidth As Boolean = UsesEqualWidth(node)
        Dim equalSize As Boolean = UsesEqualSize(node)

        For i As Integer = 0 To node.ChildCount - 1
            Dim child As DRAVOLIOLayoutNode = node.GetChild(i)
            If child Is Nothing Then
                Continue For
            End If

            Dim desired As SKSize = measureEngine.Measure(child, childContext)
            If desired.Width <= 0.0F AndAlso desired.Height <= 0.0F Then
                Continue For
            End If

            measuredChildren.Add(New DRAVOLIOFlowMeasuredChild(child, desired))
            maxChildWidth = Math.Max(maxChildWidth, desired.Width)
            maxChildHeight = Math.Max(maxChildHeight, desired.Height)
        Next

        If measuredChildren.Count = 0 Then
            Return
        End If

        Dim x As Single = contentBounds.Left
        Dim y As Single = contentBounds.Top
        Dim rowHeight As Single = 0.0F
        Dim overflowReported As Boolean = False

        For Each item As DRAVOLIOFlowMeasuredChild In measuredChildren
            ' Width is always treated as bounded here, so each item is clamped to the content
            ' width.
            Dim itemWidth As Single = ResolveItemWidth(item.Desired, equalWidth, maxChildWidth, True, contentBounds.Width)
            Dim itemHeight As Single = ResolveItemHeight(item.Desired, equalSize, maxChildHeight)

            ' The cursor already includes the trailing spacing of the previous item. With a right
            ' edge at 200, two items of width 90 and spacing 8 leave x at 196, so a 10-wide item
            ' gives 206 and wraps. This matches Measure's 188 + 8 + 10.
            If x > contentBounds.Left AndAlso x + itemWidth > contentBounds.Right Then
                x = contentBounds.Left
                y += rowHeight + node.Spacing
                rowHeight = 0.0F
            End If

            ' A row that would start at or below the bottom ends the arrange. The remaining
            ' children get no slot.
            If y >= contentBounds.Bottom Then
                ReportOverflowOnce(context, overflowReported, "Flow layout content exceeded the host height before all children could be arranged.")
                Return
            End If
            ' A child that only partly fits is still arranged, with its bottom cut at the content
            ' bottom on the next line.
            If y + itemHeight > contentBounds.Bottom Then
                ReportOverflowOnce(context, overflowReported, "Flow layout child height was clipped by the host bounds; a scroll owner or larger host should own overflow.")
            End If

            Dim childBounds As New SKRect(x, y, x + itemWidth, Math.Min(contentBounds.Bottom, y + itemHeight))
            ' In equal modes the group maximum is passed as the forced outer size; otherwise 0 is
            ' passed for that axis.
            arrangeEngine.ArrangeCore(item.Node.WithForcedOuterSize(If(equalWidth, maxChildWidth, 0.0F),
                                                                    If(equalSize, maxChildHeight, 0.0F)),
                                      childBounds,
                                      context,
                                      slots)
            ' The row height grows from the unclipped item heights, so the next row's y is based
            ' on full child heights.
            x += itemWidth + node.Spacing
            rowHeight = Math.Max(rowHeight, itemHeight)
        Next
    End Sub

    ''' <summary>
    ''' Picks the group maximum in equal-width mode, otherwise the child's own width. When bounded,
    ''' the result is capped at the available width; for example, a maximum of 300 with 250
    ''' available yields 250.
    ''' </summary>
    Private Shared Function ResolveItemWidth(desired As SKSize,
                                             equalWidth As Boolean,
                                             maxChildWidth As Single,
                                             finiteWidth As Boolean,
                                             availableWidth As Single) As Single
        Dim width As Single = If(equalWidth, maxChildWidth, desired.Width)
        width = DRAVOLIOLayoutNode.SafeNonNegative(width)
        If finiteWidth Then
            Return Math.Min(width, Math.Max(0.0F, availableWidth))
        End If
        Return width
    End Function

    Private Shared Function ResolveItemHeight(desired As SKSize, equalSize As Boolean, maxChildHeight As Single) As Single
        Return DRAVOLIOLayoutNode.SafeNonNegative(If(equalSize, maxChildHeight, desired.Height))
    End Function

    ''' <summary>
    ''' Returns false for zero, negatives, NaN and both infinities.
    ''' </summary>
    Private Shared Function IsFinitePositive(value As Single) As Boolean
        Return value > 0.0F AndAlso Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
    End Function

    ''' <summary>
    ''' The flag is passed by reference from Arrange's loop, so only the first overflow in a call
    ''' produces a warning. It is set even when there is no diagnostics sink, which silences later
    ''' messages in the same call.
    ''' </summary>
    Private Shared Sub ReportOverflowOnce(context As DRAVOLIOLayoutContext, ByRef overflowReported As Boolean, detail As String)
        If overflowReported Then
            Return
        End If

        overflowReported = True
        If context IsNot Nothing AndAlso context.Diagnostics IsNot Nothing Then
            context.Diagnostics.AddWarning("DRAVOLIOLayout.FlowOverflow", "Flow layout overflow was detected during arrange.", detail)
        End If
    End Sub

    ''' <summary>
    ''' EqualSize implies equal width as well as equal height.
    ''' </summary>
    Private Shared Function UsesEqualWidth(node As DRAVOLIOLayoutNode) As Boolean
        Return node IsNot Nothing AndAlso
               (node.GroupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth OrElse
                node.GroupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize)
    End Function

    Private Shared Function UsesEqualSize(node As DRAVOLIOLayoutNode) As Boolean
        Return node IsNot Nothing AndAlso node.GroupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
    End Function

    ''' <summary>
    ''' Pairs each node with its desired size from the first pass, so the row pass does not measure
    ''' it again.
    ''' </summary>
    Private NotInheritable Class DRAVOLIOFlowMeasuredChild
        Friend ReadOnly Property Node As DRAVOLIOLayoutNode
        Friend ReadOnly Property Desired As SKSize

        Friend Sub New(node As DRAVOLIOLayoutNode, desired As SKSize)
            Me._Node = node
            Me._Desired = desired
        End Sub
    End Class
End Class
End Namespace
