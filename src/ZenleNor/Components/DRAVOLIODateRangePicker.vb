' Composes two child date pickers into one inclusive range control. Public setters, keyboard keys
' and the children's own SelectedDateChanged events all pass through SetStartDateInternal,
' SetEndDateInternal or SetRangeInternal. These clamp to the optional bounds and order the
' endpoints. SetRangeNormalized then writes both children and re-derives their cross-limits, while
' _synchronizingEndpoints suppresses the child events and the committed fields decide whether
' RangeChanged fires. Layout places the pickers side by side with an arrow slot between them, or
' stacks them when space is narrow but tall enough, and Render draws only that arrow from the
' separator rectangle cached by the last layout.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Values.TypographyTextPrimitives
Imports ZenleNor.Values.DRAVOLIOTypography

Namespace ZenleNor.Components

    ''' <summary>
    ''' Small DRAVOLIO-native composite for selecting an inclusive date range from two conventional date pickers.
    ''' The range policy lives in this control while the two child pickers hold the endpoints.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODateRangePicker

        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

#Region "Private Fields"

        ''' <summary>
        ''' Resolved once for the type when the class is first used; Render asserts it is consumable
        ''' before drawing anything.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODateRangePicker))
        ''' <summary>
        ''' The two children hold the displayed endpoint values; StartDate and EndDate read straight
        ''' from them rather than from a separate field.
        ''' </summary>
        Private ReadOnly _startPicker As DRAVOLIODatePicker
        Private ReadOnly _endPicker As DRAVOLIODatePicker
        ''' <summary>
        ''' Set by ApplyEndpointLayout; while True, Render skips the arrow because the pickers sit
        ''' in two rows.
        ''' </summary>
        Private _rangeStackedLayout As Boolean
        ''' <summary>
        ''' Separator rectangle in logical units from the last side-by-side layout; Empty after a
        ''' stacked layout or before any layout, which makes ResolveSeparatorBoundsPx recompute it
        ''' from pixel bounds.
        ''' </summary>
        Private _lastSeparatorBoundsLogical As SKRect = SKRect.Empty
        ''' <summary>
        ''' Optional inclusive bounds, stored as date-only values; when both are set the setters
        ''' keep the minimum at or below the maximum.
        ''' </summary>
        Private _minimumDate As Date? = Nothing
        Private _maximumDate As Date? = Nothing
        ''' <summary>
        ''' True only inside SetRangeNormalized's Try block, so the child event handlers ignore
        ''' writes the control makes itself and do not re-enter the range policy.
        ''' </summary>
        Private _synchronizingEndpoints As Boolean
        ' The range last committed, so a child picker that already holds its new date still counts as a change.
        Private _committedStart As Date?
        ''' <summary>
        ''' Compared with the incoming endpoints in SetRangeNormalized; both start as Nothing, so
        ''' committing an all-empty range first raises no change.
        ''' </summary>
        Private _committedEnd As Date?
        ''' <summary>
        ''' Guards Dispose so handler removal and base disposal run once.
        ''' </summary>
        Private _disposedLocal As Boolean

#End Region

#Region "Events"

        ''' <summary>
        ''' Raised after a committed change to either endpoint when the caller asked for
        ''' notification; listener exceptions are swallowed by RaiseRangeChangedSafe.
        ''' </summary>
        Public Event RangeChanged As EventHandler

#End Region

