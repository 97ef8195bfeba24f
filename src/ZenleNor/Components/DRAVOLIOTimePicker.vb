' A time-of-day picker control holds an optional selected time and optional minimum and maximum
' bounds, draws a field with a clock glyph and the formatted time or a placeholder, and opens a
' clock popup through a float runtime. Every change to the selection or bounds goes through
' SetSelectedTimeInternal, which wraps the value into one day, clamps it to the range and raises
' SelectedTimeChanged only for caller-driven changes. Mouse and keyboard handlers update shared
' hover, pressed and open flags. ToggleClock, CompleteClockSelection and CloseClockSafe keep the
' open flag in step with the popup handle held by the drop-down service. Render records the last
' snapped pixel bounds, which later serve as the popup anchor when layout supplies none.
Option Strict On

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

Namespace ZenleNor.Components

    ''' <summary>
    ''' Hardware/pixel time picker.
    ''' Owns selected time state, display mapping, clock popup lifecycle and keyboard increments.
    ''' Clock validity/rendering is delegated to <see cref="DRAVOLIOTimePickerClockView"/>.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOTimePicker
        Inherits ZenleNor.Controls.DRAVOLIOControlBase
        Implements ZenleNor.Controls.IMASControlRuntimeServicesConsumer
        Implements ZenleNor.Composition.IMASLayoutParticipant
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract
        Implements ZenleNor.Layout.IMASLayoutSemanticBoundsProvider

        Public Sub New()
        End Sub

        Public Shared Function Create() As DRAVOLIOTimePicker
            Return New DRAVOLIOTimePicker()
        End Function

        Friend Shared Function [Default]() As DRAVOLIOTimePicker
            Return Create()
        End Function

        ' ---------------------------------------------------------------------
        ' Contract/state
        ' ---------------------------------------------------------------------

        Private Shared ReadOnly _contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract =
            ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTimePicker))

        Private ReadOnly _shadowPainter As New ZenleNor.Rendering.DRAVOLIOShadowPainter()
        Private ReadOnly _primitives As New ZenleNor.Rendering.DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' The drop-down service gets three callbacks, all routed through whichever float runtime
        ''' ResolveFloatRuntime finds when called. The first reports whether a handle is open, the
        ''' second closes it with a programmatic reason, and the third shows new content. The first
        ''' two return False when no runtime or handle exists, or when the runtime throws, so a
        ''' missing runtime reads as "closed".
        ''' </summary>
        Private ReadOnly _popupService As New DropDownService(
            Function(handle As DRAVOLIOFloatHandle) As Boolean
                Dim rt As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
                If rt Is Nothing OrElse handle Is Nothing Then Return False
                Try
                    Return rt.IsOpen(handle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                        ex,
                        "DRAVOLIOTimePicker.IsClockOpen",
                        ".ctor")
                    Return False
                End Try
            End Function,
            Function(handle As DRAVOLIOFloatHandle) As Boolean
                Dim rt As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
                If rt Is Nothing OrElse handle Is Nothing Then Return False
                Try
                    Return rt.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                        ex,
                        "DRAVOLIOTimePicker.CloseClockFloat",
                        ".ctor")
                    Return False
                End Try
            End Function,
            Function(ownerKey As String, content As IMASFloatContent, boundsPx As SKRect) As DRAVOLIOFloatHandle
                ' Showing is delegated to ShowClockFloat, which builds the float request and may
                ' return Nothing when the bounds or runtime are unusable.
                Return ShowClockFloat(ownerKey, content, boundsPx)
            End Function)


        ''' <summary>
        ''' Null means nothing is selected and the placeholder is shown. When it has a value, it is
        ''' always wrapped into 00:00–23:59 and lies within the current minimum and maximum.
        ''' </summary>
        Private _selectedTime As TimeSpan? = Nothing
        Private _minimumTime As TimeSpan? = Nothing
        Private _maximumTime As TimeSpan? = Nothing
        ''' <summary>
        ''' This is the keyboard Left/Right increment and the step passed to the clock view.
        ''' MinuteStep keeps it within 1..60.
        ''' </summary>
        Private _minuteStep As Integer = 5
        Private _placeholder As String = "Select time..."

        ''' <summary>
        ''' Hover and pressed only affect the interaction overlay. ResetInputAll clears both
        ''' whenever the popup opens, closes or fails.
        ''' </summary>
        Private _hover As Boolean
        Private _pressed As Boolean
        ''' <summary>
        ''' True while this control believes its clock popup is showing. ToggleClock and
        ''' ResolveInteractionState cross-check it against the runtime handle because the two can
        ''' drift apart.
        ''' </summary>
        Private _isClockOpen As Boolean

        ''' <summary>
        ''' The snapped surface rect from the most recent Render. It stays empty until the first
        ''' paint, and ResolveClockAnchorBoundsPx falls back to it.
        ''' </summary>
        Private _lastPixelBounds As SKRect
        Private _floatRuntime As DRAVOLIOFloatRuntime
        Private _runtimeServices As ZenleNor.Controls.DRAVOLIOControlRuntimeServices

        Public Event SelectedTimeChanged As EventHandler

        Friend Property FloatRuntime As DRAVOLIOFloatRuntime
            Get
                Return _floatRuntime
            End Get
            Set(value As DRAVOLIOFloatRuntime)
                ' The popup is closed before the field is replaced, because CloseClockSafe
                ' resolves the runtime at call time and must reach the runtime that actually owns
                ' the current handle.
                If Object.ReferenceEquals(_floatRuntime, value) Then Exit Property
                CloseClockSafe()
                _floatRuntime = value
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' An optional callback that returns the drawing surface size in pixels.
        ''' ResolveSurfaceSizePx uses its result only when both sides exceed 1, before it asks the
        ''' runtime services.
        ''' </summary>
        Friend Property SurfaceSizeProvider As Func(Of SKSizeI) = Nothing

        ' ---------------------------------------------------------------------
        ' Public API
        ' ---------------------------------------------------------------------

        Public Property SelectedTime As TimeSpan?
            Get
                Return _selectedTime
            End Get
            Set(value As TimeSpan?)
                ' External assignment raises SelectedTimeChanged when the stored value actually
                ' changes. Nothing is raised if wrapping and clamping produce the value already
                ' held.
                SetSelectedTimeInternal(value, True)
            End Set
        End Property

        Public Property MinimumTime As TimeSpan?
            Get
                Return _minimumTime
            End Get
            Set(value As TimeSpan?)
                ' Setting a minimum above the existing maximum pulls the maximum up to match. For
                ' example, with a maximum of 10:00, setting the minimum to 12:00 leaves both at
                ' 12:00.
                Dim normalized As TimeSpan? = NormalizeNullableTime(value, _minuteStep)
                If NullableTimesEqual(_minimumTime, normalized) Then Exit Property

                _minimumTime = normalized
                If _maximumTime.HasValue AndAlso _minimumTime.HasValue AndAlso _minimumTime.Value > _maximumTime.Value Then
                    _maximumTime = _minimumTime
                End If

                ' The current selection is re-clamped into the new range without raising
                ' SelectedTimeChanged, so a bound change can move the value silently.
                SetSelectedTimeInternal(_selectedTime, False)
                CloseClockIfOpenForPolicyChange()
                InvalidateVisual()
            End Set
        End Property

        Public Property MaximumTime As TimeSpan?
            Get
                Return _maximumTime
            End Get
            Set(value As TimeSpan?)
                Dim normalized As TimeSpan? = NormalizeNullableTime(value, _minuteStep)
                If NullableTimesEqual(_maximumTime, normalized) Then Exit Property

                _maximumTime = normalized
                ' This mirrors MinimumTime: a maximum below the existing minimum drags the minimum
                ' down. For example, with a minimum of 09:00, setting the maximum to 08:00 makes
                ' both 08:00.
                If _minimumTime.HasValue AndAlso _maximumTime.HasValue AndAlso _maximumTime.Value < _minimumTime.Value Then
                    _minimumTime = _maximumTime
                End If

                SetSelectedTimeInternal(_selectedTime, False)
                CloseClockIfOpenForPolicyChange()
                InvalidateVisual()
            End Set
        End Property

        Public Property MinuteStep As Integer
            Get
                Return _minuteStep
            End Get
            Set(value As Integer)
                Dim normalizedStep As Integer = NormalizeMinuteStep(value)
                If _minuteStep = normalizedStep Then Exit Property

                _minuteStep = normalizedStep
                ' The existing bounds are re-run through normalization after the step changes, and
                ' an inverted pair resolves by raising the maximum to the minimum.
                _minimumTime = NormalizeNullableTime(_minimumTime, _minuteStep)
                _maximumTime = NormalizeNullableTime(_maximumTime, _minuteStep)
                If _minimumTime.HasValue AndAlso _maximumTime.HasValue AndAlso _minimumTime.Value > _maximumTime.Value Then
                    _maximumTime = _minimumTime
                End If

                SetSelectedTimeInternal(_selectedTime, False)
                CloseClockIfOpenForPolicyChange()
                InvalidateVisual()
            End Set
        End Property

        Public Property Placeholder As String
            Get
                Return _placeholder
            End Get
            Set(value As String)
                ' Surrounding whitespace is trimmed, and null or blank input falls back to the
                ' default prompt, so the field never shows empty text when nothing is selected.
                Dim normalized As String = If(value, String.Empty).Trim()
                If normalized.Length = 0 Then normalized = "Select time..."
                If String.Equals(_placeholder, normalized, StringComparison.Ordinal) Then Exit Property

                _placeholder = normalized
                ' The layout slot is invalidated because the intrinsic width is measured from the
                ' placeholder whenever no time is selected.
                InvalidateLayoutSlotInternal()
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property DisplayText As String
            Get
                ' DisplayText returns the empty string when nothing is selected. Measuring and
                ' drawing test for that to switch to the placeholder.
                If Not _selectedTime.HasValue Then Return String.Empty
                Return FormatTime(_selectedTime.Value)
            End Get
        End Property

        Public Function WithSelectedTime(value As TimeSpan) As DRAVOLIOTimePicker
            SelectedTime = value
            Return Me
        End Function

        Public Function ClearTime() As DRAVOLIOTimePicker
            SelectedTime = Nothing
            Return Me
        End Function

        Public Function WithTimeRange(minimumTime As TimeSpan?, maximumTime As TimeSpan?) As DRAVOLIOTimePicker
            ' Unlike the individual setters, an inverted pair here is swapped rather than
            ' collapsed. For example, passing (17:00, 09:00) stores minimum 09:00 and maximum
            ' 17:00.
            _minimumTime = NormalizeNullableTime(minimumTime, _minuteStep)
            _maximumTime = NormalizeNullableTime(maximumTime, _minuteStep)
            If _minimumTime.HasValue AndAlso _maximumTime.HasValue AndAlso _minimumTime.Value > _maximumTime.Value Then
                Dim oldMin As TimeSpan = _minimumTime.Value
                _minimumTime = _maximumTime
                _maximumTime = oldMin
            End If

            ' The selection is re-clamped against both new bounds at once, silently and without
            ' raising the change event.
            SetSelectedTimeInternal(_selectedTime, False)
            CloseClockIfOpenForPolicyChange()
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithMinuteStep(value As Integer) As DRAVOLIOTimePicker
            MinuteStep = value
            Return Me
        End Function

        Public Function WithPlaceholder(value As String) As DRAVOLIOTimePicker
            Placeholder = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTimePicker
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOTimePicker
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOTimePicker
            Return SetBounds(bounds)
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTimePicker
            ' Negative width or height is clamped to zero so the rectangle never has right < left
            ' or bottom < top.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
            Return Me
        End Function

        Friend Function WithFloatRuntime(runtime As DRAVOLIOFloatRuntime) As DRAVOLIOTimePicker
            Me.FloatRuntime = runtime
            Return Me
        End Function

        Friend Function WithSurfaceSizeProvider(provider As Func(Of SKSizeI)) As DRAVOLIOTimePicker
            Me.SurfaceSizeProvider = provider
            Return Me
        End Function

        Friend Sub BindControlRuntimeServices(services As ZenleNor.Controls.DRAVOLIOControlRuntimeServices) Implements ZenleNor.Controls.IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            ' Rebinding to a different services object first closes any open popup, because
            ' ResolveFloatRuntime may fall back to these services to reach the popup's runtime.
            If Object.ReferenceEquals(_runtimeServices, services) Then Exit Sub
            CloseClockSafe()
            _runtimeServices = services
            InvalidateVisual()
        End Sub

        ' ---------------------------------------------------------------------
        ' Layout participant
        ' ---------------------------------------------------------------------

        Friend Function GetPreferredLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            ' Both layout queries build a fresh size context and re-run the full intrinsic
            ' measurement, taking the desired part here and the minimum part below.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As ZenleNor.Layout.DRAVOLIOSizeContext,
                                             intent As ZenleNor.Layout.DRAVOLIOSize) As ZenleNor.Layout.DRAVOLIOSizeResult Implements ZenleNor.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As ZenleNor.Layout.DRAVOLIOSizeContext = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The width is measured from whichever text would be drawn, so choosing a time can
            ' change the desired width relative to the placeholder.
            Dim text As String = If(String.IsNullOrEmpty(DisplayText), _placeholder, DisplayText)
            Dim desired As SKSize = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxDesiredSize(
                MeasureIntrinsicText(resolvedContext, text))
            Dim minimum As SKSize = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveComboBoxMinimumSize()
            Dim padding As ZenleNor.Layout.DRAVOLIOLayoutInset = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateComboBoxContentInset()
            ' Sizing uses combo-box metrics with an unbounded maximum and adds visual and
            ' touch-hit overflow insets around the desired size.
            Return ZenleNor.Layout.DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                resolvedContext,
                False,
                False,
                padding,
                ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.InputVisualOverflowInset,
                ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desired, resolvedContext.Density),
                False)
        End Function

        Private Shared Function MeasureIntrinsicText(context As ZenleNor.Layout.DRAVOLIOSizeContext,
                                                     text As String) As Single
            Dim metrics As ZenleNor.Layout.DRAVOLIOTextMeasureResult =
                ZenleNor.Layout.DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context?.IntegrationContext,
                    If(text, String.Empty),
                    ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.SelectionText,
                    Single.PositiveInfinity,
                    False)
            ' A negative measured width is floored at zero before it feeds the desired-size
            ' calculation.
            Return Math.Max(0.0F, metrics.Size.Width)
        End Function

        Private Shared Function CreateSizeContext(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As ZenleNor.Layout.DRAVOLIOSizeContext
            ' A null layout context still produces a usable size context from EnsureContext rather
            ' than failing.
            If context Is Nothing Then Return ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Friend Function ResolveLayoutSemanticBounds(outerBounds As SKRect,
                                                    sizeResult As ZenleNor.Layout.DRAVOLIOSizeResult,
                                                    defaultSlot As ZenleNor.Layout.DRAVOLIOLayoutSlot) As ZenleNor.Layout.DRAVOLIOLayoutSemanticBounds Implements ZenleNor.Layout.IMASLayoutSemanticBoundsProvider.ResolveLayoutSemanticBounds
            ' Semantic bounds follow the shared policy for popup-trigger inputs and ignore the
            ' outer bounds and size result.
            Return ZenleNor.Layout.DRAVOLIOLayoutSemanticBoundsPolicy.ForInputPopupTriggerSurface(defaultSlot)
        End Function

        ' ---------------------------------------------------------------------
        ' Rendering
        ' ---------------------------------------------------------------------

        Protected Overrides Sub Render(canvas As SKCanvas,
                                       ctx As ZenleNor.Theming.JalriRexContext,
                                       pixelBounds As SKRect)

            ' Painting is skipped for degenerate bounds of 1 px or less, as well as for a missing
            ' canvas or context.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Exit Sub
            _contract.AssertConsumable()

            Dim dpi As Single = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim app As ZenleNor.Theming.IMASAppTheme = ctx.Theme
            If app Is Nothing Then Exit Sub

            Dim surface As ZenleNor.Theming.IMASFoundationSurfaceTheme =
                ZenleNor.Theming.DRAVOLIOAppThemeContracts.Foundation(app).Surface
            If surface Is Nothing Then Exit Sub

            Dim ringMetrics As DRAVOLIOSurfaceInteractionRing.Metrics =
                DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
            Dim rBase As SKRect =
                DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, ringMetrics)
            If rBase.Width <= 1.0F OrElse rBase.Height <= 1.0F Then Exit Sub

            ' The snapped base rect is cached only once it passes the size check, so a later popup
            ' anchor never comes from a degenerate paint.
            _lastPixelBounds = rBase

            ' The shadow is drawn only while enabled. After that the layers go surface, overlay,
            ' clock icon and text, with each painted on top of the previous.
            If Enabled Then
                _shadowPainter.DrawLayeredShadow(canvas, rBase, _contract, dpi, surface)
            End If

            _primitives.DrawAcrylicSurface(canvas, ctx, rBase, dpi, _contract)
            DrawInteractionOverlay(canvas, app, rBase, dpi)
            DrawClockIcon(canvas, ctx, rBase, dpi)
            DrawText(canvas, ctx, rBase, dpi)
        End Sub

        Private Sub DrawInteractionOverlay(canvas As SKCanvas,
                                           app As ZenleNor.Theming.IMASAppTheme,
                                           rBase As SKRect,
                                           dpi As Single)

            If canvas Is Nothing OrElse app Is Nothing Then Exit Sub

            Dim state As ZenleNor.Architecture.MelneZaState = ResolveInteractionState()
            ' The plain Enabled state is the resting look and gets no overlay. Disabled, pressed,
            ' focused and hovered states go on to the resolver.
            If state = ZenleNor.Architecture.MelneZaState.Enabled Then Exit Sub

            Dim overlay As DRAVOLIOVisualInteractionOverlaySpec =
                ZenleNor.Architecture.MelneZaResolver.Build(
                    _contract,
                    state,
                    app,
                    DRAVOLIOVisualInteractionIntent.Normal)

            ' The resolver may switch off both fill and ring for a state. In that case nothing is
            ' drawn.
            If Not (overlay.FillEnabled OrElse overlay.RingEnabled) Then Exit Sub

            DRAVOLIOSurfaceInteractionRing.DrawOverlay(
                canvas,
                rBase,
                _contract,
                overlay,
                dpi)
        End Sub

        Private Sub DrawText(canvas As SKCanvas,
                             ctx As ZenleNor.Theming.JalriRexContext,
                             rBase As SKRect,
                             dpi As Single)

            Dim inputTheme As ZenleNor.Theming.IMASInputTheme = ctx.InputTheme
            If inputTheme Is Nothing Then Exit Sub

            Dim displayValue As String = DisplayText
            Dim text As String = If(String.IsNullOrEmpty(displayValue), _placeholder, displayValue)
            Dim textColor As SKColor =
                ZenleNor.Values.TypographyTextPrimitives.ResolveInputLikeTextColor(
                    inputTheme,
                    Not Enabled,
                    displayValue)
            Dim textBounds As SKRect = ResolveTextContentBoundsPx(rBase, dpi)

            ZenleNor.Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                text,
                textBounds,
                dpi,
                ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.SelectionText,
                textColor,
                ZenleNor.Values.TypographyTextPrimitives.TextAlign.Left)
        End Sub

        Private Function ResolveTextContentBoundsPx(rBase As SKRect,
                                                    dpi As Single) As SKRect

            ' Layout-provided content bounds are in logical units. They are scaled by dpi and then
            ' inset by the ring path inset so text clears the interaction ring.
            Dim localContentBounds As SKRect = GetLayoutContentBoundsLogicalInternal()

            If localContentBounds.Width > 1.0F AndAlso localContentBounds.Height > 1.0F Then
                Dim contentBounds As New SKRect(
                    localContentBounds.Left * dpi,
                    localContentBounds.Top * dpi,
                    localContentBounds.Right * dpi,
                    localContentBounds.Bottom * dpi)

                Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics =
                    DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
                ' For example, at dpi 2 a logical content rect of (10,5,110,25) becomes
                ' (20,10,220,50) before the ring inset is subtracted on every side.
                Dim pad As Single = Math.Max(0.0F, metrics.RingPathInsetPx)
                Dim visualContentBounds As New SKRect(
                    contentBounds.Left + pad,
                    contentBounds.Top + pad,
                    contentBounds.Right - pad,
                    contentBounds.Bottom - pad)

                If visualContentBounds.Width > 1.0F AndAlso visualContentBounds.Height > 1.0F Then
                    Return ZenleNor.General.PixelSnap.SnapRectHalf(visualContentBounds)
                End If
            End If

            ' When layout gives no usable content rect, or the inset leaves 1 px or less, text
            ' bounds are derived from the base rect with space kept free on the right for the
            ' icon.
            Dim contentRect As SKRect =
                InputLayoutPrimitives.ComputeInputContentRect(
                    rBase,
                    dpi,
                    False,
                    0.0F)

            Return InputLayoutPrimitives.ComputeTextBoundsForRightIcon(
                contentRect,
                dpi,
                32.0F,
                0.0F,
                4.0F)
        End Function

        Private Sub DrawClockIcon(canvas As SKCanvas,
                                  ctx As ZenleNor.Theming.JalriRexContext,
                                  rBase As SKRect,
                                  dpi As Single)

            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub

            Dim textColorTheme As ZenleNor.Theming.IMASTextColorTheme = ctx.TextColorTheme
            Dim baseColor As SKColor =
                If(textColorTheme Is Nothing,
                   SKColors.Gray,
                   (If(Enabled, textColorTheme.SecondaryText, textColorTheme.DisabledText)))

            ' The icon is centred vertically and placed so its right edge sits iconMargin (14 dip
            ' scaled by dpi) inside the base rect's right edge.
            Dim iconSize As Single = Values.TimePickerTokens.ClockIconSizeDip * dpi
            Dim iconMargin As Single = 14.0F * dpi
            Dim centerX As Single = rBase.Right - iconMargin - iconSize * 0.5F
            Dim centerY As Single = rBase.MidY
            ' The circle radius is 46% of the icon size, which keeps the stroke inside the icon
            ' box.
            Dim radius As Single = iconSize * 0.46F

            Using paint As New SKPaint()
                paint.IsAntialias = True
                paint.Style = SKPaintStyle.Stroke
                paint.StrokeWidth = Math.Max(1.0F, Values.TimePickerTokens.ClockIconStrokeDip * dpi)
                paint.Color = baseColor

                canvas.DrawCircle(centerX, centerY, radius, paint)
                ' The first hand points straight up at 55% of the radius. The second points right
                ' and slightly down, giving a fixed clock-face glyph instead of the current time.
                canvas.DrawLine(centerX, centerY, centerX, centerY - radius * 0.55F, paint)
                canvas.DrawLine(centerX, centerY, centerX + radius * 0.46F, centerY + radius * 0.22F, paint)
            End Using
        End Sub

        ' ---------------------------------------------------------------------
        ' Input
        ' ---------------------------------------------------------------------

        Protected Overrides Sub OnMouseMove(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SKPoint)
            If Not Enabled Then Exit Sub
            Dim rBase As SKRect = GetPixelBounds(ctx)
            ' Hover is recomputed from the live pixel bounds on every move. Only an actual change
            ' triggers a repaint.
            Dim hover As Boolean = rBase.Contains(ptPx.X, ptPx.Y)
            If hover <> _hover Then
                _hover = hover
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If Not Enabled Then Return False
            ' Only the left button opens the clock. Other buttons and presses outside the bounds
            ' return False so the event can go elsewhere.
            If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then Return False
            If Not GetPixelBounds(ctx).Contains(ptPx.X, ptPx.Y) Then Return False

            RequestFocus()
            _pressed = True
            _hover = True
            InvalidateVisual()
            ' ToggleClock clears _pressed itself when it opens the popup, so the pressed look
            ' lasts only if opening is refused early.
            ToggleClock(ctx)
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' The release is consumed only when this control recorded the matching press.
            If Not _pressed Then Return False
            _pressed = False
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As ZenleNor.Theming.JalriRexContext)
            If Not _hover AndAlso Not _pressed Then Exit Sub
            _hover = False
            _pressed = False
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As ZenleNor.Theming.JalriRexContext)
            _hover = False
            _pressed = False
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As ZenleNor.Theming.JalriRexContext)
            ' CloseClockSafe already resets hover and pressed and repaints, so the open case can
            ' return straight away.
            If _isClockOpen Then
                CloseClockSafe()
                Exit Sub
            End If

            _hover = False
            _pressed = False
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As ZenleNor.Theming.JalriRexContext, keyCode As System.Windows.Forms.Keys) As Boolean
            If Not Enabled Then Return False

            Select Case keyCode
                ' Enter, Space and Down toggle the popup. _pressed is raised only around the
                ' toggle call, so it never persists after the key.
                Case System.Windows.Forms.Keys.Enter, System.Windows.Forms.Keys.Space, System.Windows.Forms.Keys.Down
                    RequestFocus()
                    _pressed = True
                    ToggleClock(ctx)
                    _pressed = False
                    InvalidateVisual()
                    Return True

                Case System.Windows.Forms.Keys.Left
                    ' Left/Right step by the minute step. With no selection, the step starts from
                    ' the working time chosen by ResolveWorkingTimeForOpen.
                    AdjustSelectedTime(-_minuteStep)
                    Return True

                Case System.Windows.Forms.Keys.Right
                    AdjustSelectedTime(_minuteStep)
                    Return True

                ' Up and PageUp both move forward one hour and PageDown moves back one hour. Down
                ' is already taken by the popup toggle above.
                Case System.Windows.Forms.Keys.Up, System.Windows.Forms.Keys.PageUp
                    AdjustSelectedTime(60)
                    Return True

                Case System.Windows.Forms.Keys.PageDown
                    AdjustSelectedTime(-60)
                    Return True

                Case System.Windows.Forms.Keys.Home
                    ' Home jumps to the minimum and End to the maximum. When that bound is unset,
                    ' both fall back to the working time.
                    MoveSelectedTimeToBoundary(True)
                    Return True

                Case System.Windows.Forms.Keys.End
                    MoveSelectedTimeToBoundary(False)
                    Return True

                ' Escape is consumed only while the popup is open. Otherwise it falls through to
                ' the final Return False.
                Case System.Windows.Forms.Keys.Escape
                    If _isClockOpen Then
                        CloseClockSafe()
                        Return True
                    End If

                ' Delete and Backspace clear the selection, raising SelectedTimeChanged, and
                ' return False when there was nothing to clear.
                Case System.Windows.Forms.Keys.Delete, System.Windows.Forms.Keys.Back
                    If _selectedTime.HasValue Then
                        ClearTime()
                        Return True
                    End If
            End Select

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ' ---------------------------------------------------------------------
        ' Popup
        ' ---------------------------------------------------------------------

        Private Sub ToggleClock(ctx As ZenleNor.Theming.JalriRexContext)
            ' Opening needs a context, a resolvable runtime, a host, and the control being both
            ' enabled and visible. Without these the call does nothing.
            If ctx Is Nothing Then Exit Sub
            If ResolveFloatRuntime() Is Nothing Then Exit Sub
            If Me.Host Is Nothing Then Exit Sub
            If Not Enabled OrElse Not Visible Then Exit Sub

            ' If the flag says open, the popup is closed either way. The method returns only when
            ' the runtime confirmed the handle was really open; a stale flag instead falls through
            ' and reopens the popup.
            If _isClockOpen Then
                Dim stillOpen As Boolean = IsCurrentClockHandleOpen()
                CloseClockSafe()
                If stillOpen Then Exit Sub
            End If

            ' Anchor bounds come from layout, then the last painted rect. A control that has never
            ' been laid out or painted cannot open the clock.
            Dim anchorBoundsPx As SKRect = ResolveClockAnchorBoundsPx(_lastPixelBounds)
            If anchorBoundsPx.Width <= 1.0F OrElse anchorBoundsPx.Height <= 1.0F Then Exit Sub

            ' Any popup still held by the service is closed before the flag is raised, so only one
            ' clock popup is ever tracked.
            _popupService.CloseAny()
            _isClockOpen = True
            _pressed = False
            InvalidateVisual()

            Dim dpi As Single = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
            ' The popup size is computed first because the vertical gap and the placement policy
            ' both depend on it.
            Dim popupSizePx As SKSize = CalculateClockPopupSizePx(ctx, anchorBoundsPx)
            Dim anchoredBoundsPx As SKRect = DropDownPositionPolicy.Calculate(
                anchorBoundsPx,
                popupSizePx,
                dpi,
                ResolveClockPopupGapPx(ctx, popupSizePx),
                ResolveSurfaceSizeProvider())

            ' The variable is declared before the clock view so the selection callback can capture
            ' it. VB lambdas capture the variable itself, so the callback sees the content object
            ' assigned a few lines later.
            Dim content As DRAVOLIOFloatControlsContent = Nothing
            Dim clockView As DRAVOLIOTimePickerClockView = New DRAVOLIOTimePickerClockView(
                Me,
                ResolveWorkingTimeForOpen(),
                _minimumTime,
                _maximumTime,
                _minuteStep,
                Sub(value As TimeSpan?)
                    ' Picking a time assigns through the public property, so clamping and
                    ' SelectedTimeChanged run before the popup is dismissed.
                    SelectedTime = value
                    CompleteClockSelection(content)
                End Sub)

            content = New DRAVOLIOFloatControlsContent(
                "DRAVOLIO.TimePicker.Clock",
                Me.Host,
                Sub() InvalidateVisual())
            ' The popup closes on Escape or a click outside, and accepts keyboard, text and
            ' pointer input.
            content.CloseOnEscape = True
            content.CloseOnOutsidePointer = True
            content.AcceptsKeyboardInput = True
            content.AcceptsTextInput = True
            content.AcceptsPointerInput = True
            content.Add(clockView)

            Try
                _popupService.ShowOwned(
                    Me,
                    content,
                    NormalizeClockFloatBoundsPx(anchoredBoundsPx))

                ' ShowOwned can fail during early host/popup transition.
                ' Never leave TimePicker marked as open unless the current clock
                ' popup handle is actually present in FloatRuntime.
                If Not IsCurrentClockHandleOpen() Then
                    _popupService.CloseAny()
                    _isClockOpen = False
                    ResetInputAll()
                    InvalidateVisual()
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIOTimePicker.ToggleClock.ShowOwned",
                    NameOf(ToggleClock))
                ' An exception from showing leaves the same cleaned state as a silent failure: not
                ' open, no hover or press, and a repaint.
                _isClockOpen = False
                ResetInputAll()
                InvalidateVisual()
            End Try
        End Sub

        Private Sub CompleteClockSelection(content As DRAVOLIOFloatControlsContent)
            ' The open flag is cleared before closing, so any reentrant state query during the
            ' session close already sees the popup as gone.
            _isClockOpen = False
            ResetInputAll()

            Try
                ' The session is closed with an Accepted reason first. The service's own close,
                ' which uses a programmatic reason, then runs only as a follow-up.
                If content IsNot Nothing AndAlso content.Session IsNot Nothing Then
                    content.Session.Close(DRAVOLIOFloatCloseReason.Accepted)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIOTimePicker.CompleteClockSelection.SessionClose",
                    NameOf(CompleteClockSelection))
            End Try

            If _popupService IsNot Nothing Then _popupService.CloseIfOwnedBy(Me)
            InvalidateVisual()
        End Sub

        Private Sub CloseClockSafe()
            ' Both the flag and any handle or content still held by the service are sampled before
            ' the flag is cleared, so a popup the flag forgot about is still closed.
            Dim wasOpen As Boolean = _isClockOpen
            Dim hasPopupHandle As Boolean = _popupService IsNot Nothing AndAlso (
                _popupService.CurrentHandle IsNot Nothing OrElse
                _popupService.CurrentContent IsNot Nothing)

            _isClockOpen = False
            ResetInputAll()

            ' The service is asked to close only when something may be open. Input reset and
            ' repaint happen in every case.
            If wasOpen OrElse hasPopupHandle Then
                _popupService.CloseIfOwnedBy(Me)
            End If

            InvalidateVisual()
        End Sub

        Private Function ShowClockFloat(
            ownerKey As String,
            content As IMASFloatContent,
            boundsPx As SKRect) As DRAVOLIOFloatHandle

            Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
            If runtime Is Nothing OrElse content Is Nothing Then Return Nothing

            ' Bounds are normalized again here because this path can be reached through the
            ' service with arbitrary rectangles. Anything collapsed to 1 px or less refuses the
            ' show by returning Nothing.
            boundsPx = NormalizeClockFloatBoundsPx(boundsPx)
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return Nothing

            ' A blank owner key falls back to the same constant used as the float key.
            If String.IsNullOrWhiteSpace(ownerKey) Then ownerKey = "DRAVOLIO.TimePicker.Clock"

            ' The request asks the runtime to replace any float from the same owner, to anchor on
            ' the control and to limit placement to the surface-sized available area.
            Return runtime.Show(New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.TimePicker.Clock",
                .OwnerKey = ownerKey,
                .Content = content,
                .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .AnchorRectPx = ResolveClockAnchorBoundsPx(boundsPx),
                .InitialBoundsPx = boundsPx,
                .AvailableBoundsPx = ResolveAvailableBoundsPx(boundsPx),
                .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList()
            })
        End Function

        Private Sub CloseClockIfOpenForPolicyChange()
            ' Bound and step changes close an open popup because the clock view was built with the
            ' old range and step.
            If Not _isClockOpen Then Exit Sub
            CloseClockSafe()
        End Sub

        Private Function ResolveFloatRuntime() As DRAVOLIOFloatRuntime
            ' An explicitly assigned runtime takes priority. The runtime services are asked only
            ' when none was set.
            If _floatRuntime IsNot Nothing Then Return _floatRuntime
            If _runtimeServices IsNot Nothing Then Return _runtimeServices.TryGetFloatRuntime()
            Return Nothing
        End Function

        Private Function IsCurrentClockHandleOpen() As Boolean
            Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
            If runtime Is Nothing OrElse _popupService Is Nothing Then Return False
            ' Without a runtime, a service or a current handle, the popup counts as closed.
            ' Runtime exceptions also read as closed.
            If _popupService.CurrentHandle Is Nothing Then Return False

            Try
                Return runtime.IsOpen(_popupService.CurrentHandle)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIOTimePicker.VerifyClockHandle",
                    NameOf(IsCurrentClockHandleOpen))
                Return False
            End Try
        End Function

        ' ---------------------------------------------------------------------
        ' Internal state/range
        ' ---------------------------------------------------------------------

        Private Sub SetSelectedTimeInternal(value As TimeSpan?, raiseChanged As Boolean)
            ' The incoming value is wrapped into one day and then clamped. Null passes through
            ' unclamped, since clearing is always allowed.
            Dim normalized As TimeSpan? = NormalizeNullableTime(value, _minuteStep)
            If normalized.HasValue Then normalized = ClampToRange(normalized.Value)

            ' An unchanged result exits before any invalidation, so repeated assignments of the
            ' same time neither repaint nor raise the event.
            If NullableTimesEqual(_selectedTime, normalized) Then Exit Sub
            _selectedTime = normalized
            InvalidateLayoutSlotInternal()
            InvalidateVisual()
            If raiseChanged Then RaiseSelectedTimeChangedSafe()
        End Sub

        Private Sub AdjustSelectedTime(deltaMinutes As Integer)
            ' For example, with 23:55 selected and +5, the sum 24:00 wraps to 00:00; with a
            ' minimum of 08:00, clamping then yields 08:00.
            Dim baseTime As TimeSpan = If(_selectedTime.HasValue, _selectedTime.Value, ResolveWorkingTimeForOpen())
            SetSelectedTimeInternal(
                ClampToRange(NormalizeTime(baseTime.Add(TimeSpan.FromMinutes(deltaMinutes)), _minuteStep)),
                True)
        End Sub

        Private Sub MoveSelectedTimeToBoundary(preferMinimum As Boolean)
            Dim target As TimeSpan
            ' When the requested bound is unset, the target becomes the working time, which is the
            ' selection or an allowed time near now.
            If preferMinimum AndAlso _minimumTime.HasValue Then
                target = _minimumTime.Value
            ElseIf Not preferMinimum AndAlso _maximumTime.HasValue Then
                target = _maximumTime.Value
            Else
                target = ResolveWorkingTimeForOpen()
            End If
            SetSelectedTimeInternal(ClampToRange(target), True)
        End Sub

        Private Function ResolveInteractionState() As ZenleNor.Architecture.MelneZaState
            ' State priority is disabled, pressed, popup-open (shown as focused only if the handle
            ' is really open), keyboard focus, hover, then resting.
            If Not Enabled Then Return ZenleNor.Architecture.MelneZaState.Disabled
            If _pressed Then Return ZenleNor.Architecture.MelneZaState.Pressed
            If _isClockOpen AndAlso IsCurrentClockHandleOpen() Then Return ZenleNor.Architecture.MelneZaState.Focused
            If HasKeyboardFocus Then Return ZenleNor.Architecture.MelneZaState.Focused
            If _hover Then Return ZenleNor.Architecture.MelneZaState.Hovered
            Return ZenleNor.Architecture.MelneZaState.Enabled
        End Function

        Private Function ResolveWorkingTimeForOpen() As TimeSpan
            ' With no selection, the current time is used when it is in range. Otherwise the
            ' minimum, then the maximum. For example, at 07:12 with a minimum of 09:00, the result
            ' is 09:00.
            If _selectedTime.HasValue Then Return _selectedTime.Value

            Dim now As TimeSpan = ResolveCurrentTimeOfDay()
            If IsTimeAllowed(now) Then Return now
            If _minimumTime.HasValue Then Return _minimumTime.Value
            If _maximumTime.HasValue Then Return _maximumTime.Value
            Return now
        End Function

        Private Sub ResetInputAll()
            _hover = False
            _pressed = False
        End Sub

        Private Function IsTimeAllowed(value As TimeSpan) As Boolean
            ' The value is checked after the same wrap that storing would apply, so a value that
            ' wraps into range counts as allowed.
            Dim normalized As TimeSpan = NormalizeTime(value, _minuteStep)
            If _minimumTime.HasValue AndAlso normalized < _minimumTime.Value Then Return False
            If _maximumTime.HasValue AndAlso normalized > _maximumTime.Value Then Return False
            Return True
        End Function

        Friend Function ClampToRange(value As TimeSpan) As TimeSpan
            ' For example, with a range of 09:00–17:00, an input of 18:20 returns 17:00 and 07:45
            ' returns 09:00. With both bounds unset, only the wrap applies.
            Dim normalized As TimeSpan = NormalizeTime(value, _minuteStep)
            If _minimumTime.HasValue AndAlso normalized < _minimumTime.Value Then normalized = _minimumTime.Value
            If _maximumTime.HasValue AndAlso normalized > _maximumTime.Value Then normalized = _maximumTime.Value
            Return normalized
        End Function

        Private Function ResolveSurfaceSizeProvider() As Func(Of SKSizeI)
            Return Function() ResolveSurfaceSizePx()
        End Function

        Private Function ResolveSurfaceSizePx() As SKSizeI
            ' A provider result of 1 px or less on either side, or a throwing provider, falls
            ' through to the runtime services.
            If SurfaceSizeProvider IsNot Nothing Then
                Try
                    Dim value As SKSizeI = SurfaceSizeProvider.Invoke()
                    If value.Width > 1 AndAlso value.Height > 1 Then Return value
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                        ex,
                        "DRAVOLIOTimePicker.SurfaceSizeProvider",
                        NameOf(ResolveSurfaceSizePx))
                End Try
            End If

            If _runtimeServices IsNot Nothing Then
                Return _runtimeServices.TryGetSurfaceSizePx()
            End If
            ' With no provider and no services, the empty size makes ResolveAvailableBoundsPx use
            ' its fallback.
            Return SKSizeI.Empty
        End Function

        Private Function CalculateClockPopupSizePx(ctx As ZenleNor.Theming.JalriRexContext,
                                                   anchorBoundsPx As SKRect) As SKSize
            ' The first sizing pass lets the layout plan decide from a rect at least as wide as
            ' the anchor whether the popup is collapsed.
            Dim dpi As Single = ZenleNor.General.PixelSnap.SafeDpi(If(ctx Is Nothing, 1.0F, ctx.Dpi))
            Dim sourceBounds As New SKRect(0.0F, 0.0F,
                Math.Max(anchorBoundsPx.Width, Values.TimePickerTokens.ClockPopupWidthDip * dpi),
                Values.TimePickerTokens.ClockPopupHeightDip * dpi)
            Dim layoutPlan As DRAVOLIOTimePickerClockLayoutPlan =
                DRAVOLIOTimePickerClockLayoutPlan.Create(ctx, sourceBounds, SizeIntent)
            Dim profile As DRAVOLIOResponsiveLayoutProfile = layoutPlan.ResponsiveProfile
            ' Width is the largest of the minimum popup width, the anchor width and the nominal
            ' popup width, so the popup is never narrower than the field.
            Dim width As Single = Math.Max(
                profile.ContentDipToPx(Values.TimePickerTokens.ClockPopupMinWidthDip),
                Math.Max(anchorBoundsPx.Width, profile.ContentDipToPx(Values.TimePickerTokens.ClockPopupWidthDip)))
            Dim height As Single = profile.ContentDipToPx(Values.TimePickerTokens.ClockPopupHeightDip)
            ' A collapsed layout caps the height at a fixed content-dip value converted through
            ' the same responsive profile.
            If layoutPlan.IsCollapsed Then
                height = Math.Min(height, profile.ContentDipToPx(208.28F))
            End If

            Return New SKSize(Math.Max(1.0F, width), Math.Max(1.0F, height))
        End Function

        Private Function ResolveClockPopupGapPx(ctx As ZenleNor.Theming.JalriRexContext,
                                                popupSizePx As SKSize) As Single
            ' The gap is resolved from a profile built on the popup's own size, using the clock
            ' layout thresholds, and is never below 1 px.
            Dim estimatedBounds As New SKRect(0.0F, 0.0F,
                                              Math.Max(1.0F, popupSizePx.Width),
                                              Math.Max(1.0F, popupSizePx.Height))
            Dim profile As DRAVOLIOResponsiveLayoutProfile =
                DRAVOLIOResponsiveLayoutResolver.FromTheme(
                    ctx,
                    estimatedBounds,
                    SizeIntent,
                    DRAVOLIOTimePickerClockLayoutPlan.Thresholds)
            Return Math.Max(1.0F, profile.GapDipToPx(Values.TimePickerTokens.ClockPopupGapDip))
        End Function

        Private Function ResolveClockAnchorBoundsPx(fallbackBoundsPx As SKRect) As SKRect
            ' Host dpi scales the layout anchor. A missing host or a throwing dpi read both leave
            ' it at 1.
            Dim anchorDpi As Single = 1.0F
            If Me.Host IsNot Nothing Then
                Try
                    anchorDpi = ZenleNor.General.PixelSnap.SafeDpi(Me.Host.Dpi)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                        ex,
                        "DRAVOLIOTimePicker.ResolveAnchorDpi",
                        NameOf(ResolveClockAnchorBoundsPx))
                    anchorDpi = 1.0F
                End Try
            End If

            ' Order: layout-provided float anchor, then the last painted rect, then the caller's
            ' fallback, taking the first wider and taller than 1 px.
            Dim runtimeBounds As SKRect = GetLayoutFloatAnchorBoundsPxInternal(anchorDpi)
            If runtimeBounds.Width > 1.0F AndAlso runtimeBounds.Height > 1.0F Then
                Return runtimeBounds
            End If

            If _lastPixelBounds.Width > 1.0F AndAlso _lastPixelBounds.Height > 1.0F Then
                Return _lastPixelBounds
            End If

            Return fallbackBoundsPx
        End Function

        Private Function NormalizeClockFloatBoundsPx(boundsPx As SKRect) As SKRect
            ' Reversed edges are reordered. Empty, non-finite or 1-pixel-or-smaller rects return
            ' Empty, which callers treat as "do not show".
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

            ' If no usable available area exists, the rect is only half-pixel snapped and not
            ' shifted.
            Dim available As SKRect = ResolveAvailableBoundsPx(normalized)
            If available.Width <= 1.0F OrElse available.Height <= 1.0F Then
                Return ZenleNor.General.PixelSnap.SnapRectHalf(normalized)
            End If

            ' The popup is shrunk to fit and then shifted inside. For example, with a 800×600
            ' area, (700,500,900,700) moves to (600,400,800,600).
            Dim width As Single = Math.Min(normalized.Width, available.Width)
            Dim height As Single = Math.Min(normalized.Height, available.Height)
            Dim x As Single = normalized.Left
            Dim y As Single = normalized.Top
            If x < available.Left Then x = available.Left
            If y < available.Top Then y = available.Top
            If x + width > available.Right Then x = available.Right - width
            If y + height > available.Bottom Then y = available.Bottom - height

            Return ZenleNor.General.PixelSnap.SnapRectHalf(
                New SKRect(x, y, x + width, y + height))
        End Function

        ''' <summary>
        ''' The surface size is preferred. Otherwise the area is extended 4 px past the fallback's
        ''' right and bottom, so (10,20,110,220) yields (0,0,114,224).
        ''' </summary>
        Private Function ResolveAvailableBoundsPx(fallbackBoundsPx As SKRect) As SKRect
            Dim size As SKSizeI = ResolveSurfaceSizePx()
            If size.Width > 1 AndAlso size.Height > 1 Then
                Return New SKRect(0.0F, 0.0F, size.Width, size.Height)
            End If
            Return New SKRect(0.0F, 0.0F,
                              Math.Max(fallbackBoundsPx.Right + 4.0F, fallbackBoundsPx.Width),
                              Math.Max(fallbackBoundsPx.Bottom + 4.0F, fallbackBoundsPx.Height))
        End Function

        ' ---------------------------------------------------------------------
        ' Static time helpers
        ' ---------------------------------------------------------------------

        Friend Shared Function NormalizeNullableTime(value As TimeSpan?, minuteStep As Integer) As TimeSpan?
            ' Null stays null so an unset selection or bound is never turned into midnight.
            If Not value.HasValue Then Return Nothing
            Return NormalizeTime(value.Value, minuteStep)
        End Function

        Friend Shared Function NormalizeTime(value As TimeSpan, minuteStep As Integer) As TimeSpan
            NormalizeMinuteStep(minuteStep)
            Const totalMinutesPerDay As Integer = 24 * 60
            ' Minutes are floored and then wrapped with a double modulo because VB's Mod keeps the
            ' dividend's sign. For example, −0:30 gives −30, then 1410 (23:30), and 25:10:45 gives
            ' 1510, then 70 (01:10).
            Dim totalMinutes As Integer = CInt(Math.Floor(value.TotalMinutes))
            Dim normalizedMinutes As Integer = ((totalMinutes Mod totalMinutesPerDay) + totalMinutesPerDay) Mod totalMinutesPerDay
            Return TimeSpan.FromMinutes(normalizedMinutes)
        End Function

        Friend Shared Function ResolveCurrentTimeOfDay() As TimeSpan
            ' The current time is cut to whole minutes so it compares equal with stored bounds and
            ' selections.
            Return NormalizeTime(DateTime.Now.TimeOfDay, 1)
        End Function

        Friend Shared Function NormalizeMinuteStep(value As Integer) As Integer
            ' Steps below 1 become 1 and steps above 60 become 60. For example, 0 becomes 1 and 90
            ' becomes 60.
            If value < 1 Then Return 1
            If value > 60 Then Return 60
            Return value
        End Function

        Friend Shared Function TryParseTimeText(text As String,
                                                culture As CultureInfo,
                                                ByRef value As TimeSpan) As Boolean
            ' The out value is reset to zero before parsing so a failed parse never leaves stale
            ' data. Blank text fails immediately.
            value = TimeSpan.Zero
            Dim trimmed As String = (If(text, String.Empty)).Trim()
            If trimmed.Length = 0 Then Return False

            Dim safeCulture As CultureInfo = If(culture, CultureInfo.CurrentCulture)
            Dim parsedTimeSpan As TimeSpan
            ' TimeSpan parsing is tried first, and its result is wrapped into a day. For example,
            ' "1.02:00" parses as 26 hours and yields 02:00.
            If TimeSpan.TryParse(trimmed, safeCulture, parsedTimeSpan) Then
                value = NormalizeTime(parsedTimeSpan, 1)
                Return True
            End If

            Dim parsedDateTime As DateTime
            ' Date/time parsing catches forms that TimeSpan rejects, such as culture AM/PM text,
            ' and keeps only the time of day.
            If DateTime.TryParse(trimmed, safeCulture, DateTimeStyles.AllowWhiteSpaces, parsedDateTime) Then
                value = NormalizeTime(parsedDateTime.TimeOfDay, 1)
                Return True
            End If

            Return False
        End Function

        Friend Shared Function FormatTime(value As TimeSpan) As String
            Dim normalized As TimeSpan = NormalizeTime(value, 1)
            ' The time is attached to today's date only to format it with the current culture's
            ' short time pattern.
            Dim dt As DateTime = DateTime.Today.Add(normalized)
            Return dt.ToString("t", CultureInfo.CurrentCulture)
        End Function

        Private Shared Function NullableTimesEqual(a As TimeSpan?, b As TimeSpan?) As Boolean
            ' Two nulls compare equal and a null never equals a value, which lets setters skip
            ' no-op assignments.
            If a.HasValue <> b.HasValue Then Return False
            If Not a.HasValue Then Return True
            Return a.Value = b.Value
        End Function

        Private Sub RaiseSelectedTimeChangedSafe()
            ' Handler exceptions are swallowed so a failing subscriber cannot undo the already
            ' stored selection or interrupt input handling.
            Try
                RaiseEvent SelectedTimeChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    NameOf(DRAVOLIOTimePicker) & ".SelectedTimeChanged",
                    ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(RaiseSelectedTimeChangedSafe))
            End Try
        End Sub

    End Class

End Namespace
