' Measures and arranges children into a fixed number of equal-width columns, filling rows left to
' right. Both passes skip null children and children with no positive width or height, then assign
' each survivor to row index \ columns by its position in that filtered list. Measure returns the
' summed row heights plus spacing, with either the available width or the widest child times the
' column count. Arrange also asks the measure engine for each child's size result to get a minimum
' height and a can-grow flag, and turns each row into an axis allocation. It then places cells
' from the top with the heights the allocator assigns, stopping once the cursor reaches the
' bottom.
Imports System.Collections.ObjectModel
Imports SkiaSharp
Imports ZenleNor.Controls

Namespace ZenleNor.Layout
''' <summary>
''' Lays out children row-major in Columns equal-width cells. Each row takes its tallest cell, and
''' the rows then share the content height through DRAVOLIOLayoutAxisAllocator.
''' </summary>
Friend NotInheritable Class DRAVOLIOGridLayout
    ''' <summary>
    ''' All members are Shared; the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    '''     Measures children into equal columns. Grid is row-major and uses Columns.
    ''' </summary>
    Friend Shared Function Measure(node As DRAVOLIOLayoutNode, context As DRAVOLIOLayoutContext, measureEngine As DRAVOLIOLayoutMeasureEngine) As SKSize
        If node.ChildCount = 0 Then
            Return New SKSize(node.Padding.Horizontal, node.Padding.Vertical)
        End If

        ' A Columns value of zero or less is treated as one column.
        Dim columns As Integer = Math.Max(1, node.Columns)
        Dim available As SKSize = DRAVOLIOLayoutMeasureEngine.AvailableInside(context, node.Padding)
        Dim perItemWidth As Single = ResolveCellWidth(available.Width, columns, node.Spacing)
        ' With a bounded width each child is measured at one cell's width; for example, 300 wide,
        ' 3 columns and spacing 6 give (300 − 12) / 3 = 96. Otherwise the available width itself
        ' is passed on.
        Dim childWidth As Single = If(IsFinitePositive(available.Width), perItemWidth, available.Width)
        ' Each child sees the full available height, not a per-row share.
        Dim childContext As DRAVOLIOLayoutContext = context.WithBounds(New SKRect(0.0F, 0.0F, childWidth, available.Height))
        Dim desiredSizes As New List(Of SKSize)(node.ChildCount)
        Dim measuredChildWidth As Single = 0.0F
        Dim measuredChildHeight As Single = 0.0F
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

            desiredSizes.Add(desired)
            measuredChildWidth = Math.Max(measuredChildWidth, desired.Width)
            measuredChildHeight = Math.Max(measuredChildHeight, desired.Height)
        Next

        If desiredSizes.Count = 0 Then
            Return New SKSize(node.Padding.Horizontal, node.Padding.Vertical)
        End If

        ' Row count is rounded up; for example, 7 children in 3 columns make 3 rows, with one cell
        ' in the last.
        Dim rows As Integer = CInt(Math.Ceiling(desiredSizes.Count / columns))
        Dim rowHeights(rows - 1) As Single
        For i As Integer = 0 To desiredSizes.Count - 1
            Dim row As Integer = i \ columns
            ' In equal-size mode every row takes the tallest child's height.
            Dim itemHeight As Single = If(equalSize, measuredChildHeight, desiredSizes(i).Height)
            rowHeights(row) = Math.Max(rowHeights(row), itemHeight)
        Next

        Dim totalHeight As Single = 0.0F
        For Each rowHeight As Single In rowHeights
            totalHeight += rowHeight
        Next
        ' Spacing goes only between rows, never after the last one.
        If rows > 1 Then
            totalHeight += node.Spacing * (rows - 1)
        End If

        Dim totalWidth As Single
        ' A bounded width is claimed in full whatever the children need. Otherwise the width is
        ' the widest child times the column count plus the gaps, even when there are fewer
        ' children than columns; for example, widest 80, 3 columns and spacing 6 give 252.
        If IsFinitePositive(available.Width) Then
            totalWidth = available.Width
        Else
            totalWidth = measuredChildWidth * columns + node.Spacing * Math.Max(0, columns - 1)
        End If

        Return New SKSize(totalWidth + node.Padding.Horizontal, totalHeight + node.Padding.Vertical)
    End Function

    ''' <summary>
    '''     Arranges grid children row-major. Columns is resolved from DRAVOLIOLayoutNode.Columns.
    ''' </summary>
    Friend Shared Sub Arrange(node As DRAVOLIOLayoutNode,
                              bounds As SKRect,
                              context As DRAVOLIOLayoutContext,
                              measureEngine As DRAVOLIOLayoutMeasureEngine,
                              arrangeEngine As DRAVOLIOLayoutArrangeEngine,
                              slots As System.Collections.Generic.IDictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot))
        Dim contentBounds As SKRect = DRAVOLIOLayoutInset.ApplyInside(bounds, node.Padding)
        If contentBounds.IsEmpty OrElse contentBounds.Width <= 0.0F OrElse contentBounds.Height <= 0.0F OrElse node.ChildCount = 0 Then
            Return
        End If

        Dim columns As Integer = Math.Max(1, node.Columns)
        ' For example, 400 wide, 4 columns and spacing 8 give (400 − 24) / 4 = 94 per cell.
        Dim cellWidth As Single = Math.Max(0.0F, (contentBounds.Width - node.Spacing * Math.Max(0, columns - 1)) / columns)
        ' Children are measured against the first column's rectangle at the full content height.
        Dim childContext As DRAVOLIOLayoutContext = context.WithBounds(New SKRect(contentBounds.Left, contentBounds.Top, contentBounds.Left + cellWidth, contentBounds.Bottom))
        Dim children As New List(Of DRAVOLIOLayoutNode)(node.ChildCount)
        Dim desired As New List(Of SKSize)(node.ChildCount)
        Dim minHeights As New List(Of Single)(node.ChildCount)
        Dim growth As New List(Of Boolean)(node.ChildCount)
        Dim measuredChildWidth As Single = 0.0F
        Dim measuredChildHeight As Single = 0.0F
        Dim equalWidth As Boolean = UsesEqualWidth(node)
        Dim equalSize As Boolean = UsesEqualSize(node)

        For i As Integer = 0 To node.ChildCount - 1
            Dim child As DRAVOLIOLayoutNode = node.GetChild(i)
            If child Is Nothing Then
                Continue For
            End If

            Dim size As SKSize = measureEngine.Measure(child, childContext)
            If size.Width <= 0.0F AndAlso size.Height <= 0.0F Then
                Continue For
            End If

            children.Add(child)
            desired.Add(size)
            ' A second query to the measure engine per child supplies the minimum size and growth
            ' flag. It yields Nothing when the child has no control.
            Dim sizeResult As DRAVOLIOSizeResult = ResolveControlSizeResult(child, childContext, measureEngine)
            minHeights.Add(ResolveMinimumHeight(child, size, sizeResult))
            ' A child can grow only when a size result exists and reports CanGrowHeight.
            growth.Add(sizeResult IsNot Nothing AndAlso sizeResult.CanGrowHeight)
            measuredChildWidth = Math.Max(measuredChildWidth, size.Width)
            measuredChildHeight = Math.Max(measuredChildHeight, size.Height)
        Next

        If children.Count = 0 Then
            Return
        End If

        Dim rows As Integer = CInt(Math.Ceiling(children.Count / columns))
        Dim rowHeights(rows - 1) As Single
        Dim rowMins(rows - 1) As Single
        Dim rowGrowth(rows - 1) As Boolean
        ' Each row keeps its tallest desired height, its largest minimum height, and a growth flag
        ' set if any cell in it can grow.
        For i As Integer = 0 To desired.Count - 1
            Dim row As Integer = i \ columns
            Dim desiredHeight As Single = If(equalSize, measuredChildHeight, desired(i).Height)
            rowHeights(row) = Math.Max(rowHeights(row), desiredHeight)
            rowMins(row) = Math.Max(rowMins(row), minHeights(i))
            rowGrowth(row) = rowGrowth(row) OrElse growth(i)
        Next

        Dim rowBudgets As New List(Of DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOGridRowBudget))(rows)
        For row As Integer = 0 To rows - 1
            ' Every row passes the same trailing values (two zeros and 1.0), so rows differ only
            ' in desired height, minimum height and growth.
            rowBudgets.Add(New DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOGridRowBudget)(New DRAVOLIOGridRowBudget(row), rowHeights(row), rowMins(row), 0.0F, 0.0F, rowGrowth(row), 1.0F))
        Next
        ' The allocator splits the content height among the rows, given the spacing between them.
        ' Rows are then placed in the order it returns, mapped back through RowIndex.
        Dim allocatedRows As ReadOnlyCollection(Of DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOGridRowBudget)) = DRAVOLIOLayoutAxisAllocator.Allocate(Of DRAVOLIOGridRowBudget)(rowBudgets, contentBounds.Height, node.Spacing)

        Dim y As Single = contentBounds.Top
        For Each rowAllocation As DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOGridRowBudget) In allocatedRows
            If rowAllocation Is Nothing OrElse rowAllocation.Item Is Nothing Then
                Continue For
            End If

            Dim row As Integer = rowAllocation.Item.RowIndex
            Dim x As Single = contentBounds.Left
            ' The assigned height is cut to the space left below y; for example, a bottom of 300,
            ' y at 250 and an assigned height of 80 give a row 50 high.
            Dim rowHeight As Single = Math.Max(0.0F, Math.Min(rowAllocation.AssignedPrimary, Math.Max(0.0F, contentBounds.Bottom - y)))
            For column As Integer = 0 To columns - 1
                Dim index As Integer = row * columns + column
                ' The last row may be partial, so the column loop stops at the first missing
                ' child.
                If index >= children.Count Then
                    Exit For
                End If

                Dim forcedWidth As Single = If(equalWidth, measuredChildWidth, 0.0F)
                Dim forcedHeight As Single = If(equalSize, measuredChildHeight, 0.0F)
                ' Growable cells are forced to at least the row height so they fill their row.
                ' Other cells keep the equal-size height, or 0.
                If index < growth.Count AndAlso growth(index) Then
                    forcedHeight = Math.Max(forcedHeight, rowHeight)
                End If
                ' The cell rectangle always spans the full cell width and row height, whatever the
                ' child's desired width.
                arrangeEngine.ArrangeCore(children(index).WithForcedOuterSize(forcedWidth, forcedHeight),
                                          New SKRect(x, y, x + cellWidth, y + rowHeight),
                                          context,
                                          slots)
                x += cellWidth + node.Spacing
            Next

            y += rowHeight + node.Spacing
            ' Once the cursor reaches the bottom, later rows are not arranged and their children
            ' get no slot.
            If y >= contentBounds.Bottom Then
                Exit For
            End If
        Next
    End Sub

    Private Shared Function ResolveControlSizeResult(child As DRAVOLIOLayoutNode,
                                                     childContext As DRAVOLIOLayoutContext,
                                                     measureEngine As DRAVOLIOLayoutMeasureEngine) As DRAVOLIOSizeResult
        ' Any missing piece yields Nothing, which callers treat as "no minimum and no growth".
        If child Is Nothing OrElse child.Control Is Nothing OrElse childContext Is Nothing OrElse measureEngine Is Nothing Then
            Return Nothing
        End If

        Return measureEngine.ResolveControlSizeResult(child, childContext.AvailableSize, childContext)
    End Function

    ''' <summary>
    ''' Combines the control's minimum height with the child's vertical margin, never exceeding the
    ''' desired height. For example, desired 40, MinSize 30 and margin 4 give 34. Without a size
    ''' result the minimum is 0.
    ''' </summary>
    Private Shared Function ResolveMinimumHeight(child As DRAVOLIOLayoutNode,
                                                 desired As SKSize,
                                                 measuredResult As DRAVOLIOSizeResult) As Single
        If measuredResult Is Nothing Then
            Return 0.0F
        End If

        Dim marginVertical As Single = 0.0F
        If child IsNot Nothing Then
            marginVertical = child.Margin.Vertical
        End If
        Return Math.Min(Math.Max(0.0F, desired.Height), Math.Max(0.0F, measuredResult.MinSize.Height + marginVertical))
    End Function

    Private Shared Function ResolveCellWidth(availableWidth As Single, columns As Integer, spacing As Single) As Single
        ' An unbounded or non-positive width gives 0; Measure then ignores this value and passes
        ' the available width through instead.
        If Not IsFinitePositive(availableWidth) Then
            Return 0.0F
        End If

        Dim count As Integer = Math.Max(1, columns)
        Dim totalSpacing As Single = DRAVOLIOLayoutNode.SafeNonNegative(spacing) * Math.Max(0, count - 1)
        Return Math.Max(0.0F, (availableWidth - totalSpacing) / count)
    End Function

    Private Shared Function IsFinitePositive(value As Single) As Boolean
        Return value > 0.0F AndAlso Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
    End Function

    Private Shared Function UsesEqualWidth(node As DRAVOLIOLayoutNode) As Boolean
        Return node IsNot Nothing AndAlso
               (node.GroupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth OrElse
                node.GroupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize)
    End Function

    Private Shared Function UsesEqualSize(node As DRAVOLIOLayoutNode) As Boolean
        Return node IsNot Nothing AndAlso node.GroupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
    End Function

    ''' <summary>
    ''' Carries a row index through the allocator so each allocation can be mapped back to its row;
    ''' negative indices are clamped to 0.
    ''' </summary>
    Private NotInheritable Class DRAVOLIOGridRowBudget
        Friend ReadOnly Property RowIndex As Integer

        Friend Sub New(rowIndex As Integer)
            Me._RowIndex = Math.Max(0, rowIndex)
        End Sub
    End Class
End Class
End Namespace
