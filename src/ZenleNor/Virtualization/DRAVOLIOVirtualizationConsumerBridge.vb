' Adapts a shared virtualization controller for two kinds of item surfaces. The linear coordinator
' owns one controller and rebuilds it only when Configure sees changed settings. It forwards
' viewport updates, hit tests, scroll requests and measurement changes to that controller and
' caches the latest realization plan. The tile-grid coordinator treats each row of cells as one
' item of a linear coordinator: PrepareGridPlan configures it, builds an environment stamp, resets
' measurements when the stamp or its remembered inputs change, then updates the viewport. The
' report class keeps read-only copies of bindings and findings, with nulls removed, and derives
' counts and readiness from them.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Namespace ZenleNor.Virtualization

    ''' <summary>
    ''' Until Configure has run there is no controller, and every query returns an empty plan, zero
    ''' extent, -1, Nothing or a zero scroll request instead of throwing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLinearVirtualizationConsumerCoordinator
        ''' <summary>
        ''' Reset each time Configure replaces the controller, and handed the current controller on
        ''' every Evaluate call.
        ''' </summary>
        Private ReadOnly _autoInvalidation As New DRAVOLIOVirtualizationAutoInvalidationCoordinator()
        Private _controller As DRAVOLIOVirtualizedItemsController = Nothing
        ''' <summary>
        ''' The -1 starting values can never equal normalized settings, because count and overscan
        ''' are at least 0 and extent is at least 1.
        ''' </summary>
        Private _itemCount As Integer = -1
        Private _estimatedItemExtentPx As Single = -1.0F
        Private _overscanItemCount As Integer = -1
        Private _axis As DRAVOLIOVirtualizationAxis = DRAVOLIOVirtualizationAxis.Vertical
        Private _extentStrategy As DRAVOLIOVirtualizationExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides
        ''' <summary>
        ''' Plan exposed before any update: an empty range, no item requests and zero total extent.
        ''' </summary>
        Private _lastPlan As DRAVOLIOVirtualizationRealizationPlan =
            New DRAVOLIOVirtualizationRealizationPlan(
                DRAVOLIOVirtualizationRange.Empty,
                Array.Empty(Of DRAVOLIOVirtualizationItemRequest)(),
                0.0F,
                0,
                0,
                0)

        Friend Sub New()
        End Sub

        Friend ReadOnly Property LastPlan As DRAVOLIOVirtualizationRealizationPlan
            Get
                Return _lastPlan
            End Get
        End Property

        Friend ReadOnly Property DiagnosticsSnapshot As DRAVOLIOVirtualizationDiagnosticsSnapshot
            Get
                ' Nothing until Configure has created a controller.
                Return If(_controller Is Nothing, Nothing, _controller.DiagnosticsSnapshot)
            End Get
        End Property

        Friend ReadOnly Property HasController As Boolean
            Get
                Return _controller IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Normalizes the settings, then either keeps the current controller or replaces it.
        ''' Negative counts become 0. The estimated extent passes through NormalizeNonNegative and
        ''' is then raised to at least 1 px. Undefined enum values fall back to Vertical and
        ''' EstimatedWithMeasuredOverrides.
        ''' </summary>
        Friend Sub Configure(
            itemCount As Integer,
            estimatedItemExtentPx As Single,
            Optional overscanItemCount As Integer = 2,
            Optional axis As DRAVOLIOVirtualizationAxis = DRAVOLIOVirtualizationAxis.Vertical,
            Optional extentStrategy As DRAVOLIOVirtualizationExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)

            Dim nextItemCount As Integer = Math.Max(0, itemCount)
            Dim nextEstimatedItemExtentPx As Single =
                Math.Max(1.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(estimatedItemExtentPx))
            Dim nextOverscanItemCount As Integer = Math.Max(0, overscanItemCount)
            Dim nextAxis As DRAVOLIOVirtualizationAxis = If(System.Enum.IsDefined(GetType(DRAVOLIOVirtualizationAxis), axis), axis, DRAVOLIOVirtualizationAxis.Vertical)
            Dim nextExtentStrategy As DRAVOLIOVirtualizationExtentStrategy = If(System.Enum.IsDefined(GetType(DRAVOLIOVirtualizationExtentStrategy), extentStrategy), extentStrategy, DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)

            ' Unchanged settings return early, so the existing controller keeps the measurements
            ' recorded on it. Extents within 0.001 px count as equal, so 40.0 followed by 40.0005
            ' does not rebuild.
            If _controller IsNot Nothing AndAlso
               _itemCount = nextItemCount AndAlso
               Math.Abs(_estimatedItemExtentPx - nextEstimatedItemExtentPx) < 0.001F AndAlso
               _overscanItemCount = nextOverscanItemCount AndAlso
               _axis = nextAxis AndAlso
               _extentStrategy = nextExtentStrategy Then
                Return
            End If

            _itemCount = nextItemCount
            _estimatedItemExtentPx = nextEstimatedItemExtentPx
            _overscanItemCount = nextOverscanItemCount
            _axis = nextAxis
            _extentStrategy = nextExtentStrategy

            ' Any change builds a new controller from the options alone, so measurements recorded
            ' through RecordMeasuredExtent on the previous controller are not passed to it.
            _controller = New DRAVOLIOVirtualizedItemsController(
                New DRAVOLIOVirtualizationOptions(
                    _itemCount,
                    _estimatedItemExtentPx,
                    _overscanItemCount,
                    _axis,
                    _extentStrategy))
            _autoInvalidation.Reset()
            ' The reset plan is empty but already carries the new controller's total extent, so
            ' callers can size scroll content before the first UpdateViewport.
            _lastPlan = New DRAVOLIOVirtualizationRealizationPlan(
                DRAVOLIOVirtualizationRange.Empty,
                Array.Empty(Of DRAVOLIOVirtualizationItemRequest)(),
                ResolveTotalExtent(),
                0,
                0,
                0)
        End Sub

        ''' <summary>
        ''' Without a controller the decision reports no invalidation and echoes the stamp, with
        ''' Empty substituted for Nothing.
        ''' </summary>
        Friend Function EvaluateEnvironment(stamp As DRAVOLIOVirtualizationEnvironmentStamp) As DRAVOLIOVirtualizationInvalidationDecision
            If _controller Is Nothing Then
                Return New DRAVOLIOVirtualizationInvalidationDecision(
                    False,
                    DRAVOLIOVirtualizationInvalidationReason.None,
                    Nothing,
                    If(stamp, DRAVOLIOVirtualizationEnvironmentStamp.Empty))
            End If

            Return _autoInvalidation.Evaluate(stamp, _controller)
        End Function

        ''' <summary>
        ''' Every call overwrites LastPlan, including with the empty zero-extent plan when Configure
        ''' has not run yet.
        ''' </summary>
        Friend Function UpdateViewport(offsetPx As Single, viewportExtentPx As Single) As DRAVOLIOVirtualizationRealizationPlan
            If _controller Is Nothing Then
                _lastPlan = New DRAVOLIOVirtualizationRealizationPlan(
                    DRAVOLIOVirtualizationRange.Empty,
                    Array.Empty(Of DRAVOLIOVirtualizationItemRequest)(),
                    0.0F,
                    0,
                    0,
                    0)
                Return _lastPlan
            End If

            _lastPlan = _controller.Update(
                New DRAVOLIOVirtualizationViewport(offsetPx, viewportExtentPx))
            Return _lastPlan
        End Function

        Friend Function ResolveTotalExtent() As Single
            Return If(_controller Is Nothing, 0.0F, _controller.TotalExtentPx())
        End Function

        ''' <summary>
        ''' Converts a pointer Y inside the content band to a scroll-space offset and returns the
        ''' item whose span contains it, or -1. Example: with contentTop 20, offset 300 and pointY
        ''' 70, localY is 350; if the controller places index 8 at 320 to 360, the result is 8.
        ''' </summary>
        Friend Function ResolveIndexAtPointY(
            pointY As Single,
            contentTopPx As Single,
            contentBottomPx As Single,
            viewportOffsetPx As Single) As Integer
            If _controller Is Nothing Then
                Return -1
            End If

            ' Non-finite points, points above the top and points below the bottom all miss.
            If Not DRAVOLIOVirtualizationNumericGuard.IsFinite(pointY) OrElse
               pointY < contentTopPx OrElse
               pointY > contentBottomPx Then
                Return -1
            End If

            Dim localY As Single = viewportOffsetPx + Math.Max(0.0F, pointY - contentTopPx)
            Dim totalExtentPx As Single = _controller.TotalExtentPx()
            ' Offsets at or past the total extent miss, which also covers an empty list whose
            ' total extent is 0.
            If totalExtentPx <= 0.0F OrElse localY < 0.0F OrElse localY >= totalExtentPx Then
                Return -1
            End If

            Dim index As Integer = _controller.ResolveIndexAtOffset(localY)
            ' The controller's index is first bounded by the configured item count and then
            ' checked against that item's own span. If the controller returns an index whose span
            ' does not contain localY, the result is still -1.
            If index < 0 OrElse index >= _itemCount Then
                Return -1
            End If

            Dim rowTop As Single = _controller.ResolveOffsetForIndex(index)
            Dim rowBottom As Single = rowTop + _controller.ResolveExtentForIndex(index)

            Return If(localY < rowTop OrElse localY >= rowBottom, -1, index)
        End Function

        Friend Function CreateScrollToIndexRequest(
            index As Integer,
            viewportOffsetPx As Single,
            viewportExtentPx As Single,
            Optional alignment As DRAVOLIOVirtualizationAlignment = DRAVOLIOVirtualizationAlignment.Nearest) As DRAVOLIOVirtualizationScrollRequest
            ' Without a controller the request targets index 0 at offset 0 and keeps the given
            ' alignment.
            If _controller Is Nothing Then
                Return New DRAVOLIOVirtualizationScrollRequest(0, 0.0F, alignment, 0.0F)
            End If
            Return _controller.CreateScrollToIndexRequest(
                index,
                New DRAVOLIOVirtualizationViewport(viewportOffsetPx, viewportExtentPx),
                alignment)
        End Function

        Friend Sub RecordMeasuredExtent(index As Integer, extentPx As Single)
            If _controller IsNot Nothing Then
                _controller.RecordMeasuredExtent(index, extentPx)
            End If
        End Sub

        Friend Sub InvalidateMeasurements(reason As DRAVOLIOVirtualizationInvalidationReason)
            If _controller IsNot Nothing Then
                _controller.InvalidateMeasurements(reason)
            End If
        End Sub

        ''' <summary>
        ''' Builds the runtime environment stamp from the theme context and converts it into a
        ''' virtualization stamp carrying the caller's revisions and viewport extent;
        ''' EvaluateEnvironment compares these stamps.
        ''' </summary>
        Friend Shared Function CreateEnvironmentStamp(
            ctx As Global.ZenleNor.Theming.JalriRexContext,
            itemCollectionRevision As Integer,
            controlSizeRevision As Integer,
            viewportExtentPx As Single) As DRAVOLIOVirtualizationEnvironmentStamp
            Return Global.ZenleNor.RuntimeEnvironment _
                .DRAVOLIORuntimeEnvironmentStampBuilder _
                .FromThemeContext(ctx) _
                .Build() _
                .ToVirtualizationStamp(
                    itemCollectionRevision,
                    controlSizeRevision,
                    viewportExtentPx)
        End Function

        ''' <summary>
        ''' Packs rounded width and height into one integer. Each is clamped to 0..32767 so it fits
        ''' in 15 bits, and width is shifted above height. Example: 800 x 600 gives 800 &lt;&lt; 15
        ''' = 26214400, then XOR 600 = 26215000. Sizes that differ only above 32767 px give the same
        ''' value.
        ''' </summary>
        Friend Shared Function ResolveControlSizeRevision(widthPx As Single, heightPx As Single) As Integer
            Dim widthBucket As Integer = CInt(Math.Max(0.0R, Math.Min(32767.0R, Math.Round(CDbl(DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(widthPx))))))
            Dim heightBucket As Integer = CInt(Math.Max(0.0R, Math.Min(32767.0R, Math.Round(CDbl(DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(heightPx))))))
            Return (widthBucket << 15) Xor heightBucket
        End Function

    End Class

    ''' <summary>
    ''' Presents a grid of cells as rows to the linear coordinator; the row indices it passes on are
    ''' computed from item indices and a column count.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTileGridVirtualizationConsumerCoordinator
        Private ReadOnly _rows As New DRAVOLIOLinearVirtualizationConsumerCoordinator()
        ''' <summary>
        ''' Inputs remembered at the last reset, compared by ShouldReset; _hasBaseline stays False
        ''' until the first reset, which forces that first call to reset.
        ''' </summary>
        Private _lastItemCollectionRevision As Integer = -1
        Private _lastLayoutRevision As Integer = -1
        Private _lastColumnCount As Integer = -1
        Private _lastItemCount As Integer = -1
        Private _lastRowExtentPx As Single = -1.0F
        Private _hasBaseline As Boolean = False

        Friend Sub New()
        End Sub

        Friend ReadOnly Property LastPlan As DRAVOLIOVirtualizationRealizationPlan
            Get
                Return _rows.LastPlan
            End Get
        End Property

        ''' <summary>
        ''' Runs once per layout pass: configure rows, stamp the environment, reset measurements if
        ''' anything changed, then compute the plan for the clamped viewport. Configure returns
        ''' early for equal settings, so repeated calls keep the row controller and its
        ''' measurements.
        ''' </summary>
        Friend Function PrepareGridPlan(
            ctx As Global.ZenleNor.Theming.JalriRexContext,
            itemCount As Integer,
            columnCount As Integer,
            rowExtentPx As Single,
            viewportRectPx As SKRect,
            viewportOffsetPx As Single,
            itemCollectionRevision As Integer,
            layoutRevision As Integer) As DRAVOLIOVirtualizationRealizationPlan

            Dim normalizedItemCount As Integer = Math.Max(0, itemCount)
            Dim normalizedColumnCount As Integer = Math.Max(1, columnCount)
            Dim normalizedRowExtentPx As Single = Math.Max(1.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(rowExtentPx))
            ' The linear controller virtualizes rows, not items; for example, 10 items in 3
            ' columns become 4 rows.
            Dim rowCount As Integer = ResolveRowCount(normalizedItemCount, normalizedColumnCount)

            _rows.Configure(
                rowCount,
                normalizedRowExtentPx,
                2,
                DRAVOLIOVirtualizationAxis.Vertical,
                DRAVOLIOVirtualizationExtentStrategy.TileGridMeasuredCells)

            ' Column and item counts are folded into the item-collection revision, so a reflow
            ' under unchanged revision numbers still changes the stamp.
            Dim combinedRevision As Integer =
                CombineRevisions(
                    itemCollectionRevision,
                    layoutRevision,
                    normalizedColumnCount,
                    normalizedItemCount)
            Dim stamp As DRAVOLIOVirtualizationEnvironmentStamp =
                DRAVOLIOLinearVirtualizationConsumerCoordinator.CreateEnvironmentStamp(
                    ctx,
                    combinedRevision,
                    DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(
                        viewportRectPx.Width,
                        viewportRectPx.Height),
                    viewportRectPx.Height)

            Dim invalidation As DRAVOLIOVirtualizationInvalidationDecision = _rows.EvaluateEnvironment(stamp)
            ' Resets when the stamp evaluation reports invalidation or when any remembered input
            ' differs, including a row extent change of 0.001 px or more.
            If ShouldReset(
                invalidation,
                itemCollectionRevision,
                layoutRevision,
                normalizedColumnCount,
                normalizedItemCount,
                normalizedRowExtentPx) Then
                ' Recorded cell measurements are discarded, and the current inputs become the
                ' baseline for the next comparison.
                _rows.InvalidateMeasurements(DRAVOLIOVirtualizationInvalidationReason.ItemExtentChanged)
                _lastItemCollectionRevision = itemCollectionRevision
                _lastLayoutRevision = layoutRevision
                _lastColumnCount = normalizedColumnCount
                _lastItemCount = normalizedItemCount
                _lastRowExtentPx = normalizedRowExtentPx
                _hasBaseline = True
            End If

            ' Negative offsets and heights are clamped to 0 before the viewport is built.
            Return _rows.UpdateViewport(
                Math.Max(0.0F, viewportOffsetPx),
                Math.Max(0.0F, viewportRectPx.Height))
        End Function

        Friend Function ResolveGridTotalExtentPx() As Single
            Return _rows.ResolveTotalExtent()
        End Function

        ''' <summary>
        ''' Maps a point to an item index: the column comes from horizontal position and the row
        ''' from the linear coordinator. Returns -1 for points outside the viewport, left of the
        ''' grid, past the last column or past the last item.
        ''' </summary>
        Friend Function ResolveGridHitIndex(
            ptPx As SKPoint,
            viewportRectPx As SKRect,
            gridLeftPx As Single,
            gridTopPx As Single,
            columnStepPx As Single,
            rowExtentPx As Single,
            viewportOffsetPx As Single,
            columnCount As Integer,
            itemCount As Integer) As Integer

            If itemCount <= 0 Then Return -1
            If viewportRectPx.IsEmpty OrElse
               viewportRectPx.Width <= 0.0F OrElse
               viewportRectPx.Height <= 0.0F OrElse
               Not viewportRectPx.Contains(ptPx.X, ptPx.Y) Then
                Return -1
            End If

            Dim normalizedColumnCount As Integer = Math.Max(1, columnCount)
            Dim normalizedColumnStepPx As Single = Math.Max(1.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(columnStepPx))
            Dim normalizedRowExtentPx As Single = Math.Max(1.0F, DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(rowExtentPx))

            Dim localX As Single = ptPx.X - gridLeftPx
            If localX < 0.0F Then Return -1
            ' Example: gridLeft 10, column step 60 and X 140 give localX 130 and column 2.
            Dim columnIndex As Integer = CInt(Math.Floor(localX / normalizedColumnStepPx))
            If columnIndex < 0 OrElse columnIndex >= normalizedColumnCount Then Return -1

            Dim rowIndex As Integer =
                _rows.ResolveIndexAtPointY(
                    ptPx.Y,
                    gridTopPx,
                    viewportRectPx.Bottom,
                    viewportOffsetPx)
            ' When the controller cannot place the point, the row is derived from a uniform row
            ' extent. Example: offset 100, 50 px below the grid top and row extent 40 give
            ' floor(150 / 40) = 3.
            If rowIndex < 0 Then
                rowIndex = CInt(Math.Floor(
                    (viewportOffsetPx + Math.Max(0.0F, ptPx.Y - gridTopPx)) /
                    normalizedRowExtentPx))
            End If
            If rowIndex < 0 Then Return -1

            ' Row 3, column 2 in a 3-column grid gives item 11, which must still be below
            ' itemCount.
            Dim itemIndex As Integer = rowIndex * normalizedColumnCount + columnIndex
            Return If(itemIndex >= 0 AndAlso itemIndex < itemCount, itemIndex, -1)
        End Function

        Friend Function CreateScrollToItemRequest(
            itemIndex As Integer,
            columnCount As Integer,
            viewportOffsetPx As Single,
            viewportExtentPx As Single,
            Optional alignment As DRAVOLIOVirtualizationAlignment = DRAVOLIOVirtualizationAlignment.Nearest) As DRAVOLIOVirtualizationScrollRequest
            Dim normalizedColumnCount As Integer = Math.Max(1, columnCount)
            ' Integer division maps an item to its row: item 7 in 3 columns is row 2, and negative
            ' items go to row 0.
            Dim rowIndex As Integer = Math.Max(0, itemIndex) \ normalizedColumnCount
            Return _rows.CreateScrollToIndexRequest(
                rowIndex,
                viewportOffsetPx,
                viewportExtentPx,
                alignment)
        End Function

        ''' <summary>
        ''' Ceiling division; zero or negative item counts give 0 rows, and column counts below 1
        ''' are treated as 1.
        ''' </summary>
        Friend Shared Function ResolveRowCount(itemCount As Integer, columnCount As Integer) As Integer
            Dim normalizedItemCount As Integer = Math.Max(0, itemCount)
            If normalizedItemCount = 0 Then Return 0
            Dim normalizedColumnCount As Integer = Math.Max(1, columnCount)
            Return CInt(Math.Ceiling(CDbl(normalizedItemCount) / CDbl(normalizedColumnCount)))
        End Function

        Friend Shared Function ResolveFirstItemIndexForRow(rowIndex As Integer, columnCount As Integer) As Integer
            Return Math.Max(0, rowIndex) * Math.Max(1, columnCount)
        End Function

        ''' <summary>
        ''' Returns the last item of a possibly partial row, or -1 when the row starts past the
        ''' items. Example: row 3 with 3 columns and 10 items starts at 9 and ends at min(9, 11) =
        ''' 9.
        ''' </summary>
        Friend Shared Function ResolveLastItemIndexForRow(rowIndex As Integer, columnCount As Integer, itemCount As Integer) As Integer
            If itemCount <= 0 Then Return -1
            Dim firstIndex As Integer = ResolveFirstItemIndexForRow(rowIndex, columnCount)
            If firstIndex >= itemCount Then Return -1
            Dim normalizedColumnCount As Integer = Math.Max(1, columnCount)
            Return Math.Min(itemCount - 1, firstIndex + normalizedColumnCount - 1)
        End Function

        ''' <summary>
        ''' The first difference found returns True; only when every check passes does the
        ''' row-extent tolerance decide.
        ''' </summary>
        Private Function ShouldReset(
            decision As DRAVOLIOVirtualizationInvalidationDecision,
            itemCollectionRevision As Integer,
            layoutRevision As Integer,
            columnCount As Integer,
            itemCount As Integer,
            rowExtentPx As Single) As Boolean
            If Not _hasBaseline Then Return True
            If decision IsNot Nothing AndAlso decision.Invalidated Then Return True
            If _lastItemCollectionRevision <> itemCollectionRevision Then Return True
            If _lastLayoutRevision <> layoutRevision Then Return True
            If _lastColumnCount <> columnCount Then Return True
            If _lastItemCount <> itemCount Then Return True
            Return Math.Abs(_lastRowExtentPx - rowExtentPx) >= 0.001F
        End Function

        ''' <summary>
        ''' Multiplies by 31 and XORs in each input, masking to 31 bits after every step so the
        ''' result is non-negative and fits Integer. With zero revisions, one column and no items:
        ''' 23*31 = 713, 713*31 = 22103, 22103*31 = 685193, XOR 1 gives 685192, and 685192*31 =
        ''' 21240952.
        ''' </summary>
        Private Shared Function CombineRevisions(itemRevision As Integer, layoutRevision As Integer, columnCount As Integer, itemCount As Integer) As Integer
            Dim value As Long = 23L
            value = ((value * 31L) Xor Math.Max(0, itemRevision)) And &H7FFFFFFFL
            value = ((value * 31L) Xor Math.Max(0, layoutRevision)) And &H7FFFFFFFL
            value = ((value * 31L) Xor Math.Max(1, columnCount)) And &H7FFFFFFFL
            value = ((value * 31L) Xor Math.Max(0, itemCount)) And &H7FFFFFFFL
            Return CInt(value)
        End Function

    End Class

    ''' <summary>
    ''' The constructor drops null entries and copies the rest into arrays, so later changes to the
    ''' source sequences do not show through. Nothing inputs give empty lists.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationIntegrationReport

        Private ReadOnly _bindings As IReadOnlyList(Of DRAVOLIOVirtualizationConsumerBinding)
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)

        Friend Sub New(
            bindings As IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding),
            findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding))
            _bindings =
                New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationConsumerBinding)(
                    (If(bindings, Enumerable.Empty(Of DRAVOLIOVirtualizationConsumerBinding)())) _
                    .Where(Function(binding) binding IsNot Nothing) _
                    .ToArray())
            _findings =
                New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(
                    (If(findings, Enumerable.Empty(Of DRAVOLIOVirtualizationReadinessFinding)())) _
                    .Where(Function(finding) finding IsNot Nothing) _
                    .ToArray())
        End Sub

        Friend ReadOnly Property Bindings As IReadOnlyList(Of DRAVOLIOVirtualizationConsumerBinding)
            Get
                Return _bindings
            End Get
        End Property

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property ConsumerCount As Integer
            Get
                Return _bindings.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts bindings that both consume the shared controller and sit at the active stage.
        ''' Composed consumers are counted separately, and SharedControllerConsumerCount relies on
        ''' the binding's own combined flag.
        ''' </summary>
        Friend ReadOnly Property ActiveSharedControllerConsumerCount As Integer
            Get
                Return Enumerable.Count(_bindings,
                    Function(binding) binding.ConsumesSharedController AndAlso
                                      binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ActiveSharedControllerConsumer)
            End Get
        End Property

        Friend ReadOnly Property ComposedSharedControllerConsumerCount As Integer
            Get
                Return Enumerable.Count(_bindings, Function(binding) binding.IsComposedSharedControllerConsumer)
            End Get
        End Property

        Friend ReadOnly Property SharedControllerConsumerCount As Integer
            Get
                Return Enumerable.Count(_bindings, Function(binding) binding.IsActiveOrComposedSharedControllerConsumer)
            End Get
        End Property

        ''' <summary>
        ''' True when no finding has Error severity, including when there are no findings at all.
        ''' </summary>
        Friend ReadOnly Property ReadyForDataGridFoundation As Boolean
            Get
                Return Not _findings.Any(Function(finding) finding.Severity = DRAVOLIOVirtualizationFindingSeverity.Error)
            End Get
        End Property

    End Class

End Namespace
