' Keeps a nullable selected date within an optional minimum and maximum range, and opens a
' calendar view in a float popup. Every route that changes the selection goes through
' SetSelectedDateInternal: the property, the range setters, the keys and the calendar's commit
' callback. That method strips the time, clamps the date and raises SelectedDateChanged only when
' asked. Render records the snapped trigger rectangle, which later anchors the popup.
' ToggleCalendar sizes and places the popup, builds the calendar content and shows it through the
' DropDownService, whose callbacks reach the float runtime. The local open flag is checked against
' the runtime because the float content can close itself.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

''' <summary>
''' Standalone DatePicker control composed from DRAVOLIO atoms and molecules.
''' It owns the trigger surface, selected-date state, keyboard activation, and
''' programmatic float-runtime presentation of a DRAVOLIO Calendar atom.
''' </summary>
Partial Public NotInheritable Class DRAVOLIODatePicker
    Inherits DRAVOLIOControlBase
    Implements IMASControlRuntimeServicesConsumer, IMASLayoutParticipant,
               IMASIntrinsicSizeContract, IMASLayoutSemanticBoundsProvider

    ''' <summary>
    ''' Resolved once for the type and shared by all instances. Render asserts that it is consumable
    ''' on every paint and hands it to the shadow, surface and overlay painters.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODatePicker))

    Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
    ''' <summary>
    ''' Created in the constructor with callbacks into the float runtime. CloseCalendarSafe and
    ''' IsCurrentCalendarHandleOpen inspect its current handle and content.
    ''' </summary>
    Private ReadOnly _popupService As DropDownService

    ''' <summary>
    ''' Holds only a date with no time part and inside the range, because every write goes through
    ''' SetSelectedDateInternal.
    ''' </summary>
    Private _selectedDate As Date? = Nothing
    ''' <summary>
    ''' Both bounds are stored without a time part. Either may be absent for an open-ended range,
    ''' and the setters keep the minimum from being later than the maximum.
    ''' </summary>
    Private _minimumDate As Date? = Nothing
    Private _maximumDate As Date? = Nothing
    ''' <summary>
    ''' Drawn and measured whenever no date is selected. The Placeholder setter never lets it become
    ''' empty.
    ''' </summary>
    Private _placeholder As String = "Select date..."
    ''' <summary>
    ''' Always the first day of a month. It follows the selected date and the calendar's month
    ''' navigation, and it is the last fallback in ResolveDisplayMonthForOpen.
    ''' </summary>
    Private _displayMonth As Date = FirstOfMonth(Date.Today)

    Private _hover As Boolean
    Private _pressed As Boolean
    ''' <summary>
    ''' Local view of whether the calendar is open. It can stay True after the float closes itself,
    ''' so callers confirm it with IsCurrentCalendarHandleOpen.
    ''' </summary>
    Private _isCalendarOpen As Boolean
    ''' <summary>
    ''' Snapped trigger rectangle in pixels from the last Render. It is used as the popup anchor
    ''' when layout supplies none.
    ''' </summary>
    Private _lastPixelBounds As SKRect

    ''' <summary>
    ''' An explicitly assigned runtime takes precedence over the one obtained from _runtimeServices.
    ''' </summary>
    Private _floatRuntime As DRAVOLIOFloatRuntime
    Private _runtimeServices As DRAVOLIOControlRuntimeServices

    ' ==========================================================================
    ' CONSTRUCTION
    ' ==========================================================================
    Public Sub New()
        ' Hands the popup service three callbacks: one reports whether a handle is open, one
        ' closes a handle programmatically, and ShowCalendarFloat presents content. The first two
        ' return False when no runtime or handle is available, and they swallow runtime exceptions
        ' instead of throwing into input handling.
        _popupService = New DropDownService(
            Function(handle As DRAVOLIOFloatHandle) As Boolean
                Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
                If runtime Is Nothing OrElse handle Is Nothing Then Return False

                Try
                    Return runtime.IsOpen(handle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                        ex,
                        "DRAVOLIODatePicker.IsCalendarOpen"
                    )
                    Return False
                End Try
            End Function,
            Function(handle As DRAVOLIOFloatHandle) As Boolean
                Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
                If runtime Is Nothing OrElse handle Is Nothing Then Return False

                Try
                    Return runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                        ex,
                        "DRAVOLIODatePicker.CloseCalendarFloat"
                    )
                    Return False
                End Try
            End Function,
            AddressOf ShowCalendarFloat)
    End Sub

    Public Shared Function Create() As DRAVOLIODatePicker
        Return New DRAVOLIODatePicker()
    End Function

    Friend Shared Function [Default]() As DRAVOLIODatePicker
        Return Create()
    End Function

    ' ==========================================================================
    ' FLOAT AND SURFACE RUNTIME SERVICES
    ' ==========================================================================
    Friend Property FloatRuntime As DRAVOLIOFloatRuntime
        Get
            Return _floatRuntime
        End Get
        Set(value As DRAVOLIOFloatRuntime)
            ' Assigning the same runtime again does nothing, so an open calendar survives
            ' redundant assignments.
            If ReferenceEquals(_floatRuntime, value) Then Return

            ' Closes before the field changes, so anything that resolves the runtime during the
            ' close still reaches the runtime that showed the calendar.
            CloseCalendarSafe()
            _floatRuntime = value
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Consulted first by ResolveSurfaceSizePx. A result with either side of 1 pixel or less is
    ''' ignored in favour of the runtime services.
    ''' </summary>
    Friend Property SurfaceSizeProvider As Func(Of SKSizeI)

    Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) _
        Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices

        ' Same pattern as the FloatRuntime setter: a repeated binding is ignored, and a new
        ' binding first closes a calendar shown through the old services.
        If ReferenceEquals(_runtimeServices, services) Then Return

        CloseCalendarSafe()
        _runtimeServices = services
        InvalidateVisual()
    End Sub

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
        Implements IMASLayoutParticipant.GetPreferredLayoutSize

        ' Both layout queries run the full intrinsic measurement with the current SizeIntent and
        ' take one part of the result.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
        Implements IMASLayoutParticipant.GetMinLayoutSize

        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
        Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

        ' Width comes from the displayed date, or from the placeholder while nothing is selected.
        ' This is why both the placeholder setter and the selection path invalidate the layout
        ' slot.
        Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim labelForMeasure As String = If(
            String.IsNullOrEmpty(DisplayText),
            _placeholder,
            DisplayText)
        Dim textWidthPx As Single = MeasureIntrinsicText(sizeContext, labelForMeasure)
        ' The desired width follows the measured text through the combo-box metrics. The minimum
        ' size does not depend on the text.
        Dim desired As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxDesiredSize(textWidthPx)
        Dim minimum As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxMinimumSize()

        Dim contentInset As DRAVOLIOLayoutInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateComboBoxContentInset()

        ' The maximum passed is unbounded in both directions, so layout may stretch the trigger
        ' freely.
        Return DRAVOLIOSizeResolver.FromMeasured(
            desired,
            minimum,
            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
            intent,
            sizeContext,
            False,
            False,
            contentInset,
            DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desired, sizeContext.Density),
            False)
    End Function

    Friend Function ResolveLayoutSemanticBounds(
        outerBounds As SKRect,
        sizeResult As DRAVOLIOSizeResult,
        defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds _
        Implements IMASLayoutSemanticBoundsProvider.ResolveLayoutSemanticBounds

        ' The semantic bounds depend only on the default slot; the outer bounds and the size
        ' result are not consulted.
        Return DRAVOLIOLayoutSemanticBoundsPolicy.ForInputPopupTriggerSurface(defaultSlot)
    End Function

    ' ==========================================================================
    ' PUBLIC API
    ' ==========================================================================
    Public Property SelectedDate As Date?
        Get
            Return _selectedDate
        End Get
        Set(value As Date?)
            ' A public write raises SelectedDateChanged when the stored value changes. The range
            ' setters use the same path without raising it.
            SetSelectedDateInternal(value, True)
        End Set
    End Property

    Public Property MinimumDate As Date?
        Get
            Return _minimumDate
        End Get
        Set(value As Date?)
            ' Time parts are dropped first, so assigning a value that differs only by time of day
            ' changes nothing.
            Dim normalized As Date? = NormalizeNullableDate(value)
            If NullableDatesEqual(_minimumDate, normalized) Then Return

            _minimumDate = normalized
            ' A minimum later than the maximum pulls the maximum up to it. Setting the minimum to
            ' the 10th while the maximum is the 5th leaves both at the 10th.
            If _maximumDate.HasValue AndAlso _minimumDate.HasValue AndAlso _minimumDate.Value > _maximumDate.Value Then
                _maximumDate = _minimumDate
            End If

            ' Re-clamps the current selection to the new range without raising
            ' SelectedDateChanged. A selection on the 3rd silently becomes the new minimum when
            ' that minimum is the 10th.
            SetSelectedDateInternal(_selectedDate, False)
            ' The open calendar was built with the old limits, so it is closed rather than left
            ' showing stale ones.
            CloseCalendarIfOpenForPolicyChange()
            InvalidateVisual()
        End Set
    End Property

    Public Property MaximumDate As Date?
        Get
            Return _maximumDate
        End Get
        Set(value As Date?)
            Dim normalized As Date? = NormalizeNullableDate(value)
            If NullableDatesEqual(_maximumDate, normalized) Then Return

            _maximumDate = normalized
            ' Mirror of the minimum rule: a maximum earlier than the minimum pulls the minimum
            ' down to it.
            If _minimumDate.HasValue AndAlso _maximumDate.HasValue AndAlso _maximumDate.Value < _minimumDate.Value Then
                _minimumDate = _maximumDate
            End If

            SetSelectedDateInternal(_selectedDate, False)
            CloseCalendarIfOpenForPolicyChange()
            InvalidateVisual()
        End Set
    End Property

    Public Property Placeholder As String
        Get
            Return _placeholder
        End Get
        Set(value As String)
            ' Null or whitespace-only values fall back to the default text. Other values are
            ' trimmed, so " Pick " is stored as "Pick".
            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then normalized = "Select date..."

            ' Uses an ordinal comparison, so a change in letter case alone counts as a new
            ' placeholder.
            If String.Equals(_placeholder, normalized, StringComparison.Ordinal) Then Return

            _placeholder = normalized
            ' The placeholder sets the intrinsic width while no date is selected, so layout must
            ' be redone.
            InvalidateLayoutSlotInternal()
            InvalidateVisual()
        End Set
    End Property

    Public ReadOnly Property DisplayText As String
        Get
            If Not _selectedDate.HasValue Then Return String.Empty
            ' Formats with the current culture's short date pattern on every read, so both the
            ' drawn text and the measured width follow the culture in effect.
            Return _selectedDate.Value.ToString("d", CultureInfo.CurrentCulture)
        End Get
    End Property

    Public Function WithSelectedDate(value As Date) As DRAVOLIODatePicker
        SelectedDate = value
        Return Me
    End Function

    ''' <summary>
    ''' Clearing goes through the SelectedDate setter, so removing an existing date raises
    ''' SelectedDateChanged.
    ''' </summary>
    Public Function ClearDate() As DRAVOLIODatePicker
        SelectedDate = Nothing
        Return Me
    End Function

    ''' <summary>
    ''' Unlike the individual setters, this swaps an inverted pair rather than collapsing it: the
    ''' 10th and the 5th become a minimum of the 5th and a maximum of the 10th. The selection is
    ''' then re-clamped without raising SelectedDateChanged.
    ''' </summary>
    Public Function WithDateRange(minimumDate As Date?, maximumDate As Date?) As DRAVOLIODatePicker
        _minimumDate = NormalizeNullableDate(minimumDate)
        _maximumDate = NormalizeNullableDate(maximumDate)

        If _minimumDate.HasValue AndAlso _maximumDate.HasValue AndAlso _minimumDate.Value > _maximumDate.Value Then
            Dim temp As Date = _minimumDate.Value
            _minimumDate = _maximumDate
            _maximumDate = temp
        End If

        SetSelectedDateInternal(_selectedDate, False)
        CloseCalendarIfOpenForPolicyChange()
        InvalidateVisual()
        Return Me
    End Function

    Public Function WithPlaceholder(value As String) As DRAVOLIODatePicker
        Placeholder = value
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIODatePicker
        SetSize(sizeIntent)
        Return Me
    End Function

    Friend Function SetBounds(bounds As SKRect) As DRAVOLIODatePicker
        SetLocalLayoutBoundsInternal(bounds)
        Return Me
    End Function

    Friend Function WithBounds(bounds As SKRect) As DRAVOLIODatePicker
        Return SetBounds(bounds)
    End Function

    Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIODatePicker
        ' Negative sizes are clamped to zero. WithBounds(10, 20, -5, 30) yields a rectangle from
        ' (10, 20) to (10, 50).
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
        Return Me
    End Function

    Friend Function WithFloatRuntime(runtime As DRAVOLIOFloatRuntime) As DRAVOLIODatePicker
        Me.FloatRuntime = runtime
        Return Me
    End Function

    Friend Function WithSurfaceSizeProvider(provider As Func(Of SKSizeI)) As DRAVOLIODatePicker
        SurfaceSizeProvider = provider
        Return Me
    End Function

    ' ==========================================================================
    ' EVENTS
    ' ==========================================================================
    Public Event SelectedDateChanged As EventHandler

    ' ==========================================================================
    ' RENDERING
    ' ==========================================================================
    Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        ' Bounds of 1 pixel or less in either direction are not painted.
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        ' Checked on every paint, before the contract is handed to the painters below.
        _contract.AssertConsumable()
        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim app As IMASAppTheme = ctx.Theme
        If app Is Nothing Then Return

        Dim foundationTheme As IMASFoundationSurfaceTheme = DRAVOLIOAppThemeContracts.Foundation(app).Surface
        If foundationTheme Is Nothing Then Return

        Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics =
            DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
        ' The base rectangle is snapped from the pixel bounds using the ring metrics. If snapping
        ' leaves it 1 pixel or less, nothing is drawn.
        Dim rBase As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, metrics)
        If rBase.Width <= 1.0F OrElse rBase.Height <= 1.0F Then Return

        ' Saved for ToggleCalendar and ResolveCalendarAnchorBoundsPx. Before the first paint, only
        ' the layout anchor can position the popup.
        _lastPixelBounds = rBase

        ' A disabled trigger draws no shadow.
        If Enabled Then
            _shadowPainter.DrawLayeredShadow(canvas, rBase, _contract, dpi, foundationTheme)
        End If

        ' Each later layer paints over the earlier ones, so the icon and the text sit above the
        ' surface and the interaction overlay.
        _primitives.DrawAcrylicSurface(canvas, ctx, rBase, dpi, _contract)
        DrawInteractionOverlay(canvas, app, rBase, dpi)
        DrawCalendarIcon(canvas, ctx, rBase, dpi)
        DrawText(canvas, ctx, rBase, dpi)
    End Sub

    Private Sub DrawInteractionOverlay(canvas As SKCanvas, app As IMASAppTheme, rBase As SKRect, dpi As Single)
        If canvas Is Nothing OrElse app Is Nothing Then Return

        ' The state comes from the precedence in ResolveInteractionState. The plain Enabled state
        ' draws no overlay at all.
        Dim state As MelneZaState = ResolveInteractionState()
        If state = MelneZaState.Enabled Then Return

        Dim spec As DRAVOLIOVisualInteractionOverlaySpec =
            MelneZaResolver.Build(_contract, state, app, DRAVOLIOVisualInteractionIntent.Normal)

        ' Nothing is drawn when the resolved spec turns off both the fill and the ring.
        If Not spec.FillEnabled AndAlso Not spec.RingEnabled Then Return

        DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, rBase, _contract, spec, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
    End Sub

    Private Sub DrawText(canvas As SKCanvas, ctx As JalriRexContext, rBase As SKRect, dpi As Single)
        Dim input As IMASInputTheme = ctx.InputTheme
        If input Is Nothing Then Return

        Dim shown As String = DisplayText
        ' The placeholder is drawn when no date is selected. The colour resolver receives the
        ' shown text rather than the drawn text, and the shown text is empty in that case.
        Dim text As String = If(String.IsNullOrEmpty(shown), _placeholder, shown)
        Dim textColor As SKColor = TypographyTextPrimitives.ResolveInputLikeTextColor(input, Not Enabled, shown)
        Dim contentRect As SKRect = ResolveTextContentBoundsPx(rBase, dpi)

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            text,
            contentRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.SelectionText,
            textColor,
            TypographyTextPrimitives.TextAlign.Left,
            False,
            Nothing,
            0.6F,
            CByte(18),
            CByte(0),
            0.75F,
            Nothing,
            Nothing)
    End Sub

    ''' <summary>
    ''' Prefers the layout content bounds, converted from logical units to pixels and shrunk by the
    ''' ring path inset on each side. For example, bounds (10, 5, 110, 37) at dpi 1.5 become (15,
    ''' 7.5, 165, 55.5), and an inset of 2 gives (17, 9.5, 163, 53.5). When either stage is 1 pixel
    ''' or less, it falls back to input-layout bounds computed from rBase that leave room for a
    ''' right-side icon.
    ''' </summary>
    Private Function ResolveTextContentBoundsPx(rBase As SKRect, dpi As Single) As SKRect
        Dim layoutContentBoundsDip As SKRect = GetLayoutContentBoundsLogicalInternal()
        If layoutContentBoundsDip.Width > 1.0F AndAlso layoutContentBoundsDip.Height > 1.0F Then
            Dim layoutContentBounds As New SKRect(
                layoutContentBoundsDip.Left * dpi,
                layoutContentBoundsDip.Top * dpi,
                layoutContentBoundsDip.Right * dpi,
                layoutContentBoundsDip.Bottom * dpi)
            Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics =
                DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim pathInset As Single = Math.Max(0.0F, metrics.RingPathInsetPx)
            Dim insetContentBounds As New SKRect(
                layoutContentBounds.Left + pathInset,
                layoutContentBounds.Top + pathInset,
                layoutContentBounds.Right - pathInset,
                layoutContentBounds.Bottom - pathInset)

            If insetContentBounds.Width > 1.0F AndAlso insetContentBounds.Height > 1.0F Then
                Return PixelSnap.SnapRectHalf(insetContentBounds)
            End If
        End If

        Return InputLayoutPrimitives.ComputeTextBoundsForRightIcon(
            InputLayoutPrimitives.ComputeInputContentRect(rBase, dpi, False, 0.0F),
            dpi,
            32.0F,
            0.0F,
            4.0F)
    End Function

    Private Sub DrawCalendarIcon(canvas As SKCanvas, ctx As JalriRexContext, rBase As SKRect, dpi As Single)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return

        Dim txt As IMASTextColorTheme = ctx.TextColorTheme
        ' Without a text colour theme the icon is gray. Otherwise it uses secondary text when
        ' enabled and disabled text when not.
        Dim col As SKColor = If(txt Is Nothing, SKColors.Gray, If(Enabled, txt.SecondaryText, txt.DisabledText))
        Dim w As Single = DatePickerTokens.CalendarIconWidthDip * dpi
        Dim h As Single = DatePickerTokens.CalendarIconHeightDip * dpi
        Dim right As Single = 14.0F * dpi
        Dim x As Single = rBase.Right - right - w
        Dim y As Single = rBase.MidY - h * 0.5F
        Dim icon As SKRect = PixelSnap.SnapRectHalf(New SKRect(x, y, x + w, y + h))
        ' The corner radius and stroke width have floors of 2 and 1 pixels, so the glyph still
        ' draws at low DPI.
        Dim rr As Single = Math.Max(2.0F, 3.0F * dpi)

        Using p As New SKPaint()
            p.IsAntialias = True
            p.Style = SKPaintStyle.Stroke
            p.StrokeWidth = Math.Max(1.0F, DatePickerTokens.CalendarIconStrokeDip * dpi)
            p.Color = col

            canvas.DrawRoundRect(icon, rr, rr, p)

            Dim lineY As Single = icon.Top + 4.2F * dpi
            canvas.DrawLine(icon.Left, lineY, icon.Right, lineY, p)
            canvas.DrawLine(icon.Left + 4.2F * dpi, icon.Top - 2.0F * dpi, icon.Left + 4.2F * dpi, icon.Top + 2.5F * dpi, p)
            canvas.DrawLine(icon.Right - 4.2F * dpi, icon.Top - 2.0F * dpi, icon.Right - 4.2F * dpi, icon.Top + 2.5F * dpi, p)
        End Using
    End Sub

    ' ==========================================================================
    ' INTERACTION
    ' ==========================================================================
    Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
        If Not Enabled Then Return

        Dim r As SKRect = GetPixelBounds(ctx)
        Dim nh As Boolean = r.Contains(ptPx.X, ptPx.Y)
        ' Only a change in hover state repaints, so moves that stay inside or stay outside the
        ' trigger cost nothing.
        If nh = _hover Then Return

        _hover = nh
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        If Not Enabled Then Return False
        Const MK_LBUTTON As Integer = &H100000
        ' Only the single button code equal to MK_LBUTTON is handled; any other press is left
        ' unclaimed.
        If button <> MK_LBUTTON Then Return False
        If Not GetPixelBounds(ctx).Contains(ptPx.X, ptPx.Y) Then Return False

        ' Pressed and hover are set before ToggleCalendar. Opening or closing clears _pressed
        ' again, so the pressed look remains only when the toggle returns early.
        RequestFocus()
        _pressed = True
        _hover = True
        InvalidateVisual()
        ToggleCalendar(ctx)
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        ' Claims the release only while a press is still recorded. After a toggle that opened or
        ' closed the calendar, _pressed is already False and the release falls through.
        If Not _pressed Then Return False
        _pressed = False
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
        ' Skips the repaint when there is neither hover nor press to reset.
        If Not (_hover OrElse _pressed) Then Return

        _hover = False
        _pressed = False
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' A cancel resets both flags unconditionally and always repaints.
    ''' </summary>
    Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
        _hover = False
        _pressed = False
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Losing host focus closes an open calendar. CloseCalendarSafe already resets hover and
    ''' pressed and repaints, hence the early return.
    ''' </summary>
    Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
        If _isCalendarOpen Then
            CloseCalendarSafe()
            Return
        End If

        _hover = False
        _pressed = False
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
        If Not Enabled Then Return False

        ' Enter, Space and Down toggle the calendar, with _pressed set only during the toggle.
        ' Left and Right step one day, Up steps back a week, PageUp and PageDown step a month, and
        ' Home and End jump to the range bounds.
        Select Case keyCode
            Case Keys.Enter, Keys.Space, Keys.Down
                RequestFocus()
                _pressed = True
                ToggleCalendar(ctx)
                _pressed = False
                InvalidateVisual()
                Return True
            Case Keys.Left
                AdjustSelectedDate(-1)
                Return True
            Case Keys.Right
                AdjustSelectedDate(1)
                Return True
            Case Keys.Up
                AdjustSelectedDate(-7)
                Return True
            Case Keys.PageUp
                AdjustSelectedMonth(-1)
                Return True
            Case Keys.PageDown
                AdjustSelectedMonth(1)
                Return True
            Case Keys.Home
                MoveSelectedDateToBoundary(preferMinimum:=True)
                Return True
            Case Keys.End
                MoveSelectedDateToBoundary(preferMinimum:=False)
                Return True
            ' Escape is consumed only while the calendar is flagged open. Otherwise it falls
            ' through to the final False so the host can handle it.
            Case Keys.Escape
                If _isCalendarOpen Then
                    CloseCalendarSafe()
                    Return True
                End If
            ' Delete and Backspace clear the date and raise SelectedDateChanged only when a date
            ' is selected. With no date they stay unhandled.
            Case Keys.Delete, Keys.Back
                If _selectedDate.HasValue Then
                    ClearDate()
                    Return True
                End If
        End Select

        Return False
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return True
    End Function

    ' ==========================================================================
    ' CALENDAR FLOAT LIFECYCLE
    ' ==========================================================================
    Private Sub ToggleCalendar(ctx As JalriRexContext)
        ' Requires a context, a float runtime, a host, and an enabled and visible control.
        ' Otherwise nothing happens, and any _pressed flag set by the caller is left as it was.
        If ctx Is Nothing OrElse ResolveFloatRuntime() Is Nothing OrElse Me.Host Is Nothing Then Return
        If Not Enabled OrElse Not Visible Then Return

        ' When the flag says open but the runtime reports the handle closed, for example after the
        ' float closed itself on Escape or an outside pointer, the stale state is cleared and the
        ' calendar reopens. The click is therefore not spent just resetting the flag.
        If _isCalendarOpen Then
            Dim stillOpen As Boolean = IsCurrentCalendarHandleOpen()
            CloseCalendarSafe()
            If stillOpen Then Return
        End If

        ' The anchor comes from layout bounds first, then the last painted rectangle. A degenerate
        ' anchor aborts before any state changes.
        Dim anchor As SKRect = ResolveCalendarAnchorBoundsPx(_lastPixelBounds)
        If anchor.Width <= 1.0F OrElse anchor.Height <= 1.0F Then Return

        ' Clears whatever the service still holds before the open flag is raised.
        _popupService.CloseAny()
        ' Set before showing so the repaint shows the open state. It is rolled back below if the
        ' show throws or no open handle results.
        _isCalendarOpen = True
        _pressed = False
        InvalidateVisual()

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        ' The size and gap come from responsive layout profiles. DropDownPositionPolicy then
        ' places the popup against the anchor, given the surface size delegate.
        Dim popupSize As SKSize = CalculateCalendarPopupSizePx(ctx, anchor)
        Dim popupGap As Single = ResolveCalendarPopupGapPx(ctx, popupSize)
        Dim bounds As SKRect = DropDownPositionPolicy.Calculate(
            anchor,
            popupSize,
            dpi,
            popupGap,
            ResolveSurfaceSizeProvider())

        ' The calendar receives the current selection, the starting month and the range.
        ' Committing a date assigns SelectedDate, which clamps and raises SelectedDateChanged, and
        ' then closes the popup. Navigating months only updates _displayMonth.
        Dim calendar As New DRAVOLIODatePickerCalendarView(
            Me,
            _selectedDate,
            ResolveDisplayMonthForOpen(),
            _minimumDate,
            _maximumDate,
            Sub(value As Date)
                SelectedDate = value
                CloseCalendarSafe()
            End Sub,
            Sub(value As Date) _displayMonth = FirstOfMonth(value))

        ' The content may close itself on Escape or an outside pointer, which is how
        ' _isCalendarOpen can go stale. Its callback only repaints the trigger.
        Dim content As New DRAVOLIOFloatControlsContent(
            "DRAVOLIO.DatePicker.Calendar",
            Me.Host,
            Sub() InvalidateVisual()) With {
            .CloseOnEscape = True,
            .CloseOnOutsidePointer = True,
            .AcceptsKeyboardInput = True,
            .AcceptsPointerInput = True
        }
        content.Add(calendar)

        Try
            ' The bounds are normalized here and again inside ShowCalendarFloat. If the runtime
            ' reports no open handle afterwards, the service is cleared and the open state is
            ' rolled back.
            _popupService.ShowOwned(Me, content, NormalizeCalendarFloatBoundsPx(bounds))
            If Not IsCurrentCalendarHandleOpen() Then
                _popupService.CloseAny()
                _isCalendarOpen = False
                ResetInputAll()
                InvalidateVisual()
            End If
        Catch ex As Exception
            ' A throwing show is contained, and the flag and input state are rolled back without
            ' calling CloseAny.
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                ex,
                "DRAVOLIODatePicker.ToggleCalendar.ShowOwned")
            _isCalendarOpen = False
            ResetInputAll()
            InvalidateVisual()
        End Try
    End Sub

    ''' <summary>
    ''' Can be called whether or not anything is open. It captures the prior state, resets the flag
    ''' and input, asks the service to close only when there is something of this owner to close,
    ''' and always repaints.
    ''' </summary>
    Private Sub CloseCalendarSafe()
        Dim wasOpen As Boolean = _isCalendarOpen
        ' A handle can outlive a cleared flag and the reverse, so both are checked before deciding
        ' to close.
        Dim hadHandle As Boolean = _popupService IsNot Nothing AndAlso (_popupService.CurrentHandle IsNot Nothing OrElse _popupService.CurrentContent IsNot Nothing)

        _isCalendarOpen = False
        ResetInputAll()

        If wasOpen OrElse hadHandle Then _popupService.CloseIfOwnedBy(Me)

        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Builds the float request behind the service's show callback. The bounds are normalized
    ''' again, and missing content or degenerate bounds yield no handle. A blank owner key is
    ''' replaced with the calendar float key. The anchor is re-resolved with the popup bounds as its
    ''' last fallback, and the available area comes from the surface size.
    ''' </summary>
    Private Function ShowCalendarFloat(ownerKey As String, content As IMASFloatContent, boundsPx As SKRect) As DRAVOLIOFloatHandle
        Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
        If runtime Is Nothing OrElse content Is Nothing Then Return Nothing

        boundsPx = NormalizeCalendarFloatBoundsPx(boundsPx)
        If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return Nothing
        If String.IsNullOrWhiteSpace(ownerKey) Then ownerKey = "DRAVOLIO.DatePicker.Calendar"

        Dim request As New DRAVOLIOFloatRequest() With {
            .FloatKey = "DRAVOLIO.DatePicker.Calendar",
            .OwnerKey = ownerKey,
            .Content = content,
            .RequestedSlot = DRAVOLIOFloatSlot.Popup,
            .RequestedScope = DRAVOLIOFloatScope.Owner,
            .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
            .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            .AnchorRectPx = ResolveCalendarAnchorBoundsPx(boundsPx),
            .InitialBoundsPx = boundsPx,
            .AvailableBoundsPx = ResolveAvailableBoundsPx(boundsPx),
            .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList()
        }

        Return runtime.Show(request)
    End Function

    ''' <summary>
    ''' An explicitly set FloatRuntime wins; otherwise the bound runtime services are asked. With
    ''' neither, the calendar cannot open.
    ''' </summary>
    Private Function ResolveFloatRuntime() As DRAVOLIOFloatRuntime
        If _floatRuntime IsNot Nothing Then Return _floatRuntime
        If _runtimeServices IsNot Nothing Then Return _runtimeServices.TryGetFloatRuntime()
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a delegate rather than a size, so the surface size is read when the delegate is
    ''' invoked.
    ''' </summary>
    Private Function ResolveSurfaceSizeProvider() As Func(Of SKSizeI)
        Return AddressOf ResolveSurfaceSizePx
    End Function

    ''' <summary>
    ''' Tries the explicit provider first, if it reports more than 1 pixel on both sides, then the
    ''' runtime services, then SKSizeI.Empty. A throwing provider is swallowed and treated as
    ''' unavailable.
    ''' </summary>
    Private Function ResolveSurfaceSizePx() As SKSizeI
        If SurfaceSizeProvider IsNot Nothing Then
            Try
                Dim explicitSize As SKSizeI = SurfaceSizeProvider.Invoke()
                If explicitSize.Width > 1 AndAlso explicitSize.Height > 1 Then Return explicitSize
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIODatePicker.SurfaceSizeProvider"
                )
            End Try
        End If

        If _runtimeServices IsNot Nothing Then Return _runtimeServices.TryGetSurfaceSizePx()
        Return SKSizeI.Empty
    End Function

    ''' <summary>
    ''' False when there is no runtime or no current handle; a runtime exception also counts as not
    ''' open.
    ''' </summary>
    Private Function IsCurrentCalendarHandleOpen() As Boolean
        Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
        If runtime Is Nothing OrElse _popupService Is Nothing OrElse _popupService.CurrentHandle Is Nothing Then Return False

        Try
            Return runtime.IsOpen(_popupService.CurrentHandle)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                ex,
                "DRAVOLIODatePicker.VerifyCalendarHandle"
            )
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Picks the month the calendar opens on: the selected date's month, else today's month when
    ''' today is in range, else the minimum's, else the maximum's, else the remembered
    ''' _displayMonth. With no selection and today before the minimum, it opens on the minimum's
    ''' month.
    ''' </summary>
    Private Function ResolveDisplayMonthForOpen() As Date
        If _selectedDate.HasValue Then Return FirstOfMonth(_selectedDate.Value)
        If IsDateAllowed(Date.Today) Then Return FirstOfMonth(Date.Today)
        If _minimumDate.HasValue Then Return FirstOfMonth(_minimumDate.Value)
        If _maximumDate.HasValue Then Return FirstOfMonth(_maximumDate.Value)
        Return FirstOfMonth(_displayMonth)
    End Function

    ' ==========================================================================
    ' SELECTION AND KEYBOARD POLICY
    ' ==========================================================================
    Private Sub SetSelectedDateInternal(value As Date?, raiseChanged As Boolean)
        ' The time part is dropped and the date clamped, so a value beyond the maximum stores the
        ' maximum itself.
        Dim normalized As Date? = NormalizeNullableDate(value)
        If normalized.HasValue Then normalized = ClampToRange(normalized.Value)

        ' Equal dates stop here, so repeated assignments neither repaint nor raise the event.
        If NullableDatesEqual(_selectedDate, normalized) Then Return

        _selectedDate = normalized
        ' Clearing keeps the last display month, which ResolveDisplayMonthForOpen can still fall
        ' back to.
        If _selectedDate.HasValue Then _displayMonth = FirstOfMonth(_selectedDate.Value)

        ' A new displayed text changes the intrinsic width, so layout is invalidated as well as
        ' visuals.
        InvalidateLayoutSlotInternal()
        InvalidateVisual()
        ' Raised last, after state and invalidation are settled, so handlers read the new value.
        If raiseChanged Then RaiseSelectedDateChangedSafe()
    End Sub

    ''' <summary>
    ''' Steps from the keyboard base date and clamps. With no selection and today in range, Right
    ''' selects tomorrow. At a bound, further steps clamp to the same date and raise nothing.
    ''' </summary>
    Private Sub AdjustSelectedDate(deltaDays As Integer)
        Dim baseDate As Date = ResolveKeyboardDateForTrigger()
        SetSelectedDateInternal(ClampToRange(baseDate.AddDays(deltaDays)), True)
    End Sub

    ''' <summary>
    ''' AddMonths keeps the day where it can and otherwise uses the month's last day. PageDown from
    ''' the 31st therefore lands on the 30th when the next month has 30 days.
    ''' </summary>
    Private Sub AdjustSelectedMonth(deltaMonths As Integer)
        Dim baseDate As Date = ResolveKeyboardDateForTrigger()
        SetSelectedDateInternal(ClampToRange(baseDate.AddMonths(deltaMonths)), True)
    End Sub

    ''' <summary>
    ''' Home prefers the minimum and End the maximum. When that bound is absent, the selection or
    ''' today is kept and only clamped, so End with no maximum and no selection selects today or the
    ''' nearest bound.
    ''' </summary>
    Private Sub MoveSelectedDateToBoundary(preferMinimum As Boolean)
        Dim target As Date
        If preferMinimum AndAlso _minimumDate.HasValue Then
            target = _minimumDate.Value
        ElseIf Not preferMinimum AndAlso _maximumDate.HasValue Then
            target = _maximumDate.Value
        ElseIf _selectedDate.HasValue Then
            target = _selectedDate.Value
        Else
            target = Date.Today
        End If

        SetSelectedDateInternal(ClampToRange(target), True)
    End Sub

    ''' <summary>
    ''' Base date for keyboard steps, in the same order as ResolveDisplayMonthForOpen but returning
    ''' a day. The final fallback is today even when out of range; callers correct it with
    ''' ClampToRange.
    ''' </summary>
    Private Function ResolveKeyboardDateForTrigger() As Date
        If _selectedDate.HasValue Then Return _selectedDate.Value.Date

        Dim today As Date = Date.Today
        If IsDateAllowed(today) Then Return today
        If _minimumDate.HasValue Then Return _minimumDate.Value
        If _maximumDate.HasValue Then Return _maximumDate.Value
        Return today
    End Function

    ''' <summary>
    ''' Range changes close the calendar only while it is flagged open, since it was built with the
    ''' old limits.
    ''' </summary>
    Private Sub CloseCalendarIfOpenForPolicyChange()
        If Not _isCalendarOpen Then Return
        CloseCalendarSafe()
    End Sub

    ''' <summary>
    ''' Precedence is Disabled, Pressed, Focused, Hovered, Enabled. An open calendar counts as
    ''' Focused only when the runtime confirms the handle, so a stale flag does not keep the focused
    ''' look.
    ''' </summary>
    Private Function ResolveInteractionState() As MelneZaState
        If Not Enabled Then Return MelneZaState.Disabled
        If _pressed Then Return MelneZaState.Pressed
        If (_isCalendarOpen AndAlso IsCurrentCalendarHandleOpen()) OrElse HasKeyboardFocus Then Return MelneZaState.Focused
        If _hover Then Return MelneZaState.Hovered
        Return MelneZaState.Enabled
    End Function

    ''' <summary>
    ''' Clears transient pointer state only; callers handle the open flag themselves.
    ''' </summary>
    Private Sub ResetInputAll()
        _hover = False
        _pressed = False
    End Sub

    ' ==========================================================================
    ' POPUP GEOMETRY POLICY
    ' ==========================================================================
    Private Function CalculateCalendarPopupSizePx(ctx As JalriRexContext, anchorBoundsPx As SKRect) As SKSize
        ' A missing context counts as dpi 1 for the viewport. The width is the largest of the
        ' minimum popup width, the anchor width and the preferred popup width, so the popup is
        ' never narrower than the trigger. When the plan is collapsed, the height is capped at
        ' 267.32 dip as converted by the profile.
        Dim dpi As Single = PixelSnap.SafeDpi(If(ctx Is Nothing, 1.0F, ctx.Dpi))
        Dim viewportBounds As New SKRect(0.0F, 0.0F,
                                         Math.Max(anchorBoundsPx.Width, DatePickerTokens.CalendarPopupWidthDip * dpi),
                                         DatePickerTokens.CalendarPopupHeightDip * dpi)
        Dim plan As DRAVOLIODatePickerCalendarLayoutPlan = DRAVOLIODatePickerCalendarLayoutPlan.Create(
            ctx,
            viewportBounds,
            SizeIntent)
        Dim layoutProfile As DRAVOLIOResponsiveLayoutProfile = plan.ResponsiveProfile
        Dim width As Single = Math.Max(layoutProfile.ContentDipToPx(DatePickerTokens.CalendarPopupMinWidthDip),
                                       Math.Max(anchorBoundsPx.Width, layoutProfile.ContentDipToPx(DatePickerTokens.CalendarPopupWidthDip)))
        Dim calendarHeight As Single = layoutProfile.ContentDipToPx(DatePickerTokens.CalendarPopupHeightDip)
        If plan.IsCollapsed Then
            calendarHeight = Math.Min(calendarHeight, layoutProfile.ContentDipToPx(267.32F))
        End If

        Return New SKSize(Math.Max(1.0F, width), Math.Max(1.0F, calendarHeight))
    End Function

    ''' <summary>
    ''' Builds a profile from the popup's own size with the calendar thresholds, converts the gap
    ''' token, and never returns less than 1 pixel.
    ''' </summary>
    Private Function ResolveCalendarPopupGapPx(ctx As JalriRexContext, popupSizePx As SKSize) As Single
        Dim viewportBounds As New SKRect(0.0F, 0.0F,
                                         Math.Max(1.0F, popupSizePx.Width),
                                         Math.Max(1.0F, popupSizePx.Height))
        Dim layoutProfile As DRAVOLIOResponsiveLayoutProfile =
            DRAVOLIOResponsiveLayoutResolver.FromTheme(
                ctx,
                viewportBounds,
                SizeIntent,
                DRAVOLIODatePickerCalendarLayoutPlan.Thresholds)
        Return Math.Max(1.0F, layoutProfile.GapDipToPx(DatePickerTokens.CalendarPopupGapDip))
    End Function

    ''' <summary>
    ''' Uses the host DPI when it can be read, else 1, and swallows a throwing host. It then tries
    ''' the layout float anchor, the last painted bounds and the supplied fallback in turn,
    ''' accepting each only when it is wider and taller than 1 pixel.
    ''' </summary>
    Private Function ResolveCalendarAnchorBoundsPx(fallbackBoundsPx As SKRect) As SKRect
        Dim dpi As Single = 1.0F
        If Me.Host IsNot Nothing Then
            Try
                dpi = PixelSnap.SafeDpi(Me.Host.Dpi)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIODatePicker.ResolveAnchorDpi"
                )
                dpi = 1.0F
            End Try
        End If

        Dim layoutAnchor As SKRect = GetLayoutFloatAnchorBoundsPxInternal(dpi)
        If layoutAnchor.Width > 1.0F AndAlso layoutAnchor.Height > 1.0F Then
            Return layoutAnchor
        End If

        If _lastPixelBounds.Width > 1.0F AndAlso _lastPixelBounds.Height > 1.0F Then
            Return _lastPixelBounds
        End If

        Return fallbackBoundsPx
    End Function

    ''' <summary>
    ''' Returns SKRect.Empty for empty, non-finite or 1-pixel-or-smaller input and reorders inverted
    ''' edges. It then shrinks the rectangle and shifts it into the available area. Example: with
    ''' available (0, 0, 800, 600), bounds (700, 500, 1000, 700) keep their 300 by 200 size and move
    ''' to (500, 400, 800, 600).
    ''' </summary>
    Private Function NormalizeCalendarFloatBoundsPx(boundsPx As SKRect) As SKRect
        If boundsPx.IsEmpty Then Return SKRect.Empty

        Dim left As Single = Math.Min(boundsPx.Left, boundsPx.Right)
        Dim top As Single = Math.Min(boundsPx.Top, boundsPx.Bottom)
        Dim right As Single = Math.Max(boundsPx.Left, boundsPx.Right)
        Dim bottom As Single = Math.Max(boundsPx.Top, boundsPx.Bottom)

        If Single.IsNaN(left) OrElse Single.IsInfinity(left) Then Return SKRect.Empty
        If Single.IsNaN(top) OrElse Single.IsInfinity(top) Then Return SKRect.Empty
        If Single.IsNaN(right) OrElse Single.IsInfinity(right) Then Return SKRect.Empty
        If Single.IsNaN(bottom) OrElse Single.IsInfinity(bottom) Then Return SKRect.Empty

        Dim normalized As New SKRect(left, top, right, bottom)
        If normalized.Width <= 1.0F OrElse normalized.Height <= 1.0F Then Return SKRect.Empty

        Dim available As SKRect = ResolveAvailableBoundsPx(normalized)
        ' Without a usable available area, the rectangle is only snapped, not clamped.
        If available.Width <= 1.0F OrElse available.Height <= 1.0F Then
            Return PixelSnap.SnapRectHalf(normalized)
        End If

        Dim width As Single = Math.Min(normalized.Width, available.Width)
        Dim height As Single = Math.Min(normalized.Height, available.Height)
        Dim x As Single = normalized.Left
        Dim y As Single = normalized.Top

        ' Left and top are corrected first, then right and bottom. Width and height were already
        ' capped to the area, so shifting back cannot push the rectangle past the left or top
        ' edge.
        If x < available.Left Then x = available.Left
        If y < available.Top Then y = available.Top
        If x + width > available.Right Then x = available.Right - width
        If y + height > available.Bottom Then y = available.Bottom - height

        Return PixelSnap.SnapRectHalf(New SKRect(x, y, x + width, y + height))
    End Function

    ''' <summary>
    ''' Uses the whole surface when its size is known. Otherwise it builds an area from the origin
    ''' reaching 4 pixels past the fallback's right and bottom, so a fallback of (100, 50, 300, 250)
    ''' gives (0, 0, 304, 254).
    ''' </summary>
    Private Function ResolveAvailableBoundsPx(fallbackBoundsPx As SKRect) As SKRect
        Dim surface As SKSizeI = ResolveSurfaceSizePx()
        If surface.Width > 1 AndAlso surface.Height > 1 Then
            Return New SKRect(0.0F,
                              0.0F,
                              CSng(surface.Width),
                              CSng(surface.Height))
        End If

        Return New SKRect(0.0F,
                          0.0F,
                          Math.Max(fallbackBoundsPx.Right + 4.0F, fallbackBoundsPx.Width),
                          Math.Max(fallbackBoundsPx.Bottom + 4.0F, fallbackBoundsPx.Height))
    End Function

    ' ==========================================================================
    ' DATE POLICY
    ' ==========================================================================
    Private Function IsDateAllowed(value As Date) As Boolean
        ' Inclusive range test on the date part; a missing bound imposes no limit.
        Dim candidate As Date = value.Date
        If _minimumDate.HasValue AndAlso candidate < _minimumDate.Value Then Return False
        If _maximumDate.HasValue AndAlso candidate > _maximumDate.Value Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Drops the time, then raises the date to the minimum and lowers it to the maximum. Because
    ''' every range path keeps the minimum no later than the maximum, the result lies in range.
    ''' </summary>
    Private Function ClampToRange(value As Date) As Date
        Dim result As Date = value.Date
        If _minimumDate.HasValue AndAlso result < _minimumDate.Value Then result = _minimumDate.Value
        If _maximumDate.HasValue AndAlso result > _maximumDate.Value Then result = _maximumDate.Value
        Return result
    End Function

    ''' <summary>
    ''' Parses trimmed text with the given culture, or the current culture when none is given, and
    ''' keeps only the date part. Null, blank or unparsable text returns False with value set to
    ''' Date.MinValue. No range check is applied.
    ''' </summary>
    Friend Shared Function TryParseDateText(text As String, culture As CultureInfo, ByRef value As Date) As Boolean
        value = Date.MinValue

        Dim trimmed As String = (If(text, String.Empty)).Trim()
        If trimmed.Length = 0 Then Return False

        Dim safeCulture As CultureInfo = If(culture, CultureInfo.CurrentCulture)
        Dim parsed As Date
        If Date.TryParse(trimmed, safeCulture, DateTimeStyles.AllowWhiteSpaces, parsed) Then
            value = parsed.Date
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Nothing stays Nothing; otherwise the time of day is dropped.
    ''' </summary>
    Private Shared Function NormalizeNullableDate(value As Date?) As Date?
        If Not value.HasValue Then Return Nothing
        Return value.Value.Date
    End Function

    ''' <summary>
    ''' Keeps the year and month and sets the day to 1, dropping any time.
    ''' </summary>
    Friend Shared Function FirstOfMonth(value As Date) As Date
        Return New Date(value.Year, value.Month, 1)
    End Function

    ''' <summary>
    ''' Two Nothing values are equal and a single Nothing is not; otherwise only the date parts are
    ''' compared.
    ''' </summary>
    Private Shared Function NullableDatesEqual(a As Date?, b As Date?) As Boolean
        If a.HasValue <> b.HasValue Then Return False
        If Not a.HasValue Then Return True
        Return a.Value.Date = b.Value.Date
    End Function

End Class
End Namespace
