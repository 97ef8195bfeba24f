' Draws a scrollable grid of dashboard cards and turns pointer, wheel and key input into selection
' and scrolling over those cards. Widgets live in a list, and a key-to-position dictionary is kept
' in step with it; selection, hover and pressed state are list positions, and _topIndex marks the
' first card of the visible window. Render places the cards, fills the hit list, and records the
' visible count and the column count. The wheel, keyboard and viewport checks then read those
' values, so input follows the last painted frame. Before the first render, the defaults of 12
' visible cards and 2 columns apply.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.General
Imports ZenleNor.Values
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' Visual dashboard grid component for ZenleNor. This component owns widget-card layout, selection,
    ''' hover/pressed states, wheel viewport scrolling, keyboard navigation, RTL support and accessibility
    ''' description. It does not own data retrieval, refresh scheduling, metric calculation, dashboards datasources
    ''' or domain-specific widget content.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODashboardGrid
        Inherits DRAVOLIOControlBase
        Implements Composition.IMASLayoutParticipant
        Implements Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and handed to the card-surface painter on every render.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODashboardGrid))
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Insertion order is display order, and positions in this list are the indices used by
        ''' selection, hover, pressed, _topIndex and the hit list. No member removes a single
        ''' widget, so positions stored in _widgetIndexByKey stay valid until ClearWidgets empties
        ''' both collections.
        ''' </summary>
        Private ReadOnly _widgets As New List(Of DashboardWidgetState)()
        ''' <summary>
        ''' Ordinal comparison, so keys that differ only in letter case are separate widgets.
        ''' </summary>
        Private ReadOnly _widgetIndexByKey As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ''' <summary>
        ''' Cleared in Render once the content area is large enough, then filled by DrawWidget with
        ''' the rectangle of each card actually painted. A card skipped for being too short
        ''' therefore cannot be hit-tested.
        ''' </summary>
        Private ReadOnly _hits As New List(Of DashboardWidgetHit)()

        Private _title As String = "Dashboard"
        ''' <summary>
        ''' -1 means no selection; the first AddWidget sets it to 0.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' First list position of the visible window. The wheel moves it directly, and
        ''' EnsureVisibleIndex recomputes it when the selection or the measured visible count
        ''' changes.
        ''' </summary>
        Private _topIndex As Integer
        ''' <summary>
        ''' Card capacity of the widget area from the last render. Paging, wheel limits and
        ''' scrollability all read it.
        ''' </summary>
        Private _lastVisibleCount As Integer = 12
        ''' <summary>
        ''' Column count from the last non-empty render, used as the Up and Down step.
        ''' </summary>
        Private _lastColumnCount As Integer = 2
        ''' <summary>
        ''' OnMouseDown uses this to claim left clicks that land in empty space inside the content
        ''' area.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Area between header and footer; the wheel is only wanted while the pointer is inside it.
        ''' </summary>
        Private _widgetsRect As SKRect = SKRect.Empty
        Private _lastDpi As Single = 1.0F

        ''' <summary>
        ''' Writes the normalized title straight into the field, so creation triggers no layout
        ''' refresh, repaint or event.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIODashboardGrid
            Return New DRAVOLIODashboardGrid() With {._title = DRAVOLIODashboardGridPolicy.NormalizeTitle(title)}
        End Function

        ''' <summary>
        ''' Raised after AddWidget really adds a widget and after every ClearWidgets call, even on
        ''' an already empty grid. A title change does not raise it.
        ''' </summary>
        Public Event DashboardGridChanged As EventHandler
        ''' <summary>
        ''' Raised only through SetSelectedIndex when the index really changes. The automatic
        ''' selection of the first added widget and the reset in ClearWidgets raise nothing.
        ''' </summary>
        Public Event SelectedWidgetChanged As EventHandler

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Normalizing before the comparison means that a value normalizing to the current
                ' title causes no refresh or repaint.
                Dim normalized As String = DRAVOLIODashboardGridPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _title = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIODashboardGrid.Title")
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return _widgets.Count
            End Get
        End Property

        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        Public ReadOnly Property SelectedWidgetKey As String
            Get
                ' Returns an empty string for -1 and for any index outside the list.
                If _selectedIndex < 0 OrElse _selectedIndex >= _widgets.Count Then
                    Return String.Empty
                End If

                Return _widgets(_selectedIndex).Key
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                ' Built from the widget count and selected position; it is shown at the far end of
                ' the header when the plan enables the summary.
                Return DRAVOLIODashboardGridPolicy.BuildSummary(ItemCount, _selectedIndex)
            End Get
        End Property

        Public Function GetWidgetKeys() As IReadOnlyList(Of String)
            ' Copies the keys into a new list, so callers get a snapshot in display order that
            ' later additions or clears do not change.
            Dim values As New List(Of String)()
            For Each item As DashboardWidgetState In _widgets
                values.Add(item.Key)
            Next

            Return New ReadOnlyCollection(Of String)(values)
        End Function

        ''' <summary>
        ''' Fluent add that silently does nothing when the grid already holds MaxWidgets widgets or
        ''' the normalized key already exists. Because it returns Me in every case, callers cannot
        ''' tell whether the widget was added. The fallback prefix and the 1-based position the
        ''' widget would take are passed to NormalizeKey.
        ''' </summary>
        Public Function AddWidget(widgetKey As String, title As String, valueText As String, Optional caption As String = Nothing, Optional spanColumns As Integer = 1, Optional spanRows As Integer = 1) As DRAVOLIODashboardGrid
            If _widgets.Count >= DashboardGridTokens.MaxWidgets Then
                Return Me
            End If

            Dim key As String = DRAVOLIODashboardGridPolicy.NormalizeKey(widgetKey, "widget", _widgets.Count + 1)
            If FindWidgetIndex(key) >= 0 Then
                Return Me
            End If

            ' The dictionary entry uses the current Count, which is exactly the index the widget
            ' gets from the Add on the next line, so the two collections stay in step.
            _widgetIndexByKey.Add(key, _widgets.Count)
            ' Spans are clamped to the token maxima here. DrawWidgets additionally caps the column
            ' span at the column count it resolves.
            _widgets.Add(New DashboardWidgetState(key, DRAVOLIODashboardGridPolicy.NormalizeWidgetTitle(title), DRAVOLIODashboardGridPolicy.NormalizeValue(valueText), DRAVOLIODashboardGridPolicy.NormalizeCaption(caption), DRAVOLIODashboardGridPolicy.ClampSpan(spanColumns, DashboardGridTokens.MaxSpanColumns), DRAVOLIODashboardGridPolicy.ClampSpan(spanRows, DashboardGridTokens.MaxSpanRows)))
            If _selectedIndex < 0 Then
                _selectedIndex = 0
            End If

            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIODashboardGrid.AddWidget")
            InvalidateVisual()
            RaiseDashboardGridChangedSafe()
            Return Me
        End Function

        Public Function ClearWidgets() As DRAVOLIODashboardGrid
            ' Every index field is reset together, so no hover, pressed, selected or top position
            ' can point past the now empty list.
            _widgets.Clear()
            _widgetIndexByKey.Clear()
            _hits.Clear()
            _selectedIndex = -1
            _hoverIndex = -1
            _pressedIndex = -1
            _topIndex = 0

            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIODashboardGrid.ClearWidgets")
            InvalidateVisual()
            RaiseDashboardGridChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Looks the key up with the same normalization policy. An unknown key returns False and
        ''' leaves the selection alone. A known key returns True even when it is already selected;
        ''' in that case no event fires.
        ''' </summary>
        Public Function SelectWidget(widgetKey As String) As Boolean
            Dim index As Integer = FindWidgetIndex(widgetKey)
            If index < 0 Then
                Return False
            End If

            SetSelectedIndex(index, True)
            Return True
        End Function

        ''' <summary>
        ''' Steps one list position through ClampIndex, independent of right-to-left layout.
        ''' </summary>
        Public Function MovePrevious() As DRAVOLIODashboardGrid
            MoveBy(-1)
            Return Me
        End Function

        Public Function MoveNext() As DRAVOLIODashboardGrid
            MoveBy(1)
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIODashboardGrid
            Me.Title = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIODashboardGrid
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' DesiredSize of the intrinsic measurement under the control's current SizeIntent.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Shared Function CreateSizeContext(context As Composition.DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing measure context falls back to whatever EnsureContext builds from Nothing.
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function


        ''' <summary>
        ''' The explicit interface members only delegate to the Friend methods, so both paths give
        ''' the same sizes.
        ''' </summary>
        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function


        ''' <summary>
        ''' The measurement feeds only fixed sizes and a uniform 16-unit inset to the resolver. The
        ''' widget count, spans and title do not affect the result.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Return DRAVOLIOSizeResolver.FromMeasured(New SKSize(760.0F, 520.0F), New SKSize(260.0F, 200.0F), New SKSize(1280.0F, Single.PositiveInfinity), intent, resolvedContext, True, True, New DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F), DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
        End Function


        Private Function IMASIntrinsicSizeContract_MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureIntrinsicSize(context, intent)
        End Function

        ''' <summary>
        ''' Order matters: snap bounds, build the responsive plan, paint the card surface, and only
        ''' then derive the content area. Header, widgets and footer follow, and the widget pass
        ''' refreshes the hit list and the visible and column counts used by input.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Nothing is drawn for a missing canvas or context, or for bounds of one pixel or less
            ' in either direction.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                Return
            End If

            Dim plan As DRAVOLIODashboardGridLayoutPlan = DRAVOLIODashboardGridLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIODashboardGridLayoutPlan.Thresholds))
            ' The surface is painted before the content-size check, so a control too small for
            ' content still shows its card background.
            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
            _contentRect = PixelSnap.SnapRect(Inset(bounds, plan.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then
                Return
            End If

            ' This is the only place the hit list is cleared. If the content area collapses above,
            ' the previous hits are kept.
            _hits.Clear()
            ' Direction comes from the policy rather than from the control, and OnKeyDown asks the
            ' same policy to swap Left and Right.
            Dim isRtl As Boolean = DRAVOLIODashboardGridPolicy.ResolveRightToLeft()
            Dim accent As SKColor = DRAVOLIODashboardGridPolicy.ResolveAccentColor(ctx)
            DrawHeader(canvas, ctx, _contentRect, plan, isRtl)
            DrawWidgets(canvas, ctx, _contentRect, plan, accent, isRtl)
            DrawFooter(canvas, ctx, _contentRect, plan, isRtl)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, plan As DRAVOLIODashboardGridLayoutPlan, isRtl As Boolean)
            If Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 0.0F Then
                Return
            End If

            ' Header strip of HeaderHeightPx at the top of the content area. The title spans its
            ' full width, and the summary is drawn over the trailing end.
            Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, headerRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIODashboardGridPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            If plan.ShowSummary Then
                ' The summary takes the smaller of 280 units and 48 percent of the header. Example
                ' at dpi 1 with a 400 px header: Min(280, 192) = 192 px, placed on the right, or
                ' on the left when right-to-left.
                Dim summaryWidth As Single = Math.Min(280.0F * plan.Dpi, headerRect.Width * 0.48F)
                Dim summaryRect As SKRect = If(isRtl, New SKRect(headerRect.Left, headerRect.Top, headerRect.Left + summaryWidth, headerRect.Bottom), New SKRect(headerRect.Right - summaryWidth, headerRect.Top, headerRect.Right, headerRect.Bottom))
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, summaryRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIODashboardGridPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right), False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If
        End Sub

        Private Sub DrawWidgets(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, plan As DRAVOLIODashboardGridLayoutPlan, accent As SKColor, isRtl As Boolean)
            ' The widget area starts below the header height plus one gap and ends above the
            ' footer height plus one gap. The heights are taken from the plan even when ShowHeader
            ' or ShowFooter is off.
            Dim top As Single = content.Top + plan.HeaderHeightPx + plan.CellGapPx
            Dim bottom As Single = content.Bottom - plan.FooterHeightPx - plan.CellGapPx
            _widgetsRect = PixelSnap.SnapRect(New SKRect(content.Left, top, content.Right, bottom), plan.Dpi)
            If _widgetsRect.Width <= 1.0F OrElse _widgetsRect.Height <= 1.0F Then
                Return
            End If

            ' The empty placeholder adds no hits and leaves _lastColumnCount and _lastVisibleCount
            ' unchanged.
            If _widgets.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No dashboard widgets yet", _widgetsRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIODashboardGridPolicy.ResolveMutedTextColor(ctx).WithAlpha(DashboardGridTokens.EmptyTextAlpha), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                Return
            End If

            Dim columns As Integer = plan.ResolveColumnCount(_widgetsRect.Width)
            _lastColumnCount = columns
            Dim gap As Single = plan.CellGapPx
            ' Columns share the width left after the gaps. Example: 500 px width, 2 columns, 12 px
            ' gap gives (500 - 12) / 2 = 244 px per cell.
            Dim cellWidth As Single = (_widgetsRect.Width - ((columns - 1) * gap)) / columns
            Dim cellHeight As Single = plan.CellHeightPx
            ' Counts whole rows, treating each row as a cell plus a trailing gap, so the last row
            ' needs no gap after it. Example: 400 px height, 120 px cells, 12 px gap gives
            ' Floor(412 / 132) = 3 rows, with a minimum of 1.
            Dim rows As Integer = Math.Max(1, CInt(Math.Floor((_widgetsRect.Height + gap) / (cellHeight + gap))))
            Dim previousVisibleCount As Integer = _lastVisibleCount
            ' This counts cards rather than cells, capped by MaxVisibleWidgets and rows times
            ' columns. Cards spanning several cells can therefore still run out of rows before the
            ' window ends.
            _lastVisibleCount = Math.Max(1, Math.Min(plan.MaxVisibleWidgets, rows * columns))
            ' The window is recomputed when the measured visible count changes, so a resize keeps
            ' the selected card in view.
            If _lastVisibleCount <> previousVisibleCount Then
                _topIndex = DRAVOLIODashboardGridPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _widgets.Count, _lastVisibleCount)
            End If

            ' Placement cursor in logical left-to-right columns. For each column, coveredUntilRow
            ' holds the first row that a taller card above no longer occupies.
            Dim occupiedColumn As Integer = 0
            Dim occupiedRow As Integer = 0
            Dim coveredUntilRow(columns - 1) As Integer
            Dim endIndex As Integer = Math.Min(_widgets.Count - 1, _topIndex + _lastVisibleCount - 1)
            For index As Integer = _topIndex To endIndex
                Dim item As DashboardWidgetState = _widgets(index)
                ' Capping the column span at the column count guarantees a card fits in an empty
                ' row, so the search loop below always ends.
                Dim spanColumns As Integer = Math.Min(item.SpanColumns, columns)
                ' A card that does not fit in the rest of the row wraps to a new row. The cells it
                ' skipped stay empty. Cells still covered by a taller card above are skipped too.
                Do
                    If occupiedColumn + spanColumns > columns Then
                        occupiedColumn = 0
                        occupiedRow += 1
                    End If

                    If Not IsSpanCovered(coveredUntilRow, occupiedColumn, spanColumns, occupiedRow) Then
                        Exit Do
                    End If

                    ' Shifts right one column at a time. Example with 3 columns: a card at row 0,
                    ' column 0 with SpanRows 2 sets coveredUntilRow(0) = 2, so a card reaching row
                    ' 1, column 0 moves on to column 1.
                    occupiedColumn += 1
                Loop

                ' Cards that would start below the last whole row are neither drawn nor
                ' hit-testable, even though they count toward the visible window.
                If occupiedRow >= rows Then
                    Exit For
                End If

                ' Right-to-left mirrors only the drawn column, while coverage stays in logical
                ' columns. Example: 3 columns with a card at logical column 0 and span 2 gives
                ' drawColumn 1, the two rightmost cells.
                Dim drawColumn As Integer = If(isRtl, columns - occupiedColumn - spanColumns, occupiedColumn)
                Dim left As Single = _widgetsRect.Left + (drawColumn * (cellWidth + gap))
                Dim cardTop As Single = _widgetsRect.Top + (occupiedRow * (cellHeight + gap))
                Dim width As Single = (spanColumns * cellWidth) + ((spanColumns - 1) * gap)
                ' A card spanning rows includes the gaps between them. Example: SpanRows 2, 120 px
                ' cells and a 12 px gap give 252 px, which is then clipped at the bottom of the
                ' widget area.
                Dim height As Single = (item.SpanRows * cellHeight) + ((item.SpanRows - 1) * gap)
                Dim rect As SKRect = PixelSnap.SnapRect(New SKRect(left, cardTop, Math.Min(_widgetsRect.Right, left + width), Math.Min(_widgetsRect.Bottom, cardTop + height)), plan.Dpi)
                ' Cards clipped to 8 units of height or less are skipped and get no hit entry, but
                ' their cells are still marked as covered below.
                If rect.Height > (8.0F * plan.Dpi) Then
                    DrawWidget(canvas, ctx, item, index, rect, plan, accent, isRtl)
                End If

                For column As Integer = occupiedColumn To occupiedColumn + spanColumns - 1
                    ' Marks the first row below this card, so later cards skip these columns until
                    ' that row.
                    coveredUntilRow(column) = occupiedRow + item.SpanRows
                Next

                ' Advances past the card and wraps to the next row once the cursor reaches the
                ' column count.
                occupiedColumn += spanColumns
                If occupiedColumn >= columns Then
                    occupiedColumn = 0
                    occupiedRow += 1
                End If
            Next
        End Sub

        ''' <summary>
        ''' The fill alpha is overwritten in sequence, so pressed beats hovered, hovered beats
        ''' selected, and selected beats the plain fill.
        ''' </summary>
        Private Sub DrawWidget(canvas As SKCanvas, ctx As JalriRexContext, item As DashboardWidgetState, index As Integer, rect As SKRect, plan As DRAVOLIODashboardGridLayoutPlan, accent As SKColor, isRtl As Boolean)
            Dim selected As Boolean = index = _selectedIndex
            Dim hovered As Boolean = index = _hoverIndex
            Dim pressed As Boolean = index = _pressedIndex
            Dim background As SKColor = accent.WithAlpha(DashboardGridTokens.WidgetFillAlpha)
            If selected Then
                background = accent.WithAlpha(DashboardGridTokens.WidgetSelectedAlpha)
            End If

            If hovered Then
                background = accent.WithAlpha(DashboardGridTokens.WidgetHoverAlpha)
            End If

            If pressed Then
                background = accent.WithAlpha(DashboardGridTokens.WidgetPressedAlpha)
            End If

            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = background}
                canvas.DrawRoundRect(rect, plan.WidgetRadiusPx, plan.WidgetRadiusPx, fill)
            End Using

            ' The stroke is never thinner than one pixel, whatever the dpi.
            Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, plan.Dpi), .Color = accent.WithAlpha(DashboardGridTokens.WidgetStrokeAlpha)}
                canvas.DrawRoundRect(rect, plan.WidgetRadiusPx, plan.WidgetRadiusPx, stroke)
            End Using

            If plan.ShowAccentRail Then
                DrawAccentRail(canvas, rect, plan, accent, isRtl)
            End If

            Dim content As SKRect = Inset(rect, plan.WidgetPaddingPx)
            Dim align As TypographyTextPrimitives.TextAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)
            ' Text stacks as a title band of 22 scaled units, a value band ending 36 scaled units
            ' below the title, and a caption filling the rest. Example at dpi 1 and scale 1: the
            ' title covers 0 to 22, the value 26 to 58, and the caption starts at 62 from the
            ' content top.
            Dim titleRect As New SKRect(content.Left, content.Top, content.Right, content.Top + (22.0F * plan.Dpi * plan.ResponsiveProfile.ContentScale))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Title, titleRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIODashboardGridPolicy.ResolveMutedTextColor(ctx), align, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            Dim valueRect As New SKRect(content.Left, titleRect.Bottom + (4.0F * plan.Dpi), content.Right, titleRect.Bottom + (36.0F * plan.Dpi * plan.ResponsiveProfile.ContentScale))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.ValueText, valueRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIODashboardGridPolicy.ResolvePrimaryTextColor(ctx), align, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            If plan.ShowCaption Then
                Dim captionRect As New SKRect(content.Left, valueRect.Bottom + (4.0F * plan.Dpi), content.Right, content.Bottom)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Caption, captionRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIODashboardGridPolicy.ResolveMutedTextColor(ctx), align, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If

            ' Hits are recorded in draw order, and HitTest returns the first rectangle containing
            ' the point.
            _hits.Add(New DashboardWidgetHit(index, rect))
        End Sub

        Private Sub DrawAccentRail(canvas As SKCanvas, rect As SKRect, plan As DRAVOLIODashboardGridLayoutPlan, accent As SKColor, isRtl As Boolean)
            Dim railWidth As Single = plan.AccentRailWidthPx
            ' The rail sits on the leading edge (the right edge in right-to-left) and is inset 12
            ' units from top and bottom. Its corner radius equals its width.
            Dim railRect As SKRect = If(isRtl, New SKRect(rect.Right - railWidth, rect.Top + (12.0F * plan.Dpi), rect.Right, rect.Bottom - (12.0F * plan.Dpi)), New SKRect(rect.Left, rect.Top + (12.0F * plan.Dpi), rect.Left + railWidth, rect.Bottom - (12.0F * plan.Dpi)))
            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(DashboardGridTokens.AccentFillAlpha)}
                canvas.DrawRoundRect(railRect, railWidth, railWidth, paint)
            End Using
        End Sub

        Private Sub DrawFooter(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, plan As DRAVOLIODashboardGridLayoutPlan, isRtl As Boolean)
            If Not plan.ShowFooter OrElse plan.FooterHeightPx <= 0.0F Then
                Return
            End If

            ' Footer strip of FooterHeightPx at the bottom of the content area.
            Dim footerRect As New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Visual dashboard grid only • application owns data and refresh", footerRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIODashboardGridPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Repaints only when the card under the pointer changes; -1 means no card is under it.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim hit As DashboardWidgetHit = HitTest(ptPx)
            Dim newIndex As Integer = If(hit Is Nothing, -1, hit.Index)
            If newIndex = _hoverIndex Then
                Return
            End If

            _hoverIndex = newIndex
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Only the left button is handled. Pressing a card records it as pressed. A press in blank
        ''' space returns whether the point is inside the content area, so clicks between cards are
        ''' still consumed.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            Dim hit As DashboardWidgetHit = HitTest(ptPx)
            If hit Is Nothing Then
                Return _contentRect.Contains(ptPx.X, ptPx.Y)
            End If

            _pressedIndex = hit.Index
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            ' The pressed index is cleared before the test. A release without a press leaves
            ' pressed at -1, which never matches a hit index.
            Dim pressed As Integer = _pressedIndex
            _pressedIndex = -1
            Dim release As DashboardWidgetHit = HitTest(ptPx)
            ' Selection happens only when the release lands on the same card as the press.
            ' SetSelectedIndex then repaints, so only the other paths need their own
            ' InvalidateVisual call.
            If release IsNot Nothing AndAlso release.Index = pressed Then
                SetSelectedIndex(release.Index, True)
                Return True
            End If

            InvalidateVisual()
            Return False
        End Function

        ''' <summary>
        ''' Leaving clears hover and pressed. Cancel and focus loss below clear only pressed,
        ''' because the pointer may still be over a card.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            _hoverIndex = -1
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The wheel is wanted only over the widget area and only when there are more widgets than
        ''' the last render could show.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            Return Visible AndAlso Enabled AndAlso _widgetsRect.Contains(ptPx.X, ptPx.Y) AndAlso HasScrollableWidgetViewport()
        End Function

        ''' <summary>
        ''' Returns False at the end of the window in the wheel's direction, as well as for a zero
        ''' delta.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then
                Return False
            End If

            Return CanScrollWidgetViewport(delta)
        End Function

        ''' <summary>
        ''' Any nonzero delta moves the window by one card, not by one row, and a negative delta
        ''' moves forward. The selection does not move, so it can scroll out of view until the next
        ''' SetSelectedIndex call re-runs EnsureVisibleIndex.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
            If Not CanScrollWidgetViewport(delta) Then
                Return
            End If

            If delta < 0 Then
                _topIndex = Math.Min(ResolveWidgetViewportMaxTop(), _topIndex + 1)
            ElseIf delta > 0 Then
                _topIndex = Math.Max(0, _topIndex - 1)
            End If

            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If Not Enabled OrElse _widgets.Count = 0 Then
                Return False
            End If

            ' All steps are list positions, not screen geometry. With spanning cards, Up and Down
            ' by the column count may not land on the card visually above or below. Example with 3
            ' columns: Down from position 4 gives 7 before clamping.
            Select Case keyCode
                Case Keys.Left
                    MoveBy(If(DRAVOLIODashboardGridPolicy.ResolveRightToLeft(), 1, -1))
                    Return True
                Case Keys.Right
                    MoveBy(If(DRAVOLIODashboardGridPolicy.ResolveRightToLeft(), -1, 1))
                    Return True
                Case Keys.Up
                    ' Up and Down step by the column count resolved in the last render.
                    MoveBy(-Math.Max(1, _lastColumnCount))
                    Return True
                Case Keys.Down
                    MoveBy(Math.Max(1, _lastColumnCount))
                    Return True
                Case Keys.Home
                    SetSelectedIndex(0, True)
                    Return True
                Case Keys.End
                    ' Handled keys return True even when the selection is already at the target
                    ' and nothing changes.
                    SetSelectedIndex(_widgets.Count - 1, True)
                    Return True
                Case Keys.PageUp
                    MoveBy(-Math.Max(1, _lastVisibleCount))
                    Return True
                Case Keys.PageDown
                    MoveBy(Math.Max(1, _lastVisibleCount))
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        ''' <summary>
        ''' Clicks do not take focus. Keyboard focus depends only on WantsKeyboardFocus.
        ''' </summary>
        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The new position is the current one plus delta, normalized by ClampIndex.
        ''' </summary>
        Private Sub MoveBy(delta As Integer)
            If _widgets.Count <= 0 Then
                Return
            End If

            SetSelectedIndex(DRAVOLIODashboardGridPolicy.ClampIndex(_selectedIndex + delta, _widgets.Count), True)
        End Sub

        Private Function HasScrollableWidgetViewport() As Boolean
            ' Scrollable only when the widget count exceeds the card capacity of the last render.
            Return _widgets.Count > Math.Max(0, _lastVisibleCount)
        End Function

        Private Function ResolveWidgetViewportMaxTop() As Integer
            ' The last top position that still fills the window. Example: 20 widgets with 12
            ' visible gives 8, and never less than 0.
            Return Math.Max(0, _widgets.Count - Math.Max(1, _lastVisibleCount))
        End Function

        ''' <summary>
        ''' Uses the same sign convention as OnMouseWheel: negative scrolls forward toward maxTop,
        ''' positive scrolls back toward 0.
        ''' </summary>
        Private Function CanScrollWidgetViewport(delta As Integer) As Boolean
            If Not HasScrollableWidgetViewport() Then
                Return False
            End If

            Dim maxTop As Integer = ResolveWidgetViewportMaxTop()
            If delta < 0 Then
                Return _topIndex < maxTop
            End If

            If delta > 0 Then
                Return _topIndex > 0
            End If

            Return False
        End Function

        ''' <summary>
        ''' A negative normalized index (an empty list) resets the selection to -1 without an event.
        ''' Otherwise the visible window is always recomputed and repainted, even when the index is
        ''' unchanged, which brings a card scrolled away by the wheel back into view. The event
        ''' fires only on a real change.
        ''' </summary>
        Private Sub SetSelectedIndex(index As Integer, shouldRaiseSelectionEvent As Boolean)
            Dim normalized As Integer = DRAVOLIODashboardGridPolicy.ClampIndex(index, _widgets.Count)
            If normalized < 0 Then
                _selectedIndex = -1
                Return
            End If

            Dim selectionChanged As Boolean = normalized <> _selectedIndex
            _selectedIndex = normalized
            _topIndex = DRAVOLIODashboardGridPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _widgets.Count, _lastVisibleCount)
            InvalidateVisual()
            If selectionChanged Then
                If shouldRaiseSelectionEvent Then
                    RaiseSelectedWidgetChangedSafe()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Normalizes with position 1 through the same policy AddWidget uses, then reads the
        ''' dictionary. It returns -1 when the key is absent.
        ''' </summary>
        Private Function FindWidgetIndex(widgetKey As String) As Integer
            Dim key As String = DRAVOLIODashboardGridPolicy.NormalizeKey(widgetKey, "widget", 1)
            Dim index As Integer = -1
            If _widgetIndexByKey.TryGetValue(key, index) Then
                Return index
            End If

            Return -1
        End Function

        ''' <summary>
        ''' Linear search over the hits of the last frame. It returns Nothing outside every drawn
        ''' card, including between cards and for cards not painted.
        ''' </summary>
        Private Overloads Function HitTest(point As SKPoint) As DashboardWidgetHit
            For Each hit As DashboardWidgetHit In _hits
                If hit.Rect.Contains(point.X, point.Y) Then
                    Return hit
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Does not clamp, so a large amount yields an inverted rectangle. Render checks the size
        ''' of its inset result before drawing.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        ''' <summary>
        ''' True when any column of the span is still covered by a card above this row.
        ''' </summary>
        Private Shared Function IsSpanCovered(coveredUntilRow As Integer(), column As Integer, span As Integer, row As Integer) As Boolean
            For c As Integer = column To column + span - 1
                If coveredUntilRow(c) > row Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' A throwing subscriber is caught and passed to SwallowInputBoundary, so the state change
        ''' that already happened in AddWidget or ClearWidgets completes and the call still returns
        ''' Me.
        ''' </summary>
        Private Sub RaiseDashboardGridChangedSafe()
            Try
                RaiseEvent DashboardGridChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIODashboardGrid.DashboardGridChanged", "RaiseDashboardGridChangedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\DashboardGrid\DRAVOLIODashboardGrid.vb", 602)
            End Try
        End Sub

        ''' <summary>
        ''' Same containment for selection handlers, so a throwing handler does not escape
        ''' SetSelectedIndex or the input callbacks that call it.
        ''' </summary>
        Private Sub RaiseSelectedWidgetChangedSafe()
            Try
                RaiseEvent SelectedWidgetChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIODashboardGrid.SelectedWidgetChanged", "RaiseSelectedWidgetChangedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\DashboardGrid\DRAVOLIODashboardGrid.vb", 610)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the default manifest and reads no instance state.
        ''' </summary>
        Friend Function CreateDashboardGridReadinessManifest() As DRAVOLIODashboardGridReadinessManifest
            Return DRAVOLIODashboardGridReadinessManifest.CreateDefault()
        End Function

        ''' <summary>
        ''' Per-widget data. Key is read-only, in line with its role as the dictionary key.
        ''' </summary>
        Private NotInheritable Class DashboardWidgetState
            Friend Sub New(key As String, title As String, valueText As String, caption As String, spanColumns As Integer, spanRows As Integer)
                Me.Key = key
                Me.Title = title
                Me.ValueText = valueText
                Me.Caption = caption
                Me.SpanColumns = spanColumns
                Me.SpanRows = spanRows
            End Sub

            Friend ReadOnly Property Key As String
            Friend Property Title As String
            Friend Property ValueText As String
            Friend Property Caption As String
            Friend Property SpanColumns As Integer
            Friend Property SpanRows As Integer
        End Class

        ''' <summary>
        ''' Pairs a list position with the pixel-snapped rectangle that DrawWidget painted for it in
        ''' the last frame.
        ''' </summary>
        Private NotInheritable Class DashboardWidgetHit
            Friend Sub New(index As Integer, rect As SKRect)
                Me.Index = index
                Me.Rect = rect
            End Sub

            Friend ReadOnly Property Index As Integer
            Friend ReadOnly Property Rect As SKRect
        End Class
    End Class
End Namespace
