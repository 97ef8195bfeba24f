' Draws the drop-down calendar for DRAVOLIODatePicker with SkiaSharp and turns mouse and keyboard
' input into date selection and month navigation. Render draws the shadow, the surface and the
' header, then either a six-week day grid or the month and year chip grids. Each drawn rectangle
' is stored together with the date or number it stands for, and HitTestTarget later matches
' pointer positions against those stored rectangles, so mouse input depends on the most recent
' render. A chosen date reaches the owner through _onDateSelected, and each change of the shown
' month after construction goes through _onDisplayMonthChanged, followed by InvalidateVisual to
' request a repaint.
Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Values.DRAVOLIOTypography

Namespace ZenleNor.Components
    ''' <summary>
    ''' Drop-down month view for DRAVOLIODatePicker. Each render records the geometry of its cells,
    ''' arrows and title, and mouse input is resolved against that record. Two modes share the
    ''' header: a day grid, and a month-and-year selector.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODatePickerCalendarView
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Limits how far the year pager may move from the displayed year in either direction.
        ''' ResetYearWindow and MoveYearWindow both clamp against this radius and against the 1 to
        ''' 9999 year range.
        ''' </summary>
        Private Const MonthYearWindowRadiusYears As Integer = 100
        ''' <summary>
        ''' Number of years on one selector page. It matches the 20 chips of the 5 by 4 year grid
        ''' and the size of _lastYearCells and _lastYearValues, and the previous and next arrows
        ''' page by exactly this amount.
        ''' </summary>
        Private Const MonthYearWindowPageSizeYears As Integer = 20

        Private ReadOnly _owner As DRAVOLIODatePicker
        ''' <summary>
        ''' Called with the chosen day on a mouse click of an allowed cell, or when Enter or Space
        ''' is pressed in day mode. Arrow, Home and End keys change _selectedDate without calling
        ''' it.
        ''' </summary>
        Private ReadOnly _onDateSelected As Action(Of DateTime)
        ''' <summary>
        ''' Called with the new first-of-month after MoveMonth, ApplyMonthYear and MoveKeyboardTo.
        ''' The constructor sets the starting month without calling it.
        ''' </summary>
        Private ReadOnly _onDisplayMonthChanged As Action(Of DateTime)
        Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()

        ''' <summary>
        ''' Highlighted day, stored without a time part. The keyboard moves it around locally, and
        ''' only a commit passes it to _onDateSelected.
        ''' </summary>
        Private _selectedDate As DateTime?
        ''' <summary>
        ''' The day grid treats this value as the first day of the shown month: DrawDays counts the
        ''' leading days from its DayOfWeek.
        ''' </summary>
        Private _displayMonth As DateTime
        ''' <summary>
        ''' Inclusive bounds stored as whole days. When either bound is Nothing, that side of the
        ''' range is open.
        ''' </summary>
        Private _minimumDate As DateTime?
        Private _maximumDate As DateTime?
        ''' <summary>
        ''' Hover and press state as HitTarget values. Render compares them with IsSameHit to choose
        ''' highlight fills.
        ''' </summary>
        Private _hoverTarget As HitTarget
        Private _pressedTarget As HitTarget
        Private _calendarMode As CalendarMode = CalendarMode.Days
        ''' <summary>
        ''' First year of the 20-year page shown in month-and-year mode. The page covers
        ''' _yearWindowStart through _yearWindowStart + 19.
        ''' </summary>
        Private _yearWindowStart As Integer
        ''' <summary>
        ''' Month used to test year chips for availability and applied when a year chip is clicked.
        ''' Each assignment in this class sets it to _displayMonth.Month.
        ''' </summary>
        Private _pendingMonth As Integer

        ''' <summary>
        ''' Geometry record filled by the last render: 42 day cells as 6 weeks of 7, with the date
        ''' each cell shows at the same index. HitTestTarget reads these arrays back.
        ''' </summary>
        Private ReadOnly _lastDayCells(41) As SKRect
        Private ReadOnly _lastDayDates(41) As DateTime
        Private _lastPreviousRect As SKRect
        Private _lastNextRect As SKRect
        Private _lastTitleRect As SKRect
        ''' <summary>
        ''' The month chip record pairs each cell rectangle with its month number, and the year chip
        ''' record pairs each cell with its year number, index for index. ClearSelectorTargets
        ''' resets both to empty rectangles and zero.
        ''' </summary>
        Private ReadOnly _lastMonthCells(11) As SKRect
        Private ReadOnly _lastMonthValues(11) As Integer
        Private ReadOnly _lastYearCells(MonthYearWindowPageSizeYears - 1) As SKRect
        Private ReadOnly _lastYearValues(MonthYearWindowPageSizeYears - 1) As Integer
        ''' <summary>
        ''' Plan from the most recent Render. DrawDayCell reads its radius and ring stroke from here
        ''' and falls back to token values times dpi while it is Nothing.
        ''' </summary>
        Private _lastLayoutPlan As DRAVOLIODatePickerCalendarLayoutPlan

        Private Enum CalendarMode
            Days = 0
            MonthYear = 1
        End Enum

        ''' <summary>
        ''' Resolved once for the type when the class is first used. Render asserts it before
        ''' drawing and passes it to the shadow and surface painters.
        ''' </summary>
        Private Shared ReadOnly _contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract =
            ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODatePickerCalendarView))

        ''' <summary>
        ''' The selected date and both bounds lose their time part here, so IsDateAllowed compares
        ''' whole days. The year window is reset from the starting display month before the
        ''' callbacks are stored.
        ''' </summary>
        Friend Sub New(owner As DRAVOLIODatePicker, selectedDate As DateTime?, displayMonth As DateTime, minimumDate As DateTime?,
                       maximumDate As DateTime?, onDateSelected As Action(Of DateTime),
                       onDisplayMonthChanged As Action(Of DateTime))
            _owner = owner
            _selectedDate = NormalizeNullableDate(selectedDate)
            _displayMonth = DRAVOLIODatePicker.FirstOfMonth(displayMonth)
            _minimumDate = NormalizeNullableDate(minimumDate)
            _maximumDate = NormalizeNullableDate(maximumDate)
            _pendingMonth = _displayMonth.Month
            ResetYearWindow()
            _onDateSelected = onDateSelected
            _onDisplayMonthChanged = onDisplayMonthChanged
        End Sub

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Preferred and minimum sizes come from the date picker tokens. The minimum keeps the full
        ''' popup height and only narrows the width, the maximum is unbounded, and the outer padding
        ''' is applied as an equal inset on all four sides.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim measureContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim preferred As New SKSize(DatePickerTokens.CalendarPopupWidthDip, DatePickerTokens.CalendarPopupHeightDip)
            Dim minimum As New SKSize(DatePickerTokens.CalendarPopupMinWidthDip, DatePickerTokens.CalendarPopupHeightDip)
            Return DRAVOLIOSizeResolver.FromMeasured(
                preferred,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                measureContext,
                False,
                False,
                New DRAVOLIOLayoutInset(DatePickerTokens.CalendarOuterPadDip, DatePickerTokens.CalendarOuterPadDip, DatePickerTokens.CalendarOuterPadDip, DatePickerTokens.CalendarOuterPadDip),
                DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' A Nothing layout context still produces a usable size context through
        ''' EnsureContext(Nothing), so GetPreferredLayoutSize and GetMinLayoutSize never pass
        ''' Nothing on.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Skips drawing for a missing canvas or context, or for bounds one pixel or smaller.
            ' In those cases the stored hit rectangles keep the values from the previous render.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            _contract.AssertConsumable()

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim theme = ctx.Theme
            If theme Is Nothing Then Return
            Dim surface = DRAVOLIOAppThemeContracts.Foundation(theme).Surface
            If surface Is Nothing Then Return

            Dim bounds As SKRect = PixelSnap.SnapRectHalf(pixelBounds)
            ' The plan is kept in _lastLayoutPlan before any drawing, so DrawDayCell later in this
            ' render uses sizes from this same plan.
            Dim plan As DRAVOLIODatePickerCalendarLayoutPlan = DRAVOLIODatePickerCalendarLayoutPlan.Create(ctx, bounds, SizeIntent)
            _lastLayoutPlan = plan
            Dim metricDpi As Single = plan.MetricDpi
            ' The shadow is drawn before the acrylic surface so the surface covers it, and all
            ' content is drawn on top of both.
            _shadowPainter.DrawLayeredShadow(canvas, bounds, _contract, dpi, surface)
            _primitives.DrawAcrylicSurface(canvas, ctx, bounds, dpi, _contract)

            Dim body As SKRect = Inset(bounds, plan.OuterPadPx)
            If body.Width <= 1.0F OrElse body.Height <= 1.0F Then Return

            Dim textColors = ctx.TextColorTheme
            Dim brand = ctx.BrandTheme
            Dim neutral = ctx.NeutralTheme
            ' Each color has a fixed SkiaSharp fallback for when the text, brand or neutral theme
            ' is Nothing, so drawing still works with a partial theme.
            Dim primary As SKColor = If(textColors Is Nothing, SKColors.Black, textColors.PrimaryText)
            Dim secondary As SKColor = If(textColors Is Nothing, SKColors.DimGray, textColors.SecondaryText)
            Dim muted As SKColor = If(textColors Is Nothing, SKColors.Gray, textColors.MutedText)
            Dim disabled As SKColor = If(textColors Is Nothing, SKColors.Gray.WithAlpha(DatePickerTokens.CalendarDisabledAlpha), textColors.DisabledText)
            Dim brandPrimary As SKColor = If(brand Is Nothing, SKColors.DodgerBlue, brand.BrandPrimary)
            Dim onBrand As SKColor = If(textColors Is Nothing, SKColors.White, textColors.OnBrandPrimaryText)
            Dim border As SKColor = If(neutral Is Nothing, SKColors.Gray.WithAlpha(75), neutral.BorderSubtle)
            Dim headerRect As New SKRect(body.Left, body.Top, body.Right, body.Top + plan.HeaderHeightPx)
            DrawHeader(canvas, ctx, headerRect, metricDpi, plan, primary, secondary, border)
            ' In month-and-year mode the day grid is not drawn at all. The selector clears the day
            ' rectangles so a stale day cell cannot be hit in that mode.
            If _calendarMode = CalendarMode.MonthYear Then
                Dim monthYearTop As Single = headerRect.Bottom + plan.InnerPadPx * 0.55F
                Dim monthYearBounds As New SKRect(body.Left, monthYearTop, body.Right, body.Bottom)
                DrawMonthYearSelector(canvas, ctx, monthYearBounds, metricDpi, plan, primary, secondary, muted, disabled, brandPrimary, onBrand, border)
                Return
            End If
            ' The weekday row is optional. Without it the day grid starts directly below the
            ' header gap, and with it one extra CellGapPx separates the two.
            Dim weekdayTop As Single = headerRect.Bottom + plan.InnerPadPx * 0.35F
            Dim daysTop As Single = weekdayTop
            If plan.ShowWeekdays Then
                Dim weekdayRect As New SKRect(body.Left, weekdayTop, body.Right, weekdayTop + plan.WeekdayHeightPx)
                DrawWeekdays(canvas, ctx, weekdayRect, metricDpi, muted)
                daysTop = weekdayRect.Bottom + plan.CellGapPx
            End If
            Dim gridRect As New SKRect(body.Left, daysTop, body.Right, body.Bottom)
            DrawDays(canvas, ctx, gridRect, metricDpi, plan, primary, secondary, muted, disabled, brandPrimary, onBrand, border)
        End Sub

        ''' <summary>
        ''' Lays out two square navigation buttons of NavButtonSizePx, centered vertically against
        ''' the left and right edges, and a title between them. The title is inset by InnerPadPx on
        ''' each side and by 2 dpi vertically, and all three rectangles are stored for hit testing.
        ''' </summary>
        Private Sub DrawHeader(canvas As SKCanvas, ctx As JalriRexContext, header As SKRect, dpi As Single,
                               plan As DRAVOLIODatePickerCalendarLayoutPlan, primaryText As SKColor, secondaryText As SKColor, border As SKColor)
            Dim buttonSide As Single = plan.NavButtonSizePx
            _lastPreviousRect = PixelSnap.SnapRectHalf(New SKRect(header.Left, header.MidY - buttonSide * 0.5F,
                                                                header.Left + buttonSide, header.MidY + buttonSide * 0.5F))
            _lastNextRect = PixelSnap.SnapRectHalf(New SKRect(header.Right - buttonSide, header.MidY - buttonSide * 0.5F,
                                                            header.Right, header.MidY + buttonSide * 0.5F))
            DrawNavButton(canvas, ctx, _lastPreviousRect, dpi, "‹", secondaryText,
                          IsSameHit(_hoverTarget, HitPart.PreviousMonth, -1),
                          IsSameHit(_pressedTarget, HitPart.PreviousMonth, -1))
            DrawNavButton(canvas, ctx, _lastNextRect, dpi, "›", secondaryText,
                          IsSameHit(_hoverTarget, HitPart.NextMonth, -1),
                          IsSameHit(_pressedTarget, HitPart.NextMonth, -1))
            _lastTitleRect = PixelSnap.SnapRectHalf(New SKRect(_lastPreviousRect.Right + plan.InnerPadPx, header.Top + 2.0F * dpi,
                                                              _lastNextRect.Left - plan.InnerPadPx, header.Bottom - 2.0F * dpi))
            ' The title text is culture-formatted month and year in day mode, and a fixed prompt
            ' in month-and-year mode.
            Dim titleText As String = If(_calendarMode = CalendarMode.MonthYear,
                                         "Select month and year",
                                         _displayMonth.ToString("MMMM yyyy", CultureInfo.CurrentCulture))
            Dim hoverTitle As Boolean = IsSameHit(_hoverTarget, HitPart.MonthYearTitle, -1)
            Dim pressedTitle As Boolean = IsSameHit(_pressedTarget, HitPart.MonthYearTitle, -1)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                ' The pressed fill wins over the hover fill. In month-and-year mode the title
                ' keeps the hover fill even when the pointer is elsewhere, which marks the
                ' selector as open.
                If pressedTitle Then
                    fill.Color = secondaryText.WithAlpha(DatePickerTokens.CalendarPressedAlpha)
                    canvas.DrawRoundRect(_lastTitleRect, _lastTitleRect.Height * 0.36F, _lastTitleRect.Height * 0.36F, fill)
                ElseIf hoverTitle OrElse _calendarMode = CalendarMode.MonthYear Then
                    fill.Color = secondaryText.WithAlpha(DatePickerTokens.CalendarHoverAlpha)
                    canvas.DrawRoundRect(_lastTitleRect, _lastTitleRect.Height * 0.36F, _lastTitleRect.Height * 0.36F, fill)
                End If
            End Using
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, titleText, _lastTitleRect, dpi, DRAVOLIOTextStyle.Body,
                                                       primaryText, TypographyTextPrimitives.TextAlign.Center)

            ' The divider stroke is at least one pixel wide, even when dpi is below 1.
            Using divider As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke,
                                                 .StrokeWidth = Math.Max(1.0F, 1.0F * dpi), .Color = border.WithAlpha(90)}
                canvas.DrawLine(header.Left, header.Bottom, header.Right, header.Bottom, divider)
            End Using
        End Sub

        Private Sub DrawNavButton(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single, glyph As String,
                                  color As SKColor, hover As Boolean, pressed As Boolean)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                If pressed Then
                    fill.Color = color.WithAlpha(DatePickerTokens.CalendarPressedAlpha)
                    canvas.DrawRoundRect(rect, rect.Height * 0.35F, rect.Height * 0.35F, fill)
                ElseIf hover Then
                    fill.Color = color.WithAlpha(DatePickerTokens.CalendarHoverAlpha)
                    canvas.DrawRoundRect(rect, rect.Height * 0.35F, rect.Height * 0.35F, fill)
                End If
            End Using
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, glyph, rect, dpi, DRAVOLIOTextStyle.Title, color,
                                                       TypographyTextPrimitives.TextAlign.Center)
        End Sub

        ''' <summary>
        ''' Stacks two sections. The first has the Month label and a 4 by 3 month grid, with a total
        ''' height of MonthSelectorHeightPx. After a 1.8 gap comes the year range label and a 5 by 4
        ''' year grid that fills down to the bottom.
        ''' </summary>
        Private Sub DrawMonthYearSelector(canvas As SKCanvas, ctx As JalriRexContext, selector As SKRect, dpi As Single,
                                          plan As DRAVOLIODatePickerCalendarLayoutPlan, primaryText As SKColor,
                                          secondaryText As SKColor, mutedText As SKColor, disabledText As SKColor,
                                          brandPrimary As SKColor, onBrand As SKColor, border As SKColor)
            selector = PixelSnap.SnapRectHalf(selector)
            ' Both records are cleared first, so that cells skipped by a too-small grid later in
            ' this method leave empty rectangles instead of stale ones.
            ClearDayTargets()
            ClearSelectorTargets()

            ' The gap is capped at CellGapPx and at one twentieth of the smaller side of the
            ' selector. For a selector 280 wide by 200 high with CellGapPx 8, the cap is min(8,
            ' 10), which gives 8.
            Dim selectorGap As Single = Math.Min(plan.CellGapPx,
                                                 Math.Max(0.0F, Math.Min(selector.Width / 20.0F, selector.Height / 20.0F)))
            Dim labelHeight As Single = plan.SelectorLabelHeightPx
            Dim monthHeight As Single = plan.MonthSelectorHeightPx
            Dim yearTop As Single = selector.Top + monthHeight + selectorGap * 1.8F
            Dim monthLabelRect As New SKRect(selector.Left, selector.Top, selector.Right, selector.Top + monthHeight)
            Dim yearGridRect As New SKRect(selector.Left, yearTop + labelHeight + selectorGap * 0.7F, selector.Right, selector.Bottom)

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Month",
                                                       New SKRect(monthLabelRect.Left, monthLabelRect.Top,
                                                                  monthLabelRect.Right, monthLabelRect.Top + labelHeight),
                                                       dpi, DRAVOLIOTextStyle.Small, mutedText,
                                                       TypographyTextPrimitives.TextAlign.Left)
            Dim monthRect As New SKRect(monthLabelRect.Left, monthLabelRect.Top + labelHeight + selectorGap * 0.7F,
                                        monthLabelRect.Right, monthLabelRect.Bottom)
            DrawMonthGrid(canvas, ctx, monthRect, dpi, plan, primaryText, secondaryText, disabledText, brandPrimary, onBrand, border)

            Dim yearLabelRect As New SKRect(selector.Left, yearTop, selector.Right, yearTop + labelHeight)
            ' The upper year shown is start + 19, matching the 20 chips that DrawYearGrid draws
            ' from the same start.
            Dim rangeText As String = String.Format(CultureInfo.CurrentCulture, "Year {0}-{1}", _yearWindowStart, _yearWindowStart + 19)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, rangeText, yearLabelRect, dpi, DRAVOLIOTextStyle.Small, mutedText,
                                                       TypographyTextPrimitives.TextAlign.Left)
            DrawYearGrid(canvas, ctx, yearGridRect, dpi, plan, primaryText, secondaryText, disabledText, brandPrimary, onBrand, border)
        End Sub

        Private Sub DrawMonthGrid(canvas As SKCanvas, ctx As JalriRexContext, grid As SKRect, dpi As Single,
                                  plan As DRAVOLIODatePickerCalendarLayoutPlan, primaryText As SKColor, secondaryText As SKColor,
                                  disabledText As SKColor, brandPrimary As SKColor, onBrand As SKColor, border As SKColor)
            Dim format As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            Dim selectorGap As Single = Math.Min(plan.CellGapPx,
                                                 Math.Max(0.0F, Math.Min(grid.Width / 12.0F, grid.Height / 12.0F)))
            ' Four columns with three gaps between them. For a grid 280 wide with a gap of 4, the
            ' width is (280 - 12) / 4, which gives 67. Rows split the height over three rows with
            ' two gaps.
            Dim cellWidth As Single = (grid.Width - selectorGap * 3.0F) / 4.0F
            Dim cellHeight As Single = (grid.Height - selectorGap * 2.0F) / 3.0F
            ' The method returns before recording any cells when they would be a pixel or less.
            ' Because the caller has already cleared the records, no month chip can then be hit.
            If cellWidth <= 1.0F OrElse cellHeight <= 1.0F OrElse grid.Width <= 1.0F OrElse grid.Height <= 1.0F Then Return

            For index As Integer = 0 To 11
                Dim row As Integer = index \ 4
                Dim column As Integer = index Mod 4
                Dim monthValue As Integer = index + 1
                Dim cell As New SKRect(grid.Left + column * (cellWidth + selectorGap),
                                       grid.Top + row * (cellHeight + selectorGap),
                                       grid.Left + column * (cellWidth + selectorGap) + cellWidth,
                                       grid.Top + row * (cellHeight + selectorGap) + cellHeight)
                cell = PixelSnap.SnapRectHalf(cell)
                _lastMonthCells(index) = cell
                _lastMonthValues(index) = monthValue

                Dim selected As Boolean = monthValue = _pendingMonth
                ' A month chip is enabled when any day of that month in the displayed year lies
                ' inside the range. This is the same check ApplyMonthYear makes before it accepts
                ' a month chip click.
                Dim allowed As Boolean = IsMonthAllowed(_displayMonth.Year, monthValue)
                Dim hover As Boolean = IsSameHit(_hoverTarget, HitPart.MonthChip, index)
                Dim pressed As Boolean = IsSameHit(_pressedTarget, HitPart.MonthChip, index)
                ' The index is clamped to the name array. If the culture supplies a blank
                ' abbreviation, a two-digit month number such as 03 is shown instead.
                Dim label As String = format.AbbreviatedMonthNames(Math.Max(0, Math.Min(format.AbbreviatedMonthNames.Length - 1, index)))
                If String.IsNullOrWhiteSpace(label) Then
                    label = monthValue.ToString("00", CultureInfo.CurrentCulture)
                End If
                Dim textColor As SKColor = If(allowed, primaryText, disabledText)
                DrawSelectorChip(canvas, ctx, cell, dpi, label, selected, allowed, hover, pressed, textColor,
                                 secondaryText, brandPrimary, onBrand, border)
            Next
        End Sub

        Private Sub DrawYearGrid(canvas As SKCanvas, ctx As JalriRexContext, grid As SKRect, dpi As Single,
                                 plan As DRAVOLIODatePickerCalendarLayoutPlan, primaryText As SKColor, secondaryText As SKColor,
                                 disabledText As SKColor, brandPrimary As SKColor, onBrand As SKColor, border As SKColor)
            Dim selectorGap As Single = Math.Min(plan.CellGapPx,
                                                 Math.Max(0.0F, Math.Min(grid.Width / 14.0F, grid.Height / 14.0F)))
            ' Five columns and four rows give 20 chips, one per year in the window. The cell size
            ' is worked out like the month grid, only with more columns and rows.
            Dim cellWidth As Single = (grid.Width - selectorGap * 4.0F) / 5.0F
            Dim cellHeight As Single = (grid.Height - selectorGap * 3.0F) / 4.0F
            If cellWidth <= 1.0F OrElse cellHeight <= 1.0F OrElse grid.Width <= 1.0F OrElse grid.Height <= 1.0F Then Return

            For index As Integer = 0 To 19
                Dim row As Integer = index \ 5
                Dim column As Integer = index Mod 5
                Dim yearValue As Integer = _yearWindowStart + index
                Dim cell As New SKRect(grid.Left + column * (cellWidth + selectorGap),
                                       grid.Top + row * (cellHeight + selectorGap),
                                       grid.Left + column * (cellWidth + selectorGap) + cellWidth,
                                       grid.Top + row * (cellHeight + selectorGap) + cellHeight)
                cell = PixelSnap.SnapRectHalf(cell)
                _lastYearCells(index) = cell
                _lastYearValues(index) = yearValue

                ' A year chip is enabled when _pendingMonth in that year overlaps the range, which
                ' matches what ApplyMonthYear will accept. The selected chip is the displayed
                ' year.
                Dim allowed As Boolean = IsMonthAllowed(yearValue, _pendingMonth)
                Dim selected As Boolean = yearValue = _displayMonth.Year
                Dim hover As Boolean = IsSameHit(_hoverTarget, HitPart.YearChip, index)
                Dim pressed As Boolean = IsSameHit(_pressedTarget, HitPart.YearChip, index)
                Dim textColor As SKColor = If(allowed, primaryText, disabledText)
                DrawSelectorChip(canvas, ctx, cell, dpi, yearValue.ToString(CultureInfo.CurrentCulture), selected, allowed,
                                 hover, pressed, textColor, secondaryText, brandPrimary, onBrand, border)
            Next
        End Sub

        Private Sub DrawSelectorChip(canvas As SKCanvas, ctx As JalriRexContext, cell As SKRect, dpi As Single, text As String,
                                     selected As Boolean, allowed As Boolean, hover As Boolean, pressed As Boolean,
                                     textColor As SKColor, secondaryText As SKColor, brandPrimary As SKColor,
                                     onBrand As SKColor, border As SKColor)
            ' The radius is 28 percent of the chip height, but never less than 5 dpi.
            Dim radius As Single = Math.Max(5.0F * dpi, cell.Height * 0.28F)
            Using fill As New SKPaint() With {.IsAntialias = True}
                ' The selected fill takes priority over the pressed and hover fills, and disabled
                ' chips never show hover or press feedback.
                If selected Then
                    fill.Style = SKPaintStyle.Fill
                    fill.Color = brandPrimary.WithAlpha(DatePickerTokens.CalendarSelectedFillAlpha)
                    canvas.DrawRoundRect(cell, radius, radius, fill)
                ElseIf allowed AndAlso pressed Then
                    fill.Style = SKPaintStyle.Fill
                    fill.Color = brandPrimary.WithAlpha(DatePickerTokens.CalendarPressedAlpha)
                    canvas.DrawRoundRect(cell, radius, radius, fill)
                ElseIf allowed AndAlso hover Then
                    fill.Style = SKPaintStyle.Fill
                    fill.Color = brandPrimary.WithAlpha(DatePickerTokens.CalendarHoverAlpha)
                    canvas.DrawRoundRect(cell, radius, radius, fill)
                End If

                ' The selected chip also gets a border ring, inset by one dpi so the stroke stays
                ' inside the filled shape.
                If selected Then
                    fill.Style = SKPaintStyle.Stroke
                    fill.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                    fill.Color = border.WithAlpha(150)
                    canvas.DrawRoundRect(Inset(cell, 1.0F * dpi), radius, radius, fill)
                End If
            End Using

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, cell, dpi, DRAVOLIOTextStyle.Small,
                                                       If(selected, onBrand, textColor),
                                                       TypographyTextPrimitives.TextAlign.Center)
        End Sub

        ''' <summary>
        ''' Starts the row at the culture's FirstDayOfWeek and wraps around with Mod 7. With Monday
        ''' (1) first, column 6 gives (1 + 6) Mod 7, which is 0, so Sunday comes last.
        ''' </summary>
        Private Sub DrawWeekdays(canvas As SKCanvas, ctx As JalriRexContext, row As SKRect, dpi As Single, color As SKColor)
            Dim format As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            Dim names As String() = format.AbbreviatedDayNames
            Dim firstDay As Integer = CInt(format.FirstDayOfWeek)
            Dim cellWidth As Single = row.Width / 7.0F
            For i As Integer = 0 To 6
                Dim dayValue As Integer = (firstDay + i) Mod 7
                Dim cell As New SKRect(row.Left + i * cellWidth, row.Top, row.Left + (i + 1) * cellWidth, row.Bottom)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, names(dayValue), PixelSnap.SnapRectHalf(cell), dpi,
                                                           DRAVOLIOTextStyle.Small, color, TypographyTextPrimitives.TextAlign.Center)
            Next
        End Sub

        Private Sub DrawDays(canvas As SKCanvas, ctx As JalriRexContext, grid As SKRect, dpi As Single,
                             plan As DRAVOLIODatePickerCalendarLayoutPlan, primaryText As SKColor, secondaryText As SKColor,
                             mutedText As SKColor, disabledText As SKColor, brandPrimary As SKColor,
                             onBrand As SKColor, border As SKColor)
            Dim format As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            Dim first As DateTime = _displayMonth
            ' Counts the days of the previous month shown before the first. If the first falls on
            ' Wednesday (3) and the week starts Monday (1), (7 + 3 - 1) Mod 7 gives 2 leading
            ' days. Adding 7 keeps the value non-negative before Mod.
            Dim leadingDays As Integer = (7 + CInt(first.DayOfWeek) - CInt(format.FirstDayOfWeek)) Mod 7
            Dim firstVisible As DateTime = first.AddDays(-leadingDays)
            Dim cellGap As Single = Math.Min(plan.CellGapPx, Math.Max(0.0F, Math.Min(grid.Width / 18.0F, grid.Height / 18.0F)))
            Dim cellWidth As Single = (grid.Width - cellGap * 6.0F) / 7.0F
            ' The cell height never drops below CellMinHeightPx, so on a short grid the rows can
            ' extend past its bottom edge.
            Dim cellHeight As Single = Math.Max(plan.CellMinHeightPx, (grid.Height - cellGap * 5.0F) / 6.0F)
            If cellWidth <= 1.0F OrElse cellHeight <= 1.0F OrElse grid.Width <= 1.0F OrElse grid.Height <= 1.0F Then
                ' Clears the day record so that hit testing finds no cells when nothing was drawn.
                ClearDayTargets()
                Return
            End If

            Dim today As DateTime = DateTime.Today
            ' Always draws 42 cells. At most 6 leading days plus 31 month days is 37, so every
            ' month fits, and trailing days of the next month fill the rest of the grid.
            For i As Integer = 0 To 41
                Dim row As Integer = i \ 7
                Dim dayColumn As Integer = i Mod 7
                Dim item As DateTime = firstVisible.AddDays(i)
                Dim cell As New SKRect(grid.Left + dayColumn * (cellWidth + cellGap),
                                       grid.Top + row * (cellHeight + cellGap),
                                       grid.Left + dayColumn * (cellWidth + cellGap) + cellWidth,
                                       grid.Top + row * (cellHeight + cellGap) + cellHeight)
                cell = PixelSnap.SnapRectHalf(cell)
                _lastDayCells(i) = cell
                _lastDayDates(i) = item

                Dim inMonth As Boolean = item.Month = _displayMonth.Month AndAlso item.Year = _displayMonth.Year
                Dim allowed As Boolean = IsDateAllowed(item)
                Dim selected As Boolean = _selectedDate.HasValue AndAlso _selectedDate.Value.Date = item.Date
                ' DateTime.Today is read once per render, so all 42 cells in one render compare
                ' against the same day.
                Dim isToday As Boolean = today = item.Date
                Dim hover As Boolean = IsSameHit(_hoverTarget, HitPart.DayCell, i)
                Dim pressed As Boolean = IsSameHit(_pressedTarget, HitPart.DayCell, i)
                DrawDayCell(canvas, ctx, cell, dpi, item, inMonth, allowed, selected, isToday, hover, pressed,
                            primaryText, secondaryText, mutedText, disabledText, brandPrimary, onBrand, border)
            Next
        End Sub

        Private Sub DrawDayCell(canvas As SKCanvas, ctx As JalriRexContext, cell As SKRect, dpi As Single, value As DateTime,
                                inMonth As Boolean, allowed As Boolean, selected As Boolean, isToday As Boolean,
                                hover As Boolean, pressed As Boolean, primaryText As SKColor, secondaryText As SKColor,
                                mutedText As SKColor, disabledText As SKColor, brandPrimary As SKColor,
                                onBrand As SKColor, border As SKColor)
            ' The corner radius is at least 4 pixels and comes from the current layout plan once
            ' one exists.
            Dim radius As Single = Math.Max(4.0F, If(_lastLayoutPlan Is Nothing, DatePickerTokens.CalendarSelectedRadiusDip * dpi, _lastLayoutPlan.SelectedRadiusPx))
            Using fill As New SKPaint() With {.IsAntialias = True}
                If selected Then
                    fill.Style = SKPaintStyle.Fill
                    fill.Color = brandPrimary.WithAlpha(DatePickerTokens.CalendarSelectedFillAlpha)
                    canvas.DrawRoundRect(cell, radius, radius, fill)
                ElseIf allowed AndAlso pressed Then
                    fill.Style = SKPaintStyle.Fill
                    fill.Color = brandPrimary.WithAlpha(DatePickerTokens.CalendarPressedAlpha)
                    canvas.DrawRoundRect(cell, radius, radius, fill)
                ElseIf allowed AndAlso hover Then
                    fill.Style = SKPaintStyle.Fill
                    fill.Color = brandPrimary.WithAlpha(DatePickerTokens.CalendarHoverAlpha)
                    canvas.DrawRoundRect(cell, radius, radius, fill)
                End If
                ' The today ring is drawn only on a day that is not selected, so it never overlaps
                ' the selected fill.
                If isToday AndAlso Not selected Then
                    fill.Style = SKPaintStyle.Stroke
                    fill.StrokeWidth = Math.Max(1.0F, If(_lastLayoutPlan Is Nothing, DatePickerTokens.CalendarTodayRingDip * dpi, _lastLayoutPlan.RingStrokePx))
                    fill.Color = border.WithAlpha(180)
                    canvas.DrawRoundRect(Inset(cell, 1.0F * dpi), radius, radius, fill)
                End If
            End Using

            ' Text color priority: out-of-range days are disabled first, then the selected day
            ' uses onBrand, then days of the neighboring months are faded, and all other days use
            ' the primary color.
            Dim text As SKColor
            If Not allowed Then
                text = disabledText
            ElseIf selected Then
                text = onBrand
            ElseIf Not inMonth Then
                text = mutedText.WithAlpha(DatePickerTokens.CalendarOutsideMonthAlpha)
            Else
                text = primaryText
            End If
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, value.Day.ToString(CultureInfo.CurrentCulture), cell, dpi,
                                                       DRAVOLIOTextStyle.Body, text, TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim target = HitTestTarget(ptPx)
            ' The method returns early when the hovered target is unchanged, so simply moving
            ' within one cell does not repaint.
            If SameHit(_hoverTarget, target) Then Return
            _hoverTarget = target
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then Return False
            RequestFocus()
            ' Records what was under the pointer at press time. OnMouseUp acts only when the
            ' release lands on the same target, so dragging off a cell cancels the click.
            _pressedTarget = HitTestTarget(ptPx)
            InvalidateVisual()
            ' Reports the press as handled only when it landed on some target.
            Return _pressedTarget.Part <> HitPart.None
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then Return False

            ' The press is taken and cleared before hit testing, so the pressed highlight is gone
            ' in the repaint even when nothing fires.
            Dim pressed = _pressedTarget
            _pressedTarget = Nothing
            Dim released = HitTestTarget(ptPx)
            ' SameHit also compares the dates, so a day cell whose date changed between press and
            ' release does not count as the same target.
            If SameHit(pressed, released) Then
                Select Case released.Part
                    Case HitPart.PreviousMonth
                        ' In month-and-year mode the arrows page the year window by 20 years. In
                        ' day mode they move by one month, with no range check, so a month can be
                        ' shown whose days are all disabled.
                        If _calendarMode = CalendarMode.MonthYear Then
                            MoveYearWindow(-MonthYearWindowPageSizeYears)
                        Else
                            MoveMonth(-1)
                        End If
                    Case HitPart.NextMonth
                        If _calendarMode = CalendarMode.MonthYear Then
                            MoveYearWindow(MonthYearWindowPageSizeYears)
                        Else
                            MoveMonth(1)
                        End If
                    Case HitPart.MonthYearTitle
                        ToggleMonthYearSelector()
                    Case HitPart.MonthChip
                        ' Month chips are applied with the displayed year, and year chips with
                        ' _pendingMonth. Either one returns to day mode through ApplyMonthYear,
                        ' but only when the resulting month is allowed.
                        If released.Index >= 0 AndAlso released.Index < _lastMonthValues.Length Then
                            Dim monthValue = Math.Max(1, Math.Min(12, _lastMonthValues(released.Index)))
                            ApplyMonthYear(_displayMonth.Year, monthValue)
                        End If
                    Case HitPart.YearChip
                        If released.Index >= 0 AndAlso released.Index < _lastYearValues.Length Then
                            ApplyMonthYear(_lastYearValues(released.Index), _pendingMonth)
                        End If
                    Case HitPart.DayCell
                        ' Clicking a day outside the range does nothing. An allowed day sets
                        ' _selectedDate and calls _onDateSelected; it does not change the shown
                        ' month.
                        If IsDateAllowed(released.Value) Then
                            _selectedDate = released.Value.Date
                            _onDateSelected?.Invoke(released.Value.Date)
                        End If
                End Select
            End If

            InvalidateVisual()
            ' The return value depends on the press, not the release, so a release after a press
            ' on a target is reported as handled even when no action ran.
            Return pressed.Part <> HitPart.None
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' Both targets are cleared, so no highlight lingers and a later release outside the
            ' view cannot complete a click.
            _hoverTarget = Nothing
            _pressedTarget = Nothing
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            _hoverTarget = Nothing
            _pressedTarget = Nothing
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As System.Windows.Forms.Keys) As Boolean
            Select Case keyCode
                ' The arrow keys move the highlighted day by one day or one week through
                ' MoveKeyboardDate. This happens even in month-and-year mode, and the shown month
                ' follows the new day.
                Case System.Windows.Forms.Keys.Left
                    MoveKeyboardDate(-1)
                    Return True
                Case System.Windows.Forms.Keys.Right
                    MoveKeyboardDate(1)
                    Return True
                Case System.Windows.Forms.Keys.Up
                    MoveKeyboardDate(-7)
                    Return True
                Case System.Windows.Forms.Keys.Down
                    MoveKeyboardDate(7)
                    Return True
                Case System.Windows.Forms.Keys.PageUp
                    If _calendarMode = CalendarMode.MonthYear Then
                        MoveYearWindow(-MonthYearWindowPageSizeYears)
                    Else
                        MoveMonth(-1)
                    End If
                    Return True
                Case System.Windows.Forms.Keys.PageDown
                    If _calendarMode = CalendarMode.MonthYear Then
                        MoveYearWindow(MonthYearWindowPageSizeYears)
                    Else
                        MoveMonth(1)
                    End If
                    Return True
                Case System.Windows.Forms.Keys.Home
                    ' Home and End jump to the first and the last day of the shown month.
                    ' DaysInMonth accounts for leap years.
                    MoveKeyboardTo(New DateTime(_displayMonth.Year, _displayMonth.Month, 1))
                    Return True
                Case System.Windows.Forms.Keys.End
                    MoveKeyboardTo(New DateTime(_displayMonth.Year, _displayMonth.Month, DateTime.DaysInMonth(_displayMonth.Year, _displayMonth.Month)))
                    Return True
                ' In day mode Enter or Space commits the highlighted day, or the first of the
                ' shown month when nothing is selected, as long as that day is in range.
                Case System.Windows.Forms.Keys.Enter, System.Windows.Forms.Keys.Space
                    If _calendarMode = CalendarMode.MonthYear Then
                        ToggleMonthYearSelector()
                    Else
                        Dim target = ResolveKeyboardDate()
                        If IsDateAllowed(target) Then
                            _selectedDate = target.Date
                            _onDateSelected?.Invoke(target.Date)
                        End If
                    End If
                    Return True
                ' Escape only closes the month-and-year selector. In day mode it falls through and
                ' returns False, so the key is reported as unhandled.
                Case System.Windows.Forms.Keys.Escape
                    If _calendarMode = CalendarMode.MonthYear Then
                        _calendarMode = CalendarMode.Days
                        InvalidateVisual()
                        Return True
                    End If
            End Select
            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The header rectangles are tested first, so they take priority. After them, only the
        ''' grids of the current mode are searched, with the day grid used only in day mode. Each
        ''' hit carries its index and the date it stands for.
        ''' </summary>
        Private Function HitTestTarget(ptPx As SKPoint) As HitTarget
            If _lastPreviousRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.PreviousMonth, .Index = -1, .Value = _displayMonth.AddMonths(-1)}
            If _lastNextRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.NextMonth, .Index = -1, .Value = _displayMonth.AddMonths(1)}
            If _lastTitleRect.Contains(ptPx.X, ptPx.Y) Then Return New HitTarget With {.Part = HitPart.MonthYearTitle, .Index = -1, .Value = _displayMonth}
            If _calendarMode = CalendarMode.MonthYear Then
                For index As Integer = 0 To _lastMonthCells.Length - 1
                    If _lastMonthCells(index).Contains(ptPx.X, ptPx.Y) Then
                        Return New HitTarget With {.Part = HitPart.MonthChip, .Index = index, .Value = New DateTime(_displayMonth.Year, Math.Max(1, Math.Min(12, _lastMonthValues(index))), 1)}
                    End If
                Next
                For index As Integer = 0 To _lastYearCells.Length - 1
                    If _lastYearCells(index).Contains(ptPx.X, ptPx.Y) Then
                        ' The year and month are clamped into the valid DateTime range before the
                        ' value is built, because the year record can hold zeros after
                        ' ClearSelectorTargets.
                        Return New HitTarget With {.Part = HitPart.YearChip, .Index = index, .Value = New DateTime(Math.Max(1, Math.Min(9999, _lastYearValues(index))), Math.Max(1, Math.Min(12, _pendingMonth)), 1)}
                    End If
                Next
                Return New HitTarget With {.Part = HitPart.None, .Index = -1, .Value = DateTime.MinValue}
            End If
            For index As Integer = 0 To _lastDayCells.Length - 1
                If _lastDayCells(index).Contains(ptPx.X, ptPx.Y) Then
                    Return New HitTarget With {.Part = HitPart.DayCell, .Index = index, .Value = _lastDayDates(index)}
                End If
            Next
            Return New HitTarget With {.Part = HitPart.None, .Index = -1, .Value = DateTime.MinValue}
        End Function

        Private Shared Function SameHit(a As HitTarget, b As HitTarget) As Boolean
            Return a.Part = b.Part AndAlso a.Index = b.Index AndAlso a.Value.Date = b.Value.Date
        End Function

        Private Shared Function IsSameHit(target As HitTarget, part As HitPart, index As Integer) As Boolean
            ' A negative index matches any index, which is how the header parts, all of which use
            ' -1, are compared.
            Return target.Part = part AndAlso (index < 0 OrElse target.Index = index)
        End Function

        Private Sub MoveMonth(delta As Integer)
            _displayMonth = _displayMonth.AddMonths(delta)
            _pendingMonth = _displayMonth.Month
            ResetYearWindow()
            _onDisplayMonthChanged?.Invoke(_displayMonth)
            InvalidateVisual()
        End Sub

        Private Sub ToggleMonthYearSelector()
            If _calendarMode = CalendarMode.MonthYear Then
                _calendarMode = CalendarMode.Days
            Else
                _calendarMode = CalendarMode.MonthYear
                _pendingMonth = _displayMonth.Month
                ResetYearWindow()
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Centers a 20-year page on the displayed year where possible and keeps it inside the
        ''' radius and the 1 to 9999 range. For year 500 the limits are 400 and 600, the highest
        ''' start is 581, and the start becomes 500 - 9, which gives 491, so the page is 491 to 510.
        ''' For year 1 the start clamps up to 1.
        ''' </summary>
        Private Sub ResetYearWindow()
            Dim min = Math.Max(1, _displayMonth.Year - MonthYearWindowRadiusYears)
            Dim max = Math.Min(9999, _displayMonth.Year + MonthYearWindowRadiusYears)
            Dim clampedStart = Math.Max(min, max - 19)
            _yearWindowStart = Math.Max(min, Math.Min(clampedStart, _displayMonth.Year - 9))
        End Sub

        ''' <summary>
        ''' Pages the window by deltaYears but keeps the start between the radius minimum and max -
        ''' 19. From start 491 with display year 500, repeated +20 steps stop at 581, which shows
        ''' 581 to 600.
        ''' </summary>
        Private Sub MoveYearWindow(deltaYears As Integer)
            Dim min = Math.Max(1, _displayMonth.Year - MonthYearWindowRadiusYears)
            Dim max = Math.Min(9999, _displayMonth.Year + MonthYearWindowRadiusYears)
            Dim clampedMax = Math.Max(min, max - 19)
            _yearWindowStart = Math.Max(min, Math.Min(clampedMax, _yearWindowStart + deltaYears))
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Out-of-range input is clamped first. A month that has no day inside the range is ignored
        ''' silently, and the view then stays in month-and-year mode.
        ''' </summary>
        Private Sub ApplyMonthYear(yearValue As Integer, monthValue As Integer)
            yearValue = Math.Max(1, Math.Min(9999, yearValue))
            monthValue = Math.Max(1, Math.Min(12, monthValue))
            If IsMonthAllowed(yearValue, monthValue) Then
                _displayMonth = New DateTime(yearValue, monthValue, 1)
                _pendingMonth = _displayMonth.Month
                _calendarMode = CalendarMode.Days
                ResetYearWindow()
                _onDisplayMonthChanged?.Invoke(_displayMonth)
                InvalidateVisual()
            End If
        End Sub

        Private Sub MoveKeyboardDate(deltaDays As Integer)
            MoveKeyboardTo(ResolveKeyboardDate().AddDays(deltaDays))
        End Sub

        ''' <summary>
        ''' A target outside the range is moved to the nearest bound instead of being rejected, so
        ''' the keyboard stops at the edges. The shown month follows the highlighted day, but
        ''' _onDateSelected is not called here.
        ''' </summary>
        Private Sub MoveKeyboardTo(value As DateTime)
            Dim normalized As DateTime = value.Date
            If Not IsDateAllowed(normalized) Then
                normalized = ClampToRange(normalized)
            End If
            _selectedDate = normalized
            _displayMonth = DRAVOLIODatePicker.FirstOfMonth(normalized)
            _pendingMonth = _displayMonth.Month
            ResetYearWindow()
            _onDisplayMonthChanged?.Invoke(_displayMonth)
            InvalidateVisual()
        End Sub

        Private Function ResolveKeyboardDate() As DateTime
            ' Falls back to the first of the shown month when no date is selected.
            Return If(_selectedDate.HasValue, _selectedDate.Value.Date, _displayMonth)
        End Function

        Private Function IsDateAllowed(value As DateTime) As Boolean
            Dim target As DateTime = value.Date
            If _minimumDate.HasValue AndAlso target < _minimumDate.Value Then Return False
            If _maximumDate.HasValue AndAlso target > _maximumDate.Value Then Return False
            Return True
        End Function

        ''' <summary>
        ''' The minimum is applied before the maximum, so when the minimum is later than the
        ''' maximum, the maximum is returned.
        ''' </summary>
        Private Function ClampToRange(value As DateTime) As DateTime
            Dim target = value.Date
            If _minimumDate.HasValue AndAlso target < _minimumDate.Value Then target = _minimumDate.Value
            If _maximumDate.HasValue AndAlso target > _maximumDate.Value Then target = _maximumDate.Value
            Return target
        End Function

        ''' <summary>
        ''' A month is allowed when its first-to-last-day span overlaps the range. With a minimum on
        ''' the 15th of a month, that month's last day is still on or after the minimum, so the
        ''' month stays allowed.
        ''' </summary>
        Private Function IsMonthAllowed(yearValue As Integer, monthValue As Integer) As Boolean
            yearValue = Math.Max(1, Math.Min(9999, yearValue))
            monthValue = Math.Max(1, Math.Min(12, monthValue))
            Dim first = New DateTime(yearValue, monthValue, 1)
            Dim last = New DateTime(yearValue, monthValue, DateTime.DaysInMonth(yearValue, monthValue))
            If _minimumDate.HasValue AndAlso last < _minimumDate.Value.Date Then Return False
            If _maximumDate.HasValue AndAlso first > _maximumDate.Value.Date Then Return False
            Return True
        End Function

        Private Shared Function NormalizeNullableDate(value As DateTime?) As DateTime?
            If Not value.HasValue Then Return Nothing
            Return value.Value.Date
        End Function

        Private Sub ClearDayTargets()
            For index As Integer = 0 To _lastDayCells.Length - 1
                _lastDayCells(index) = SKRect.Empty
                _lastDayDates(index) = DateTime.MinValue
            Next
        End Sub

        Private Sub ClearSelectorTargets()
            For index As Integer = 0 To _lastMonthCells.Length - 1
                _lastMonthCells(index) = SKRect.Empty
                _lastMonthValues(index) = 0
            Next
            For index As Integer = 0 To _lastYearCells.Length - 1
                _lastYearCells(index) = SKRect.Empty
                _lastYearValues(index) = 0
            Next
        End Sub

        Private Enum HitPart
            None
            PreviousMonth
            NextMonth
            DayCell
            MonthYearTitle
            MonthChip
            YearChip
        End Enum

        Private Structure HitTarget
            Friend Part As HitPart
            Friend Index As Integer
            Friend Value As DateTime
        End Structure

        ''' <summary>
        ''' Shrinks the rectangle by amount on every side and snaps the result. The selection ring
        ''' and the today ring use it, and Render uses it for the outer padding.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return PixelSnap.SnapRectHalf(New SKRect(rect.Left + amount, rect.Top + amount,
                                                     rect.Right - amount, rect.Bottom - amount))
        End Function
    End Class
End Namespace
