' Renders and drives a time-picker popup panel painted with SkiaSharp: a header, a large time
' display that doubles as a digit-entry field, hour and minute stepper columns, and a footer with
' Now, Clear and Done buttons. Each Render pass lays these regions out top to bottom and stores
' their pixel rectangles in fields; the mouse handlers hit-test against those stored rectangles,
' so input maps to whatever was last painted. A working time is kept clamped to an optional
' minimum and maximum and snapped to a minute step. It is reported through the callback given to
' the constructor, with Nothing meaning the value was cleared. Keyboard input either steps the
' time or, once a digit arrives, switches into a manual edit mode that buffers up to four digits
' and commits when they form a valid in-range time.
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOTimePickerClockView
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by all instances; Render asserts it is consumable
        ''' before drawing, and the shadow and surface painters take it as input.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTimePickerClockView))

        Private ReadOnly _owner As DRAVOLIOTimePicker
        ''' <summary>
        ''' Receives the chosen time on confirm, or Nothing when the user clears; it may be Nothing
        ''' itself, so every call site uses the null-conditional invoke.
        ''' </summary>
        Private ReadOnly _onTimeSelected As Action(Of TimeSpan?)
        Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()

        ''' <summary>
        ''' The time currently shown and stepped; it is kept inside the min/max range by
        ''' ClampToRange or IsTimeWithinRange before every assignment.
        ''' </summary>
        Private _workingTime As TimeSpan
        Private _minimumTime As TimeSpan?
        Private _maximumTime As TimeSpan?
        Private _minuteStep As Integer
        Private _clockFormat As DRAVOLIOTimePickerClockFormat
        Private _hoverTarget As HitTarget
        Private _pressedTarget As HitTarget
        ''' <summary>
        ''' Manual edit state: _editBuffer holds zero to four typed digits, and _editSelectAll marks
        ''' the prefilled buffer as wholly selected, so the next digit or Back/Delete replaces it
        ''' instead of appending.
        ''' </summary>
        Private _isEditingTime As Boolean
        Private _editBuffer As String = String.Empty
        Private _editSelectAll As Boolean

        ''' <summary>
        ''' Pixel rectangles from the most recent Render, read by HitTestTarget. Any region that
        ''' could not be laid out is set to SKRect.Empty, so a stale rectangle from an earlier,
        ''' larger layout cannot stay clickable.
        ''' </summary>
        Private _lastDisplayRect As SKRect
        Private _lastHourDownRect As SKRect
        Private _lastHourUpRect As SKRect
        Private _lastMinuteDownRect As SKRect
        Private _lastMinuteUpRect As SKRect
        Private _lastNowRect As SKRect
        Private _lastClearRect As SKRect
        Private _lastConfirmRect As SKRect
        Private _lastLayoutPlan As DRAVOLIOTimePickerClockLayoutPlan

        Private Enum HitPart
            None
            HourDown
            HourUp
            MinuteDown
            MinuteUp
            NowAction
            ClearAction
            ConfirmAction
            DisplayEditor
        End Enum

        ''' <summary>
        ''' Wraps a single HitPart. Comparisons go through SameHit and IsSameHit, which look only at
        ''' Part, and the default value (Nothing) carries HitPart.None.
        ''' </summary>
        Private Structure HitTarget
            Friend Part As HitPart
        End Structure

        Friend Sub New(
            owner As DRAVOLIOTimePicker,
            selectedTime As TimeSpan,
            minimumTime As TimeSpan?,
            maximumTime As TimeSpan?,
            minuteStep As Integer,
            onTimeSelected As Action(Of TimeSpan?))

            ' Order matters: the minute step is normalized first because the min, max and selected
            ' time are all normalized against it, and ClampToRange needs the min and max already
            ' set before it clamps the initial time.
            _owner = owner
            _minuteStep = DRAVOLIOTimePicker.NormalizeMinuteStep(minuteStep)
            _minimumTime = DRAVOLIOTimePicker.NormalizeNullableTime(minimumTime, _minuteStep)
            _maximumTime = DRAVOLIOTimePicker.NormalizeNullableTime(maximumTime, _minuteStep)
            ' The 12/24-hour format comes from the current culture at construction. It governs the
            ' hour label and digits, the manual-edit placeholder, and how typed digits are read.
            _clockFormat = DRAVOLIOTimePickerClockFormatPolicy.Resolve(CultureInfo.CurrentCulture)
            _workingTime = ClampToRange(DRAVOLIOTimePicker.NormalizeTime(selectedTime, _minuteStep))
            _onTimeSelected = onTimeSelected
        End Sub

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' The preferred size comes straight from the popup width and height tokens. The minimum
        ''' uses the min-width token but the same height, and the maximum is unbounded. Outer
        ''' padding and the input overflow inset are passed to the resolver with the measured sizes.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim preferred As New SKSize(TimePickerTokens.ClockPopupWidthDip, TimePickerTokens.ClockPopupHeightDip)
            Dim minimum As New SKSize(TimePickerTokens.ClockPopupMinWidthDip, TimePickerTokens.ClockPopupHeightDip)

            Return DRAVOLIOSizeResolver.FromMeasured(
                preferred,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                sizeContext,
                False,
                False,
                New DRAVOLIOLayoutInset(TimePickerTokens.ClockOuterPadDip, TimePickerTokens.ClockOuterPadDip, TimePickerTokens.ClockOuterPadDip, TimePickerTokens.ClockOuterPadDip),
                DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' With no layout context, the metrics helper supplies a default size context, so
        ''' measurement still works outside a layout pass.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Paints the regions in a fixed vertical order: header, display, steppers, footer. Each
        ''' region starts InnerGapPx below the one before it, and each draw call records the hit
        ''' rectangles for the input handlers. It bails out early on a missing canvas, theme or
        ''' surface, or on bounds of one pixel or less.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            _contract.AssertConsumable()

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim theme = ctx.Theme
            If theme Is Nothing Then
                Return
            End If

            Dim foundation = DRAVOLIOAppThemeContracts.Foundation(theme)
            Dim surface = foundation.Surface
            If surface Is Nothing Then
                Return
            End If

            Dim snappedBounds = PixelSnap.SnapRectHalf(pixelBounds)
            Dim plan = DRAVOLIOTimePickerClockLayoutPlan.Create(ctx, snappedBounds, SizeIntent)
            _lastLayoutPlan = plan
            Dim metricDpi = plan.MetricDpi

            ' The shadow is drawn before the acrylic surface so the surface paints over it.
            _shadowPainter.DrawLayeredShadow(canvas, snappedBounds, _contract, dpi, surface)
            _primitives.DrawAcrylicSurface(canvas, ctx, snappedBounds, dpi, _contract)

            Dim contentBounds = Inset(snappedBounds, plan.OuterPadPx)
            If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then
                Return
            End If

            ' Every theme colour has a fixed fallback, so rendering still works when any text,
            ' brand or neutral theme section is missing.
            Dim primaryText = If(ctx.TextColorTheme?.PrimaryText, SKColors.Black)
            Dim secondaryText = If(ctx.TextColorTheme?.SecondaryText, SKColors.DimGray)
            Dim mutedText = If(ctx.TextColorTheme?.MutedText, SKColors.Gray)
            Dim brandPrimary = If(ctx.BrandTheme?.BrandPrimary, SKColors.DodgerBlue)
            Dim brandContent = If(ctx.TextColorTheme?.OnBrandPrimaryText, SKColors.White)
            Dim borderSubtle = If(ctx.NeutralTheme?.BorderSubtle, SKColors.Gray.WithAlpha(CByte(75)))

            Dim headerRect = New SKRect(contentBounds.Left, contentBounds.Top, contentBounds.Right, contentBounds.Top + plan.HeaderHeightPx)
            DrawHeader(canvas, ctx, headerRect, metricDpi, plan, primaryText, mutedText, borderSubtle)

            Dim displayTop = headerRect.Bottom + plan.InnerGapPx
            Dim displayRect = New SKRect(contentBounds.Left, displayTop, contentBounds.Right, displayTop + plan.DisplayHeightPx)
            DrawDisplay(canvas, ctx, displayRect, metricDpi, primaryText, mutedText, brandPrimary, borderSubtle)

            Dim controlsTop = displayRect.Bottom + plan.InnerGapPx
            ' The stepper block is capped at the content bottom. Whatever height is left below it,
            ' after the gap, becomes the footer, so a short popup squeezes the footer first.
            Dim controlsRect = New SKRect(contentBounds.Left, controlsTop, contentBounds.Right, Math.Min(controlsTop + plan.StepperHeightPx, contentBounds.Bottom))
            DrawSteppers(canvas, ctx, controlsRect, metricDpi, plan, primaryText, secondaryText, brandPrimary)

            Dim footerTop = controlsRect.Bottom + plan.InnerGapPx
            Dim footerRect = New SKRect(contentBounds.Left, footerTop, contentBounds.Right, contentBounds.Bottom)
            DrawFooter(canvas, ctx, footerRect, metricDpi, plan, secondaryText, mutedText, brandPrimary, brandContent)
        End Sub

        Private Sub DrawHeader(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            header As SKRect,
            dpi As Single,
            plan As DRAVOLIOTimePickerClockLayoutPlan,
            primaryText As SKColor,
            mutedText As SKColor,
            border As SKColor)

            ' The title and the optional step text share the whole header rectangle, one
            ' left-aligned and one right-aligned, so on narrow widths they can only be kept apart
            ' by the plan hiding the meta text.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                "Select time",
                header,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                primaryText,
                TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing)

            If plan.ShowHeaderMeta Then
                Dim meta = $"{_minuteStep} min step"
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    meta,
                    header,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                    mutedText,
                    TypographyTextPrimitives.TextAlign.Right,
                    False,
                    Nothing,
                    0.6F,
                    CByte(18),
                    CByte(0),
                    0.75F,
                    Nothing,
                    Nothing)
            End If

            ' The separator sits on the header's bottom edge, and its stroke never gets thinner
            ' than one pixel at low DPI.
            Using separatorPaint As New SKPaint()
                separatorPaint.IsAntialias = True
                separatorPaint.Style = SKPaintStyle.Stroke
                separatorPaint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                separatorPaint.Color = border.WithAlpha(CByte(90))
                canvas.DrawLine(header.Left, header.Bottom, header.Right, header.Bottom, separatorPaint)
            End Using
        End Sub

        Private Sub DrawDisplay(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            display As SKRect,
            dpi As Single,
            primaryText As SKColor,
            mutedText As SKColor,
            brandPrimary As SKColor,
            border As SKColor)

            ' The snapped rectangle is stored for hit testing, so clicks are tested against
            ' exactly the area that was painted.
            display = PixelSnap.SnapRectHalf(display)
            _lastDisplayRect = display

            Dim radius = Math.Max(8.0F * dpi, display.Height * 0.28F)
            Dim isHovered = IsSameHit(_hoverTarget, HitPart.DisplayEditor)
            Dim isPressed = IsSameHit(_pressedTarget, HitPart.DisplayEditor)
            Using fillPaint As New SKPaint()
                fillPaint.IsAntialias = True
                fillPaint.Style = SKPaintStyle.Fill
                ' The base wash is always drawn; the overlay chosen below (select-all highlight,
                ' then pressed, then hovered) is layered on top. While editing, the select-all
                ' highlight takes priority over press and hover.
                fillPaint.Color = brandPrimary.WithAlpha(If(_isEditingTime, CByte(34), TimePickerTokens.DisplayWashAlpha))
                canvas.DrawRoundRect(display, radius, radius, fillPaint)

                If _isEditingTime AndAlso _editSelectAll Then
                    Dim selectionRect = Inset(display, 5.0F * dpi)
                    fillPaint.Color = brandPrimary.WithAlpha(CByte(34))
                    canvas.DrawRoundRect(selectionRect, Math.Max(5.0F * dpi, selectionRect.Height * 0.24F), Math.Max(5.0F * dpi, selectionRect.Height * 0.24F), fillPaint)
                ElseIf isPressed Then
                    fillPaint.Color = brandPrimary.WithAlpha(CByte(54))
                    canvas.DrawRoundRect(display, radius, radius, fillPaint)
                ElseIf isHovered Then
                    fillPaint.Color = brandPrimary.WithAlpha(CByte(34))
                    canvas.DrawRoundRect(display, radius, radius, fillPaint)
                End If

                fillPaint.Style = SKPaintStyle.Stroke
                ' In edit mode the border gets a thicker stroke and the brand colour, marking the
                ' display as the active input.
                fillPaint.StrokeWidth = Math.Max(1.0F, If(_isEditingTime, 1.35F, 1.0F) * dpi)
                fillPaint.Color = If(_isEditingTime, brandPrimary.WithAlpha(CByte(185)), border.WithAlpha(CByte(120)))
                canvas.DrawRoundRect(display, radius, radius, fillPaint)
            End Using

            Dim textRect = New SKRect(display.Left + (12.0F * dpi), display.Top, display.Right - (12.0F * dpi), display.Bottom)
            Dim displayText = If(_isEditingTime, ResolveManualEditDisplayText(), DRAVOLIOTimePicker.FormatTime(_workingTime))
            ' An empty buffer shows the format placeholder in the muted colour, telling it apart
            ' from typed digits.
            Dim displayTextColor = If(_isEditingTime AndAlso _editBuffer.Length = 0, mutedText, primaryText)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                displayText,
                textRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                displayTextColor,
                TypographyTextPrimitives.TextAlign.Center,
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing)

            If _isEditingTime Then
                DrawManualEditCaret(canvas, textRect, dpi, primaryText)
            End If
        End Sub

        ''' <summary>
        ''' The caret sits a fixed 32 DIP right of the text centre and does not follow the width of
        ''' the typed text. Its height is at least 12 DIP, or 42 percent of the value rectangle when
        ''' that is larger.
        ''' </summary>
        Private Shared Sub DrawManualEditCaret(canvas As SKCanvas, valueRect As SKRect, dpi As Single, color As SKColor)
            Dim caretHeight = Math.Max(12.0F * dpi, valueRect.Height * 0.42F)
            Dim caretX = valueRect.MidX + (32.0F * dpi)

            Using caretPaint As New SKPaint()
                caretPaint.IsAntialias = True
                caretPaint.Style = SKPaintStyle.Stroke
                caretPaint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                caretPaint.Color = color.WithAlpha(CByte(150))
                canvas.DrawLine(caretX, valueRect.MidY - (caretHeight * 0.5F), caretX, valueRect.MidY + (caretHeight * 0.5F), caretPaint)
            End Using
        End Sub

        Private Sub DrawSteppers(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            controls As SKRect,
            dpi As Single,
            plan As DRAVOLIOTimePickerClockLayoutPlan,
            primaryText As SKColor,
            secondaryText As SKColor,
            brandPrimary As SKColor)

            ' The gap is capped at 18 percent of the width, and the two columns split the rest
            ' evenly. For example, a 300 px width with a 16 px planned gap gives min(16, 54) = 16
            ' and two columns of (300 − 16) / 2 = 142 px each.
            Dim columnGap = Math.Min(plan.ColumnGapPx, Math.Max(0.0F, controls.Width * 0.18F))
            Dim columnWidth = (controls.Width - columnGap) * 0.5F

            ' When the columns would collapse, all four stepper rectangles are cleared so earlier
            ' positions stop taking clicks.
            If columnWidth <= 1.0F OrElse controls.Height <= 1.0F Then
                _lastHourUpRect = SKRect.Empty
                _lastHourDownRect = SKRect.Empty
                _lastMinuteUpRect = SKRect.Empty
                _lastMinuteDownRect = SKRect.Empty
                Return
            End If

            Dim hourColumn = New SKRect(controls.Left, controls.Top, controls.Left + columnWidth, controls.Bottom)
            Dim minuteColumn = New SKRect(hourColumn.Right + columnGap, controls.Top, controls.Right, controls.Bottom)

            ' The hour column uses the format policy for both its label and digits, so 12- and
            ' 24-hour cultures differ here. The minute column always shows two digits.
            DrawStepperColumn(canvas, ctx, hourColumn, dpi, plan, DRAVOLIOTimePickerClockFormatPolicy.FormatHourLabel(_workingTime, _clockFormat), DRAVOLIOTimePickerClockFormatPolicy.FormatHourDigits(_workingTime, _clockFormat), HitPart.HourDown, HitPart.HourUp, primaryText, secondaryText, brandPrimary)
            DrawStepperColumn(canvas, ctx, minuteColumn, dpi, plan, "Minute", _workingTime.Minutes.ToString("00", CultureInfo.CurrentCulture), HitPart.MinuteDown, HitPart.MinuteUp, primaryText, secondaryText, brandPrimary)
        End Sub

        Private Sub DrawStepperColumn(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            column As SKRect,
            dpi As Single,
            plan As DRAVOLIOTimePickerClockLayoutPlan,
            label As String,
            value As String,
            downPart As HitPart,
            upPart As HitPart,
            primaryText As SKColor,
            secondaryText As SKColor,
            brandPrimary As SKColor)

            ' Inside a column, the increase button is at the top and the decrease button at the
            ' bottom. Between them is a value area with the small label at its top and the large
            ' value text filling the rest.
            Dim buttonHeight = plan.StepperButtonHeightPx
            Dim labelHeight = plan.StepperLabelHeightPx
            Dim internalGap = plan.StepperGapPx

            Dim increaseRect = PixelSnap.SnapRectHalf(New SKRect(column.Left, column.Top, column.Right, column.Top + buttonHeight))
            Dim valueRect = PixelSnap.SnapRectHalf(New SKRect(column.Left, increaseRect.Bottom + internalGap, column.Right, column.Bottom - buttonHeight - internalGap))
            Dim decreaseRect = PixelSnap.SnapRectHalf(New SKRect(column.Left, column.Bottom - buttonHeight, column.Right, column.Bottom))
            Dim labelRect = New SKRect(valueRect.Left, valueRect.Top, valueRect.Right, valueRect.Top + labelHeight)
            Dim valueTextRect = New SKRect(valueRect.Left, labelRect.Bottom, valueRect.Right, valueRect.Bottom)

            ' If any part collapses, only this column's pair of rectangles is cleared. upPart
            ' tells which pair, since the hour and minute columns share this method.
            If increaseRect.Width <= 1.0F OrElse increaseRect.Height <= 1.0F OrElse decreaseRect.Width <= 1.0F OrElse decreaseRect.Height <= 1.0F OrElse valueRect.Width <= 1.0F OrElse valueRect.Height <= 1.0F Then
                If upPart = HitPart.HourUp Then
                    _lastHourUpRect = SKRect.Empty
                    _lastHourDownRect = SKRect.Empty
                Else
                    _lastMinuteUpRect = SKRect.Empty
                    _lastMinuteDownRect = SKRect.Empty
                End If
                Return
            End If

            If upPart = HitPart.HourUp Then
                _lastHourUpRect = increaseRect
                _lastHourDownRect = decreaseRect
            Else
                _lastMinuteUpRect = increaseRect
                _lastMinuteDownRect = decreaseRect
            End If

            DrawActionButton(canvas, ctx, increaseRect, dpi, "+", upPart, primaryText, brandPrimary, filled:=False)
            ' The decrease glyph is the Unicode minus sign (U+2212), not a hyphen, so its width
            ' matches the plus sign.
            DrawActionButton(canvas, ctx, decreaseRect, dpi, ChrW(&H2212), downPart, primaryText, brandPrimary, filled:=False)

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                label,
                labelRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                secondaryText,
                TypographyTextPrimitives.TextAlign.Center,
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing)

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                value,
                valueTextRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                primaryText,
                TypographyTextPrimitives.TextAlign.Center,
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
        ''' Buttons are bottom-aligned in the footer, with height min(planned height, footer
        ''' height). With the secondary buttons shown, the layout is Now, Clear, then a wider Done.
        ''' Otherwise Done fills the whole width, and the Now and Clear rectangles are emptied so
        ''' they cannot be hit.
        ''' </summary>
        Private Sub DrawFooter(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            footer As SKRect,
            dpi As Single,
            plan As DRAVOLIOTimePickerClockLayoutPlan,
            secondaryText As SKColor,
            mutedText As SKColor,
            brandPrimary As SKColor,
            onBrand As SKColor)

            Dim buttonGap = Math.Min(plan.FooterGapPx, Math.Max(0.0F, footer.Width * 0.12F))
            Dim buttonHeight = Math.Min(plan.FooterButtonHeightPx, footer.Height)
            Dim top = footer.Bottom - buttonHeight

            If footer.Width <= 1.0F OrElse buttonHeight <= 1.0F Then
                _lastNowRect = SKRect.Empty
                _lastClearRect = SKRect.Empty
                _lastConfirmRect = SKRect.Empty
                Return
            End If

            If plan.ShowFooterSecondary Then
                ' Each secondary button takes max(58 DIP, 24 percent of the width left after two
                ' gaps), and Done takes the rest. For example, a 300 px footer with an 8 px gap at
                ' DPI 1 gives secondary = max(58, 284 × 0.24 = 68.16) = 68.16, and primary = 300 −
                ' 136.32 − 16 = 147.68.
                Dim secondaryWidth = Math.Max(58.0F * dpi, (footer.Width - (buttonGap * 2.0F)) * 0.24F)
                Dim primaryWidth = footer.Width - (secondaryWidth * 2.0F) - (buttonGap * 2.0F)

                _lastNowRect = PixelSnap.SnapRectHalf(New SKRect(footer.Left, top, footer.Left + secondaryWidth, footer.Bottom))
                _lastClearRect = PixelSnap.SnapRectHalf(New SKRect(_lastNowRect.Right + buttonGap, top, _lastNowRect.Right + buttonGap + secondaryWidth, footer.Bottom))
                _lastConfirmRect = PixelSnap.SnapRectHalf(New SKRect(_lastClearRect.Right + buttonGap, top, _lastClearRect.Right + buttonGap + primaryWidth, footer.Bottom))

                DrawActionButton(canvas, ctx, _lastNowRect, dpi, "Now", HitPart.NowAction, secondaryText, brandPrimary, filled:=False)
                DrawActionButton(canvas, ctx, _lastClearRect, dpi, "Clear", HitPart.ClearAction, mutedText, brandPrimary, filled:=False)
            Else
                _lastNowRect = SKRect.Empty
                _lastClearRect = SKRect.Empty
                _lastConfirmRect = PixelSnap.SnapRectHalf(New SKRect(footer.Left, top, footer.Right, footer.Bottom))
            End If

            DrawActionButton(canvas, ctx, _lastConfirmRect, dpi, "Done", HitPart.ConfirmAction, onBrand, brandPrimary, filled:=True)
        End Sub

        ''' <summary>
        ''' A filled button always paints its background and switches alpha while pressed. An
        ''' unfilled button paints a background only while pressed or hovered, with pressed taking
        ''' priority.
        ''' </summary>
        Private Sub DrawActionButton(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            rect As SKRect,
            dpi As Single,
            text As String,
            part As HitPart,
            textColor As SKColor,
            brandPrimary As SKColor,
            filled As Boolean)

            Dim isHovered = IsSameHit(_hoverTarget, part)
            Dim isPressed = IsSameHit(_pressedTarget, part)
            Dim radius = Math.Max(5.0F * dpi, rect.Height * 0.32F)

            Using backgroundPaint As New SKPaint()
                backgroundPaint.IsAntialias = True
                backgroundPaint.Style = SKPaintStyle.Fill
                If filled Then
                    backgroundPaint.Color = If(isPressed, brandPrimary.WithAlpha(TimePickerTokens.ButtonPressedFillAlpha), brandPrimary.WithAlpha(TimePickerTokens.ButtonFillAlpha))
                    canvas.DrawRoundRect(rect, radius, radius, backgroundPaint)
                ElseIf isPressed Then
                    backgroundPaint.Color = brandPrimary.WithAlpha(TimePickerTokens.ButtonPressedOverlayAlpha)
                    canvas.DrawRoundRect(rect, radius, radius, backgroundPaint)
                ElseIf isHovered Then
                    backgroundPaint.Color = brandPrimary.WithAlpha(TimePickerTokens.ButtonHoverOverlayAlpha)
                    canvas.DrawRoundRect(rect, radius, radius, backgroundPaint)
                End If
            End Using

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                text,
                rect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                textColor,
                TypographyTextPrimitives.TextAlign.Center,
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
        ''' Invalidates only when the hovered part changes, so plain movement within one part causes
        ''' no redraw.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim hit = HitTestTarget(ptPx)
            If Not SameHit(_hoverTarget, hit) Then
                _hoverTarget = hit
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Only button code &amp;H100000 is handled; any other button returns False unhandled.
        ''' Focus is requested so the keyboard handlers receive the digits and arrow keys that
        ''' follow.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> &H100000 Then
                Return False
            End If

            RequestFocus()
            _pressedTarget = HitTestTarget(ptPx)
            InvalidateVisual()
            Return _pressedTarget.Part <> HitPart.None
        End Function

        ''' <summary>
        ''' A part is activated only when release lands on the same part that was pressed; dragging
        ''' off a button before release cancels it. The return value shows whether a press on a part
        ''' was in progress, whatever the release point.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> &H100000 Then
                Return False
            End If

            Dim pressed = _pressedTarget
            _pressedTarget = Nothing

            Dim hit = HitTestTarget(ptPx)
            If SameHit(pressed, hit) Then
                Activate(hit.Part)
            End If

            InvalidateVisual()
            Return pressed.Part <> HitPart.None
        End Function

        ''' <summary>
        ''' Leaving or cancelling the pointer clears both hover and press, so no button stays
        ''' highlighted and no pending press can activate later.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            _hoverTarget = Nothing
            _pressedTarget = Nothing
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            _hoverTarget = Nothing
            _pressedTarget = Nothing
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Digits on the top row or the number pad start manual edit if needed and are always
        ''' reported handled. While editing, all other keys go to HandleManualEditKey. Otherwise,
        ''' Left and Right step minutes by the minute step, Up and Down step hours, Enter and Space
        ''' confirm, and Delete and Back clear.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            Dim digit As Integer = 0
            If TryResolveDigitFromKey(keyCode, digit) Then
                If Not _isEditingTime Then
                    BeginManualEdit()
                End If

                TryAppendManualEditDigit(digit)
                Return True
            End If

            If _isEditingTime Then
                Return HandleManualEditKey(keyCode)
            End If

            Select Case keyCode
                Case Keys.Left
                    AdjustMinutes(-_minuteStep)
                    Return True

                Case Keys.Right
                    AdjustMinutes(_minuteStep)
                    Return True

                Case Keys.Up
                    AdjustHours(1)
                    Return True

                Case Keys.Down
                    AdjustHours(-1)
                    Return True

                Case Keys.Enter, Keys.Space
                    _onTimeSelected?.Invoke(_workingTime)
                    Return True

                Case Keys.Delete, Keys.Back
                    _onTimeSelected?.Invoke(Nothing)
                    Return True
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Text input also enters edit mode, even when it holds no digits. ApplyManualEditText then
        ''' reports any non-empty text as handled.
        ''' </summary>
        Protected Overrides Function OnTextInput(ctx As JalriRexContext, text As String) As Boolean
            If String.IsNullOrEmpty(text) Then
                Return False
            End If

            If Not _isEditingTime Then
                BeginManualEdit()
            End If

            Return ApplyManualEditText(text)
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Regions are checked in a fixed order (display, hour steppers, minute steppers, footer),
        ''' and the first rectangle holding the point wins. Before the first render, every stored
        ''' rectangle is still the default and none is expected to match.
        ''' </summary>
        Private Function HitTestTarget(ptPx As SKPoint) As HitTarget
            If _lastDisplayRect.Contains(ptPx.X, ptPx.Y) Then
                Return New HitTarget() With {.Part = HitPart.DisplayEditor}
            End If

            If _lastHourDownRect.Contains(ptPx.X, ptPx.Y) Then
                Return New HitTarget() With {.Part = HitPart.HourDown}
            End If

            If _lastHourUpRect.Contains(ptPx.X, ptPx.Y) Then
                Return New HitTarget() With {.Part = HitPart.HourUp}
            End If

            If _lastMinuteDownRect.Contains(ptPx.X, ptPx.Y) Then
                Return New HitTarget() With {.Part = HitPart.MinuteDown}
            End If

            If _lastMinuteUpRect.Contains(ptPx.X, ptPx.Y) Then
                Return New HitTarget() With {.Part = HitPart.MinuteUp}
            End If

            If _lastNowRect.Contains(ptPx.X, ptPx.Y) Then
                Return New HitTarget() With {.Part = HitPart.NowAction}
            End If

            If _lastClearRect.Contains(ptPx.X, ptPx.Y) Then
                Return New HitTarget() With {.Part = HitPart.ClearAction}
            End If

            If _lastConfirmRect.Contains(ptPx.X, ptPx.Y) Then
                Return New HitTarget() With {.Part = HitPart.ConfirmAction}
            End If

            Return New HitTarget() With {.Part = HitPart.None}
        End Function

        ''' <summary>
        ''' Every stepper and footer action except Done first cancels a manual edit, dropping the
        ''' typed digits. Done with an edit open commits first and fires the callback only if the
        ''' digits form a valid in-range time; otherwise the edit stays open and nothing is
        ''' reported.
        ''' </summary>
        Private Sub Activate(part As HitPart)
            Select Case part
                Case HitPart.DisplayEditor
                    BeginManualEdit()

                Case HitPart.HourDown
                    If _isEditingTime Then CancelManualEdit()
                    AdjustHours(-1)

                Case HitPart.HourUp
                    If _isEditingTime Then CancelManualEdit()
                    AdjustHours(1)

                Case HitPart.MinuteDown
                    If _isEditingTime Then CancelManualEdit()
                    AdjustMinutes(-_minuteStep)

                Case HitPart.MinuteUp
                    If _isEditingTime Then CancelManualEdit()
                    AdjustMinutes(_minuteStep)

                Case HitPart.NowAction
                    If _isEditingTime Then CancelManualEdit()
                    ' Now is clamped into the allowed range and snapped to the minute step, but
                    ' not reported. The user still has to press Done.
                    _workingTime = ClampToRange(DRAVOLIOTimePicker.ResolveCurrentTimeOfDay())
                    InvalidateVisual()

                Case HitPart.ClearAction
                    If _isEditingTime Then CancelManualEdit()
                    _onTimeSelected?.Invoke(Nothing)

                Case HitPart.ConfirmAction
                    If _isEditingTime Then
                        If CommitManualEdit() Then
                            _onTimeSelected?.Invoke(_workingTime)
                        End If
                        Return
                    End If

                    _onTimeSelected?.Invoke(_workingTime)
            End Select
        End Sub

        ''' <summary>
        ''' The buffer is prefilled with the current time's digits and marked select-all, so the
        ''' first typed digit replaces it rather than extending it. Hover is forced onto the display
        ''' so it keeps its highlight even if the pointer is elsewhere.
        ''' </summary>
        Private Sub BeginManualEdit()
            _isEditingTime = True
            _editBuffer = DRAVOLIOTimePickerClockFormatPolicy.FormatManualEditDigits(_workingTime, _clockFormat)
            _editSelectAll = True
            _hoverTarget = New HitTarget() With {.Part = HitPart.DisplayEditor}
            InvalidateVisual()
        End Sub

        Private Sub CancelManualEdit()
            _isEditingTime = False
            _editBuffer = String.Empty
            _editSelectAll = False
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' A successful commit normalizes with a step of 1, so typed times keep their exact minute
        ''' even when it is off the minute-step grid. An out-of-range entry is rejected rather than
        ''' clamped, and the edit stays open with the buffer unchanged.
        ''' </summary>
        Private Function CommitManualEdit() As Boolean
            If Not _isEditingTime Then
                Return False
            End If

            Dim parsedTime As TimeSpan
            If TryBuildManualEditTime(_editBuffer, parsedTime) AndAlso IsTimeWithinRange(parsedTime) Then
                _workingTime = DRAVOLIOTimePicker.NormalizeTime(parsedTime, 1)
                _isEditingTime = False
                _editBuffer = String.Empty
                _editSelectAll = False
                InvalidateVisual()
                Return True
            End If

            InvalidateVisual()
            Return False
        End Function

        ''' <summary>
        ''' Enter commits and reports; Tab commits without reporting; Escape discards. Back and
        ''' Delete clear the whole buffer while it is select-all, and otherwise remove the last
        ''' digit. Any other key is left unhandled.
        ''' </summary>
        Private Function HandleManualEditKey(keyCode As Keys) As Boolean
            Select Case keyCode
                Case Keys.Enter
                    If CommitManualEdit() Then
                        _onTimeSelected?.Invoke(_workingTime)
                    End If
                    Return True

                Case Keys.Tab
                    CommitManualEdit()
                    Return True

                Case Keys.Escape
                    CancelManualEdit()
                    Return True

                Case Keys.Back, Keys.Delete
                    If _editSelectAll Then
                        _editBuffer = String.Empty
                        _editSelectAll = False
                    ElseIf _editBuffer.Length > 0 Then
                        _editBuffer = _editBuffer.Substring(0, _editBuffer.Length - 1)
                    End If

                    InvalidateVisual()
                    Return True
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Every character counts as handled, but only 0 to 9 are passed on as digits; other
        ''' characters are silently consumed. A digit can end edit mode, through the auto-commit in
        ''' TryAppendManualEditDigit.
        ''' </summary>
        Private Function ApplyManualEditText(text As String) As Boolean
            Dim handled = False
            Dim digitMutated = False

            For Each ch In text
                handled = True
                If ch >= "0"c AndAlso ch <= "9"c Then
                    digitMutated = TryAppendManualEditDigit(DigitValue(ch)) OrElse digitMutated
                End If
            Next

            Return handled OrElse digitMutated
        End Function

        ''' <summary>
        ''' Appends one digit if the format policy accepts the longer string, and caps the buffer at
        ''' four digits. When the fourth digit forms a valid in-range time, it commits and fires the
        ''' callback at once, with no Done needed. Otherwise the four digits stay buffered and
        ''' further digits are refused.
        ''' </summary>
        Private Function TryAppendManualEditDigit(digit As Integer) As Boolean
            If digit < 0 OrElse digit > 9 Then
                Return False
            End If

            If _editSelectAll Then
                _editBuffer = String.Empty
                _editSelectAll = False
            End If

            If _editBuffer.Length >= 4 Then
                Return False
            End If

            Dim candidateDigits = _editBuffer & digit.ToString(CultureInfo.InvariantCulture)
            If Not IsManualEditDigitsCandidateAllowed(candidateDigits) Then
                Return False
            End If

            _editBuffer = candidateDigits

            Dim parsedTime As TimeSpan
            If _editBuffer.Length = 4 AndAlso TryBuildManualEditTime(_editBuffer, parsedTime) AndAlso IsTimeWithinRange(parsedTime) Then
                _workingTime = DRAVOLIOTimePicker.NormalizeTime(parsedTime, 1)
                _isEditingTime = False
                _editBuffer = String.Empty
                _editSelectAll = False
                InvalidateVisual()
                _onTimeSelected?.Invoke(_workingTime)
                Return True
            End If

            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Masking with &amp;HFFFF strips the modifier bits from Keys, so Shift+7 still reads as
        ''' digit 7. For example, Keys.D7 (55) − Keys.D0 (48) = 7, and the number pad range works
        ''' the same way from NumPad0.
        ''' </summary>
        Private Shared Function TryResolveDigitFromKey(keyCode As Keys, ByRef digit As Integer) As Boolean
            digit = -1
            Dim value As Integer = CInt(keyCode) And &HFFFF
            If value >= CInt(Keys.D0) AndAlso value <= CInt(Keys.D9) Then
                digit = value - CInt(Keys.D0)
                Return True
            End If

            If value >= CInt(Keys.NumPad0) AndAlso value <= CInt(Keys.NumPad9) Then
                digit = value - CInt(Keys.NumPad0)
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Shows the buffer as HH:MM while typing: "1" shows as "1", "12" as "12:", "123" as "12:3"
        ''' and "1234" as "12:34". An empty buffer shows the format's placeholder instead.
        ''' </summary>
        Private Function ResolveManualEditDisplayText() As String
            If _editBuffer.Length = 0 Then
                Return DRAVOLIOTimePickerClockFormatPolicy.FormatManualEditPlaceholder(_clockFormat)
            End If

            If _editBuffer.Length <= 2 Then
                Return _editBuffer & If(_editBuffer.Length = 2, ":", String.Empty)
            End If

            Return _editBuffer.Substring(0, 2) & ":" & _editBuffer.Substring(2)
        End Function

        ''' <summary>
        ''' The current working time is passed to the policy along with the digits and clock format.
        ''' </summary>
        Private Function TryBuildManualEditTime(digits As String, ByRef value As TimeSpan) As Boolean
            Return DRAVOLIOTimePickerClockFormatPolicy.TryBuildManualEditTime(digits, _clockFormat, _workingTime, value)
        End Function

        Private Function IsManualEditDigitsCandidateAllowed(digits As String) As Boolean
            Return DRAVOLIOTimePickerClockFormatPolicy.IsManualEditDigitsCandidateAllowed(digits, _clockFormat)
        End Function

        Private Shared Function DigitValue(ch As Char) As Integer
            Return AscW(ch) - AscW("0"c)
        End Function

        ''' <summary>
        ''' An hour step is simply a 60-minute step, so it goes through the same snapping and
        ''' clamping as minute steps.
        ''' </summary>
        Private Sub AdjustHours(deltaHours As Integer)
            AdjustMinutes(deltaHours * 60)
        End Sub

        ''' <summary>
        ''' The delta is added, the result is snapped to the minute step, and it is then clamped to
        ''' the min/max range. A step past a bound therefore stops at the bound.
        ''' </summary>
        Private Sub AdjustMinutes(deltaMinutes As Integer)
            _workingTime = ClampToRange(DRAVOLIOTimePicker.NormalizeTime(_workingTime.Add(TimeSpan.FromMinutes(deltaMinutes)), _minuteStep))
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Unlike ClampToRange, this normalizes with a step of 1 and only tests the range, leaving
        ''' the value unchanged, so manual entry can be rejected without being moved to the grid.
        ''' </summary>
        Private Function IsTimeWithinRange(value As TimeSpan) As Boolean
            Dim candidate = DRAVOLIOTimePicker.NormalizeTime(value, 1)

            If _minimumTime.HasValue AndAlso candidate < _minimumTime.Value Then
                Return False
            End If

            If _maximumTime.HasValue AndAlso candidate > _maximumTime.Value Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Snaps to the minute step, then replaces the value with the minimum or maximum when it
        ''' falls outside them. The bounds were normalized to the same step in the constructor.
        ''' </summary>
        Private Function ClampToRange(value As TimeSpan) As TimeSpan
            Dim candidate = DRAVOLIOTimePicker.NormalizeTime(value, _minuteStep)

            If _minimumTime.HasValue AndAlso candidate < _minimumTime.Value Then
                candidate = _minimumTime.Value
            End If

            If _maximumTime.HasValue AndAlso candidate > _maximumTime.Value Then
                candidate = _maximumTime.Value
            End If

            Return candidate
        End Function

        ''' <summary>
        ''' Shrinks all four sides by the same amount and re-snaps. An amount larger than half the
        ''' size can leave a zero or negative size, which callers catch with their width and height
        ''' checks.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return PixelSnap.SnapRectHalf(New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount))
        End Function

        Private Shared Function SameHit(a As HitTarget, b As HitTarget) As Boolean
            Return a.Part = b.Part
        End Function

        Private Shared Function IsSameHit(target As HitTarget, part As HitPart) As Boolean
            Return target.Part = part
        End Function
    End Class

End Namespace
