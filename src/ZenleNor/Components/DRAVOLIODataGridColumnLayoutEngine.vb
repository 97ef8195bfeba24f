' Lays out every column of a data grid in pixel space without viewport culling. Pinned leading
' columns sit from the content rect's left edge, and the remaining columns follow the pinned band,
' shifted left by the horizontal scroll offset. Resolve walks the columns once with a running
' logical width, so each visible column's logical edges are measured from zero across pinned and
' scrollable columns alike. Null or hidden columns get an empty rect and -1 edges, which keeps
' every output list index-aligned with the input. ResolveTotalWidthPx sums the same widths without
' building rectangles.
Namespace ZenleNor.Components
    ''' <summary>
    ''' Stateless layout that places every visible column with no viewport culling. It uses the same
    ''' width and pinning rules as DRAVOLIODataGridColumnViewportCache.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridColumnLayoutEngine
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The realization plan lists every visible column index, with the range 0 to Count-1 (or
        ''' -1 when there are no columns) and zero overscan, because nothing is culled here.
        ''' </summary>
        Friend Shared Function Resolve(columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
                                       contentRectPx As SkiaSharp.SKRect,
                                       dpi As Single,
                                       Optional horizontalOffsetPx As Single = 0.0F,
                                       Optional pinnedLeadingColumnCount As Integer = 0) As DRAVOLIODataGridColumnLayout
            Dim columnRects As New List(Of SkiaSharp.SKRect)()
            Dim logicalLeftEdges As New List(Of Single)()
            Dim logicalRightEdges As New List(Of Single)()
            Dim realizedColumnIndices As New List(Of Integer)()
            Dim safeDpi = ResolveSafeDpi(dpi)
            ' A negative offset is clamped to zero, so scrollable columns are never pushed right
            ' into the space after the pinned band.
            Dim scrollOffset = Math.Max(0.0F, horizontalOffsetPx)
            ' The requested pin count is clamped to the range 0 to Count; for example, asking for
            ' 5 pinned columns with 3 columns pins 3.
            Dim pinnedCount = If(columns Is Nothing,
                0,
                Math.Min(Math.Max(0, pinnedLeadingColumnCount), columns.Count))
            Dim pinnedWidth = DRAVOLIODataGridPinnedColumnPolicy.ResolvePinnedWidthPx(columns, pinnedCount, safeDpi)
            Dim pinnedX = contentRectPx.Left
            ' Scrollable columns start just after the pinned band, minus the scroll offset. With
            ' Left 10, pinned width 80 and offset 30, the first scrollable column starts at x=60,
            ' under the pinned band.
            Dim scrollableX = contentRectPx.Left + pinnedWidth - scrollOffset
            Dim totalWidthPx As Single = 0.0F
            If columns IsNot Nothing Then
                For index = 0 To columns.Count - 1
                    Dim column = columns(index)
                    ' Placeholders are added for skipped columns so that index i in every output
                    ' list still refers to columns(i).
                    If column Is Nothing OrElse Not column.IsVisible Then
                        columnRects.Add(SkiaSharp.SKRect.Empty)
                        logicalLeftEdges.Add(-1.0F)
                        logicalRightEdges.Add(-1.0F)
                        Continue For
                    End If

                    Dim widthPx = ResolveColumnWidthPx(column, safeDpi)
                    Dim columnLogicalLeft = totalWidthPx
                    Dim columnLogicalRight = totalWidthPx + widthPx
                    totalWidthPx = columnLogicalRight
                    realizedColumnIndices.Add(index)
                    ' A hidden column below pinnedCount is still counted as pinned, but it adds no
                    ' width to the pinned band.
                    If index < pinnedCount Then
                        Dim pinnedRect As New SkiaSharp.SKRect(pinnedX,
                                                               contentRectPx.Top,
                                                               pinnedX + widthPx,
                                                               contentRectPx.Bottom)
                        columnRects.Add(pinnedRect)
                        pinnedX += widthPx
                    Else
                        Dim scrollableRect As New SkiaSharp.SKRect(scrollableX,
                                                                   contentRectPx.Top,
                                                                   scrollableX + widthPx,
                                                                   contentRectPx.Bottom)
                        columnRects.Add(scrollableRect)
                        scrollableX += widthPx
                    End If

                    logicalLeftEdges.Add(columnLogicalLeft)
                    logicalRightEdges.Add(columnLogicalRight)
                Next
            End If

            Dim realizationPlan As New DRAVOLIODataGridColumnRealizationPlan(
                realizedColumnIndices,
                0,
                If(columns Is Nothing, -1, columns.Count - 1),
                0.0F)

            Return New DRAVOLIODataGridColumnLayout(columnRects,
                                               logicalLeftEdges,
                                               logicalRightEdges,
                                               totalWidthPx,
                                               contentRectPx,
                                               pinnedCount,
                                               pinnedWidth,
                                               realizationPlan)
        End Function

        Friend Shared Function ResolveTotalWidthPx(columns As IReadOnlyList(Of DRAVOLIODataGridColumn),
                                                   dpi As Single) As Single
            Dim safeDpi = ResolveSafeDpi(dpi)
            Dim totalWidthPx As Single = 0.0F
            If columns IsNot Nothing Then
                For Each column In columns
                    If column Is Nothing OrElse Not column.IsVisible Then
                        Continue For
                    End If

                    totalWidthPx += ResolveColumnWidthPx(column, safeDpi)
                Next
            End If

            ' The clamp keeps the result at zero or above if column widths sum to a negative
            ' value.
            Return Math.Max(0.0F, totalWidthPx)
        End Function

        ''' <summary>
        ''' The width is the larger of MinWidthDip and WidthDip, scaled by the safe DPI. For
        ''' example, Min 40 and Width 30 at DPI 1.5 gives 60 px.
        ''' </summary>
        Private Shared Function ResolveColumnWidthPx(column As DRAVOLIODataGridColumn, dpi As Single) As Single
            If column Is Nothing Then
                Return 0.0F
            End If

            ' Same width rule as DRAVOLIODataGridColumnViewportCache, kept in step so both layouts
            ' agree.
            Return Math.Max(column.MinWidthDip, column.WidthDip) * ResolveSafeDpi(dpi)
        End Function

        Private Shared Function ResolveSafeDpi(dpi As Single) As Single
            ' A zero, negative, NaN or infinite DPI falls back to 1, so widths stay finite.
            Return If(dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi), 1.0F, dpi)
        End Function
    End Class
End Namespace
