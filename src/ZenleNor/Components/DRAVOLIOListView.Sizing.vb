' Answers the layout system's size questions for the list view: preferred size, minimum size and
' scrollable content size. Measurement takes two passes. A first viewport height from the raw dip
' settings feeds a responsive layout plan, and the plan's row and header heights then give the
' final preferred height. Content width comes from the visible Details columns or from the widest
' item text, and content height depends on the view mode.
Imports SkiaSharp
Imports ZenleNor.Composition
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Intrinsic Size and Layout Participation "

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' Two passes are needed because the plan depends on the viewport size, and the viewport size
    ''' depends on the preferred height. The second viewport is what the desired size and content
    ''' size are computed from.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim initialHeight As Single = ResolvePreferredViewportHeight(Nothing)
        Dim viewportSize As SKSize = ResolveIntrinsicViewportSize(sizeContext, initialHeight)

        Dim plan As DRAVOLIOListViewLayoutPlan = DRAVOLIOListViewLayoutPlan.Create(
            DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(sizeContext.IntegrationContext, viewportSize, intent, DRAVOLIOListViewLayoutPlan.Thresholds),
            _viewMode,
            _rowHeightDip,
            _headerHeightDip,
            _itemIconSizeDip)

        Dim preferredHeight As Single = ResolvePreferredViewportHeight(plan)
        viewportSize = ResolveIntrinsicViewportSize(sizeContext, preferredHeight)

        Dim contentSize As SKSize = GetDesiredScrollContentSize(sizeContext, viewportSize)
        Dim desiredSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewDesiredSize(viewportSize, contentSize, preferredHeight)
        Dim minimumSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewMinimumSize()

        Return DRAVOLIOSizeResolver.FromMeasured(
            desiredSize,
            minimumSize,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            intent,
            sizeContext,
            True,
            True,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionContentInset(),
            DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(CollectionTokens.SurfaceVisualOverflowDip),
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    ''' <summary>
    ''' The plan is built from the given viewport and the control's SizeIntent, so content sizing
    ''' follows the same responsive rules as measurement.
    ''' </summary>
    Friend Function GetDesiredScrollContentSize(context As DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize Implements IMASScrollContentSizeContract.GetDesiredScrollContentSize
        Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)

        Dim plan As DRAVOLIOListViewLayoutPlan = DRAVOLIOListViewLayoutPlan.Create(
            DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(sizeContext.IntegrationContext, viewportSize, SizeIntent, DRAVOLIOListViewLayoutPlan.Thresholds),
            _viewMode,
            _rowHeightDip,
            _headerHeightDip,
            _itemIconSizeDip)

        Dim contentWidth As Single = ResolveContentWidthDip(sizeContext, viewportSize, plan)
        Dim contentHeight As Single = ResolveContentHeightDip(viewportSize, plan)

        Return New SKSize(contentWidth, contentHeight)
    End Function

    Private Function ResolveIntrinsicViewportSize(context As DRAVOLIOSizeContext, preferredHeight As Single) As SKSize
        Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewViewportSize(context.AvailableSize.Width, preferredHeight)
    End Function

    ''' <summary>
    ''' Converts plan pixel heights back to dip by dividing by the plan dpi; a missing or
    ''' non-positive dpi counts as 1. Without a plan, the configured dip values are used. The header
    ''' height is only counted in Details view.
    ''' </summary>
    Private Function ResolvePreferredViewportHeight(plan As DRAVOLIOListViewLayoutPlan) As Single
        Dim planDpi As Single = If(plan Is Nothing OrElse plan.Dpi <= 0.0F, 1.0F, plan.Dpi)
        Dim rowHeight As Single = If(plan Is Nothing, _rowHeightDip, plan.RowHeightPx / planDpi)
        Dim headerHeight As Single = If(plan Is Nothing, _headerHeightDip, plan.HeaderHeightPx / planDpi)

        Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewPreferredViewportHeight(_items.Count, rowHeight, _viewMode = DRAVOLIOListViewMode.Details, headerHeight)
    End Function

    ''' <summary>
    ''' Without a measure context, sizing assumes unbounded space, default density and scale 1.
    ''' </summary>
    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, DirectCast(Nothing, JalriRexContext))
        End If

        Return context.ToSizeContext()
    End Function

    ''' <summary>
    ''' In Details view with columns, the width is the sum of the visible columns, each at least its
    ''' minimum width, plus padding on both sides. Columns of 120 and 80 dip with 8 dip padding give
    ''' 216 dip. If no column is visible, or in the other modes, each item's body text is measured
    ''' unwrapped. The widest result then goes to the shared width resolver together with the
    ''' viewport width.
    ''' </summary>
    Private Function ResolveContentWidthDip(context As DRAVOLIOSizeContext, viewportSize As SKSize, plan As DRAVOLIOListViewLayoutPlan) As Single
        Dim planDpi As Single = If(plan Is Nothing OrElse plan.Dpi <= 0.0F, 1.0F, plan.Dpi)
        Dim paddingDip As Single = If(plan Is Nothing, CollectionTokens.SurfaceInnerPaddingDip, plan.SurfacePaddingPx / planDpi)

        If _viewMode = DRAVOLIOListViewMode.Details AndAlso _columns.Count > 0 Then
            Dim columnsWidth As Single = 0.0F

            For Each column As DRAVOLIOListViewColumn In _columns
                If column IsNot Nothing AndAlso column.Visible Then
                    columnsWidth += Math.Max(column.MinWidthDip, column.WidthDip)
                End If
            Next

            If columnsWidth > 0.0F Then
                Return columnsWidth + paddingDip * 2.0F
            End If
        End If

        Dim textWidth As Single = 0.0F

        For Each item As DRAVOLIOListViewItem In _items
            If item IsNot Nothing Then
                Dim measured As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(context.IntegrationContext, item.Text, ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, Single.PositiveInfinity, False)
                textWidth = Math.Max(textWidth, measured.Size.Width)
            End If
        Next

        Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewTextContentWidth(viewportSize.Width, textWidth)
    End Function

    ''' <summary>
    ''' LargeIcon uses as many columns as whole tiles fit (at least one) times the row count, so 10
    ''' items in 3 columns give 4 tile rows. Tiles uses one tile row per item. Details and List give
    ''' group headers the group-header height and every other item the row height. In LargeIcon and
    ''' Tiles, group headers are counted like ordinary items here.
    ''' </summary>
    Private Function ResolveContentHeightDip(viewportSize As SKSize, plan As DRAVOLIOListViewLayoutPlan) As Single
        If _items.Count <= 0 Then
            Return 0.0F
        End If

        Dim planDpi As Single = If(plan Is Nothing OrElse plan.Dpi <= 0.0F, 1.0F, plan.Dpi)
        Dim rowHeight As Single = If(plan Is Nothing, Math.Max(CollectionTokens.RowMinHeightDip, _rowHeightDip), plan.RowHeightPx / planDpi)
        Dim groupHeaderHeight As Single = If(plan Is Nothing, Math.Max(CollectionTokens.RowMinHeightDip, CollectionTokens.GroupHeaderRowHeightDip), plan.GroupHeaderRowHeightPx / planDpi)

        Select Case _viewMode
            Case DRAVOLIOListViewMode.LargeIcon
                Dim tileWidth As Single = If(plan Is Nothing, CollectionTokens.LargeIconTileWidthDip, plan.LargeIconTileSizePx.Width / planDpi)
                Dim tileHeight As Single = If(plan Is Nothing, CollectionTokens.LargeIconTileHeightDip, plan.LargeIconTileSizePx.Height / planDpi)
                Dim columnCount As Integer = 1

                If viewportSize.Width > tileWidth Then
                    columnCount = Math.Max(1, CInt(Math.Floor(viewportSize.Width / tileWidth)))
                End If

                Return CInt(Math.Ceiling(_items.Count / columnCount)) * tileHeight

            Case DRAVOLIOListViewMode.Tiles
                Dim tileRowHeight As Single = If(plan Is Nothing,
                                                 Math.Max(CollectionTokens.TileRowHeightDip, CollectionTokens.RowHeightDip(ZenleNor.Values.DRAVOLIOListTreeIconSizeMode.Large)),
                                                 plan.TileRowHeightPx / planDpi)
                Return _items.Count * tileRowHeight

            Case DRAVOLIOListViewMode.Details,
                 DRAVOLIOListViewMode.List
                Dim total As Single = 0.0F

                For Each item As DRAVOLIOListViewItem In _items
                    If item IsNot Nothing AndAlso item.IsGroupHeader Then
                        total += groupHeaderHeight
                    Else
                        total += rowHeight
                    End If
                Next

                Return total
        End Select

        Return _items.Count * rowHeight
    End Function

#End Region

End Class

End Namespace
