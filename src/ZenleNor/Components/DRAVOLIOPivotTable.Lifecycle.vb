' Implements a Skia-drawn pivot grid: callers add rows and columns by key, set decimal cell
' values, and read back row, column and grand totals. The control paints a title header, a
' scrollable grid with a total column, and a footer describing the selected cell. Mutators update
' the ordered lists, the key lookups and the sparse value map together, then bump a summary
' revision so totals are rebuilt lazily on the next read. Render recomputes the viewport
' capacities and the cell hit rectangles on each paint, and the pointer, wheel and key handlers
' rely on those values from the last paint. Selection, hover and press are held as row and column
' keys, not as indices.
Imports ZenleNor.Composition
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports SkiaSharp
Imports ZenleNor.Values
Imports ZenleNor.Diagnostics
Imports ZenleNor.Architecture

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOPivotTable
        ''' <summary>
        ''' Raised after structural or value changes through RaisePivotTableChangedSafe; Title
        ''' changes, selection, hover and scrolling do not raise it.
        ''' </summary>
        Public Event PivotTableChanged As EventHandler
        ''' <summary>
        ''' Raised only from SetSelection, when the selected key pair actually changes and the
        ''' caller asks for the event; the automatic reset to the first cell in
        ''' EnsureSelectionExists stays silent.
        ''' </summary>
        Public Event SelectedCellChanged As EventHandler

        Public Property Title As String
            Get
                Return _title
            End Get
            Set
                ' NormalizeTitle runs before the comparison, so assigning a value that normalizes
                ' to the current title causes no layout refresh and no repaint.
                Dim normalized As String = DRAVOLIOPivotTablePolicy.NormalizeTitle(Value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                ' The title counts as size-affecting, so a layout refresh is requested before the
                ' repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.Title")
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        Public ReadOnly Property ColumnCount As Integer
            Get
                Return _columns.Count
            End Get
        End Property

        Public ReadOnly Property SelectedRowKey As String
            Get
                Return _selectedRowKey
            End Get
        End Property

        Public ReadOnly Property SelectedColumnKey As String
            Get
                Return _selectedColumnKey
            End Get
        End Property

        Public ReadOnly Property GrandTotal As Decimal
            Get
                ' Reading the grand total rebuilds all totals when the summary revision has moved
                ' since the last rebuild; repeated reads between mutations reuse the cache.
                EnsureSummaryCache()
                Return _grandTotal
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                ' Reads GrandTotal, so building the summary text can also refresh the totals
                ' cache.
                Return DRAVOLIOPivotTablePolicy.BuildSummary(RowCount, ColumnCount, GrandTotal)
            End Get
        End Property

        Public Function GetRowKeys() As IReadOnlyList(Of String)
            ' ToList copies the keys in display order, so the returned collection is a snapshot
            ' that later AddRow or ClearRows calls do not alter.
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(
                (From row In _rows Select row.Key).ToList())
        End Function

        Public Function GetColumnKeys() As IReadOnlyList(Of String)
            ' Same snapshot behaviour as GetRowKeys, in column display order.
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(
                (From column In _columns Select column.Key).ToList())
        End Function

        ''' <summary>
        ''' Fluent: every path returns Me, including the silent rejections when MaxColumns is
        ''' reached or the normalized key already exists, so the result does not tell the caller
        ''' whether a column was added.
        ''' </summary>
        Public Function AddColumn(columnKey As String, header As String) As DRAVOLIOPivotTable
            If _columns.Count >= PivotTableTokens.MaxColumns Then Return Me
            ' The fallback ordinal passed to NormalizeKey is the 1-based position the new column
            ' would take, e.g. 3 when two columns already exist.
            Dim normalizedKey As String = DRAVOLIOPivotTablePolicy.NormalizeKey(columnKey, "column", _columns.Count + 1)
            If FindColumn(normalizedKey) IsNot Nothing Then Return Me
            Dim state As New PivotColumnState(normalizedKey, DRAVOLIOPivotTablePolicy.NormalizeColumnHeader(header))
            ' The index is recorded before the append, so it equals the list position the column
            ' lands at. The list, the lookup and the index map must stay in step, because
            ' selection, hit testing and totals read all three.
            _columnIndexByKey.Add(state.Key, _columns.Count)
            _columns.Add(state)
            _columnLookup.Add(state.Key, state)
            ' Seeds a zero total so GetColumnTotal has an entry; the revision bump below still
            ' forces a full rebuild on the next total read.
            _columnTotals(state.Key) = 0D
            InvalidateSummaryCache("DRAVOLIOPivotTable.AddColumn")
            ' When this is the first column added to existing rows, this selects cell (0,0)
            ' without raising SelectedCellChanged.
            EnsureSelectionExists()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.AddColumn")
            InvalidateVisual()
            RaisePivotTableChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Mirror of AddColumn for rows, capped at MaxRows, with the same silent no-op on
        ''' duplicates and the same order of index, list and lookup updates.
        ''' </summary>
        Public Function AddRow(rowKey As String, label As String) As DRAVOLIOPivotTable
            If _rows.Count >= PivotTableTokens.MaxRows Then Return Me
            Dim normalizedKey As String = DRAVOLIOPivotTablePolicy.NormalizeKey(rowKey, "row", _rows.Count + 1)
            If FindRow(normalizedKey) IsNot Nothing Then Return Me
            Dim state As New PivotRowState(normalizedKey, DRAVOLIOPivotTablePolicy.NormalizeRowLabel(label))
            _rowIndexByKey.Add(state.Key, _rows.Count)
            _rows.Add(state)
            _rowLookup.Add(state.Key, state)
            _rowTotals(state.Key) = 0D
            InvalidateSummaryCache("DRAVOLIOPivotTable.AddRow")
            EnsureSelectionExists()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.AddRow")
            InvalidateVisual()
            RaisePivotTableChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Both keys go through NormalizeKey with ordinal 1 and must then match an existing row and
        ''' column; unknown keys are ignored without error and without an event.
        ''' </summary>
        Public Function SetCellValue(rowKey As String, columnKey As String, value As Decimal) As DRAVOLIOPivotTable
            Dim row As PivotRowState = FindRow(DRAVOLIOPivotTablePolicy.NormalizeKey(rowKey, "row", 1))
            Dim column As PivotColumnState = FindColumn(DRAVOLIOPivotTablePolicy.NormalizeKey(columnKey, "column", 1))
            If row Is Nothing OrElse column Is Nothing Then Return Me
            Dim cellKey As String = BuildCellKey(row.Key, column.Key)
            Dim previousValue As Decimal = 0D
            ' TryGetValue leaves previousValue at 0 when the cell is absent, so an absent cell and
            ' an explicit zero compare equal.
            _values.TryGetValue(cellKey, previousValue)
            ' Unchanged values return early, so there is no revision bump, no repaint and no
            ' PivotTableChanged.
            If previousValue = value Then Return Me
            ' Zero is stored by removing the entry, which keeps _values sparse; e.g. setting 5
            ' then 0 leaves no key, and GetCellValue still reports 0.
            If value = 0D Then
                _values.Remove(cellKey)
            Else
                _values(cellKey) = value
            End If
            ' A cell edit does not change size, so unlike AddRow and AddColumn no layout refresh
            ' is requested.
            InvalidateSummaryCache("DRAVOLIOPivotTable.SetCellValue")
            EnsureSelectionExists()
            InvalidateVisual()
            RaisePivotTableChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Builds the composite key directly from the keys given, without NormalizeKey or trimming,
        ''' so callers must pass keys exactly as stored, for example from GetRowKeys and
        ''' GetColumnKeys. Missing cells read as 0.
        ''' </summary>
        Public Function GetCellValue(rowKey As String, columnKey As String) As Decimal
            Dim value As Decimal = 0D
            _values.TryGetValue(BuildCellKey(rowKey, columnKey), value)
            Return value
        End Function

        Public Function GetRowTotal(rowKey As String) As Decimal
            ' FindRow trims the key; the totals dictionary is then indexed by the stored key.
            Dim row As PivotRowState = FindRow(rowKey)
            If row Is Nothing Then Return 0D
            ' The rebuild runs only after the row is known to exist, so an unknown key returns 0
            ' without touching the cache.
            EnsureSummaryCache()
            Dim total As Decimal = 0D
            ' Falls back to 0 if the rebuild registered no entry for the key.
            Return If(_rowTotals.TryGetValue(row.Key, total), total, 0D)
        End Function

        ''' <summary>
        ''' Same lookup order as GetRowTotal: resolve the column, then refresh the cache, then read
        ''' the cached total.
        ''' </summary>
        Public Function GetColumnTotal(columnKey As String) As Decimal
            Dim column As PivotColumnState = FindColumn(columnKey)
            If column Is Nothing Then Return 0D
            EnsureSummaryCache()
            Dim total As Decimal = 0D
            Return If(_columnTotals.TryGetValue(column.Key, total), total, 0D)
        End Function

        ''' <summary>
        ''' Returns True whenever both keys resolve, even if that cell was already selected;
        ''' SetSelection decides whether SelectedCellChanged fires.
        ''' </summary>
        Public Function SelectCell(rowKey As String, columnKey As String) As Boolean
            Dim row As PivotRowState = FindRow(rowKey)
            Dim column As PivotColumnState = FindColumn(columnKey)
            If row Is Nothing OrElse column Is Nothing Then Return False
            Dim rowIndex As Integer = -1
            Dim columnIndex As Integer = -1
            ' The index maps give the positions SetSelection needs, because it clamps and scrolls
            ' by index but stores keys.
            If Not _rowIndexByKey.TryGetValue(row.Key, rowIndex) Then Return False
            If Not _columnIndexByKey.TryGetValue(column.Key, columnIndex) Then Return False
            SetSelection(rowIndex, columnIndex, True)
            Return True
        End Function

        ''' <summary>
        ''' Clearing rows also clears every cell value, since values are keyed by row and column
        ''' together; the columns stay, and the selection and interaction keys are emptied.
        ''' </summary>
        Public Function ClearRows() As DRAVOLIOPivotTable
            _rows.Clear()
            _rowLookup.Clear()
            _rowIndexByKey.Clear()
            _values.Clear()
            ' _rowTotals is not cleared here; the revision bump makes EnsureSummaryCache rebuild
            ' it from scratch on the next read.
            InvalidateSummaryCache("DRAVOLIOPivotTable.ClearRows")
            _selectedRowKey = String.Empty
            _selectedColumnKey = String.Empty
            _hoverRowKey = String.Empty
            _hoverColumnKey = String.Empty
            _pressedRowKey = String.Empty
            _pressedColumnKey = String.Empty
            ' Resetting the top index makes the next paint start at the first row.
            _topRowIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.ClearRows")
            InvalidateVisual()
            RaisePivotTableChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Clears the columns and all values. The selected row key is left as is; with
        ''' _selectedColumnKey empty the footer reports no selection, and the next call to
        ''' EnsureSelectionExists, e.g. from AddColumn, resets both keys.
        ''' </summary>
        Public Function ClearColumns() As DRAVOLIOPivotTable
            _columns.Clear()
            _columnLookup.Clear()
            _columnIndexByKey.Clear()
            _values.Clear()
            InvalidateSummaryCache("DRAVOLIOPivotTable.ClearColumns")
            _selectedColumnKey = String.Empty
            _hoverColumnKey = String.Empty
            _pressedColumnKey = String.Empty
            _leftColumnIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.ClearColumns")
            InvalidateVisual()
            RaisePivotTableChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Empties every structure and both scroll offsets; the totals dictionaries are left for
        ''' EnsureSummaryCache to rebuild after the revision bump.
        ''' </summary>
        Public Function ClearAll() As DRAVOLIOPivotTable
            _rows.Clear()
            _columns.Clear()
            _rowLookup.Clear()
            _columnLookup.Clear()
            _rowIndexByKey.Clear()
            _columnIndexByKey.Clear()
            _values.Clear()
            InvalidateSummaryCache("DRAVOLIOPivotTable.ClearAll")
            _selectedRowKey = String.Empty
            _selectedColumnKey = String.Empty
            _hoverRowKey = String.Empty
            _hoverColumnKey = String.Empty
            _pressedRowKey = String.Empty
            _pressedColumnKey = String.Empty
            _topRowIndex = 0
            _leftColumnIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOPivotTable.ClearAll")
            InvalidateVisual()
            RaisePivotTableChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Fluent wrapper that goes through the Title setter, so normalization and the no-op check
        ''' still apply.
        ''' </summary>
        Public Function WithTitle(value As String) As DRAVOLIOPivotTable
            Me.Title = value
            Return Me
        End Function


        ''' <summary>
        ''' Fluent wrapper over SetSize.
        ''' </summary>
        Public Function WithSize(sizeIntent As Layout.DRAVOLIOSize) As DRAVOLIOPivotTable
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Preferred and minimum sizes come from the same MeasureIntrinsicSize call with the
        ''' current SizeIntent and differ only in which field of the result is taken.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' Explicit interface implementation that forwards to the Friend method, so internal
        ''' callers and the layout interface share one path.
        ''' </summary>
        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return Me.GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return Me.GetMinLayoutSize(context)
        End Function

        ''' <summary>
        ''' A null measure context falls back to EnsureContext(Nothing) instead of calling
        ''' ToSizeContext on Nothing.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As Layout.DRAVOLIOSizeContext
            If context Is Nothing Then
                Return Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' The size depends only on the static spec from DRAVOLIOPivotTableSizePolicy.Intrinsic and
        ''' on the intent, not on row or column counts. Adding data therefore does not change the
        ''' measured size; the layout refreshes requested by mutators re-run this same measurement.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As Layout.DRAVOLIOSizeContext, intent As Layout.DRAVOLIOSize) As Layout.DRAVOLIOSizeResult Implements Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim metricsContext As Layout.DRAVOLIOSizeContext = Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim spec As Layout.DRAVOLIOIntrinsicControlSizeSpec = DRAVOLIOPivotTableSizePolicy.Intrinsic
            Return Layout.DRAVOLIOSizeResolver.FromMeasured(spec.Preferred, spec.Minimum, spec.Maximum, intent, metricsContext)
        End Function

        ''' <summary>
        ''' Exits on a null canvas or context, and on bounds of 1px or less both before and after
        ''' snapping, since snapping can shrink a tiny rectangle further.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
            ' SafeDpi supplies the DPI used for snapping, radii and stroke widths throughout this
            ' paint.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' _lastDpi is first set from the context DPI and then overwritten with the plan's DPI
            ' once the plan is built.
            _lastDpi = dpi
            Dim snappedBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If snappedBounds.Width <= 1.0F OrElse snappedBounds.Height <= 1.0F Then Return

            ' The plan derives header, footer and summary visibility and every pixel metric from
            ' the theme, the snapped bounds, the size intent and the plan's responsive thresholds.
            Dim plan As DRAVOLIOPivotTableLayoutPlan = DRAVOLIOPivotTableLayoutPlan.Create(
                Layout.DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, snappedBounds, SizeIntent, DRAVOLIOPivotTableLayoutPlan.Thresholds))
            _lastDpi = plan.Dpi
            ' The card surface fills the full snapped bounds; the content area is then inset by
            ' the plan's inset and snapped again.
            _primitives.DrawCardSurface(canvas, ctx, snappedBounds, dpi, _contract, Theming.DRAVOLIOCardVisualStyle.Secondary)
            _contentRect = PixelSnap.SnapRect(Inset(snappedBounds, plan.ContentInsetPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' Hit rectangles are rebuilt from scratch on each full paint by DrawValueCell, so
            ' pointer handlers only see the cells drawn in the most recent paint.
            _cellHits.Clear()
            ' Direction and accent are resolved once per paint and passed down, so every part of
            ' one frame uses the same mirroring and tint.
            Dim isRtl As Boolean = DRAVOLIOPivotTablePolicy.ResolveRightToLeft()
            Dim accent As SKColor = DRAVOLIOPivotTablePolicy.ResolveAccentColor(ctx)

            If plan.ShowHeader Then
                DrawHeader(canvas, ctx, _contentRect, plan, isRtl)
            End If

            ' The grid is drawn after the header and before the footer; DrawGrid also stores
            ' _gridRect, which WantsPointerWheel reads.
            DrawGrid(canvas, ctx, _contentRect, plan, accent, isRtl)

            If plan.ShowFooter Then
                DrawFooter(canvas, ctx, _contentRect, plan, isRtl)
            End If
        End Sub

        ''' <summary>
        ''' The title takes the whole header unless the summary is shown. In that case the summary
        ''' side gets min(SummaryWidthPx, half the header): e.g. a 600px header with SummaryWidthPx
        ''' 400 reserves 300px and leaves 300px for the title. In RTL the summary sits at the left
        ''' and the title at the right.
        ''' </summary>
        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               content As SKRect,
                               plan As DRAVOLIOPivotTableLayoutPlan,
                               isRtl As Boolean)
            Dim dpi As Single = plan.Dpi
            Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            Dim titleRect As SKRect = headerRect
            If plan.ShowHeaderSummary Then
                Dim reservedWidth As Single = Math.Min(plan.SummaryWidthPx, headerRect.Width * 0.5F)
                titleRect = If(
                    isRtl,
                    New SKRect(headerRect.Left + reservedWidth, headerRect.Top, headerRect.Right, headerRect.Bottom),
                    New SKRect(headerRect.Left, headerRect.Top, headerRect.Right - reservedWidth, headerRect.Bottom))
            End If
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, dpi,
                                  DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOPivotTablePolicy.ResolvePrimaryTextColor(ctx),
                                  If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                                  False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            If plan.ShowHeaderSummary Then
                ' Recomputes the same width as reservedWidth, so the title and summary rectangles
                ' meet exactly.
                Dim summaryWidth As Single = Math.Min(plan.SummaryWidthPx, headerRect.Width * 0.5F)
                Dim summaryRect As SKRect = If(
                    isRtl,
                    New SKRect(headerRect.Left, headerRect.Top, headerRect.Left + summaryWidth, headerRect.Bottom),
                    New SKRect(headerRect.Right - summaryWidth, headerRect.Top, headerRect.Right, headerRect.Bottom))
                ' SummaryText reads GrandTotal, so painting the header can rebuild the totals
                ' cache.
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, summaryRect, dpi,
                                      DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOPivotTablePolicy.ResolveMutedTextColor(ctx),
                                      If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right),
                                      False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Places the grid between the header band plus its gap and the footer band plus its gap,
        ''' using the plan heights, and stores it in _gridRect. It then paints a rounded tinted
        ''' panel and splits it into a column-header strip and an inset rows area.
        ''' </summary>
        Private Sub DrawGrid(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             content As SKRect,
                             plan As DRAVOLIOPivotTableLayoutPlan,
                             accent As SKColor,
                             isRtl As Boolean)
            Dim dpi As Single = plan.Dpi
            Dim gridTop As Single = content.Top + plan.HeaderHeightPx + plan.HeaderGapPx
            Dim gridBottom As Single = content.Bottom - plan.FooterHeightPx - plan.FooterGapPx
            _gridRect = PixelSnap.SnapRect(New SKRect(content.Left, gridTop, content.Right, gridBottom), dpi)
            ' When header and footer heights leave no room for the grid, all cell drawing is
            ' skipped and _cellHits stays empty for this paint.
            If _gridRect.Width <= 1.0F OrElse _gridRect.Height <= 1.0F Then Return

            Using fillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(PivotTableTokens.GridFillAlpha)}
                canvas.DrawRoundRect(_gridRect, PivotTableTokens.GridRadiusDip * dpi, PivotTableTokens.GridRadiusDip * dpi, fillPaint)
            End Using

            ' The stroke width is at least 1px and scales with DPI, e.g. 2px at a DPI scale of 2.
            Using strokePaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(PivotTableTokens.GridStrokeAlpha)}
                canvas.DrawRoundRect(_gridRect, PivotTableTokens.GridRadiusDip * dpi, PivotTableTokens.GridRadiusDip * dpi, strokePaint)
            End Using

            Dim columnHeaderRect As New SKRect(_gridRect.Left, _gridRect.Top, _gridRect.Right, _gridRect.Top + plan.GridHeaderHeightPx)
            DrawColumnHeaders(canvas, ctx, columnHeaderRect, plan, accent, isRtl)

            ' The rows area is inset on all sides by GridInnerInsetPx, so its column templates are
            ' computed over a narrower width than the header strip's.
            Dim rowsRect As New SKRect(_gridRect.Left + plan.GridInnerInsetPx,
                                       columnHeaderRect.Bottom + plan.GridInnerInsetPx,
                                       _gridRect.Right - plan.GridInnerInsetPx,
                                       _gridRect.Bottom - plan.GridInnerInsetPx)
            DrawRows(canvas, ctx, rowsRect, plan, accent, isRtl)
        End Sub

        ''' <summary>
        ''' Applies the same three-part split as the rows (row header, value columns, total),
        ''' computed for the header rect, and captions the fixed parts "Group" and "Total".
        ''' </summary>
        Private Sub DrawColumnHeaders(canvas As SKCanvas,
                                      ctx As JalriRexContext,
                                      headerRect As SKRect,
                                      plan As DRAVOLIOPivotTableLayoutPlan,
                                      accent As SKColor,
                                      isRtl As Boolean)
            Dim dpi As Single = plan.Dpi
            Using headerFillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(PivotTableTokens.HeaderFillAlpha)}
                canvas.DrawRoundRect(headerRect, 18.0F * dpi, 18.0F * dpi, headerFillPaint)
            End Using

            Dim rowHeaderRect As SKRect = GetRowHeaderRect(headerRect, dpi, isRtl)
            Dim totalRect As SKRect = GetTotalColumnRect(headerRect, rowHeaderRect, dpi, isRtl)
            ' This call also updates _columnViewportCapacity and clamps _leftColumnIndex; DrawRows
            ' repeats the call later in the same paint, and its values are the ones that persist.
            Dim valueColumnRects As List(Of SKRect) = GetVisibleValueColumnRects(headerRect, rowHeaderRect, totalRect, dpi, isRtl, plan.MaxVisibleColumns)
            Dim labelAlignment As TypographyTextPrimitives.TextAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)

            ' Padding of CellPaddingDip scaled by DPI is applied on both sides of every caption
            ' and cell text.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Group", InsetHorizontal(rowHeaderRect, PivotTableTokens.CellPaddingDip * dpi), dpi,
                                  DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOPivotTablePolicy.ResolveMutedTextColor(ctx), labelAlignment,
                                  False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            ' Visible slot i maps to model column _leftColumnIndex + i; the Exit For guards
            ' against there being more slots than remaining columns.
            For i As Integer = 0 To valueColumnRects.Count - 1
                Dim columnIndex As Integer = _leftColumnIndex + i
                If columnIndex >= _columns.Count Then Exit For

                Dim column As PivotColumnState = _columns(columnIndex)
                ' A column header is emphasised when its column is either selected or hovered, and
                ' it then switches to the primary text color instead of muted.
                Dim isHover As Boolean = String.Equals(column.Key, _selectedColumnKey, StringComparison.Ordinal) OrElse
                                         String.Equals(column.Key, _hoverColumnKey, StringComparison.Ordinal)
                If isHover Then
                    Using hoverPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(34)}
                        canvas.DrawRoundRect(valueColumnRects(i), PivotTableTokens.CellRadiusDip * dpi, PivotTableTokens.CellRadiusDip * dpi, hoverPaint)
                    End Using
                End If

                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, column.Header, InsetHorizontal(valueColumnRects(i), PivotTableTokens.CellPaddingDip * dpi), dpi,
                                      DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, If(isHover, DRAVOLIOPivotTablePolicy.ResolvePrimaryTextColor(ctx), DRAVOLIOPivotTablePolicy.ResolveMutedTextColor(ctx)), labelAlignment,
                                      False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                DrawVerticalDivider(canvas, valueColumnRects(i), dpi, accent)
            Next

            ' The Total caption uses primary text, unlike the muted Group caption.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Total", InsetHorizontal(totalRect, PivotTableTokens.CellPaddingDip * dpi), dpi,
                                  DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOPivotTablePolicy.ResolvePrimaryTextColor(ctx),
                                  If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                                  False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            DrawVerticalDivider(canvas, totalRect, dpi, accent)
        End Sub

        ''' <summary>
        ''' Draws an empty-state message when either axis is empty. Otherwise it normalizes
        ''' selection and scroll, works out how many rows fit, and draws that window starting at
        ''' _topRowIndex.
        ''' </summary>
        Private Sub DrawRows(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             rowsRect As SKRect,
                             plan As DRAVOLIOPivotTableLayoutPlan,
                             accent As SKColor,
                             isRtl As Boolean)
            Dim dpi As Single = plan.Dpi
            ' The empty state also covers rows with no columns; no hit rects are registered then,
            ' so hover and clicks find nothing.
            If _rows.Count = 0 OrElse _columns.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No pivot rows yet", rowsRect, dpi,
                                      DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOPivotTablePolicy.ResolveMutedTextColor(ctx).WithAlpha(PivotTableTokens.EmptyTextAlpha),
                                      TypographyTextPrimitives.TextAlign.Center,
                                      False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                Return
            End If

            ' Runs before the capacities are recomputed below, so its clamps use the capacities
            ' from the previous paint.
            NormalizeViewState()

            Dim rowHeight As Single = plan.RowHeightPx
            Dim rowGap As Single = plan.RowGapPx
            Dim rowHeaderRect As SKRect = GetRowHeaderRect(rowsRect, dpi, isRtl)
            Dim totalRect As SKRect = GetTotalColumnRect(rowsRect, rowHeaderRect, dpi, isRtl)
            Dim valueRects As List(Of SKRect) = GetVisibleValueColumnRects(rowsRect, rowHeaderRect, totalRect, dpi, isRtl, plan.MaxVisibleColumns)
            ' The gap is added to the height because n rows need only n-1 gaps; e.g. height 200,
            ' row 30 and gap 10 give floor(210/40) = 5 rows. At least one row is allowed even if
            ' it overflows.
            Dim maxVisibleRows As Integer = Math.Max(1, CInt(Math.Floor((rowsRect.Height + rowGap) / (rowHeight + rowGap))))
            Dim previousRowCapacity As Integer = _rowViewportCapacity
            ' The capacity is also bounded by the plan's MaxVisibleRows and kept at least 1; the
            ' saved previous value lets the check below tell whether the window size changed.
            _rowViewportCapacity = Math.Max(1, Math.Min(plan.MaxVisibleRows, maxVisibleRows))

            ' Keeps the selected row inside the new window when the capacity changed since the
            ' last paint. Otherwise the offset is only clamped, so the wheel position is kept.
            If _rowViewportCapacity <> previousRowCapacity Then
                _topRowIndex = DRAVOLIOPivotTablePolicy.EnsureVisibleIndex(GetSelectedRowIndex(), _topRowIndex, _rows.Count, _rowViewportCapacity)
            Else
                _topRowIndex = Math.Max(0, Math.Min(_topRowIndex, ResolveRowViewportMaxTop()))
            End If
            ' visibleCount can be smaller than the capacity, e.g. 3 rows with capacity 5 and top 0
            ' draw only 3 rows.
            Dim visibleCount As Integer = Math.Min(_rowViewportCapacity, _rows.Count - _topRowIndex)
            If visibleCount <= 0 Then Return

            For i As Integer = 0 To visibleCount - 1
                Dim rowIndex As Integer = _topRowIndex + i
                ' Rows are stacked at a fixed pitch of rowHeight + rowGap, and each row rect is
                ' snapped on its own, so every row's edges go through PixelSnap.
                Dim top As Single = rowsRect.Top + i * (rowHeight + rowGap)
                Dim rowRect As SKRect = PixelSnap.SnapRect(New SKRect(rowsRect.Left, top, rowsRect.Right, top + rowHeight), dpi)
                DrawRow(canvas, ctx, rowRect, rowHeaderRect, valueRects, totalRect, rowIndex, dpi, accent, isRtl)
            Next
        End Sub

        ''' <summary>
        ''' Stretches the row-header, value and total templates vertically to this row's band, so
        ''' all rows share the column geometry computed once in DrawRows.
        ''' </summary>
        Private Sub DrawRow(canvas As SKCanvas,
                            ctx As JalriRexContext,
                            rowRect As SKRect,
                            rowHeaderTemplate As SKRect,
                            valueTemplates As List(Of SKRect),
                            totalTemplate As SKRect,
                            rowIndex As Integer,
                            dpi As Single,
                            accent As SKColor,
                            isRtl As Boolean)
            ' rowIndex is in range because DrawRows bounds visibleCount by _rows.Count -
            ' _topRowIndex.
            Dim row As PivotRowState = _rows(rowIndex)
            Dim rowHeaderRect As New SKRect(rowHeaderTemplate.Left, rowRect.Top, rowHeaderTemplate.Right, rowRect.Bottom)
            Dim totalRect As New SKRect(totalTemplate.Left, rowRect.Top, totalTemplate.Right, rowRect.Bottom)
            Dim rowSelected As Boolean = String.Equals(row.Key, _selectedRowKey, StringComparison.Ordinal)
            Dim rowHover As Boolean = String.Equals(row.Key, _hoverRowKey, StringComparison.Ordinal)

            ' A selected row and a hovered row both tint the row header and switch its label to
            ' primary text.
            If rowSelected OrElse rowHover Then
                Using rowHeaderFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(30)}
                    canvas.DrawRoundRect(rowHeaderRect, PivotTableTokens.CellRadiusDip * dpi, PivotTableTokens.CellRadiusDip * dpi, rowHeaderFill)
                End Using
            End If

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, row.Label, InsetHorizontal(rowHeaderRect, PivotTableTokens.CellPaddingDip * dpi), dpi,
                                  DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                                  If(rowSelected OrElse rowHover, DRAVOLIOPivotTablePolicy.ResolvePrimaryTextColor(ctx), DRAVOLIOPivotTablePolicy.ResolveMutedTextColor(ctx)),
                                  If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                                  False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            For i As Integer = 0 To valueTemplates.Count - 1
                Dim columnIndex As Integer = _leftColumnIndex + i
                If columnIndex >= _columns.Count Then Exit For

                Dim column As PivotColumnState = _columns(columnIndex)
                Dim valueRect As New SKRect(valueTemplates(i).Left, rowRect.Top, valueTemplates(i).Right, rowRect.Bottom)
                DrawValueCell(canvas, ctx, valueRect, row, column, rowIndex, columnIndex, dpi, accent, isRtl)
                DrawVerticalDivider(canvas, valueRect, dpi, accent)
            Next

            ' GetRowTotal reads the cached totals; only the first call after a mutation pays for
            ' the rebuild.
            DrawTotalCell(canvas, ctx, totalRect, DRAVOLIOPivotTablePolicy.FormatValue(GetRowTotal(row.Key)), dpi, accent, isRtl)
            DrawVerticalDivider(canvas, totalRect, dpi, accent)
        End Sub

        ''' <summary>
        ''' The fill is layered by precedence through successive assignments: the row or column
        ''' highlight (alpha 16), then the selected, hover and pressed tokens, each overriding the
        ''' one before. A cell that is both selected and pressed therefore shows the pressed fill,
        ''' with the selected focus stroke still drawn on top.
        ''' </summary>
        Private Sub DrawValueCell(canvas As SKCanvas,
                                  ctx As JalriRexContext,
                                  rect As SKRect,
                                  row As PivotRowState,
                                  column As PivotColumnState,
                                  rowIndex As Integer,
                                  columnIndex As Integer,
                                  dpi As Single,
                                  accent As SKColor,
                                  isRtl As Boolean)
            ' Selected, hover and pressed require both keys to match, while the cross highlights
            ' need only the row or only the column to match.
            Dim isSelected As Boolean = String.Equals(row.Key, _selectedRowKey, StringComparison.Ordinal) AndAlso
                                        String.Equals(column.Key, _selectedColumnKey, StringComparison.Ordinal)
            Dim isHover As Boolean = String.Equals(row.Key, _hoverRowKey, StringComparison.Ordinal) AndAlso
                                     String.Equals(column.Key, _hoverColumnKey, StringComparison.Ordinal)
            Dim isPressed As Boolean = String.Equals(row.Key, _pressedRowKey, StringComparison.Ordinal) AndAlso
                                       String.Equals(column.Key, _pressedColumnKey, StringComparison.Ordinal)
            Dim isCrossHighlighted As Boolean = String.Equals(row.Key, _selectedRowKey, StringComparison.Ordinal) OrElse
                                                String.Equals(row.Key, _hoverRowKey, StringComparison.Ordinal)
            Dim isColumnHighlighted As Boolean = String.Equals(column.Key, _selectedColumnKey, StringComparison.Ordinal) OrElse
                                                 String.Equals(column.Key, _hoverColumnKey, StringComparison.Ordinal)

            Dim fillColor As SKColor = SKColors.Transparent
            If isCrossHighlighted OrElse isColumnHighlighted Then
                fillColor = accent.WithAlpha(16)
            End If
            If isSelected Then
                fillColor = accent.WithAlpha(PivotTableTokens.CellSelectedAlpha)
            End If
            If isHover Then
                fillColor = accent.WithAlpha(PivotTableTokens.CellHoverAlpha)
            End If
            If isPressed Then
                fillColor = accent.WithAlpha(PivotTableTokens.CellPressedAlpha)
            End If

            ' Fully transparent cells skip creating the paint.
            If fillColor.Alpha > 0 Then
                Using fillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = fillColor}
                    canvas.DrawRoundRect(rect, PivotTableTokens.CellRadiusDip * dpi, PivotTableTokens.CellRadiusDip * dpi, fillPaint)
                End Using
            End If

            ' The focus stroke is drawn only for the selected cell, over its fill.
            If isSelected Then
                Using focusPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(150)}
                    canvas.DrawRoundRect(rect, PivotTableTokens.CellRadiusDip * dpi, PivotTableTokens.CellRadiusDip * dpi, focusPaint)
                End Using
            End If

            ' Values are right-aligned in LTR and left-aligned in RTL, the opposite of the label
            ' alignment.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, DRAVOLIOPivotTablePolicy.FormatValue(GetCellValue(row.Key, column.Key)), InsetHorizontal(rect, PivotTableTokens.CellPaddingDip * dpi), dpi,
                                  DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOPivotTablePolicy.ResolvePrimaryTextColor(ctx),
                                  If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right),
                                  False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            ' Registering the hit after drawing keeps _cellHits in the order the visible cells
            ' were painted, which is the order HitTestCell scans.
            _cellHits.Add(New PivotCellHit(row.Key, column.Key, rect))
        End Sub

        ''' <summary>
        ''' Total cells get a fixed alpha-50 accent fill regardless of selection, and receive
        ''' preformatted text from the caller.
        ''' </summary>
        Private Sub DrawTotalCell(canvas As SKCanvas,
                                  ctx As JalriRexContext,
                                  rect As SKRect,
                                  text As String,
                                  dpi As Single,
                                  accent As SKColor,
                                  isRtl As Boolean)
            Using fillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(CByte(50))}
                canvas.DrawRoundRect(rect, PivotTableTokens.CellRadiusDip * dpi, PivotTableTokens.CellRadiusDip * dpi, fillPaint)
            End Using

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, InsetHorizontal(rect, PivotTableTokens.CellPaddingDip * dpi), dpi,
                                  DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOPivotTablePolicy.ResolvePrimaryTextColor(ctx),
                                  If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right),
                                  False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' The footer is anchored to the bottom of the content rect with the plan's footer height.
        ''' When either selected key is empty it shows a placeholder; otherwise it shows both keys
        ''' and the formatted value of that cell.
        ''' </summary>
        Private Sub DrawFooter(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               content As SKRect,
                               plan As DRAVOLIOPivotTableLayoutPlan,
                               isRtl As Boolean)
            Dim dpi As Single = plan.Dpi
            Dim footerRect As New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            ' The footer text uses the raw keys, not row labels or column headers.
            Dim text As String = If(_selectedRowKey.Length = 0 OrElse _selectedColumnKey.Length = 0,
                                    "No cell selected",
                                    "Selected: " & _selectedRowKey & " / " & _selectedColumnKey & " = " & DRAVOLIOPivotTablePolicy.FormatValue(GetCellValue(_selectedRowKey, _selectedColumnKey)))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, footerRect, dpi,
                                  DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOPivotTablePolicy.ResolveMutedTextColor(ctx),
                                  If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                                  False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Hover follows the hit list of the last paint. Moving within the same cell, or over empty
        ''' space again, changes nothing, so a repaint happens only when the hovered cell changes;
        ''' leaving all cells sets both keys empty.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim hit As PivotCellHit = HitTestCell(ptPx)
            Dim rowKey As String = If(hit Is Nothing, String.Empty, hit.RowKey)
            Dim columnKey As String = If(hit Is Nothing, String.Empty, hit.ColumnKey)
            If String.Equals(_hoverRowKey, rowKey, StringComparison.Ordinal) AndAlso
               String.Equals(_hoverColumnKey, columnKey, StringComparison.Ordinal) Then Return
            _hoverRowKey = rowKey
            _hoverColumnKey = columnKey
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Only button code &amp;H100000 is handled, and other buttons are declined. A press
        ''' outside every cell returns False and does not touch the pressed keys.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> &H100000 Then Return False
            Dim hit As PivotCellHit = HitTestCell(ptPx)
            If hit Is Nothing Then Return False
            _pressedRowKey = hit.RowKey
            _pressedColumnKey = hit.ColumnKey
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Selection happens on release, and only when the release lands on the same cell that was
        ''' pressed, so dragging off cancels it. The pressed keys are cleared on every handled
        ''' release, and the result is SelectCell's, which is True even for a cell that was already
        ''' selected.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> &H100000 Then Return False
            Dim hit As PivotCellHit = HitTestCell(ptPx)
            Dim changed As Boolean = False
            If hit IsNot Nothing AndAlso
               String.Equals(hit.RowKey, _pressedRowKey, StringComparison.Ordinal) AndAlso
               String.Equals(hit.ColumnKey, _pressedColumnKey, StringComparison.Ordinal) Then
                changed = SelectCell(hit.RowKey, hit.ColumnKey)
            End If
            _pressedRowKey = String.Empty
            _pressedColumnKey = String.Empty
            InvalidateVisual()
            Return changed
        End Function

        ''' <summary>
        ''' Leaving clears hover but not the pressed cell, so a press that leaves and comes back can
        ''' still select on release.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            _hoverRowKey = String.Empty
            _hoverColumnKey = String.Empty
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Cancel and focus loss drop the pressed cell, so a later release cannot complete a
        ''' selection.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            _pressedRowKey = String.Empty
            _pressedColumnKey = String.Empty
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            _pressedRowKey = String.Empty
            _pressedColumnKey = String.Empty
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Claims the wheel only when the control is visible and enabled, the point is inside the
        ''' grid rect of the last paint, and there are more rows than fit.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            Return Visible AndAlso Enabled AndAlso _gridRect.Contains(ptPx.X, ptPx.Y) AndAlso HasScrollableRowViewport()
        End Function

        ''' <summary>
        ''' Also declines when the wheel direction is already at its limit, so at the top or bottom
        ''' edge the control reports that it cannot use the wheel.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False
            Return CanScrollRowViewport(delta)
        End Function

        ''' <summary>
        ''' Each wheel event moves one row regardless of the delta size: a negative delta scrolls
        ''' toward later rows and a positive one toward the first row, clamped to
        ''' 0..ResolveRowViewportMaxTop.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
            If Not CanScrollRowViewport(delta) Then Return
            If delta < 0 Then
                _topRowIndex = Math.Min(ResolveRowViewportMaxTop(), _topRowIndex + 1)
            ElseIf delta > 0 Then
                _topRowIndex = Math.Max(0, _topRowIndex - 1)
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Keys are handled only when both axes have content. Left and Right are swapped in RTL so
        ''' the selection moves the way the arrow points on screen. Home selects the first cell and
        ''' End the last, e.g. (11, 3) for 12 rows by 4 columns. Every move goes through
        ''' SetSelection with the event enabled.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, key As System.Windows.Forms.Keys) As Boolean
            If _rows.Count = 0 OrElse _columns.Count = 0 Then Return False
            Select Case key
                Case System.Windows.Forms.Keys.Left
                    MoveSelectionBy(0, If(DRAVOLIOPivotTablePolicy.ResolveRightToLeft(), 1, -1))
                    Return True
                Case System.Windows.Forms.Keys.Right
                    MoveSelectionBy(0, If(DRAVOLIOPivotTablePolicy.ResolveRightToLeft(), -1, 1))
                    Return True
                Case System.Windows.Forms.Keys.Up
                    MoveSelectionBy(-1, 0)
                    Return True
                Case System.Windows.Forms.Keys.Down
                    MoveSelectionBy(1, 0)
                    Return True
                Case System.Windows.Forms.Keys.Home
                    SetSelection(0, 0, True)
                    Return True
                Case System.Windows.Forms.Keys.End
                    SetSelection(_rows.Count - 1, _columns.Count - 1, True)
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Keyboard and pointer focus eligibility come from the composite focus policy, given the
        ''' shared contract and the current Visible and Enabled state.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
        End Function

        ''' <summary>
        ''' The row header width is the larger of the scaled minimum token width and the preferred
        ''' ratio of the rect, then capped at 46% of the rect; e.g. a 300px rect caps it at 138px.
        ''' In RTL it sits on the right edge.
        ''' </summary>
        Private Function GetRowHeaderRect(rect As SKRect, dpi As Single, isRtl As Boolean) As SKRect
            Dim defaultWidth As Single = Math.Max(PivotTableTokens.RowHeaderMinWidthDip * dpi, rect.Width * PivotTableTokens.RowHeaderPreferredRatio)
            Dim rowHeaderWidth As Single = Math.Min(defaultWidth, rect.Width * 0.46F)
            If isRtl Then
                Return New SKRect(rect.Right - rowHeaderWidth, rect.Top, rect.Right, rect.Bottom)
            End If
            Return New SKRect(rect.Left, rect.Top, rect.Left + rowHeaderWidth, rect.Bottom)
        End Function

        ''' <summary>
        ''' The total column takes TotalColumnWidthDip scaled by DPI, capped at 18% of the rect,
        ''' e.g. at most 90px in a 500px rect. It sits on the trailing edge: right in LTR, left in
        ''' RTL.
        ''' </summary>
        Private Function GetTotalColumnRect(rect As SKRect, rowHeaderRect As SKRect, dpi As Single, isRtl As Boolean) As SKRect
            Dim totalWidth As Single = Math.Min(PivotTableTokens.TotalColumnWidthDip * dpi, rect.Width * 0.18F)
            If isRtl Then
                Return New SKRect(rect.Left, rect.Top, rect.Left + totalWidth, rect.Bottom)
            End If
            Return New SKRect(rect.Right - totalWidth, rect.Top, rect.Right, rect.Bottom)
        End Function

        ''' <summary>
        ''' Splits the span between the row header and the total column into equal cells. The
        ''' fitting count uses a target of 76 px per DPI unit; e.g. 400px at DPI 1 fits
        ''' floor(400/76) = 5, further capped by maxVisibleColumns. With only 3 columns,
        ''' visibleCount is 3 and each cell is 133.3px wide, so the cells stretch to fill the span.
        ''' </summary>
        Private Function GetVisibleValueColumnRects(rect As SKRect,
                                                    rowHeaderRect As SKRect,
                                                    totalRect As SKRect,
                                                    dpi As Single,
                                                    isRtl As Boolean,
                                                    maxVisibleColumns As Integer) As List(Of SKRect)
            Dim result As New List(Of SKRect)()
            Dim start As Single = If(isRtl, totalRect.Right, rowHeaderRect.Right)
            Dim finish As Single = If(isRtl, rowHeaderRect.Left, totalRect.Left)
            Dim available As Single = Math.Max(1.0F, finish - start)
            Dim targetCellWidth As Single = Math.Max(76.0F * dpi, 1.0F)
            Dim maxFittingColumns As Integer = Math.Max(1, CInt(Math.Floor(available / targetCellWidth)))
            ' Side effect: stores the column capacity and clamps _leftColumnIndex so the window
            ' starts no later than Count - capacity; SetSelection and NormalizeViewState read this
            ' capacity later.
            _columnViewportCapacity = Math.Max(1, Math.Min(Math.Max(1, maxVisibleColumns), maxFittingColumns))
            Dim maxLeft As Integer = Math.Max(0, _columns.Count - _columnViewportCapacity)
            _leftColumnIndex = Math.Max(0, Math.Min(_leftColumnIndex, maxLeft))
            Dim visibleCount As Integer = Math.Min(_columnViewportCapacity, Math.Max(0, _columns.Count - _leftColumnIndex))
            If visibleCount <= 0 Then Return result
            Dim cellWidth As Single = available / visibleCount

            ' In RTL, cells run right to left from finish, so visible slot 0 is the rightmost
            ' cell, next to the row header.
            For i As Integer = 0 To visibleCount - 1
                If isRtl Then
                    Dim right As Single = finish - i * cellWidth
                    result.Add(New SKRect(right - cellWidth, rect.Top, right, rect.Bottom))
                Else
                    Dim left As Single = start + i * cellWidth
                    result.Add(New SKRect(left, rect.Top, left + cellWidth, rect.Bottom))
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Linear scan of the rectangles recorded during the last paint; where edges touch, the
        ''' first containing rect wins.
        ''' </summary>
        Private Function HitTestCell(point As SKPoint) As PivotCellHit
            For Each hit In _cellHits
                If hit.Rect.Contains(point) Then Return hit
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Scrolling is possible only when the rows outnumber the capacity from the last paint,
        ''' which is treated as at least 1.
        ''' </summary>
        Private Function HasScrollableRowViewport() As Boolean
            Return _rows.Count > Math.Max(1, _rowViewportCapacity)
        End Function

        ''' <summary>
        ''' The largest top index that still fills the window, e.g. 12 rows with capacity 5 give 7;
        ''' it is 0 when all rows fit.
        ''' </summary>
        Private Function ResolveRowViewportMaxTop() As Integer
            Return Math.Max(0, _rows.Count - Math.Max(1, _rowViewportCapacity))
        End Function

        ''' <summary>
        ''' A negative delta can scroll only while the top is below maxTop, a positive one only
        ''' while the top is above 0, and a zero delta never scrolls.
        ''' </summary>
        Private Function CanScrollRowViewport(delta As Integer) As Boolean
            If Not HasScrollableRowViewport() Then Return False
            Dim maxTop As Integer = ResolveRowViewportMaxTop()
            If delta < 0 Then
                Return _topRowIndex < maxTop
            ElseIf delta > 0 Then
                Return _topRowIndex > 0
            End If
            Return False
        End Function

        ''' <summary>
        ''' EnsureSelectionExists runs first so that an empty selection starts from (0,0) rather
        ''' than from -1; the target may fall outside the grid and is passed through ClampIndex in
        ''' SetSelection.
        ''' </summary>
        Private Sub MoveSelectionBy(rowDelta As Integer, columnDelta As Integer)
            EnsureSelectionExists()
            Dim rowIndex As Integer = GetSelectedRowIndex()
            Dim columnIndex As Integer = GetSelectedColumnIndex()
            SetSelection(rowIndex + rowDelta, columnIndex + columnDelta, True)
        End Sub

        ''' <summary>
        ''' Converts indices to keys after ClampIndex; a negative clamped index clears the selection
        ''' without an event. Otherwise both scroll offsets go through EnsureVisibleIndex with the
        ''' capacities from the last paint, and the event fires only if the key pair changed and the
        ''' caller asked for it.
        ''' </summary>
        Private Sub SetSelection(rowIndex As Integer, columnIndex As Integer, shouldRaiseSelectionEvent As Boolean)
            Dim safeRowIndex As Integer = DRAVOLIOPivotTablePolicy.ClampIndex(rowIndex, _rows.Count)
            Dim safeColumnIndex As Integer = DRAVOLIOPivotTablePolicy.ClampIndex(columnIndex, _columns.Count)
            If safeRowIndex < 0 OrElse safeColumnIndex < 0 Then
                _selectedRowKey = String.Empty
                _selectedColumnKey = String.Empty
                Return
            End If
            Dim rowKey As String = _rows(safeRowIndex).Key
            Dim columnKey As String = _columns(safeColumnIndex).Key
            Dim changed As Boolean = Not String.Equals(_selectedRowKey, rowKey, StringComparison.Ordinal) OrElse
                                     Not String.Equals(_selectedColumnKey, columnKey, StringComparison.Ordinal)
            _selectedRowKey = rowKey
            _selectedColumnKey = columnKey
            ' Math.Max(1, ...) keeps EnsureVisibleIndex from receiving a zero-sized window.
            _topRowIndex = DRAVOLIOPivotTablePolicy.EnsureVisibleIndex(safeRowIndex, _topRowIndex, _rows.Count, Math.Max(1, _rowViewportCapacity))
            _leftColumnIndex = DRAVOLIOPivotTablePolicy.EnsureVisibleIndex(safeColumnIndex, _leftColumnIndex, _columns.Count, Math.Max(1, _columnViewportCapacity))
            InvalidateVisual()
            If changed AndAlso shouldRaiseSelectionEvent Then
                RaiseSelectedCellChangedSafe()
            End If
        End Sub

        ''' <summary>
        ''' Keeps the selection either empty, when an axis is empty, or naming an existing row and
        ''' column; a stale or empty key resets to the first cell without raising the selection
        ''' event.
        ''' </summary>
        Private Sub EnsureSelectionExists()
            If _rows.Count = 0 OrElse _columns.Count = 0 Then
                _selectedRowKey = String.Empty
                _selectedColumnKey = String.Empty
                Return
            End If
            If FindRow(_selectedRowKey) Is Nothing OrElse FindColumn(_selectedColumnKey) Is Nothing Then
                SetSelection(0, 0, False)
            End If
        End Sub

        ''' <summary>
        ''' Called once per paint before the rows are drawn: it repairs the selection, clamps the
        ''' top row into range, and passes the selected column through EnsureVisibleIndex using the
        ''' last known column capacity.
        ''' </summary>
        Private Sub NormalizeViewState()
            EnsureSelectionExists()
            _topRowIndex = Math.Max(0, Math.Min(_topRowIndex, ResolveRowViewportMaxTop()))
            _leftColumnIndex = DRAVOLIOPivotTablePolicy.EnsureVisibleIndex(GetSelectedColumnIndex(), _leftColumnIndex, _columns.Count, Math.Max(1, _columnViewportCapacity))
        End Sub

        ''' <summary>
        ''' Returns -1 when no row is selected, which includes an empty key.
        ''' </summary>
        Private Function GetSelectedRowIndex() As Integer
            Dim rowIndex As Integer = -1
            Return If(_rowIndexByKey.TryGetValue(_selectedRowKey, rowIndex), rowIndex, -1)
        End Function

        Private Function GetSelectedColumnIndex() As Integer
            Dim columnIndex As Integer = -1
            Return If(_columnIndexByKey.TryGetValue(_selectedColumnKey, columnIndex), columnIndex, -1)
        End Function

        ''' <summary>
        ''' The lookup uses the trimmed key, so " a " finds a row stored as "a"; null or blank keys
        ''' find nothing.
        ''' </summary>
        Private Function FindRow(rowKey As String) As PivotRowState
            Dim normalizedKey As String = If(rowKey, String.Empty).Trim()
            If normalizedKey.Length = 0 Then Return Nothing
            Dim row As PivotRowState = Nothing
            Return If(_rowLookup.TryGetValue(normalizedKey, row), row, Nothing)
        End Function

        Private Function FindColumn(columnKey As String) As PivotColumnState
            Dim normalizedKey As String = If(columnKey, String.Empty).Trim()
            If normalizedKey.Length = 0 Then Return Nothing
            Dim column As PivotColumnState = Nothing
            Return If(_columnLookup.TryGetValue(normalizedKey, column), column, Nothing)
        End Function

        ''' <summary>
        ''' Rebuilds every total from _values when the cache revision lags. All known rows and
        ''' columns start at 0, then each nonzero value whose key splits into an existing row and
        ''' column is added to that row, that column and the grand total. E.g. A/X=2, A/Y=3 and
        ''' B/X=5 give rows A=5 and B=5, columns X=7 and Y=3, and a grand total of 10.
        ''' </summary>
        Private Sub EnsureSummaryCache()
            If _summaryCacheRevision = _summaryRevision Then Return
            _rowTotals.Clear()
            _columnTotals.Clear()
            _grandTotal = 0D
            For Each row In _rows
                _rowTotals(row.Key) = 0D
            Next
            For Each column In _columns
                _columnTotals(column.Key) = 0D
            Next
            ' Zero values are skipped; SetCellValue removes them rather than storing them.
            For Each pair In _values
                If pair.Value = 0D Then Continue For
                Dim rowKey As String = String.Empty
                Dim columnKey As String = String.Empty
                If Not TrySplitCellKey(pair.Key, rowKey, columnKey) Then Continue For
                ' Values whose row or column no longer exists are skipped.
                If Not _rowLookup.ContainsKey(rowKey) OrElse Not _columnLookup.ContainsKey(columnKey) Then Continue For
                _rowTotals(rowKey) += pair.Value
                _columnTotals(columnKey) += pair.Value
                _grandTotal += pair.Value
            Next
            ' The revision is recorded last, so the cache counts as current only after the full
            ' rebuild.
            _summaryCacheRevision = _summaryRevision
        End Sub

        ''' <summary>
        ''' Bumps the revision so the next total read rebuilds. At Integer.MaxValue the revision
        ''' wraps to 0 and the cache revision is set to -1, so the two still differ and the
        ''' increment cannot overflow.
        ''' </summary>
        Private Sub InvalidateSummaryCache(reason As String)
            If _summaryRevision = Integer.MaxValue Then
                _summaryRevision = 0
                _summaryCacheRevision = -1
            Else
                _summaryRevision += 1
            End If
        End Sub

        ''' <summary>
        ''' The composite key is the row key, the ChrW(30) separator, then the column key; null
        ''' parts become empty.
        ''' </summary>
        Private Shared Function BuildCellKey(rowKey As String, columnKey As String) As String
            Return If(rowKey, String.Empty) & ChrW(30) & If(columnKey, String.Empty)
        End Function

        ''' <summary>
        ''' Splits at the first ChrW(30) and succeeds only if both parts are non-empty; a key
        ''' without the separator returns False with both outputs empty.
        ''' </summary>
        Private Shared Function TrySplitCellKey(cellKey As String, ByRef rowKey As String, ByRef columnKey As String) As Boolean
            rowKey = String.Empty
            columnKey = String.Empty
            Dim text As String = If(cellKey, String.Empty)
            Dim separator As Integer = text.IndexOf(ChrW(30))
            If separator < 0 Then Return False
            rowKey = text.Substring(0, separator)
            columnKey = text.Substring(separator + 1)
            Return rowKey.Length > 0 AndAlso columnKey.Length > 0
        End Function

        ''' <summary>
        ''' Shrinks all four sides by the same amount.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        ''' <summary>
        ''' Pads only left and right, so the text's vertical band stays the full cell height.
        ''' </summary>
        Private Shared Function InsetHorizontal(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top, rect.Right - amount, rect.Bottom)
        End Function

        ''' <summary>
        ''' Draws a line along the rect's left edge, shortened by 6 DIP at top and bottom; the line
        ''' stays on the left edge in RTL too.
        ''' </summary>
        Private Shared Sub DrawVerticalDivider(canvas As SKCanvas, rect As SKRect, dpi As Single, accent As SKColor)
            Using linePaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(PivotTableTokens.DividerAlpha)}
                canvas.DrawLine(rect.Left, rect.Top + 6.0F * dpi, rect.Left, rect.Bottom - 6.0F * dpi, linePaint)
            End Using
        End Sub

        ''' <summary>
        ''' Handler exceptions are caught and handed to
        ''' DRAVOLIOExceptionSilencer.SwallowInputBoundary with the event and method names, instead
        ''' of leaving this method directly. By the time the event is raised, the mutator has
        ''' already updated its state.
        ''' </summary>
        Private Sub RaisePivotTableChangedSafe()
            Try
                RaiseEvent PivotTableChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOPivotTable.PivotTableChanged", "RaisePivotTableChangedSafe")
            End Try
        End Sub

        ''' <summary>
        ''' Same catch-and-report pattern as RaisePivotTableChangedSafe, for the selection event.
        ''' </summary>
        Private Sub RaiseSelectedCellChangedSafe()
            Try
                RaiseEvent SelectedCellChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOPivotTable.SelectedCellChanged", "RaiseSelectedCellChangedSafe")
            End Try
        End Sub

        ''' <summary>
        ''' The key is fixed at creation because the lookup and index maps are keyed by it; the
        ''' header text can change.
        ''' </summary>
        Private NotInheritable Class PivotColumnState
            Friend Sub New(key As String, header As String)
                Me.Key = key
                Me.Header = header
            End Sub

            Friend ReadOnly Property Key As String

            Friend Property Header As String
        End Class

        ''' <summary>
        ''' The key is fixed at creation for the same reason as PivotColumnState; the label can
        ''' change.
        ''' </summary>
        Private NotInheritable Class PivotRowState
            Friend Sub New(key As String, label As String)
                Me.Key = key
                Me.Label = label
            End Sub

            Friend ReadOnly Property Key As String

            Friend Property Label As String
        End Class

        ''' <summary>
        ''' One visible value cell from the last paint: its keys and the on-screen rect that
        ''' HitTestCell tests.
        ''' </summary>
        Private NotInheritable Class PivotCellHit
            Friend Sub New(rowKey As String, columnKey As String, rect As SKRect)
                Me.RowKey = rowKey
                Me.ColumnKey = columnKey
                Me.Rect = rect
            End Sub

            Friend ReadOnly Property RowKey As String
            Friend ReadOnly Property ColumnKey As String
            Friend ReadOnly Property Rect As SKRect
        End Class

        ''' <summary>
        ''' Returns the default manifest; the result does not depend on this instance's rows,
        ''' columns or values.
        ''' </summary>
        Friend Function CreatePivotTableReadinessManifest() As DRAVOLIOPivotTableReadinessManifest
            Return DRAVOLIOPivotTableReadinessManifest.CreateDefault()
        End Function

    End Class
End Namespace
