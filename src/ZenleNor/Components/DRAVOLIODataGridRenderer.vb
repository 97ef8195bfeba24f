' Paints each visual part of a data grid onto a SkiaSharp canvas: outer surface, header band, body
' rows, row-selector strip with its header and footer, summary footer, resize guide and
' empty-state card. Each entry point reads colors from the theme's frame-surface and foundation
' contracts, with fixed fallbacks when these are absent, and converts DIP tokens to pixels with
' the context DPI. Header, rows and footer walk the layout's realized column indexes, stretch each
' column rect to their own band and clip it to the viewport, so their cells line up. The row pass
' shares one pooled paint set that helpers recolor before each draw.
Option Strict Off

Imports ZenleNor.Architecture
Imports ZenleNor.Controls
Imports ZenleNor.Rendering
Imports ZenleNor.TextInput
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.General
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' Holds only Shared members; the private constructor below means no instance is ever made, and
    ''' the single shared field is the shadow painter used by DrawSurface.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridRenderer
        ''' <summary>
        ''' Created once and reused by every DrawSurface call, so the layered shadow does not
        ''' allocate a painter per frame.
        ''' </summary>
        Private Shared ReadOnly _surfaceShadow As New DRAVOLIOShadowPainter()

        ''' <summary>
        ''' Private so callers reach the renderer only through its Shared entry points.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Draws the grid's outer frame in order: an optional layered shadow, then either the
        ''' material gateway's card surface or, when the gateway declines, a plain rounded fill and
        ''' a hairline stroke on the same rect and radius. A missing canvas or context, or an empty
        ''' rect, returns quietly, but a missing contract throws because both the render scope and
        ''' the corner radius are built from it.
        ''' </summary>
        Friend Shared Sub DrawSurface(canvas As SKCanvas,
                                      ctx As JalriRexContext,
                                      rect As SKRect,
                                      contract As DRAVOLIOResolvedComponentContract)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse rect.Width <= 0 OrElse rect.Height <= 0 Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            ' The scope names the surface, shadow and border layers, the same three things this
            ' method paints; the next call requires at least one of them before anything is drawn.
            Dim scope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIODataGrid)(
                NameOf(DRAVOLIODataGridRenderer),
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Border)
            scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Border)

            ' Each theme lookup is guarded, so a context without a theme leaves both contracts
            ' Nothing and every color below takes its fixed fallback; with no foundation surface
            ' the shadow is skipped as well.
            Dim dpi = SafeDpi(ctx)
            Dim theme = ctx.Theme
            Dim frameSurface = If(theme IsNot Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface, Nothing)
            Dim foundationSurface = If(theme IsNot Nothing, DRAVOLIOAppThemeContracts.Foundation(theme).Surface, Nothing)

            Dim colorSurface = If(frameSurface IsNot Nothing,
                                  frameSurface.FallbackFill,
                                  New SKColor(248S, 250S, 252S, 255S))
            Dim borderColor = If(frameSurface IsNot Nothing,
                                 frameSurface.BorderHairline,
                                 New SKColor(190S, 200S, 214S, 160S))
            ' The radius comes from the contract and rect, and the fill, stroke and gateway
            ' surface all use it, so the three outlines coincide. The border width is floored at
            ' 1px so the hairline never vanishes at low DPI; a token that converts to 0.5px still
            ' strokes 1px.
            Dim radiusPx = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, rect, dpi)
            Dim borderWidth = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.SurfaceBorderStrokeDip, dpi))

            ' The shadow goes first so the surface drawn afterwards covers its inner part. It
            ' needs both the contract's shadow flag and a foundation surface from the theme.
            If contract.RequiresShadowConsumption AndAlso foundationSurface IsNot Nothing Then
                _surfaceShadow.DrawLayeredShadow(canvas, rect, contract, dpi, foundationSurface)
            End If

            ' When the gateway paints the card surface it returns True and the method ends,
            ' skipping the plain fill and stroke; False falls through to the fallback drawing
            ' below, which uses the theme or fixed colors resolved above.
            If DRAVOLIOSurfaceMaterialComponentGateway.TryDrawCardViewportSurface(canvas,
                                                                            ctx,
                                                                            rect,
                                                                            "auto",
                                                                            dpi,
                                                                            radiusPx,
                                                                            1.0F,
                                                                            3,
                                                                            2,
                                                                            ZenleNor.Rendering.DRAVOLIOSurfaceFrameStrength.Level3) Then
                Return
            End If

            ' Fill first, then stroke, so the border sits on top of the fill edge; both paints are
            ' disposed at the end of their Using blocks.
            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = colorSurface,
                .Style = SKPaintStyle.Fill}
                canvas.DrawRoundRect(rect, radiusPx, radiusPx, fillPaint)
            End Using

            Using strokePaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = borderColor,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = borderWidth}
                canvas.DrawRoundRect(rect, radiusPx, radiusPx, strokePaint)
            End Using
        End Sub

        ''' <summary>
        ''' Paints body rows firstVisibleRow through lastVisibleRow inclusive, each rowHeightPx tall
        ''' and stacked from startYPx. Per row: one background (row-mode selection, else hover, else
        ''' odd-row stripe), the bottom grid line, selection and modified row markers, then for each
        ''' realized column the read-only tint, cell-mode selection fill and focus ring, right grid
        ''' line, inline editor or value, and modified-cell mark. Rows are indexed from 0, so
        ''' stripes fall on rows 1, 3, 5 and so on. The pinned divider and overflow fades go last so
        ''' they sit above every cell.
        ''' </summary>
        Friend Shared Sub DrawRows(canvas As SKCanvas,
                                   ctx As JalriRexContext,
                                   view As DRAVOLIODataView,
                                   layout As DRAVOLIODataGridColumnLayout,
                                   rowsRect As SKRect,
                                   firstVisibleRow As Integer,
                                   lastVisibleRow As Integer,
                                   startYPx As Single,
                                   rowHeightPx As Single,
                                   selectedRowIndex As Integer,
                                   selectedColumnIndex As Integer,
                                   selectionAnchorRowIndex As Integer,
                                   selectionAnchorColumnIndex As Integer,
                                   hoverRowIndex As Integer,
                                   selectionMode As DRAVOLIODataGridSelectionMode,
                                   hasKeyboardFocus As Boolean,
                                   editPresentation As DRAVOLIODataGridCellEditPresentation,
                                   horizontalOverflowBefore As Boolean,
                                   horizontalOverflowAfter As Boolean)
            ' Missing inputs or an empty band draw nothing, and no canvas state is touched before
            ' these returns.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse view Is Nothing OrElse layout Is Nothing Then Return
            If rowsRect.Width <= 0 OrElse rowsRect.Height <= 0 Then Return
            ' A negative first row or an inverted range draws nothing. The range is not checked
            ' against the view's row count here; each index is handed to GetVisibleRow as given,
            ' and a Nothing row only skips the modified-row marker.
            If firstVisibleRow < 0 OrElse lastVisibleRow < firstVisibleRow Then Return

            Dim dpi = SafeDpi(ctx)
            Dim theme = ctx.Theme
            Dim frameSurface = If(theme IsNot Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface, Nothing)
            Dim separatorColor = If(frameSurface IsNot Nothing,
                                    frameSurface.SeparatorHairline,
                                    New SKColor(182S, 190S, 204S, 120S))
            Dim accentColor = If(frameSurface IsNot Nothing,
                                 frameSurface.BorderAccent,
                                 New SKColor(70S, 128S, 220S, 255S))
            ' All five fills reuse the accent's RGB with their own token alphas, so a theme accent
            ' change retints selection, range band, active cell, hover and stripes together while
            ' keeping their relative strengths.
            Dim selectionColor = WithAlpha(accentColor, DataGridTokens.SelectedRowAlpha)
            Dim selectionBandColor = WithAlpha(accentColor, DataGridTokens.SelectedRangeCellAlpha)
            Dim activeSelectionColor = WithAlpha(accentColor, DataGridTokens.SelectedCellAlpha)
            Dim hoverColor = WithAlpha(accentColor, DataGridTokens.HoverRowAlpha)
            Dim stripeColor = WithAlpha(accentColor, DataGridTokens.ZebraRowAlpha)
            ' Normal text draws values and the editor; muted text draws empty and read-only values
            ' and tints read-only cells.
            Dim normalTextColor = ResolveTextColor(theme, False)
            Dim mutedTextColor = ResolveTextColor(theme, True)

            Dim selectionRowStart As Integer
            Dim selectionRowEnd As Integer
            Dim selectionColumnStart As Integer
            Dim selectionColumnEnd As Integer
            ' Turns anchor and focus into ordered inclusive bounds for rows and, in cell mode,
            ' columns; anchor row 7 with selected row 3 gives rows 3 to 7. Negative ends come back
            ' as -1, which the inside-selection tests always reject.
            ResolveSelectionRange(selectionMode,
                                  selectedRowIndex,
                                  selectedColumnIndex,
                                  selectionAnchorRowIndex,
                                  selectionAnchorColumnIndex,
                                  selectionRowStart,
                                  selectionRowEnd,
                                  selectionColumnStart,
                                  selectionColumnEnd)

            ' RestoreToCount in Finally undoes the clip even if a draw throws, so the caller's
            ' canvas state is the same on return.
            Dim saved = canvas.Save()
            Try
                ' Rows partly scrolled above or below the band are cut at its edges by this clip,
                ' along with the markers and fades drawn later.
                canvas.ClipRect(rowsRect, SKClipOperation.Intersect, True)
                ' One paint set serves the whole pass; helpers set color and stroke width on its
                ' paints before each draw instead of allocating, and Using disposes all twelve
                ' when the rows are done.
                Using paints As New DataGridCellPaintSet(separatorColor, accentColor, dpi)
                    For rowIndex = firstVisibleRow To lastVisibleRow
                        ' Row tops are measured from the first visible row, so startYPx may sit
                        ' above rowsRect.Top for a partly scrolled row; startYPx 40, height 24,
                        ' row 12 with first row 10 gives a top of 88.
                        Dim rowTop = startYPx + (rowIndex - firstVisibleRow) * rowHeightPx
                        Dim rowRect As New SKRect(rowsRect.Left, rowTop, rowsRect.Right, rowTop + rowHeightPx)

                        ' Only one background per row: row-mode selection wins over hover, hover
                        ' over the stripe. In cell mode the row falls through to hover or stripe,
                        ' and the selection is painted per cell further down.
                        If selectionMode = DRAVOLIODataGridSelectionMode.Row AndAlso IsRowInsideSelection(rowIndex, selectionRowStart, selectionRowEnd) Then
                            paints.RowFill.Color = selectionColor
                            canvas.DrawRect(rowRect, paints.RowFill)
                        ElseIf rowIndex = hoverRowIndex Then
                            paints.RowFill.Color = hoverColor
                            canvas.DrawRect(rowRect, paints.RowFill)
                        ElseIf rowIndex Mod 2 = 1 Then
                            paints.RowFill.Color = stripeColor
                            canvas.DrawRect(rowRect, paints.RowFill)
                        End If

                        ' The bottom grid line is drawn after the background so a selected or
                        ' hovered fill does not hide it.
                        canvas.DrawLine(rowRect.Left, rowRect.Bottom, rowRect.Right, rowRect.Bottom, paints.GridLine)
                        ' The selection marker is drawn in any mode, so in cell mode every row the
                        ' cell range spans also gets the left-edge marker.
                        If IsRowInsideSelection(rowIndex, selectionRowStart, selectionRowEnd) Then
                            DrawSelectionRowMarker(canvas, rowRect, accentColor, dpi, paints)
                        End If
                        ' Drawn after the selection marker and over the same left edge, so on a
                        ' row that is both selected and modified this marker is on top.
                        Dim row = view.GetVisibleRow(rowIndex)
                        If row IsNot Nothing AndAlso row.HasModifiedCells Then
                            DrawModifiedRowMarker(canvas, rowRect, accentColor, dpi, paints)
                        End If

                        ' Only realized columns are painted. An index is skipped when it lies
                        ' outside the view's column list or the layout's rects, so a layout out of
                        ' step with the view drops cells instead of throwing.
                        For Each columnIndex In layout.RealizedColumnIndexes
                            If columnIndex < 0 OrElse columnIndex >= view.Columns.Count OrElse columnIndex >= layout.ColumnRects.Count Then Continue For

                            Dim column = view.Columns(columnIndex)
                            If column Is Nothing OrElse Not column.IsVisible Then Continue For

                            ' The layout rect supplies only the column's horizontal span; its top
                            ' and bottom are replaced with the row's, which lets the same layout
                            ' serve header, rows and footer.
                            Dim cellRect = layout.ColumnRects(columnIndex)
                            cellRect.Top = rowRect.Top
                            cellRect.Bottom = rowRect.Bottom
                            ' The layout clips the cell against the band; zero or negative width
                            ' means no part of this cell is visible, so the rest of the cell work
                            ' is skipped.
                            Dim clippedCellRect = layout.ResolveViewportClippedRect(columnIndex, cellRect, rowsRect)
                            If clippedCellRect.Width <= 0 Then Continue For

                            ' Resolved once per cell and shared by the read-only tint, the value
                            ' drawing and the modified-cell mark.
                            Dim cellState = DRAVOLIODataGridCellVisualState.Resolve(row, column)
                            DrawCellStateBackground(canvas, cellState, clippedCellRect, mutedTextColor, paints)

                            ' In cell mode the focus cell, where selected row and column meet,
                            ' gets the stronger active alpha and the rest of the range gets the
                            ' band alpha; these cell fills are drawn over the read-only tint.
                            If selectionMode = DRAVOLIODataGridSelectionMode.Cell AndAlso IsCellInsideSelection(rowIndex, columnIndex, selectionRowStart, selectionRowEnd, selectionColumnStart, selectionColumnEnd) Then
                                paints.RowFill.Color = If(rowIndex = selectedRowIndex AndAlso columnIndex = selectedColumnIndex,
                                                          activeSelectionColor,
                                                          selectionBandColor)
                                canvas.DrawRect(clippedCellRect, paints.RowFill)
                                ' The focus ring appears only on the focus cell and only while the
                                ' grid has keyboard focus, so a selection in an unfocused grid
                                ' shows fills without the ring.
                                If hasKeyboardFocus AndAlso rowIndex = selectedRowIndex AndAlso columnIndex = selectedColumnIndex Then
                                    DrawFocusRing(canvas, paints.FocusRing, clippedCellRect, dpi)
                                End If
                            End If

                            ' The right grid line comes after the cell fills so selection does not
                            ' cover it, and before the text so the value is drawn last over the
                            ' background.
                            canvas.DrawLine(clippedCellRect.Right, clippedCellRect.Top, clippedCellRect.Right, clippedCellRect.Bottom, paints.GridLine)
                            ' The inline editor replaces the value for the one cell whose row and
                            ' column match a valid edit presentation; every other cell draws its
                            ' value.
                            If IsEditCell(editPresentation, rowIndex, columnIndex) Then
                                DrawInlineEditCell(canvas, ctx, clippedCellRect, editPresentation, accentColor, normalTextColor, paints)
                            Else
                                DrawCellValue(canvas, ctx, cellState, clippedCellRect, column.TextAlignment, normalTextColor, mutedTextColor, accentColor, dpi, paints)
                            End If
                            ' The modified mark is drawn after the value or editor so it stays
                            ' visible above both.
                            If cellState IsNot Nothing AndAlso cellState.IsModified Then
                                DrawModifiedCellMarker(canvas, clippedCellRect, accentColor, dpi, paints)
                            End If
                        Next
                    Next

                    ' Drawn once after the row loop, still inside the band clip, so the divider
                    ' and fades cover all rows in one pass and lie above every cell.
                    DrawPinnedColumnDivider(canvas, rowsRect, layout, accentColor, dpi)
                    DrawHorizontalOverflowFades(canvas, rowsRect, accentColor, horizontalOverflowBefore, horizontalOverflowAfter, dpi, layout.PinnedWidthPx)
                End Using
            Finally
                canvas.RestoreToCount(saved)
            End Try
        End Sub

        ''' <summary>
        ''' False when there is no presentation or it reports itself invalid, so no editor is drawn
        ''' in that case.
        ''' </summary>
        Private Shared Function IsEditCell(editPresentation As DRAVOLIODataGridCellEditPresentation,
                                           rowIndex As Integer,
                                           columnIndex As Integer) As Boolean
            If editPresentation Is Nothing OrElse Not editPresentation.IsValid Then Return False
            Return editPresentation.RowIndex = rowIndex AndAlso editPresentation.ColumnIndex = columnIndex
        End Function

        ''' <summary>
        ''' Picks primary or secondary text from the theme's foundation text colors, or a fixed pair
        ''' when the theme or its text colors are absent.
        ''' </summary>
        Private Shared Function ResolveTextColor(theme As IMASAppTheme, isMuted As Boolean) As SKColor
            If theme Is Nothing OrElse DRAVOLIOAppThemeContracts.Foundation(theme).TextColors Is Nothing Then
                Return If(isMuted, New SKColor(88S, 98S, 114S, 255S), New SKColor(38S, 46S, 60S, 255S))
            End If

            If isMuted Then
                Return DRAVOLIOAppThemeContracts.Foundation(theme).TextColors.SecondaryText
            End If

            Return DRAVOLIOAppThemeContracts.Foundation(theme).TextColors.PrimaryText
        End Function

        ''' <summary>
        ''' Uses the theme's Danger semantic color for editor errors, or a fixed color when the
        ''' theme or its semantics are absent.
        ''' </summary>
        Private Shared Function ResolveValidationColor(theme As IMASAppTheme) As SKColor
            If theme Is Nothing OrElse DRAVOLIOAppThemeContracts.Foundation(theme).Semantics Is Nothing Then
                Return New SKColor(210S, 60S, 72S, 255S)
            End If

            Return DRAVOLIOAppThemeContracts.Foundation(theme).Semantics.Danger
        End Function

        ''' <summary>
        ''' A Nothing context maps to scale 1; otherwise the context's Dpi goes through
        ''' PixelSnap.SafeDpi. Several helpers call this again rather than take dpi as a parameter,
        ''' and get the same value for the same context.
        ''' </summary>
        Private Shared Function SafeDpi(ctx As JalriRexContext) As Single
            Return If(ctx Is Nothing, 1.0F, ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi))
        End Function

        ''' <summary>
        ''' Replaces the alpha outright rather than scaling it, so a translucent theme color loses
        ''' its own alpha; (70, 128, 220, 255) with alpha 40 becomes (70, 128, 220, 40).
        ''' </summary>
        Private Shared Function WithAlpha(color As SKColor, alpha As Byte) As SKColor
            Return New SKColor(color.Red, color.Green, color.Blue, alpha)
        End Function

        ''' <summary>
        ''' Paints the header cell at the top of the row-selector strip: a flat background, a
        ''' centered accent dot, and separators on its right and bottom edges.
        ''' </summary>
        Friend Shared Sub DrawRowSelectorHeader(canvas As SKCanvas,
                                                ctx As JalriRexContext,
                                                headerRect As SKRect)
            ' A cell 1px or less in either direction draws nothing.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse headerRect.Width <= 1 OrElse headerRect.Height <= 1 Then Return

            Dim dpi = SafeDpi(ctx)
            Dim theme = ctx.Theme
            Dim frameSurface = If(theme IsNot Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface, Nothing)
            Dim backgroundColor = If(frameSurface IsNot Nothing,
                                     frameSurface.SurfaceTop,
                                     New SKColor(235S, 240S, 248S, 255S))
            Dim separatorColor = If(frameSurface IsNot Nothing,
                                    frameSurface.SeparatorHairline,
                                    New SKColor(174S, 184S, 198S, 160S))
            Dim accentColor = If(frameSurface IsNot Nothing,
                                 frameSurface.BorderAccent,
                                 New SKColor(70S, 128S, 220S, 255S))

            Using headerFill As New SKPaint() With {
                .IsAntialias = False,
                .Color = backgroundColor,
                .Style = SKPaintStyle.Fill}
                canvas.DrawRect(headerRect, headerFill)
            End Using

            ' The dot size is floored at 2px, so the circle radius is at least 1px at any DPI.
            Dim iconSize = Math.Max(2.0F, DataGridTokens.ToPx(DataGridTokens.RowSelectorHeaderDotSizeDip, dpi))
            Using iconPaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = accentColor.WithAlpha(DataGridTokens.RowSelectorHeaderAlpha),
                .Style = SKPaintStyle.Fill}
                canvas.DrawCircle(headerRect.MidX, headerRect.MidY, iconSize * 0.5F, iconPaint)
            End Using

            ' No style is set on this paint; Skia strokes lines drawn with DrawLine whatever the
            ' paint style, using the stroke width given here.
            Using separators As New SKPaint() With {
                .IsAntialias = False,
                .Color = separatorColor,
                .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))}
                canvas.DrawLine(headerRect.Right, headerRect.Top, headerRect.Right, headerRect.Bottom, separators)
                canvas.DrawLine(headerRect.Left, headerRect.Bottom, headerRect.Right, headerRect.Bottom, separators)
            End Using
        End Sub

        ''' <summary>
        ''' Paints the row-selector strip beside the body with the same row geometry as DrawRows, so
        ''' passing the same first row, start Y and row height keeps each indicator level with its
        ''' row. Selected rows get a vertical pill, a hovered row outside the selection gets a dot,
        ''' and every row gets a bottom separator.
        ''' </summary>
        Friend Shared Sub DrawRowSelectorRows(canvas As SKCanvas,
                                              ctx As JalriRexContext,
                                              selectorRect As SKRect,
                                              firstVisibleRow As Integer,
                                              lastVisibleRow As Integer,
                                              startYPx As Single,
                                              rowHeightPx As Single,
                                              selectedRowIndex As Integer,
                                              selectionAnchorRowIndex As Integer,
                                              hoverRowIndex As Integer,
                                              selectionMode As DRAVOLIODataGridSelectionMode)
            ' A strip 1px or less in either direction, or an empty or inverted row range, draws
            ' nothing.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse selectorRect.Width <= 1 OrElse selectorRect.Height <= 1 Then Return
            If firstVisibleRow < 0 OrElse lastVisibleRow < firstVisibleRow Then Return

            Dim dpi = SafeDpi(ctx)
            Dim theme = ctx.Theme
            Dim frameSurface = If(theme IsNot Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface, Nothing)
            Dim stripeColor = If(frameSurface IsNot Nothing,
                                 frameSurface.SurfaceMid,
                                 New SKColor(242S, 247S, 252S, 255S))
            Dim separatorColor = If(frameSurface IsNot Nothing,
                                    frameSurface.SeparatorHairline,
                                    New SKColor(174S, 184S, 198S, 150S))
            Dim accentColor = If(frameSurface IsNot Nothing,
                                 frameSurface.BorderAccent,
                                 New SKColor(70S, 128S, 220S, 255S))

            Dim selectionRowStart As Integer
            Dim selectionRowEnd As Integer
            Dim unusedColumnStart As Integer
            Dim unusedColumnEnd As Integer
            ' Column arguments are -1 and the column outputs are ignored. The row range comes out
            ' the same in every mode, so in cell mode the strip also marks the rows the cell
            ' selection spans.
            ResolveSelectionRange(selectionMode,
                                  selectedRowIndex,
                                  -1,
                                  selectionAnchorRowIndex,
                                  -1,
                                  selectionRowStart,
                                  selectionRowEnd,
                                  unusedColumnStart,
                                  unusedColumnEnd)

            ' Save and clip so pills and separators of partly scrolled rows stop at the strip's
            ' edges; RestoreToCount in Finally undoes it.
            Dim saved = canvas.Save()
            Try
                canvas.ClipRect(selectorRect, SKClipOperation.Intersect, True)

                Using selectorFill As New SKPaint() With {
                    .IsAntialias = False,
                    .Color = stripeColor,
                    .Style = SKPaintStyle.Fill}
                    ' One fill covers the whole strip; rows add no background of their own, only
                    ' indicators and separators.
                    canvas.DrawRect(selectorRect, selectorFill)
                End Using

                Using indicatorPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill}
                    Using separators As New SKPaint() With {
                        .IsAntialias = False,
                        .Color = separatorColor,
                        .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))}
                        ' Same row top formula as DrawRows, relative to the first visible row.
                        For rowIndex = firstVisibleRow To lastVisibleRow
                            Dim rowTop = startYPx + (rowIndex - firstVisibleRow) * rowHeightPx
                            Dim rowRect As New SKRect(selectorRect.Left, rowTop, selectorRect.Right, rowTop + rowHeightPx)
                            Dim isSelectedRow = IsRowInsideSelection(rowIndex, selectionRowStart, selectionRowEnd)
                            Dim isPrimaryRow = rowIndex = selectedRowIndex
                            Dim isHoverRow = rowIndex = hoverRowIndex

                            ' Selection takes priority over hover, so a hovered selected row shows
                            ' only its pill.
                            If isSelectedRow Then
                                ' The focus row uses the selected-alpha token; other rows in the
                                ' range get 143, since Math.Max(90, 143) always evaluates to 143.
                                indicatorPaint.Color = accentColor.WithAlpha(If(isPrimaryRow, DataGridTokens.RowSelectorSelectedAlpha, CByte(Math.Max(90, 143))))
                                ' Each pill side is capped at the row size minus 4px, leaving at
                                ' least 2px around it; a token width of 6px stays 6px in a 40px
                                ' strip but becomes 4px in an 8px strip.
                                Dim indicatorWidth = Math.Min(rowRect.Width - 4.0F, DataGridTokens.ToPx(DataGridTokens.RowSelectorSelectedPillWidthDip, dpi))
                                Dim indicatorHeight = Math.Min(rowRect.Height - 4.0F, DataGridTokens.ToPx(DataGridTokens.RowSelectorSelectedPillHeightDip, dpi))
                                Dim indicatorRect As New SKRect(rowRect.MidX - indicatorWidth * 0.5F,
                                                                rowRect.MidY - indicatorHeight * 0.5F,
                                                                rowRect.MidX + indicatorWidth * 0.5F,
                                                                rowRect.MidY + indicatorHeight * 0.5F)
                                ' The corner radius is half the pill width, so the pill's ends are
                                ' fully round.
                                canvas.DrawRoundRect(indicatorRect, indicatorWidth * 0.5F, indicatorWidth * 0.5F, indicatorPaint)
                            ElseIf isHoverRow Then
                                ' Hover dots use their own alpha token and a size floored at 2px.
                                indicatorPaint.Color = accentColor.WithAlpha(DataGridTokens.RowSelectorHoverAlpha)
                                Dim hoverSize = Math.Max(2.0F, DataGridTokens.ToPx(DataGridTokens.RowSelectorDotSizeDip, dpi))
                                canvas.DrawCircle(rowRect.MidX, rowRect.MidY, hoverSize * 0.5F, indicatorPaint)
                            End If

                            canvas.DrawLine(rowRect.Left, rowRect.Bottom, rowRect.Right, rowRect.Bottom, separators)
                        Next

                        ' One right-edge separator for the whole strip, drawn after the rows so it
                        ' sits above every row separator.
                        canvas.DrawLine(selectorRect.Right, selectorRect.Top, selectorRect.Right, selectorRect.Bottom, separators)
                    End Using
                End Using
            Finally
                canvas.RestoreToCount(saved)
            End Try
        End Sub

        ''' <summary>
        ''' Paints the cell under the row-selector strip that sits beside the summary footer:
        ''' background, accent band along the top, then top and right separators. It uses the same
        ''' accent alpha and band height tokens as DrawSummaryFooter so the two read as one band.
        ''' </summary>
        Friend Shared Sub DrawRowSelectorFooter(canvas As SKCanvas,
                                                ctx As JalriRexContext,
                                                footerRect As SKRect,
                                                hasSummary As Boolean)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Nothing is drawn without a summary, so the strip ends with the last row when no
            ' footer is shown.
            If Not hasSummary OrElse footerRect.Width <= 1 OrElse footerRect.Height <= 1 Then Return

            Dim dpi = SafeDpi(ctx)
            Dim theme = ctx.Theme
            Dim frameSurface = If(theme IsNot Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface, Nothing)
            Dim backgroundColor = If(frameSurface IsNot Nothing,
                                     frameSurface.SurfaceTop,
                                     New SKColor(238S, 243S, 250S, 255S))
            Dim separatorColor = If(frameSurface IsNot Nothing,
                                    frameSurface.SeparatorHairline,
                                    New SKColor(174S, 184S, 198S, 160S))
            Dim accentColor = If(frameSurface IsNot Nothing,
                                 frameSurface.BorderAccent,
                                 New SKColor(70S, 128S, 220S, 255S))

            Using footerFill As New SKPaint() With {
                .IsAntialias = False,
                .Color = backgroundColor,
                .Style = SKPaintStyle.Fill}
                canvas.DrawRect(footerRect, footerFill)
            End Using

            Using accentPaint As New SKPaint() With {
                .IsAntialias = False,
                .Color = WithAlpha(accentColor, DataGridTokens.SummaryFooterAccentAlpha),
                .Style = SKPaintStyle.Fill}
                ' The accent band runs along the top edge with a height floored at 1px; the top
                ' separator drawn afterwards lies over it.
                canvas.DrawRect(New SKRect(footerRect.Left, footerRect.Top, footerRect.Right, footerRect.Top + Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.SummaryFooterTopStrokeDip, dpi))), accentPaint)
            End Using

            Using separators As New SKPaint() With {
                .IsAntialias = False,
                .Color = separatorColor,
                .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))}
                canvas.DrawLine(footerRect.Right, footerRect.Top, footerRect.Right, footerRect.Bottom, separators)
                canvas.DrawLine(footerRect.Left, footerRect.Top, footerRect.Right, footerRect.Top, separators)
            End Using
        End Sub

        ''' <summary>
        ''' Booleans go to a chip; other values draw as single-line body text. Empty values take the
        ''' secondary color with the empty-text alpha, read-only values the plain secondary color;
        ''' empty is checked first, so an empty read-only cell gets the faded color.
        ''' </summary>
        Private Shared Sub DrawCellValue(canvas As SKCanvas,
                                         ctx As JalriRexContext,
                                         cellState As DRAVOLIODataGridCellVisualState,
                                         cellRect As SKRect,
                                         alignment As DRAVOLIOHorizontalAlignment,
                                         textColor As SKColor,
                                         secondaryText As SKColor,
                                         accent As SKColor,
                                         dpi As Single,
                                         paints As DataGridCellPaintSet)
            ' Cells 2px or less in either direction, or without a state, draw nothing.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse cellState Is Nothing OrElse cellRect.Width <= 2 OrElse cellRect.Height <= 2 Then Return
            If cellState.IsBoolean Then
                DrawBooleanChip(canvas, ctx, cellState, cellRect, alignment, textColor, secondaryText, accent, dpi, paints)
                Return
            End If

            Dim valueColor = textColor
            If cellState.IsEmpty Then
                valueColor = WithAlpha(secondaryText, DataGridTokens.EmptyCellTextAlpha)
            ElseIf cellState.IsReadOnly Then
                valueColor = secondaryText
            End If

            ' DrawTextClipped applies the cell text insets and its own clip, so long values are
            ' cut at the inset instead of spilling into neighbor cells.
            DrawTextClipped(canvas, ctx, cellState.DisplayText, valueColor, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, cellRect, alignment)
        End Sub

        ''' <summary>
        ''' Draws a rounded chip sized to its label: measured text width plus padding on both sides,
        ''' at least the minimum width token, at most the text clip. It is aligned horizontally by
        ''' the column alignment and centered vertically. True chips use the accent, false chips the
        ''' secondary text color.
        ''' </summary>
        Private Shared Sub DrawBooleanChip(canvas As SKCanvas,
                                           ctx As JalriRexContext,
                                           cellState As DRAVOLIODataGridCellVisualState,
                                           cellRect As SKRect,
                                           alignment As DRAVOLIOHorizontalAlignment,
                                           textColor As SKColor,
                                           secondaryText As SKColor,
                                           accent As SKColor,
                                           dpi As Single,
                                           paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse cellState Is Nothing Then Return

            ' Uses the same text insets as plain values, so a chip lines up with text in
            ' neighboring cells.
            Dim textClip = ResolveTextClip(cellRect, dpi)
            If textClip.Width <= 1 OrElse textClip.Height <= 1 Then Return

            ' An empty label or the dash placeholder is replaced by Boolean.TrueString or
            ' Boolean.FalseString, so a chip never shows a blank or dash label.
            Dim displayText = If(cellState.DisplayText, String.Empty)
            If displayText.Length = 0 OrElse String.Equals(displayText, "—", StringComparison.Ordinal) Then
                displayText = If(cellState.BooleanValue, Boolean.TrueString, Boolean.FalseString)
            End If

            Dim horizontalPaddingPx = DataGridTokens.ToPx(DataGridTokens.BooleanChipHorizontalInsetDip, dpi)
            ' Width is measured with the Body style paint, the only style MeasureEditTextWidth
            ' uses, though the label is drawn in Micro. A 30px label with 6px padding gives 42px,
            ' raised to the minimum token if that is larger, then capped at the clip width.
            Dim chipWidthPx = Math.Max(DataGridTokens.ToPx(DataGridTokens.BooleanChipMinWidthDip, dpi), MeasureEditTextWidth(ctx, displayText, 0, displayText.Length) + horizontalPaddingPx * 2.0F)
            Dim chipWidth = Math.Min(textClip.Width, chipWidthPx)
            Dim chipHeight = Math.Min(textClip.Height, DataGridTokens.ToPx(DataGridTokens.BooleanChipHeightDip, dpi))
            ' A clip too small to hold a chip wider and taller than 1px draws nothing.
            If chipWidth <= 1 OrElse chipHeight <= 1 Then Return

            Dim chipLeft = ResolveAlignedLeft(textClip, chipWidth, alignment)
            ' Centers the chip vertically in the text clip; a chip as tall as the clip starts at
            ' its top.
            Dim chipTop = textClip.Top + (textClip.Height - chipHeight) * 0.5F
            Dim chipRect As New SKRect(chipLeft, chipTop, chipLeft + chipWidth, chipTop + chipHeight)
            ' Fill alpha differs between true and false, while the border uses one alpha token for
            ' both, applied to the matching base color.
            Dim chipFill = If(cellState.BooleanValue,
                              WithAlpha(accent, DataGridTokens.BooleanTrueChipFillAlpha),
                              WithAlpha(secondaryText, DataGridTokens.BooleanFalseChipFillAlpha))
            Dim chipBorder = If(cellState.BooleanValue,
                                WithAlpha(accent, DataGridTokens.BooleanChipBorderAlpha),
                                WithAlpha(secondaryText, DataGridTokens.BooleanChipBorderAlpha))
            Dim radiusPx = DataGridTokens.ToPx(DataGridTokens.BooleanChipCornerRadiusDip, dpi)

            ' The shared paints carry no color from construction, so color and stroke width are
            ' set here before each draw.
            paints.BooleanChipFill.Color = chipFill
            canvas.DrawRoundRect(chipRect, radiusPx, radiusPx, paints.BooleanChipFill)

            paints.BooleanChipBorder.Color = chipBorder
            paints.BooleanChipBorder.StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))
            canvas.DrawRoundRect(chipRect, radiusPx, radiusPx, paints.BooleanChipBorder)

            ' The label is centered in the chip in Micro style; read-only cells use the secondary
            ' color.
            ZenleNor.Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                displayText,
                chipRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                If(cellState.IsReadOnly, secondaryText, textColor),
                ZenleNor.Values.TypographyTextPrimitives.TextAlign.Center,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Left x for a box of widthPx inside clip. With clip 10 to 110 and width 40: Left gives
        ''' 10, Center 40, Right 70. A box wider than the clip starts left of it when centered or
        ''' right-aligned; any other alignment value is treated as Left.
        ''' </summary>
        Private Shared Function ResolveAlignedLeft(clip As SKRect, widthPx As Single, alignment As DRAVOLIOHorizontalAlignment) As Single
            Select Case alignment
                Case DRAVOLIOHorizontalAlignment.Center
                    Return clip.Left + (clip.Width - widthPx) * 0.5F
                Case DRAVOLIOHorizontalAlignment.Right
                    Return clip.Right - widthPx
                Case Else
                    Return clip.Left
            End Select
        End Function

        ''' <summary>
        ''' Draws a rounded vertical bar on the row's left edge, inset from top and bottom, with a
        ''' radius of half its width so both ends are round.
        ''' </summary>
        Private Shared Sub DrawSelectionRowMarker(canvas As SKCanvas,
                                                  rowRect As SKRect,
                                                  accent As SKColor,
                                                  dpi As Single,
                                                  paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse rowRect.Width <= 1 OrElse rowRect.Height <= 1 Then Return

            Dim markerWidthPx = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.SelectionRowMarkerWidthDip, dpi))
            Dim verticalInsetPx = Math.Max(0.0F, DataGridTokens.ToPx(DataGridTokens.SelectionRowMarkerVerticalInsetDip, dpi))
            ' Min and Max keep top no lower than bottom: a 20px row with a 12px inset gives top at
            ' +12 and bottom clamped up to +12, a zero-height bar instead of an inverted one.
            Dim markerTop = Math.Min(rowRect.Bottom, rowRect.Top + verticalInsetPx)
            Dim markerBottom = Math.Max(markerTop, rowRect.Bottom - verticalInsetPx)

            ' Borrows the ModifiedRowFill paint; each marker sets its color before drawing, so the
            ' two markers never carry a color over to each other.
            paints.ModifiedRowFill.Color = WithAlpha(accent, DataGridTokens.SelectionRowMarkerAlpha)
            canvas.DrawRoundRect(New SKRect(rowRect.Left, markerTop, Math.Min(rowRect.Right, rowRect.Left + markerWidthPx), markerBottom),
                                 markerWidthPx * 0.5F,
                                 markerWidthPx * 0.5F,
                                 paints.ModifiedRowFill)
        End Sub

        ''' <summary>
        ''' Fills a full-height bar on the row's left edge, its width floored at 1px and capped at
        ''' the row width.
        ''' </summary>
        Private Shared Sub DrawModifiedRowMarker(canvas As SKCanvas,
                                                 rowRect As SKRect,
                                                 accent As SKColor,
                                                 dpi As Single,
                                                 paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse rowRect.Width <= 1 OrElse rowRect.Height <= 1 Then Return

            Dim markerWidthPx = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.ModifiedRowMarkerWidthDip, dpi))
            paints.ModifiedRowFill.Color = WithAlpha(accent, DataGridTokens.ModifiedRowMarkerAlpha)
            canvas.DrawRect(New SKRect(rowRect.Left, rowRect.Top, Math.Min(rowRect.Right, rowRect.Left + markerWidthPx), rowRect.Bottom), paints.ModifiedRowFill)
        End Sub

        ''' <summary>
        ''' Draws a line across the cell's top edge, offset by half the stroke so the whole stroke
        ''' lies inside the cell; a 2px stroke is centered at top plus 1 and covers top to top plus
        ''' 2.
        ''' </summary>
        Private Shared Sub DrawModifiedCellMarker(canvas As SKCanvas,
                                                  cellRect As SKRect,
                                                  accent As SKColor,
                                                  dpi As Single,
                                                  paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse cellRect.Width <= 1 OrElse cellRect.Height <= 1 Then Return

            Dim strokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.ModifiedCellMarkerStrokeDip, dpi))
            paints.ModifiedCellStroke.Color = WithAlpha(accent, DataGridTokens.ModifiedCellMarkerAlpha)
            paints.ModifiedCellStroke.StrokeWidth = strokeWidth
            canvas.DrawLine(cellRect.Left, cellRect.Top + strokeWidth * 0.5F, cellRect.Right, cellRect.Top + strokeWidth * 0.5F, paints.ModifiedCellStroke)
        End Sub

        ''' <summary>
        ''' Draws the inline editor inset inside the cell: rounded fill and border, then, within the
        ''' text clip, selection highlight, text and caret. Dirty only strengthens the border alpha;
        ''' a validation error overrides both fill and border with the danger color, tints the
        ''' caret, and adds a message after the clip is released.
        ''' </summary>
        Private Shared Sub DrawInlineEditCell(canvas As SKCanvas,
                                              ctx As JalriRexContext,
                                              cellRect As SKRect,
                                              editPresentation As DRAVOLIODataGridCellEditPresentation,
                                              accent As SKColor,
                                              textColor As SKColor,
                                              paints As DataGridCellPaintSet)
            ' Called in place of DrawCellValue, so when this returns early the cell shows no value
            ' at all.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse editPresentation Is Nothing OrElse cellRect.Width <= 2 OrElse cellRect.Height <= 2 Then Return

            Dim dpi = SafeDpi(ctx)
            Dim theme = ctx.Theme
            Dim frameSurface = If(theme IsNot Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface, Nothing)
            Dim editRect = cellRect
            ' Negative inflation shrinks the rect by the inset on every side; if 2px or less
            ' remains the editor is not drawn.
            editRect.Inflate(-DataGridTokens.ToPx(DataGridTokens.EditSurfaceInsetDip, dpi), -DataGridTokens.ToPx(DataGridTokens.EditSurfaceInsetDip, dpi))
            If editRect.Width <= 2 OrElse editRect.Height <= 2 Then Return

            Dim validationColor = ResolveValidationColor(theme)
            ' SKColor.WithAlpha replaces the alpha of the theme or fallback color with the editor
            ' fill token.
            Dim surfaceFill = If(frameSurface IsNot Nothing, frameSurface.SurfaceTop, New SKColor(255S, 255S, 255S, 255S)).WithAlpha(DataGridTokens.EditSurfaceFillAlpha)
            If editPresentation.HasValidationError Then
                surfaceFill = validationColor.WithAlpha(DataGridTokens.EditValidationFillAlpha)
            End If
            ' The validation checks come after the normal choices so an error always overrides
            ' dirty and normal styling.
            Dim borderColor = accent.WithAlpha(If(editPresentation.IsDirty, DataGridTokens.EditDirtyBorderAlpha, DataGridTokens.EditSurfaceBorderAlpha))
            If editPresentation.HasValidationError Then
                borderColor = validationColor.WithAlpha(DataGridTokens.EditValidationBorderAlpha)
            End If
            Dim radiusPx = DataGridTokens.ToPx(DataGridTokens.EditSurfaceCornerRadiusDip, dpi)
            Dim borderWidthPx = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.EditSurfaceBorderStrokeDip, dpi))

            paints.EditSurfaceFill.Color = surfaceFill
            canvas.DrawRoundRect(editRect, radiusPx, radiusPx, paints.EditSurfaceFill)
            paints.EditSurfaceBorder.Color = borderColor
            paints.EditSurfaceBorder.StrokeWidth = borderWidthPx
            canvas.DrawRoundRect(editRect, radiusPx, radiusPx, paints.EditSurfaceBorder)

            ' Text, selection and caret share this clip, so their x positions all start at the
            ' same left inset.
            Dim textClip = ResolveTextClip(editRect, dpi)
            If textClip.Width <= 1 OrElse textClip.Height <= 1 Then Return

            ' The inner clip cuts long edit text at the inset; RestoreToCount in Finally removes
            ' it before the validation message is drawn.
            Dim saved = canvas.Save()
            Try
                canvas.ClipRect(textClip, SKClipOperation.Intersect, True)
                ' The selection highlight goes before the text so it sits behind the glyphs; the
                ' caret goes last, on top.
                If editPresentation.HasSelection Then
                    DrawInlineEditSelection(canvas, ctx, textClip, editPresentation, accent, dpi, paints)
                End If
                ' Left alignment matters: selection and caret x positions are measured from the
                ' clip's left edge and only line up with text drawn left-aligned from there.
                ZenleNor.Values.TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    editPresentation.Text,
                    textClip,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                    textColor,
                    ZenleNor.Values.TypographyTextPrimitives.TextAlign.Left,
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
                DrawInlineEditCaret(canvas, ctx, textClip, editPresentation,
                                    If(editPresentation.HasValidationError, validationColor, accent),
                                    dpi, paints)
            Finally
                canvas.RestoreToCount(saved)
                ' Drawn after the text clip is removed, so the message can use the editor's bottom
                ' band, which lies partly outside that clip; the caller's own clip still bounds
                ' it.
                If editPresentation.HasValidationError Then
                    DrawInlineEditValidationMessage(canvas, ctx, editRect, editPresentation, validationColor, dpi)
                End If
            End Try
        End Sub

        Private Shared Sub DrawInlineEditValidationMessage(canvas As SKCanvas,
                                                           ctx As JalriRexContext,
                                                           editRect As SKRect,
                                                           editPresentation As DRAVOLIODataGridCellEditPresentation,
                                                           validationColor As SKColor,
                                                           dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse editPresentation Is Nothing OrElse
               Not editPresentation.HasValidationError Then
                Return
            End If

            ' Message is trimmed, so a blank or whitespace-only message draws nothing.
            Dim message = If(editPresentation.ValidationMessage, String.Empty).Trim()
            If message.Length = 0 Then Return

            ' A band 6 DIP tall on the editor's bottom edge, 8 DIP in from the left and right,
            ' overlapping the lower part of the editor.
            Dim textRect As New SKRect(editRect.Left + DataGridTokens.ToPx(8.0F, dpi),
                                        editRect.Bottom - DataGridTokens.ToPx(6.0F, dpi),
                                        editRect.Right - DataGridTokens.ToPx(8.0F, dpi),
                                        editRect.Bottom)
            If textRect.Width <= 1 OrElse textRect.Height <= 1 Then Return

            ZenleNor.Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                message,
                textRect,
                dpi,
                ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                validationColor.WithAlpha(DataGridTokens.EditValidationMessageAlpha),
                ZenleNor.Values.TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Highlights the selected span. Each x is the width of the text prefix up to selection
        ''' start and selection end, added to the clip's left edge; a selection from 2 of length 3
        ''' in "abcdef" measures "ab" and "abcde".
        ''' </summary>
        Private Shared Sub DrawInlineEditSelection(canvas As SKCanvas,
                                                   ctx As JalriRexContext,
                                                   clip As SKRect,
                                                   editPresentation As DRAVOLIODataGridCellEditPresentation,
                                                   accent As SKColor,
                                                   dpi As Single,
                                                   paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse editPresentation Is Nothing OrElse
               Not editPresentation.HasSelection Then
                Return
            End If

            Dim selectionStartX = clip.Left + MeasureEditTextWidth(ctx, editPresentation.Text, 0, editPresentation.SelectionStart)
            Dim selectionEndX = clip.Left + MeasureEditTextWidth(ctx, editPresentation.Text, 0,
                                                                 editPresentation.SelectionStart + editPresentation.SelectionLength)
            ' Both ends are clamped to the clip, so a selection running past the visible text ends
            ' at its right edge; if clamping leaves no width, nothing is drawn.
            selectionStartX = Math.Max(clip.Left, Math.Min(clip.Right, selectionStartX))
            selectionEndX = Math.Max(clip.Left, Math.Min(clip.Right, selectionEndX))
            If selectionEndX <= selectionStartX Then Return

            paints.EditSelectionFill.Color = accent.WithAlpha(DataGridTokens.EditSelectionAlpha)
            canvas.DrawRect(New SKRect(selectionStartX, clip.Top, selectionEndX, clip.Bottom), paints.EditSelectionFill)
        End Sub

        ''' <summary>
        ''' Draws a vertical caret at the width of the text prefix up to CaretIndex, clamped to the
        ''' clip and snapped through SnapTextX. The caret takes the accent color, or the validation
        ''' color that DrawInlineEditCell passes on error.
        ''' </summary>
        Private Shared Sub DrawInlineEditCaret(canvas As SKCanvas,
                                               ctx As JalriRexContext,
                                               clip As SKRect,
                                               editPresentation As DRAVOLIODataGridCellEditPresentation,
                                               accent As SKColor,
                                               dpi As Single,
                                               paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse editPresentation Is Nothing Then Return

            Dim caretX = clip.Left + MeasureEditTextWidth(ctx, editPresentation.Text, 0, editPresentation.CaretIndex)
            caretX = DRAVOLIOTextCrispRendering.SnapTextX(Math.Max(clip.Left, Math.Min(clip.Right, caretX)))

            ' Vertical insets shorten the caret; if they overlap, as with a 10px clip and a 6px
            ' inset, the caret falls back to the clip's full height.
            Dim top = clip.Top + DataGridTokens.ToPx(DataGridTokens.EditCaretVerticalInsetDip, dpi)
            Dim bottom = clip.Bottom - DataGridTokens.ToPx(DataGridTokens.EditCaretVerticalInsetDip, dpi)
            If bottom <= top Then
                top = clip.Top
                bottom = clip.Bottom
            End If

            paints.EditCaretStroke.Color = accent
            paints.EditCaretStroke.StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.EditCaretStrokeDip, dpi))
            canvas.DrawLine(caretX, top, caretX, bottom, paints.EditCaretStroke)
        End Sub

        ''' <summary>
        ''' Measures a substring's width with the Body style paint. Indices are clamped to 0 through
        ''' text length and end is raised to start, so "hello" with 0 and 99 measures the whole
        ''' word, and start 4 with end 2 returns 0. It also returns 0 when typography or its paint
        ''' is missing, or the text is Nothing or empty.
        ''' </summary>
        Private Shared Function MeasureEditTextWidth(ctx As JalriRexContext,
                                                     text As String,
                                                     startIndex As Integer,
                                                     endIndex As Integer) As Single
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return 0

            Dim safeText = If(text, String.Empty)
            Dim safeStart = Math.Max(0, Math.Min(safeText.Length, startIndex))
            Dim safeEnd = Math.Max(safeStart, Math.Min(safeText.Length, endIndex))
            If safeEnd <= safeStart Then Return 0

            Dim segment = safeText.Substring(safeStart, safeEnd - safeStart)
            ' Color does not affect width, so black is requested only because GetPaint takes a
            ' color.
            Dim paint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black)
            If paint Is Nothing Then Return 0

            ' Floored at zero so callers adding the result to a left edge never move left of it.
            Return Math.Max(0.0F, TextRendering.DRAVOLIOShapedText.MeasureWidth(segment, paint))
        End Function

        ''' <summary>
        ''' These paddings (8 left, 8 right, 1 top and bottom) are the cell text insets DrawTextClipped
        ''' also uses, so chips, edit text and plain values share one text inset. The result can
        ''' have zero or negative width, so callers check it.
        ''' </summary>
        Private Shared Function ResolveTextClip(rect As SKRect, dpi As Single) As SKRect
            Dim horizontalPaddingPx = DataGridTokens.ToPx(DataGridTokens.CellTextInsetLeftDip, dpi)
            Dim rightPaddingPx = DataGridTokens.ToPx(DataGridTokens.CellTextInsetRightDip, dpi)
            Dim verticalPaddingPx = DataGridTokens.ToPx(DataGridTokens.CellTextInsetVerticalDip, dpi)
            Return New SKRect(rect.Left + horizontalPaddingPx,
                              rect.Top + verticalPaddingPx,
                              rect.Right - rightPaddingPx,
                              rect.Bottom - verticalPaddingPx)
        End Function

        ''' <summary>
        ''' Paints the summary row under the body: background, accent band, top separator, then for
        ''' each realized visible column a tinted cell with text when the summary has text there,
        ''' and a right separator for every such column. Primary cells get the stronger tint and
        ''' primary text color, others the weaker tint and muted text. Numeric summaries are
        ''' right-aligned whatever the column's alignment.
        ''' </summary>
        Friend Shared Sub DrawSummaryFooter(canvas As SKCanvas,
                                            ctx As JalriRexContext,
                                            view As DRAVOLIODataView,
                                            layout As DRAVOLIODataGridColumnLayout,
                                            summaryRow As DRAVOLIODataGridSummaryRow,
                                            footerRect As SKRect,
                                            horizontalOverflowBefore As Boolean,
                                            horizontalOverflowAfter As Boolean)
            ' Nothing is drawn when the summary is missing or has no content, matching the early
            ' return in DrawRowSelectorFooter.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse view Is Nothing OrElse layout Is Nothing OrElse
               summaryRow Is Nothing OrElse Not summaryRow.HasContent OrElse footerRect.Width <= 0 OrElse footerRect.Height <= 0 Then Return

            Dim dpi = SafeDpi(ctx)
            Dim theme = ctx.Theme
            Dim frameSurface = If(theme IsNot Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface, Nothing)
            Dim backgroundColor = If(frameSurface IsNot Nothing,
                                     frameSurface.SurfaceTop,
                                     New SKColor(238S, 243S, 250S, 255S))
            Dim separatorColor = If(frameSurface IsNot Nothing,
                                    frameSurface.SeparatorHairline,
                                    New SKColor(174S, 184S, 198S, 160S))
            Dim accentColor = If(frameSurface IsNot Nothing,
                                 frameSurface.BorderAccent,
                                 New SKColor(70S, 128S, 220S, 255S))
            Dim summaryTextColor = ResolveTextColor(theme, False)
            Dim mutedTextColor = ResolveTextColor(theme, True)
            Dim strokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))

            ' Clipping to the footer keeps partly scrolled columns and the fades inside it;
            ' RestoreToCount in Finally undoes it.
            Dim saved = canvas.Save()
            Try
                canvas.ClipRect(footerRect, SKClipOperation.Intersect, True)

                Using footerFill As New SKPaint() With {
                    .IsAntialias = False,
                    .Color = backgroundColor,
                    .Style = SKPaintStyle.Fill}
                    canvas.DrawRect(footerRect, footerFill)
                End Using

                ' Same accent alpha and band height tokens as DrawRowSelectorFooter, so the two
                ' footer pieces share one band.
                Using accentPaint As New SKPaint() With {
                    .IsAntialias = False,
                    .Color = WithAlpha(accentColor, DataGridTokens.SummaryFooterAccentAlpha),
                    .Style = SKPaintStyle.Fill}
                    Dim accentRect As New SKRect(footerRect.Left,
                                                 footerRect.Top,
                                                 footerRect.Right,
                                                 footerRect.Top + Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.SummaryFooterTopStrokeDip, dpi)))
                    canvas.DrawRect(accentRect, accentPaint)
                End Using

                ' One fill paint is recolored per cell for the primary or normal tint.
                Using anchorPaint As New SKPaint() With {
                    .IsAntialias = False,
                    .Style = SKPaintStyle.Fill}
                    Using separators As New SKPaint() With {
                        .IsAntialias = False,
                        .Color = separatorColor,
                        .StrokeWidth = strokeWidth}
                        ' The top separator is drawn after the accent band, so it lies over the
                        ' band's top pixel row.
                        canvas.DrawLine(footerRect.Left, footerRect.Top, footerRect.Right, footerRect.Top, separators)

                        ' Same realized-column walk and bounds checks as DrawRows, with the column
                        ' rect stretched to the footer so footer cells line up with body cells.
                        For Each columnIndex In layout.RealizedColumnIndexes
                            If columnIndex < 0 OrElse columnIndex >= view.Columns.Count OrElse columnIndex >= layout.ColumnRects.Count Then Continue For

                            Dim column = view.Columns(columnIndex)
                            If column Is Nothing OrElse Not column.IsVisible Then Continue For

                            Dim cellRect = layout.ColumnRects(columnIndex)
                            cellRect.Top = footerRect.Top
                            cellRect.Bottom = footerRect.Bottom
                            Dim clippedCellRect = layout.ResolveViewportClippedRect(columnIndex, cellRect, footerRect)
                            If clippedCellRect.Width <= 0 OrElse clippedCellRect.Height <= 0 Then Continue For

                            ' Cells come by column index; a Nothing cell or one without text gets
                            ' no tint or text but still gets its right separator.
                            Dim cell = summaryRow.GetCell(columnIndex)
                            If cell IsNot Nothing AndAlso cell.HasText Then
                                anchorPaint.Color = If(cell.IsPrimary,
                                                       WithAlpha(accentColor, DataGridTokens.SummaryFooterPrimaryCellAlpha),
                                                       WithAlpha(accentColor, DataGridTokens.SummaryFooterCellAlpha))
                                canvas.DrawRect(clippedCellRect, anchorPaint)

                                Dim summaryTextBrush = If(cell.IsPrimary, summaryTextColor, mutedTextColor)
                                Dim alignment = If(cell.IsNumericSummary, DRAVOLIOHorizontalAlignment.Right, column.TextAlignment)
                                DrawTextClipped(canvas, ctx, cell.Text, summaryTextBrush, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, clippedCellRect, alignment)
                            End If

                            canvas.DrawLine(clippedCellRect.Right, clippedCellRect.Top, clippedCellRect.Right, clippedCellRect.Bottom, separators)
                        Next
                    End Using
                End Using

                ' Pinned divider and overflow fades are drawn inside the footer clip, continuing
                ' the ones drawn over the rows.
                DrawPinnedColumnDivider(canvas, footerRect, layout, accentColor, dpi)
                DrawHorizontalOverflowFades(canvas, footerRect, accentColor, horizontalOverflowBefore, horizontalOverflowAfter, dpi, layout.PinnedWidthPx)
            Finally
                canvas.RestoreToCount(saved)
            End Try
        End Sub

        ''' <summary>
        ''' Draws one line of text inside rect minus the cell text insets, clipped to that inset box
        ''' so overflowing glyphs are cut. A rect 2px or less in either direction, or an inset box
        ''' 1px or less, draws nothing; Nothing text is drawn as empty.
        ''' </summary>
        Private Shared Sub DrawTextClipped(canvas As SKCanvas,
                                           ctx As JalriRexContext,
                                           text As String,
                                           color As SKColor,
                                           style As DRAVOLIOTypography.DRAVOLIOTextStyle,
                                           rect As SKRect,
                                           alignment As DRAVOLIOHorizontalAlignment)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse rect.Width <= 2 OrElse rect.Height <= 2 Then Return

            Dim dpi = SafeDpi(ctx)
            Dim horizontalPaddingPx = DataGridTokens.ToPx(DataGridTokens.CellTextInsetLeftDip, dpi)
            Dim rightPaddingPx = DataGridTokens.ToPx(DataGridTokens.CellTextInsetRightDip, dpi)
            Dim verticalPaddingPx = DataGridTokens.ToPx(DataGridTokens.CellTextInsetVerticalDip, dpi)
            Dim textRect As New SKRect(rect.Left + horizontalPaddingPx,
                                       rect.Top + verticalPaddingPx,
                                       rect.Right - rightPaddingPx,
                                       rect.Bottom - verticalPaddingPx)
            If textRect.Width <= 1 OrElse textRect.Height <= 1 Then Return

            Dim saved = canvas.Save()
            Try
                canvas.ClipRect(textRect, SKClipOperation.Intersect, True)
                ZenleNor.Values.TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    If(text, String.Empty),
                    textRect,
                    dpi,
                    style,
                    color,
                    ResolveTextAlign(alignment),
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
            Finally
                canvas.RestoreToCount(saved)
            End Try
        End Sub

        ''' <summary>
        ''' Maps the column alignment to the text primitive's alignment; any value other than Center
        ''' or Right becomes Left.
        ''' </summary>
        Private Shared Function ResolveTextAlign(alignment As DRAVOLIOHorizontalAlignment) As ZenleNor.Values.TypographyTextPrimitives.TextAlign
            Select Case alignment
                Case DRAVOLIOHorizontalAlignment.Center : Return ZenleNor.Values.TypographyTextPrimitives.TextAlign.Center
                Case DRAVOLIOHorizontalAlignment.Right : Return ZenleNor.Values.TypographyTextPrimitives.TextAlign.Right
                Case Else : Return ZenleNor.Values.TypographyTextPrimitives.TextAlign.Left
            End Select
        End Function

        ''' <summary>
        ''' Paints the header in three passes over the realized columns: tinted overlays (cell-mode
        ''' column selection, hover, open column menu, sorted column), then separators, then labels
        ''' with sort, filter and group indicators, so every label lies above every tint and line. A
        ''' general filter adds an accent strip along the top. The resize cue, pinned divider and
        ''' overflow fades go last.
        ''' </summary>
        Friend Shared Sub DrawHeader(canvas As SKCanvas,
                                     ctx As JalriRexContext,
                                     view As DRAVOLIODataView,
                                     layout As DRAVOLIODataGridColumnLayout,
                                     headerRect As SKRect,
                                     sortColumnKey As String,
                                     sortDirection As DRAVOLIODataGridSortDirection,
                                     hoveredHeaderColumnIndex As Integer,
                                     activeColumnMenuIndex As Integer,
                                     resizeCueColumnIndex As Integer,
                                     selectedColumnIndex As Integer,
                                     selectionAnchorColumnIndex As Integer,
                                     selectionMode As DRAVOLIODataGridSelectionMode,
                                     horizontalOverflowBefore As Boolean,
                                     horizontalOverflowAfter As Boolean)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse view Is Nothing OrElse layout Is Nothing OrElse
               headerRect.Width <= 0 OrElse headerRect.Height <= 0 Then Return

            Dim dpi = SafeDpi(ctx)
            Dim theme = ctx.Theme
            Dim frameSurface = If(theme IsNot Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface, Nothing)
            Dim backgroundColor = If(frameSurface IsNot Nothing,
                                     frameSurface.SurfaceTop,
                                     New SKColor(235S, 240S, 248S, 255S))
            Dim separatorColor = If(frameSurface IsNot Nothing,
                                    frameSurface.SeparatorHairline,
                                    New SKColor(174S, 184S, 198S, 160S))
            Dim accentColor = If(frameSurface IsNot Nothing,
                                 frameSurface.BorderAccent,
                                 New SKColor(70S, 128S, 220S, 255S))
            Dim headerTextColor = ResolveTextColor(theme, False)
            Dim strokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))

            ' Columns are highlighted only in cell mode. In row mode the range stays -1 to -1,
            ' which no column passes because negative indices are skipped; anchor 5 with selected
            ' column 2 gives 2 to 5.
            Dim selectedColumnRangeStart = -1
            Dim selectedColumnRangeEnd = -1
            If selectionMode = DRAVOLIODataGridSelectionMode.Cell Then
                ' A negative anchor falls back to the selected column, the same rule
                ' ResolveSelectionRange applies to the body.
                Dim selectionAnchor = If(selectionAnchorColumnIndex >= 0,
                                         selectionAnchorColumnIndex,
                                         selectedColumnIndex)
                If selectedColumnIndex >= 0 AndAlso selectionAnchor >= 0 Then
                    selectedColumnRangeStart = Math.Min(selectionAnchor, selectedColumnIndex)
                    selectedColumnRangeEnd = Math.Max(selectionAnchor, selectedColumnIndex)
                End If
            End If

            Dim saved = canvas.Save()
            Try
                canvas.ClipRect(headerRect, SKClipOperation.Intersect, True)

                ' When the gateway paints the header body it returns True and the plain fill is
                ' skipped; False falls back to a flat fill in the theme or fixed background color.
                If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawControlBodySurface(canvas,
                                                                                   ctx,
                                                                                   headerRect,
                                                                                   "auto",
                                                                                   dpi,
                                                                                   0.0F,
                                                                                   1.0F,
                                                                                   3,
                                                                                   1,
                                                                                   ZenleNor.Rendering.DRAVOLIOSurfaceFrameStrength.Level2) Then
                    Using backgroundPaint As New SKPaint() With {
                        .IsAntialias = False,
                        .Color = backgroundColor,
                        .Style = SKPaintStyle.Fill}
                        canvas.DrawRect(headerRect, backgroundPaint)
                    End Using
                End If

                Using accentPaint As New SKPaint() With {
                    .IsAntialias = False,
                    .Style = SKPaintStyle.Fill}
                    ' The general filter strip is 2 DIP tall, floored at 1px, along the header's
                    ' top edge.
                    If view.HasGeneralFilter Then
                        accentPaint.Color = WithAlpha(accentColor, DataGridTokens.HeaderGeneralFilterAlpha)
                        Dim generalFilterRect As New SKRect(headerRect.Left,
                                                            headerRect.Top,
                                                            headerRect.Right,
                                                            headerRect.Top + Math.Max(1.0F, DataGridTokens.ToPx(2.0F, dpi)))
                        canvas.DrawRect(generalFilterRect, accentPaint)
                    End If

                    For Each columnIndex In layout.RealizedColumnIndexes
                        If columnIndex < 0 OrElse columnIndex >= view.Columns.Count OrElse columnIndex >= layout.ColumnRects.Count Then Continue For

                        Dim column = view.Columns(columnIndex)
                        If column Is Nothing OrElse Not column.IsVisible Then Continue For

                        Dim cellRect = layout.ColumnRects(columnIndex)
                        cellRect.Top = headerRect.Top
                        cellRect.Bottom = headerRect.Bottom
                        Dim clippedCellRect = layout.ResolveViewportClippedRect(columnIndex, cellRect, headerRect)
                        If clippedCellRect.Width <= 0 OrElse clippedCellRect.Height <= 0 Then Continue For

                        ' Overlays stack: a column that is selected, hovered, has its menu open
                        ' and is sorted gets all four translucent fills on top of each other, so
                        ' their tints add up.
                        If columnIndex >= selectedColumnRangeStart AndAlso columnIndex <= selectedColumnRangeEnd Then
                            accentPaint.Color = WithAlpha(accentColor, DataGridTokens.HeaderSelectionAlpha)
                            canvas.DrawRect(clippedCellRect, accentPaint)
                        End If

                        If columnIndex = hoveredHeaderColumnIndex Then
                            accentPaint.Color = WithAlpha(accentColor, DataGridTokens.HeaderHoverAlpha)
                            canvas.DrawRect(clippedCellRect, accentPaint)
                        End If

                        If columnIndex = activeColumnMenuIndex Then
                            accentPaint.Color = WithAlpha(accentColor, 18)
                            canvas.DrawRect(clippedCellRect, accentPaint)
                        End If

                        ' The sort key match ignores case; a direction of None disables the tint
                        ' even when the key matches.
                        If sortDirection <> DRAVOLIODataGridSortDirection.None AndAlso
                           String.Equals(column.Key, sortColumnKey, StringComparison.OrdinalIgnoreCase) Then
                            accentPaint.Color = WithAlpha(accentColor, DataGridTokens.SortedHeaderAlpha)
                            canvas.DrawRect(clippedCellRect, accentPaint)
                        End If
                    Next
                End Using

                ' Separators come after all tints so no overlay covers them.
                Using separatorPaint As New SKPaint() With {
                    .IsAntialias = False,
                    .Color = separatorColor,
                    .StrokeWidth = strokeWidth}
                    canvas.DrawLine(headerRect.Left, headerRect.Bottom, headerRect.Right, headerRect.Bottom, separatorPaint)

                    ' This pass checks only the layout's range, not the view's columns or their
                    ' visibility, so it draws a right line for every realized column that has a
                    ' rect.
                    For Each columnIndex In layout.RealizedColumnIndexes
                        If columnIndex < 0 OrElse columnIndex >= layout.ColumnRects.Count Then Continue For

                        Dim cellRect = layout.ColumnRects(columnIndex)
                        cellRect.Top = headerRect.Top
                        cellRect.Bottom = headerRect.Bottom
                        Dim clippedCellRect = layout.ResolveViewportClippedRect(columnIndex, cellRect, headerRect)
                        If clippedCellRect.Width <= 0 OrElse clippedCellRect.Height <= 0 Then Continue For

                        canvas.DrawLine(clippedCellRect.Right, headerRect.Top, clippedCellRect.Right, headerRect.Bottom, separatorPaint)
                    Next
                End Using

                ' Labels and indicators come last, after tints and separators.
                For Each columnIndex In layout.RealizedColumnIndexes
                    If columnIndex < 0 OrElse columnIndex >= view.Columns.Count OrElse columnIndex >= layout.ColumnRects.Count Then Continue For

                    Dim column = view.Columns(columnIndex)
                    If column Is Nothing OrElse Not column.IsVisible Then Continue For

                    Dim cellRect = layout.ColumnRects(columnIndex)
                    cellRect.Top = headerRect.Top
                    cellRect.Bottom = headerRect.Bottom
                    Dim clippedCellRect = layout.ResolveViewportClippedRect(columnIndex, cellRect, headerRect)
                    If clippedCellRect.Width <= 0 OrElse clippedCellRect.Height <= 0 Then Continue For

                    ' Sorted state is recomputed here with the same case-insensitive rule as the
                    ' tint pass; filter and grouping are asked of the view by column key.
                    Dim isSorted = sortDirection <> DRAVOLIODataGridSortDirection.None AndAlso
                                    String.Equals(column.Key, sortColumnKey, StringComparison.OrdinalIgnoreCase)
                    Dim hasColumnFilter = view.HasActiveFilterForColumn(column.Key)
                    Dim hasColumnGrouping = view.HasActiveGroupingForColumn(column.Key)
                    DrawHeaderCell(canvas,
                                   ctx,
                                   column.HeaderText,
                                   headerTextColor,
                                   accentColor,
                                   clippedCellRect,
                                   column.TextAlignment,
                                   isSorted,
                                   sortDirection,
                                   hasColumnFilter,
                                   hasColumnGrouping,
                                   dpi)
                Next

                ' The resize cue is checked only against the layout's range, so it can appear for
                ' a column whatever its visibility.
                DrawHeaderResizeCue(canvas, layout, headerRect, resizeCueColumnIndex, accentColor, dpi)
                DrawPinnedColumnDivider(canvas, headerRect, layout, accentColor, dpi)
                DrawHorizontalOverflowFades(canvas, headerRect, accentColor, horizontalOverflowBefore, horizontalOverflowAfter, dpi, layout.PinnedWidthPx)
            Finally
                canvas.RestoreToCount(saved)
            End Try
        End Sub

        ''' <summary>
        ''' Reserves 12 DIP per active indicator from the label's right side, then places indicators
        ''' right to left from the header inset: sort, filter, group, each 12 DIP left of the last.
        ''' A sorted, filtered column reserves 24 DIP and puts the filter dot 12 DIP left of the
        ''' sort arrow.
        ''' </summary>
        Private Shared Sub DrawHeaderCell(canvas As SKCanvas,
                                          ctx As JalriRexContext,
                                          text As String,
                                          textColor As SKColor,
                                          accent As SKColor,
                                          rect As SKRect,
                                          alignment As DRAVOLIOHorizontalAlignment,
                                          isSorted As Boolean,
                                          sortDirection As DRAVOLIODataGridSortDirection,
                                          hasColumnFilter As Boolean,
                                          hasColumnGrouping As Boolean,
                                          dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse rect.Width <= 2 OrElse rect.Height <= 2 Then Return

            Dim indicatorWidthPx As Single = 0.0F
            If isSorted Then indicatorWidthPx += DataGridTokens.ToPx(12.0F, dpi)
            If hasColumnFilter Then indicatorWidthPx += DataGridTokens.ToPx(12.0F, dpi)
            If hasColumnGrouping Then indicatorWidthPx += DataGridTokens.ToPx(12.0F, dpi)

            Dim textRect = rect
            ' The text's right edge is kept at least 1px past its left, so a narrow header with
            ' several indicators still passes a valid rect to DrawTextClipped.
            If indicatorWidthPx > 0 Then
                textRect.Right = Math.Max(textRect.Left + 1.0F, textRect.Right - indicatorWidthPx)
            End If

            ' Headers use the Button text style with the same cell insets as body values.
            DrawTextClipped(canvas, ctx, text, textColor, DRAVOLIOTypography.DRAVOLIOTextStyle.Button, textRect, alignment)

            Dim indicatorRight = rect.Right - DataGridTokens.ToPx(DataGridTokens.HeaderIndicatorRightInsetDip, dpi)
            Dim centerY = rect.MidY

            ' Each indicator is drawn at the current right edge, and the edge moves left only
            ' after an indicator is drawn, so absent indicators leave no gap.
            If isSorted Then
                DrawSortIndicator(canvas, accent, indicatorRight, centerY, sortDirection, dpi)
                indicatorRight -= DataGridTokens.ToPx(12.0F, dpi)
            End If

            If hasColumnFilter Then
                DrawFilterIndicator(canvas, accent, indicatorRight, centerY, dpi)
                indicatorRight -= DataGridTokens.ToPx(12.0F, dpi)
            End If

            If hasColumnGrouping Then
                DrawGroupIndicator(canvas, accent, indicatorRight, centerY, dpi)
            End If
        End Sub

        ''' <summary>
        ''' Draws a filled triangle in a box indicatorSize wide ending at rightPx and 0.7 of its
        ''' size tall, centered on centerY. Ascending puts the apex on top, descending at the
        ''' bottom; at size 10 ascending spans x from right minus 10 to right, with apex at centerY
        ''' minus 3.5 and base at plus 3.5.
        ''' </summary>
        Private Shared Sub DrawSortIndicator(canvas As SKCanvas,
                                             accent As SKColor,
                                             rightPx As Single,
                                             centerY As Single,
                                             direction As DRAVOLIODataGridSortDirection,
                                             dpi As Single)
            ' A None direction draws nothing.
            If canvas Is Nothing OrElse direction = DRAVOLIODataGridSortDirection.None Then Return

            ' The indicator size is floored at 3px so the triangle keeps a visible shape at low
            ' DPI.
            Dim indicatorSize = Math.Max(3.0F, DataGridTokens.ToPx(DataGridTokens.HeaderIndicatorSizeDip, dpi))
            Dim triangleLeft = rightPx - indicatorSize
            Dim indicatorPath As New SKPath()
            If direction = DRAVOLIODataGridSortDirection.Ascending Then
                indicatorPath.MoveTo(triangleLeft, centerY + indicatorSize * 0.35F)
                indicatorPath.LineTo(triangleLeft + indicatorSize * 0.5F, centerY - indicatorSize * 0.35F)
                indicatorPath.LineTo(rightPx, centerY + indicatorSize * 0.35F)
            Else
                indicatorPath.MoveTo(triangleLeft, centerY - indicatorSize * 0.35F)
                indicatorPath.LineTo(triangleLeft + indicatorSize * 0.5F, centerY + indicatorSize * 0.35F)
                indicatorPath.LineTo(rightPx, centerY - indicatorSize * 0.35F)
            End If
            ' Closing the path joins the last point to the first, giving the triangle's base.
            indicatorPath.Close()

            Using indicatorPaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = accent,
                .Style = SKPaintStyle.Fill}
                canvas.DrawPath(indicatorPath, indicatorPaint)
            End Using
            indicatorPath.Dispose()
        End Sub

        ''' <summary>
        ''' Draws a dot centered half an indicator size left of rightPx. DrawCircle takes a radius,
        ''' so 0.42 of the size is the radius: size 10 gives a dot 8.4px across.
        ''' </summary>
        Private Shared Sub DrawFilterIndicator(canvas As SKCanvas,
                                               accent As SKColor,
                                               rightPx As Single,
                                               centerY As Single,
                                               dpi As Single)
            If canvas Is Nothing Then Return

            Dim indicatorSize = Math.Max(3.0F, DataGridTokens.ToPx(DataGridTokens.HeaderIndicatorSizeDip, dpi))
            Dim dotSize = indicatorSize * 0.42F
            Using indicatorPaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = WithAlpha(accent, DataGridTokens.HeaderFilterIndicatorAlpha),
                .Style = SKPaintStyle.Fill}
                canvas.DrawCircle(rightPx - indicatorSize * 0.5F, centerY, dotSize, indicatorPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a rounded square the full indicator size ending at rightPx and centered on
        ''' centerY, with corners 22 percent of the size and at least 1px.
        ''' </summary>
        Private Shared Sub DrawGroupIndicator(canvas As SKCanvas,
                                              accent As SKColor,
                                              rightPx As Single,
                                              centerY As Single,
                                              dpi As Single)
            If canvas Is Nothing Then Return

            Dim indicatorSize = Math.Max(3.0F, DataGridTokens.ToPx(DataGridTokens.HeaderIndicatorSizeDip, dpi))
            Dim left = rightPx - indicatorSize
            Dim radius = Math.Max(1.0F, indicatorSize * 0.22F)
            Dim indicatorRect As New SKRect(left, centerY - indicatorSize * 0.5F, rightPx, centerY + indicatorSize * 0.5F)
            Using indicatorPaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = WithAlpha(accent, DataGridTokens.HeaderGroupingIndicatorAlpha),
                .Style = SKPaintStyle.Fill}
                canvas.DrawRoundRect(indicatorRect, radius, radius, indicatorPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a bar cueWidth wide centered on the column's clipped right edge, so half of it can
        ''' extend into the next column; an index outside the layout or a column with no visible
        ''' width draws nothing.
        ''' </summary>
        Private Shared Sub DrawHeaderResizeCue(canvas As SKCanvas,
                                               layout As DRAVOLIODataGridColumnLayout,
                                               headerRect As SKRect,
                                               resizeCueColumnIndex As Integer,
                                               accent As SKColor,
                                               dpi As Single)
            If canvas Is Nothing OrElse layout Is Nothing OrElse
               resizeCueColumnIndex < 0 OrElse resizeCueColumnIndex >= layout.ColumnRects.Count Then Return

            Dim cellRect = layout.ColumnRects(resizeCueColumnIndex)
            cellRect.Top = headerRect.Top
            cellRect.Bottom = headerRect.Bottom
            Dim clippedCellRect = layout.ResolveViewportClippedRect(resizeCueColumnIndex, cellRect, headerRect)
            If clippedCellRect.Width <= 0 Then Return

            ' The cue width is floored at 1px so it stays visible at low DPI.
            Dim cueWidth = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.HeaderResizeCueWidthDip, dpi))
            Dim cueRect As New SKRect(clippedCellRect.Right - cueWidth * 0.5F,
                                      headerRect.Top,
                                      clippedCellRect.Right + cueWidth * 0.5F,
                                      headerRect.Bottom)
            Using cuePaint As New SKPaint() With {
                .IsAntialias = False,
                .Color = WithAlpha(accent, DataGridTokens.HeaderResizeCueAlpha),
                .Style = SKPaintStyle.Fill}
                canvas.DrawRect(cueRect, cuePaint)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a vertical line across the whole bounds at guideXPx; an x outside the bounds draws
        ''' nothing. No clip is set, so the line spans the full height of the bounds it is given.
        ''' </summary>
        Friend Shared Sub DrawColumnResizeGuide(canvas As SKCanvas,
                                                ctx As JalriRexContext,
                                                bounds As SKRect,
                                                guideXPx As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse bounds.Width <= 0 OrElse bounds.Height <= 0 OrElse
               guideXPx < bounds.Left OrElse guideXPx > bounds.Right Then Return

            Dim dpi = SafeDpi(ctx)
            Dim theme = ctx.Theme
            Dim frameSurface = If(theme IsNot Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface, Nothing)
            Dim accentColor = If(frameSurface IsNot Nothing, frameSurface.BorderAccent, New SKColor(70S, 128S, 220S, 255S))
            Using guidePaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = WithAlpha(accentColor, DataGridTokens.ResizeGuideAlpha),
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.ResizeGuideStrokeDip, dpi))}
                ' Stroked with antialiasing, so a guide at a fractional x is blended over two
                ' pixel columns.
                canvas.DrawLine(guideXPx, bounds.Top, guideXPx, bounds.Bottom, guidePaint)
            End Using
        End Sub

        ''' <summary>
        ''' Draws the divider between pinned and scrolling columns at rect.Left plus PinnedWidthPx,
        ''' with a flat shadow strip to its right and then the divider line over the shadow's left
        ''' edge. With the rect from 0 to 500 and a pinned width of 120, the divider sits at 120 and
        ''' the shadow starts there.
        ''' </summary>
        Private Shared Sub DrawPinnedColumnDivider(canvas As SKCanvas,
                                                   rect As SKRect,
                                                   layout As DRAVOLIODataGridColumnLayout,
                                                   accent As SKColor,
                                                   dpi As Single)
            If canvas Is Nothing OrElse layout Is Nothing OrElse Not layout.HasPinnedColumns OrElse
               rect.Width <= 2 OrElse rect.Height <= 2 Then Return

            Dim dividerX = Math.Max(rect.Left, Math.Min(rect.Right, rect.Left + layout.PinnedWidthPx))
            ' A divider on or past either edge is skipped, so a pinned width of zero or one
            ' covering the whole band draws nothing.
            If dividerX <= rect.Left OrElse dividerX >= rect.Right Then Return

            ' The shadow width is floored at 1px and capped at the rect's right edge.
            Dim shadowWidth = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.PinnedColumnShadowWidthDip, dpi))
            DRAVOLIOShadowPainter.DrawFlatRectShadow(canvas,
                                                New SKRect(dividerX, rect.Top, Math.Min(rect.Right, dividerX + shadowWidth), rect.Bottom),
                                                accent.WithAlpha(DataGridTokens.PinnedColumnShadowAlpha))

            Using dividerPaint As New SKPaint() With {
                .IsAntialias = True,
                .Color = accent.WithAlpha(DataGridTokens.PinnedColumnDividerAlpha),
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.PinnedColumnDividerStrokeDip, dpi))}
                canvas.DrawLine(dividerX, rect.Top, dividerX, rect.Bottom, dividerPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Tints read-only cells with the secondary text color at the read-only alpha; other cells,
        ''' or a missing paint set, get no tint.
        ''' </summary>
        Private Shared Sub DrawCellStateBackground(canvas As SKCanvas,
                                                   cellState As DRAVOLIODataGridCellVisualState,
                                                   cellRect As SKRect,
                                                   secondaryText As SKColor,
                                                   paints As DataGridCellPaintSet)
            If canvas Is Nothing OrElse cellState Is Nothing OrElse cellRect.Width <= 1 OrElse cellRect.Height <= 1 Then Return

            If cellState.IsReadOnly AndAlso paints IsNot Nothing Then
                paints.ReadOnlyCellFill.Color = WithAlpha(secondaryText, DataGridTokens.ReadOnlyCellFillAlpha)
                canvas.DrawRect(cellRect, paints.ReadOnlyCellFill)
            End If
        End Sub

        ''' <summary>
        ''' Gives ordered inclusive bounds from anchor and focus. A negative anchor falls back to
        ''' the focus, so the range collapses to one index: anchor -1 with selected row 4 gives 4 to
        ''' 4. If either end is still negative the whole axis becomes -1 to -1, as with anchor 2 and
        ''' selected -1. Row mode always reports columns as -1.
        ''' </summary>
        Private Shared Sub ResolveSelectionRange(selectionMode As DRAVOLIODataGridSelectionMode,
                                                 selectedRowIndex As Integer,
                                                 selectedColumnIndex As Integer,
                                                 selectionAnchorRowIndex As Integer,
                                                 selectionAnchorColumnIndex As Integer,
                                                 ByRef rowStart As Integer,
                                                 ByRef rowEnd As Integer,
                                                 ByRef columnStart As Integer,
                                                 ByRef columnEnd As Integer)
            Dim rowAnchor = If(selectionAnchorRowIndex >= 0, selectionAnchorRowIndex, selectedRowIndex)
            Dim rowFocus = selectedRowIndex
            rowStart = Math.Min(rowAnchor, rowFocus)
            rowEnd = Math.Max(rowAnchor, rowFocus)

            If rowStart < 0 OrElse rowEnd < 0 Then
                rowStart = -1
                rowEnd = -1
            End If

            ' Row mode ends here, so a column index passed by the caller never affects row-mode
            ' drawing.
            If selectionMode = DRAVOLIODataGridSelectionMode.Row Then
                columnStart = -1
                columnEnd = -1
                Return
            End If

            Dim columnAnchor = If(selectionAnchorColumnIndex >= 0, selectionAnchorColumnIndex, selectedColumnIndex)
            Dim columnFocus = selectedColumnIndex
            columnStart = Math.Min(columnAnchor, columnFocus)
            columnEnd = Math.Max(columnAnchor, columnFocus)

            If columnStart < 0 OrElse columnEnd < 0 Then
                columnStart = -1
                columnEnd = -1
            End If
        End Sub

        ''' <summary>
        ''' Inclusive on both ends; a negative start or inverted range contains no row.
        ''' </summary>
        Private Shared Function IsRowInsideSelection(rowIndex As Integer, rowStart As Integer, rowEnd As Integer) As Boolean
            If rowStart < 0 OrElse rowEnd < rowStart Then Return False
            Return rowIndex >= rowStart AndAlso rowIndex <= rowEnd
        End Function

        ''' <summary>
        ''' A cell is inside only when its row and its column both fall in their inclusive ranges; a
        ''' column range of -1, as in row mode, contains no cell.
        ''' </summary>
        Private Shared Function IsCellInsideSelection(rowIndex As Integer,
                                                      columnIndex As Integer,
                                                      rowStart As Integer,
                                                      rowEnd As Integer,
                                                      columnStart As Integer,
                                                      columnEnd As Integer) As Boolean
            If Not IsRowInsideSelection(rowIndex, rowStart, rowEnd) Then Return False
            If columnStart < 0 OrElse columnEnd < columnStart Then Return False
            Return columnIndex >= columnStart AndAlso columnIndex <= columnEnd
        End Function

        ''' <summary>
        ''' Shrinks the rect by the ring inset on every side before stroking, so the ring is drawn
        ''' within the cell; a rect 2px or less in either direction, or a missing paint, draws
        ''' nothing.
        ''' </summary>
        Private Shared Sub DrawFocusRing(canvas As SKCanvas,
                                         paint As SKPaint,
                                         rect As SKRect,
                                         dpi As Single)
            If canvas Is Nothing OrElse paint Is Nothing OrElse rect.Width <= 2 OrElse rect.Height <= 2 Then Return

            Dim inset = DataGridTokens.ToPx(DataGridTokens.FocusRingInsetDip, dpi)
            Dim ringRect = rect
            ringRect.Inflate(-inset, -inset)
            canvas.DrawRect(ringRect, paint)
        End Sub

        ''' <summary>
        ''' Draws a centered card with a thin accent strip on its left, a title line from text and a
        ''' hint line below it chosen by ResolveEmptyStateBody. The card is the rect minus margins,
        ''' no wider than the max-width token and no taller than 88 DIP (44 DIP twice).
        ''' </summary>
        Friend Shared Sub DrawEmptyState(canvas As SKCanvas,
                                         ctx As JalriRexContext,
                                         rect As SKRect,
                                         text As String)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse rect.Width <= 0 OrElse rect.Height <= 0 Then Return

            Dim dpi = SafeDpi(ctx)
            Dim theme = ctx.Theme
            Dim frameSurface = If(theme IsNot Nothing, DRAVOLIOAppThemeContracts.Families(theme).FrameSurface, Nothing)
            Dim accentColor = If(frameSurface IsNot Nothing,
                                 frameSurface.BorderAccent,
                                 New SKColor(70S, 128S, 220S, 255S))
            Dim cardFill = If(frameSurface IsNot Nothing,
                              frameSurface.SurfaceTop,
                              New SKColor(255S, 255S, 255S, 255S)).WithAlpha(DataGridTokens.EmptyStateCardFillAlpha)
            Dim cardBorder = If(frameSurface IsNot Nothing,
                                frameSurface.BorderHairline,
                                New SKColor(190S, 200S, 214S, 160S)).WithAlpha(DataGridTokens.EmptyStateCardBorderAlpha)
            Dim titleColor = ResolveTextColor(theme, False)
            Dim bodyColor = ResolveTextColor(theme, True)
            ' A Nothing title is drawn as empty and gives the default hint.
            Dim title = If(text, String.Empty)
            Dim body = ResolveEmptyStateBody(title)
            Dim margin = DataGridTokens.ToPx(DataGridTokens.EmptyStateCardInsetDip, dpi)
            Dim maxContentWidth = DataGridTokens.ToPx(DataGridTokens.EmptyStateCardMaxWidthDip, dpi)
            ' Width is the rect minus margins, at least 1px, at most the max width; a 400px rect
            ' with 16px margins and a 320px max gives 320, centered with 40px on each side.
            Dim cardWidth = Math.Min(Math.Max(1.0F, rect.Width - margin * 2.0F), maxContentWidth)
            Dim cardHeight = Math.Min(Math.Max(1.0F, rect.Height - margin * 2.0F), DataGridTokens.ToPx(44.0F, dpi) * 2.0F)
            Dim cardLeft = rect.Left + (rect.Width - cardWidth) * 0.5F
            Dim cardTop = rect.Top + (rect.Height - cardHeight) * 0.5F
            Dim cardRect As New SKRect(cardLeft, cardTop, cardLeft + cardWidth, cardTop + cardHeight)
            Dim radius = DataGridTokens.ToPx(DataGridTokens.EmptyStateCardCornerRadiusDip, dpi)

            ' The clip keeps the card inside rect when the rect is smaller than the card's 1px
            ' minimum size; RestoreToCount in Finally undoes it.
            Dim saved = canvas.Save()
            Try
                canvas.ClipRect(rect, SKClipOperation.Intersect, True)

                Using fillPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Color = cardFill,
                    .Style = SKPaintStyle.Fill}
                    canvas.DrawRoundRect(cardRect, radius, radius, fillPaint)
                End Using

                Using borderPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Color = cardBorder,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(1.0F, dpi))}
                    canvas.DrawRoundRect(cardRect, radius, radius, borderPaint)
                End Using

                ' The accent strip is 3 DIP wide, floored at 1px, on the card's left edge with a
                ' fixed alpha of 72.
                Dim accentWidth = Math.Max(1.0F, DataGridTokens.ToPx(3.0F, dpi))
                Using accentPaint As New SKPaint() With {
                    .IsAntialias = False,
                    .Color = WithAlpha(accentColor, 72),
                    .Style = SKPaintStyle.Fill}
                    canvas.DrawRect(New SKRect(cardRect.Left, cardRect.Top, cardRect.Left + accentWidth, cardRect.Bottom), accentPaint)
                End Using

                Dim textInset = DataGridTokens.ToPx(DataGridTokens.EmptyStateHorizontalInsetDip, dpi)
                ' The title fills from the top inset down to 52 percent of the card height, and
                ' the hint fills the rest down to the bottom inset.
                Dim titleRect As New SKRect(cardRect.Left + textInset,
                                             cardRect.Top + DataGridTokens.ToPx(DataGridTokens.EmptyStateVerticalInsetDip, dpi),
                                             cardRect.Right - textInset,
                                             cardRect.Top + cardRect.Height * 0.52F)
                Dim bodyRect As New SKRect(titleRect.Left,
                                           titleRect.Bottom,
                                           titleRect.Right,
                                           cardRect.Bottom - DataGridTokens.ToPx(DataGridTokens.EmptyStateVerticalInsetDip, dpi))
                ZenleNor.Values.TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    title,
                    titleRect,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
                    titleColor,
                    ZenleNor.Values.TypographyTextPrimitives.TextAlign.Center,
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
                ZenleNor.Values.TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    body,
                    bodyRect,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                    bodyColor,
                    ZenleNor.Values.TypographyTextPrimitives.TextAlign.Center,
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
            Finally
                canvas.RestoreToCount(saved)
            End Try
        End Sub

        ''' <summary>
        ''' Chooses the hint by case-insensitive substring tests in order: "matching" first, then
        ''' "column", else a default. A title containing both words gets the filter hint, and an
        ''' empty title gets the default.
        ''' </summary>
        Private Shared Function ResolveEmptyStateBody(title As String) As String
            Dim text = If(title, String.Empty)
            If text.IndexOf("matching", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return "Clear or change the filter"
            End If
            If text.IndexOf("column", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return "Define columns before adding rows"
            End If
            Return "Add rows to display data"
        End Function

        ''' <summary>
        ''' Draws flat accent strips 8 DIP wide, floored at 1px, marking hidden content on either
        ''' side. The left strip starts after the pinned width so it marks the scrolled edge rather
        ''' than the pinned columns: with a rect from 0 to 500 and a pinned width of 120, the strips
        ''' cover 120 to 128 and 492 to 500.
        ''' </summary>
        Private Shared Sub DrawHorizontalOverflowFades(canvas As SKCanvas,
                                                       rect As SKRect,
                                                       accent As SKColor,
                                                       showBefore As Boolean,
                                                       showAfter As Boolean,
                                                       dpi As Single,
                                                       Optional pinnedWidthPx As Single = 0.0F)
            If canvas Is Nothing OrElse rect.Width <= 2 OrElse rect.Height <= 2 Then Return
            ' Nothing is drawn when neither side overflows.
            If Not showBefore AndAlso Not showAfter Then Return

            Dim fadeWidth = Math.Max(1.0F, DataGridTokens.ToPx(8.0F, dpi))
            ' The pinned width is treated as at least zero and the start is clamped into the rect,
            ' so a pinned width wider than the band suppresses the left strip.
            Dim unpinnedLeft = Math.Max(rect.Left, Math.Min(rect.Right, rect.Left + Math.Max(0.0F, pinnedWidthPx)))
            Using fadePaint As New SKPaint() With {
                .IsAntialias = False,
                .Color = accent.WithAlpha(DataGridTokens.HorizontalOverflowFadeAlpha),
                .Style = SKPaintStyle.Fill}
                If showBefore AndAlso unpinnedLeft < rect.Right Then
                    canvas.DrawRect(New SKRect(unpinnedLeft, rect.Top, Math.Min(rect.Right, unpinnedLeft + fadeWidth), rect.Bottom), fadePaint)
                End If

                ' The right strip is clamped to the rect's left edge, so in a band narrower than
                ' the strip it covers the whole band.
                If showAfter Then
                    canvas.DrawRect(New SKRect(Math.Max(rect.Left, rect.Right - fadeWidth), rect.Top, rect.Right, rect.Bottom), fadePaint)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Pools the paints for one DrawRows pass so helpers recolor them instead of allocating per
        ''' cell. Only GridLine and FocusRing get their color and stroke at construction; every
        ''' other paint has only style and antialiasing, and each helper sets its color and, for
        ''' strokes, width before drawing, which any new helper must do as well.
        ''' </summary>
        Private NotInheritable Class DataGridCellPaintSet
            Implements IDisposable

            Friend ReadOnly RowFill As SKPaint
            Friend ReadOnly GridLine As SKPaint
            Friend ReadOnly FocusRing As SKPaint
            Friend ReadOnly ReadOnlyCellFill As SKPaint
            Friend ReadOnly BooleanChipFill As SKPaint
            Friend ReadOnly BooleanChipBorder As SKPaint
            Friend ReadOnly ModifiedRowFill As SKPaint
            Friend ReadOnly ModifiedCellStroke As SKPaint
            Friend ReadOnly EditSurfaceFill As SKPaint
            Friend ReadOnly EditSurfaceBorder As SKPaint
            Friend ReadOnly EditSelectionFill As SKPaint
            Friend ReadOnly EditCaretStroke As SKPaint

            ''' <summary>
            ''' DPI fixes the grid line and focus ring stroke widths for the whole pass, both
            ''' floored at 1px.
            ''' </summary>
            Friend Sub New(separator As SKColor, accent As SKColor, dpi As Single)
                RowFill = New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Fill}
                GridLine = New SKPaint() With {
                    .IsAntialias = False,
                    .Color = separator,
                    .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.GridLineStrokeDip, dpi))}
                FocusRing = New SKPaint() With {
                    .IsAntialias = True,
                    .Color = WithAlpha(accent, DataGridTokens.FocusRingAlpha),
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, DataGridTokens.ToPx(DataGridTokens.FocusRingStrokeDip, dpi))}
                ReadOnlyCellFill = New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Fill}
                BooleanChipFill = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                BooleanChipBorder = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke}
                ModifiedRowFill = New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Fill}
                ModifiedCellStroke = New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Stroke}
                EditSurfaceFill = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                EditSurfaceBorder = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke}
                EditSelectionFill = New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Fill}
                EditCaretStroke = New SKPaint() With {.IsAntialias = False, .Style = SKPaintStyle.Stroke}
            End Sub

            ''' <summary>
            ''' Private, so the paints are released only through IDisposable, as the Using block in
            ''' DrawRows does once the rows and overlays are drawn.
            ''' </summary>
            Private Sub Dispose() Implements IDisposable.Dispose
                RowFill.Dispose()
                GridLine.Dispose()
                FocusRing.Dispose()
                ReadOnlyCellFill.Dispose()
                BooleanChipFill.Dispose()
                BooleanChipBorder.Dispose()
                ModifiedRowFill.Dispose()
                ModifiedCellStroke.Dispose()
                EditSurfaceFill.Dispose()
                EditSurfaceBorder.Dispose()
                EditSelectionFill.Dispose()
                EditCaretStroke.Dispose()
            End Sub
        End Class
    End Class
End Namespace
