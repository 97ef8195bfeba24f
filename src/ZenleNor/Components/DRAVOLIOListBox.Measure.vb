' Answers layout queries about how large the list box wants to be. Preferred and minimum sizes
' both come from MeasureIntrinsicSize. It builds a responsive layout plan for the available size,
' converts the plan's pixel row height back to DIPs, and combines the scroll content size, the
' widest item text and a visible-row count through the shared sizing metrics.
' GetDesiredScrollContentSize reports the full, unscrolled extent of every row. None of these read
' the rects cached by Render.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOListBox

        ''' <summary>
        ''' Both layout entry points run the full measurement and accept a Nothing context, which
        ''' CreateSizeContext replaces with an unbounded default.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As ZenleNor.Layout.DRAVOLIOSizeContext, intent As ZenleNor.Layout.DRAVOLIOSize) As ZenleNor.Layout.DRAVOLIOSizeResult Implements ZenleNor.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim measureContext = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim layoutPlan = DRAVOLIOListBoxLayoutPlan.Create(ZenleNor.Layout.DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(measureContext.IntegrationContext, measureContext.AvailableSize, intent, DRAVOLIOListBoxLayoutPlan.Thresholds))
            ' A missing plan or a non-positive Dpi falls back to a density of 1, which also
            ' protects the division below. For example, 63 px rows at a density of 1.5 give 42 DIP
            ' rows.
            Dim density = If(layoutPlan Is Nothing OrElse layoutPlan.Dpi <= 0.0F, 1.0F, layoutPlan.Dpi)
            Dim rowHeight = If(layoutPlan Is Nothing, ZenleNor.Values.CollectionTokens.RowHeightDip(ZenleNor.Values.DRAVOLIOListTreeIconSizeMode.Medium), layoutPlan.RowHeightPx / density)
            ' How many rows the preferred height should show is decided by the shared metrics from
            ' the item count alone.
            Dim visibleRows = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveListBoxVisibleRows(_items.Count)
            Dim desiredScrollContent = GetDesiredScrollContentSize(measureContext, measureContext.AvailableSize)
            Dim textWidth = ResolveLongestItemTextWidth(measureContext)
            Dim desired = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveListBoxDesiredSize(desiredScrollContent, textWidth, visibleRows, rowHeight)
            Dim minimum = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveListBoxMinimumSize(rowHeight)
            ' The maximum is unbounded in both directions. The content and visual-overflow insets
            ' come from the collection tokens.
            Return ZenleNor.Layout.DRAVOLIOSizeResolver.FromMeasured(desired, minimum, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), intent, measureContext, True, True, ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionContentInset(), ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(ZenleNor.Values.CollectionTokens.SurfaceVisualOverflowDip), ZenleNor.Layout.DRAVOLIOLayoutInset.Empty, False)
        End Function

        Friend Function GetDesiredScrollContentSize(context As ZenleNor.Layout.DRAVOLIOSizeContext, viewportSize As SKSize) As SKSize Implements ZenleNor.Layout.IMASScrollContentSizeContract.GetDesiredScrollContentSize
            Dim measureContext = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim layoutPlan = DRAVOLIOListBoxLayoutPlan.Create(ZenleNor.Layout.DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(measureContext.IntegrationContext, viewportSize, SizeIntent, DRAVOLIOListBoxLayoutPlan.Thresholds))
            Dim density = If(layoutPlan Is Nothing OrElse layoutPlan.Dpi <= 0.0F, 1.0F, layoutPlan.Dpi)
            Dim rowHeight = If(layoutPlan Is Nothing, ZenleNor.Values.CollectionTokens.RowHeightDip(ZenleNor.Values.DRAVOLIOListTreeIconSizeMode.Medium), layoutPlan.RowHeightPx / density)
            Dim surfacePadding = If(layoutPlan Is Nothing, ZenleNor.Values.CollectionTokens.SurfaceInnerPaddingDip, layoutPlan.SurfacePaddingPx / density)
            ' Height covers every row plus padding above and below. Ten items of 32 DIP with 4 DIP
            ' padding give 328 DIP, and zero items give just the 8 DIP of padding.
            Dim contentHeight = rowHeight * System.Math.Max(0, _items.Count) + surfacePadding * 2.0F
            Dim textWidth = ResolveLongestItemTextWidth(measureContext)
            ' Width is the widest item text plus padding on both sides plus a fixed text
            ' allowance.
            Dim desiredWidth = System.Math.Max(0.0F, textWidth + surfacePadding * 2.0F + ZenleNor.Values.CollectionTokens.ListBoxTextAllowanceDip)
            Return New SKSize(desiredWidth, contentHeight)
        End Function

        ''' <summary>
        ''' Without a context, measuring assumes unbounded space, default density and a scale of 1.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As ZenleNor.Layout.DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New ZenleNor.Layout.DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), ZenleNor.Layout.DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Measures every item in the Body style at unlimited width without wrapping, so each call
        ''' costs time in proportion to the item count.
        ''' </summary>
        Private Function ResolveLongestItemTextWidth(context As ZenleNor.Layout.DRAVOLIOSizeContext) As Single
            Dim width = 0.0F
            For Each item In _items
                Dim measured = ZenleNor.Layout.DRAVOLIOLayoutTextMeasureGateway.Measure(context.IntegrationContext, If(item, String.Empty), ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, Single.PositiveInfinity, False)
                width = System.Math.Max(width, measured.Size.Width)
            Next

            Return width
        End Function
    End Class
End Namespace
