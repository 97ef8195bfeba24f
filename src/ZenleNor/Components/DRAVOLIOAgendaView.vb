' Draws a single day's agenda as a card with three parts: a header with previous and next day
' buttons, a time rail on the left (or right in right-to-left), and a list of event rows. Public
' methods and fluent With* calls change a sorted list of events, and the time range, day and
' selection that go with it. They then invalidate the visual and raise change events through
' wrappers that swallow handler exceptions. Render recomputes the nav button rectangles, content
' rectangle and per-row hit rectangles on every pass. The mouse handlers hit-test against those
' stored rectangles, so pointer input only reflects the last painted layout.
Imports System.Collections.ObjectModel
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

    ''' <summary>
    ''' DRAVOLIOAgendaView is a day-timeline composite that lists the events of one day between a start and an end hour.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOAgendaView
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once per type in the shared initializer and passed to the card painter and to
        ''' both focus policies.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOAgendaView))
        ''' <summary>
        ''' Painter for the card background; one instance per view and reused on every render.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Kept sorted by start minute, then by title, through NormalizeEventOrderAndSelection;
        ''' selection and hover indices point into this list.
        ''' </summary>
        Private ReadOnly _events As New List(Of AgendaEventState)()
        ''' <summary>
        ''' Cleared and refilled by DrawAgendaBody on every render with one entry per visible row;
        ''' HitTestEvent reads it.
        ''' </summary>
        Private ReadOnly _eventHitRects As New List(Of AgendaEventHit)()

        Private _title As String = "Agenda"
        Private _day As Date = Date.Today.Date
        Private _startHour As Integer = 8
        Private _endHour As Integer = 18
        ''' <summary>
        ''' Index into _events; -1 means no selection. Every index field below uses the same -1
        ''' convention.
        ''' </summary>
        Private _selectedEventIndex As Integer = -1
        Private _hoverEventIndex As Integer = -1
        Private _pressedEventIndex As Integer = -1
        ''' <summary>
        ''' Index of the first event drawn in the body, moved by the policy so that the selected
        ''' event stays in view.
        ''' </summary>
        Private _topEventIndex As Integer

        Private _hoverPrevious As Boolean
        Private _hoverNext As Boolean
        Private _pressedPrevious As Boolean
        Private _pressedNext As Boolean
        ''' <summary>
        ''' Set by DrawHeader (empty when the header is hidden) and tested by the mouse handlers, so
        ''' an empty rect disables day navigation by pointer.
        ''' </summary>
        Private _previousRect As SKRect = SKRect.Empty
        Private _nextRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Card bounds minus plan padding from the last render; OnMouseDown uses it to claim clicks
        ''' that land inside the card but miss every target.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty
        Private _eventsRect As SKRect = SKRect.Empty

        Public Event AgendaChanged As EventHandler
        Public Event SelectedEventChanged As EventHandler

        ''' <summary>
        ''' Writes the fields directly rather than through the setters, so building a view raises no
        ''' AgendaChanged and requests no layout refresh. When day is omitted, the default of
        ''' today's date from the field initializer stays.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing, Optional day? As Date = Nothing) As DRAVOLIOAgendaView
            Dim view As New DRAVOLIOAgendaView()
            view._title = DRAVOLIOAgendaViewPolicy.NormalizeTitle(title)
            If day.HasValue Then view._day = DRAVOLIOAgendaViewPolicy.NormalizeDay(day.Value)
            Return view
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Normalizing before the ordinal comparison means two inputs that normalize to the
                ' same text count as no change and skip the layout request.
                Dim normalized As String = DRAVOLIOAgendaViewPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                ' The title can change the measured size, so layout is asked to re-measure, and
                ' not just to repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAgendaView.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property Day As Date
            Get
                Return _day
            End Get
            Set(value As Date)
                ' Events are not tied to a day: changing the day keeps the event list and
                ' selection as they are, and only clears hover and press state and notifies
                ' listeners.
                Dim normalized As Date = DRAVOLIOAgendaViewPolicy.NormalizeDay(value)
                If _day = normalized Then Return
                _day = normalized
                ResetPointerState()
                InvalidateVisual()
                RaiseAgendaChangedSafe()
            End Set
        End Property

        Public Property StartHour As Integer
            Get
                Return _startHour
            End Get
            Set(value As Integer)
                ' Both ends go through NormalizeHourRange together, so setting the start can also
                ' move the end (and the reverse in EndHour).
                Dim normalizedStart As Integer = value
                Dim normalizedEnd As Integer = _endHour
                DRAVOLIOAgendaViewPolicy.NormalizeHourRange(normalizedStart, normalizedEnd)
                If _startHour = normalizedStart AndAlso _endHour = normalizedEnd Then Return
                _startHour = normalizedStart
                _endHour = normalizedEnd
                ' Events already stored keep their minutes; only the ordering and the selection
                ' are re-normalized. Neither AgendaChanged nor a layout refresh is raised for an
                ' hour change.
                NormalizeEventOrderAndSelection()
                InvalidateVisual()
            End Set
        End Property

        Public Property EndHour As Integer
            Get
                Return _endHour
            End Get
            Set(value As Integer)
                Dim normalizedStart As Integer = _startHour
                Dim normalizedEnd As Integer = value
                DRAVOLIOAgendaViewPolicy.NormalizeHourRange(normalizedStart, normalizedEnd)
                If _startHour = normalizedStart AndAlso _endHour = normalizedEnd Then Return
                _startHour = normalizedStart
                _endHour = normalizedEnd
                NormalizeEventOrderAndSelection()
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property EventCount As Integer
            Get
                Return _events.Count
            End Get
        End Property

        Public ReadOnly Property SelectedEventKey As String
            Get
                ' Returns String.Empty, not Nothing, when nothing is selected or the index is out
                ' of range.
                Dim item As AgendaEventState = GetSelectedEvent()
                If item Is Nothing Then Return String.Empty
                Return item.Key
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                Return DRAVOLIOAgendaViewPolicy.BuildSummary(_events.Count, _day)
            End Get
        End Property

        ''' <summary>
        ''' Returns a snapshot in the current sorted order; later adds or clears do not change the
        ''' returned collection.
        ''' </summary>
        Public Function GetEventKeys() As IReadOnlyList(Of String)
            Dim keys As New List(Of String)()
            For Each item As AgendaEventState In _events
                keys.Add(item.Key)
            Next

            Return New ReadOnlyCollection(Of String)(keys)
        End Function

        ''' <summary>
        ''' Calls past AgendaViewTokens.MaxEvents and keys that already exist are ignored without
        ''' error; the method still returns Me so fluent chains go on.
        ''' </summary>
        Public Function AddEvent(eventKey As String, title As String, startTime As Date, endTime As Date, Optional detail As String = Nothing) As DRAVOLIOAgendaView
            If _events.Count >= AgendaViewTokens.MaxEvents Then Return Me
            ' An empty or missing key gets a generated key from the policy, built from "event" and
            ' the count plus one, so the first unnamed event is numbered 1.
            Dim key As String = DRAVOLIOAgendaViewPolicy.NormalizeKey(eventKey, "event", _events.Count + 1)
            If FindEventIndex(key) >= 0 Then Return Me

            ' Only the time of day of startTime and endTime is used. Their dates are dropped, and
            ' the minutes are clamped to the current hour range when the event is added.
            Dim start As Integer = DRAVOLIOAgendaViewPolicy.ClampMinuteToRange(DRAVOLIOAgendaViewPolicy.MinutesOfDay(startTime), _startHour, _endHour)
            Dim [end] As Integer = DRAVOLIOAgendaViewPolicy.ClampMinuteToRange(DRAVOLIOAgendaViewPolicy.MinutesOfDay(endTime), _startHour, _endHour)
            ' An empty or reversed span is widened to 30 minutes, capped at the range end. With
            ' hours 8–18 and both times clamped to 540, end becomes Min(1080, 570) = 570. If start
            ' is already at 1080, the cap gives end = 1080 = start.
            If [end] <= start Then [end] = Math.Min(_endHour * 60, start + 30)
            _events.Add(New AgendaEventState(key, DRAVOLIOAgendaViewPolicy.NormalizeEventTitle(title), DRAVOLIOAgendaViewPolicy.NormalizeEventDetail(detail), start, [end]))
            ' The new event is sorted into place, and the selected event keeps its selection even
            ' when its index moves.
            NormalizeEventOrderAndSelection()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAgendaView.AddEvent")
            InvalidateVisual()
            RaiseAgendaChangedSafe()
            Return Me
        End Function

        Public Function ClearEvents() As DRAVOLIOAgendaView
            If _events.Count = 0 Then Return Me
            _events.Clear()
            ' The selection and scroll position are reset directly because the list is now empty;
            ' no ClampIndex call is needed.
            _selectedEventIndex = -1
            _topEventIndex = 0
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAgendaView.ClearEvents")
            InvalidateVisual()
            RaiseAgendaChangedSafe()
            ' SelectedEventChanged is raised here even if nothing was selected before the clear.
            RaiseSelectedEventChangedSafe()
            Return Me
        End Function

        Public Function SelectEvent(eventKey As String) As Boolean
            Dim index As Integer = FindEventIndex(eventKey)
            If index < 0 Then Return False
            ' Clicks and keys also select through SetSelection, so SelectedEventChanged fires only
            ' when the index really changes.
            SetSelection(index, True)
            Return True
        End Function

        Public Function MovePreviousDay() As DRAVOLIOAgendaView
            ' Goes through the Day setter, so normalization, pointer reset and AgendaChanged all
            ' apply.
            Day = _day.AddDays(-1)
            Return Me
        End Function

        Public Function MoveNextDay() As DRAVOLIOAgendaView
            Day = _day.AddDays(1)
            Return Me
        End Function

        Public Function MoveToday() As DRAVOLIOAgendaView
            ' Date.Today.Date is read when the call runs, so the target follows the clock at that
            ' moment.
            Day = Date.Today.Date
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIOAgendaView
            Title = value
            Return Me
        End Function

        Public Function WithDate(value As Date) As DRAVOLIOAgendaView
            Day = value
            Return Me
        End Function

        ''' <summary>
        ''' Unlike the StartHour and EndHour setters, this writes both fields without an equality
        ''' check, so it always re-sorts and invalidates even when nothing changed.
        ''' </summary>
        Public Function WithHours(startHour As Integer, endHour As Integer) As DRAVOLIOAgendaView
            Dim normalizedStart As Integer = startHour
            Dim normalizedEnd As Integer = endHour
            DRAVOLIOAgendaViewPolicy.NormalizeHourRange(normalizedStart, normalizedEnd)
            _startHour = normalizedStart
            _endHour = normalizedEnd
            NormalizeEventOrderAndSelection()
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOAgendaView
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' The preferred and the minimum layout size both come from the same MeasureIntrinsicSize
        ''' call, reading DesiredSize and MinSize.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing layout context falls back to the metrics' default context, so measuring
            ' never needs a live layout pass.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Fixed metrics: desired 760×460, minimum 220×160, width capped at 1160 with unbounded
            ' height, and 16 on each side for padding. The event count does not feed into the
            ' size.
            Return DRAVOLIOSizeResolver.FromMeasured(New SKSize(760.0F, 460.0F), New SKSize(220.0F, 160.0F), New SKSize(1160.0F, Single.PositiveInfinity), intent, resolvedContext, True, True, New DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F), DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Degenerate bounds (1 pixel or less in either direction) skip drawing entirely. The
            ' stored rectangles then keep the values from the previous pass.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Snapping to the device pixel grid keeps strokes crisp, so the size check is repeated
            ' on the snapped rect.
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            ' The responsive plan is rebuilt on every render from the theme, the bounds and the
            ' size intent. Header, footer, row heights and which parts are shown all follow its
            ' breakpoint thresholds.
            Dim plan As DRAVOLIOAgendaViewLayoutPlan = DRAVOLIOAgendaViewLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIOAgendaViewLayoutPlan.Thresholds))
            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
            _contentRect = PixelSnap.SnapRect(Inset(bounds, plan.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' The direction comes from the policy, not from a control property, and the same value
            ' is used again in OnKeyDown.
            Dim isRtl As Boolean = DRAVOLIOAgendaViewPolicy.ResolveRightToLeft()
            ' The order matters: the header sets the nav rects, and the body rebuilds the hit list
            ' that the mouse handlers read. The footer draws last, over the bottom strip.
            DrawHeader(canvas, ctx, _contentRect, dpi, isRtl, plan)
            DrawAgendaBody(canvas, ctx, _contentRect, dpi, isRtl, plan)
            DrawFooter(canvas, ctx, _contentRect, dpi, isRtl, plan)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan)
            If plan Is Nothing OrElse Not plan.ShowHeader Then
                _previousRect = SKRect.Empty
                _nextRect = SKRect.Empty
                Return
            End If

            ' The header takes a fixed band at the top of the content area; DrawAgendaBody starts
            ' its body right below this same height.
            Dim headerHeight As Single = plan.HeaderHeightPx
            Dim header As New SKRect(content.Left, content.Top, content.Right, content.Top + headerHeight)
            ' The nav button size is the plan size, limited to the header height minus 4 (scaled),
            ' with a floor of 18. At scale 1 with header 48 and plan size 32: Min(32, Max(18, 44))
            ' = 32.
            Dim navSize As Single = Math.Min(plan.NavButtonSizePx, Math.Max(18.0F * dpi, header.Height - 4.0F * dpi))
            Dim navY As Single = header.Top + (header.Height - navSize) * 0.5F
            Dim leftNav As New SKRect(header.Left, navY, header.Left + navSize, navY + navSize)
            Dim rightNav As New SKRect(header.Right - navSize, navY, header.Right, navY + navSize)
            ' In right-to-left the "previous" button is on the right, so clicks and arrows keep
            ' their meaning.
            _previousRect = If(isRtl, rightNav, leftNav)
            _nextRect = If(isRtl, leftNav, rightNav)
            DrawNavButton(canvas, ctx, _previousRect, dpi, True, isRtl)
            DrawNavButton(canvas, ctx, _nextRect, dpi, False, isRtl)

            ' The title area sits between the two buttons with a row gap on each side. It uses the
            ' top 56% of the header when a subtitle is shown; the subtitle starts at 52%, so the
            ' two bands overlap a little.
            Dim titleRect As New SKRect(header.Left + navSize + plan.RowGapPx, header.Top, header.Right - navSize - plan.RowGapPx, If(plan.ShowHeaderSubtitle, header.Top + header.Height * 0.56F, header.Bottom))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Subtitle, DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx))
            If plan.ShowHeaderSubtitle Then
                Dim subtitleRect As New SKRect(titleRect.Left, header.Top + header.Height * 0.52F, titleRect.Right, header.Bottom)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, DRAVOLIOAgendaViewPolicy.BuildDayTitle(_day), subtitleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Caption, DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx))
            End If

            Using divider As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi)}
                divider.Color = DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx).WithAlpha(AgendaViewTokens.DividerAlpha)
                canvas.DrawLine(header.Left, header.Bottom, header.Right, header.Bottom, divider)
            End Using
        End Sub

        Private Sub DrawNavButton(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single, isPrevious As Boolean, isRtl As Boolean)
            ' Press shows stronger than hover: pressed fills at alpha 64, hover at 36, and an idle
            ' button draws no background at all.
            Dim hover As Boolean = If(isPrevious, _hoverPrevious, _hoverNext)
            Dim pressed As Boolean = If(isPrevious, _pressedPrevious, _pressedNext)
            Dim accent As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)
            Dim radius As Single = rect.Height * 0.42F
            Dim fillAlpha As Byte = If(pressed, CByte(64), If(hover, CByte(36), CByte(0)))
            If fillAlpha > 0 Then
                Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(fillAlpha)}
                    canvas.DrawRoundRect(rect, radius, radius, fill)
                End Using
            End If

            ' The chevron points toward the button's direction: in left-to-right, previous points
            ' left and next points right; right-to-left flips both.
            Dim pointsLeft As Boolean = If(isPrevious, Not isRtl, isRtl)
            Dim cx As Single = rect.MidX
            Dim cy As Single = rect.MidY
            Dim halfW As Single = rect.Width * 0.22F
            Dim halfH As Single = rect.Height * 0.28F
            Using path As New SKPath()
                If pointsLeft Then
                    ' The arrow tip is offset by 45% of halfW from the centre, and the arms span
                    ' ±halfH vertically. Both are fractions of the button size, so the chevron
                    ' scales with it.
                    path.MoveTo(cx + halfW * 0.45F, cy - halfH)
                    path.LineTo(cx - halfW * 0.45F, cy)
                    path.LineTo(cx + halfW * 0.45F, cy + halfH)
                Else
                    path.MoveTo(cx - halfW * 0.45F, cy - halfH)
                    path.LineTo(cx + halfW * 0.45F, cy)
                    path.LineTo(cx - halfW * 0.45F, cy + halfH)
                End If

                Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.4F * dpi, 1.0F), .StrokeCap = SKStrokeCap.Round, .StrokeJoin = SKStrokeJoin.Round, .Color = DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx)}
                    canvas.DrawPath(path, stroke)
                End Using
            End Using
        End Sub

        Private Sub DrawAgendaBody(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan)
            ' The hit list is cleared first, so pointer hits only cover rows drawn in this pass;
            ' an empty or too-small body leaves no clickable events.
            _eventHitRects.Clear()
            Dim bodyTop As Single = content.Top + plan.HeaderHeightPx
            Dim bodyBottom As Single = content.Bottom - plan.FooterHeightPx
            ' The body spans from under the header to above the footer, inset by one row gap at
            ' the top and bottom.
            _eventsRect = PixelSnap.SnapRect(New SKRect(content.Left, bodyTop + plan.RowGapPx, content.Right, bodyBottom - plan.RowGapPx), dpi)
            If _eventsRect.Width <= 1.0F OrElse _eventsRect.Height <= 1.0F Then Return

            ' The rail and the now marker draw before the rows and the empty state, so those paint
            ' on top of them.
            DrawTimeRail(canvas, ctx, _eventsRect, dpi, isRtl, plan)
            DrawNowMarker(canvas, ctx, _eventsRect, dpi, isRtl, plan)

            If _events.Count = 0 Then
                DrawAgendaEmptyState(canvas, ctx, _eventsRect, dpi, plan)
                Return
            End If

            ' Recomputed on every render, so a selection changed through the API or the keyboard
            ' is scrolled into view before the rows are laid out.
            _topEventIndex = DRAVOLIOAgendaViewPolicy.EnsureVisibleEventIndex(_selectedEventIndex, _topEventIndex, _events.Count)
            Dim railWidth As Single = plan.TimeRailWidthPx
            ' The rail takes the leading edge, so the event column sits after it: right of the
            ' rail in left-to-right, left of it in right-to-left.
            Dim dataLeft As Single = If(isRtl, _eventsRect.Left, _eventsRect.Left + railWidth)
            Dim dataRight As Single = If(isRtl, _eventsRect.Right - railWidth, _eventsRect.Right)
            Dim eventsBody As New SKRect(dataLeft, _eventsRect.Top, dataRight, _eventsRect.Bottom)
            Dim rowHeight As Single = plan.RowHeightPx
            Dim rowGap As Single = plan.RowGapPx
            ' The gap is added once to the height because n rows need only n-1 gaps. With height
            ' 300, row 56 and gap 8: Floor(308 / 64) = 4 rows.
            Dim capacityRows As Integer = Math.Max(1, CInt(Math.Floor((_eventsRect.Height + rowGap) / (rowHeight + rowGap))))
            ' The rows shown are the smallest of the plan limit, the rows that fit and the events
            ' left from _topEventIndex, but never fewer than one.
            Dim visibleRows As Integer = Math.Max(1, Math.Min(plan.MaxVisibleRows, Math.Min(capacityRows, _events.Count - _topEventIndex)))
            For row As Integer = 0 To visibleRows - 1
                Dim eventIndex As Integer = _topEventIndex + row
                ' Rows stack in list order from the top of the body; a row's vertical position
                ' does not depend on its start time.
                Dim top As Single = eventsBody.Top + row * (rowHeight + rowGap)
                Dim rowRect As SKRect = PixelSnap.SnapRect(New SKRect(eventsBody.Left, top, eventsBody.Right, top + rowHeight), dpi)
                ' The row index is recorded with its snapped rect, so a hit test maps a point back
                ' to the event index in _events.
                _eventHitRects.Add(New AgendaEventHit(eventIndex, rowRect))
                DrawEventRow(canvas, ctx, rowRect, dpi, isRtl, eventIndex, plan)
            Next
        End Sub

        Private Sub DrawTimeRail(canvas As SKCanvas, ctx As JalriRexContext, body As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan)
            If plan Is Nothing Then Return
            Dim railWidth As Single = plan.TimeRailWidthPx
            ' A narrow rail or a plan that hides the rail skips the labels and the divider;
            ' DrawNowMarker checks the same conditions.
            If railWidth <= 1.0F OrElse Not plan.ShowTimeRail Then Return

            Dim railRect As SKRect = If(isRtl, New SKRect(body.Right - railWidth, body.Top, body.Right, body.Bottom), New SKRect(body.Left, body.Top, body.Left + railWidth, body.Bottom))
            Dim muted As SKColor = DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx)
            Dim accent As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)
            Using rail As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = muted.WithAlpha(AgendaViewTokens.DividerAlpha)}
                Dim lineX As Single = If(isRtl, railRect.Left, railRect.Right)
                canvas.DrawLine(lineX, railRect.Top, lineX, railRect.Bottom, rail)
            End Using

            ' Hour labels use invariant culture with two digits, so 8 shows as "08:00" whatever
            ' the UI culture.
            Dim startLabel As String = _startHour.ToString("00", CultureInfo.InvariantCulture) & ":00"
            Dim endLabel As String = _endHour.ToString("00", CultureInfo.InvariantCulture) & ":00"
            Dim startRect As New SKRect(railRect.Left, railRect.Top, railRect.Right, railRect.Top + 26.0F * dpi)
            Dim endRect As New SKRect(railRect.Left, railRect.Bottom - 26.0F * dpi, railRect.Right, railRect.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, startLabel, startRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, muted, TypographyTextPrimitives.TextAlign.Center)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, endLabel, endRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, muted, TypographyTextPrimitives.TextAlign.Center)

            ' The midpoint label is the start plus half the span, but at least one hour. For 8–18
            ' it is 8 + 5 = 13; for 8–9 it is 8 + Max(1, 0) = 9, the same as the end label.
            Dim centerHour As Integer = _startHour + Math.Max(1, (_endHour - _startHour) \ 2)
            Dim centerLabel As String = centerHour.ToString("00", CultureInfo.InvariantCulture) & ":00"
            Dim centerRect As New SKRect(railRect.Left, railRect.MidY - 13.0F * dpi, railRect.Right, railRect.MidY + 13.0F * dpi)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, centerLabel, centerRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, muted.WithAlpha(150), TypographyTextPrimitives.TextAlign.Center)

            Using dot As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(130)}
                canvas.DrawCircle(railRect.MidX, railRect.MidY, 3.0F * dpi, dot)
            End Using
        End Sub

        Private Sub DrawAgendaEmptyState(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single, plan As DRAVOLIOAgendaViewLayoutPlan)
            Dim accent As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)
            Dim w As Single = Math.Min(rect.Width * 0.72F, 320.0F * dpi)
            ' In the Compact mode and beyond the card is shorter and the secondary hint line below
            ' is left out.
            Dim h As Single = If(plan IsNot Nothing AndAlso plan.Mode >= DRAVOLIOResponsiveLayoutMode.Compact, 58.0F * dpi, 86.0F * dpi)
            Dim card As New SKRect(rect.MidX - w * 0.5F, rect.MidY - h * 0.5F, rect.MidX + w * 0.5F, rect.MidY + h * 0.5F)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(18)}
                canvas.DrawRoundRect(card, 18.0F * dpi, 18.0F * dpi, fill)
            End Using

            Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(44)}
                canvas.DrawRoundRect(card, 18.0F * dpi, 18.0F * dpi, stroke)
            End Using

            Dim titleRect As New SKRect(card.Left + 14.0F * dpi, card.Top + 16.0F * dpi, card.Right - 14.0F * dpi, card.Top + 42.0F * dpi)
            Dim detailRect As New SKRect(card.Left + 14.0F * dpi, titleRect.Bottom + 4.0F * dpi, card.Right - 14.0F * dpi, card.Bottom - 12.0F * dpi)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No events for this day", titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center)
            If plan Is Nothing OrElse plan.Mode < DRAVOLIOResponsiveLayoutMode.Compact Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Use AddEvent to populate the day timeline", detailRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx), TypographyTextPrimitives.TextAlign.Center)
            End If
        End Sub

        Private Sub DrawNowMarker(canvas As SKCanvas, ctx As JalriRexContext, body As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan)
            ' Shown only when the displayed day is today and the current time falls inside the
            ' hour range.
            If _day <> Date.Today.Date Then Return
            Dim now As Integer = Date.Now.Hour * 60 + Date.Now.Minute
            Dim startMinutes As Integer = _startHour * 60
            Dim endMinutes As Integer = _endHour * 60
            If now < startMinutes OrElse now > endMinutes OrElse endMinutes <= startMinutes OrElse plan Is Nothing Then Return
            Dim railWidth As Single = plan.TimeRailWidthPx
            If railWidth <= 1.0F OrElse Not plan.ShowTimeRail Then Return

            Dim railRect As SKRect = If(isRtl, New SKRect(body.Right - railWidth, body.Top, body.Right, body.Bottom), New SKRect(body.Left, body.Top, body.Left + railWidth, body.Bottom))
            ' The position is linear over the hour range. With 8–18 at 13:00: (780 - 480) / 600 =
            ' 0.5, so the line crosses the middle of the body.
            Dim ratio As Single = CSng(now - startMinutes) / CSng(endMinutes - startMinutes)
            ' The y position uses the whole body height, the same space as the rail labels. It
            ' does not line up with the event rows, which stack by index.
            Dim y As Single = body.Top + Math.Max(0.0F, Math.Min(1.0F, ratio)) * body.Height
            Dim accent As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)

            Using line As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(70)}
                canvas.DrawLine(body.Left, y, body.Right, y, line)
            End Using

            Using dot As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(220)}
                canvas.DrawCircle(railRect.MidX, y, 4.2F * dpi, dot)
            End Using

            Dim labelRect As New SKRect(railRect.Left, y - 10.0F * dpi, railRect.Right, y + 10.0F * dpi)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "now", labelRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Private Sub DrawEventRow(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single, isRtl As Boolean, eventIndex As Integer, plan As DRAVOLIOAgendaViewLayoutPlan)
            ' Guards against stale indices, because the hit list and the event list are only
            ' brought back in step on the next render.
            If eventIndex < 0 OrElse eventIndex >= _events.Count Then Return
            Dim item As AgendaEventState = _events(eventIndex)
            Dim selected As Boolean = _selectedEventIndex = eventIndex
            Dim hover As Boolean = _hoverEventIndex = eventIndex
            Dim pressed As Boolean = _pressedEventIndex = eventIndex
            Dim accent As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)
            ' Later assignments win, so the priority is pressed, then hover, then selected, then
            ' the base fill.
            Dim fillAlpha As Byte = AgendaViewTokens.EventFillAlpha
            If selected Then fillAlpha = AgendaViewTokens.EventSelectedAlpha
            If hover Then fillAlpha = AgendaViewTokens.EventHoverAlpha
            If pressed Then fillAlpha = AgendaViewTokens.EventPressedAlpha

            Dim radius As Single = If(plan Is Nothing, AgendaViewTokens.EventRadiusDip * dpi, plan.EventRadiusPx)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(fillAlpha)}
                canvas.DrawRoundRect(rect, radius, radius, fill)
            End Using

            Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(AgendaViewTokens.EventStrokeAlpha)}
                ' The stroke is inset by half a pixel so the border sits inside the fill edge
                ' instead of being cut in half.
                canvas.DrawRoundRect(Inset(rect, 0.5F * dpi), radius, radius, stroke)
            End Using

            If selected Then
                ' A thin accent bar on the leading edge, inset 9 (scaled) from the top and bottom,
                ' marks the selected row.
                Dim selectorRect As SKRect = If(isRtl, New SKRect(rect.Right - 4.0F * dpi, rect.Top + 9.0F * dpi, rect.Right - 2.0F * dpi, rect.Bottom - 9.0F * dpi), New SKRect(rect.Left + 2.0F * dpi, rect.Top + 9.0F * dpi, rect.Left + 4.0F * dpi, rect.Bottom - 9.0F * dpi))
                Using selectorFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(230)}
                    canvas.DrawRoundRect(selectorRect, 2.0F * dpi, 2.0F * dpi, selectorFill)
                End Using
            End If

            ' With no plan the defaults are 8 scaled inset plus the dip-based pill tokens; with a
            ' plan the inset is the row gap with a floor of 4 (scaled).
            Dim inner As SKRect = Inset(rect, If(plan Is Nothing, 8.0F * dpi, Math.Max(4.0F * dpi, plan.RowGapPx)))
            Dim pillWidth As Single = If(plan Is Nothing, AgendaViewTokens.TimePillWidthDip * dpi, plan.TimePillWidthPx)
            Dim pillHeight As Single = If(plan Is Nothing, AgendaViewTokens.TimePillHeightDip * dpi, plan.TimePillHeightPx)
            Dim timePillRect As SKRect
            If isRtl Then
                timePillRect = New SKRect(inner.Right - pillWidth, inner.Top, inner.Right, inner.Top + pillHeight)
            Else
                timePillRect = New SKRect(inner.Left, inner.Top, inner.Left + pillWidth, inner.Top + pillHeight)
            End If

            DrawTimePill(canvas, ctx, timePillRect, dpi, item)

            ' The title and detail take whatever width the time pill leaves on its trailing side,
            ' with 8 (scaled) of spacing.
            Dim textLeft As Single = If(isRtl, inner.Left, timePillRect.Right + 8.0F * dpi)
            Dim textRight As Single = If(isRtl, timePillRect.Left - 8.0F * dpi, inner.Right)
            ' The title band runs from 2 above the inner top to 25 below it; the detail line fills
            ' the rest of the inner rect down to its bottom.
            Dim titleRect As New SKRect(textLeft, inner.Top - 2.0F * dpi, textRight, inner.Top + 25.0F * dpi)
            Dim detailRect As New SKRect(textLeft, inner.Top + 25.0F * dpi, textRight, inner.Bottom)
            Dim titleAlign As TypographyTextPrimitives.TextAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Title, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx), titleAlign)
            ' The detail draws only when it has text and the plan allows it. Without a plan it
            ' always draws.
            If item.Detail.Length > 0 AndAlso (plan Is Nothing OrElse plan.ShowEventDetail) Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Detail, detailRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx), titleAlign)
            End If
        End Sub

        Private Sub DrawTimePill(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single, item As AgendaEventState)
            Dim accent As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(AgendaViewTokens.TimePillFillAlpha)}
                canvas.DrawRoundRect(rect, AgendaViewTokens.TimePillRadiusDip * dpi, AgendaViewTokens.TimePillRadiusDip * dpi, fill)
            End Using
            ' The time text comes from the stored start and end minutes. It is inset by 3 (scaled)
            ' and centred in the pill.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, DRAVOLIOAgendaViewPolicy.BuildTimeText(item.StartMinute, item.EndMinute), Inset(rect, 3.0F * dpi), dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Private Sub DrawFooter(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan)
            If plan Is Nothing OrElse Not plan.ShowFooter Then Return
            Dim footer As New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            ' With a selection the footer adds the selected event's time range after the
            ' count-and-day summary.
            Dim selected As AgendaEventState = GetSelectedEvent()
            Dim text As String = SummaryText
            If selected IsNot Nothing Then text = text & " • Selected " & DRAVOLIOAgendaViewPolicy.BuildTimeText(selected.StartMinute, selected.EndMinute)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, footer, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            ' Hover for both buttons and the event rows is recomputed together, and the view
            ' repaints only when one of the three changes.
            Dim nextPreviousHover As Boolean = _previousRect.Contains(ptPx.X, ptPx.Y)
            Dim nextNextHover As Boolean = _nextRect.Contains(ptPx.X, ptPx.Y)
            Dim nextEventHover As Integer = HitTestEvent(ptPx)
            If nextPreviousHover = _hoverPrevious AndAlso nextNextHover = _hoverNext AndAlso nextEventHover = _hoverEventIndex Then Return
            _hoverPrevious = nextPreviousHover
            _hoverNext = nextNextHover
            _hoverEventIndex = nextEventHover
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the left button is handled; other buttons return False so they can pass on to
            ' other handlers.
            If button <> CInt(MouseButtons.Left) Then Return False
            _pressedPrevious = _previousRect.Contains(ptPx.X, ptPx.Y)
            _pressedNext = _nextRect.Contains(ptPx.X, ptPx.Y)
            _pressedEventIndex = HitTestEvent(ptPx)
            ' The press is recorded here, but the action waits for the mouse-up.
            If _pressedPrevious OrElse _pressedNext OrElse _pressedEventIndex >= 0 Then
                InvalidateVisual()
                Return True
            End If
            ' A press that misses every target is still claimed when it falls inside the card
            ' content.
            Return _contentRect.Contains(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            ' The press state is captured and then cleared before anything acts, so the handlers
            ' below and any repaint see no button left pressed.
            Dim pressedPrevious As Boolean = _pressedPrevious
            Dim pressedNext As Boolean = _pressedNext
            Dim pressedEvent As Integer = _pressedEventIndex
            _pressedPrevious = False
            _pressedNext = False
            _pressedEventIndex = -1

            ' A click counts only if the release lands on the same target that was pressed;
            ' dragging off cancels the action.
            If pressedPrevious AndAlso _previousRect.Contains(ptPx.X, ptPx.Y) Then
                MovePreviousDay()
                InvalidateVisual()
                Return True
            End If
            If pressedNext AndAlso _nextRect.Contains(ptPx.X, ptPx.Y) Then
                MoveNextDay()
                InvalidateVisual()
                Return True
            End If
            ' The event is matched by index against the hit list from the last render, so both
            ' press and release must land on the same row.
            If pressedEvent >= 0 AndAlso pressedEvent = HitTestEvent(ptPx) Then
                SetSelection(pressedEvent, True)
                InvalidateVisual()
                Return True
            End If
            ' A press released off its target performs nothing, but is still consumed and
            ' repainted to clear the pressed look.
            If pressedPrevious OrElse pressedNext OrElse pressedEvent >= 0 Then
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
        ''' Clears only the press state; hover stays until the next move or leave.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            _pressedPrevious = False
            _pressedNext = False
            _pressedEventIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If Not Enabled Then Return False
            Dim isRtl As Boolean = DRAVOLIOAgendaViewPolicy.ResolveRightToLeft()
            ' Up and Down move the selection; Left and Right change the day and swap in
            ' right-to-left; PageUp, PageDown and Home always mean previous, next and today.
            Select Case keyCode
                Case Keys.Up
                    MoveSelection(-1)
                    Return True
                Case Keys.Down
                    MoveSelection(1)
                    Return True
                Case Keys.Left
                    If isRtl Then MoveNextDay() Else MovePreviousDay()
                    Return True
                Case Keys.Right
                    If isRtl Then MovePreviousDay() Else MoveNextDay()
                    Return True
                Case Keys.PageUp
                    MovePreviousDay()
                    Return True
                Case Keys.PageDown
                    MoveNextDay()
                    Return True
                Case Keys.Home
                    MoveToday()
                    Return True
                ' Back, Delete and Escape clear the selection; no event is removed.
                Case Keys.Back, Keys.Delete, Keys.Escape
                    SetSelection(-1, True)
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Keyboard and pointer focus are decided by the composite focus policy from the resolved
        ''' contract, the visibility and the enabled state.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
        End Function

        Private Function HitTestEvent(pt As SKPoint) As Integer
            ' The first rect that contains the point wins. Before the first render the list is
            ' empty, so every point misses.
            For Each hit As AgendaEventHit In _eventHitRects
                If hit.Rect.Contains(pt.X, pt.Y) Then Return hit.EventIndex
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Shrinks all four sides by the same amount without clamping, so an inset larger than half
        ''' the size leaves Left greater than Right.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
        End Function

        Private Sub MoveSelection(delta As Integer)
            If _events.Count = 0 Then Return
            ' With nothing selected, Down asks for index 0 and Up asks for -1, and both go
            ' through ClampIndex.
            Dim current As Integer = If(_selectedEventIndex < 0, If(delta > 0, -1, 0), _selectedEventIndex)
            SetSelection(DRAVOLIOAgendaViewPolicy.ClampIndex(current + delta, _events.Count), True)
        End Sub

        Private Sub SetSelection(index As Integer, shouldRaiseEvent As Boolean)
            ' A negative index always means deselect, whatever ClampIndex would return for it.
            Dim [next] As Integer = DRAVOLIOAgendaViewPolicy.ClampIndex(index, _events.Count)
            If index < 0 Then [next] = -1
            ' No repaint and no event happen when the resulting index equals the current one.
            If _selectedEventIndex = [next] Then Return
            _selectedEventIndex = [next]
            ' The scroll position is adjusted at once, so the next render already shows the newly
            ' selected row.
            _topEventIndex = DRAVOLIOAgendaViewPolicy.EnsureVisibleEventIndex(_selectedEventIndex, _topEventIndex, _events.Count)
            InvalidateVisual()
            If shouldRaiseEvent Then RaiseSelectedEventChangedSafe()
        End Sub

        Private Sub NormalizeEventOrderAndSelection()
            Dim selected As AgendaEventState = GetSelectedEvent()
            ' The sort is by start minute, then by title, ignoring case with an ordinal compare.
            ' List(Of T).Sort is not stable, so events with the same start and title may swap
            ' places.
            _events.Sort(Function(left, right)
                             Dim result As Integer = left.StartMinute.CompareTo(right.StartMinute)
                             If result <> 0 Then Return result
                             Return StringComparer.OrdinalIgnoreCase.Compare(left.Title, right.Title)
                         End Function)
            ' The selection follows the selected event, so a re-sort keeps the same event
            ' selected.
            If selected IsNot Nothing Then _selectedEventIndex = _events.IndexOf(selected)
            ' This re-normalization does not raise SelectedEventChanged, even when the selected
            ' index moves.
            _selectedEventIndex = DRAVOLIOAgendaViewPolicy.ClampIndex(_selectedEventIndex, _events.Count)
            _topEventIndex = DRAVOLIOAgendaViewPolicy.EnsureVisibleEventIndex(_selectedEventIndex, _topEventIndex, _events.Count)
        End Sub

        Private Function FindEventIndex(eventKey As String) As Integer
            ' The lookup trims the key and compares ordinally, so a key that differs only in case
            ' counts as a different key.
            Dim key As String = If(eventKey, String.Empty).Trim()
            For i As Integer = 0 To _events.Count - 1
                If String.Equals(_events(i).Key, key, StringComparison.Ordinal) Then Return i
            Next
            Return -1
        End Function

        Private Function GetSelectedEvent() As AgendaEventState
            If _selectedEventIndex < 0 OrElse _selectedEventIndex >= _events.Count Then Return Nothing
            Return _events(_selectedEventIndex)
        End Function

        Private Sub ResetPointerState()
            ' Returns early when nothing is set, so a mouse leave on an idle view does not trigger
            ' a repaint.
            If Not _hoverPrevious AndAlso Not _hoverNext AndAlso Not _pressedPrevious AndAlso Not _pressedNext AndAlso _hoverEventIndex < 0 AndAlso _pressedEventIndex < 0 Then Return
            _hoverPrevious = False
            _hoverNext = False
            _pressedPrevious = False
            _pressedNext = False
            _hoverEventIndex = -1
            _pressedEventIndex = -1
            InvalidateVisual()
        End Sub

        Private Sub RaiseAgendaChangedSafe()
            ' Exceptions from subscribers go to the silencer and do not propagate, so a faulty
            ' handler cannot break the setter or input path that raised the event.
            Try
                RaiseEvent AgendaChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAgendaView.AgendaChanged", "RaiseAgendaChangedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\AgendaView\DRAVOLIOAgendaView.Events.vb", 30)
            End Try
        End Sub

        Private Sub RaiseSelectedEventChangedSafe()
            Try
                RaiseEvent SelectedEventChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAgendaView.SelectedEventChanged", "RaiseSelectedEventChangedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\AgendaView\DRAVOLIOAgendaView.Events.vb", 38)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the default manifest and reads nothing from this instance.
        ''' </summary>
        Friend Function CreateAgendaViewReadinessManifest() As DRAVOLIOAgendaViewReadinessManifest
            Return DRAVOLIOAgendaViewReadinessManifest.CreateDefault()
        End Function

        ''' <summary>
        ''' Holds one event. Only the key is read-only; its identity is what lets the selection be
        ''' found again after a sort.
        ''' </summary>
        Private NotInheritable Class AgendaEventState
            Friend Sub New(key As String, title As String, detail As String, startMinute As Integer, endMinute As Integer)
                _Key = key
                _Title = title
                _Detail = detail
                _StartMinute = startMinute
                _EndMinute = endMinute
            End Sub

            Friend ReadOnly Property Key As String
            Friend Property Title As String
            Friend Property Detail As String
            Friend Property StartMinute As Integer
            Friend Property EndMinute As Integer
        End Class

        ''' <summary>
        ''' Links a painted row rect to its index in _events for one render pass.
        ''' </summary>
        Private NotInheritable Class AgendaEventHit
            Friend Sub New(eventIndex As Integer, rect As SKRect)
                _EventIndex = eventIndex
                _Rect = rect
            End Sub

            Friend ReadOnly Property EventIndex As Integer
            Friend ReadOnly Property Rect As SKRect
        End Class

    End Class

End Namespace
