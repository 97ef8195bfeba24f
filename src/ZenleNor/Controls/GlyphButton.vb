' Implements an icon-only button control that tracks hover, press, keyboard focus and enabled
' flags, folds them into one visual state for drawing, and raises Click. A primary mouse press
' inside the hit area requests focus and marks the button pressed. The release raises Click only
' if that press is still active, the pointer is still inside and the button is enabled. Enter or
' Space raise Click directly, and Escape clears pointer state. Every property setter and input
' handler only updates flags and calls InvalidateVisual, and Render derives the look from those
' flags through GlyphButtonInteractionPolicy. Render also caches its bounds so that hit testing
' has a fallback area.
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.Icons
Imports ZenleNor.Input
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Controls
    Friend NotInheritable Class GlyphButton
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type rather than per instance. Any exception from the resolver
        ''' therefore surfaces as a type initialization failure the first time the class is used.
        ''' </summary>
        Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(GlyphButton))

        Private ReadOnly _renderer As New GlyphButtonRenderer()

        Private _intent As GlyphButtonIntent = GlyphButtonIntent.Neutral
        Private _iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.None
        Private _iconStyle As DRAVOLIOIconStyle = DRAVOLIOIconStyle.Outline

        Private _isHovered As Boolean
        Private _isPressed As Boolean
        Private _isKeyboardFocused As Boolean
        Private _isEnabledEx As Boolean = True

        ''' <summary>
        ''' Stays Empty until a Render call with width and height above one pixel. HitTest uses it
        ''' when the layout hit bounds are degenerate.
        ''' </summary>
        Private _lastRenderBoundsPx As SKRect = SKRect.Empty

        Friend Event Click As EventHandler

        Friend Property Intent As GlyphButtonIntent
            Get
                Return _intent
            End Get
            Set(value As GlyphButtonIntent)
                ' An undefined value, such as an integer cast to the enum, becomes Neutral. The
                ' comparison runs after normalization, so an invalid value that maps to the
                ' current intent causes no repaint.
                Dim normalizedIntent As GlyphButtonIntent = GlyphButtonInteractionPolicy.NormalizeIntent(value)
                If _intent = normalizedIntent Then Return

                _intent = normalizedIntent
                InvalidateVisual()
            End Set
        End Property

        Friend Property IconKind As DRAVOLIOIconKind
            Get
                Return _iconKind
            End Get
            Set(value As DRAVOLIOIconKind)
                ' Same rule as Intent: undefined kinds become None, and the control repaints only
                ' on a real change.
                Dim normalizedIconKind As DRAVOLIOIconKind = GlyphButtonInteractionPolicy.NormalizeIconKind(value)
                If _iconKind = normalizedIconKind Then Return

                _iconKind = normalizedIconKind
                InvalidateVisual()
            End Set
        End Property

        Friend Property IconStyle As DRAVOLIOIconStyle
            Get
                Return _iconStyle
            End Get
            Set(value As DRAVOLIOIconStyle)
                ' Undefined styles fall back to Outline before the change check.
                Dim normalizedStyle As DRAVOLIOIconStyle = GlyphButtonInteractionPolicy.NormalizeIconStyle(value)
                If _iconStyle = normalizedStyle Then Return

                _iconStyle = normalizedStyle
                InvalidateVisual()
            End Set
        End Property

        Friend Property EnabledEx As Boolean
            Get
                Return _isEnabledEx
            End Get
            Set(value As Boolean)
                If _isEnabledEx = value Then Return

                _isEnabledEx = value

                ' Disabling drops hover and press so that re-enabling never shows a stale pressed
                ' look. The keyboard focus flag is left as it is.
                If Not _isEnabledEx Then
                    ClearInteractionState()
                End If

                InvalidateVisual()
            End Set
        End Property

        Friend ReadOnly Property IsHoveredEx As Boolean
            Get
                Return _isHovered
            End Get
        End Property

        Friend ReadOnly Property IsPressedEx As Boolean
            Get
                Return _isPressed
            End Get
        End Property

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return GlyphButtonInteractionPolicy.CanReceiveKeyboardFocus(_isEnabledEx)
        End Function

        Protected Overrides Sub OnGotKeyboardFocus()
            MyBase.OnGotKeyboardFocus()

            ' The base handler runs first either way. The guard only avoids a second repaint when
            ' focus is reported twice.
            If _isKeyboardFocused Then Return

            _isKeyboardFocused = True
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnLostKeyboardFocus()
            MyBase.OnLostKeyboardFocus()

            ' Losing focus also cancels a press in progress. A later mouse up then sees _isPressed
            ' as False and does not raise Click.
            If Not _isKeyboardFocused AndAlso Not _isPressed Then Return

            _isKeyboardFocused = False
            _isPressed = False
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Both layout queries run a full intrinsic measurement and keep one field of the result.
        ''' The requested intent comes from the base SizeIntent.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As ZenleNor.Layout.DRAVOLIOSizeContext, requestedIntent As ZenleNor.Layout.DRAVOLIOSize) As ZenleNor.Layout.DRAVOLIOSizeResult Implements ZenleNor.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As ZenleNor.Layout.DRAVOLIOSizeContext = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Only the Toolbar intent changes the desired size. Every other intent gets the same
            ' preferred size, and the minimum ignores intent entirely.
            Dim preferredSize As SkiaSharp.SKSize = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveGlyphButtonDesiredSize(_intent = GlyphButtonIntent.Toolbar)
            Dim minSize As SkiaSharp.SKSize = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveGlyphButtonMinimumSize()

            ' The maximum is unbounded in both axes. The touch hit overflow inset is derived from
            ' the preferred size and the context density, so it changes when either changes.
            Return ZenleNor.Layout.DRAVOLIOSizeResolver.FromMeasured(preferredSize, minSize, New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity), requestedIntent, resolvedContext, False, False, ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateGlyphButtonContentInset(), ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateGlyphButtonVisualOverflowInset(), ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(preferredSize, resolvedContext.Density), False)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As ZenleNor.Layout.DRAVOLIOSizeContext
            ' With no layout context, the default context from EnsureContext is used instead of
            ' failing.
            If context Is Nothing Then Return ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)

            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Bounds of one pixel or less skip drawing and leave the cached bounds untouched, so
            ' HitTest keeps the last drawable area.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1 OrElse pixelBounds.Height <= 1 Then
                Return
            End If

            _lastRenderBoundsPx = pixelBounds

            ' The state is recomputed from the flags on every frame. Handlers therefore only need
            ' to set flags and invalidate.
            Dim visualState As GlyphButtonVisualState = ResolveVisualState()
            _renderer.Draw(canvas, ctx, pixelBounds, visualState, 1.0F, _intent, _iconKind, _iconStyle, 2.0F)
        End Sub

        Protected Overrides Function HitTest(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If Not _isEnabledEx Then Return False

            ' Layout hit bounds take precedence, the last rendered bounds are the fallback, and
            ' otherwise nothing hits. Example: if GetPixelHitBounds yields 0 by 0 but the last
            ' render drew 32 by 32, that 32 by 32 rectangle is tested.
            Dim hitBoundsPx As SKRect = GetPixelHitBounds(ctx)
            If hitBoundsPx.Width <= 1 OrElse hitBoundsPx.Height <= 1 Then hitBoundsPx = _lastRenderBoundsPx

            If hitBoundsPx.Width <= 1 OrElse hitBoundsPx.Height <= 1 Then Return False

            Return hitBoundsPx.Contains(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            MyBase.OnMouseMove(ctx, ptPx)

            If Not _isEnabledEx Then Return

            ' Reuses HitTest, so degenerate bounds count as not hovered. Leaving the area while
            ' pressed clears the press, so releasing outside raises no Click.
            Dim hovered As Boolean = HitTest(ctx, ptPx)
            If hovered = _isHovered Then Return

            _isHovered = hovered
            If Not _isHovered Then _isPressed = False
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If Not _isEnabledEx Then Return False
            If Not IsPrimaryButton(button) Then Return False
            If Not HitTest(ctx, ptPx) Then Return False

            ' Returning True claims the press. Pressed and hovered are both set so the Pressed
            ' visual shows immediately.
            RequestFocus()

            _isPressed = True
            _isHovered = True
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If Not IsPrimaryButton(button) Then Return False

            ' Captured before _isPressed is cleared. Press inside then release inside raises Click
            ' and returns True. Press, drag out (OnMouseMove clears the press), then release
            ' returns False with no Click.
            Dim shouldActivate As Boolean = _isPressed
            Dim hovered As Boolean = _isEnabledEx AndAlso HitTest(ctx, ptPx)
            _isPressed = False
            _isHovered = hovered
            InvalidateVisual()

            If _isEnabledEx AndAlso shouldActivate AndAlso hovered Then
                Activate()
                Return True
            End If
            ' If a press is still active but the release misses the hit area, the event is still
            ' claimed as True without a Click.
            Return shouldActivate
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            MyBase.OnMouseLeave(ctx)

            ' Leave, cancel and host focus loss share the same reset. The guard skips the repaint
            ' when there is nothing to clear.
            If Not _isHovered AndAlso Not _isPressed Then Return

            ClearInteractionState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            MyBase.OnMouseCancel(ctx)

            If Not _isHovered AndAlso Not _isPressed Then Return

            ClearInteractionState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            MyBase.OnHostLostFocus(ctx)

            If Not _isHovered AndAlso Not _isPressed Then Return

            ClearInteractionState()
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As System.Windows.Forms.Keys) As Boolean
            ' A disabled button reports every key as unhandled.
            If Not GlyphButtonInteractionPolicy.CanActivate(_isEnabledEx) Then Return False

            ' Keyboard activation follows button convention: Return/Space activates the
            ' focused glyph button.
            If GlyphButtonInteractionPolicy.IsKeyboardActivationKey(keyCode) Then
                ' Pointer flags are cleared before Click is raised, so a handler that inspects
                ' IsPressedEx or IsHoveredEx sees a resting button.
                _isPressed = False
                _isHovered = False
                InvalidateVisual()
                Activate()
                Return True
            End If

            If GlyphButtonInteractionPolicy.IsKeyboardCancelKey(keyCode) Then
                ' Escape with nothing to cancel returns False, so the key is reported as
                ' unhandled.
                If Not _isPressed AndAlso Not _isHovered Then Return False

                _isPressed = False
                _isHovered = False
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Private Function ResolveVisualState() As GlyphButtonVisualState
            Return GlyphButtonInteractionPolicy.ResolveVisualState(_isEnabledEx, _isPressed, _isHovered, _isKeyboardFocused)
        End Function

        ''' <summary>
        ''' Mouse and keyboard paths both pass through this enabled check before Click is raised.
        ''' </summary>
        Private Sub Activate()
            If Not GlyphButtonInteractionPolicy.CanActivate(_isEnabledEx) Then Return

            RaiseEvent Click(Me, EventArgs.Empty)
        End Sub

        Private Sub ClearInteractionState()
            _isHovered = False
            _isPressed = False
        End Sub

        Private Shared Function IsPrimaryButton(button As Integer) As Boolean
            ' Only these two exact values count as primary. Any other button value makes
            ' OnMouseDown and OnMouseUp return False.
            Return button = 0 OrElse button = &H100000
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ' A failure while disposing the renderer is swallowed so that the base Dispose
                ' still runs.
                Try
                    _renderer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Buttons\GlyphButton\GlyphButton.vb", 358)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' These fluent helpers forward to the base SetSize and return the same instance for
        ''' chaining during construction.
        ''' </summary>
        Friend Function WithSize(requestedSize As DRAVOLIOSize) As GlyphButton
            MyBase.SetSize(requestedSize)
            Return Me
        End Function

        Friend Function WithDefaultSize() As GlyphButton
            MyBase.SetSize(DRAVOLIOSize.Default)
            Return Me
        End Function

        Friend Function WithCompactSize() As GlyphButton
            MyBase.SetSize(DRAVOLIOSize.Compact)
            Return Me
        End Function

        Friend Function WithLargeSize() As GlyphButton
            MyBase.SetSize(DRAVOLIOSize.Large)
            Return Me
        End Function

        Friend Function WithFillWidthSize() As GlyphButton
            MyBase.SetSize(DRAVOLIOSize.FillWidth)
            Return Me
        End Function

        Friend Function WithHugContentSize() As GlyphButton
            MyBase.SetSize(DRAVOLIOSize.HugContent)
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Holds stateless shared rules used by GlyphButton. The private constructor prevents
    ''' instances.
    ''' </summary>
    Friend NotInheritable Class GlyphButtonInteractionPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Enum.IsDefined rejects values outside the declared members. Each Normalize method maps
        ''' those values to a fixed fallback instead of throwing.
        ''' </summary>
        Friend Shared Function NormalizeIntent(value As GlyphButtonIntent) As GlyphButtonIntent
            If [Enum].IsDefined(GetType(GlyphButtonIntent), value) Then Return value
            Return GlyphButtonIntent.Neutral
        End Function

        Friend Shared Function NormalizeIconKind(value As DRAVOLIOIconKind) As DRAVOLIOIconKind
            If [Enum].IsDefined(GetType(DRAVOLIOIconKind), value) Then Return value
            Return DRAVOLIOIconKind.None
        End Function

        Friend Shared Function NormalizeIconStyle(value As DRAVOLIOIconStyle) As DRAVOLIOIconStyle
            If [Enum].IsDefined(GetType(DRAVOLIOIconStyle), value) Then Return value
            Return DRAVOLIOIconStyle.Outline
        End Function

        ''' <summary>
        ''' Focus eligibility and activation both reduce to the enabled flag, which keeps those
        ''' decisions in one place.
        ''' </summary>
        Friend Shared Function CanReceiveKeyboardFocus(isEnabled As Boolean) As Boolean
            Return isEnabled
        End Function

        Friend Shared Function CanActivate(isEnabled As Boolean) As Boolean
            Return isEnabled
        End Function

        Friend Shared Function IsKeyboardActivationKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Enter OrElse keyCode = Keys.Space
        End Function

        Friend Shared Function IsKeyboardCancelKey(keyCode As Keys) As Boolean
            Return keyCode = Keys.Escape
        End Function

        ''' <summary>
        ''' Priority is Disabled, then Pressed, then Hover, then Focused, then Normal. Example:
        ''' enabled, hovered and focused resolves to Hover, and focus shows only once the pointer
        ''' leaves.
        ''' </summary>
        Friend Shared Function ResolveVisualState(isEnabled As Boolean, isPressed As Boolean, isHovered As Boolean, isKeyboardFocused As Boolean) As GlyphButtonVisualState
            If Not isEnabled Then Return GlyphButtonVisualState.Disabled
            If isPressed Then Return GlyphButtonVisualState.Pressed
            If isHovered Then Return GlyphButtonVisualState.Hover
            If isKeyboardFocused Then Return GlyphButtonVisualState.Focused
            Return GlyphButtonVisualState.Normal
        End Function
    End Class
End Namespace