#Region "Construction And Factory"

        ''' <summary>
        ''' Children are created, wired and added before ApplyEndpointConstraints runs, so both
        ''' pickers start with limits from the still-empty bounds.
        ''' </summary>
        Public Sub New()
            _startPicker = DRAVOLIODatePicker.Create().WithPlaceholder("Start date")
            _endPicker = DRAVOLIODatePicker.Create().WithPlaceholder("End date")
            AddHandler _startPicker.SelectedDateChanged, AddressOf OnStartPickerSelectedDateChanged
            AddHandler _endPicker.SelectedDateChanged, AddressOf OnEndPickerSelectedDateChanged
            ChildLayerInternal.Add(_startPicker)
            ChildLayerInternal.Add(_endPicker)
            ApplyEndpointConstraints()
        End Sub

        ''' <summary>
        ''' Commits the initial range with raiseChanged False, so construction never raises
        ''' RangeChanged; reversed endpoints are swapped, e.g. start on the 10th and end on the 2nd
        ''' become 2nd → 10th.
        ''' </summary>
        Public Shared Function Create(Optional startDate As Date? = Nothing, Optional endDate As Date? = Nothing) As DRAVOLIODateRangePicker
            Dim result = New DRAVOLIODateRangePicker()
            result.SetRangeInternal(startDate, endDate, False)
            Return result
        End Function

        Friend Shared Function [Default]() As DRAVOLIODateRangePicker
            Return Create()
        End Function

#End Region

#Region "Public API"

        ''' <summary>
        ''' Reads the start child's current value; setting it clamps to the bounds and, if the new
        ''' start passes the end, pulls the end forward to the same day.
        ''' </summary>
        Public Property StartDate As Date?
            Get
                Return _startPicker.SelectedDate
            End Get
            Set(value As Date?)
                SetStartDateInternal(value, True)
            End Set
        End Property

        ''' <summary>
        ''' Setting an end earlier than the start drags the start back to that day, rather than
        ''' swapping as WithRange does.
        ''' </summary>
        Public Property EndDate As Date?
            Get
                Return _endPicker.SelectedDate
            End Get
            Set(value As Date?)
                SetEndDateInternal(value, True)
            End Set
        End Property

        ''' <summary>
        ''' Keeps the date part only; a minimum later than the current maximum raises the maximum to
        ''' match, e.g. a maximum on the 1st then a minimum on the 10th leaves both on the 10th.
        ''' Existing endpoints are then re-clamped and RangeChanged may fire.
        ''' </summary>
        Public Property MinimumDate As Date?
            Get
                Return _minimumDate
            End Get
            Set(value As Date?)
                Dim normalizedMinimum = NormalizeNullableDate(value)
                If NullableDatesEqual(_minimumDate, normalizedMinimum) Then
                    Return
                End If

                _minimumDate = normalizedMinimum
                If _minimumDate.HasValue AndAlso _maximumDate.HasValue AndAlso _minimumDate.Value > _maximumDate.Value Then
                    _maximumDate = _minimumDate
                End If
                CloseEndpointCalendarsForPolicyChange()
                NormalizeCurrentRange(True)
            End Set
        End Property

        ''' <summary>
        ''' Mirror of MinimumDate: a maximum below the current minimum lowers the minimum to match,
        ''' then the range is re-clamped with notification.
        ''' </summary>
        Public Property MaximumDate As Date?
            Get
                Return _maximumDate
            End Get
            Set(value As Date?)
                Dim normalizedMaximum = NormalizeNullableDate(value)
                If NullableDatesEqual(_maximumDate, normalizedMaximum) Then
                    Return
                End If

                _maximumDate = normalizedMaximum
                If _minimumDate.HasValue AndAlso _maximumDate.HasValue AndAlso _maximumDate.Value < _minimumDate.Value Then
                    _minimumDate = _maximumDate
                End If
                CloseEndpointCalendarsForPolicyChange()
                NormalizeCurrentRange(True)
            End Set
        End Property

        ''' <summary>
        ''' Null, empty or whitespace-only input falls back to the default start label; other text
        ''' is trimmed.
        ''' </summary>
        Public Property StartPlaceholder As String
            Get
                Return _startPicker.Placeholder
            End Get
            Set(value As String)
                _startPicker.Placeholder = NormalizePlaceholder(value, "Start date")
                InvalidateVisual()
            End Set
        End Property

        Public Property EndPlaceholder As String
            Get
                Return _endPicker.Placeholder
            End Get
            Set(value As String)
                _endPicker.Placeholder = NormalizePlaceholder(value, "End date")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Empty when neither endpoint is set; a single missing side shows as blank text beside the
        ''' arrow.
        ''' </summary>
        Public ReadOnly Property DisplayText As String
            Get
                Return FormatRangeText(StartDate, EndDate, CultureInfo.CurrentCulture)
            End Get
        End Property

        Friend ReadOnly Property HasCompleteRange As Boolean
            Get
                Return StartDate.HasValue AndAlso EndDate.HasValue
            End Get
        End Property

        Friend ReadOnly Property RangeAccessibilityText As String
            Get
                Return BuildRangeAccessibilityText(StartDate, EndDate, CultureInfo.CurrentCulture)
            End Get
        End Property

        ''' <summary>
        ''' Same normalization as Create but with notification; endpoints given in reverse order are
        ''' swapped.
        ''' </summary>
        Public Function WithRange(startDate As Date?, endDate As Date?) As DRAVOLIODateRangePicker
            SetRangeInternal(startDate, endDate, True)
            Return Me
        End Function

        ''' <summary>
        ''' Unlike the MinimumDate and MaximumDate setters, reversed bounds are swapped here, and no
        ''' equality check is made, so the current range is re-normalized on every call.
        ''' </summary>
        Public Function WithDateBounds(minimumDate As Date?, maximumDate As Date?) As DRAVOLIODateRangePicker
            _minimumDate = NormalizeNullableDate(minimumDate)
            _maximumDate = NormalizeNullableDate(maximumDate)
            If _minimumDate.HasValue AndAlso _maximumDate.HasValue AndAlso _minimumDate.Value > _maximumDate.Value Then
                Dim swappedMinimum = _minimumDate.Value
                _minimumDate = _maximumDate
                _maximumDate = swappedMinimum
            End If
            NormalizeCurrentRange(True)
            Return Me
        End Function

        Public Function WithPlaceholders(startPlaceholder As String, endPlaceholder As String) As DRAVOLIODateRangePicker
            Me.StartPlaceholder = startPlaceholder
            Me.EndPlaceholder = endPlaceholder
            Return Me
        End Function

        ''' <summary>
        ''' Clears both endpoints; RangeChanged fires only if at least one was set.
        ''' </summary>
        Public Function ClearRange() As DRAVOLIODateRangePicker
            SetRangeInternal(Nothing, Nothing, True)
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIODateRangePicker
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both layout queries build a size context and run the full intrinsic measurement, then
        ''' keep only the part they need.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Sizes the pair as two combo-box endpoints plus the separator slot and a fixed 16 DIP
        ''' allowance, e.g. a 120 DIP endpoint and a 24 DIP slot give 120*2+24+16 = 280 DIP. The
        ''' minimum width is capped by ContractMinWidthCapDip, and the height is that of a single
        ''' endpoint.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim singleDesired = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxDesiredSize(DateRangePickerTokens.EndpointTextDesiredWidthDip)
            Dim singleMinimum = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxMinimumSize()
            Dim desiredSize As New SKSize(singleDesired.Width * 2.0F + DateRangePickerTokens.SeparatorSlotWidthDip + 16.0F, singleDesired.Height)
            Dim minimumSize As New SKSize(Math.Min(singleMinimum.Width * 2.0F + DateRangePickerTokens.SeparatorSlotWidthDip + 16.0F, DateRangePickerTokens.ContractMinWidthCapDip), singleMinimum.Height)
            Return DRAVOLIOSizeResolver.FromMeasured(
                desiredSize,
                minimumSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                DRAVOLIOSize.Normalize(intent),
                resolvedContext,
                False,
                False,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateComboBoxContentInset(),
                DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desiredSize, resolvedContext.Density),
                False)
        End Function

#End Region

#Region "Layout And Rendering"

        ''' <summary>
        ''' A missing layout context falls back to the default context from EnsureContext.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Child bounds are recomputed whenever this control's bounds change, which also refreshes
        ''' the stacked flag and the cached separator rectangle.
        ''' </summary>
        Protected Overrides Sub OnBoundsChanged()
            MyBase.OnBoundsChanged()
            ApplyEndpointLayout()
        End Sub

        ''' <summary>
        ''' Splits the logical bounds into two endpoint rectangles; bounds of 1 or less in either
        ''' dimension collapse both children to Empty and leave the stacked flag and separator cache
        ''' as they were.
        ''' </summary>
        Private Sub ApplyEndpointLayout()
            Dim bounds = BoundsLogical
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                _startPicker.SetLocalLayoutBoundsInternal(SKRect.Empty)
                _endPicker.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return
            End If

            Dim responsive = DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, DRAVOLIORuntimeSizeProfileService.Current, 1.0F, Nothing),
                New SKSize(bounds.Width, bounds.Height),
                SizeIntent,
                Nothing)
            ' Gap and separator width scale with the responsive resolver; the side-by-side split
            ' below reserves one gap on each side of the separator.
            Dim gap = DateRangePickerTokens.EndpointGapDip * responsive.GapScale
            Dim separatorWidth = DateRangePickerTokens.SeparatorSlotWidthDip * responsive.ChromeScale
            Dim minimumControlHeight = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxMinimumSize().Height
            ' Stacks only when the layout is compact or narrower than 360 and the height fits two
            ' minimum-height rows plus the gap; a narrow but short control stays side by side.
            Dim stacked = (responsive.IsCompactOrSmaller OrElse bounds.Width < 360.0F) AndAlso bounds.Height >= minimumControlHeight * 2.0F + gap
            _rangeStackedLayout = stacked

            If stacked Then
                ' Each row takes half of what remains after the gap, e.g. height 100 with gap 8
                ' gives two 46-high rows with tops at 0 and 54.
                Dim rowHeight = Math.Max(1.0F, (bounds.Height - gap) * 0.5F)
                Dim startStacked = New SKRect(bounds.Left, bounds.Top, bounds.Right, bounds.Top + rowHeight)
                Dim secondTop = startStacked.Bottom + gap
                Dim endStacked = New SKRect(bounds.Left, secondTop, bounds.Right, Math.Min(bounds.Bottom, secondTop + rowHeight))
                _lastSeparatorBoundsLogical = SKRect.Empty
                _startPicker.SetLocalLayoutBoundsInternal(startStacked)
                _endPicker.SetLocalLayoutBoundsInternal(endStacked)
                Return
            End If

            ' E.g. width 400, separator 24 and gap 8 give each picker (400-24-16)/2 = 180, so the
            ' separator spans 188–212 and the end picker 220–400, measured from Left.
            Dim pickerWidth = Math.Max(1.0F, (bounds.Width - separatorWidth - gap * 2.0F) * 0.5F)
            Dim rowHeightSide = Math.Max(1.0F, bounds.Height)
            Dim top = bounds.Top

            Dim startRect = New SKRect(bounds.Left, top, bounds.Left + pickerWidth, top + rowHeightSide)
            Dim separatorLeft = startRect.Right + gap
            _lastSeparatorBoundsLogical = New SKRect(separatorLeft, top, separatorLeft + separatorWidth, top + rowHeightSide)
            Dim endLeft = _lastSeparatorBoundsLogical.Right + gap
            ' The end rectangle is clipped to the right edge, which matters when the 1-unit
            ' minimum picker width overflows very small bounds.
            Dim endRect = New SKRect(endLeft, top, Math.Min(bounds.Right, endLeft + pickerWidth), top + rowHeightSide)

            _startPicker.SetLocalLayoutBoundsInternal(startRect)
            _endPicker.SetLocalLayoutBoundsInternal(endRect)
        End Sub

        ''' <summary>
        ''' Focusable only while visible and enabled.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        ''' <summary>
        ''' Returns True only when a key acted; Back or Delete on an empty range, Home without a
        ''' minimum and End without a maximum fall through and return False.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If Not Enabled Then
                Return False
            End If

            Select Case keyCode
                Case Keys.Back, Keys.Delete
                    If StartDate.HasValue OrElse EndDate.HasValue Then
                        ClearRange()
                        Return True
                    End If

                ' Home moves the start to the minimum bound through the start-side policy; the end
                ' stays after its own clamp.
                Case Keys.Home
                    If _minimumDate.HasValue Then
                        SetStartDateInternal(_minimumDate, True)
                        Return True
                    End If

                ' End moves the end to the maximum bound through the end-side policy.
                Case Keys.End
                    If _maximumDate.HasValue Then
                        SetEndDateInternal(_maximumDate, True)
                        Return True
                    End If

                ' Escape re-applies the limits and re-clamps the current range without raising
                ' RangeChanged, and reports the key as handled even if nothing changed.
                Case Keys.Escape
                    NormalizeCurrentRange(False)
                    Return True
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Draws only the separator arrow, since the child pickers render themselves; nothing is
        ''' drawn for tiny pixel bounds or in the stacked layout.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If
            _contract.AssertConsumable()

            If _rangeStackedLayout Then
                Return
            End If

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim separatorBounds = ResolveSeparatorBoundsPx(pixelBounds, dpi)
            If separatorBounds.Width <= 1.0F OrElse separatorBounds.Height <= 1.0F Then
                Return
            End If

            DrawSingleLineText(canvas, ctx, "→", separatorBounds, dpi,
                               DRAVOLIOTextStyle.SelectionText,
                               ResolveSeparatorColor(ctx),
                               TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F,
                               Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Prefers the cached logical separator scaled by dpi; with no valid cache it repeats the
        ''' side-by-side split in pixel units so the arrow still lands between the pickers.
        ''' </summary>
        Private Function ResolveSeparatorBoundsPx(pixelBounds As SKRect, dpi As Single) As SKRect
            If _lastSeparatorBoundsLogical.Width > 1.0F AndAlso _lastSeparatorBoundsLogical.Height > 1.0F Then
                Return PixelSnap.SnapRectHalf(New SKRect(
                    _lastSeparatorBoundsLogical.Left * dpi,
                    _lastSeparatorBoundsLogical.Top * dpi,
                    _lastSeparatorBoundsLogical.Right * dpi,
                    _lastSeparatorBoundsLogical.Bottom * dpi))
            End If

            Dim responsive = DRAVOLIOResponsiveLayoutResolver.FromIntegration(
                DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, DRAVOLIORuntimeSizeProfileService.Current, dpi, Nothing),
                pixelBounds,
                SizeIntent,
                Nothing)
            Dim gap = DateRangePickerTokens.EndpointGapDip * dpi * responsive.GapScale
            Dim separatorWidth = DateRangePickerTokens.SeparatorSlotWidthDip * dpi * responsive.ChromeScale
            Dim pickerWidth = Math.Max(1.0F, (pixelBounds.Width - separatorWidth - gap * 2.0F) * 0.5F)
            Dim separatorLeft = pixelBounds.Left + pickerWidth + gap
            Return PixelSnap.SnapRectHalf(New SKRect(separatorLeft, pixelBounds.Top, separatorLeft + separatorWidth, pixelBounds.Bottom))
        End Function

        ''' <summary>
        ''' Falls back to gray when no text color theme is available.
        ''' </summary>
        Private Shared Function ResolveSeparatorColor(ctx As JalriRexContext) As SKColor
            If ctx Is Nothing OrElse ctx.TextColorTheme Is Nothing Then
                Return SKColors.Gray
            End If
            Return ctx.TextColorTheme.SecondaryText
        End Function

#End Region

#Region "Range Policy"

        ''' <summary>
        ''' User edits in either child flow back through the range policy, which may clamp the value
        ''' or move the other endpoint; the guard stops the resulting child writes from re-entering.
        ''' </summary>
        Private Sub OnStartPickerSelectedDateChanged(sender As Object, e As EventArgs)
            If _synchronizingEndpoints Then
                Return
            End If
            SetStartDateInternal(_startPicker.SelectedDate, True)
        End Sub

        Private Sub OnEndPickerSelectedDateChanged(sender As Object, e As EventArgs)
            If _synchronizingEndpoints Then
                Return
            End If
            SetEndDateInternal(_endPicker.SelectedDate, True)
        End Sub

        ''' <summary>
        ''' Keeps the start as given and moves the end when needed, e.g. end on the 5th and new
        ''' start on the 9th gives 9th → 9th; the current end is re-clamped too, since the bounds
        ''' may have changed.
        ''' </summary>
        Private Sub SetStartDateInternal(value As Date?, raiseChanged As Boolean)
            Dim currentEnd = _endPicker.SelectedDate
            Dim newStart = ClampDate(NormalizeNullableDate(value))
            Dim newEnd = ClampDate(currentEnd)
            If newStart.HasValue AndAlso newEnd.HasValue AndAlso newStart.Value > newEnd.Value Then
                newEnd = newStart
            End If
            SetRangeNormalized(newStart, newEnd, raiseChanged)
        End Sub

        ''' <summary>
        ''' End-side counterpart: a new end before the start pulls the start to it, e.g. start on
        ''' the 9th and new end on the 4th gives 4th → 4th.
        ''' </summary>
        Private Sub SetEndDateInternal(value As Date?, raiseChanged As Boolean)
            Dim currentStart = _startPicker.SelectedDate
            Dim newStart = ClampDate(currentStart)
            Dim newEnd = ClampDate(NormalizeNullableDate(value))
            If newStart.HasValue AndAlso newEnd.HasValue AndAlso newEnd.Value < newStart.Value Then
                newStart = newEnd
            End If
            SetRangeNormalized(newStart, newEnd, raiseChanged)
        End Sub

        ''' <summary>
        ''' Whole-range setter: both values are clamped, then swapped if reversed, so neither given
        ''' endpoint is discarded.
        ''' </summary>
        Private Sub SetRangeInternal(startDate As Date?, endDate As Date?, raiseChanged As Boolean)
            Dim normalizedStart = ClampDate(NormalizeNullableDate(startDate))
            Dim normalizedEnd = ClampDate(NormalizeNullableDate(endDate))
            If normalizedStart.HasValue AndAlso normalizedEnd.HasValue AndAlso normalizedStart.Value > normalizedEnd.Value Then
                Dim swappedStart = normalizedStart.Value
                normalizedStart = normalizedEnd
                normalizedEnd = swappedStart
            End If
            SetRangeNormalized(normalizedStart, normalizedEnd, raiseChanged)
        End Sub

        ''' <summary>
        ''' Re-derives the child limits before re-clamping the range; used after a bound change and
        ''' by Escape.
        ''' </summary>
        Private Sub NormalizeCurrentRange(raiseChanged As Boolean)
            ApplyEndpointConstraints()
            SetRangeInternal(_startPicker.SelectedDate, _endPicker.SelectedDate, raiseChanged)
        End Sub

        ''' <summary>
        ''' Single commit point: records the new range, writes both children with their events
        ''' suppressed, then refreshes layout and visuals and optionally notifies, the last three
        ''' only if the committed range differs.
        ''' </summary>
        Private Sub SetRangeNormalized(startDate As Date?, endDate As Date?, raiseChanged As Boolean)
            Dim changed = Not NullableDatesEqual(_committedStart, startDate) OrElse
                          Not NullableDatesEqual(_committedEnd, endDate)
            _committedStart = startDate
            _committedEnd = endDate
            _synchronizingEndpoints = True
            Try
                ' The cross-links are loosened first, so neither picker clamps its new date to the
                ' other's old one.
                _startPicker.MaximumDate = _maximumDate
                _endPicker.MinimumDate = _minimumDate
                _startPicker.SelectedDate = startDate
                _endPicker.SelectedDate = endDate
                ' Re-tightens the cross-links, so the start's maximum becomes the new end and the
                ' end's minimum the new start.
                ApplyEndpointConstraints()
            Finally
                _synchronizingEndpoints = False
            End Try

            ' An unchanged range skips the layout refresh, the repaint and the notification.
            If changed Then
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIODateRangePicker.Range")
                InvalidateVisual()
                If raiseChanged Then
                    RaiseRangeChangedSafe()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Each picker's inner limit is the other endpoint when set, otherwise the outer bound;
        ''' e.g. with a start on the 2nd and no end, the end picker may range from the 2nd up to
        ''' MaximumDate. Returns early if either child is not yet assigned.
        ''' </summary>
        Private Sub ApplyEndpointConstraints()
            If _startPicker Is Nothing OrElse _endPicker Is Nothing Then
                Return
            End If
            _startPicker.MinimumDate = _minimumDate
            _startPicker.MaximumDate = If(_endPicker.SelectedDate.HasValue, _endPicker.SelectedDate, _maximumDate)
            _endPicker.MinimumDate = If(_startPicker.SelectedDate.HasValue, _startPicker.SelectedDate, _minimumDate)
            _endPicker.MaximumDate = _maximumDate
        End Sub

        ''' <summary>
        ''' Drops the time of day and pins the date into the bounds, e.g. with bounds from the 1st
        ''' to the 31st, a value on the 40th day becomes the 31st; Nothing stays Nothing.
        ''' </summary>
        Private Function ClampDate(value As Date?) As Date?
            If Not value.HasValue Then
                Return Nothing
            End If

            Dim normalized = value.Value.Date
            If _minimumDate.HasValue AndAlso normalized < _minimumDate.Value Then
                normalized = _minimumDate.Value
            End If
            If _maximumDate.HasValue AndAlso normalized > _maximumDate.Value Then
                normalized = _maximumDate.Value
            End If
            Return normalized
        End Function

        Private Shared Function NormalizeNullableDate(value As Date?) As Date?
            If Not value.HasValue Then
                Return Nothing
            End If
            Return value.Value.Date
        End Function

        ''' <summary>
        ''' Compares by calendar day only, so values differing only in time count as equal, and two
        ''' Nothing values are equal.
        ''' </summary>
        Private Shared Function NullableDatesEqual(first As Date?, second As Date?) As Boolean
            If first.HasValue <> second.HasValue Then
                Return False
            End If
            If Not first.HasValue Then
                Return True
            End If
            Return first.Value.Date = second.Value.Date
        End Function

        Private Shared Function NormalizePlaceholder(value As String, fallback As String) As String
            Dim text = If(value, String.Empty).Trim()
            Return If(text.Length = 0, fallback, text)
        End Function

        ''' <summary>
        ''' Uses the culture's short date pattern "d"; a missing endpoint leaves that side blank, so
        ''' only a start gives the start text followed by " → ".
        ''' </summary>
        Friend Shared Function FormatRangeText(startDate As Date?, endDate As Date?, culture As CultureInfo) As String
            If Not startDate.HasValue AndAlso Not endDate.HasValue Then
                Return String.Empty
            End If

            Dim activeCulture = If(culture, CultureInfo.CurrentCulture)
            Dim startText = If(startDate.HasValue, startDate.Value.Date.ToString("d", activeCulture), String.Empty)
            Dim endText = If(endDate.HasValue, endDate.Value.Date.ToString("d", activeCulture), String.Empty)
            Return startText & " → " & endText
        End Function

        ''' <summary>
        ''' Names which endpoints are set, so a partial range is still described with the missing
        ''' side called out; a null culture falls back to the current culture.
        ''' </summary>
        Friend Shared Function BuildRangeAccessibilityText(startDate As Date?, endDate As Date?, culture As CultureInfo) As String
            Dim activeCulture = If(culture, CultureInfo.CurrentCulture)
            If startDate.HasValue AndAlso endDate.HasValue Then
                Return "Date range " & FormatRangeText(startDate, endDate, activeCulture)
            End If
            If startDate.HasValue Then
                Return "Date range start " & startDate.Value.Date.ToString("d", activeCulture) & "; end date not selected"
            End If
            If endDate.HasValue Then
                Return "Date range end " & endDate.Value.Date.ToString("d", activeCulture) & "; start date not selected"
            End If
            Return "Date range not selected"
        End Function

        ''' <summary>
        ''' Called by both bound setters before they re-normalize the range.
        ''' </summary>
        Private Sub CloseEndpointCalendarsForPolicyChange()
            ' The endpoint calendars are left as they are; only the endpoint
            ' constraints are reapplied for the new boundaries.
            ApplyEndpointConstraints()
        End Sub

        ''' <summary>
        ''' Listener exceptions go to the diagnostic silencer, so a failing handler cannot undo or
        ''' interrupt the commit that already happened.
        ''' </summary>
        Private Sub RaiseRangeChangedSafe()
            Try
                RaiseEvent RangeChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIODateRangePicker.RangeChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

#End Region

#Region "Disposal"

        ''' <summary>
        ''' Handler removal runs only on explicit disposal, and any failure there is swallowed so
        ''' base disposal still runs.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If _disposedLocal Then
                Return
            End If
            _disposedLocal = True
            If disposing Then
                Try
                    RemoveHandler _startPicker.SelectedDateChanged, AddressOf OnStartPickerSelectedDateChanged
                    RemoveHandler _endPicker.SelectedDateChanged, AddressOf OnEndPickerSelectedDateChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

#End Region

    End Class

End Namespace
