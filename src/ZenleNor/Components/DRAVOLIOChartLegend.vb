' Implements a scrollable, selectable chart legend: callers add keyed items, each with a label,
' optional value text and colour, and the control paints them as rows with a colour swatch,
' optional value text and an optional value bar. Render rebuilds the list of row hit rectangles
' and stores the content rectangle on every paint, and the mouse and wheel handlers test against
' that stored geometry, so input matches what was last drawn. Selection, hover, pressed and
' top-row indexes are shared state. Mouse, keyboard and API calls all route selection through
' SetSelectedIndex, which keeps the selected row in view and raises SelectedItemChanged only on a
' real change. Measured size is fixed and does not depend on the items.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.General
Imports ZenleNor.Composition
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components

    ''' <summary>
    ''' Readable legend/key surface for chart/widget adapters.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOChartLegend
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once, when the class is first used, and passed to the card surface painter on
        ''' every render.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOChartLegend))

        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Items in insertion order; list positions are the indexes used for selection, hover,
        ''' pressed and scrolling.
        ''' </summary>
        Private ReadOnly _items As New List(Of LegendItemState)()
        ''' <summary>
        ''' Row rectangles from the last paint, one per visible row. Only rows drawn last time can
        ''' be hovered or clicked.
        ''' </summary>
        Private ReadOnly _hits As New List(Of LegendItemHit)()

        Private _title As String = "Chart legend"
        ''' <summary>
        ''' -1 means nothing is selected. The first AddItem sets it to 0, and ClearItems resets it
        ''' to -1.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' Index of the first item shown in the viewport. It changes through the wheel, through
        ''' selection via EnsureVisibleIndex, and through clamping in NormalizeViewState.
        ''' </summary>
        Private _topIndex As Integer
        ''' <summary>
        ''' Rows that fit in the viewport as of the last paint. It starts at 5, so scrolling checks
        ''' and EnsureVisibleIndex have a value to use before the first render.
        ''' </summary>
        Private _lastVisibleCount As Integer = 5
        ''' <summary>
        ''' Padded, snapped content area from the last paint. Mouse-down and wheel checks use it to
        ''' decide whether a point lies inside the legend.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty

        Public Sub New()
            MyBase.New()
        End Sub

        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOChartLegend
            ' Writes the normalised title straight into the field, which skips the Title setter's
            ' layout refresh and invalidation; that is harmless on a new instance.
            Return New DRAVOLIOChartLegend() With {._title = DRAVOLIOChartLegendPolicy.NormalizeTitle(title)}
        End Function

        Public Event LegendChanged As EventHandler
        Public Event SelectedItemChanged As EventHandler

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOChartLegendPolicy.NormalizeTitle(value)
                ' An ordinal match after normalisation makes the setter a no-op, so no layout
                ' refresh or repaint is requested.
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Exit Property
                _title = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOChartLegend.Title")
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        Public ReadOnly Property SelectedItemKey As String
            Get
                ' Also returns empty while the index is out of range, for example before the first
                ' paint clamps it.
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then Return String.Empty
                Return _items(_selectedIndex).Key
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                Return DRAVOLIOChartLegendPolicy.BuildSummary(ItemCount, _selectedIndex)
            End Get
        End Property

        Public Function GetItemKeys() As IReadOnlyList(Of String)
            ' Copies the keys into a new list, so the returned read-only view is a snapshot that
            ' later AddItem or ClearItems calls do not change.
            Dim keys As New List(Of String)()
            For Each item In _items
                keys.Add(item.Key)
            Next
            Return New ReadOnlyCollection(Of String)(keys)
        End Function

        Public Function AddItem(itemKey As String,
                                label As String,
                                Optional valueText As String = Nothing,
                                Optional colorArgb As UInteger = 0UI) As DRAVOLIOChartLegend
            ' At 80 items, further additions are ignored silently and the instance is still
            ' returned for chaining.
            If _items.Count >= 80 Then Return Me

            ' The current count plus one goes to NormalizeKey along with the key. A duplicate of
            ' an existing normalised key is dropped without error.
            Dim normalizedKey = DRAVOLIOChartLegendPolicy.NormalizeKey(itemKey, "legend", _items.Count + 1)
            If FindItemIndex(normalizedKey) >= 0 Then Return Me

            _items.Add(New LegendItemState(
                normalizedKey,
                DRAVOLIOChartLegendPolicy.NormalizeLabel(label),
                DRAVOLIOChartLegendPolicy.NormalizeValueText(valueText),
                colorArgb))
            ' The first item becomes selected, but no SelectedItemChanged is raised for it; only
            ' LegendChanged fires below.
            If _selectedIndex < 0 Then _selectedIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOChartLegend.AddItem")
            InvalidateVisual()
            RaiseLegendChangedSafe()
            Return Me
        End Function

        Public Function ClearItems() As DRAVOLIOChartLegend
            ' Clearing an already empty legend raises no events.
            If _items.Count = 0 Then Return Me

            _items.Clear()
            _hits.Clear()
            _selectedIndex = -1
            _hoverIndex = -1
            _pressedIndex = -1
            _topIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOChartLegend.ClearItems")
            InvalidateVisual()
            RaiseLegendChangedSafe()
            ' Raised even though nothing stays selected, so listeners learn that the previous
            ' selection is gone.
            RaiseSelectedItemChangedSafe()
            Return Me
        End Function

        Public Function SelectItem(itemKey As String) As Boolean
            ' The key is normalised the same way as in AddItem before the ordinal comparison, so
            ' raw and normalised forms find the same item.
            Dim index = FindItemIndex(itemKey)
            If index < 0 Then Return False
            SetSelectedIndex(index, shouldRaiseSelectionEvent:=True)
            Return True
        End Function

        Public Function MovePrevious() As DRAVOLIOChartLegend
            ' The index one step back is handed to SetSelectedIndex, which clamps it through
            ' ClampIndex. With no items this does nothing.
            If _items.Count > 0 Then SetSelectedIndex(_selectedIndex - 1, shouldRaiseSelectionEvent:=True)
            Return Me
        End Function

        Public Function MoveNext() As DRAVOLIOChartLegend
            If _items.Count > 0 Then SetSelectedIndex(_selectedIndex + 1, shouldRaiseSelectionEvent:=True)
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIOChartLegend
            Title = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOChartLegend
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Both layout queries run the full intrinsic measure and keep only the part they need.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' With no layout context, a default size context comes from EnsureContext.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Sizes are constants and ignore title and item count: preferred 420×300, minimum
            ' 180×120, maximum 680 wide with unbounded height, plus a 16-unit inset on every side.
            ' The resolver combines them with the caller's size intent.
            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(420.0F, 300.0F),
                New SKSize(180.0F, 120.0F),
                New SKSize(680.0F, Single.PositiveInfinity),
                intent,
                resolvedContext,
                True,
                True,
                New DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            ' Rectangles of one pixel or less are skipped, both before and after snapping, because
            ' nothing readable fits.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Exit Sub

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim bounds = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Exit Sub

            ' The responsive profile uses the theme, the snapped bounds and the size intent to
            ' pick a layout plan. The plan supplies every padding, row and visibility setting used
            ' below.
            Dim profile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIOChartLegendLayoutPlan.Thresholds)
            Dim plan = DRAVOLIOChartLegendLayoutPlan.Create(profile)

            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            ' Stored, not just used locally, because mouse-down and wheel handling test points
            ' against it between paints.
            _contentRect = PixelSnap.SnapRect(Inset(bounds, plan.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Exit Sub

            ' Cleared here so that only rows drawn in this pass can be hit. DrawLegendRow adds
            ' each row again as it paints it.
            _hits.Clear()
            Dim isRtl = DRAVOLIOChartLegendPolicy.ResolveRightToLeft()
            Dim accent = DRAVOLIOChartLegendPolicy.ResolveAccentColor(ctx)

            ' Header and footer take fixed strips at the top and bottom, and DrawItems fits rows
            ' into the space left between them.
            DrawHeader(canvas, ctx, _contentRect, plan, isRtl)
            DrawItems(canvas, ctx, _contentRect, plan, accent, isRtl)
            DrawFooter(canvas, ctx, _contentRect, plan, isRtl)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               content As SKRect,
                               plan As DRAVOLIOChartLegendLayoutPlan,
                               isRtl As Boolean)
            If Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 0.0F Then Exit Sub

            Dim header = New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            ' With a summary, the title gets 58% of the header width. For a 300 px header that is
            ' 174 px, and the summary starts 6 px × dpi beyond the title's inner edge.
            Dim titleWidth = If(plan.ShowSummary, Math.Max(1.0F, header.Width * 0.58F), header.Width)
            ' In right-to-left layout the title is anchored to the right edge and the summary
            ' fills the remaining space on the left.
            Dim titleRect = If(isRtl,
                New SKRect(header.Right - titleWidth, header.Top, header.Right, header.Bottom),
                New SKRect(header.Left, header.Top, header.Left + titleWidth, header.Bottom))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOChartLegendPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))

            If plan.ShowSummary Then
                Dim summaryRect = If(isRtl,
                    New SKRect(header.Left, header.Top, titleRect.Left - 6.0F * plan.Dpi, header.Bottom),
                    New SKRect(titleRect.Right + 6.0F * plan.Dpi, header.Top, header.Right, header.Bottom))
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, summaryRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOChartLegendPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right))
            End If
        End Sub

        Private Sub DrawItems(canvas As SKCanvas,
                              ctx As JalriRexContext,
                              content As SKRect,
                              plan As DRAVOLIOChartLegendLayoutPlan,
                              accent As SKColor,
                              isRtl As Boolean)
            ' The viewport starts below the header and ends above the footer. A gap of 8 px × dpi,
            ' scaled by the profile's GapScale, is kept on each side.
            Dim top = content.Top + plan.HeaderHeightPx + 8.0F * plan.Dpi * plan.ResponsiveProfile.GapScale
            Dim bottom = content.Bottom - plan.FooterHeightPx - 8.0F * plan.Dpi * plan.ResponsiveProfile.GapScale
            Dim itemViewport = New SKRect(content.Left, top, content.Right, bottom)
            If itemViewport.Width <= 1.0F OrElse itemViewport.Height <= 1.0F Then Exit Sub

            ' An empty legend shows a placeholder line, and no hit rectangles are added.
            If _items.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No legend items yet", itemViewport, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Caption, DRAVOLIOChartLegendPolicy.ResolveMutedTextColor(ctx).WithAlpha(ChartLegendTokens.EmptyTextAlpha), TypographyTextPrimitives.TextAlign.Center, False)
                Exit Sub
            End If

            ' Clamps selection and top row against the current count before the loop uses them as
            ' indexes.
            NormalizeViewState()
            Dim rowHeight = plan.RowHeightPx
            Dim rowGap = plan.RowGapPx
            ' Rows that fit, counting one gap fewer than rows. For example, a height of 200, rows
            ' of 36 and gaps of 4 give floor(204 / 40) = 5. At least one row is always allowed.
            Dim maxRows = Math.Max(1, CInt(Math.Floor((itemViewport.Height + rowGap) / Math.Max(1.0F, rowHeight + rowGap))))
            Dim previousVisibleCount = _lastVisibleCount
            ' The plan's MaxVisibleItems caps the count. Wheel and keyboard handling read the
            ' stored value until the next paint.
            _lastVisibleCount = Math.Min(plan.MaxVisibleItems, maxRows)
            ' Only a changed visible count brings the selection back into view, so a wheel scroll
            ' past the selection is kept.
            If _lastVisibleCount <> previousVisibleCount Then _topIndex = DRAVOLIOChartLegendPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _items.Count, _lastVisibleCount)

            ' Draws at most the visible count, and fewer at the end of the list. With 12 items, 5
            ' visible and a top of 10, only rows 10 and 11 are drawn.
            For visualIndex = 0 To Math.Min(_lastVisibleCount, _items.Count - _topIndex) - 1
                Dim itemIndex = _topIndex + visualIndex
                Dim rowTop = itemViewport.Top + visualIndex * (rowHeight + rowGap)
                Dim rowRect = PixelSnap.SnapRect(New SKRect(itemViewport.Left, rowTop, itemViewport.Right, rowTop + rowHeight), plan.Dpi)
                DrawLegendRow(canvas, ctx, rowRect, itemIndex, plan, accent, isRtl)
            Next
        End Sub

        Private Sub DrawLegendRow(canvas As SKCanvas,
                                  ctx As JalriRexContext,
                                  rect As SKRect,
                                  index As Integer,
                                  plan As DRAVOLIOChartLegendLayoutPlan,
                                  accent As SKColor,
                                  isRtl As Boolean)
            Dim isSelected = index = _selectedIndex
            Dim isHover = index = _hoverIndex
            Dim isPressed = index = _pressedIndex

            ' Pressed wins over hover, hover over selected, and selected over the default, because
            ' each later test overwrites the fill.
            Dim fill = accent.WithAlpha(ChartLegendTokens.RowFillAlpha)
            If isSelected Then fill = accent.WithAlpha(ChartLegendTokens.RowSelectedAlpha)
            If isHover Then fill = accent.WithAlpha(ChartLegendTokens.RowHoverAlpha)
            If isPressed Then fill = accent.WithAlpha(ChartLegendTokens.RowPressedAlpha)
            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = fill
            }
                canvas.DrawRoundRect(rect, plan.RowRadiusPx, plan.RowRadiusPx, p)
            End Using

            ' The selected row also gets an outline on top of its fill. Stroke width is at least
            ' one pixel.
            If isSelected Then
                Using p As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                    .Color = accent.WithAlpha(ChartLegendTokens.RowSelectedStrokeAlpha)
                }
                    canvas.DrawRoundRect(rect, plan.RowRadiusPx, plan.RowRadiusPx, p)
                End Using
            End If

            Dim item = _items(index)
            Dim swatchInset = plan.RowPaddingPx
            Dim swatchSize = plan.SwatchSizePx
            Dim swatchTop = rect.MidY - swatchSize / 2.0F
            ' The swatch sits RowPaddingPx inside the leading edge, which is the right edge in
            ' right-to-left layout, and is centred vertically in the row.
            Dim swatchRect = If(isRtl,
                New SKRect(rect.Right - swatchInset - swatchSize, swatchTop, rect.Right - swatchInset, swatchTop + swatchSize),
                New SKRect(rect.Left + swatchInset, swatchTop, rect.Left + swatchInset + swatchSize, swatchTop + swatchSize))
            ' The index and accent are passed along with the item's stored colour, including the
            ' default 0, for ResolveSwatchColor to pick the swatch colour.
            Dim swatchColor = DRAVOLIOChartLegendPolicy.ResolveSwatchColor(item.ColorArgb, index, accent)
            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = swatchColor.WithAlpha(230)
            }
                canvas.DrawRoundRect(swatchRect, plan.SwatchRadiusPx, plan.SwatchRadiusPx, p)
            End Using
            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                .Color = swatchColor.WithAlpha(ChartLegendTokens.SwatchStrokeAlpha)
            }
                canvas.DrawRoundRect(swatchRect, plan.SwatchRadiusPx, plan.SwatchRadiusPx, p)
            End Using

            If isSelected Then
                Using p As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                    .Color = swatchColor.WithAlpha(220)
                }
                    ' A negative inset grows the rectangle, drawing a ring 3 px × dpi outside the
                    ' swatch. The corner radius grows by the same amount to stay concentric.
                    canvas.DrawRoundRect(Inset(swatchRect, -3.0F * plan.Dpi), plan.SwatchRadiusPx + 3.0F * plan.Dpi, plan.SwatchRadiusPx + 3.0F * plan.Dpi, p)
                End Using
            End If

            ' A value column is reserved only when the plan shows values and the item has value
            ' text; otherwise the label takes the full width.
            Dim valueWidth = If(plan.ShowValues AndAlso item.ValueText.Length > 0, plan.ValueWidthPx, 0.0F)
            Dim labelRight As Single
            Dim labelLeft As Single
            Dim valueRect = SKRect.Empty
            ' Example, left to right: with a row from 0 to 300, padding 10, swatch 12 and value
            ' width 80, the swatch spans 10–22, the label 32–210 and the value 210–290.
            ' Right-to-left mirrors this.
            If isRtl Then
                labelRight = swatchRect.Left - swatchInset
                labelLeft = rect.Left + swatchInset + valueWidth
                If valueWidth > 0.0F Then valueRect = New SKRect(rect.Left + swatchInset, rect.Top, rect.Left + swatchInset + valueWidth, rect.Bottom)
            Else
                labelLeft = swatchRect.Right + swatchInset
                labelRight = rect.Right - swatchInset - valueWidth
                If valueWidth > 0.0F Then valueRect = New SKRect(rect.Right - swatchInset - valueWidth, rect.Top, rect.Right - swatchInset, rect.Bottom)
            End If

            ' The right edge is kept at least 1 px past the left, so a narrow row still produces a
            ' valid label rectangle.
            Dim labelRect = New SKRect(labelLeft, rect.Top, Math.Max(labelLeft + 1.0F, labelRight), rect.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Label, labelRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOChartLegendPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
            If Not valueRect.IsEmpty Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.ValueText, valueRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOChartLegendPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right))
            End If

            If plan.ShowValueBars Then
                DrawLegendValueBar(canvas, rect, swatchColor, item.ValueText, plan, isRtl)
            End If

            ' Added after painting, in drawing order. HitTest returns the first match, so an
            ' overlap would go to the earlier row.
            _hits.Add(New LegendItemHit(index, rect))
        End Sub

        Private Sub DrawLegendValueBar(canvas As SKCanvas,
                                       row As SKRect,
                                       swatchColor As SKColor,
                                       valueText As String,
                                       plan As DRAVOLIOChartLegendLayoutPlan,
                                       isRtl As Boolean)
            Dim valueRatio = ResolveLegendValueRatio(valueText)
            ' Text that yields no usable number draws no bar.
            If valueRatio <= 0.0F Then Exit Sub

            ' The track is 28% of the row width, capped at 96 px × dpi. A 300 px row at dpi 1
            ' gives 84 px. It sits 8 px × dpi above the row bottom, 10 px × dpi from the trailing
            ' edge.
            Dim barWidth = Math.Min(row.Width * 0.28F, 96.0F * plan.Dpi)
            Dim barHeight = 3.0F * plan.Dpi
            Dim x = If(isRtl, row.Left + 10.0F * plan.Dpi, row.Right - 10.0F * plan.Dpi - barWidth)
            Dim y = row.Bottom - 8.0F * plan.Dpi
            Dim track = New SKRect(x, y, x + barWidth, y + barHeight)
            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = swatchColor.WithAlpha(34)
            }
                canvas.DrawRoundRect(track, barHeight * 0.5F, barHeight * 0.5F, p)
            End Using

            ' In right-to-left layout the fill grows from the track's right end.
            Dim fill = If(isRtl,
                New SKRect(track.Right - track.Width * valueRatio, track.Top, track.Right, track.Bottom),
                New SKRect(track.Left, track.Top, track.Left + track.Width * valueRatio, track.Bottom))
            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = swatchColor.WithAlpha(180)
            }
                canvas.DrawRoundRect(fill, barHeight * 0.5F, barHeight * 0.5F, p)
            End Using
        End Sub

        Private Shared Function ResolveLegendValueRatio(valueText As String) As Single
            If String.IsNullOrWhiteSpace(valueText) Then Return 0.0F

            ' Keeps only digits, dots and commas, so "42%" becomes "42" and "-20" becomes "20"
            ' because the sign is dropped.
            Dim numeric = New String(valueText.Where(Function(ch) Char.IsDigit(ch) OrElse ch = "."c OrElse ch = ","c).ToArray())
            If numeric.Length = 0 Then Return 0.0F

            Dim parsed As Single
            ' Commas become dots before an invariant-culture parse, so "1,234" is read as 1.234.
            ' Text like "1.2.3" fails to parse and gives 0.
            If Not Single.TryParse(numeric.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, parsed) Then Return 0.0F
            ' Values above 100 are capped at 100 before scaling, so "150" and "200" both give a
            ' ratio of 1 and a full bar.
            If parsed > 100.0F Then parsed = 100.0F
            ' Results below 0.08 are raised to 0.08, so any parsed value shows a sliver. "0" and
            ' "3.5" both give 0.08, while "42" gives 0.42.
            Return Math.Max(0.08F, Math.Min(1.0F, parsed / 100.0F))
        End Function

        Private Sub DrawFooter(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               content As SKRect,
                               plan As DRAVOLIOChartLegendLayoutPlan,
                               isRtl As Boolean)
            If Not plan.ShowFooter OrElse plan.FooterHeightPx <= 0.0F Then Exit Sub

            Dim footerRect = New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Legend visual surface only • chart data and rendering stay outside this control", footerRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOChartLegendPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            ' Hover comes from the hit rectangles of the last paint. A repaint is requested only
            ' when the hovered row changes.
            Dim hit = HitTest(ptPx)
            Dim nextHover = If(hit Is Nothing, -1, hit.Index)
            If nextHover = _hoverIndex Then Exit Sub
            _hoverIndex = nextHover
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only this one button code is handled; every other button returns False.
            If button <> &H100000 Then Return False

            Dim hit = HitTest(ptPx)
            ' A press inside the content area but not on a row is still reported as handled. A
            ' press outside it is not.
            If hit Is Nothing Then Return _contentRect.Contains(ptPx.X, ptPx.Y)

            _pressedIndex = hit.Index
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> &H100000 Then Return False

            ' Pressed state is cleared before testing, so it never survives a release.
            Dim pressed = _pressedIndex
            _pressedIndex = -1
            Dim hit = HitTest(ptPx)
            ' A row is selected only when the release lands on the same row that was pressed;
            ' releasing elsewhere cancels the click.
            If hit IsNot Nothing AndAlso hit.Index = pressed Then
                SetSelectedIndex(hit.Index, shouldRaiseSelectionEvent:=True)
                Return True
            End If

            InvalidateVisual()
            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            _hoverIndex = -1
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Cancel and lost focus clear only the pressed row, while leaving also clears hover.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            ' The wheel is claimed only inside the last content rectangle, and only when there are
            ' more items than visible rows.
            Return Visible AndAlso Enabled AndAlso
                   _contentRect.Contains(ptPx.X, ptPx.Y) AndAlso
                   HasScrollableItemViewport()
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False
            ' The wheel is declined when the viewport is already at the end it would move toward.
            Return CanScrollItemViewport(delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
            If Not CanScrollItemViewport(delta) Then Exit Sub

            ' Each wheel event moves exactly one row, whatever the size of the delta. A negative
            ' delta scrolls toward later items, within the range 0 to ResolveItemViewportMaxTop.
            If delta < 0 Then
                _topIndex = Math.Min(ResolveItemViewportMaxTop(), _topIndex + 1)
            ElseIf delta > 0 Then
                _topIndex = Math.Max(0, _topIndex - 1)
            End If

            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If Not Enabled OrElse _items.Count = 0 Then Return False

            Select Case keyCode
                Case Keys.Left, Keys.Up
                    ' In right-to-left layout Left moves forward (+1), while Up always moves back.
                    ' Right and Down mirror this below.
                    SetSelectedIndex(_selectedIndex + If(DRAVOLIOChartLegendPolicy.ResolveRightToLeft() AndAlso keyCode = Keys.Left, 1, -1), shouldRaiseSelectionEvent:=True)
                    Return True
                Case Keys.Right, Keys.Down
                    SetSelectedIndex(_selectedIndex + If(DRAVOLIOChartLegendPolicy.ResolveRightToLeft() AndAlso keyCode = Keys.Right, -1, 1), shouldRaiseSelectionEvent:=True)
                    Return True
                Case Keys.Home
                    SetSelectedIndex(0, shouldRaiseSelectionEvent:=True)
                    Return True
                Case Keys.End
                    ' Jumps to the last item. The resulting top row comes from EnsureVisibleIndex
                    ' using the last painted visible count.
                    SetSelectedIndex(_items.Count - 1, shouldRaiseSelectionEvent:=True)
                    Return True
            End Select

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        ''' <summary>
        ''' Clicks do not take focus, but keyboard focus is accepted while the control is visible
        ''' and enabled.
        ''' </summary>
        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        Private Function HasScrollableItemViewport() As Boolean
            ' Compares against the visible count from the last paint, or the initial 5 before any
            ' paint.
            Return _items.Count > Math.Max(0, _lastVisibleCount)
        End Function

        Private Function ResolveItemViewportMaxTop() As Integer
            ' Largest useful top index, treating the visible count as at least 1. For example, 12
            ' items with 5 visible give 7.
            Return Math.Max(0, _items.Count - Math.Max(1, _lastVisibleCount))
        End Function

        Private Function CanScrollItemViewport(delta As Integer) As Boolean
            If Not HasScrollableItemViewport() Then Return False

            Dim maxTop = ResolveItemViewportMaxTop()
            If delta < 0 Then Return _topIndex < maxTop
            If delta > 0 Then Return _topIndex > 0
            Return False
        End Function

        Private Sub SetSelectedIndex(index As Integer,
                                     shouldRaiseSelectionEvent As Boolean)
            ' ClampIndex keeps the request within the item range. A negative result, as with no
            ' items, clears the selection without raising an event.
            Dim normalized = DRAVOLIOChartLegendPolicy.ClampIndex(index, _items.Count)
            If normalized < 0 Then
                _selectedIndex = -1
                Exit Sub
            End If

            Dim changed = normalized <> _selectedIndex
            _selectedIndex = normalized
            ' The top row is recomputed even when the selection is unchanged, passing the current
            ' top and the last visible count to EnsureVisibleIndex.
            _topIndex = DRAVOLIOChartLegendPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _items.Count, _lastVisibleCount)
            ' A repaint is requested on every call, but the event fires only when the index
            ' actually changed.
            InvalidateVisual()
            If changed Then
                If shouldRaiseSelectionEvent Then RaiseSelectedItemChangedSafe()
            End If
        End Sub

        Private Sub NormalizeViewState()
            If _items.Count = 0 Then
                _selectedIndex = -1
                _topIndex = 0
                Exit Sub
            End If

            _selectedIndex = DRAVOLIOChartLegendPolicy.ClampIndex(_selectedIndex, _items.Count)
            ' Uses the visible count from the previous paint, because DrawItems recomputes it only
            ' after this call.
            _topIndex = Math.Max(0, Math.Min(_topIndex, ResolveItemViewportMaxTop()))
        End Sub

        Private Function FindItemIndex(itemKey As String) As Integer
            ' Normalised with fixed arguments, then compared ordinally, so keys differing only in
            ' case are different items.
            Dim key = DRAVOLIOChartLegendPolicy.NormalizeKey(itemKey, "legend", 1)
            For i = 0 To _items.Count - 1
                If String.Equals(_items(i).Key, key, StringComparison.Ordinal) Then Return i
            Next
            Return -1
        End Function

        Private Overloads Function HitTest(point As SKPoint) As LegendItemHit
            For Each hit In _hits
                ' Uses the rectangles from the last paint, so rows scrolled out since then are not
                ' found until the next render.
                If hit.Rect.Contains(point.X, point.Y) Then Return hit
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' A negative amount expands the rectangle on all sides.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        Private Sub RaiseLegendChangedSafe()
            ' An exception from any handler is caught and handed to SwallowInputBoundary with a
            ' source label. It never reaches the caller, so the mutating method that raised the
            ' event still returns normally.
            Try
                RaiseEvent LegendChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOChartLegend.LegendChanged", "RaiseLegendChangedSafe",
                                                          "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\ChartLegend\DRAVOLIOChartLegend.vb", 612)
            End Try
        End Sub

        Private Sub RaiseSelectedItemChangedSafe()
            ' Same handling as RaiseLegendChangedSafe, for selection listeners.
            Try
                RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOChartLegend.SelectedItemChanged", "RaiseSelectedItemChangedSafe",
                                                          "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\ChartLegend\DRAVOLIOChartLegend.vb", 620)
            End Try
        End Sub

        Friend Function CreateChartLegendReadinessManifest() As DRAVOLIOChartLegendReadinessManifest
            ' Returns the default manifest; the legend's items and selection play no part in it.
            Return DRAVOLIOChartLegendReadinessManifest.CreateDefault()
        End Function

        ''' <summary>
        ''' Normalised item data, fixed once added. Changing an item means clearing and adding
        ''' again.
        ''' </summary>
        Private NotInheritable Class LegendItemState
            Friend Sub New(itemKey As String, label As String, valueText As String, colorArgb As UInteger)
                Me.Key = itemKey
                Me.Label = label
                Me.ValueText = valueText
                Me.ColorArgb = colorArgb
            End Sub

            Friend ReadOnly Property Key As String

            Friend ReadOnly Property Label As String

            Friend ReadOnly Property ValueText As String

            Friend ReadOnly Property ColorArgb As UInteger
        End Class

        ''' <summary>
        ''' Pairs an item index with the row rectangle it was drawn in during the last paint.
        ''' </summary>
        Private NotInheritable Class LegendItemHit
            Friend Sub New(index As Integer, rect As SKRect)
                Me.Index = index
                Me.Rect = rect
            End Sub

            Friend ReadOnly Property Index As Integer

            Friend ReadOnly Property Rect As SKRect
        End Class

    End Class

End Namespace
