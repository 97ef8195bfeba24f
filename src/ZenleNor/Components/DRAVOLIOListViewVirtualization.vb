' Plans which list-view items to realize for a scrolled viewport, using two independent lanes that
' each wrap their own linear virtualization coordinator. The linear lane treats every item as one
' vertical slot and re-seeds per-item measured extents when revisions, mode, default extent or the
' environment stamp change. The Large Icon lane first projects items into row bands, with a header
' band per group-header item and tile rows of up to the column count, then virtualizes those bands
' as rows. A plan should be prepared before hit-testing or scroll requests, because those read the
' last plan, the band list and the recorded measurements.
Option Strict On
Option Explicit On

Imports ZenleNor.Theming
Imports ZenleNor.Virtualization

Namespace ZenleNor.Components

    ''' <summary>
    ''' Keeps DRAVOLIOListView virtualization state split into two lanes:
    ''' - linear item planning for List-equivalent and Tiles.
    ''' - row-unit planning for Large Icons projected rows.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListViewVirtualizationCoordinator

        ''' <summary>
        ''' Owns all List, Details and Tiles planning state; its LastPlan is what the LastPlan
        ''' property exposes.
        ''' </summary>
        Private ReadOnly _linear As DRAVOLIOLinearVirtualizationConsumerCoordinator
        ''' <summary>
        ''' Separate coordinator whose "items" are row bands rather than list items, so its indexes
        ''' are row indexes into _largeIconBands.
        ''' </summary>
        Private ReadOnly _largeIconRows As DRAVOLIOLinearVirtualizationConsumerCoordinator
        ''' <summary>
        ''' Projected Large Icon rows in top-to-bottom order; each band's RowIndex equals its
        ''' position here because it is created with the list's current Count.
        ''' </summary>
        Private ReadOnly _largeIconBands As List(Of DRAVOLIOListViewLargeIconRowBand)
        ''' <summary>
        ''' Baseline of the inputs used for the last linear measurement pass; the -1 values only
        ''' matter until _hasMeasurementBaseline becomes True.
        ''' </summary>
        Private _lastMeasurementItemRevision As Integer = -1
        Private _lastMeasurementLayoutRevision As Integer = -1
        Private _lastMeasurementMode As DRAVOLIOListViewMode = DRAVOLIOListViewMode.List
        Private _lastMeasurementDefaultExtentPx As Single = -1.0F
        Private _hasMeasurementBaseline As Boolean = False
        ''' <summary>
        ''' Baseline of the inputs used for the last band projection, compared field by field in
        ''' ShouldRebuildLargeIconProjection.
        ''' </summary>
        Private _lastLargeIconItemRevision As Integer = -1
        Private _lastLargeIconLayoutRevision As Integer = -1
        Private _lastLargeIconColumnCount As Integer = -1
        Private _lastLargeIconItemCount As Integer = -1
        Private _lastLargeIconTileHeightPx As Single = -1.0F
        Private _hasLargeIconBaseline As Boolean = False
        ''' <summary>
        ''' Starts as an empty plan so LastLargeIconPlan and ResolveLargeIconHitIndex have something
        ''' to read before the first PrepareLargeIconPlan call.
        ''' </summary>
        Private _lastLargeIconPlan As DRAVOLIOVirtualizationRealizationPlan = _
            New DRAVOLIOVirtualizationRealizationPlan(DRAVOLIOVirtualizationRange.Empty, Array.Empty(Of DRAVOLIOVirtualizationItemRequest)(), 0.0F, 0, 0, 0)

        ''' <summary>
        ''' Both lanes get their own coordinator, so switching modes never mixes item-indexed and
        ''' row-indexed measurements.
        ''' </summary>
        Friend Sub New()
            Me._largeIconBands = New List(Of DRAVOLIOListViewLargeIconRowBand)()
            Me._linear = New DRAVOLIOLinearVirtualizationConsumerCoordinator()
            Me._largeIconRows = New DRAVOLIOLinearVirtualizationConsumerCoordinator()
        End Sub

        ''' <summary>
        ''' Linear-lane plan from the most recent UpdateViewport call on _linear.
        ''' </summary>
        Friend ReadOnly Property LastPlan As DRAVOLIOVirtualizationRealizationPlan
            Get
                Return Me._linear.LastPlan
            End Get
        End Property

        Friend ReadOnly Property LastLargeIconPlan As DRAVOLIOVirtualizationRealizationPlan
            Get
                Return Me._lastLargeIconPlan
            End Get
        End Property

        ''' <summary>
        ''' List, Details and Tiles share the one linear lane. Switching between them is caught by
        ''' the mode check in ShouldRefreshMeasurements.
        ''' </summary>
        Friend Shared Function SupportsSharedLinearController(ByVal mode As DRAVOLIOListViewMode) As Boolean
            Return mode = DRAVOLIOListViewMode.List OrElse
                   mode = DRAVOLIOListViewMode.Details OrElse
                   mode = DRAVOLIOListViewMode.Tiles
        End Function

        ''' <summary>
        ''' Only Large Icon uses the row-band lane; every other mode either uses the linear lane or
        ''' neither.
        ''' </summary>
        Friend Shared Function SupportsSharedLargeIconController(ByVal mode As DRAVOLIOListViewMode) As Boolean
            Return mode = DRAVOLIOListViewMode.LargeIcon
        End Function

        ''' <summary>
        ''' Builds the linear realization plan in a fixed order: configure the coordinator, stamp
        ''' the environment, refresh measured extents if anything changed, then update the viewport,
        ''' so the returned plan already reflects new measurements.
        ''' </summary>
        Friend Function PrepareLinearPlan(ByVal ctx As JalriRexContext,
                                          ByVal items As IReadOnlyList(Of DRAVOLIOListViewItem),
                                          ByVal mode As DRAVOLIOListViewMode,
                                          ByVal defaultItemExtentPx As Single,
                                          ByVal viewportRectPx As SkiaSharp.SKRect,
                                          ByVal viewportOffsetPx As Single,
                                          ByVal itemCollectionRevision As Integer,
                                          ByVal layoutRevision As Integer,
                                          ByVal resolveItemExtentPx As Func(Of Integer, Single)) As DRAVOLIOVirtualizationRealizationPlan
            ' A null list is treated as empty, so Configure gets a count of zero instead of
            ' failing.
            Dim safeItems As IReadOnlyList(Of DRAVOLIOListViewItem) = items
            If safeItems Is Nothing Then safeItems = Array.Empty(Of DRAVOLIOListViewItem)()

            Dim itemCount As Integer = Math.Max(0, safeItems.Count)
            ' The default extent is floored at 1 px, so a zero or negative estimate cannot produce
            ' zero-height slots.
            Dim defaultExtent As Single = Math.Max(1.0F, defaultItemExtentPx)
            Me._linear.Configure(itemCount,
                                 defaultExtent,
                                 3,
                                 DRAVOLIOVirtualizationAxis.Vertical,
                                 DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)

            ' Folds item revision, layout revision and mode into one non-negative integer, so the
            ' environment stamp changes when any of them changes.
            Dim layoutInputRevision As Integer =
                CombineRevisions(itemCollectionRevision,
                                 layoutRevision,
                                 CInt(mode))
            ' The stamp also carries a size revision and the viewport height, so resizing the
            ' viewport can mark the environment as invalidated.
            Dim environmentRevision As DRAVOLIOVirtualizationEnvironmentStamp =
                DRAVOLIOLinearVirtualizationConsumerCoordinator.CreateEnvironmentStamp(
                    ctx,
                    layoutInputRevision,
                    DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(viewportRectPx.Width,
                                                                                         viewportRectPx.Height),
                    viewportRectPx.Height)
            ' Must run after Configure, because the decision is evaluated against the coordinator
            ' as just configured.
            Dim invalidation As DRAVOLIOVirtualizationInvalidationDecision =
                Me._linear.EvaluateEnvironment(environmentRevision)
            ' Measurements refresh on environment invalidation and also on a direct comparison
            ' with the stored baseline, so a change is caught even when the combined hash happens
            ' to collide.
            If Me.ShouldRefreshMeasurements(invalidation,
                                            itemCollectionRevision,
                                            layoutRevision,
                                            mode,
                                            defaultExtent) Then
                ' Existing measurements are invalidated before new overrides are recorded; only
                ' items whose extent differs from the default get recorded in the step below.
                Me._linear.InvalidateMeasurements(DRAVOLIOVirtualizationInvalidationReason.ItemExtentChanged)
                Me.RecordMeasuredOverrides(safeItems,
                                           defaultExtent,
                                           resolveItemExtentPx)
                ' The baseline is stored only after recording, so a failing resolver leaves the
                ' old baseline and the next call retries the refresh.
                Me._lastMeasurementItemRevision = itemCollectionRevision
                Me._lastMeasurementLayoutRevision = layoutRevision
                Me._lastMeasurementMode = mode
                Me._lastMeasurementDefaultExtentPx = defaultExtent
                Me._hasMeasurementBaseline = True
            End If

            ' Negative offsets and heights are clamped to zero before planning.
            Return Me._linear.UpdateViewport(Math.Max(0.0F, viewportOffsetPx),
                                             Math.Max(0.0F, viewportRectPx.Height))
        End Function

        ''' <summary>
        ''' Total scrollable height of the linear lane, as computed by the coordinator from default
        ''' and measured extents.
        ''' </summary>
        Friend Function ResolveLinearTotalExtentPx() As Single
            Return Me._linear.ResolveTotalExtent()
        End Function

        ''' <summary>
        ''' Maps a point to an item index in the linear lane, returning -1 when the viewport is
        ''' degenerate (1 px or less in either dimension) or the point lies outside it; only the Y
        ''' coordinate picks the item.
        ''' </summary>
        Friend Function ResolveLinearHitIndex(ByVal ptPx As SkiaSharp.SKPoint,
                                              ByVal rowsViewportPx As SkiaSharp.SKRect,
                                              ByVal viewportOffsetPx As Single) As Integer
            If rowsViewportPx.Width <= 1.0F OrElse rowsViewportPx.Height <= 1.0F Then Return -1
            If Not rowsViewportPx.Contains(ptPx.X, ptPx.Y) Then Return -1

            Return Me._linear.ResolveIndexAtPointY(ptPx.Y,
                                                   rowsViewportPx.Top,
                                                   rowsViewportPx.Bottom,
                                                   viewportOffsetPx)
        End Function

        ''' <summary>
        ''' Passes straight through to the linear coordinator; the index is an item index, which the
        ''' linear lane uses directly.
        ''' </summary>
        Friend Function CreateLinearScrollRequest(ByVal index As Integer,
                                                  ByVal viewportOffsetPx As Single,
                                                  ByVal viewportExtentPx As Single,
                                                  Optional ByVal alignment As DRAVOLIOVirtualizationAlignment =
                                                      DRAVOLIOVirtualizationAlignment.Nearest) As DRAVOLIOVirtualizationScrollRequest
            Return Me._linear.CreateScrollToIndexRequest(index,
                                                         viewportOffsetPx,
                                                         viewportExtentPx,
                                                         alignment)
        End Function

        ''' <summary>
        ''' Builds the Large Icon plan: rebuilds row bands when their inputs changed, configures the
        ''' row coordinator with the band count, then records band extents and updates the viewport.
        ''' The returned plan's request indexes are row indexes, not item indexes.
        ''' </summary>
        Friend Function PrepareLargeIconPlan(ByVal ctx As JalriRexContext,
                                             ByVal items As IReadOnlyList(Of DRAVOLIOListViewItem),
                                             ByVal tileHeightPx As Single,
                                             ByVal columnCount As Integer,
                                             ByVal viewportRectPx As SkiaSharp.SKRect,
                                             ByVal viewportOffsetPx As Single,
                                             ByVal itemCollectionRevision As Integer,
                                             ByVal layoutRevision As Integer,
                                             ByVal resolveHeaderExtentPx As Func(Of Integer, Single)) As DRAVOLIOVirtualizationRealizationPlan
            Dim safeItems As IReadOnlyList(Of DRAVOLIOListViewItem) = items
            If safeItems Is Nothing Then safeItems = Array.Empty(Of DRAVOLIOListViewItem)()

            ' Column count and tile height are floored at 1, so the projection always makes
            ' progress and every row has a positive height.
            Dim safeColumnCount As Integer = Math.Max(1, columnCount)
            Dim safeTileHeight As Single = Math.Max(1.0F, tileHeightPx)
            Dim itemCount As Integer = Math.Max(0, safeItems.Count)

            Dim projectionRebuilt As Boolean = False
            If Me.ShouldRebuildLargeIconProjection(itemCollectionRevision,
                                                  layoutRevision,
                                                  safeColumnCount,
                                                  itemCount,
                                                  safeTileHeight) Then
                Me.RebuildLargeIconProjection(safeItems,
                                              safeColumnCount,
                                              safeTileHeight,
                                              resolveHeaderExtentPx)
                Me._hasLargeIconBaseline = True
                projectionRebuilt = True
                Me._lastLargeIconItemRevision = itemCollectionRevision
                Me._lastLargeIconLayoutRevision = layoutRevision
                Me._lastLargeIconColumnCount = safeColumnCount
                Me._lastLargeIconItemCount = itemCount
                Me._lastLargeIconTileHeightPx = safeTileHeight
            End If

            ' Configured on every call with the current band count, so the row coordinator always
            ' matches the projection, even when it was rebuilt just above.
            Me._largeIconRows.Configure(Me._largeIconBands.Count,
                                        safeTileHeight,
                                        2,
                                        DRAVOLIOVirtualizationAxis.Vertical,
                                        DRAVOLIOVirtualizationExtentStrategy.TileGridMeasuredCells)

            ' Column count and item count are part of the combined revision, so a reflow to a new
            ' column count changes the environment stamp.
            Dim layoutInputRevision As Integer =
                CombineLargeIconRevisions(itemCollectionRevision,
                                          layoutRevision,
                                          safeColumnCount,
                                          itemCount)
            Dim environmentRevision As DRAVOLIOVirtualizationEnvironmentStamp =
                DRAVOLIOLinearVirtualizationConsumerCoordinator.CreateEnvironmentStamp(
                    ctx,
                    layoutInputRevision,
                    DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(viewportRectPx.Width,
                                                                                         viewportRectPx.Height),
                    viewportRectPx.Height)
            Dim invalidation As DRAVOLIOVirtualizationInvalidationDecision =
                Me._largeIconRows.EvaluateEnvironment(environmentRevision)
            ' Band extents are recorded when the environment invalidates or the bands were rebuilt,
            ' and also when no plan or a zero-extent plan exists, so the first pass gets real row heights.
            If (invalidation IsNot Nothing AndAlso invalidation.Invalidated) OrElse projectionRebuilt Then
                Me._largeIconRows.InvalidateMeasurements(DRAVOLIOVirtualizationInvalidationReason.ItemExtentChanged)
                Me.RecordLargeIconMeasuredRows()
            ElseIf Me._largeIconRows.LastPlan Is Nothing OrElse Me._largeIconRows.LastPlan.TotalExtentPx <= 0.0F Then
                Me.RecordLargeIconMeasuredRows()
            End If

            ' The plan is cached for hit testing, which walks its requests to find the row under a
            ' point.
            Me._lastLargeIconPlan = Me._largeIconRows.UpdateViewport(Math.Max(0.0F, viewportOffsetPx),
                                                                      Math.Max(0.0F, viewportRectPx.Height))
            Return Me._lastLargeIconPlan
        End Function

        ''' <summary>
        ''' Total height of all projected rows, headers included.
        ''' </summary>
        Friend Function ResolveLargeIconTotalExtentPx() As Single
            Return Me._largeIconRows.ResolveTotalExtent()
        End Function

        ''' <summary>
        ''' Returns False with band set to Nothing for out-of-range row indexes; because RowIndex
        ''' matches list position, plan request indexes can be passed in directly.
        ''' </summary>
        Friend Function TryGetLargeIconBand(ByVal rowIndex As Integer,
                                            ByRef band As DRAVOLIOListViewLargeIconRowBand) As Boolean
            If rowIndex < 0 OrElse rowIndex >= Me._largeIconBands.Count Then
                band = Nothing
                Return False
            End If

            band = Me._largeIconBands(rowIndex)
            Return band IsNot Nothing
        End Function

        ''' <summary>
        ''' Hit-tests against the rows in the last cached plan and returns the item index under the
        ''' point, or -1. Example: gridLeft 10, tile width 100, pad 4, X 215 gives localX 205 and
        ''' column 2. In a row starting at item 4 with 3 items, that is item 6, and the padded tile
        ''' spans 214 to 306, so 215 hits. X 212 falls in the left padding and returns -1.
        ''' </summary>
        Friend Function ResolveLargeIconHitIndex(ByVal ptPx As SkiaSharp.SKPoint,
                                                 ByVal rowsViewportPx As SkiaSharp.SKRect,
                                                 ByVal viewportOffsetPx As Single,
                                                 ByVal gridLeftPx As Single,
                                                 ByVal tileWidthPx As Single,
                                                 ByVal tilePadPx As Single) As Integer
            If rowsViewportPx.IsEmpty OrElse rowsViewportPx.Width <= 1.0F OrElse rowsViewportPx.Height <= 1.0F Then Return -1
            If Not rowsViewportPx.Contains(ptPx.X, ptPx.Y) Then Return -1
            ' Without a prepared, non-empty plan there are no rows to test, so nothing can be hit.
            If Me._lastLargeIconPlan Is Nothing OrElse Me._lastLargeIconPlan.IsEmpty Then Return -1

            Dim safeTileWidth As Single = Math.Max(1.0F, tileWidthPx)
            Dim safeTilePad As Single = Math.Max(0.0F, tilePadPx)
            For Each request As DRAVOLIOVirtualizationItemRequest In Me._lastLargeIconPlan.Requests
                Dim band As DRAVOLIOListViewLargeIconRowBand = Nothing
                If Not Me.TryGetLargeIconBand(request.Index, band) Then Continue For

                ' Converts the request's content offset to screen space by subtracting the scroll
                ' offset from the viewport top.
                Dim rowTopPx As Single = rowsViewportPx.Top - viewportOffsetPx + request.OffsetPx
                Dim rowBottomPx As Single = rowTopPx + request.ExtentPx
                If ptPx.Y < rowTopPx OrElse ptPx.Y > rowBottomPx Then Continue For

                ' The first row containing the point decides the result; a header row, a column
                ' past the row's last tile, or the padding gap between tiles all return -1 without
                ' checking further rows.
                If band.IsGroupHeader Then Return -1

                Dim localX As Single = ptPx.X - gridLeftPx
                If localX < 0.0F Then Return -1

                ' Floor keeps the column index exact for X values between tile edges; the check
                ' below rejects columns beyond the tiles in a partial last row.
                Dim column As Integer = CInt(Math.Floor(localX / safeTileWidth))
                If column < 0 OrElse column >= band.ItemCount Then Return -1

                Dim itemIndex As Integer = band.FirstItemIndex + column
                If itemIndex < band.FirstItemIndex OrElse itemIndex > band.LastItemIndex Then Return -1

                Dim tileLeftPx As Single = gridLeftPx + (column * safeTileWidth)
                Dim tileRect As New SkiaSharp.SKRect(
                    tileLeftPx + safeTilePad,
                    rowTopPx + safeTilePad,
                    gridLeftPx + ((column + 1) * safeTileWidth) - safeTilePad,
                    rowBottomPx - safeTilePad)
                If Not tileRect.Contains(ptPx.X, ptPx.Y) Then Return -1
                Return itemIndex
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Translates an item index to its tile row and scrolls the row lane to that row. If no
        ''' tile row holds the index, it is negative, or it is a group header, a request is built
        ''' from the raw index, the clamped offset and the current total extent.
        ''' </summary>
        Friend Function CreateLargeIconScrollRequest(ByVal index As Integer,
                                                     ByVal viewportOffsetPx As Single,
                                                     ByVal viewportExtentPx As Single,
                                                     Optional ByVal alignment As DRAVOLIOVirtualizationAlignment =
                                                         DRAVOLIOVirtualizationAlignment.Nearest) As DRAVOLIOVirtualizationScrollRequest
            Dim rowIndex As Integer = Me.ResolveLargeIconRowIndexForItem(index)
            If rowIndex < 0 Then
                Return New DRAVOLIOVirtualizationScrollRequest(Math.Max(0, index),
                                                          Math.Max(0.0F, viewportOffsetPx),
                                                          alignment,
                                                          Me.ResolveLargeIconTotalExtentPx())
            End If

            Return Me._largeIconRows.CreateScrollToIndexRequest(rowIndex,
                                                                viewportOffsetPx,
                                                                viewportExtentPx,
                                                                alignment)
        End Function

        ''' <summary>
        ''' Any True result triggers a full measurement refresh. The default extent is compared with
        ''' a 0.001 px tolerance, so float noise between frames does not cause remeasuring.
        ''' </summary>
        Private Function ShouldRefreshMeasurements(ByVal decision As DRAVOLIOVirtualizationInvalidationDecision,
                                                   ByVal itemCollectionRevision As Integer,
                                                   ByVal layoutRevision As Integer,
                                                   ByVal mode As DRAVOLIOListViewMode,
                                                   ByVal defaultItemExtentPx As Single) As Boolean
            If Not Me._hasMeasurementBaseline Then Return True
            If decision IsNot Nothing AndAlso decision.Invalidated Then Return True
            If Me._lastMeasurementItemRevision <> itemCollectionRevision Then Return True
            If Me._lastMeasurementLayoutRevision <> layoutRevision Then Return True
            If Me._lastMeasurementMode <> mode Then Return True
            If Math.Abs(Me._lastMeasurementDefaultExtentPx - defaultItemExtentPx) >= 0.001F Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Asks the resolver for each non-null item's extent, floors it at 1 px, and records only
        ''' values differing from the default by at least 0.001 px. Example: with default 24, a
        ''' measured 24.0004 is skipped and a measured 40 is recorded. Nothing is recorded when the
        ''' list is empty or no resolver is given.
        ''' </summary>
        Private Sub RecordMeasuredOverrides(ByVal items As IReadOnlyList(Of DRAVOLIOListViewItem),
                                            ByVal defaultItemExtentPx As Single,
                                            ByVal resolveItemExtentPx As Func(Of Integer, Single))
            If items Is Nothing OrElse items.Count <= 0 OrElse resolveItemExtentPx Is Nothing Then Return

            Dim defaultExtent As Single = Math.Max(1.0F, defaultItemExtentPx)
            For index As Integer = 0 To items.Count - 1
                If items(index) Is Nothing Then Continue For

                Dim measuredExtent As Single = Math.Max(1.0F, resolveItemExtentPx.Invoke(index))
                If Math.Abs(measuredExtent - defaultExtent) >= 0.001F Then
                    Me._linear.RecordMeasuredExtent(index, measuredExtent)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same baseline pattern as the linear lane; item count is checked separately from the item
        ''' revision, so a count change alone also forces a rebuild.
        ''' </summary>
        Private Function ShouldRebuildLargeIconProjection(ByVal itemCollectionRevision As Integer,
                                                          ByVal layoutRevision As Integer,
                                                          ByVal columnCount As Integer,
                                                          ByVal itemCount As Integer,
                                                          ByVal tileHeightPx As Single) As Boolean
            If Not Me._hasLargeIconBaseline Then Return True
            If Me._lastLargeIconItemRevision <> itemCollectionRevision Then Return True
            If Me._lastLargeIconLayoutRevision <> layoutRevision Then Return True
            If Me._lastLargeIconColumnCount <> columnCount Then Return True
            If Me._lastLargeIconItemCount <> itemCount Then Return True
            If Math.Abs(Me._lastLargeIconTileHeightPx - tileHeightPx) >= 0.001F Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Projects items into bands in one forward pass. Example: with 3 columns and items [H, a,
        ''' b, c, d, e, H, f], where H is a group header, the bands are: header (item 0), tiles 1 to
        ''' 3, tiles 4 to 5, header (item 6), tiles 7 to 7. Null items are not headers, so they take
        ''' tile slots.
        ''' </summary>
        Private Sub RebuildLargeIconProjection(ByVal items As IReadOnlyList(Of DRAVOLIOListViewItem),
                                               ByVal columnCount As Integer,
                                               ByVal tileHeightPx As Single,
                                               ByVal resolveHeaderExtentPx As Func(Of Integer, Single))
            ' Cleared before the empty check, so an empty list leaves no stale bands.
            Me._largeIconBands.Clear()
            If items Is Nothing OrElse items.Count <= 0 Then Return

            Dim safeColumnCount As Integer = Math.Max(1, columnCount)
            Dim safeTileHeight As Single = Math.Max(1.0F, tileHeightPx)
            Dim index As Integer = 0

            Do While index < items.Count
                Dim item As DRAVOLIOListViewItem = items(index)
                If item IsNot Nothing AndAlso item.IsGroupHeader Then
                    Dim headerExtent As Single = safeTileHeight
                    If resolveHeaderExtentPx IsNot Nothing Then
                        ' Header height comes from the resolver when one is given, floored at 1
                        ' px; otherwise it falls back to the tile height.
                        headerExtent = Math.Max(1.0F, resolveHeaderExtentPx.Invoke(index))
                    End If

                    Me._largeIconBands.Add(
                        DRAVOLIOListViewLargeIconRowBand.CreateGroupHeader(
                            Me._largeIconBands.Count,
                            index,
                            headerExtent))
                    index += 1
                    Continue Do
                End If

                Dim groupStart As Integer = index
                Dim groupCount As Integer = 0
                ' Collects the run of consecutive non-header items up to the next header or the
                ' end of the list.
                Do While index < items.Count
                    Dim dataItem As DRAVOLIOListViewItem = items(index)
                    If dataItem IsNot Nothing AndAlso dataItem.IsGroupHeader Then Exit Do
                    groupCount += 1
                    index += 1
                Loop

                If groupCount <= 0 Then Continue Do

                Dim groupOffset As Integer = 0
                Do While groupOffset < groupCount
                    Dim firstItemIndex As Integer = groupStart + groupOffset
                    ' The last index is capped at the end of the run, so the final row of a group
                    ' may hold fewer tiles than the column count.
                    Dim lastItemIndex As Integer = Math.Min(groupStart + groupCount - 1,
                                                            firstItemIndex + safeColumnCount - 1)
                    Me._largeIconBands.Add(
                        DRAVOLIOListViewLargeIconRowBand.CreateTileRow(
                            Me._largeIconBands.Count,
                            firstItemIndex,
                            lastItemIndex,
                            safeTileHeight))
                    groupOffset += safeColumnCount
                Loop
            Loop
        End Sub

        ''' <summary>
        ''' Pushes each band's height into the row coordinator keyed by RowIndex, so header rows and
        ''' tile rows can have different heights.
        ''' </summary>
        Private Sub RecordLargeIconMeasuredRows()
            For Each band As DRAVOLIOListViewLargeIconRowBand In Me._largeIconBands
                If band Is Nothing Then Continue For
                Me._largeIconRows.RecordMeasuredExtent(band.RowIndex, band.ExtentPx)
            Next
        End Sub

        ''' <summary>
        ''' Linear scan over the bands; returns -1 for negative indexes, header items, and indexes
        ''' not covered by any tile row.
        ''' </summary>
        Private Function ResolveLargeIconRowIndexForItem(ByVal index As Integer) As Integer
            If index < 0 Then Return -1

            For Each band As DRAVOLIOListViewLargeIconRowBand In Me._largeIconBands
                If band Is Nothing OrElse band.IsGroupHeader Then Continue For
                If index < band.FirstItemIndex OrElse index > band.LastItemIndex Then Continue For
                Return band.RowIndex
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Hash-style combine: start from 17 times 31, then for each input multiply by 31, XOR the
        ''' input, and mask to 31 bits, so the result is non-negative and fits CInt. Example:
        ''' revisions 0, 0 and mode code 0 give 527, then 16337, then 506447. Negative inputs are
        ''' clamped to 0, so they combine the same as 0.
        ''' </summary>
        Private Shared Function CombineRevisions(ByVal itemRevision As Integer,
                                                 ByVal layoutRevision As Integer,
                                                 ByVal modeCode As Integer) As Integer
            Return CInt(((((((17L * 31L) Xor CLng(Math.Max(0, itemRevision))) And &H7FFFFFFFL) * 31L Xor
                        CLng(Math.Max(0, layoutRevision))) And &H7FFFFFFFL) * 31L Xor
                        CLng(Math.Max(0, modeCode))) And &H7FFFFFFFL)
        End Function

        ''' <summary>
        ''' Same scheme seeded from 29 times 31. Example: revisions 0, 0, column count 1 and item
        ''' count 0 give 899, 27869, 863938, then 26782078.
        ''' </summary>
        Private Shared Function CombineLargeIconRevisions(ByVal itemRevision As Integer,
                                                          ByVal layoutRevision As Integer,
                                                          ByVal columnCount As Integer,
                                                          ByVal itemCount As Integer) As Integer
            Return CInt(((((((((29L * 31L) Xor CLng(Math.Max(0, itemRevision))) And &H7FFFFFFFL) * 31L Xor
                          CLng(Math.Max(0, layoutRevision))) And &H7FFFFFFFL) * 31L Xor
                          CLng(Math.Max(1, columnCount))) And &H7FFFFFFFL) * 31L Xor
                          CLng(Math.Max(0, itemCount))) And &H7FFFFFFFL)
        End Function

    End Class

    ''' <summary>
    ''' One projected Large Icon row: either a group-header row pointing at its header item, or a
    ''' tile row covering an inclusive range of item indexes.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOListViewLargeIconRowBand

        Private Sub New(ByVal rowIndex As Integer,
                        ByVal isGroupHeader As Boolean,
                        ByVal headerItemIndex As Integer,
                        ByVal firstItemIndex As Integer,
                        ByVal lastItemIndex As Integer,
                        ByVal extentPx As Single)
            ' RowIndex is clamped to 0 or more, and ExtentPx to at least 1 px, so every row has a
            ' positive height.
            Me.RowIndex = Math.Max(0, rowIndex)
            Me.IsGroupHeader = isGroupHeader
            Me.HeaderItemIndex = headerItemIndex
            Me.FirstItemIndex = firstItemIndex
            Me.LastItemIndex = lastItemIndex
            Me.ExtentPx = Math.Max(1.0F, extentPx)
        End Sub

        Friend ReadOnly Property RowIndex As Integer
        Friend ReadOnly Property IsGroupHeader As Boolean
        Friend ReadOnly Property HeaderItemIndex As Integer
        Friend ReadOnly Property FirstItemIndex As Integer
        Friend ReadOnly Property LastItemIndex As Integer
        Friend ReadOnly Property ExtentPx As Single

        ''' <summary>
        ''' Number of tiles in the row, and 0 for headers or inverted ranges. Example: first 4 and
        ''' last 5 give 2.
        ''' </summary>
        Friend ReadOnly Property ItemCount As Integer
            Get
                If Me.IsGroupHeader OrElse Me.FirstItemIndex < 0 OrElse Me.LastItemIndex < Me.FirstItemIndex Then Return 0
                Return Me.LastItemIndex - Me.FirstItemIndex + 1
            End Get
        End Property

        Friend Shared Function CreateGroupHeader(ByVal rowIndex As Integer,
                                                 ByVal headerItemIndex As Integer,
                                                 ByVal extentPx As Single) As DRAVOLIOListViewLargeIconRowBand
            ' Header rows store -1 for the tile range, which makes ItemCount 0.
            Return New DRAVOLIOListViewLargeIconRowBand(rowIndex, True, Math.Max(0, headerItemIndex), -1, -1, extentPx)
        End Function

        Friend Shared Function CreateTileRow(ByVal rowIndex As Integer,
                                             ByVal firstItemIndex As Integer,
                                             ByVal lastItemIndex As Integer,
                                             ByVal extentPx As Single) As DRAVOLIOListViewLargeIconRowBand
            ' Tile rows store -1 as the header index and clamp both ends of the range to 0 or
            ' more.
            Return New DRAVOLIOListViewLargeIconRowBand(rowIndex, False, -1, Math.Max(0, firstItemIndex), Math.Max(0, lastItemIndex), extentPx)
        End Function

    End Class

End Namespace
