' Draws a star rating on a Skia canvas and turns pointer and keyboard input into a normalized
' rating value. The rating class holds the value, maximum and half-value state, and
' SetValueInternal funnels most writes through DRAVOLIORatingPolicy normalization, raising
' ValueChanged only when the result moves. Render builds a DRAVOLIORatingLayoutPlan from the
' responsive profile, paints the card, header and stars, and stores the star and track rectangles.
' The mouse handlers hit-test against those stored rectangles, so pointer input maps to values
' only after at least one render. The layout plan class turns profile scales and rating tokens
' into pixel sizes with clamped floors.
Option Strict On
Option Explicit On

' Description: Professional canvas-rendered star rating control for feedback, review, and compact scoring workflows.
' Implementation Notes: Uses shared visual primitives for premium surface treatment and text primitives for typography, while keeping star hit testing local to the composed control.

Imports System.Windows.Forms
Imports ZenleNor.Composition
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.Controls
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Renders a professional canvas-rendered star rating control for collecting user scores in feedback and review workflows.
    ''' It supports selectable targets, shared visual primitives, typography primitives, keyboard interaction, and responsive geometry while keeping DRAVOLIORating workflow policy in DRAVOLIO infrastructure.
    ''' </summary>
    Public NotInheritable Class DRAVOLIORating
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance; it is handed to the card
        ''' painter and to both focus policy checks.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIORating))
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Refilled by DrawStars on each render in drawing order, left to right, whatever the
        ''' direction; ResolvePointerValue reads entries 0 and 1 for star width and gap, and the
        ''' list is empty until the first render.
        ''' </summary>
        Private ReadOnly _starRects As New List(Of SKRect)()
        Private _label As String = "Rating"
        Private _value As Double = 0.0R
        Private _maximum As Integer = RatingTokens.DefaultMaximum
        Private _allowHalfValues As Boolean = True
        Private _isReadOnly As Boolean
        ''' <summary>
        ''' -1 means no star is under the pointer; DrawStars shows _hoverValue instead of _value
        ''' only while this is 0 or more.
        ''' </summary>
        Private _hoverStarIndex As Integer = -1
        ''' <summary>
        ''' Set on a press over a star and cleared on release, so a release commits only if it lands
        ''' on the same star.
        ''' </summary>
        Private _pressedStarIndex As Integer = -1
        Private _hoverValue As Double = 0.0R
        ''' <summary>
        ''' Both rectangles are cached pixel geometry from the last Render and are what hit testing
        ''' runs against.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty
        Private _starTrackRect As SKRect = SKRect.Empty
        Private _lastDpi As Single = 1.0F

        ''' <summary>
        ''' Creates a rating instance using the supplied initial value and maximum score while keeping configuration DRAVOLIO-Operated.
        ''' </summary>
        Public Shared Function Create(Optional value As Double = 0.0R,
                                      Optional maximum As Integer = 5) As DRAVOLIORating
            ' Initializers run in source order, so Maximum is applied before Value and the value
            ' is normalized against the supplied maximum rather than the default one.
            Return New DRAVOLIORating With {
            .Maximum = maximum,
            .Value = value
        }
        End Function

        ''' <summary>
        ''' Occurs after the active rating value changes.
        ''' </summary>
        Public Event ValueChanged As EventHandler

        ''' <summary>
        ''' Gets or sets the accessible label used by host controls for programmatic value adjustment.
        ''' </summary>
        Public Property Label As String
            Get
                Return _label
            End Get
            Set(value As String)
                Dim normalizedLabel As String = DRAVOLIORatingPolicy.NormalizeLabel(value)
                ' Ordinal comparison, so a change in letter case alone still counts as a change
                ' and triggers relayout.
                If String.Equals(_label, normalizedLabel, StringComparison.Ordinal) Then Return
                _label = normalizedLabel
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIORating.Label")
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the current rating value normalized to the configured maximum and half-value policy.
        ''' </summary>
        Public Property Value As Double
            Get
                Return _value
            End Get
            Set(value As Double)
                ' Routing through SetValueInternal keeps normalization, the 0.001 change tolerance
                ' and event raising in one place.
                SetValueInternal(value, True)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the maximum number of visible stars.
        ''' </summary>
        Public Property Maximum As Integer
            Get
                Return _maximum
            End Get
            Set(value As Integer)
                Dim normalizedMaximum As Integer = DRAVOLIORatingPolicy.NormalizeMaximum(value)
                If _maximum = normalizedMaximum Then Return
                _maximum = normalizedMaximum
                ' The current value is renormalized in place, bypassing SetValueInternal, so
                ' ValueChanged is raised on every effective maximum change even when the value
                ' itself did not move.
                _value = DRAVOLIORatingPolicy.NormalizeValue(_value, _maximum, _allowHalfValues)
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIORating.Maximum")
                InvalidateVisual()
                RaiseValueChangedSafe()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value that determines whether half-star values are allowed.
        ''' </summary>
        Public Property AllowHalfValues As Boolean
            Get
                Return _allowHalfValues
            End Get
            Set(value As Boolean)
                If _allowHalfValues = value Then Return
                _allowHalfValues = value
                ' A value valid only under the old half-value policy is renormalized here, and
                ' ValueChanged fires only if that moved it.
                SetValueInternal(_value, True)
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value that determines whether pointer and keyboard input can change the value.
        ''' </summary>
        Public Property IsReadOnly As Boolean
            Get
                Return _isReadOnly
            End Get
            Set(value As Boolean)
                If _isReadOnly = value Then Return
                _isReadOnly = value
                ' Drops any hover preview or pending press; ResetPointerState repaints only when
                ' something was active, so the next line repaints in every case.
                ResetPointerState()
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Gets the human-readable value text exposed through automation surfaces.
        ''' </summary>
        Public ReadOnly Property ValueText As String
            Get
                ' Rebuilt from current state on every read; nothing is cached.
                Return DRAVOLIORatingPolicy.BuildValueText(_value, _maximum, _allowHalfValues)
            End Get
        End Property

        ''' <summary>
        ''' Sets the current rating value and returns the same instance for fluent configuration.
        ''' </summary>
        Public Function SetRating(value As Double) As DRAVOLIORating
            Me.Value = value
            Return Me
        End Function

        ''' <summary>
        ''' Clears the current rating value and returns the same instance for fluent configuration.
        ''' </summary>
        Public Function ClearRating() As DRAVOLIORating
            ' Zero goes through the same normalization as any value, so ValueChanged fires only if
            ' the normalized result differs from the current one.
            Me.Value = 0.0R
            Return Me
        End Function

        ''' <summary>
        ''' Sets the current rating value and returns the same instance for fluent configuration.
        ''' </summary>
        Public Function WithValue(value As Double) As DRAVOLIORating
            Me.Value = value
            Return Me
        End Function

        ''' <summary>
        ''' Sets the maximum number of visible stars and returns the same instance for fluent configuration.
        ''' </summary>
        Public Function WithMaximum(value As Integer) As DRAVOLIORating
            Me.Maximum = value
            Return Me
        End Function

        ''' <summary>
        ''' Sets whether half-star values are allowed and returns the same instance for fluent configuration.
        ''' </summary>
        Public Function WithHalfValues(value As Boolean) As DRAVOLIORating
            Me.AllowHalfValues = value
            Return Me
        End Function

        ''' <summary>
        ''' Sets whether pointer and keyboard input can change the value and returns the same instance for fluent configuration.
        ''' </summary>
        Public Function WithReadOnly(value As Boolean) As DRAVOLIORating
            Me.IsReadOnly = value
            Return Me
        End Function

        ''' <summary>
        ''' Sets the accessible label and returns the same instance for fluent configuration.
        ''' </summary>
        Public Function WithLabel(value As String) As DRAVOLIORating
            Me.Label = value
            Return Me
        End Function

        ''' <summary>
        ''' Sets the size intent and returns the same component for fluent configuration.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIORating
            Me.SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Preferred and minimum sizes come from the same measurement with the control's
            ' current SizeIntent; this returns its desired part, GetMinLayoutSize its minimum
            ' part.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing layout context falls back to whatever EnsureContext builds from Nothing.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Measures the intrinsic header, rating-track, padding, and value-text height without allowing UI-visible code to own sizing policy.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Width grows by 31 DIP per star plus 106 DIP of fixed room, e.g. five stars give 28 +
            ' 155 + 78 = 261, unless PreferredWidthDip is larger; height stays at
            ' PreferredHeightDip whatever the maximum.
            Dim desiredWidth As Single = Math.Max(RatingTokens.PreferredWidthDip, 28.0F + _maximum * 31.0F + 78.0F)
            Dim desiredSize As New SKSize(desiredWidth, RatingTokens.PreferredHeightDip)
            Dim minimumSize As New SKSize(RatingTokens.ContractMinWidthDip, RatingTokens.ContractMinHeightDip)
            Dim maximumSize As New SKSize(RatingTokens.MaxWidthDip, Single.PositiveInfinity)
            ' The same padding token is applied on all four sides; the height cap is infinite,
            ' while width is capped by MaxWidthDip.
            Return DRAVOLIOSizeResolver.FromMeasured(desiredSize, minimumSize, maximumSize, intent, sizeContext, True, False, New DRAVOLIOLayoutInset(RatingTokens.PaddingDip, RatingTokens.PaddingDip, RatingTokens.PaddingDip, RatingTokens.PaddingDip), DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Nothing is drawn without a canvas or context, or when either side is 1 px or less;
            ' the check repeats after snapping because snapping can shrink the rect.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            ' The plan is rebuilt on every render from the current bounds, so star size tracks the
            ' control's width.
            Dim layoutPlan As DRAVOLIORatingLayoutPlan = DRAVOLIORatingLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIORatingLayoutPlan.Thresholds), _maximum)
            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
            ' Stored before the size check so OnMouseDown can decide whether to claim a press
            ' inside the content area.
            _contentRect = PixelSnap.SnapRect(Inset(bounds, layoutPlan.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' Drawing the header moves nothing; DrawStars offsets the stars by
            ' plan.HeaderHeightPx, which is zero when the header is hidden.
            DrawHeader(canvas, ctx, _contentRect, layoutPlan)
            ' Right-to-left direction comes from DRAVOLIORatingPolicy on each render, the same source
            ' used by hit testing and key handling.
            DrawStars(canvas, ctx, _contentRect, layoutPlan, DRAVOLIORatingPolicy.ResolveRightToLeft())
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, plan As DRAVOLIORatingLayoutPlan)
            If Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 0.0F Then Return
            Dim headerRect As SKRect = New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            Dim textColor As SKColor = DRAVOLIORatingPolicy.ResolvePrimaryTextColor(ctx)
            Dim mutedColor As SKColor = DRAVOLIORatingPolicy.ResolveMutedTextColor(ctx)
            ' The label is left-aligned and ValueText right-aligned in the same header rect, so
            ' both share one row.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _label, headerRect, plan.Dpi, DRAVOLIOTextStyle.Small, textColor, TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            If plan.ShowValueText Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, ValueText, headerRect, plan.Dpi, DRAVOLIOTextStyle.Micro, mutedColor.WithAlpha(RatingTokens.ValueTextAlpha), TypographyTextPrimitives.TextAlign.Right, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If
        End Sub

        Private Sub DrawStars(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, plan As DRAVOLIORatingLayoutPlan, isRtl As Boolean)
            ' Cleared each pass so hit testing always sees exactly the geometry just drawn.
            _starRects.Clear()
            Dim safeMaximum As Integer = DRAVOLIORatingPolicy.NormalizeMaximum(_maximum)
            Dim starSize As Single = plan.StarSizePx
            Dim gap As Single = plan.StarGapPx
            ' Example: five stars of 24 px with a 6 px gap give 5 * 24 + 4 * 6 = 144 px; the Max
            ' keeps the gap count from going negative.
            Dim totalWidth As Single = safeMaximum * starSize + Math.Max(0, safeMaximum - 1) * gap
            ' In right-to-left layout the whole track hugs the right edge of the content, while
            ' the rects are still stored left to right.
            Dim startX As Single = If(isRtl, content.Right - totalWidth, content.Left)
            ' Stars sit 52% of the way down the space left below the header, but at least 3 DIP
            ' below it. Example at dpi 1: content 60, header 20, star 24 gives (60 - 20 - 24) *
            ' 0.52 = 8.32, which beats 3, so top is 28.32 below content.Top.
            Dim top As Single = content.Top + plan.HeaderHeightPx + Math.Max(3.0F * plan.Dpi, (content.Height - plan.HeaderHeightPx - starSize) * 0.52F)
            _starTrackRect = PixelSnap.SnapRect(New SKRect(startX, top, startX + totalWidth, top + starSize), plan.Dpi)
            ' While an editable pointer is over a star, the preview value is drawn instead of the
            ' committed one.
            Dim hoverAmount As Double = If(_hoverStarIndex >= 0 AndAlso Not _isReadOnly, _hoverValue, _value)
            Dim accentColor As SKColor = DRAVOLIORatingPolicy.ResolveAccentColor(ctx)
            Dim inactiveColor As SKColor = DRAVOLIORatingPolicy.ResolveMutedTextColor(ctx)
            ' Disabled controls use a fixed lower alpha of 92 for empty stars instead of the
            ' token.
            Dim emptyColor As SKColor = inactiveColor.WithAlpha(If(Me.Enabled, RatingTokens.StarInactiveAlpha, CByte(92)))

            For i As Integer = 0 To safeMaximum - 1
                Dim starLeft As Single = startX + i * (starSize + gap)
                Dim starRect As SKRect = PixelSnap.SnapRect(New SKRect(starLeft, top, starLeft + starSize, top + starSize), plan.Dpi)
                _starRects.Add(starRect)
                ' In right-to-left layout the leftmost drawn star (i = 0) is the highest rating
                ' step, so fill is counted from the right.
                Dim visualIndex As Integer = If(isRtl, safeMaximum - i - 1, i)
                ' Each star gets value minus its index, clamped to 0..1. For 3.5: index 2 gives
                ' 1.5, so full; index 3 gives 0.5, so half; index 4 gives -0.5, so empty.
                Dim fillAmount As Single = CSng(Math.Max(0.0R, Math.Min(1.0R, hoverAmount - visualIndex)))
                DrawRatingStar(canvas, starRect, plan, fillAmount, accentColor, emptyColor)
            Next
        End Sub

        Private Sub DrawRatingStar(canvas As SKCanvas, rect As SKRect, plan As DRAVOLIORatingLayoutPlan, fillAmount As Single, accent As SKColor, inactive As SKColor)
            ' Each star builds its own path, which is disposed after the stroke at the end of this
            ' method.
            Dim starPath As SKPath = CreateStarPath(rect)
            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = inactive
            }
                ' The muted fill covers the whole star first, so whatever the accent clip leaves
                ' uncovered still reads as an empty star.
                canvas.DrawPath(starPath, fill)
            End Using

            ' The fill is clipped to the leading fraction of the star's box (the right fraction in
            ' right-to-left layout), and Save/Restore keeps the clip from reaching the stroke and
            ' later stars.
            If fillAmount > 0.0F Then
                canvas.Save()
                ' Example: fillAmount 0.5 on a 24 px star clips to a 12 px strip.
                Dim fillRect As SKRect = If(DRAVOLIORatingPolicy.ResolveRightToLeft(),
                                            New SKRect(rect.Right - rect.Width * fillAmount, rect.Top, rect.Right, rect.Bottom),
                                            New SKRect(rect.Left, rect.Top, rect.Left + rect.Width * fillAmount, rect.Bottom))
                canvas.ClipRect(fillRect)
                Using activeFill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(If(Me.Enabled, CByte(220), CByte(108)))
                }
                    canvas.DrawPath(starPath, activeFill)
                End Using
                canvas.Restore()
            End If

            ' The stroke is drawn last and unclipped, so the full outline sits over both fill
            ' layers.
            Using stroke As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = plan.StarStrokePx,
                .StrokeJoin = SKStrokeJoin.Round,
                .Color = accent.WithAlpha(RatingTokens.StarStrokeAlpha)
            }
                canvas.DrawPath(starPath, stroke)
            End Using
            starPath.Dispose()
        End Sub

        Private Shared Function CreateStarPath(rect As SKRect) As SKPath
            Dim path As New SKPath()
            Dim centerX As Single = rect.MidX
            Dim centerY As Single = rect.MidY
            ' Outer points reach 48% of the smaller side and inner corners 46% of that; for a 24
            ' px box that is 11.52 and about 5.30 px.
            Dim outerRadius As Single = Math.Min(rect.Width, rect.Height) * 0.48F
            Dim innerRadius As Single = outerRadius * 0.46F
            ' Ten vertices alternate outer and inner every 36 degrees, starting at -90 degrees,
            ' which is the top point because y grows downward on the canvas.
            For i As Integer = 0 To 9
                Dim radius As Single = If(i Mod 2 = 0, outerRadius, innerRadius)
                Dim angle As Double = (-Math.PI / 2.0R) + (i * Math.PI / 5.0R)
                Dim x As Single = centerX + CSng(Math.Cos(angle) * radius)
                Dim y As Single = centerY + CSng(Math.Sin(angle) * radius)
                If i = 0 Then
                    path.MoveTo(x, y)
                Else
                    path.LineTo(x, y)
                End If
            Next
            path.Close()
            Return path
        End Function

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            ' Read-only or disabled controls never track hover, so _hoverStarIndex stays -1 and
            ' DrawStars shows the committed value.
            If _isReadOnly OrElse Not Enabled Then Return
            Dim oldHoverStarIndex As Integer = _hoverStarIndex
            Dim oldHoverValue As Double = _hoverValue
            ' Off the track this writes -1 and 0, so the preview drops; a repaint is requested
            ' only if the star changed or the value moved by 0.001 or more.
            ResolvePointerValue(ptPx, _hoverStarIndex, _hoverValue)
            If oldHoverStarIndex <> _hoverStarIndex OrElse Not (Math.Abs(oldHoverValue - _hoverValue) < 0.001R) Then InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the single button code compared here is handled; any other button is reported
            ' as not handled.
            If button <> 1048576 Then Return False
            ' A read-only or disabled control records no press but still claims clicks inside its
            ' content area.
            If _isReadOnly OrElse Not Enabled Then Return _contentRect.Contains(ptPx.X, ptPx.Y)
            ' The press records its star and preview value; the rating itself is committed only on
            ' release.
            ResolvePointerValue(ptPx, _pressedStarIndex, _hoverValue)
            If _pressedStarIndex >= 0 Then
                _hoverStarIndex = _pressedStarIndex
                InvalidateVisual()
                Return True
            End If
            ' A press inside the content but off the star track is claimed without selecting a
            ' star.
            Return _contentRect.Contains(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> 1048576 Then Return False
            Dim pressedStarIndex As Integer = _pressedStarIndex
            ' The press is cleared before any return, so a later release can never reuse it.
            _pressedStarIndex = -1
            If _isReadOnly OrElse Not Enabled Then
                InvalidateVisual()
                Return pressedStarIndex >= 0
            End If
            Dim releasedStarIndex As Integer = -1
            Dim releasedValue As Double = 0.0R
            ResolvePointerValue(ptPx, releasedStarIndex, releasedValue)
            ' A commit needs press and release on the same star, and the value comes from the
            ' release point, so the half chosen within that star follows where the pointer is let
            ' go. For example, pressing star 3 and releasing on star 4 commits nothing.
            If pressedStarIndex >= 0 AndAlso pressedStarIndex = releasedStarIndex Then
                SetValueInternal(releasedValue, True)
                InvalidateVisual()
                Return True
            End If
            ' Dragging off the pressed star cancels the change but still consumes the release.
            If pressedStarIndex >= 0 Then
                InvalidateVisual()
                Return True
            End If
            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' Leaving or cancelling the pointer drops both hover preview and pending press.
            ResetPointerState()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ResetPointerState()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            ' Losing focus cancels only the press; the hover preview stays until the pointer moves
            ' or leaves.
            _pressedStarIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            If Not Enabled OrElse _isReadOnly Then Return False
            ' One key press moves one step: with half values 3.0 becomes 3.5 on Up, otherwise 4.0;
            ' stepping past either end is left to NormalizeValue.
            Dim [step] As Double = If(_allowHalfValues, 0.5R, 1.0R)
            Dim isRtl As Boolean = DRAVOLIORatingPolicy.ResolveRightToLeft()
            Select Case keyCode
                Case Keys.Left
                    ' Left and Right are mirrored in right-to-left layout so the arrow follows the
                    ' visual fill direction; Up and Down are not mirrored.
                    SetValueInternal(_value + If(isRtl, [step], -[step]), True)
                    Return True
                Case Keys.Right
                    SetValueInternal(_value + If(isRtl, -[step], [step]), True)
                    Return True
                Case Keys.Up
                    SetValueInternal(_value + [step], True)
                    Return True
                Case Keys.Down
                    SetValueInternal(_value - [step], True)
                    Return True
                ' Backspace, Home and Delete all clear the rating to zero through ClearRating.
                Case Keys.Back, Keys.Home, Keys.Delete
                    ClearRating()
                    Return True
                Case Keys.End
                    ' End sets the value to the current maximum through the usual normalization.
                    SetValueInternal(_maximum, True)
                    Return True
            End Select
            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' Focus decisions are delegated to the shared policy with this type's contract and
            ' current visibility and enabled state.
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Me.Visible, Me.Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Me.Visible, Me.Enabled, False)
        End Function

        Private Sub ResolvePointerValue(pt As SKPoint, ByRef starIndex As Integer, ByRef ratingValue As Double)
            ' Outputs are reset first, so every early return reports no star and a value of 0.
            starIndex = -1
            ratingValue = 0.0R
            ' Before the first render the rect list is empty, so no pointer position maps to a
            ' star.
            If _starRects.Count = 0 OrElse _starTrackRect.Width <= 1.0F OrElse _starTrackRect.Height <= 1.0F Then Return
            If Not _starTrackRect.Contains(pt.X, pt.Y) Then Return
            Dim firstStar As SKRect = _starRects(0)
            Dim gap As Single = 0.0F
            ' The gap comes from the first two drawn rects rather than the plan, so it matches the
            ' snapped geometry; a single star has a gap of 0.
            If _starRects.Count > 1 Then gap = Math.Max(0.0F, _starRects(1).Left - firstStar.Right)
            Dim isRtl As Boolean = DRAVOLIORatingPolicy.ResolveRightToLeft()
            ' The policy maps the x position along the track to a rating value and writes the star
            ' it fell on into starIndex.
            ratingValue = DRAVOLIORatingPolicy.ValueFromPointerTrack(pt.X, _starTrackRect.Left, firstStar.Width, gap, _maximum, _allowHalfValues, isRtl, starIndex)
        End Sub

        Private Sub ResetPointerState()
            ' Returns early when nothing is active, which avoids a needless repaint.
            If _hoverStarIndex < 0 AndAlso _pressedStarIndex < 0 Then Return
            _hoverStarIndex = -1
            _pressedStarIndex = -1
            _hoverValue = 0.0R
            InvalidateVisual()
        End Sub

        Private Sub SetValueInternal(value As Double, shouldRaiseEvent As Boolean)
            Dim normalizedValue As Double = DRAVOLIORatingPolicy.NormalizeValue(value, _maximum, _allowHalfValues)
            ' Differences under 0.001 count as no change: no repaint and no event.
            If Math.Abs(_value - normalizedValue) < 0.001R Then Return
            _value = normalizedValue
            InvalidateVisual()
            If shouldRaiseEvent Then RaiseValueChangedSafe()
        End Sub

        Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
            ' An inset larger than half the rect yields a negative size, which Render's width and
            ' height check then rejects.
            Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
        End Function

        Private Sub RaiseValueChangedSafe()
            ' Exceptions thrown by ValueChanged handlers are handed to DRAVOLIOExceptionSilencer
            ' instead of propagating into the input or property path that raised them.
            Try
                ' Handlers run synchronously, so by the time a setter or input handler returns,
                ' listeners have seen the new value.
                RaiseEvent ValueChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIORating.ValueChanged", "RaiseValueChangedSafe", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Feedback\Rating\DRAVOLIORating.vb", 491)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Immutable pixel metrics computed once per render by Create and read by Render, DrawHeader
    ''' and DrawStars.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORatingLayoutPlan

        ''' <summary>
        ''' The same breakpoints are passed to the responsive resolver in Render and in the
        ''' null-profile fallbacks below.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(260.0F, 92.0F, 210.0F, 74.0F, 160.0F, 58.0F, 112.0F, 42.0F)

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        paddingPx As Single,
                        headerHeightPx As Single,
                        starSizePx As Single,
                        starGapPx As Single,
                        starStrokePx As Single,
                        showHeader As Boolean,
                        showValueText As Boolean)
            ' A null profile is replaced by one resolved for an empty size and default intent with
            ' the same thresholds, so the reads below always have a profile.
            If profile Is Nothing Then profile = DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds)
            Me.ResponsiveProfile = profile
            Me.Mode = profile.Mode
            ' Dpi is floored at 0.64, stars at 12 px and stroke at 1 px, while padding, header and
            ' gap are only kept non-negative; NaN or infinite inputs fall back the same way.
            Me.Dpi = Math.Max(0.64F, PositiveOrDefault(profile.DpiScale, 1.0F))
            Me.PaddingPx = PositiveOrZero(paddingPx)
            Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
            Me.StarSizePx = Math.Max(12.0F, PositiveOrDefault(starSizePx, 12.0F))
            Me.StarGapPx = PositiveOrZero(starGapPx)
            Me.StarStrokePx = Math.Max(1.0F, PositiveOrDefault(starStrokePx, 1.0F))
            Me.ShowHeader = showHeader
            Me.ShowValueText = showValueText
        End Sub

        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile, maximum As Integer) As DRAVOLIORatingLayoutPlan
            If profile Is Nothing Then profile = DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds)
            Dim safeMaximum As Integer = DRAVOLIORatingPolicy.NormalizeMaximum(maximum)
            ' All four scales are floored at 0.64, so a tiny or zero factor from the profile
            ' cannot shrink the metrics below that.
            Dim scale As Single = Math.Max(0.64F, profile.DpiScale)
            Dim chromeScale As Single = Math.Max(0.64F, scale * profile.ChromeScale)
            Dim gapScale As Single = Math.Max(0.64F, scale * profile.GapScale)
            Dim contentScale As Single = Math.Max(0.64F, scale * profile.ContentScale)
            ' The header appears only outside Collapsed mode and when at least 52 DIP of height is
            ' available.
            Dim showHeader As Boolean = profile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed AndAlso
                                        profile.AvailableSizeDip.Height >= 52.0F
            Dim starGap As Single = RatingTokens.StarGapDip * gapScale
            Dim maxStarSize As Single = RatingTokens.StarSizeDip * contentScale
            ' Available width minus 28 scaled units of reserve and all the gaps is shared among
            ' the stars. Example: 200 px, gapScale 1, five stars, 4 px gap gives (200 - 28 - 16) /
            ' 5 = 31.2.
            Dim fittedStarSize As Single = (Math.Max(1.0F, profile.AvailableBoundsPx.Width - 28.0F * gapScale) -
                                            Math.Max(0, safeMaximum - 1) * starGap) / Math.Max(1, safeMaximum)
            ' The fitted size is capped by the token size and floored at 12 px, so many stars in a
            ' narrow area can overflow rather than shrink further.
            Dim starSize As Single = Math.Max(12.0F, Math.Min(maxStarSize, fittedStarSize))
            Return New DRAVOLIORatingLayoutPlan(
            profile:=profile,
            paddingPx:=RatingTokens.PaddingDip * gapScale,
            headerHeightPx:=If(showHeader, RatingTokens.HeaderHeightDip * chromeScale, 0.0F),
            starSizePx:=starSize,
            starGapPx:=starGap,
            starStrokePx:=RatingTokens.StarStrokeDip * chromeScale,
            showHeader:=showHeader,
            showValueText:=profile.Mode = DRAVOLIOResponsiveLayoutMode.Normal OrElse profile.Mode = DRAVOLIOResponsiveLayoutMode.Dense)
        End Function

        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            ' Zero counts as invalid here and takes the fallback, unlike PositiveOrZero, which
            ' keeps zero.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0 Then Return fallback
            Return value
        End Function

        Private Shared Function PositiveOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' These read-only auto-properties are set only in the private constructor, so a plan never
        ''' changes after Create returns it.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property StarSizePx As Single
        Friend ReadOnly Property StarGapPx As Single
        Friend ReadOnly Property StarStrokePx As Single
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowValueText As Boolean
    End Class

End Namespace
