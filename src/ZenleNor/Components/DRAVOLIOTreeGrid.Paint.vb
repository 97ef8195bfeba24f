' Paints the tree grid onto a SkiaSharp canvas and records the geometry that input handling uses
' later. Render resolves a responsive layout plan, draws the card surface, then the optional title
' header, the grid, and the optional selection footer in that order. DrawGrid lays out the column
' header strip and the row area. DrawRows reconciles selection and scroll with the current tree,
' sets _rowViewportCapacity from the available height, and draws only the window of rows starting
' at _topRowIndex. Each drawn row appends a TreeGridRowHit, and _contentRect and _gridRect are
' stored, so pointer and wheel code act on the latest paint.
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOTreeGrid

        ''' <summary>
        ''' Degenerate bounds of one pixel or less stop painting before any state is touched, so hit
        ''' rects from the previous paint remain in place.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' The dpi from the context is stored first, then replaced by the plan's dpi once the
            ' plan exists. The card surface and content snapping use the context dpi, while the
            ' inner drawing uses plan.Dpi.
            _lastDpi = dpi

            Dim totalBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If totalBounds.Width <= 1.0F OrElse totalBounds.Height <= 1.0F Then Return

            Dim responsiveResolution = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, totalBounds, SizeIntent, DRAVOLIOTreeGridLayoutPlan.Thresholds)
            Dim plan = DRAVOLIOTreeGridLayoutPlan.Create(responsiveResolution)
            _lastDpi = plan.Dpi

            _primitives.DrawCardSurface(canvas, ctx, totalBounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            _contentRect = PixelSnap.SnapRect(Inset(totalBounds, plan.ContentInsetPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' Hits are cleared before DrawGrid so the list holds exactly the rows drawn in this
            ' pass. Painting order must stay: header, grid, footer.
            _rowHits.Clear()
            Dim isRtl = DRAVOLIOTreeGridPolicy.ResolveRightToLeft()
            Dim accent = DRAVOLIOTreeGridPolicy.ResolveAccentColor(ctx)

            If plan.ShowHeader Then DrawHeader(canvas, ctx, _contentRect, plan, accent, isRtl)
            DrawGrid(canvas, ctx, _contentRect, plan, accent, isRtl)
            If plan.ShowFooter Then DrawFooter(canvas, ctx, _contentRect, plan, isRtl)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               content As SKRect,
                               plan As DRAVOLIOTreeGridLayoutPlan,
                               accent As SKColor,
                               isRtl As Boolean)
            Dim dpi = plan.Dpi
            ' The header strip spans the content width at the plan's header height. The title is
            ' drawn across the whole strip with leading alignment.
            Dim totalBounds = New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            Dim titleAlign = If(isRtl, TypographyTextPrimitives.TextAlign.RightCenter, TypographyTextPrimitives.TextAlign.LeftCenter)

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, totalBounds, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOTreeGridPolicy.ResolvePrimaryTextColor(ctx), titleAlign)

            If plan.ShowHeaderSummary Then
                ' The summary sits on the trailing side and takes the plan's width, capped at 48%
                ' of the header so the title keeps room.
                Dim summaryWidth As Single = Math.Min(plan.SummaryWidthPx, totalBounds.Width * 0.48F)
                Dim summaryRect As SKRect = If(isRtl,
                    New SKRect(totalBounds.Left, totalBounds.Top, totalBounds.Left + summaryWidth, totalBounds.Bottom),
                    New SKRect(totalBounds.Right - summaryWidth, totalBounds.Top, totalBounds.Right, totalBounds.Bottom))
                Dim summaryAlign = If(isRtl, TypographyTextPrimitives.TextAlign.LeftCenter, TypographyTextPrimitives.TextAlign.RightCenter)

                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, summaryRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOTreeGridPolicy.ResolveMutedTextColor(ctx), summaryAlign)
            End If
        End Sub

        Private Sub DrawGrid(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             content As SKRect,
                             plan As DRAVOLIOTreeGridLayoutPlan,
                             accent As SKColor,
                             isRtl As Boolean)
            Dim dpi = plan.Dpi
            ' The grid fills the space between header and footer, using the plan's heights and
            ' gaps for both.
            Dim gridTop As Single = content.Top + plan.HeaderHeightPx + plan.HeaderGapPx
            Dim gridBottom As Single = content.Bottom - plan.FooterHeightPx - plan.FooterGapPx
            _gridRect = PixelSnap.SnapRect(New SKRect(content.Left, gridTop, content.Right, gridBottom), dpi)

            ' _gridRect is stored before this check, so the wheel test in WantsPointerWheel also
            ' sees a collapsed grid rect.
            If _gridRect.Width <= 1.0F OrElse _gridRect.Height <= 1.0F Then Return

            ' The fill and stroke share one rounded shape. The translucent accent fill is drawn
            ' first, then a stroke of at least one pixel on top.
            Using fillPaint As New SKPaint()
                fillPaint.IsAntialias = True
                fillPaint.Style = SKPaintStyle.Fill
                fillPaint.Color = accent.WithAlpha(TreeGridTokens.GridFillAlpha)
                canvas.DrawRoundRect(_gridRect, TreeGridTokens.GridRadiusDip * dpi, TreeGridTokens.GridRadiusDip * dpi, fillPaint)
            End Using

            Using strokePaint As New SKPaint()
                strokePaint.IsAntialias = True
                strokePaint.Style = SKPaintStyle.Stroke
                strokePaint.StrokeWidth = Math.Max(1.0F, dpi)
                strokePaint.Color = accent.WithAlpha(TreeGridTokens.GridStrokeAlpha)
                canvas.DrawRoundRect(_gridRect, TreeGridTokens.GridRadiusDip * dpi, TreeGridTokens.GridRadiusDip * dpi, strokePaint)
            End Using

            Dim headerRect As New SKRect(_gridRect.Left, _gridRect.Top, _gridRect.Right, _gridRect.Top + plan.GridHeaderHeightPx)
            DrawColumnHeaders(canvas, ctx, headerRect, plan, accent, isRtl)

            ' Rows are inset on all sides by the plan's inner inset and start below the column
            ' header strip.
            Dim rowsRect As New SKRect(_gridRect.Left + plan.GridInnerInsetPx,
                                       headerRect.Bottom + plan.GridInnerInsetPx,
                                       _gridRect.Right - plan.GridInnerInsetPx,
                                       _gridRect.Bottom - plan.GridInnerInsetPx)
            DrawRows(canvas, ctx, rowsRect, plan, accent, isRtl)
        End Sub

        Private Sub DrawColumnHeaders(canvas As SKCanvas,
                                      ctx As JalriRexContext,
                                      headerRect As SKRect,
                                      plan As DRAVOLIOTreeGridLayoutPlan,
                                      accent As SKColor,
                                      isRtl As Boolean)
            Dim dpi = plan.Dpi

            ' The header strip gets its own accent fill with a fixed 18 dip corner radius.
            Using fillPaint As New SKPaint()
                fillPaint.IsAntialias = True
                fillPaint.Style = SKPaintStyle.Fill
                fillPaint.Color = accent.WithAlpha(TreeGridTokens.HeaderFillAlpha)
                canvas.DrawRoundRect(headerRect, 18.0F * dpi, 18.0F * dpi, fillPaint)
            End Using

            ' The label column is computed with the same helper DrawRows uses, so header and cells
            ' line up.
            Dim labelRect As SKRect = GetLabelColumnRect(headerRect, dpi, isRtl)
            Dim labelAlign = If(isRtl, TypographyTextPrimitives.TextAlign.RightCenter, TypographyTextPrimitives.TextAlign.LeftCenter)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Item", InsetHorizontal(labelRect, TreeGridTokens.CellPaddingDip * dpi), dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOTreeGridPolicy.ResolveMutedTextColor(ctx), labelAlign)

            ' This call also clamps _leftColumnIndex, which the loop below and DrawRow then use to
            ' map rect i to a column.
            Dim valueColumns As List(Of SKRect) = GetVisibleValueColumnRects(headerRect, labelRect, dpi, isRtl, plan.MaxVisibleValueColumns)
            For i As Integer = 0 To valueColumns.Count - 1
                Dim columnIndex As Integer = _leftColumnIndex + i
                ' Guards against reading past the columns if the rect count ever exceeds the
                ' columns remaining.
                If columnIndex >= _columns.Count Then Exit For

                Dim headerText = _columns(columnIndex).Header
                ' Column header text uses the same leading alignment as the label header.
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, headerText, InsetHorizontal(valueColumns(i), TreeGridTokens.CellPaddingDip * dpi), dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOTreeGridPolicy.ResolveMutedTextColor(ctx), labelAlign)
                DrawVerticalDivider(canvas, valueColumns(i), dpi, accent, isRtl)
            Next
        End Sub

        Private Sub DrawRows(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             rowsRect As SKRect,
                             plan As DRAVOLIOTreeGridLayoutPlan,
                             accent As SKColor,
                             isRtl As Boolean)
            Dim dpi = plan.Dpi
            ' Runs before the projection is read so that the selection and top index match the
            ' current tree. The top row from before is kept for the wheel position.
            Dim previousTopRowIndex As Integer = _topRowIndex
            NormalizeViewState()
            ' An empty projection draws a muted placeholder message in the row area and records no
            ' hits.
            Dim visibleRows As List(Of VisibleTreeGridRow) = BuildVisibleRows()
            If visibleRows.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No rows yet", rowsRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOTreeGridPolicy.ResolveMutedTextColor(ctx).WithAlpha(TreeGridTokens.EmptyTextAlpha))
                Return
            End If

            Dim rowHeight As Single = plan.RowHeightPx
            Dim rowGap As Single = plan.RowGapPx
            Dim labelRect As SKRect = GetLabelColumnRect(rowsRect, dpi, isRtl)
            Dim valueRects As List(Of SKRect) = GetVisibleValueColumnRects(rowsRect, labelRect, dpi, isRtl, plan.MaxVisibleValueColumns)

            Dim totalAvailableHeight As Single = rowsRect.Height + rowGap
            ' Works out how many rows fit. The trailing gap is added back because the last row
            ' needs none. Example: height 200, row 36, gap 4 gives floor(204 / 40) = 5, then
            ' capped by the plan's MaxVisibleRows and kept at least 1.
            Dim maxRowsThatFit As Integer = Math.Max(1, CInt(Math.Floor(totalAvailableHeight / (rowHeight + rowGap))))
            Dim previousRowCapacity As Integer = _rowViewportCapacity
            _rowViewportCapacity = Math.Max(1, Math.Min(plan.MaxVisibleRows, maxRowsThatFit))
            ' A changed capacity brings the selected row back into the viewport. Otherwise the top
            ' row is only clamped, so a wheel scroll past the selection is kept.
            If _rowViewportCapacity <> previousRowCapacity Then
                _topRowIndex = EnsureVisibleRowIndex(FindVisibleIndex(_selectedRowKey, visibleRows), _topRowIndex, visibleRows.Count, _rowViewportCapacity)
            Else
                _topRowIndex = Math.Max(0, Math.Min(previousTopRowIndex, ResolveRowViewportMaxTop()))
            End If

            ' Rows remaining after the top index, limited by capacity. Example: 7 visible rows,
            ' top 5 and capacity 5 draw 2 rows.
            Dim visibleCount As Integer = Math.Min(_rowViewportCapacity, visibleRows.Count - _topRowIndex)
            If visibleCount <= 0 Then Return

            For i As Integer = 0 To visibleCount - 1
                Dim rowIndex As Integer = _topRowIndex + i
                Dim rowState = visibleRows(rowIndex)
                ' Row i is placed by slot position, not by absolute index, so scrolling needs no
                ' canvas translation.
                Dim rowTop As Single = rowsRect.Top + i * (rowHeight + rowGap)
                Dim rowRect As SKRect = PixelSnap.SnapRect(New SKRect(rowsRect.Left, rowTop, rowsRect.Right, rowTop + rowHeight), dpi)
                DrawRow(canvas, ctx, rowRect, labelRect, valueRects, dpi, accent, isRtl, rowState)
            Next
        End Sub

        Private Sub DrawRow(canvas As SKCanvas,
                            ctx As JalriRexContext,
                            rowRect As SKRect,
                            labelTemplate As SKRect,
                            valueTemplates As List(Of SKRect),
                            dpi As Single,
                            accent As SKColor,
                            isRtl As Boolean,
                            item As VisibleTreeGridRow)
            Dim state = item.Row
            ' Comparisons are ordinal because the stored selection, hover and pressed keys are
            ' canonical row keys.
            Dim isSelected As Boolean = String.Equals(state.Key, _selectedRowKey, StringComparison.Ordinal)
            Dim isHovered As Boolean = String.Equals(state.Key, _hoverRowKey, StringComparison.Ordinal)
            Dim isPressed As Boolean = String.Equals(state.Key, _pressedRowKey, StringComparison.Ordinal)

            ' Later checks override earlier ones, so the fill priority is pressed, then hover,
            ' then selected. The selection border and marker below still show under hover or
            ' press.
            Dim rowFill As SKColor = SKColors.Transparent
            If isSelected Then rowFill = accent.WithAlpha(TreeGridTokens.RowSelectedAlpha)
            If isHovered Then rowFill = accent.WithAlpha(TreeGridTokens.RowHoverAlpha)
            If isPressed Then rowFill = accent.WithAlpha(TreeGridTokens.RowPressedAlpha)

            If rowFill.Alpha > 0 Then
                Using fillPaint As New SKPaint()
                    fillPaint.IsAntialias = True
                    fillPaint.Style = SKPaintStyle.Fill
                    fillPaint.Color = rowFill
                    canvas.DrawRoundRect(rowRect, TreeGridTokens.RowRadiusDip * dpi, TreeGridTokens.RowRadiusDip * dpi, fillPaint)
                End Using
            End If

            ' A selected row also gets a stronger outline and a 2 dip accent bar near its leading
            ' edge, inset 7 dip top and bottom.
            If isSelected Then
                Using borderPaint As New SKPaint()
                    borderPaint.IsAntialias = True
                    borderPaint.Style = SKPaintStyle.Stroke
                    borderPaint.StrokeWidth = Math.Max(1.0F, dpi)
                    borderPaint.Color = accent.WithAlpha(150)
                    canvas.DrawRoundRect(rowRect, TreeGridTokens.RowRadiusDip * dpi, TreeGridTokens.RowRadiusDip * dpi, borderPaint)
                End Using

                Dim selectorRect As SKRect = If(isRtl,
                    New SKRect(rowRect.Right - 4.0F * dpi, rowRect.Top + 7.0F * dpi, rowRect.Right - 2.0F * dpi, rowRect.Bottom - 7.0F * dpi),
                    New SKRect(rowRect.Left + 2.0F * dpi, rowRect.Top + 7.0F * dpi, rowRect.Left + 4.0F * dpi, rowRect.Bottom - 7.0F * dpi))
                Using selectorPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(225)}
                    canvas.DrawRoundRect(selectorRect, 2.0F * dpi, 2.0F * dpi, selectorPaint)
                End Using
            End If

            Dim textRight As Single = labelTemplate.Right
            Dim labelVisibleRect As New SKRect(labelTemplate.Left, rowRect.Top, textRight, rowRect.Bottom)
            ' Indentation grows by one TreeIndentDip step per depth level. Example: depth 2 shifts
            ' the expander by 2 × TreeIndentDip × dpi from the padded leading edge.
            Dim depthOffset As Single = item.Depth * TreeGridTokens.TreeIndentDip * dpi
            Dim expanderSize As Single = TreeGridTokens.ExpanderSizeDip * dpi
            Dim expanderLeft As Single = If(isRtl,
                labelVisibleRect.Right - TreeGridTokens.CellPaddingDip * dpi - depthOffset - expanderSize,
                labelVisibleRect.Left + TreeGridTokens.CellPaddingDip * dpi + depthOffset)
            ' The expander box is vertically centered on the row and pixel-snapped. It is computed
            ' for every row because it is stored in the hit record even when no arrow is drawn.
            Dim expanderRect As SKRect = PixelSnap.SnapRect(New SKRect(expanderLeft, rowRect.MidY - expanderSize * 0.5F, expanderLeft + expanderSize, rowRect.MidY + expanderSize * 0.5F), dpi)

            DrawTreeDepthGuide(canvas, labelVisibleRect, item.Depth, dpi, accent, isRtl)
            ' The arrow is drawn only for rows with children. Leaves keep the space empty.
            If state.Children.Count > 0 Then DrawExpander(canvas, expanderRect, dpi, accent, state.Expanded, isRtl)

            Dim expanderGap As Single = expanderSize + 6.0F * dpi
            Dim textRect As SKRect
            ' Parent labels start 6 dip past the expander on its trailing side.
            If isRtl Then
                textRect = New SKRect(labelVisibleRect.Left + TreeGridTokens.CellPaddingDip * dpi, labelVisibleRect.Top,
                                      expanderRect.Left - 6.0F * dpi, labelVisibleRect.Bottom)
            Else
                textRect = New SKRect(expanderRect.Right + 6.0F * dpi, labelVisibleRect.Top,
                                      labelVisibleRect.Right - TreeGridTokens.CellPaddingDip * dpi, labelVisibleRect.Bottom)
            End If

            ' Leaf labels start where parent labels start (12 + depth + 14 + 6 from the leading
            ' edge), so siblings line up.
            If state.Children.Count = 0 Then
                If isRtl Then
                    textRect = New SKRect(labelVisibleRect.Left + TreeGridTokens.CellPaddingDip * dpi, labelVisibleRect.Top,
                                          labelVisibleRect.Right - TreeGridTokens.CellPaddingDip * dpi - depthOffset - expanderGap, labelVisibleRect.Bottom)
                Else
                    textRect = New SKRect(labelVisibleRect.Left + TreeGridTokens.CellPaddingDip * dpi + depthOffset + expanderGap, labelVisibleRect.Top,
                                          labelVisibleRect.Right - TreeGridTokens.CellPaddingDip * dpi, labelVisibleRect.Bottom)
                End If
            End If

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, state.Label, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOTreeGridPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.RightCenter, TypographyTextPrimitives.TextAlign.LeftCenter))

            ' Value cells reuse the column rects but take this row's vertical extent. Cell i shows
            ' value _leftColumnIndex + i, and rows with fewer values than columns show empty
            ' cells.
            For i As Integer = 0 To valueTemplates.Count - 1
                Dim cellRect As New SKRect(valueTemplates(i).Left, rowRect.Top, valueTemplates(i).Right, rowRect.Bottom)
                Dim actualColumnIndex As Integer = _leftColumnIndex + i
                Dim valueText As String = String.Empty

                If actualColumnIndex >= 0 AndAlso actualColumnIndex < state.Values.Count Then
                    valueText = state.Values(actualColumnIndex)
                End If

                DrawValuePresentation(canvas, ctx, cellRect, valueText, dpi, accent, isRtl)
                DrawVerticalDivider(canvas, cellRect, dpi, accent, isRtl)
            Next

            ' The hit is added last, after drawing, so _rowHits lists rows in on-screen order.
            _rowHits.Add(New TreeGridRowHit(state.Key, rowRect, expanderRect))
        End Sub

        ''' <summary>
        ''' Draws one faint vertical line per ancestor level. Line i sits at the padded leading edge
        ''' plus i indents; for example, depth 2 draws lines at the padding and at padding + one
        ''' indent.
        ''' </summary>
        Private Sub DrawTreeDepthGuide(canvas As SKCanvas,
                                       labelRect As SKRect,
                                       depth As Integer,
                                       dpi As Single,
                                       accent As SKColor,
                                       isRtl As Boolean)
            If depth <= 0 Then Return

            Using linePaint As New SKPaint() With {.IsAntialias = True,
                                                   .Style = SKPaintStyle.Stroke,
                                                   .StrokeWidth = Math.Max(1.0F, dpi),
                                                   .Color = accent.WithAlpha(34)}
                For i As Integer = 0 To depth - 1
                    Dim x As Single = If(isRtl,
                        labelRect.Right - TreeGridTokens.CellPaddingDip * dpi - i * TreeGridTokens.TreeIndentDip * dpi,
                        labelRect.Left + TreeGridTokens.CellPaddingDip * dpi + i * TreeGridTokens.TreeIndentDip * dpi)
                    canvas.DrawLine(x, labelRect.Top + 7.0F * dpi, x, labelRect.Bottom - 7.0F * dpi, linePaint)
                Next
            End Using
        End Sub

        ''' <summary>
        ''' Text is trimmed before matching and drawing. Recognized status words are shown as a
        ''' centered badge; all other text is drawn in muted color along the cell's leading edge.
        ''' </summary>
        Private Sub DrawValuePresentation(canvas As SKCanvas,
                                          ctx As JalriRexContext,
                                          valueRect As SKRect,
                                          valueText As String,
                                          dpi As Single,
                                          accent As SKColor,
                                          isRtl As Boolean)
            Dim text = If(valueText, String.Empty).Trim()

            If IsStatusLikeValue(text) Then
                ' Badge width is about 7 dip per character plus 18, with a 44 dip minimum, capped
                ' at the cell width minus 8. Example at dpi 1: "ready" gives max(44, 35 + 18) =
                ' 53.
                Dim badgeWidth As Single = Math.Min(valueRect.Width - 8.0F * dpi, Math.Max(44.0F * dpi, text.Length * 7.0F * dpi + 18.0F * dpi))
                ' The badge is 20 dip tall, centered vertically, and placed against the padded
                ' leading edge.
                Dim badgeRect As SKRect = If(isRtl,
                    New SKRect(valueRect.Right - TreeGridTokens.CellPaddingDip * dpi - badgeWidth, valueRect.MidY - 10.0F * dpi,
                               valueRect.Right - TreeGridTokens.CellPaddingDip * dpi, valueRect.MidY + 10.0F * dpi),
                    New SKRect(valueRect.Left + TreeGridTokens.CellPaddingDip * dpi, valueRect.MidY - 10.0F * dpi,
                               valueRect.Left + TreeGridTokens.CellPaddingDip * dpi + badgeWidth, valueRect.MidY + 10.0F * dpi))
                Using badgePaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(32)}
                    canvas.DrawRoundRect(badgeRect, 10.0F * dpi, 10.0F * dpi, badgePaint)
                End Using
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, badgeRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOTreeGridPolicy.ResolvePrimaryTextColor(ctx),
                    TypographyTextPrimitives.TextAlign.Center)
                Return
            End If

            Dim alignment = If(isRtl, TypographyTextPrimitives.TextAlign.RightCenter, TypographyTextPrimitives.TextAlign.LeftCenter)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, InsetHorizontal(valueRect, TreeGridTokens.CellPaddingDip * dpi), dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOTreeGridPolicy.ResolveMutedTextColor(ctx), alignment)
        End Sub

        ''' <summary>
        ''' Matching ignores case and surrounding whitespace, and accepts only the fixed word set
        ''' below. Blank input is never a status.
        ''' </summary>
        Private Shared Function IsStatusLikeValue(value As String) As Boolean
            If String.IsNullOrWhiteSpace(value) Then Return False

            Dim normalized = value.Trim().ToLowerInvariant()
            Return normalized = "ready" OrElse normalized = "pass" OrElse normalized = "passed" OrElse
                   normalized = "active" OrElse normalized = "done" OrElse normalized = "draft" OrElse
                   normalized = "review" OrElse normalized = "blocked" OrElse normalized = "risk" OrElse
                   normalized = "ok"
        End Function

        Private Sub DrawExpander(canvas As SKCanvas,
                                 rect As SKRect,
                                 dpi As Single,
                                 accent As SKColor,
                                 expanded As Boolean,
                                 isRtl As Boolean)
            ' Expanded rows get a downward-pointing triangle. Collapsed rows get one that points
            ' toward the trailing side: right in LTR, left in RTL.
            Using arrowPath As New SKPath()
                If expanded Then
                    arrowPath.MoveTo(rect.Left + rect.Width * 0.22F, rect.Top + rect.Height * 0.38F)
                    arrowPath.LineTo(rect.Right - rect.Width * 0.22F, rect.Top + rect.Height * 0.38F)
                    arrowPath.LineTo(rect.MidX, rect.Bottom - rect.Height * 0.22F)
                ElseIf isRtl Then
                    arrowPath.MoveTo(rect.Right - rect.Width * 0.25F, rect.Top + rect.Height * 0.2F)
                    arrowPath.LineTo(rect.Left + rect.Width * 0.25F, rect.MidY)
                    arrowPath.LineTo(rect.Right - rect.Width * 0.25F, rect.Bottom - rect.Height * 0.2F)
                Else
                    arrowPath.MoveTo(rect.Left + rect.Width * 0.25F, rect.Top + rect.Height * 0.2F)
                    arrowPath.LineTo(rect.Right - rect.Width * 0.25F, rect.MidY)
                    arrowPath.LineTo(rect.Left + rect.Width * 0.25F, rect.Bottom - rect.Height * 0.2F)
                End If
                arrowPath.Close()

                Using arrowPaint As New SKPaint() With {.IsAntialias = True,
                                                        .Style = SKPaintStyle.Fill,
                                                        .Color = accent.WithAlpha(190)}
                    canvas.DrawPath(arrowPath, arrowPaint)
                End Using
            End Using
        End Sub

        Private Sub DrawFooter(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               content As SKRect,
                               plan As DRAVOLIOTreeGridLayoutPlan,
                               isRtl As Boolean)
            Dim dpi = plan.Dpi
            Dim footerRect As New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            ' The footer shows the canonical key of the selection, not its label.
            Dim footerText As String = If(_selectedRowKey.Length = 0, "No row selected", "Selected: " & _selectedRowKey)

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, footerText, footerRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOTreeGridPolicy.ResolveMutedTextColor(ctx),
                                                        If(isRtl, TypographyTextPrimitives.TextAlign.RightCenter, TypographyTextPrimitives.TextAlign.LeftCenter))
        End Sub

    End Class
End Namespace
