' Lays children out one after another along a single axis. Measure adds up the children's
' main-axis sizes plus the spacing between them, takes the largest cross-axis size, and adds the
' padding; group sizing can first raise every child to the largest child. Arrange measures the
' children again inside the padded bounds, turns each into an axis allocation with a desired size,
' a minimum and a fill flag, and lets DRAVOLIOLayoutAxisAllocator divide the main axis. It then
' shifts the block by the main alignment, places each child on the cross axis, and recurses into
' the arrange engine with a forced outer size. A child that measures zero or less on both axes is
' skipped in both passes and takes no spacing.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Layout
Friend NotInheritable Class DRAVOLIOStackLayout
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Example: a vertical Intrinsic stack with children 100x20 and 60x30, spacing 8 and padding
    ''' 10/10 gives content 100 by 20+30+8=58, so the result is 110x68. With EqualSize each height
    ''' becomes 30, giving 110x78.
    ''' </summary>
    Friend Shared Function Measure(node As DRAVOLIOLayoutNode, context As DRAVOLIOLayoutContext, measureEngine As DRAVOLIOLayoutMeasureEngine) As SkiaSharp.SKSize
        Dim padded As SkiaSharp.SKSize = DRAVOLIOLayoutMeasureEngine.AvailableInside(context, node.Padding)
        ' Children are measured against a rectangle at the origin that has the padded size.
        Dim childContext As DRAVOLIOLayoutContext = context.WithBounds(New SkiaSharp.SKRect(0.0!, 0.0!, padded.Width, padded.Height))
        Dim measuredChildren As New List(Of SkiaSharp.SKSize)(node.ChildCount)
        Dim maxChildWidth As Single = 0.0!
        Dim maxChildHeight As Single = 0.0!

        For i As Integer = 0 To node.ChildCount - 1
            Dim child As DRAVOLIOLayoutNode = node.GetChild(i)
            If child Is Nothing Then Continue For
            Dim childSize As SkiaSharp.SKSize = measureEngine.Measure(child, childContext)
            ' A child with a positive width and zero height still counts as visible.
            If childSize.Width <= 0.0! AndAlso childSize.Height <= 0.0! Then Continue For
            measuredChildren.Add(childSize)
            maxChildWidth = Math.Max(maxChildWidth, childSize.Width)
            maxChildHeight = Math.Max(maxChildHeight, childSize.Height)
        Next

        Dim visibleChildCount As Integer = measuredChildren.Count
        ' An empty stack still reports its padding as its size.
        If visibleChildCount = 0 Then Return New SkiaSharp.SKSize(node.Padding.Horizontal, node.Padding.Vertical)

        Dim equalWidth As Boolean = UsesEqualWidth(node)
        Dim equalSize As Boolean = UsesEqualSize(node)
        Dim contentWidth As Single = 0.0!
        Dim contentHeight As Single = 0.0!
        For Each childSize As SkiaSharp.SKSize In measuredChildren
            Dim measuredWidth As Single = If(equalWidth, maxChildWidth, childSize.Width)
            Dim measuredHeight As Single = If(equalSize, maxChildHeight, childSize.Height)
            If node.Orientation = DRAVOLIOLayoutOrientation.Vertical Then
                contentWidth = Math.Max(contentWidth, measuredWidth)
                contentHeight += measuredHeight
            Else
                contentWidth += measuredWidth
                contentHeight = Math.Max(contentHeight, measuredHeight)
            End If
        Next

        If visibleChildCount > 1 Then
            If node.Orientation = DRAVOLIOLayoutOrientation.Vertical Then
                contentHeight += node.Spacing * (visibleChildCount - 1)
            Else
                contentWidth += node.Spacing * (visibleChildCount - 1)
            End If
        End If

        Return New SkiaSharp.SKSize(contentWidth + node.Padding.Horizontal, contentHeight + node.Padding.Vertical)
    End Function

    ''' <summary>
    ''' Relies on the measure engine's pass cache: the Measure calls here repeat the measure sweep's
    ''' queries for children under the same context.
    ''' </summary>
    Friend Shared Sub Arrange(node As DRAVOLIOLayoutNode, bounds As SkiaSharp.SKRect, context As DRAVOLIOLayoutContext, measureEngine As DRAVOLIOLayoutMeasureEngine, arrangeEngine As DRAVOLIOLayoutArrangeEngine, slots As IDictionary(Of ZenleNor.Controls.DRAVOLIOControlBase, DRAVOLIOLayoutSlot))
        Dim inner As SkiaSharp.SKRect = DRAVOLIOLayoutInset.ApplyInside(bounds, node.Padding)
        ' Padding that fills the bounds leaves no room, so no child gets a slot.
        If inner.IsEmpty OrElse inner.Width <= 0.0! OrElse inner.Height <= 0.0! Then Return
        Dim childContext As DRAVOLIOLayoutContext = context.WithBounds(inner)

        ' Phase 1: measure children and build axis allocations. For orientation of allocation (width or height)
        ' we need to get the proper axis size.
        Dim allocations As New List(Of DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOLayoutNode))(node.ChildCount)
        Dim desiredSizes As New Dictionary(Of DRAVOLIOLayoutNode, SkiaSharp.SKSize)(node.ChildCount)
        Dim minimumPrimaryByNode As New Dictionary(Of DRAVOLIOLayoutNode, Single)(node.ChildCount)
        Dim fillPrimaryByNode As New Dictionary(Of DRAVOLIOLayoutNode, Boolean)(node.ChildCount)
        Dim maxChildWidth As Single = 0.0!
        Dim maxChildHeight As Single = 0.0!
        Dim verticalStack As Boolean = node.Orientation = DRAVOLIOLayoutOrientation.Vertical
        Dim containerPrimary As Single = If(verticalStack, inner.Height, inner.Width)
        Dim equalWidth As Boolean = UsesEqualWidth(node)
        Dim equalSize As Boolean = UsesEqualSize(node)

        For childIndex As Integer = 0 To node.ChildCount - 1
            Dim child As DRAVOLIOLayoutNode = node.GetChild(childIndex)
            If child Is Nothing Then Continue For
            Dim childDesired As SkiaSharp.SKSize = measureEngine.Measure(child, childContext)
            If childDesired.Width <= 0.0! AndAlso childDesired.Height <= 0.0! Then Continue For
            desiredSizes(child) = childDesired
            ' Composite children get Nothing here, so they have a minimum of 0 and never fill.
            Dim measuredControlResult As DRAVOLIOSizeResult = ResolveControlSizeResult(child, childContext, measureEngine)
            ' The minimum is the control's minimum plus the main-axis margin, capped at the
            ' desired size. For example, desired 40 with minimum 20 and margin 8 gives 28.
            minimumPrimaryByNode(child) = ResolveMinimumPrimary(child, childDesired, measuredControlResult, verticalStack)
            fillPrimaryByNode(child) = ResolvesPrimaryFill(measuredControlResult, verticalStack)
            maxChildWidth = Math.Max(maxChildWidth, childDesired.Width)
            maxChildHeight = Math.Max(maxChildHeight, childDesired.Height)
        Next

        ' This is a second loop because the equal-size maximums are known only after every child
        ' has been measured. Children skipped above have no entry and are skipped here too.
        For childIndex As Integer = 0 To node.ChildCount - 1
            Dim child As DRAVOLIOLayoutNode = node.GetChild(childIndex)
            If child Is Nothing OrElse Not desiredSizes.ContainsKey(child) Then Continue For
            Dim childDesired As SkiaSharp.SKSize = desiredSizes(child)
            Dim desiredPrimary As Single
            If verticalStack Then
                ' In a vertical stack only EqualSize equalizes the main-axis size; in a horizontal
                ' stack EqualWidth or EqualSize does.
                desiredPrimary = If(equalSize, maxChildHeight, childDesired.Height)
            Else
                desiredPrimary = If(equalWidth, maxChildWidth, childDesired.Width)
            End If
            allocations.Add(New DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOLayoutNode)(child, desiredPrimary, ResolveDictionaryValue(minimumPrimaryByNode, child), 0.0!, 0.0!, ResolveDictionaryValue(fillPrimaryByNode, child), 1.0!))
        Next

        ' With no visible children, nothing is placed and no slot is written.
        If allocations.Count = 0 Then Return

        ' Phase 2: allocate primary space through the existing axis allocator.
        Dim allocated As IReadOnlyList(Of DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOLayoutNode)) = DRAVOLIOLayoutAxisAllocator.Allocate(allocations, containerPrimary, node.Spacing)

        ' Phase 3: apply the main-axis offset, then arrange each child in the
        ' cross axis using the existing stretch/center/end alignment semantics.
        Dim totalAssignedPrimary As Single = 0.0!
        For Each allocation As DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOLayoutNode) In allocated
            totalAssignedPrimary += allocation.AssignedPrimary
        Next

        If allocated.Count > 1 Then
            totalAssignedPrimary += node.Spacing * (allocated.Count - 1)
        End If

        ' Example: a container of 300 with assigned sizes 100 and 80 and spacing 10 uses 190,
        ' leaving 110 for the main-alignment offset. The leftover is floored at 0, so overflowing
        ' content starts at the inner edge.
        Dim primaryOffset As Single = DRAVOLIOLayoutStackGeometryResolver.ResolveMainOffset(
        Math.Max(0.0!, containerPrimary - totalAssignedPrimary),
        node.MainAlignment)
        Dim cursorPrimary As Single = If(verticalStack, inner.Top + primaryOffset, inner.Left + primaryOffset)

        For Each allocation As DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOLayoutNode) In allocated
            Dim child As DRAVOLIOLayoutNode = allocation.Item
            Dim desired As SkiaSharp.SKSize = desiredSizes(child)
            Dim childBounds As SkiaSharp.SKRect
            If verticalStack Then
                ' The main size is clipped to the inner space that remains. For example, with the
                ' bottom at 300, the cursor at 280 and 50 assigned, the child gets 20, and
                ' children past the end get 0.
                Dim consumedHeight As Single = Math.Max(0.0!, Math.Min(allocation.AssignedPrimary, Math.Max(0.0!, inner.Bottom - cursorPrimary)))
                childBounds = DRAVOLIOLayoutStackGeometryResolver.ResolveCrossAxisBounds(inner.Left, cursorPrimary, inner.Width, consumedHeight, If(equalWidth, maxChildWidth, desired.Width), node.Alignment, True)
                cursorPrimary += consumedHeight + node.Spacing
            Else
                Dim consumedWidth As Single = Math.Max(0.0!, Math.Min(allocation.AssignedPrimary, Math.Max(0.0!, inner.Right - cursorPrimary)))
                childBounds = DRAVOLIOLayoutStackGeometryResolver.ResolveCrossAxisBounds(inner.Top, cursorPrimary, inner.Height, consumedWidth, If(equalSize, maxChildHeight, desired.Height), node.Alignment, False)
                cursorPrimary += consumedWidth + node.Spacing
            End If
            ' Forced sizes carry the group maximum down to ArrangeControl, where a forced width or
            ' height beats the control's desired size.
            Dim forcedWidth As Single = If(equalWidth, maxChildWidth, 0.0!)
            Dim forcedHeight As Single = If(equalSize, maxChildHeight, 0.0!)
            ' Fill children are forced to their allocated main-axis size so that they really
            ' occupy the space the allocator gave them.
            If verticalStack AndAlso allocation.IsFill Then
                forcedHeight = Math.Max(forcedHeight, childBounds.Height)
            ElseIf Not verticalStack AndAlso allocation.IsFill Then
                forcedWidth = Math.Max(forcedWidth, childBounds.Width)
            End If
            ' The outer context is passed here, not childContext; the child's placement comes
            ' entirely from childBounds.
            arrangeEngine.ArrangeCore(child.WithForcedOuterSize(forcedWidth, forcedHeight), childBounds, context, slots)
        Next
    End Sub

    Private Shared Function ResolveControlSizeResult(child As DRAVOLIOLayoutNode, childContext As DRAVOLIOLayoutContext, measureEngine As DRAVOLIOLayoutMeasureEngine) As DRAVOLIOSizeResult
        If child Is Nothing OrElse child.Control Is Nothing OrElse childContext Is Nothing OrElse measureEngine Is Nothing Then Return Nothing
        Return measureEngine.ResolveControlSizeResult(child, childContext.AvailableSize, childContext)
    End Function

    Private Shared Function ResolveMinimumPrimary(child As DRAVOLIOLayoutNode, desired As SkiaSharp.SKSize, measuredResult As DRAVOLIOSizeResult, verticalStack As Boolean) As Single
        If measuredResult Is Nothing Then Return 0.0!
        Dim margin As Single = 0.0!
        If child IsNot Nothing Then
            margin = If(verticalStack, child.Margin.Vertical, child.Margin.Horizontal)
        End If
        If verticalStack Then Return Math.Min(Math.Max(0.0!, desired.Height), Math.Max(0.0!, measuredResult.MinSize.Height + margin))
        Return Math.Min(Math.Max(0.0!, desired.Width), Math.Max(0.0!, measuredResult.MinSize.Width + margin))
    End Function

    Private Shared Function ResolvesPrimaryFill(measuredResult As DRAVOLIOSizeResult, verticalStack As Boolean) As Boolean
        If measuredResult Is Nothing Then Return False
        ' A child fills only when its control reports that it can grow along the stack's main
        ' axis.
        Return If(verticalStack, measuredResult.CanGrowHeight, measuredResult.CanGrowWidth)
    End Function

    Private Shared Function ResolveDictionaryValue(values As IDictionary(Of DRAVOLIOLayoutNode, Single), child As DRAVOLIOLayoutNode) As Single
        If values Is Nothing OrElse child Is Nothing Then Return 0.0!
        Dim rawValue As Single = 0.0!
        ' Stored negative minimums are read back as 0.
        If values.TryGetValue(child, rawValue) Then Return Math.Max(0.0!, rawValue)
        Return 0.0!
    End Function

    Private Shared Function ResolveDictionaryValue(values As IDictionary(Of DRAVOLIOLayoutNode, Boolean), child As DRAVOLIOLayoutNode) As Boolean
        If values Is Nothing OrElse child Is Nothing Then Return False
        Dim rawValue As Boolean = False
        If values.TryGetValue(child, rawValue) Then Return rawValue
        Return False
    End Function

    Private Shared Function UsesEqualWidth(node As DRAVOLIOLayoutNode) As Boolean
        ' EqualSize implies EqualWidth, so both modes equalize widths.
        Return node IsNot Nothing AndAlso
               (node.GroupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth OrElse
                node.GroupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize)
    End Function

    Private Shared Function UsesEqualSize(node As DRAVOLIOLayoutNode) As Boolean
        Return node IsNot Nothing AndAlso node.GroupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
    End Function
End Class
End Namespace
