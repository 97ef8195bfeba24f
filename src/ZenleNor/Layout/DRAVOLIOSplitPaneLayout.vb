' Lays out one or two children as side-by-side panes: a narrower first pane and a second pane
' taking the rest, separated by the node's spacing. When there is no second child or the width is
' below a minimum, the layout collapses into a vertical stack. Measure and Arrange both use
' ShouldCollapse and ResolveNarrativeWidth, so a given width is split the same way in both passes.
' Side-by-side mode handles only the first two children, while the collapsed path measures or
' stacks all of them. Arrange's collapsed path builds a vertical stack node and hands it to the
' arrange engine rather than placing children itself.
Imports SkiaSharp
Imports ZenleNor.Controls

Namespace ZenleNor.Layout
Friend NotInheritable Class DRAVOLIOSplitPaneLayout
    ''' <summary>
    ''' All members are Shared; the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    '''     Measures two children as a responsive left/right content pane.
    ''' </summary>
    Friend Shared Function Measure(node As DRAVOLIOLayoutNode, context As DRAVOLIOLayoutContext, measureEngine As DRAVOLIOLayoutMeasureEngine) As SKSize
        ' A null node or a node without children measures as SKSize.Empty, without padding.
        If node Is Nothing OrElse node.ChildCount = 0 Then
            Return SKSize.Empty
        End If

        Dim available As SKSize = DRAVOLIOLayoutMeasureEngine.AvailableInside(context, node.Padding)
        Dim primary As DRAVOLIOLayoutNode = node.GetChild(0)
        Dim secondary As DRAVOLIOLayoutNode = If(node.ChildCount > 1, node.GetChild(1), Nothing)
        Dim finiteWidth As Boolean = IsFinitePositive(available.Width)

        ' Measure also collapses when the width is unbounded, zero or negative, because no split
        ' can be computed from it.
        If secondary Is Nothing OrElse Not finiteWidth OrElse ShouldCollapse(available.Width, node) Then
            Return MeasureCollapsed(node, available, context, measureEngine)
        End If

        Dim gap As Single = DRAVOLIOLayoutNode.SafeNonNegative(node.Spacing)
        ' For example, 1000 available with a gap of 16 leaves 984 usable. The 340 default is
        ' capped at 34% of that, giving 334.56 for the first pane and 1000 − 16 − 334.56 = 649.44
        ' for the second.
        Dim firstWidth As Single = ResolveNarrativeWidth(available.Width, gap, node)
        Dim secondWidth As Single = Math.Max(0.0F, available.Width - gap - firstWidth)
        Dim firstSize As SKSize = measureEngine.Measure(primary, context.WithBounds(New SKRect(0.0F, 0.0F, firstWidth, available.Height)))
        Dim secondSize As SKSize = measureEngine.Measure(secondary, context.WithBounds(New SKRect(0.0F, 0.0F, secondWidth, available.Height)))
        ' The height follows the taller pane, and the width claims all available space.
        Dim height As Single = Math.Max(firstSize.Height, secondSize.Height)
        Return New SKSize(available.Width + node.Padding.Horizontal, height + node.Padding.Vertical)
    End Function

    ''' <summary>
    '''     Arranges preserving intrinsic narrative width and giving the rest to focused work.
    ''' </summary>
    Friend Shared Sub Arrange(node As DRAVOLIOLayoutNode,
                              bounds As SKRect,
                              context As DRAVOLIOLayoutContext,
                              measureEngine As DRAVOLIOLayoutMeasureEngine,
                              arrangeEngine As DRAVOLIOLayoutArrangeEngine,
                              slots As System.Collections.Generic.IDictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot))
        If node Is Nothing OrElse node.ChildCount = 0 Then
            Return
        End If

        Dim contentBounds As SKRect = DRAVOLIOLayoutInset.ApplyInside(bounds, node.Padding)
        If contentBounds.IsEmpty OrElse contentBounds.Width <= 0.0F OrElse contentBounds.Height <= 0.0F Then
            Return
        End If

        Dim primary As DRAVOLIOLayoutNode = node.GetChild(0)
        Dim secondary As DRAVOLIOLayoutNode = If(node.ChildCount > 1, node.GetChild(1), Nothing)
        ' Here collapse depends only on a missing second child or a narrow content width, since
        ' the content rectangle is always finite.
        If secondary Is Nothing OrElse ShouldCollapse(contentBounds.Width, node) Then
            ' Padding was already removed, so the stack gets an empty inset. It also uses
            ' intrinsic sizing, start alignment, and the node's own spacing and cross alignment.
            Dim stacked As DRAVOLIOLayoutNode = DRAVOLIOLayoutBuilder.StackVertical(node.Children,
                                                                          node.Spacing,
                                                                          DRAVOLIOLayoutInset.Empty,
                                                                          node.Alignment,
                                                                          DRAVOLIOLayoutGroupSizingMode.Intrinsic,
                                                                          DRAVOLIOLayoutMainAlignment.Start)
            arrangeEngine.ArrangeCore(stacked, contentBounds, context, slots)
            Return
        End If

        Dim gap As Single = DRAVOLIOLayoutNode.SafeNonNegative(node.Spacing)
        Dim firstWidth As Single = ResolveNarrativeWidth(contentBounds.Width, gap, node)
        Dim secondWidth As Single = Math.Max(0.0F, contentBounds.Width - gap - firstWidth)
        Dim firstBounds As New SKRect(contentBounds.Left, contentBounds.Top, contentBounds.Left + firstWidth, contentBounds.Bottom)
        Dim secondLeft As Single = firstBounds.Right + gap
        ' The second pane's right edge is capped at the content's right edge.
        Dim secondBounds As New SKRect(secondLeft, contentBounds.Top, Math.Min(contentBounds.Right, secondLeft + secondWidth), contentBounds.Bottom)
        ' Only the first two children are arranged in split mode; any further children get no slot
        ' in this branch.
        arrangeEngine.ArrangeCore(primary, firstBounds, context, slots)
        arrangeEngine.ArrangeCore(secondary, secondBounds, context, slots)
    End Sub

    ''' <summary>
    ''' Stacks every visible child vertically: heights are summed with spacing between them, and the
    ''' width is the widest child, or the full available width when that is bounded.
    ''' </summary>
    Private Shared Function MeasureCollapsed(node As DRAVOLIOLayoutNode,
                                             contentAvailable As SKSize,
                                             context As DRAVOLIOLayoutContext,
                                             measureEngine As DRAVOLIOLayoutMeasureEngine) As SKSize
        Dim childContext As DRAVOLIOLayoutContext = context.WithBounds(New SKRect(0.0F, 0.0F, contentAvailable.Width, contentAvailable.Height))
        Dim width As Single = 0.0F
        Dim height As Single = 0.0F
        Dim visibleCount As Integer = 0

        For i As Integer = 0 To node.ChildCount - 1
            Dim child As DRAVOLIOLayoutNode = node.GetChild(i)
            If child Is Nothing Then
                Continue For
            End If

            Dim desired As SKSize = measureEngine.Measure(child, childContext)
            If desired.Width <= 0.0F AndAlso desired.Height <= 0.0F Then
                Continue For
            End If

            width = Math.Max(width, desired.Width)
            height += desired.Height
            visibleCount += 1
        Next

        If visibleCount > 1 Then
            height += node.Spacing * (visibleCount - 1)
        End If
        If IsFinitePositive(contentAvailable.Width) Then
            width = contentAvailable.Width
        End If

        Return New SKSize(width + node.Padding.Horizontal, height + node.Padding.Vertical)
    End Function

    Private Shared Function ResolveNarrativeWidth(totalWidth As Single,
                                                  gap As Single,
                                                  node As DRAVOLIOLayoutNode) As Single
        ' The gap is removed first. When nothing is left, the first pane gets no width.
        Dim usable As Single = Math.Max(0.0F, totalWidth - Math.Max(0.0F, gap))
        If usable <= 0.0F Then
            Return 0.0F
        End If

        Dim preferred As Single = If(node IsNot Nothing AndAlso node.SplitPaneNarrativeWidth > 0.0F,
                                     node.SplitPaneNarrativeWidth,
                                     340.0F)
        Dim minWidth As Single = 260.0F
        Dim maxWidth As Single = usable * 0.34F
        Dim narrativeWidth As Single = Math.Min(preferred, maxWidth)
        ' Below the 260 floor the first pane takes all usable width, leaving the second pane at 0.
        If usable < minWidth Then
            Return usable
        End If
        ' The preferred width (the node's value or 340) is capped at 34% of usable, raised to 260,
        ' and kept within usable. For example, usable 700 gives 238, which is raised to 260.
        Return Math.Min(usable, Math.Max(minWidth, narrativeWidth))
    End Function

    ''' <summary>
    ''' The minimum defaults to 760 when the node sets none. A non-finite or non-positive width
    ''' never collapses here.
    ''' </summary>
    Private Shared Function ShouldCollapse(width As Single, node As DRAVOLIOLayoutNode) As Boolean
        Dim minimum As Single = If(node IsNot Nothing AndAlso node.SplitPaneMinimumWidth > 0.0F,
                                   node.SplitPaneMinimumWidth,
                                   760.0F)
        Return IsFinitePositive(width) AndAlso width < minimum
    End Function

    ''' <summary>
    ''' Returns false for zero, negatives, NaN and both infinities.
    ''' </summary>
    Private Shared Function IsFinitePositive(value As Single) As Boolean
        Return value > 0.0F AndAlso Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
    End Function
End Class
End Namespace
