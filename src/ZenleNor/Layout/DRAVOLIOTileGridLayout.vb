' Lays children out as a grid of equal-size tiles, filled row by row. Measure and Arrange both
' collect the children that report a non-empty size. They derive one tile size from the node's
' explicit tile dimensions or the largest child, then work out how many columns fit the available
' width within the node's column limits. Measure returns the grid extent plus padding. Arrange
' repeats the measurement against the padded content rectangle, aligns the grid horizontally and
' gives each child a clipped cell through the arrange engine, forcing its outer size to the tile
' size.
Imports ZenleNor.Controls

Namespace ZenleNor.Layout
Friend NotInheritable Class DRAVOLIOTileGridLayout
    ''' <summary>
    ''' Tile edge used on an axis when neither an explicit tile size nor any measured child gives a
    ''' positive value.
    ''' </summary>
    Private Const EngineFallbackTileWidthDip As Single = 100.0F
    Private Const EngineFallbackTileHeightDip As Single = 100.0F

    Private Sub New()
    End Sub

    Friend Shared Function Measure(node As DRAVOLIOLayoutNode,
                                   context As DRAVOLIOLayoutContext,
                                   measureEngine As DRAVOLIOLayoutMeasureEngine) As SkiaSharp.SKSize
        Dim measuredChildren As New List(Of DRAVOLIOLayoutNode)(node.ChildCount)
        Dim measuredSizes As New List(Of SkiaSharp.SKSize)(node.ChildCount)
        CollectMeasuredChildren(node, context, measureEngine, measuredChildren, measuredSizes)
        ' With no visible children, the measured size is just the padding.
        If measuredChildren.Count = 0 Then Return New SkiaSharp.SKSize(node.Padding.Horizontal, node.Padding.Vertical)

        Dim available = DRAVOLIOLayoutMeasureEngine.AvailableInside(context, node.Padding)
        Dim tileSize = ResolveTileSize(node, measuredSizes)
        Dim columns = ResolveColumns(node, available.Width, tileSize.Width, measuredChildren.Count)
        ' Rows round up: 7 children in 3 columns need 3 rows.
        Dim rows = CInt(Math.Ceiling(measuredChildren.Count / Math.Max(1, columns)))
        Dim gridWidth = ResolveGridWidth(columns, tileSize.Width, node.Spacing)
        Dim gridHeight = ResolveGridHeight(rows, tileSize.Height, node.Spacing)
        Return New SkiaSharp.SKSize(gridWidth + node.Padding.Horizontal, gridHeight + node.Padding.Vertical)
    End Function

    Friend Shared Sub Arrange(node As DRAVOLIOLayoutNode,
                              bounds As SkiaSharp.SKRect,
                              context As DRAVOLIOLayoutContext,
                              measureEngine As DRAVOLIOLayoutMeasureEngine,
                              arrangeEngine As DRAVOLIOLayoutArrangeEngine,
                              slots As IDictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot))
        Dim content = DRAVOLIOLayoutInset.ApplyInside(bounds, node.Padding)
        ' Nothing is placed when the padding leaves no positive area.
        If content.IsEmpty OrElse content.Width <= 0.0F OrElse content.Height <= 0.0F Then Return

        Dim measuredChildren As New List(Of DRAVOLIOLayoutNode)(node.ChildCount)
        Dim measuredSizes As New List(Of SkiaSharp.SKSize)(node.ChildCount)
        ' Children are measured against the content rectangle, so column fitting here uses the
        ' width left after padding. A missing context is replaced by one with density Default and
        ' DPI scale 1.
        Dim measuredContext = If(context, New DRAVOLIOLayoutContext(content, DRAVOLIOControlDensity.Default, 1.0F, CType(Nothing, Theming.JalriRexContext), CType(Nothing, DRAVOLIOSizeLayoutDiagnosticBag)))
        CollectMeasuredChildren(node, measuredContext.WithBounds(content), measureEngine, measuredChildren, measuredSizes)
        If measuredChildren.Count = 0 Then Return

        Dim tileSize = ResolveTileSize(node, measuredSizes)
        If tileSize.Width <= 0.0F OrElse tileSize.Height <= 0.0F Then Return

        Dim columns = ResolveColumns(node, content.Width, tileSize.Width, measuredChildren.Count)
        Dim resolvedColumns = Math.Max(1, columns)
        Dim gridWidth = ResolveGridWidth(resolvedColumns, tileSize.Width, node.Spacing)
        Dim left = ResolveAlignedLeft(content, gridWidth, node.MainAlignment)
        Dim index = 0
        ' Children fill left to right, then top to bottom; with 3 columns, index 4 lands in column
        ' 1 of row 1.
        While index <= measuredChildren.Count - 1
            Dim column = index Mod resolvedColumns
            Dim row = index \ resolvedColumns
            Dim x = left + column * (tileSize.Width + node.Spacing)
            Dim y = content.Top + row * (tileSize.Height + node.Spacing)
            ' Once a row starts at or below the content bottom, no later child is arranged, so
            ' those children get no slot.
            If y >= content.Bottom Then Exit While
            ' Cells are clipped to the content edges. A cell starting at or past the right edge
            ' clips to zero width and is skipped, while later indices continue; this can happen
            ' when minimum columns force a grid wider than the content.
            Dim right = Math.Min(content.Right, x + tileSize.Width)
            Dim bottom = Math.Min(content.Bottom, y + tileSize.Height)
            If right <= x OrElse bottom <= y Then
                index += 1
                Continue While
            End If

            Dim cellBounds = New SkiaSharp.SKRect(x, y, right, bottom)
            ' The child is arranged with its outer size forced to the full tile size, even when
            ' its cell was clipped smaller.
            arrangeEngine.ArrangeCore(measuredChildren(index).WithForcedOuterSize(tileSize.Width, tileSize.Height), cellBounds, context, slots)
            index += 1
        End While
    End Sub

    Private Shared Sub CollectMeasuredChildren(node As DRAVOLIOLayoutNode,
                                               context As DRAVOLIOLayoutContext,
                                               measureEngine As DRAVOLIOLayoutMeasureEngine,
                                               measuredChildren As IList(Of DRAVOLIOLayoutNode),
                                               measuredSizes As IList(Of SkiaSharp.SKSize))
        If node Is Nothing OrElse measureEngine Is Nothing OrElse measuredChildren Is Nothing OrElse measuredSizes Is Nothing Then Return
        ' Without a context, children are measured against unbounded space.
        Dim measureContext = If(context, New DRAVOLIOLayoutContext(New SkiaSharp.SKRect(0.0F, 0.0F, Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, CType(Nothing, Theming.JalriRexContext), CType(Nothing, DRAVOLIOSizeLayoutDiagnosticBag)))
        For index = 0 To node.ChildCount - 1
            Dim child = node.GetChild(index)
            If child Is Nothing Then Continue For
            Dim childSize = measureEngine.Measure(child, measureContext)
            ' Children whose measured width and height are both non-positive are left out; a child
            ' with only one zero dimension is still kept.
            If childSize.Width <= 0.0F AndAlso childSize.Height <= 0.0F Then Continue For
            measuredChildren.Add(child)
            measuredSizes.Add(childSize)
        Next
    End Sub

    Private Shared Function ResolveTileSize(node As DRAVOLIOLayoutNode,
                                           measuredSizes As IEnumerable(Of SkiaSharp.SKSize)) As SkiaSharp.SKSize
        ' Explicit tile dimensions win only when both are positive. Otherwise each axis takes the
        ' larger of its explicit value and the widest or tallest child: TileWidth 80 with children
        ' 60 and 120 wide gives 120.
        Dim explicitWidth = DRAVOLIOLayoutNode.SafeNonNegative(If(node Is Nothing, 0.0F, node.TileWidth))
        Dim explicitHeight = DRAVOLIOLayoutNode.SafeNonNegative(If(node Is Nothing, 0.0F, node.TileHeight))
        If explicitWidth > 0.0F AndAlso explicitHeight > 0.0F Then
            Return New SkiaSharp.SKSize(explicitWidth, explicitHeight)
        End If

        Dim width = explicitWidth
        Dim height = explicitHeight
        If measuredSizes IsNot Nothing Then
            For Each measuredSize In measuredSizes
                width = Math.Max(width, measuredSize.Width)
                height = Math.Max(height, measuredSize.Height)
            Next
        End If
        ' Falls back to 100 on any axis still at zero.
        Return New SkiaSharp.SKSize(If(width <= 0.0F, EngineFallbackTileWidthDip, width),
                                   If(height <= 0.0F, EngineFallbackTileHeightDip, height))
    End Function

    Private Shared Function ResolveColumns(node As DRAVOLIOLayoutNode,
                                          availableWidth As Single,
                                          tileWidth As Single,
                                          childCount As Integer) As Integer
        Dim count = Math.Max(0, childCount)
        If count = 0 Then Return 1

        ' Tile width is at least 1, so the division below never divides by zero.
        Dim resolvedTileWidth = Math.Max(1.0F, DRAVOLIOLayoutNode.SafeNonNegative(tileWidth))
        Dim minColumns = Math.Max(1, If(node Is Nothing, 1, node.MinColumns))
        Dim maxColumns = If(node Is Nothing, 0, node.MaxColumns)
        ' A positive maximum is raised to at least the minimum; zero or a negative value means
        ' there is no maximum.
        If maxColumns > 0 Then maxColumns = Math.Max(minColumns, maxColumns)

        Dim fitColumns As Integer
        Dim result As Integer
        If IsFinitePositive(availableWidth) Then
            Dim spacing = Math.Max(0.0F, If(node Is Nothing, 0.0F, node.Spacing))
            Dim unit = resolvedTileWidth + spacing
            ' Adding one spacing to the width accounts for n tiles needing only n-1 gaps. For
            ' example, width 330, tile 100 and spacing 10 give floor(340/110) = 3 columns.
            fitColumns = CInt(Math.Floor(CDbl((availableWidth + spacing) / unit)))
            fitColumns = Math.Max(1, fitColumns)
        Else
            ' Unbounded width puts every child in one row, subject to the limits below.
            fitColumns = count
        End If

        ' Order matters: the minimum is applied first, then the maximum, then the child count. So
        ' fit 1, min 2, max 4 with 3 children gives 2, while min 5 with 3 children gives 3.
        result = fitColumns
        result = Math.Max(result, minColumns)
        If maxColumns > 0 Then result = Math.Min(result, maxColumns)
        result = Math.Min(result, count)
        Return Math.Max(1, result)
    End Function

    Private Shared Function ResolveGridWidth(columns As Integer,
                                            tileWidth As Single,
                                            spacing As Single) As Single
        Dim resolvedColumns = Math.Max(1, columns)
        ' Tiles plus the gaps between them: 3 columns of 100 with spacing 10 give 320.
        Return Math.Max(0.0F, tileWidth) * resolvedColumns + Math.Max(0.0F, spacing) * Math.Max(0, resolvedColumns - 1)
    End Function

    Private Shared Function ResolveGridHeight(rows As Integer,
                                             tileHeight As Single,
                                             spacing As Single) As Single
        Dim resolvedRows = Math.Max(1, rows)
        Return Math.Max(0.0F, tileHeight) * resolvedRows + Math.Max(0.0F, spacing) * Math.Max(0, resolvedRows - 1)
    End Function

    Private Shared Function ResolveAlignedLeft(content As SkiaSharp.SKRect,
                                              gridWidth As Single,
                                              alignment As DRAVOLIOLayoutMainAlignment) As Single
        ' Leftover width sets the offset: content 400 wide with a 320-wide grid gives 40 when
        ' centered or 80 at the end. A grid wider than the content, or any other alignment, starts
        ' at the left edge.
        Dim remaining = Math.Max(0.0F, content.Width - Math.Max(0.0F, gridWidth))
        If alignment = DRAVOLIOLayoutMainAlignment.Center Then Return content.Left + remaining / 2.0F
        If alignment = DRAVOLIOLayoutMainAlignment.[End] Then Return content.Left + remaining
        Return content.Left
    End Function

    Private Shared Function IsFinitePositive(value As Single) As Boolean
        ' Excludes zero, negatives, NaN and infinities, so only a real width drives column
        ' fitting.
        Return value > 0.0F AndAlso Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
    End Function
End Class
End Namespace
