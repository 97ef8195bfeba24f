' Paints a month calendar card with SkiaSharp and turns pointer and keyboard input into changes of
' the displayed month and the selected date. Each render rebuilds a 6×7 grid of CalendarDayCell
' entries in _cells and stores the header button rects, and the mouse handlers hit-test against
' those cached rects, so input always follows the last painted layout. State changes go through
' SetSelectedDateInternal and SetDisplayMonthInternal, which normalize values through
' DRAVOLIOCalendarViewPolicy, move the displayed month to follow the selection, and raise the
' change events only when asked. Minimum and maximum dates are kept ordered and are re-applied to
' the selection whenever they change.
Imports System.Globalization
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components

    Partial Public NotInheritable Class DRAVOLIOCalendarView
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance; it is passed to card drawing
        ''' and to the focus policies. An exception from ResolveContractOrThrow in this shared
        ''' initializer surfaces as a type initialization failure when the class is first used.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCalendarView))

        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Rebuilt on each grid paint in row-major order, so position row * 7 + logical column
        ''' matches the index used by _hoverCellIndex and _pressedCellIndex. It stays empty until
        ''' the first successful paint, so hit tests return -1 before then.
        ''' </summary>
        Private ReadOnly _cells As List(Of CalendarDayCell) = New List(Of CalendarDayCell)()

        Private _title As String = "Calendar"
        ''' <summary>
        ''' Starts at the first of the current month; the rendering code compares only its year and
        ''' month against each visible date.
        ''' </summary>
        Private _displayMonth As Date = DRAVOLIOCalendarViewPolicy.FirstOfMonth(Date.Today)
        ''' <summary>
        ''' Nothing means no date is selected; the same holds for the two bounds below, where
        ''' Nothing means that side is open.
        ''' </summary>
        Private _selectedDate As Date? = New Date?()
        Private _minimumDate As Date? = New Date?()
        Private _maximumDate As Date? = New Date?()
        Private _showOutsideDays As Boolean = True

        ''' <summary>
        ''' -1 means no cell; otherwise an index into _cells from the last paint.
        ''' </summary>
        Private _hoverCellIndex As Integer = -1
        Private _pressedCellIndex As Integer = -1
        Private _hoverPrevious As Boolean
        Private _hoverNext As Boolean
        Private _pressedPrevious As Boolean
        Private _pressedNext As Boolean
        ''' <summary>
        ''' Pixel rects of the navigation buttons from the last paint. They are set to SKRect.Empty
        ''' when the header is hidden, so a pointer can never land on a stale button.
        ''' </summary>
        Private _previousRect As SKRect = SKRect.Empty
        Private _nextRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Card bounds minus plan padding. OnMouseDown uses it to claim presses that fall inside
        ''' the card but miss every button and cell.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty

        Public Event SelectedDateChanged As EventHandler
        Public Event DisplayMonthChanged As EventHandler

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The display month is applied first, but assigning a selected date then moves the
        ''' calendar to that date's month. A March selection combined with a July display month
        ''' therefore ends up showing March.
        ''' </summary>
        Public Shared Function Create(Optional selectedDate As Date? = Nothing, Optional displayMonth As Date? = Nothing) As DRAVOLIOCalendarView

            Dim view As New DRAVOLIOCalendarView()
            If displayMonth.HasValue Then view.DisplayMonth = displayMonth.Value
            If selectedDate.HasValue Then view.SelectedDate = selectedDate
            Return view

        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)

                ' Ordinal comparison after normalization makes re-assigning the same text a no-op
                ' that does not trigger a layout refresh or a repaint.
                Dim normalized As String = DRAVOLIOCalendarViewPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return

                _title = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOCalendarView) & "." & NameOf(Title))
                InvalidateVisual()

            End Set
        End Property

        Public Property DisplayMonth As Date
            Get
                Return _displayMonth
            End Get
            Set(value As Date)
                SetDisplayMonthInternal(value, shouldRaiseEvent:=True)
            End Set
        End Property

        Public Property SelectedDate As Date?
            Get
                Return _selectedDate
            End Get
            Set(value As Date?)
                SetSelectedDateInternal(value, shouldRaiseEvent:=True)
            End Set
        End Property

        Public Property MinimumDate As Date?
            Get
                Return _minimumDate
            End Get
            Set(value As Date?)

                ' Bounds are normalized and compared the same way as the selection, so setting an
                ' equal bound does nothing.
                Dim normalized As Date? = DRAVOLIOCalendarViewPolicy.NormalizeNullableDate(value)
                If NullableDatesEqual(_minimumDate, normalized) Then Return

                _minimumDate = normalized

                ' A minimum above the current maximum drags the maximum up to it, collapsing the
                ' range to one day. WithDateRange swaps reversed bounds instead.
                If _maximumDate.HasValue AndAlso _minimumDate.HasValue AndAlso _minimumDate.Value > _maximumDate.Value Then
                    _maximumDate = _minimumDate
                End If

                ' Re-applies the bounds to the current selection without raising
                ' SelectedDateChanged. This also silently moves the displayed month back to the
                ' selected date's month.
                If _selectedDate.HasValue Then
                    SetSelectedDateInternal(_selectedDate, shouldRaiseEvent:=False)
                End If

                InvalidateVisual()
            End Set
        End Property

        Public Property MaximumDate As Date?
            Get
                Return _maximumDate
            End Get
            Set(value As Date?)

                Dim normalized As Date? = DRAVOLIOCalendarViewPolicy.NormalizeNullableDate(value)
                If NullableDatesEqual(_maximumDate, normalized) Then Return

                _maximumDate = normalized

                ' Mirror of MinimumDate: a maximum below the minimum pulls the minimum down to it.
                If _minimumDate.HasValue AndAlso _maximumDate.HasValue AndAlso _maximumDate.Value < _minimumDate.Value Then
                    _minimumDate = _maximumDate
                End If

                If _selectedDate.HasValue Then
                    SetSelectedDateInternal(_selectedDate, shouldRaiseEvent:=False)
                End If

                InvalidateVisual()
            End Set
        End Property

        Public Property ShowOutsideDays As Boolean
            Get
                Return _showOutsideDays
            End Get
            Set(value As Boolean)

                ' Affects only the enabled state and colors of outside-month cells; layout is not
                ' refreshed.
                If _showOutsideDays = value Then Return

                _showOutsideDays = value
                InvalidateVisual()

            End Set
        End Property

        Public ReadOnly Property MonthTitle As String
            Get
                Return DRAVOLIOCalendarViewPolicy.BuildMonthTitle(_displayMonth)
            End Get
        End Property

        ''' <summary>
        ''' Raises SelectedDateChanged only if a date was selected, because clearing an already
        ''' empty selection compares equal and returns early. The displayed month is left unchanged.
        ''' </summary>
        Public Function ClearDate() As DRAVOLIOCalendarView
            SetSelectedDateInternal(Nothing, shouldRaiseEvent:=True)
            Return Me
        End Function

        ''' <summary>
        ''' Goes through the SelectedDate setter, so the value is clamped to the bounds and the
        ''' calendar moves to its month.
        ''' </summary>
        Public Function SelectDate(value As Date) As DRAVOLIOCalendarView
            SelectedDate = value
            Return Me
        End Function

        ''' <summary>
        ''' SetDisplayMonthInternal returns early when the normalized month is unchanged, so
        ''' DisplayMonthChanged fires only on a real move.
        ''' </summary>
        Public Function MovePreviousMonth() As DRAVOLIOCalendarView
            SetDisplayMonthInternal(DRAVOLIOCalendarViewPolicy.AddMonthsSafe(_displayMonth, -1), shouldRaiseEvent:=True)
            Return Me
        End Function

        Public Function MoveNextMonth() As DRAVOLIOCalendarView
            SetDisplayMonthInternal(DRAVOLIOCalendarViewPolicy.AddMonthsSafe(_displayMonth, 1), shouldRaiseEvent:=True)
            Return Me
        End Function

        ''' <summary>
        ''' Shows today's month first, raising DisplayMonthChanged if it changed, then selects today
        ''' only when IsDateEnabled accepts it. If today is out of range, the previous selection is
        ''' kept even though it may lie in another month.
        ''' </summary>
        Public Function MoveToday() As DRAVOLIOCalendarView

            Dim today As Date = Date.Today.Date
            SetDisplayMonthInternal(today, shouldRaiseEvent:=True)

            If DRAVOLIOCalendarViewPolicy.IsDateEnabled(today, _minimumDate, _maximumDate) Then
                SetSelectedDateInternal(today, shouldRaiseEvent:=True)
            End If

            Return Me

        End Function

        Public Function WithSelectedDate(value As Date) As DRAVOLIOCalendarView
            SelectedDate = value
            Return Me
        End Function

        Public Function WithDisplayMonth(value As Date) As DRAVOLIOCalendarView
            DisplayMonth = value
            Return Me
        End Function

        ''' <summary>
        ''' Writes the fields directly, bypassing the MinimumDate and MaximumDate setters. Reversed
        ''' bounds are swapped rather than collapsed, so a minimum of the 20th with a maximum of the
        ''' 10th becomes the range 10th to 20th. The selection is then re-applied silently.
        ''' </summary>
        Public Function WithDateRange(minimumDate As Date?, maximumDate As Date?) As DRAVOLIOCalendarView

            _minimumDate = DRAVOLIOCalendarViewPolicy.NormalizeNullableDate(minimumDate)
            _maximumDate = DRAVOLIOCalendarViewPolicy.NormalizeNullableDate(maximumDate)

            If _minimumDate.HasValue AndAlso _maximumDate.HasValue AndAlso _minimumDate.Value > _maximumDate.Value Then

                Dim swap As Date = _minimumDate.Value
                _minimumDate = _maximumDate
                _maximumDate = swap
            End If

            If _selectedDate.HasValue Then
                SetSelectedDateInternal(_selectedDate, shouldRaiseEvent:=False)
            End If

            InvalidateVisual()
            Return Me

        End Function

        Public Function WithTitle(value As String) As DRAVOLIOCalendarView
            Title = value
            Return Me
        End Function

        Public Function WithOutsideDays(value As Boolean) As DRAVOLIOCalendarView
            ShowOutsideDays = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOCalendarView
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both layout queries use MeasureIntrinsicSize and return either its DesiredSize or its
        ''' MinSize.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' A missing layout context falls back to the metrics helper's default context instead of
        ''' failing.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext

            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()

        End Function

        ''' <summary>
        ''' The intrinsic sizes are fixed (420 square desired, 210 square minimum, width capped at
        ''' 720, unbounded height, 18 inset on every side) and do not depend on the title or the
        ''' month. The resolver combines them with the size intent and allows growth on both axes.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

            Dim metricsContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim intrinsicDesired As SKSize = New SKSize(420.0F, 420.0F)
            Dim intrinsicMin As SKSize = New SKSize(210.0F, 210.0F)

            Return DRAVOLIOSizeResolver.FromMeasured(
            intrinsicDesired,
            intrinsicMin,
            New SKSize(720.0F, Single.PositiveInfinity),
            intent,
            metricsContext,
            canGrowWidth:=True,
            canGrowHeight:=True,
            contentInset:=New DRAVOLIOLayoutInset(18.0F, 18.0F, 18.0F, 18.0F))

        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)

            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Painting stops for null inputs or bounds of 1 pixel or less, both before and after
            ' pixel snapping, because snapping can shrink the rect.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            ' The layout plan, which decides header, weekday and short-label visibility plus all
            ' pixel metrics, is derived from the theme, the snapped bounds and the plan's
            ' responsive thresholds.
            Dim layoutContext As DRAVOLIOResponsiveLayoutProfile =
            DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIOCalendarViewLayoutPlan.Thresholds)
            Dim plan As DRAVOLIOCalendarViewLayoutPlan = DRAVOLIOCalendarViewLayoutPlan.Create(layoutContext)

            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            _contentRect = PixelSnap.SnapRect(Inset(bounds, plan.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' Resolved on every paint. It mirrors the grid columns and swaps which header button
            ' means previous.
            Dim isRtl As Boolean = DRAVOLIOCalendarViewPolicy.ResolveRightToLeft()

            DrawHeader(canvas, ctx, _contentRect, dpi, isRtl, plan)
            ' The header is drawn before the grid because it stores the button rects, and the grid
            ' then rebuilds _cells; both must be refreshed together for hit testing.
            DrawWeekdaysAndDays(canvas, ctx, _contentRect, dpi, isRtl, plan)

        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                           ctx As JalriRexContext,
                           content As SKRect,
                           dpi As Single,
                           isRtl As Boolean,
                           plan As DRAVOLIOCalendarViewLayoutPlan)

            ' Clearing the rects keeps hover and press checks from matching buttons that are no
            ' longer drawn.
            If plan Is Nothing OrElse Not plan.ShowHeader Then
                _previousRect = SKRect.Empty
                _nextRect = SKRect.Empty
                Return
            End If

            Dim headerHeight As Single = plan.HeaderHeightPx
            Dim headerRect As SKRect = New SKRect(content.Left, content.Top, content.Right, content.Top + headerHeight)
            ' The button is capped by the plan size but kept 4*dpi shorter than the header, with
            ' an 18*dpi floor. At dpi 1 with a 32 nav size, a 40 header gives min(32, max(18, 36))
            ' = 32, while a 24 header gives min(32, max(18, 20)) = 20.
            Dim buttonSize As Single = Math.Min(plan.NavButtonSizePx, Math.Max(18.0F * dpi, headerRect.Height - (4.0F * dpi)))
            Dim buttonTop As Single = headerRect.Top + ((headerRect.Height - buttonSize) * 0.5F)

            Dim leftRect As SKRect = New SKRect(headerRect.Left, buttonTop, headerRect.Left + buttonSize, buttonTop + buttonSize)
            Dim rightRect As SKRect = New SKRect(headerRect.Right - buttonSize, buttonTop, headerRect.Right, buttonTop + buttonSize)

            ' In right-to-left mode the previous button sits on the right and the next button on
            ' the left.
            Me._previousRect = If(isRtl, rightRect, leftRect)
            Me._nextRect = If(isRtl, leftRect, rightRect)

            DrawNavButton(canvas, ctx, Me._previousRect, dpi, True, isRtl)
            DrawNavButton(canvas, ctx, Me._nextRect, dpi, False, isRtl)

            If plan.ShowHeaderTitle Then
                ' The title spans the space between the two buttons with one grid gap on each
                ' side.
                Dim titleRect As SKRect = New SKRect(headerRect.Left + buttonSize + plan.GridGapPx, headerRect.Top, headerRect.Right - buttonSize - plan.GridGapPx, headerRect.Bottom)
                ' Only the month title is shown while the title still equals the default
                ' "Calendar"; any other title is prefixed to the month title with a separator.
                Dim displayTitle As String = If(String.Equals(_title, "Calendar", StringComparison.Ordinal), MonthTitle, _title & " · " & MonthTitle)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, displayTitle, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOCalendarViewPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If

            ' One stroke along the header's bottom edge, at least 1 pixel wide, tinted with the
            ' secondary text color at the divider alpha.
            Using divider As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = DRAVOLIOCalendarViewPolicy.ResolveSecondaryTextColor(ctx).WithAlpha(CalendarViewTokens.HeaderDividerAlpha)
            }
                canvas.DrawLine(headerRect.Left, headerRect.Bottom, headerRect.Right, headerRect.Bottom, divider)
            End Using

        End Sub

        Private Sub DrawNavButton(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single, isPrevious As Boolean, isRtl As Boolean)

            Dim hover As Boolean = If(isPrevious, _hoverPrevious, _hoverNext)
            Dim pressed As Boolean = If(isPrevious, _pressedPrevious, _pressedNext)
            Dim accent As SKColor = DRAVOLIOCalendarViewPolicy.ResolveAccentColor(ctx)
            Dim corner As Single = rect.Height * 0.42F
            ' The pressed state takes precedence over hover. Without either, alpha is 0 and no
            ' background is filled.
            Dim alpha As Byte = If(pressed, CalendarViewTokens.NavPressedAlpha, If(hover, CalendarViewTokens.NavHoverAlpha, CByte(0)))

            If alpha > 0 Then
                Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(alpha)
            }
                    canvas.DrawRoundRect(rect, corner, corner, fill)
                End Using
            End If

            ' The previous chevron points left in left-to-right mode, and both directions flip in
            ' right-to-left mode, matching the swapped button positions.
            Dim pointLeft As Boolean = If(isPrevious, Not isRtl, isRtl)
            Dim cx As Single = rect.MidX
            Dim cy As Single = rect.MidY
            ' The chevron tip is offset from center by 0.45 * halfWidth. A 32-pixel button gives
            ' halfWidth 7.04, a horizontal offset of about 3.17 and a vertical reach of ±8.96.
            Dim halfWidth As Single = rect.Width * 0.22F
            Dim halfHeight As Single = rect.Height * 0.28F

            Using path As New SKPath()
                If pointLeft Then
                    path.MoveTo(cx + (halfWidth * 0.45F), cy - halfHeight)
                    path.LineTo(cx - (halfWidth * 0.45F), cy)
                    path.LineTo(cx + (halfWidth * 0.45F), cy + halfHeight)
                Else
                    path.MoveTo(cx - (halfWidth * 0.45F), cy - halfHeight)
                    path.LineTo(cx + (halfWidth * 0.45F), cy)
                    path.LineTo(cx - (halfWidth * 0.45F), cy + halfHeight)
                End If

                Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.4F * dpi, 1.0F),
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round,
                .Color = DRAVOLIOCalendarViewPolicy.ResolvePrimaryTextColor(ctx)
            }
                    canvas.DrawPath(path, paint)
                End Using
            End Using
        End Sub

        Private Sub DrawWeekdaysAndDays(canvas As SKCanvas,
                                    ctx As JalriRexContext,
                                    content As SKRect,
                                    dpi As Single,
                                    isRtl As Boolean,
                                    plan As DRAVOLIOCalendarViewLayoutPlan)

            ' Without typography nothing is drawn, and _cells keeps whatever the previous paint
            ' left in it.
            If ctx.Typography Is Nothing Then Return

            _cells.Clear()

            Dim firstDayOfWeek As DayOfWeek = DRAVOLIOCalendarViewPolicy.ResolveFirstDayOfWeek()
            Dim weekdayLabels As String() = DRAVOLIOCalendarViewPolicy.BuildWeekdayLabels(firstDayOfWeek)
            ' The grid loop reads indexes 0 through 41, so the policy must return at least 42
            ' dates starting on firstDayOfWeek.
            Dim visibleDates As Date() = DRAVOLIOCalendarViewPolicy.BuildVisibleDates(_displayMonth, firstDayOfWeek)

            Dim headerBottom As Single = content.Top + plan.HeaderHeightPx
            Dim gap As Single = plan.GridGapPx
            Dim weekdayHeight As Single = plan.WeekdayHeightPx
            Dim weekdayTop As Single = headerBottom + If(plan.ShowWeekdays, gap, 0.0F)
            ' Cells start one gap below the weekday row, or one gap below the header when weekday
            ' labels are hidden. The header height is reserved either way.
            Dim cellsTop As Single = If(plan.ShowWeekdays, weekdayTop + weekdayHeight + gap, headerBottom + gap)
            Dim availableHeight As Single = Math.Max(42.0F * dpi, content.Bottom - cellsTop)
            ' Seven columns share six gaps and six rows share five gaps, each with an 18*dpi
            ' floor. With a width of 384, a height of 300 and a gap of 4, cells are (384 - 24) / 7
            ' ≈ 51.4 wide and (300 - 20) / 6 ≈ 46.7 tall.
            Dim cellWidth As Single = Math.Max(18.0F * dpi, (content.Width - (gap * 6.0F)) / 7.0F)
            Dim cellHeight As Single = Math.Max(18.0F * dpi, (availableHeight - (gap * 5.0F)) / 6.0F)

            Dim textPrimary As SKColor = DRAVOLIOCalendarViewPolicy.ResolvePrimaryTextColor(ctx)
            Dim textSecondary As SKColor = DRAVOLIOCalendarViewPolicy.ResolveSecondaryTextColor(ctx)
            Dim disabled As SKColor = DRAVOLIOCalendarViewPolicy.ResolveDisabledTextColor(ctx)

            If plan.ShowWeekdays Then
                For logicalColumn As Integer = 0 To 6
                    ' Logical column 0 (the first day of the week) lands in physical column 6 when
                    ' right-to-left.
                    Dim physicalColumn As Integer = If(isRtl, 6 - logicalColumn, logicalColumn)
                    Dim left As Single = content.Left + (physicalColumn * (cellWidth + gap))
                    Dim rect As SKRect = New SKRect(left, weekdayTop, left + cellWidth, weekdayTop + weekdayHeight)
                    ' Short mode keeps only the first character of a non-empty label.
                    Dim weekdayLabel As String = If(plan.UseShortWeekdayLabels AndAlso weekdayLabels(logicalColumn).Length > 0,
                                                weekdayLabels(logicalColumn).Substring(0, 1),
                                                weekdayLabels(logicalColumn))
                    TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, weekdayLabel, rect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, textSecondary, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                Next
            End If

            Dim today As Date = Date.Today.Date

            For row As Integer = 0 To 5
                For logicalColumn As Integer = 0 To 6
                    Dim index As Integer = (row * 7) + logicalColumn
                    Dim dateValue As Date = visibleDates(index)
                    Dim physicalColumn As Integer = If(isRtl, 6 - logicalColumn, logicalColumn)
                    Dim left As Single = content.Left + (physicalColumn * (cellWidth + gap))
                    Dim top As Single = cellsTop + (row * (cellHeight + gap))
                    Dim cellRect As SKRect = PixelSnap.SnapRect(New SKRect(left, top, left + cellWidth, top + cellHeight), dpi)

                    ' Only year and month are compared, so leading and trailing days from
                    ' neighbouring months count as outside.
                    Dim inMonth As Boolean = dateValue.Month = _displayMonth.Month AndAlso dateValue.Year = _displayMonth.Year
                    ' With ShowOutsideDays off, outside days are still painted, but in the
                    ' disabled color and not clickable.
                    Dim enabled As Boolean = DRAVOLIOCalendarViewPolicy.IsDateEnabled(dateValue, _minimumDate, _maximumDate) AndAlso
                                         (_showOutsideDays OrElse inMonth)
                    ' Weekend is fixed to Saturday and Sunday regardless of the first day of the
                    ' week.
                    Dim weekend As Boolean = dateValue.DayOfWeek = DayOfWeek.Saturday OrElse dateValue.DayOfWeek = DayOfWeek.Sunday

                    ' The cell is recorded before drawing, in the same order as index, so hit-test
                    ' results map straight back to this grid.
                    _cells.Add(New CalendarDayCell(dateValue, cellRect, inMonth, enabled, weekend))

                    DrawDayCell(canvas, ctx, cellRect, dpi, dateValue, inMonth, enabled, weekend, index, today,
                            textPrimary, textSecondary, disabled, plan)
                Next
            Next
        End Sub

        Private Sub DrawDayCell(canvas As SKCanvas,
                            ctx As JalriRexContext,
                            rect As SKRect,
                            dpi As Single,
                            value As Date,
                            inMonth As Boolean,
                            enabled As Boolean,
                            weekend As Boolean,
                            index As Integer,
                            today As Date,
                            textPrimary As SKColor,
                            textSecondary As SKColor,
                            disabled As SKColor,
                            plan As DRAVOLIOCalendarViewLayoutPlan)

            Dim accent As SKColor = DRAVOLIOCalendarViewPolicy.ResolveAccentColor(ctx)
            ' The corner radius has a floor of 4*dpi so small plans still get rounded cells.
            Dim radius As Single = Math.Max(4.0F * dpi, plan.CellRadiusPx)
            ' An exact Date equality test; the cell's date must match the stored selection
            ' exactly.
            Dim selected As Boolean = _selectedDate.HasValue AndAlso _selectedDate.Value = value
            Dim isToday As Boolean = value = today
            Dim hover As Boolean = _hoverCellIndex = index
            Dim pressed As Boolean = _pressedCellIndex = index

            ' The weekend wash applies only to enabled, in-month, unselected weekend cells, so the
            ' selected fill is never tinted by it.
            If enabled AndAlso weekend Then
                If inMonth AndAlso Not selected Then
                    Using weekendFill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(CalendarViewTokens.WeekendWashAlpha)
                }
                        canvas.DrawRoundRect(rect, radius, radius, weekendFill)
                    End Using
                End If
            End If

            ' The selected fill is drawn even on a disabled cell. Hover and press fills appear
            ' only on enabled cells, with pressed taking precedence.
            If selected Then
                Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(CalendarViewTokens.SelectedFillAlpha)
            }
                    canvas.DrawRoundRect(rect, radius, radius, fill)
                End Using
            ElseIf enabled AndAlso (pressed OrElse hover) Then
                Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(If(pressed, CalendarViewTokens.CellPressedAlpha, CalendarViewTokens.CellHoverAlpha))
            }
                    canvas.DrawRoundRect(rect, radius, radius, fill)
                End Using
            End If

            If isToday Then
                Using ring As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = accent.WithAlpha(CalendarViewTokens.TodayStrokeAlpha)
            }
                    ' The today ring is inset by 1.5*dpi with a matching smaller radius (at least
                    ' 2*dpi), so it sits inside any fill beneath it.
                    canvas.DrawRoundRect(Inset(rect, 1.5F * dpi), Math.Max(2.0F * dpi, radius - (1.5F * dpi)), Math.Max(2.0F * dpi, radius - (1.5F * dpi)), ring)
                End Using
            End If

            Dim textColor As SKColor
            ' Text color precedence: disabled, then selected (near-opaque white), then in-month
            ' primary, then outside-month secondary at reduced alpha.
            If Not enabled Then
                textColor = disabled
            ElseIf selected Then
                textColor = SKColors.White.WithAlpha(232)
            ElseIf inMonth Then
                textColor = textPrimary
            Else
                textColor = textSecondary.WithAlpha(CalendarViewTokens.OutsideDayTextAlpha)
            End If

            Dim dayText As String = value.Day.ToString(CultureInfo.CurrentCulture)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, dayText, rect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, textColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

        End Sub

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)

            ' HitTestCell skips disabled cells, so they never show hover. Repainting happens only
            ' when one of the three hover states actually changes.
            Dim previousHover As Boolean = _previousRect.Contains(ptPx.X, ptPx.Y)
            Dim nextHover As Boolean = _nextRect.Contains(ptPx.X, ptPx.Y)
            Dim cellIndex As Integer = HitTestCell(ptPx)

            If previousHover = _hoverPrevious AndAlso
           nextHover = _hoverNext AndAlso
           cellIndex = _hoverCellIndex Then Return

            _hoverPrevious = previousHover
            _hoverNext = nextHover
            _hoverCellIndex = cellIndex
            InvalidateVisual()

        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean

            ' Only the left button is handled; other buttons are reported as unhandled.
            If button <> CInt(MouseButtons.Left) Then Return False

            _pressedPrevious = _previousRect.Contains(ptPx.X, ptPx.Y)
            _pressedNext = _nextRect.Contains(ptPx.X, ptPx.Y)
            _pressedCellIndex = HitTestCell(ptPx)

            If _pressedPrevious OrElse _pressedNext OrElse _pressedCellIndex >= 0 Then
                InvalidateVisual()
                Return True
            End If

            ' A press that misses every target is still consumed while it lies inside the content
            ' area, and passes through outside it.
            Return _contentRect.Contains(ptPx.X, ptPx.Y)

        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean

            If button <> CInt(MouseButtons.Left) Then Return False

            ' The press state is copied and cleared up front, so every return path leaves no
            ' pressed state behind.
            Dim previousPressed As Boolean = _pressedPrevious
            Dim nextPressed As Boolean = _pressedNext
            Dim cellPressed As Integer = _pressedCellIndex

            _pressedPrevious = False
            _pressedNext = False
            _pressedCellIndex = -1

            ' An action runs only when the release lands on the same target that was pressed, so
            ' dragging off a button cancels it.
            If previousPressed AndAlso _previousRect.Contains(ptPx.X, ptPx.Y) Then
                MovePreviousMonth()
                InvalidateVisual()
                Return True
            End If

            If nextPressed AndAlso _nextRect.Contains(ptPx.X, ptPx.Y) Then
                MoveNextMonth()
                InvalidateVisual()
                Return True
            End If

            ' The pressed index must match the cell under the release point and still fit inside
            ' _cells, which may have been rebuilt since the press.
            If cellPressed >= 0 AndAlso cellPressed = HitTestCell(ptPx) AndAlso cellPressed < _cells.Count Then
                Dim selectedCell As CalendarDayCell = _cells(cellPressed)
                If selectedCell.Enabled Then
                    SelectedDate = selectedCell.Value
                    InvalidateVisual()
                    Return True
                End If
            End If

            ' A press released elsewhere is still consumed and repainted, so the pressed highlight
            ' disappears.
            If previousPressed OrElse nextPressed OrElse cellPressed >= 0 Then
                InvalidateVisual()
                Return True
            End If

            Return False

        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ResetPointerState()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ResetPointerState()
        End Sub

        ''' <summary>
        ''' Unlike leave and cancel, losing focus clears only pressed state and keeps hover, and it
        ''' always repaints.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            _pressedPrevious = False
            _pressedNext = False
            _pressedCellIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean

            If Not Enabled Then
                Return False
            End If

            ' Arrow keys move from the selected date, or from today when nothing is selected.
            Dim current As Date = If(_selectedDate.HasValue, _selectedDate.Value, Date.Today.Date)
            Dim rtl As Boolean = DRAVOLIOCalendarViewPolicy.ResolveRightToLeft()

            Select Case keyCode
                Case Keys.Left
                    ' Left and Right swap in right-to-left mode; with a selection on the 15th,
                    ' Left selects the 16th there.
                    MoveKeyboardSelection(current.AddDays(If(rtl, 1, -1)))
                    Return True

                Case Keys.Right
                    MoveKeyboardSelection(current.AddDays(If(rtl, -1, 1)))
                    Return True

                Case Keys.Up
                    MoveKeyboardSelection(current.AddDays(-7))
                    Return True

                Case Keys.Down
                    MoveKeyboardSelection(current.AddDays(7))
                    Return True

                Case Keys.PageUp
                    ' Page keys change only the displayed month and leave the selection as it is.
                    SetDisplayMonthInternal(DRAVOLIOCalendarViewPolicy.AddMonthsSafe(_displayMonth, -1), shouldRaiseEvent:=True)
                    Return True

                Case Keys.PageDown
                    SetDisplayMonthInternal(DRAVOLIOCalendarViewPolicy.AddMonthsSafe(_displayMonth, 1), shouldRaiseEvent:=True)
                    Return True

                Case Keys.Home
                    MoveToday()
                    Return True

                Case Keys.Delete, Keys.Back
                    ClearDate()
                    Return True
            End Select

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
        End Function

        ''' <summary>
        ''' A linear scan over the 42 cells that returns the first enabled cell containing the
        ''' point, or -1 when none does.
        ''' </summary>
        Private Function HitTestCell(pt As SKPoint) As Integer

            For index As Integer = 0 To _cells.Count - 1
                Dim cell As CalendarDayCell = _cells(index)
                If cell.Enabled AndAlso cell.Rect.Contains(pt.X, pt.Y) Then
                    Return index
                End If
            Next

            Return -1

        End Function

        Private Sub ResetPointerState()

            ' Returns early when there is nothing to clear, which avoids a needless repaint.
            If Not _hoverPrevious AndAlso
           Not _hoverNext AndAlso
           Not _pressedPrevious AndAlso
           Not _pressedNext AndAlso
           _hoverCellIndex < 0 AndAlso
           _pressedCellIndex < 0 Then Return

            _hoverPrevious = False
            _hoverNext = False
            _pressedPrevious = False
            _pressedNext = False
            _hoverCellIndex = -1
            _pressedCellIndex = -1
            InvalidateVisual()

        End Sub

        Private Sub MoveKeyboardSelection(value As Date)

            ' The target is passed through ClampToRange before use. The month is set first with
            ' its own event, then the selection, so listeners see DisplayMonthChanged before
            ' SelectedDateChanged.
            Dim normalized As Date = DRAVOLIOCalendarViewPolicy.ClampToRange(value, _minimumDate, _maximumDate)
            SetDisplayMonthInternal(normalized, shouldRaiseEvent:=True)
            SetSelectedDateInternal(normalized, shouldRaiseEvent:=True)

        End Sub

        Private Sub SetSelectedDateInternal(value As Date?, shouldRaiseEvent As Boolean)

            Dim normalized As Date? = DRAVOLIOCalendarViewPolicy.NormalizeNullableDate(value)

            If normalized.HasValue Then
                normalized = DRAVOLIOCalendarViewPolicy.ClampToRange(normalized.Value, _minimumDate, _maximumDate)
            End If

            ' Even when the selection is unchanged, the displayed month is re-synced to it
            ' silently, which is why re-applying the bounds can navigate back to the selected
            ' month.
            If NullableDatesEqual(_selectedDate, normalized) Then
                If normalized.HasValue Then
                    SetDisplayMonthInternal(normalized.Value, shouldRaiseEvent:=False)
                End If
                Return
            End If

            _selectedDate = normalized

            ' Selecting a date moves the calendar without raising DisplayMonthChanged, even when
            ' the selection itself raises its own event.
            If normalized.HasValue Then
                SetDisplayMonthInternal(normalized.Value, shouldRaiseEvent:=False)
            End If

            InvalidateVisual()

            If shouldRaiseEvent Then
                RaiseSelectedDateChangedSafe()
            End If

        End Sub

        Private Sub SetDisplayMonthInternal(value As Date, shouldRaiseEvent As Boolean)

            Dim normalized As Date = DRAVOLIOCalendarViewPolicy.NormalizeDisplayMonth(value)
            If Date.Compare(_displayMonth, normalized) = 0 Then Return

            _displayMonth = normalized
            ' A new month puts different dates under every cell, so hover and press indexes are
            ' cleared so they cannot point at the wrong day.
            ResetPointerState()
            InvalidateVisual()

            If shouldRaiseEvent Then
                RaiseDisplayMonthChangedSafe()
            End If

        End Sub

        ''' <summary>
        ''' Two empty values are equal, one empty value is unequal, and otherwise the dates are
        ''' compared exactly.
        ''' </summary>
        Private Shared Function NullableDatesEqual(left As Date?, right As Date?) As Boolean

            If left.HasValue <> right.HasValue Then Return False
            If Not left.HasValue Then Return True
            Return Date.Compare(left.Value, right.Value) = 0

        End Function

        ''' <summary>
        ''' Shrinks every side by the same amount with no guard, so a large inset can produce a
        ''' negative width; callers check the size afterwards.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
        End Function

        ''' <summary>
        ''' A snapshot of one painted cell used for hit testing and click handling until the next
        ''' paint replaces it.
        ''' </summary>
        Private Structure CalendarDayCell

            Friend Value As Date
            Friend Rect As SKRect
            Friend InDisplayMonth As Boolean
            Friend Enabled As Boolean
            Friend Weekend As Boolean

            Friend Sub New(value As Date, rect As SKRect, inDisplayMonth As Boolean, enabled As Boolean, weekend As Boolean)
                Me.Value = value
                Me.Rect = rect
                Me.InDisplayMonth = inDisplayMonth
                Me.Enabled = enabled
                Me.Weekend = weekend
            End Sub

        End Structure

    End Class

End Namespace
