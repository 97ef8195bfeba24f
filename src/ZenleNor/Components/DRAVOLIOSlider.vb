' Implements a horizontal numeric slider that keeps a minimum, maximum, optional step and current
' value, and draws them as a track, an accent fill, optional ticks, a round thumb and an optional
' value label. Every write to the range or the value goes through SetRangeInternal or
' SetValueInternal, which pass it to the shared DRAVOLIOSliderRangePolicy to sanitize it before
' storing and repainting. Render caches the track and thumb rectangles it last drew, and the mouse
' handlers hit-test against those cached rectangles and map pointer positions back to values.
' Keyboard handling moves the value by policy-derived steps, and horizontal keys, fill direction
' and pointer mapping are all mirrored when the current culture is right-to-left.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Compact DRAVOLIO numeric slider control with a continuous minimum, maximum, and current value.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSlider
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once per type when the class is first initialized; if ResolveContractOrThrow
        ''' throws there, the class cannot be used at all. Render asserts this contract before every
        ''' paint.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSlider))

        ''' <summary>
        ''' The range, value and step start from the shared token defaults and are kept normalized
        ''' by SetRangeInternal and SetValueInternal. A slider built through Create is re-normalized
        ''' from its arguments.
        ''' </summary>
        Private _minimum As Double = SliderTokens.DefaultMinimum
        Private _maximum As Double = SliderTokens.DefaultMaximum
        Private _value As Double = SliderTokens.DefaultValue
        ''' <summary>
        ''' A step of zero means the value is continuous and no snapping happens in
        ''' DRAVOLIOSliderRangePolicy.NormalizeValue.
        ''' </summary>
        Private _step As Double = SliderTokens.DefaultStep
        ''' <summary>
        ''' A tick frequency of zero makes DrawTicks fall back to the step; when both are zero, no
        ''' ticks are drawn.
        ''' </summary>
        Private _tickFrequency As Double = SliderTokens.DefaultTickFrequency
        Private _showTicks As Boolean = True
        Private _showValueLabel As Boolean
        ''' <summary>
        ''' Pointer state: hover changes only the thumb alpha, while pressed or dragging also
        ''' selects the larger thumb size. All three flags are cleared together by
        ''' ResetPointerState.
        ''' </summary>
        Private _hoverThumb As Boolean
        Private _pressedThumb As Boolean
        Private _dragging As Boolean
        ''' <summary>
        ''' Both rectangles stay empty until the first Render. Until then PointToValue returns the
        ''' current value unchanged and the hover hit-test never succeeds.
        ''' </summary>
        Private _lastTrackRect As SKRect = SKRect.Empty
        Private _lastThumbRect As SKRect = SKRect.Empty

        Public Shared Function Create(
                               Optional ByVal minimum As Double = 0R,
                               Optional ByVal maximum As Double = 100R,
                               Optional ByVal value As Double = 0R) As DRAVOLIOSlider

            Dim slider As New DRAVOLIOSlider()

            ' The range is set before the value so the value is clamped and snapped against the
            ' new bounds. Both calls pass raiseEvents False, so a freshly built slider raises no
            ' events.
            slider.SetRangeInternal(minimum, maximum, raiseEvents:=False)
            slider.SetValueInternal(value, raiseEvents:=False)

            Return slider

        End Function

        ''' <summary>
        ''' Raised only from SetValueInternal and SetRangeInternal when raiseEvents is True and the
        ''' normalized result actually differs by more than the NearlyEqual tolerance.
        ''' </summary>
        Public Event ValueChanged As EventHandler
        Public Event RangeChanged As EventHandler

        Public Property Minimum As Double
            Get
                Return _minimum
            End Get
            Set(value As Double)
                ' Passing the current maximum lets NormalizeRange swap or widen the pair. For
                ' example, setting Minimum to 150 while Maximum is 100 stores a range of 100 to
                ' 150.
                Me.SetRangeInternal(value, _maximum, raiseEvents:=True)
            End Set
        End Property

        Public Property Maximum As Double
            Get
                Return _maximum
            End Get
            Set(value As Double)
                Me.SetRangeInternal(_minimum, value, raiseEvents:=True)
            End Set
        End Property

        Public Property Value As Double
            Get
                Return _value
            End Get
            Set(value As Double)
                Me.SetValueInternal(value, raiseEvents:=True)
            End Set
        End Property

        ''' <summary>
        ''' Changing the step re-snaps the current value to the new grid. For example, with a range
        ''' of 0 to 100, a value of 33 and a new step of 10, the value becomes 30 and ValueChanged
        ''' fires.
        ''' </summary>
        Public Property [Step] As Double
            Get
                Return _step
            End Get
            Set(value As Double)
                ' Negative, NaN or infinite steps become 0, which turns snapping off rather than
                ' rejecting the input.
                Dim normalizedStep As Double = DRAVOLIOSliderRangePolicy.NormalizeStep(value)
                If NearlyEqual(_step, normalizedStep) Then
                    Return
                End If
                _step = normalizedStep
                ' Re-normalizing the stored value is needed because a value valid under the old
                ' step may sit between points of the new one.
                Me.SetValueInternal(_value, raiseEvents:=True)
                Me.InvalidateVisual()
            End Set
        End Property

        Public Property TickFrequency As Double
            Get
                Return _tickFrequency
            End Get
            Set(value As Double)
                ' The same sanitizer as Step is used, so a negative or non-finite frequency
                ' becomes 0 and defers to the step when ticks are drawn.
                Dim normalizedFrequency As Double = DRAVOLIOSliderRangePolicy.NormalizeStep(value)
                If NearlyEqual(_tickFrequency, normalizedFrequency) Then
                    Return
                End If
                _tickFrequency = normalizedFrequency
                Me.InvalidateVisual()
            End Set
        End Property

        Public Property ShowTicks As Boolean
            Get
                Return _showTicks
            End Get
            Set(value As Boolean)
                If _showTicks = value Then
                    Return
                End If
                _showTicks = value
                Me.InvalidateVisual()
            End Set
        End Property

        Public Property ShowValueLabel As Boolean
            Get
                Return _showValueLabel
            End Get
            Set(value As Boolean)
                If _showValueLabel = value Then
                    Return
                End If
                _showValueLabel = value
                ' The value label adds height in MeasureIntrinsicSize, so toggling it must trigger
                ' a size layout refresh as well as a repaint.
                Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSlider.ShowValueLabel")
                Me.InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' The fluent With methods return the same instance for chaining and go through the raising
        ''' paths, so unlike Create they can fire ValueChanged or RangeChanged.
        ''' </summary>
        Public Function WithRange(
                          ByVal minimum As Double,
                          ByVal maximum As Double) As DRAVOLIOSlider

            Me.SetRangeInternal(minimum, maximum, raiseEvents:=True)
            Return Me

        End Function

        Public Function WithValue(ByVal value As Double) As DRAVOLIOSlider
            Me.Value = value
            Return Me
        End Function

        Public Function WithStep(ByVal stepValue As Double) As DRAVOLIOSlider
            Me.Step = stepValue
            Return Me
        End Function

        ''' <summary>
        ''' Turns ticks on and sets their spacing in one call. The default of 10 gives 11 tick marks
        ''' on a 0 to 100 range.
        ''' </summary>
        Public Function WithTicks(Optional ByVal tickFrequency As Double = 10R) As DRAVOLIOSlider
            Me.ShowTicks = True
            Me.TickFrequency = tickFrequency
            Return Me
        End Function

        Public Function WithoutTicks() As DRAVOLIOSlider
            Me.ShowTicks = False
            Return Me
        End Function

        Public Function WithValueLabel(Optional ByVal visible As Boolean = True) As DRAVOLIOSlider
            Me.ShowValueLabel = visible
            Return Me
        End Function

        Public Function WithoutValueLabel() As DRAVOLIOSlider
            Me.ShowValueLabel = False
            Return Me
        End Function

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOSlider
            Me.SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both layout queries build a size context and delegate to MeasureIntrinsicSize, returning
        ''' its desired or minimum size respectively.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(
                                       ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize

            Return Me.MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize

        End Function

        Friend Function GetMinLayoutSize(
                                 ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize

            Return Me.MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize

        End Function

        Friend Function MeasureIntrinsicSize(
                                     ByVal context As DRAVOLIOSizeContext,
                                     ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Only the preferred height grows when the value label is shown. The minimum height
            ' stays at HeightDip either way.
            Dim preferredHeight As Single = If(_showValueLabel, SliderTokens.HeightWithValueLabelDip, SliderTokens.HeightDip)
            Dim preferredSize As New SKSize(SliderTokens.PreferredWidthDip, preferredHeight)
            Dim minSize As New SKSize(SliderTokens.MinWidthDip, SliderTokens.HeightDip)
            Dim padding As New DRAVOLIOLayoutInset(SliderTokens.PaddingHorizontalDip, SliderTokens.PaddingVerticalDip, SliderTokens.PaddingHorizontalDip, SliderTokens.PaddingVerticalDip)
            ' Width may grow between the minimum and maximum width tokens, while the height is
            ' capped at the preferred height. The horizontal and vertical padding tokens are
            ' passed as the content inset.
            Return DRAVOLIOSizeResolver.FromMeasured(preferredSize, minSize, New SKSize(SliderTokens.MaxWidthDip, preferredHeight), intent, sizeContext, canGrowWidth:=True, contentInset:=padding)

        End Function

        ''' <summary>
        ''' A missing layout context still produces a usable size context through
        ''' EnsureContext(Nothing), so measuring never depends on a caller supplying one.
        ''' </summary>
        Private Shared Function CreateSizeContext(
                                          ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext

            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()

        End Function

        Protected Overrides Sub Render(
                                 ByVal canvas As SKCanvas,
                                 ByVal ctx As JalriRexContext,
                                 ByVal pixelBounds As SKRect)

            ' Degenerate bounds of one pixel or less, or a missing canvas or context, skip
            ' painting entirely. In that case the cached track and thumb rectangles keep whatever
            ' values they had from the last paint.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            _contract.AssertConsumable()

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Padding tokens are in device-independent units, so they are multiplied by dpi to get
            ' pixels. For example, a padding of 8 at a dpi of 1.5 insets each side by 12 pixels.
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            Dim contentBounds As New SKRect(
                bounds.Left + SliderTokens.PaddingHorizontalDip * dpi,
                bounds.Top + SliderTokens.PaddingVerticalDip * dpi,
                bounds.Right - SliderTokens.PaddingHorizontalDip * dpi,
                bounds.Bottom - SliderTokens.PaddingVerticalDip * dpi)

            If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then
                Return
            End If

            ' The label strip is drawn at the top of the content area. The remaining content then
            ' starts 25 dip lower for the track.
            If _showValueLabel Then
                DrawValueLabel(canvas, ctx, New SKRect(contentBounds.Left, contentBounds.Top, contentBounds.Right, contentBounds.Top + SliderTokens.ValueLabelHeightDip * dpi), dpi)
                contentBounds.Top += 25.0F * dpi
            End If

            ' The track is vertically centered in the remaining content, but never closer than 12
            ' dip to its top edge.
            Dim centerY As Single = contentBounds.Top + Math.Max(12.0F * dpi, contentBounds.Height * 0.5F)
            ' The track is inset by half the thumb so the thumb stays inside the content at both
            ' ends. Because the thumb is larger while pressed, the track gets slightly shorter
            ' during a drag.
            Dim thumbHalf As Single = ResolveThumbSizeDip() * 0.5F * dpi
            Dim trackLeft As Single = contentBounds.Left + thumbHalf
            Dim trackRight As Single = contentBounds.Right - thumbHalf
            If trackRight <= trackLeft Then
                Return
            End If

            ' The track is 6 dip tall around centerY. It is cached because PointToValue maps
            ' pointer positions against exactly this rectangle.
            _lastTrackRect = New SKRect(trackLeft, centerY - 3.0F * dpi, trackRight, centerY + 3.0F * dpi)

            DrawTrack(canvas, ctx, _lastTrackRect, dpi)
            If _showTicks Then
                DrawTicks(canvas, ctx, _lastTrackRect, dpi)
            End If
            DrawThumb(canvas, ctx, _lastTrackRect, dpi)
            ' Drawing order matters: DrawThumb refreshes _lastThumbRect, and DrawFocusRing reads
            ' it, so the ring must come last to surround the current thumb.
            DrawFocusRing(canvas, ctx, _lastTrackRect, dpi)

        End Sub

        Private Sub DrawValueLabel(
                                   ByVal canvas As SKCanvas,
                                   ByVal ctx As JalriRexContext,
                                   ByVal bounds As SKRect,
                                   ByVal dpi As Single)

            ' Shows the current value formatted by FormatValue in the caption style, centered in
            ' the label strip. The text is dimmed to DisabledAlpha when the control is disabled.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                FormatValue(_value),
                bounds,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                ResolvePrimaryTextColor(ctx).WithAlpha(If(Me.Enabled, SliderTokens.TextAlpha, SliderTokens.DisabledAlpha)),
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
        ''' Paints the full track in the muted color, then overlays the active portion in the accent
        ''' color, using the same corner radius for both.
        ''' </summary>
        Private Sub DrawTrack(
                            ByVal canvas As SKCanvas,
                            ByVal ctx As JalriRexContext,
                            ByVal track As SKRect,
                            ByVal dpi As Single)

            Dim radius As Single = PixelSnap.SafeRadius(SliderTokens.TrackRadiusDip * dpi)
            Dim trackColor As SKColor = ResolveMutedTextColor(ctx).WithAlpha(If(Me.Enabled, SliderTokens.TrackInactiveAlpha, SliderTokens.DisabledAlpha))
            Dim fillColor As SKColor = ResolveAccentColor(ctx).WithAlpha(If(Me.Enabled, SliderTokens.TrackActiveAlpha, SliderTokens.DisabledAlpha))

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = trackColor
            }
                canvas.DrawRoundRect(track, radius, radius, paint)
            End Using

            ' For example, a range of 0 to 200 with a value of 50 gives a ratio of 0.25; on a
            ' 400-pixel track the fill covers 100 pixels.
            Dim ratio As Single = Me.ValueRatio()
            Dim fillRect As SKRect
            ' In right-to-left cultures the fill grows from the right edge, matching ValueToX and
            ' PointToValue.
            If ResolveRightToLeft() Then
                fillRect = New SKRect(track.Right - track.Width * ratio, track.Top, track.Right, track.Bottom)
            Else
                fillRect = New SKRect(track.Left, track.Top, track.Left + track.Width * ratio, track.Bottom)
            End If

            ' A fill narrower than half a pixel, such as at the minimum value, is not drawn at
            ' all.
            If fillRect.Width <= 0.5F Then
                Return
            End If

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = fillColor
            }
                canvas.DrawRoundRect(PixelSnap.SnapRect(fillRect, dpi), radius, radius, paint)
            End Using

        End Sub

        ''' <summary>
        ''' Draws short vertical marks 5 dip below the track, one at each multiple of the tick
        ''' spacing counted from the minimum.
        ''' </summary>
        Private Sub DrawTicks(
                            ByVal canvas As SKCanvas,
                            ByVal ctx As JalriRexContext,
                            ByVal track As SKRect,
                            ByVal dpi As Single)

            ' An explicit frequency wins, otherwise the step is used. ResolveTickCount returns 0
            ' when both are zero, when the span is too small, or when there would be more than
            ' MaxTickCount marks.
            Dim tick As Double = DRAVOLIOSliderRangePolicy.ResolveTickFrequency(_tickFrequency, _step)
            Dim count As Integer = DRAVOLIOSliderRangePolicy.ResolveTickCount(_minimum, _maximum, tick)
            If count <= 0 Then
                Return
            End If

            Dim top As Single = track.Bottom + 5.0F * dpi
            Dim bottom As Single = top + SliderTokens.TickHeightDip * dpi
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, SliderTokens.TickWidthDip * dpi),
                .Color = ResolveMutedTextColor(ctx).WithAlpha(If(Me.Enabled, SliderTokens.TickAlpha, SliderTokens.DisabledAlpha))
            }
                ' The loop runs count + 1 times to include the minimum. For example, 0 to 100 at
                ' spacing 30 gives a count of 3 and marks at 0, 30, 60 and 90.
                For index As Integer = 0 To count
                    ' Math.Min keeps a mark from landing past the maximum.
                    Dim tickValue As Double = Math.Min(_maximum, _minimum + tick * CDbl(index))
                    Dim x As Single = Me.ValueToX(tickValue, track)
                    canvas.DrawLine(x, top, x, bottom, paint)
                Next
            End Using

        End Sub

        ''' <summary>
        ''' Draws the thumb as an accent-filled circle with a surface-colored border, centered on
        ''' the value's position along the track.
        ''' </summary>
        Private Sub DrawThumb(
                            ByVal canvas As SKCanvas,
                            ByVal ctx As JalriRexContext,
                            ByVal track As SKRect,
                            ByVal dpi As Single)

            Dim diameter As Single = Me.ResolveThumbSizeDip() * dpi
            Dim x As Single = Me.ValueToX(_value, track)
            Dim y As Single = (track.Top + track.Bottom) * 0.5F
            ' Cached for hover hit-testing in OnMouseMove and OnMouseUp, and as the outline for
            ' the focus ring.
            _lastThumbRect = New SKRect(x - diameter * 0.5F, y - diameter * 0.5F, x + diameter * 0.5F, y + diameter * 0.5F)

            ' Pressed or dragging takes priority over hover when choosing the alpha. A disabled
            ' control overrides both with DisabledAlpha.
            Dim thumbAlpha As Byte = SliderTokens.ThumbFillAlpha
            If _pressedThumb OrElse _dragging Then
                thumbAlpha = SliderTokens.ThumbPressedAlpha
            ElseIf _hoverThumb Then
                thumbAlpha = SliderTokens.ThumbHoverAlpha
            End If

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveAccentColor(ctx).WithAlpha(If(Me.Enabled, thumbAlpha, SliderTokens.DisabledAlpha))
            }
                canvas.DrawOval(_lastThumbRect, paint)
            End Using

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, SliderTokens.ThumbStrokeDip * dpi),
                .Color = ResolveSurfaceColor(ctx).WithAlpha(SliderTokens.ThumbBorderAlpha)
            }
                canvas.DrawOval(_lastThumbRect, paint)
            End Using

        End Sub

        ''' <summary>
        ''' Draws the focus ring only while the control has keyboard focus.
        ''' </summary>
        Private Sub DrawFocusRing(
                                ByVal canvas As SKCanvas,
                                ByVal ctx As JalriRexContext,
                                ByVal track As SKRect,
                                ByVal dpi As Single)

            If Not HasKeyboardFocus Then
                Return
            End If

            ' If no thumb has been drawn yet, the ring falls back to an oval around the track
            ' grown 8 dip above and below it.
            Dim ring As SKRect = _lastThumbRect
            If ring.IsEmpty Then
                ring = New SKRect(track.Left, track.Top - 8.0F * dpi, track.Right, track.Bottom + 8.0F * dpi)
            End If
            ' The ring is inflated by 3 dip on each side so it sits just outside the thumb's
            ' border stroke.
            ring.Inflate(3.0F * dpi, 3.0F * dpi)

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, SliderTokens.FocusStrokeDip * dpi),
                .Color = ResolveAccentColor(ctx).WithAlpha(SliderTokens.FocusAlpha)
            }
                canvas.DrawOval(ring, paint)
            End Using

        End Sub

        ''' <summary>
        ''' Pointer moves do nothing while the control is disabled.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(
                                          ByVal ctx As JalriRexContext,
                                          ByVal ptPx As SKPoint)

            If Not Me.Enabled Then
                Return
            End If

            ' While dragging, each move sets the value from the pointer's x position; hover
            ' tracking is skipped.
            If _dragging Then
                Me.SetValueInternal(Me.PointToValue(ptPx), raiseEvents:=True)
                Return
            End If

            ' Without a drag, a move only repaints when the pointer crosses the thumb's edge,
            ' which avoids a repaint on every move.
            Dim isOverThumb As Boolean = _lastThumbRect.Contains(ptPx.X, ptPx.Y)
            If _hoverThumb <> isOverThumb Then
                _hoverThumb = isOverThumb
                Me.InvalidateVisual()
            End If

        End Sub

        ''' <summary>
        ''' Only the left button starts interaction. Returning True reports the press as handled,
        ''' and returning False leaves it to others.
        ''' </summary>
        Protected Overrides Function OnMouseDown(
                                               ByVal ctx As JalriRexContext,
                                               ByVal ptPx As SKPoint,
                                               ByVal button As Integer) As Boolean

            If button <> CInt(System.Windows.Forms.MouseButtons.Left) OrElse Not Me.Enabled Then
                Return False
            End If

            Me.RequestFocus()
            _pressedThumb = True
            _dragging = True
            ' The value jumps to the pressed point at once, whether or not the press landed on the
            ' thumb.
            Me.SetValueInternal(Me.PointToValue(ptPx), raiseEvents:=True)
            Me.InvalidateVisual()
            Return True

        End Function

        ''' <summary>
        ''' Ends a drag with the left button. The final pointer position is applied once more before
        ''' the pointer state is cleared.
        ''' </summary>
        Protected Overrides Function OnMouseUp(
                                             ByVal ctx As JalriRexContext,
                                             ByVal ptPx As SKPoint,
                                             ByVal button As Integer) As Boolean

            If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then
                Return False
            End If

            If _dragging Then
                Me.SetValueInternal(Me.PointToValue(ptPx), raiseEvents:=True)
            End If

            _pressedThumb = False
            _dragging = False
            ' Hover is recomputed from the last drawn thumb, so a release over the thumb keeps its
            ' hover highlight.
            _hoverThumb = _lastThumbRect.Contains(ptPx.X, ptPx.Y)
            Me.InvalidateVisual()
            Return True

        End Function

        Protected Overrides Sub OnMouseLeave(
                                           ByVal ctx As JalriRexContext)

            ' Leaving the control during a drag keeps the drag alive, so later moves delivered to
            ' this control keep updating the value. Otherwise any hover or press state is cleared.
            If Not _dragging AndAlso (_hoverThumb OrElse _pressedThumb) Then
                Me.ResetPointerState()
                Me.InvalidateVisual()
            End If

        End Sub

        ''' <summary>
        ''' A cancelled pointer sequence or a lost host focus clears every pointer flag
        ''' unconditionally, including an active drag. The value stays at its last position.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(
                                            ByVal ctx As JalriRexContext)

            Me.ResetPointerState()
            Me.InvalidateVisual()

        End Sub

        Protected Overrides Sub OnHostLostFocus(
                                              ByVal ctx As JalriRexContext)

            Me.ResetPointerState()
            Me.InvalidateVisual()

        End Sub

        ''' <summary>
        ''' Every handled key goes through SetValueInternal, so the result is clamped and snapped
        ''' and ValueChanged fires only on a real change.
        ''' </summary>
        Protected Overrides Function OnKeyDown(
                                             ByVal ctx As JalriRexContext,
                                             ByVal keyCode As System.Windows.Forms.Keys) As Boolean

            Dim keyboardStep As Double = Me.ResolveKeyboardStep()

            Select Case keyCode

                Case System.Windows.Forms.Keys.Left
                    ' Left and Right are mirrored in right-to-left cultures, so Left still moves
                    ' the thumb leftward on screen. Up and Down are not mirrored.
                    Me.SetValueInternal(_value + If(ResolveRightToLeft(), keyboardStep, -keyboardStep), raiseEvents:=True)
                    Return True

                Case System.Windows.Forms.Keys.Right
                    Me.SetValueInternal(_value + If(ResolveRightToLeft(), -keyboardStep, keyboardStep), raiseEvents:=True)
                    Return True

                Case System.Windows.Forms.Keys.Down
                    Me.SetValueInternal(_value - keyboardStep, raiseEvents:=True)
                    Return True

                Case System.Windows.Forms.Keys.Up
                    Me.SetValueInternal(_value + keyboardStep, raiseEvents:=True)
                    Return True

                Case System.Windows.Forms.Keys.PageDown
                    ' A page step is the single keyboard step times KeyboardPageStepMultiplier.
                    Me.SetValueInternal(_value - DRAVOLIOSliderRangePolicy.ResolveKeyboardPageStep(_step, _minimum, _maximum), raiseEvents:=True)
                    Return True

                Case System.Windows.Forms.Keys.PageUp
                    Me.SetValueInternal(_value + DRAVOLIOSliderRangePolicy.ResolveKeyboardPageStep(_step, _minimum, _maximum), raiseEvents:=True)
                    Return True

                ' Home and End request the range ends, but snapping can still move the result. For
                ' example, End on a range of 0 to 100 with step 7 lands on 98.
                Case System.Windows.Forms.Keys.Home
                    Me.SetValueInternal(_minimum, raiseEvents:=True)
                    Return True

                Case System.Windows.Forms.Keys.End
                    Me.SetValueInternal(_maximum, raiseEvents:=True)
                    Return True

                ' Unlisted keys report as not handled.
                Case Else
                    Return False

            End Select

        End Function

        ''' <summary>
        ''' Focus is only wanted while the control is both visible and enabled. Pointer focus
        ''' follows the same rule.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Me.Visible AndAlso Me.Enabled
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return Me.WantsKeyboardFocus()
        End Function

        ''' <summary>
        ''' Normalizes the pair, stores it only if either end changed beyond the tolerance, then
        ''' re-fits the value and asks for a size layout refresh and a repaint.
        ''' </summary>
        Private Sub SetRangeInternal(
                                   ByVal minimum As Double,
                                   ByVal maximum As Double,
                                   ByVal raiseEvents As Boolean)

            Dim normalizedMinimum As Double = minimum
            Dim normalizedMaximum As Double = maximum
            ' The copies are passed ByRef so NormalizeRange can replace NaN or infinite ends with
            ' defaults, swap them, or widen them in place.
            DRAVOLIOSliderRangePolicy.NormalizeRange(normalizedMinimum, normalizedMaximum)

            If NearlyEqual(_minimum, normalizedMinimum) AndAlso NearlyEqual(_maximum, normalizedMaximum) Then
                Return
            End If

            _minimum = normalizedMinimum
            _maximum = normalizedMaximum
            ' The value is re-clamped silently. For example, shrinking the range of a slider at 80
            ' to 0 to 50 moves the value to 50 without raising ValueChanged, and only RangeChanged
            ' is raised.
            SetValueInternal(_value, raiseEvents:=False)
            Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSlider.Range")
            If raiseEvents Then
                Me.RaiseRangeChangedSafe()
            End If
            Me.InvalidateVisual()

        End Sub

        ''' <summary>
        ''' Normalizes the candidate against the current range and step, stores it if it differs
        ''' beyond NearlyEqual, and optionally raises ValueChanged before repainting.
        ''' </summary>
        Private Sub SetValueInternal(
                                   ByVal candidate As Double,
                                   ByVal raiseEvents As Boolean)

            Dim normalizedValue As Double = Me.NormalizeValue(candidate)
            ' Changes within the tolerance are dropped entirely, with no event and no repaint.
            If NearlyEqual(_value, normalizedValue) Then
                Return
            End If

            _value = normalizedValue
            If raiseEvents Then
                Me.RaiseValueChangedSafe()
            End If
            Me.InvalidateVisual()

        End Sub

        Private Function NormalizeValue(ByVal candidate As Double) As Double

            Return DRAVOLIOSliderRangePolicy.NormalizeValue(candidate, _minimum, _maximum, _step)

        End Function

        ''' <summary>
        ''' Uses an absolute tolerance of 1e-7, so tiny differences are treated as no change at any
        ''' magnitude.
        ''' </summary>
        Private Shared Function NearlyEqual(
                             ByVal left As Double,
                             ByVal right As Double) As Boolean

            Return Math.Abs(left - right) <= 0.0000001R

        End Function

        ''' <summary>
        ''' Returns the value's position as a fraction from 0 to 1 of the span, or 0 when the span
        ''' is at or below MinRangeSpan.
        ''' </summary>
        Private Function ValueRatio() As Single

            Dim span As Double = _maximum - _minimum
            If span <= SliderTokens.MinRangeSpan Then
                Return 0.0F
            End If

            Return CSng(Math.Max(0.0R, Math.Min(1.0R, (_value - _minimum) / span)))

        End Function

        ''' <summary>
        ''' Maps a value to a pixel x on the given track, clamping it to the track ends and
        ''' measuring from the right edge in right-to-left cultures.
        ''' </summary>
        Private Function ValueToX(
                                ByVal sliderValue As Double,
                                ByVal track As SKRect) As Single

            Dim span As Double = _maximum - _minimum
            Dim ratio As Single = If(span <= SliderTokens.MinRangeSpan,
                0.0F,
                CSng(Math.Max(0.0R, Math.Min(1.0R, (sliderValue - _minimum) / span))))

            If ResolveRightToLeft() Then
                Return track.Right - track.Width * ratio
            End If

            Return track.Left + track.Width * ratio

        End Function

        ''' <summary>
        ''' Inverse of ValueToX against the cached track. The raw result is snapped and clamped
        ''' afterwards by SetValueInternal.
        ''' </summary>
        Private Function PointToValue(ByVal ptPx As SKPoint) As Double

            ' Before any render, or on a nearly zero-width track, the current value is returned so
            ' a press or drag cannot move it.
            If _lastTrackRect.IsEmpty OrElse _lastTrackRect.Width <= 0.5F Then
                Return _value
            End If

            ' For example, a track with a left edge of 20 and a width of 200, clicked at x = 70,
            ' gives a ratio of 0.25. Points outside the track clamp to 0 or 1.
            Dim ratio As Double = (CDbl(ptPx.X) - CDbl(_lastTrackRect.Left)) / CDbl(_lastTrackRect.Width)
            ratio = Math.Max(0.0R, Math.Min(1.0R, ratio))

            ' In right-to-left cultures the same click maps to 0.75, because the minimum sits at
            ' the right end.
            If ResolveRightToLeft() Then
                ratio = 1.0R - ratio
            End If

            Return _minimum + (_maximum - _minimum) * ratio

        End Function

        ''' <summary>
        ''' The thumb size changes with pointer state, and Render also uses it to inset the track.
        ''' </summary>
        Private Function ResolveThumbSizeDip() As Single

            Return If(_pressedThumb OrElse _dragging, SliderTokens.ThumbPressedSizeDip, SliderTokens.ThumbSizeDip)

        End Function

        ''' <summary>
        ''' Returns the step when it is positive; otherwise it returns a step derived from the span
        ''' that is never below 1.
        ''' </summary>
        Private Function ResolveKeyboardStep() As Double

            Return DRAVOLIOSliderRangePolicy.ResolveKeyboardStep(_step, _minimum, _maximum)

        End Function

        Private Shared Function FormatValue(ByVal value As Double) As String

            Return DRAVOLIOSliderRangePolicy.FormatValue(value)

        End Function

        ''' <summary>
        ''' Reads the culture direction on every call, so the layout direction follows the current
        ''' culture at paint and input time.
        ''' </summary>
        Private Shared Function ResolveRightToLeft() As Boolean

            Return DRAVOLIOLocalization.IsCurrentRightToLeft()

        End Function

        ''' <summary>
        ''' Each color resolver falls back in order: the context's theme, then a fixed color, so
        ''' painting works with a missing or partial theme.
        ''' </summary>
        Private Shared Function ResolveSurfaceColor(
                                          ByVal ctx As JalriRexContext) As SKColor

            Return If(ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing,
                ctx.SurfaceTheme.SurfaceMid,
                SKColors.White)

        End Function

        Private Shared Function ResolvePrimaryTextColor(
                                        ByVal ctx As JalriRexContext) As SKColor

            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing,
                ctx.TextColorTheme.PrimaryText,
                ZenleNor.Values.Color.Text.Primary)

        End Function

        Private Shared Function ResolveMutedTextColor(
                                         ByVal ctx As JalriRexContext) As SKColor

            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing,
                ctx.TextColorTheme.MutedText,
                SKColors.Gray)

        End Function

        ''' <summary>
        ''' The accent color prefers the brand primary color, then the semantic Info color, and
        ''' finally DodgerBlue.
        ''' </summary>
        Private Shared Function ResolveAccentColor(
                                       ByVal ctx As JalriRexContext) As SKColor

            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return SKColors.DodgerBlue

        End Function

        Private Sub ResetPointerState()
            _hoverThumb = False
            _pressedThumb = False
            _dragging = False
        End Sub

        ''' <summary>
        ''' Any exception thrown by a ValueChanged handler is caught here and handed to
        ''' DRAVOLIOExceptionSilencer.SwallowInputBoundary along with an identifying tag.
        ''' RaiseRangeChangedSafe does the same for RangeChanged.
        ''' </summary>
        Private Sub RaiseValueChangedSafe()
            Try
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSlider.ValueChanged", "RaiseValueChangedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Inputs\Slider\DRAVOLIOSlider.vb", 581)
            End Try
        End Sub

        Private Sub RaiseRangeChangedSafe()
            Try
                RaiseEvent RangeChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOSlider.RangeChanged", "RaiseRangeChangedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Inputs\Slider\DRAVOLIOSlider.vb", 589)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Pure numeric policy used by DRAVOLIOSlider.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSliderRangePolicy
        ''' <summary>
        ''' Only shared members are used, and the private constructor prevents instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' For example, 10 and 2 become 2 and 10, and a NaN minimum becomes DefaultMinimum. If the
        ''' span is still below MinRangeSpan, the maximum is reset to minimum + 1, so 5 and 5 become
        ''' 5 and 6.
        ''' </summary>
        Friend Shared Sub NormalizeRange(
                                             ByRef minimum As Double,
                                             ByRef maximum As Double)

            minimum = NormalizeNumber(minimum, SliderTokens.DefaultMinimum)
            maximum = NormalizeNumber(maximum, SliderTokens.DefaultMaximum)

            If maximum < minimum Then
                Dim swap As Double = minimum
                minimum = maximum
                maximum = swap
            End If

            If maximum - minimum < SliderTokens.MinRangeSpan Then
                maximum = minimum + 1.0R
            End If

        End Sub

        ''' <summary>
        ''' Re-normalizes the range itself, so callers may pass raw bounds. NaN or infinite
        ''' candidates fall back to the minimum.
        ''' </summary>
        Friend Shared Function NormalizeValue(
                                                 ByVal candidate As Double,
                                                 ByVal minimum As Double,
                                                 ByVal maximum As Double,
                                                 ByVal stepValue As Double) As Double

            Dim normalizedMinimum As Double = minimum
            Dim normalizedMaximum As Double = maximum
            NormalizeRange(normalizedMinimum, normalizedMaximum)

            Dim value As Double = NormalizeNumber(candidate, normalizedMinimum)
            value = Math.Max(normalizedMinimum, Math.Min(normalizedMaximum, value))

            If stepValue > 0.0R Then
                ' Snaps to the nearest step counted from the minimum, with halves rounded away
                ' from zero. For example, with a minimum of 0 and a step of 7, 96 becomes 13.71
                ' steps, which rounds to 14 steps or 98.
                Dim snappedStep As Double = Math.Round((value - normalizedMinimum) / stepValue, MidpointRounding.AwayFromZero)
                value = normalizedMinimum + snappedStep * stepValue
                ' Clamped again because rounding up can overshoot. For example, 100 on a 0 to 100
                ' range with step 30 rounds to 3.33 steps, giving 90, while 99 with step 7 gives
                ' 98.
                value = Math.Max(normalizedMinimum, Math.Min(normalizedMaximum, value))
            End If

            Return value

        End Function

        ''' <summary>
        ''' Used for both the step and the tick frequency. Zero is a valid result meaning off or
        ''' automatic.
        ''' </summary>
        Friend Shared Function NormalizeStep(ByVal value As Double) As Double

            If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value < 0.0R Then
                Return 0.0R
            End If

            Return value

        End Function

        Friend Shared Function ResolveKeyboardStep(
                                                    ByVal stepValue As Double,
                                                    ByVal minimum As Double,
                                                    ByVal maximum As Double) As Double

            If stepValue > 0.0R Then
                Return stepValue
            End If

            ' With no step, keyboard moves use a fraction of the span set by
            ' KeyboardAutoStepDivisor, but never less than 1.
            Return Math.Max(1.0R, (maximum - minimum) / SliderTokens.KeyboardAutoStepDivisor)

        End Function

        Friend Shared Function ResolveKeyboardPageStep(
                                                       ByVal stepValue As Double,
                                                       ByVal minimum As Double,
                                                       ByVal maximum As Double) As Double

            Return ResolveKeyboardStep(stepValue, minimum, maximum) * SliderTokens.KeyboardPageStepMultiplier

        End Function

        ''' <summary>
        ''' An explicit frequency wins, then the step, and 0 means no ticks.
        ''' </summary>
        Friend Shared Function ResolveTickFrequency(
                                                    ByVal tickFrequency As Double,
                                                    ByVal stepValue As Double) As Double

            If tickFrequency > 0.0R Then
                Return tickFrequency
            End If

            If stepValue > 0.0R Then
                Return stepValue
            End If

            Return 0.0R

        End Function

        Friend Shared Function ResolveTickCount(
                                               ByVal minimum As Double,
                                               ByVal maximum As Double,
                                               ByVal frequency As Double) As Integer

            If frequency <= 0.0R Then
                Return 0
            End If

            Dim span As Double = maximum - minimum
            If span <= SliderTokens.MinRangeSpan Then
                Return 0
            End If

            ' For example, a span of 100 at spacing 30 gives floor(3.33), which is 3 intervals.
            ' Counts above MaxTickCount give 0 rather than a capped value.
            Dim count As Double = Math.Floor(span / frequency)
            If count < 0 OrElse count > SliderTokens.MaxTickCount Then
                Return 0
            End If

            Return CInt(count)

        End Function

        ''' <summary>
        ''' Formats with up to three decimals using the current culture's separator. For example,
        ''' 12.3456 becomes "12.346" and 5 becomes "5".
        ''' </summary>
        Friend Shared Function FormatValue(ByVal value As Double) As String

            Return value.ToString("0.###", CultureInfo.CurrentCulture)

        End Function

        ''' <summary>
        ''' Replaces NaN and infinities with the fallback, while finite values, including negative
        ''' ones, pass through unchanged.
        ''' </summary>
        Friend Shared Function NormalizeNumber(
                                                ByVal value As Double,
                                                ByVal fallback As Double) As Double

            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Return fallback
            End If

            Return value

        End Function

    End Class

End Namespace
