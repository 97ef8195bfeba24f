' Implements a clickable button control: a separate renderer draws it, and an interaction
' controller advances its pointer, keyboard and focus state. Each property setter normalizes its
' value through DRAVOLIOButtonActivationPolicy and does nothing when the value is unchanged.
' Otherwise it raises its own change event and invalidates the visual, and also the layout slot
' where measured size can change. Input handlers pass the current _state and the computed enabled
' flag to the controller, adopt the returned state through ApplyResult, and call PerformClick when
' the result is a click, which runs Command and then raises Click. Layout methods measure the
' effective text and the icon presence, clamp the result with the min and preferred hints, and
' report desired and minimum sizes, while the With and As methods set the same properties and
' return the instance for chaining.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Components
Imports ZenleNor.Composition
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Controls
    ''' <summary>
    ''' DRAVOLIOButton stays surface free, state driven and intentionally thin.
    ''' DRAVOLIOButton supports optional start/end icons supplied by host callbacks.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOButton
        Inherits DRAVOLIOControlBase
        Implements IMASTooltipProvider, IMASLayoutParticipant, IMASIntrinsicSizeContract, IMASLayoutSemanticBoundsProvider

        ''' <summary>
        ''' Owned by this control and disposed in Dispose; Render hands it a spec, a state, the
        ''' contract and the icon callbacks on every paint.
        ''' </summary>
        Private ReadOnly _renderer As New DRAVOLIOButtonRenderer()
        ''' <summary>
        ''' Returns a result holding the next state, an invalidate flag and a click flag for each
        ''' event it is given; this control keeps that state in _state, not the controller.
        ''' </summary>
        Private ReadOnly _interactionController As New DRAVOLIOButtonInteractionController()
        ''' <summary>
        ''' Resolved during construction for this exact type. The contract goes to the renderer and
        ''' to the keyboard and pointer focus checks.
        ''' </summary>
        Private ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton))

        ''' <summary>
        ''' Replaced as a whole by ApplyResult after every controller call; the only field this
        ''' class writes directly is IsEnabled, and only on a local copy taken in Render.
        ''' </summary>
        Private _state As DRAVOLIOButtonState = DRAVOLIOButtonState.CreateDefault(True)
        Private _text As String = String.Empty
        ''' <summary>
        ''' Used in place of _text only while busy and only when it is non-empty.
        ''' </summary>
        Private _busyText As String = String.Empty
        Private _tooltip As String = String.Empty
        Private _intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default
        Private _personality As DRAVOLIOButtonPersonality = DRAVOLIOButtonPersonality.DRAVOLIO
        Private _isDefaultButton As Boolean = False
        Private _isSelected As Boolean = False
        Private _isBusy As Boolean = False
        ''' <summary>
        ''' Feeds both CanActivate and CanRenderAsEnabled through the activation policy, together
        ''' with _isBusy.
        ''' </summary>
        Private _disableWhileBusy As Boolean = True
        ''' <summary>
        ''' Runs inside PerformClick before the Click event; any exception it throws is swallowed
        ''' there, so Click still fires.
        ''' </summary>
        Private _command As Action(Of DRAVOLIOButton) = Nothing
        ''' <summary>
        ''' Host drawing callback that receives the canvas, the icon rect, a Single and a color.
        ''' Render passes it again as the emphasis callback whenever _drawIconEmphasis is Nothing.
        ''' </summary>
        Private _drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing
        Private _drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing
        Private _iconPlacement As DRAVOLIOButtonIconPlacement = DRAVOLIOButtonIconPlacement.Left
        ''' <summary>
        ''' Size hints are stored after NormalizeExtent. The min values also act as a floor on the
        ''' width and height in SetBounds, and all four feed measurement.
        ''' </summary>
        Private _minWidth As Single = 0.0F
        Private _minHeight As Single = 0.0F
        Private _preferredWidth As Single = 0.0F
        Private _preferredHeight As Single = 0.0F

        ''' <summary>
        ''' Raised by PerformClick after Command. If one handler throws, the handlers after it in
        ''' the list do not run, and the exception is swallowed.
        ''' </summary>
        Public Event Click As EventHandler
        Public Event IntentChanged As EventHandler
        Public Event PersonalityChanged As EventHandler
        Public Event DefaultButtonChanged As EventHandler
        Public Event SelectedChanged As EventHandler
        Public Event CommandChanged As EventHandler
        Public Event BusyChanged As EventHandler
        Public Event TooltipChanged As EventHandler
        Public Event IconChanged As EventHandler
        Public Event SizeHintsChanged As EventHandler

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Goes through the Text setter, so the value is normalized and TextChanged and
        ''' invalidation happen as for any other assignment.
        ''' </summary>
        Public Sub New(text As String)
            Me.New()
            Me.Text = text
        End Sub

        ''' <summary>
        ''' Passing Nothing keeps the empty default text and raises no change; any non-null string
        ''' goes through the Text setter.
        ''' </summary>
        Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOButton
            Dim button As New DRAVOLIOButton()
            If text IsNot Nothing Then
                button.Text = text
            End If
            Return button
        End Function

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                ' Comparison runs against the normalized value, so an input that normalizes to the
                ' current text raises nothing and invalidates nothing.
                Dim normalized As String = DRAVOLIOButtonActivationPolicy.NormalizeText(value)
                If Not String.Equals(_text, normalized, StringComparison.Ordinal) Then
                    ' Must be evaluated before _text is overwritten, because the policy compares
                    ' the old and new strings to decide whether measured size can change.
                    Dim requiresLayoutInvalidation As Boolean =
                        DRAVOLIOButtonActivationPolicy.RequiresLayoutInvalidation(_text, normalized)
                    _text = normalized
                    ' Raised before any invalidation, so handlers already read the new Text.
                    RaiseTextChanged()
                    If requiresLayoutInvalidation Then
                        InvalidateLayoutSlotInternal()
                    End If
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property BusyText As String
            Get
                Return _busyText
            End Get
            Set(value As String)
                ' Same normalize, compare and invalidate sequence as Text, applied to the busy
                ' label.
                Dim normalized As String = DRAVOLIOButtonActivationPolicy.NormalizeText(value)
                If Not String.Equals(_busyText, normalized, StringComparison.Ordinal) Then
                    Dim requiresLayoutInvalidation As Boolean =
                        DRAVOLIOButtonActivationPolicy.RequiresLayoutInvalidation(_busyText, normalized)
                    _busyText = normalized
                    ' Shares TextChanged with Text. The layout check runs whether or not the
                    ' button is currently busy, even though the busy text only shows while busy.
                    RaiseTextChanged()
                    If requiresLayoutInvalidation Then
                        InvalidateLayoutSlotInternal()
                    End If
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public ReadOnly Property EffectiveText As String
            Get
                ' Example: busy with _busyText "Saving" returns "Saving"; busy with an empty
                ' _busyText, or not busy at all, returns _text. Rendering and measurement call the
                ' policy's EffectiveText instead of this property.
                Return If(_isBusy AndAlso Not String.IsNullOrEmpty(_busyText), _busyText, _text)
            End Get
        End Property

        Public Property Tooltip As String Implements IMASTooltipProvider.Tooltip
            Get
                Return _tooltip
            End Get
            Set(value As String)
                ' A tooltip change raises only TooltipChanged and never invalidates, since neither
                ' BuildButtonSpec nor Render reads _tooltip.
                Dim normalized As String = DRAVOLIOButtonActivationPolicy.NormalizeTooltip(value)
                If Not String.Equals(_tooltip, normalized, StringComparison.Ordinal) Then
                    _tooltip = normalized
                    RaiseEvent TooltipChanged(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        Public Property Personality As DRAVOLIOButtonPersonality
            Get
                Return _personality
            End Get
            Set(value As DRAVOLIOButtonPersonality)
                ' Normalized before the comparison, so a value that normalizes to the current
                ' personality raises no event.
                value = NormalizePersonality(value)
                If _personality <> value Then
                    _personality = value
                    RaiseEvent PersonalityChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property Intent As DRAVOLIOButtonIntent
            Get
                Return _intent
            End Get
            Set(value As DRAVOLIOButtonIntent)
                ' Same as Personality: the comparison uses the normalized intent, and only a real
                ' change raises IntentChanged and repaints.
                value = NormalizeIntent(value)
                If _intent <> value Then
                    _intent = value
                    RaiseEvent IntentChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property IsDefaultButton As Boolean
            Get
                Return _isDefaultButton
            End Get
            Set(value As Boolean)
                If _isDefaultButton <> value Then
                    _isDefaultButton = value
                    RaiseEvent DefaultButtonChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Bracketed because Default is a Visual Basic keyword; it routes through IsDefaultButton,
        ''' so the event and repaint happen in one place.
        ''' </summary>
        Public Property [Default] As Boolean
            Get
                Return IsDefaultButton
            End Get
            Set(value As Boolean)
                IsDefaultButton = value
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                If _isSelected <> value Then
                    _isSelected = value
                    RaiseEvent SelectedChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property IsBusy As Boolean
            Get
                Return _isBusy
            End Get
            Set(value As Boolean)
                If _isBusy <> value Then
                    ' Order matters: the event fires first, then the controller learns the new
                    ' enabled flag, then layout and visual are invalidated for the new state and
                    ' text.
                    _isBusy = value
                    RaiseEvent BusyChanged(Me, EventArgs.Empty)
                    ' Busy can change what CanRenderAsEnabled returns without Enabled changing, so
                    ' the controller is asked to update _state before the repaint.
                    SyncInteractionEnabledState()
                    ' EffectiveText can switch between _text and _busyText here, which can change
                    ' measured width, so the layout slot is invalidated every time.
                    InvalidateLayoutSlotInternal()
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property DisableWhileBusy As Boolean
            Get
                Return _disableWhileBusy
            End Get
            Set(value As Boolean)
                If _disableWhileBusy <> value Then
                    _disableWhileBusy = value
                    ' Only the enabled computation depends on this flag, so the controller is
                    ' resynced and a repaint queued, but no event fires and layout is left alone.
                    SyncInteractionEnabledState()
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property IconPlacement As DRAVOLIOButtonIconPlacement
            Get
                Return _iconPlacement
            End Get
            Set(value As DRAVOLIOButtonIconPlacement)
                ' A placement change reuses IconChanged and invalidates layout, because placement
                ' feeds ResolveIntrinsicDesiredSize.
                value = NormalizeIconPlacement(value)
                If _iconPlacement <> value Then
                    _iconPlacement = value
                    RaiseEvent IconChanged(Me, EventArgs.Empty)
                    InvalidateLayoutSlotInternal()
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public ReadOnly Property HasIcon As Boolean
            Get
                ' True when either callback is set, even if only the emphasis callback exists.
                Return _drawIcon IsNot Nothing OrElse _drawIconEmphasis IsNot Nothing
            End Get
        End Property

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property MinWidth As Single
            Get
                Return _minWidth
            End Get
            Set(value As Single)
                Dim normalized As Single = NormalizeExtent(value)
                ' Differences under 0.001 count as equal to absorb float noise; for example, going
                ' from 10.0 to 10.0005 raises nothing. These setters do not call
                ' InvalidateLayoutSlotInternal; the change is signaled through SizeHintsChanged.
                If Not (Math.Abs(_minWidth - normalized) < 0.001F) Then
                    _minWidth = normalized
                    RaiseEvent SizeHintsChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If
            End Set
        End Property

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property MinHeight As Single
            Get
                Return _minHeight
            End Get
            Set(value As Single)
                Dim normalized As Single = NormalizeExtent(value)
                ' Same tolerance rule as MinWidth; the new value also becomes the height floor in
                ' SetBounds.
                If Not (Math.Abs(_minHeight - normalized) < 0.001F) Then
                    _minHeight = normalized
                    RaiseEvent SizeHintsChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If
            End Set
        End Property

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property PreferredWidth As Single
            Get
                Return _preferredWidth
            End Get
            Set(value As Single)
                Dim normalized As Single = NormalizeExtent(value)
                ' Same tolerance rule; this hint goes to GetPreferredSize and
                ' ResolveIntrinsicDesiredSize.
                If Not (Math.Abs(_preferredWidth - normalized) < 0.001F) Then
                    _preferredWidth = normalized
                    RaiseEvent SizeHintsChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If
            End Set
        End Property

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property PreferredHeight As Single
            Get
                Return _preferredHeight
            End Get
            Set(value As Single)
                Dim normalized As Single = NormalizeExtent(value)
                ' Same tolerance rule as PreferredWidth, applied to height.
                If Not (Math.Abs(_preferredHeight - normalized) < 0.001F) Then
                    _preferredHeight = normalized
                    RaiseEvent SizeHintsChanged(Me, EventArgs.Empty)
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property Command As Action(Of DRAVOLIOButton)
            Get
                Return _command
            End Get
            Set(value As Action(Of DRAVOLIOButton))
                ' Compared by reference: a new delegate built from the same method is a different
                ' object, so it still raises CommandChanged. Nothing is repainted because the
                ' command is not drawn.
                If Not ReferenceEquals(_command, value) Then
                    _command = value
                    RaiseEvent CommandChanged(Me, EventArgs.Empty)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Shared click path for mouse up, Enter or Space, and host calls. Command and Click each
        ''' run in their own Try block, so a failure in one does not prevent the other or the final
        ''' repaint.
        ''' </summary>
        Public Sub PerformClick()
            ' Programmatic clicks pass the same gate as input. The activation policy decides from
            ' Enabled, Visible, busy and DisableWhileBusy, and a refused click returns without any
            ' callback or repaint.
            If Not CanActivate() Then
                Return
            End If

            If _command IsNot Nothing Then
                Try
                    _command(Me)
                Catch ex As Exception
                    ' Reported as diagnostic-only and not rethrown, so execution continues to the
                    ' Click event.
                    DRAVOLIOExceptionSilencer.SwallowBoundary(
                        ex,
                        "DRAVOLIOButton.Command",
                        DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                        "PerformClick",
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Buttons\DRAVOLIOButton\Control\DRAVOLIOButton.Api.vb",
                        286)
                End Try
            End If

            Try
                RaiseEvent Click(Me, EventArgs.Empty)
            Catch ex As Exception
                ' Same boundary handling as for Command; this is the last step before the repaint.
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOButton.Click",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "PerformClick",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Buttons\DRAVOLIOButton\Control\DRAVOLIOButton.Api.vb",
                    293)
            End Try

            ' Repaints after both callbacks, so the control redraws even when neither of them
            ' changed a property.
            InvalidateVisual()
        End Sub

        Public Function CanActivate() As Boolean
            ' Unlike CanRenderAsEnabled, this check also takes Visible, so a hidden button can
            ' look enabled yet refuse activation.
            Return DRAVOLIOButtonActivationPolicy.CanActivate(Enabled, Visible, _isBusy, _disableWhileBusy)
        End Function

        Public Sub SelectButton()
            IsSelected = True
        End Sub

        Public Sub DeselectButton()
            IsSelected = False
        End Sub

        ''' <summary>
        ''' BusyText is set before IsBusy, so BusyChanged handlers and the layout pass already see
        ''' the new label. Passing Nothing keeps the previous busy text, while an empty string
        ''' replaces it.
        ''' </summary>
        Public Sub SetBusy(Optional value As Boolean = True, Optional busyText As String = Nothing)
            If busyText IsNot Nothing Then
                Me.BusyText = busyText
            End If
            IsBusy = value
        End Sub

        Public Sub ClearBusy()
            ' Leaves BusyText as it is, so the next SetBusy without a label reuses it.
            IsBusy = False
        End Sub

        Friend Sub SetBounds(bounds As SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        ''' <summary>
        ''' Example: SetBounds(5, 5, 40, 20) with a 64 min width, and values that normalization
        ''' leaves unchanged, yields the rect 5,5 to 69,25. The requested width is raised to the
        ''' hint and the position is kept.
        ''' </summary>
        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            Dim left As Single = NormalizeCoordinate(x)
            Dim top As Single = NormalizeCoordinate(y)
            Dim safeWidth As Single = Math.Max(NormalizeExtent(width), _minWidth)
            Dim safeHeight As Single = Math.Max(NormalizeExtent(height), _minHeight)
            ' The width and height never fall below the min hints, so a parent offering a smaller
            ' slot still gets a larger local rect.
            SetLocalLayoutBoundsInternal(New SKRect(left, top, left + safeWidth, top + safeHeight))
        End Sub

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function GetPreferredSize(Optional fallbackWidth As Single = 0.0F, Optional fallbackHeight As Single = 0.0F) As SKSize
            ' Combines only the hints and the caller's fallbacks; no text is measured here, unlike
            ' GetPreferredLayoutSize.
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveButtonPreferredSize(
                _preferredWidth,
                _preferredHeight,
                fallbackWidth,
                fallbackHeight,
                _minWidth,
                _minHeight)
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            ' SizeIntent comes from the base class and is set through SetSize, for example by
            ' WithSize.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' The explicit interface members forward to the Friend methods, so interface callers and
        ''' in-assembly callers share one measurement path.
        ''' </summary>
        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            ' Measures the same way as the preferred size and returns MinSize, which depends only
            ' on the min hints.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            ' The context is normalized first, because its Density is read below and the measure
            ' gateway reads its IntegrationContext.
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Reflects the current effective text, the icon presence and placement, and the hints.
            Dim desiredSize As SKSize = ResolveIntrinsicDesiredSize(resolvedContext)
            Dim minSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveButtonMinimumSize(_minWidth, _minHeight)
            ' Derived from the desired size and density, so the touch area can extend past the
            ' drawn rect of a small button.
            Dim touchOverflow As DRAVOLIOLayoutInset =
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(desiredSize, resolvedContext.Density)
            Dim contentInset As DRAVOLIOLayoutInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateButtonContentInset()

            ' Unbounded maximum size; the trailing flags and insets are passed as fixed values for
            ' every button.
            Return DRAVOLIOSizeResolver.FromMeasured(
                desiredSize,
                minSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                resolvedContext,
                False,
                False,
                contentInset,
                DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                touchOverflow,
                False)
        End Function

        Private Function IMASIntrinsicSizeContract_MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
            Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureIntrinsicSize(context, intent)
        End Function

        Friend Function ResolveLayoutSemanticBounds(outerBounds As SKRect, sizeResult As DRAVOLIOSizeResult, defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds
            ' Ignores outerBounds and sizeResult; the semantic bounds depend only on the default
            ' slot.
            Return DRAVOLIOLayoutSemanticBoundsPolicy.ForInteractiveControlSurface(defaultSlot)
        End Function

        Private Function IMASLayoutSemanticBoundsProvider_ResolveLayoutSemanticBounds(outerBounds As SKRect, sizeResult As DRAVOLIOSizeResult, defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds _
            Implements IMASLayoutSemanticBoundsProvider.ResolveLayoutSemanticBounds
            Return ResolveLayoutSemanticBounds(outerBounds, sizeResult, defaultSlot)
        End Function

        ''' <summary>
        ''' Always raises IconChanged and invalidates layout and visual, even when the same
        ''' callbacks are set again. Passing Nothing for both clears the icon, but unlike ClearIcon
        ''' it still raises the event.
        ''' </summary>
        Public Sub SetIcon(drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor), Optional drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing)
            _drawIcon = drawIcon
            _drawIconEmphasis = drawIconEmphasis
            RaiseEvent IconChanged(Me, EventArgs.Empty)
            InvalidateLayoutSlotInternal()
            InvalidateVisual()
        End Sub

        Public Sub ClearIcon()
            ' Does nothing when no icon is set, so repeated calls raise no events.
            If _drawIcon IsNot Nothing OrElse _drawIconEmphasis IsNot Nothing Then
                _drawIcon = Nothing
                _drawIconEmphasis = Nothing
                RaiseEvent IconChanged(Me, EventArgs.Empty)
                InvalidateLayoutSlotInternal()
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Fluent form of SetBounds with the same minimum clamping.
        ''' </summary>
        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOButton
            SetBounds(bounds)
            Return Me
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOButton
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOButton
            ' Me.Text is qualified to tell the property apart from the parameter of the same name
            ' in neighbouring methods.
            Me.Text = value
            Return Me
        End Function

        Public Function WithBusyText(value As String) As DRAVOLIOButton
            BusyText = value
            Return Me
        End Function

        Public Function WithTooltip(value As String) As DRAVOLIOButton
            Tooltip = value
            Return Me
        End Function

        Public Function WithIntent(value As DRAVOLIOButtonIntent) As DRAVOLIOButton
            Intent = value
            Return Me
        End Function

        Public Function WithPersonality(value As DRAVOLIOButtonPersonality) As DRAVOLIOButton
            Personality = value
            Return Me
        End Function

        Public Function WithDefaultButton(Optional value As Boolean = True) As DRAVOLIOButton
            IsDefaultButton = value
            Return Me
        End Function

        Public Function WithSelected(Optional value As Boolean = True) As DRAVOLIOButton
            IsSelected = value
            Return Me
        End Function

        Public Function WithBusy(Optional value As Boolean = True, Optional busyText As String = Nothing) As DRAVOLIOButton
            ' Same ordering rules as SetBusy: the busy label is applied before the flag.
            SetBusy(value, busyText)
            Return Me
        End Function

        Public Function WithDisableWhileBusy(Optional value As Boolean = True) As DRAVOLIOButton
            DisableWhileBusy = value
            Return Me
        End Function

        Public Function WithCommand(action As Action(Of DRAVOLIOButton)) As DRAVOLIOButton
            Command = action
            Return Me
        End Function

        Public Function WithIcon(drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
                                 Optional drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing) As DRAVOLIOButton
            SetIcon(drawIcon, drawIconEmphasis)
            Return Me
        End Function

        Public Function WithIconPlacement(value As DRAVOLIOButtonIconPlacement) As DRAVOLIOButton
            IconPlacement = value
            Return Me
        End Function

        Public Function WithoutIcon() As DRAVOLIOButton
            ClearIcon()
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function WithMinSize(width As Single, height As Single) As DRAVOLIOButton
            ' Each call can raise SizeHintsChanged up to twice, once per axis that changes beyond
            ' the tolerance.
            MinWidth = width
            MinHeight = height
            Return Me
        End Function

        <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Function WithPreferredSize(width As Single, height As Single) As DRAVOLIOButton
            PreferredWidth = width
            PreferredHeight = height
            Return Me
        End Function

        Friend Function OnClick(action As Action) As DRAVOLIOButton
            If action Is Nothing Then
                Return Me
            End If

            ' Each call adds a separate handler around the action, so registering the same action
            ' twice runs it twice per click. A Nothing action is ignored.
            AddHandler Click, Sub(sender, e) action()
            Return Me
        End Function

        Friend Function OnClick(action As Action(Of DRAVOLIOButton)) As DRAVOLIOButton
            If action Is Nothing Then
                Return Me
            End If

            ' Passes this button to the action rather than the event's sender argument.
            AddHandler Click, Sub(sender, e) action(Me)
            Return Me
        End Function

        Public Function AsPrimary() As DRAVOLIOButton
            ' The As shortcuts assign through the property setters, so normalization, change
            ' events and repaints behave as with direct assignment.
            Intent = DRAVOLIOButtonIntent.Primary
            Return Me
        End Function

        Public Function AsDefault() As DRAVOLIOButton
            Intent = DRAVOLIOButtonIntent.Default
            Return Me
        End Function

        Public Function AsSubtle() As DRAVOLIOButton
            Intent = DRAVOLIOButtonIntent.Subtle
            Return Me
        End Function

        Public Function AsDanger() As DRAVOLIOButton
            Intent = DRAVOLIOButtonIntent.Danger
            Return Me
        End Function

        Public Function AsDRAVOLIO() As DRAVOLIOButton
            Personality = DRAVOLIOButtonPersonality.DRAVOLIO
            Return Me
        End Function

        Public Function AsTal() As DRAVOLIOButton
            Personality = DRAVOLIOButtonPersonality.Tal
            Return Me
        End Function

        Public Function AsDefaultAction() As DRAVOLIOButton
            IsDefaultButton = True
            Return Me
        End Function

        Public Function AsSelected() As DRAVOLIOButton
            IsSelected = True
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOButton
            ' SetSize comes from the base class; the stored intent is what GetPreferredLayoutSize
            ' and GetMinLayoutSize pass to MeasureIntrinsicSize.
            SetSize(sizeIntent)
            Return Me
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Without a canvas, a context or a non-empty area there is nothing to draw into.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.IsEmpty Then
                Return
            End If

            ' Rects of one pixel or less in either dimension are skipped.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            ' The DPI goes through SafeDpi and the rect is snapped to half pixels before either
            ' reaches the renderer.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim snapped As SKRect = PixelSnap.SnapRectHalf(pixelBounds)
            ' Busy must not change activation by itself. The interaction controller evaluates the specialized
            ' enabled state, while DisableWhileBusy remains an explicit intent configured by the host.
            Dim renderState As DRAVOLIOButtonState = _state
            renderState.IsEnabled = CanRenderAsEnabled()
            ' The spec is rebuilt on every paint; the emphasis callback falls back to _drawIcon
            ' when none was supplied.
            _renderer.RenderSingle(canvas, ctx, snapped, dpi, BuildButtonSpec(), renderState, _contract, _drawIcon, If(_drawIconEmphasis, _drawIcon), _iconPlacement)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            ' Hover means the point passes HitTest; the controller decides whether the resulting
            ' state change needs a repaint.
            Dim isHover As Boolean = HitTest(ctx, ptPx)
            Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleMouseMove(_state, CanRenderAsEnabled(), isHover)
            ApplyResult(result)
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Any other button value returns False before the controller or _state is touched.
            If button <> 1048576 Then
                Return False
            End If

            Dim isInside As Boolean = HitTest(ctx, ptPx)
            Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleMouseDown(_state, CanRenderAsEnabled(), isInside)
            ' Focus is requested only for a press that lands inside while activation is allowed;
            ' the return value reports the same condition.
            If isInside AndAlso CanActivate() Then
                RequestFocus()
            End If
            ApplyResult(result)
            Return isInside AndAlso CanActivate()
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> 1048576 Then
                Return False
            End If

            Dim isInside As Boolean = HitTest(ctx, ptPx)
            ' The controller decides from its state and isInside whether the release counts as a
            ' click. ApplyResult runs before PerformClick, so Click handlers see the released
            ' state.
            Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleMouseUp(_state, CanRenderAsEnabled(), isInside)
            ApplyResult(result)
            If result.IsClick Then
                PerformClick()
            End If

            ' Reports the event as handled when it produced a click or a visual change.
            Return result.IsClick OrElse result.ShouldInvalidate
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' Leaving is handled as a move to a point outside, with hover False.
            Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleMouseMove(_state, CanRenderAsEnabled(), False)
            ApplyResult(result)
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ' The controller gets only the current state, so cancelling does not depend on the
            ' enabled flag.
            Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleCancel(_state)
            ApplyResult(result)
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            ' Focus loss at host level resets interaction through the controller, in the same way
            ' as OnMouseCancel.
            Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleHostLostFocus(_state)
            ApplyResult(result)
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            Select Case keyCode
                ' CanActivate is checked before focus is taken, so a refused key neither grabs
                ' focus nor changes state. After that the key counts as handled even when the
                ' controller reports no click.
                Case Keys.Enter, Keys.Space
                    If Not CanActivate() Then
                        Return False
                    End If

                    RequestFocus()
                    Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleKeyboardActivate(_state, CanRenderAsEnabled())
                    ApplyResult(result)
                    If result.IsClick Then
                        PerformClick()
                    End If
                    Return True

                ' Escape is always handled, even when nothing is pressed.
                Case Keys.Escape
                    Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleCancel(_state)
                    ApplyResult(result)
                    Return True
            End Select

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' Focus is possible only when visible, rendered as enabled and allowed by the resolved
            ' contract; the pointer check has the same shape with its own contract query.
            Return Visible AndAlso
                   CanRenderAsEnabled() AndAlso
                   DRAVOLIOFocusResolver.CanReceiveKeyboardFocus(_contract)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return Visible AndAlso
                   CanRenderAsEnabled() AndAlso
                   DRAVOLIOFocusResolver.CanReceivePointerFocus(_contract)
        End Function

        Protected Overrides Sub OnGotKeyboardFocus()
            ' Applies the controller's focus result; the keyboard and mouse handlers read the
            ' resulting state.
            Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleFocus(_state)
            ApplyResult(result)
        End Sub

        Protected Overrides Sub OnLostKeyboardFocus()
            Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleBlur(_state)
            ApplyResult(result)
        End Sub

        Protected Overrides Sub OnEnabledChanged()
            ' Uses the combined enabled flag, not Enabled alone, so busy with DisableWhileBusy
            ' still counts as not enabled.
            Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleEnabledChanged(_state, CanRenderAsEnabled())
            ApplyResult(result)
        End Sub

        Private Sub ApplyResult(result As DRAVOLIOButtonInteractionResult)
            ' The state is stored even when no repaint is requested, so later events start from
            ' it.
            _state = result.State
            If result.ShouldInvalidate Then
                InvalidateVisual()
            End If
        End Sub

        Private Function CanRenderAsEnabled() As Boolean
            ' Takes Enabled, busy and DisableWhileBusy but not Visible; Render, the focus checks
            ' and every controller call use this flag.
            Return DRAVOLIOButtonActivationPolicy.CanRenderAsEnabled(Enabled, _isBusy, _disableWhileBusy)
        End Function

        Private Sub SyncInteractionEnabledState()
            ' Same controller call as OnEnabledChanged, used when a busy setting changes the
            ' combined flag while Enabled itself stays the same.
            Dim result As DRAVOLIOButtonInteractionResult = _interactionController.HandleEnabledChanged(_state, CanRenderAsEnabled())
            ApplyResult(result)
        End Sub

        Private Function BuildButtonSpec() As DRAVOLIOButtonSpec
            ' The intent and personality are normalized again here, and the text comes from the
            ' policy, which measurement also uses.
            Return New DRAVOLIOButtonSpec(
                DRAVOLIOButtonActivationPolicy.EffectiveText(_text, _busyText, _isBusy),
                DRAVOLIOButtonActivationPolicy.NormalizePersonality(_personality),
                DRAVOLIOButtonActivationPolicy.NormalizeIntent(_intent),
                _isDefaultButton,
                _isSelected,
                CanRenderAsEnabled())
        End Function

        Private Function ToLocalPoint(ctx As JalriRexContext, surfacePoint As SKPoint) As SKPoint
            Dim pixelBounds As SKRect = GetPixelBounds(ctx)
            Return New SKPoint(surfacePoint.X - pixelBounds.Left, surfacePoint.Y - pixelBounds.Top)
        End Function

        Private Function GetLocalPixelBounds(ctx As JalriRexContext) As SKRect
            Dim pixelBounds As SKRect = GetPixelBounds(ctx)
            Return New SKRect(0.0F, 0.0F, pixelBounds.Width, pixelBounds.Height)
        End Function

        Private Function ResolveIntrinsicDesiredSize(context As DRAVOLIOSizeContext) As SKSize
            ' Measures the effective text in the button text style with unbounded width, so the
            ' desired width follows the whole label.
            Dim measuredText As DRAVOLIOTextMeasureResult =
                DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context.IntegrationContext,
                    DRAVOLIOButtonActivationPolicy.EffectiveText(_text, _busyText, _isBusy),
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
                    Single.PositiveInfinity,
                    False)
            ' Derived from the same effective text, so an empty label with an icon is sized for
            ' the icon alone.
            Dim hasText As Boolean = Not String.IsNullOrEmpty(DRAVOLIOButtonActivationPolicy.EffectiveText(_text, _busyText, _isBusy))
            Dim iconStart As Boolean = _iconPlacement = DRAVOLIOButtonIconPlacement.Left OrElse
                _iconPlacement = DRAVOLIOButtonIconPlacement.Right
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveButtonDesiredSize(
                measuredText.Size,
                hasText,
                HasIcon,
                iconStart,
                _preferredWidth,
                _preferredHeight,
                _minWidth,
                _minHeight)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' Without a measure context, measurement uses unbounded space, default density, 1.0F
            ' and no render context.
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(
                    New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                    DRAVOLIOControlDensity.Default,
                    1.0F,
                    CType(Nothing, JalriRexContext))
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Thin wrappers that keep every normalization rule in DRAVOLIOButtonActivationPolicy.
        ''' </summary>
        Private Shared Function NormalizeExtent(value As Single) As Single
            Return DRAVOLIOButtonActivationPolicy.NormalizeExtent(value)
        End Function

        Private Shared Function NormalizeCoordinate(value As Single) As Single
            Return DRAVOLIOButtonActivationPolicy.NormalizeCoordinate(value)
        End Function

        Private Shared Function NormalizeIntent(value As DRAVOLIOButtonIntent) As DRAVOLIOButtonIntent
            Return DRAVOLIOButtonActivationPolicy.NormalizeIntent(value)
        End Function

        Private Shared Function NormalizePersonality(value As DRAVOLIOButtonPersonality) As DRAVOLIOButtonPersonality
            Return DRAVOLIOButtonActivationPolicy.NormalizePersonality(value)
        End Function

        Private Shared Function NormalizeIconPlacement(value As DRAVOLIOButtonIconPlacement) As DRAVOLIOButtonIconPlacement
            Return DRAVOLIOButtonActivationPolicy.NormalizeIconPlacement(value)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The renderer is released only on explicit disposal. A failure there is swallowed so
            ' that MyBase.Dispose still runs.
            If disposing Then
                Try
                    _renderer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                        ex,
                        Nothing,
                        "Dispose",
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Buttons\DRAVOLIOButton\Control\DRAVOLIOButton.Lifetime.vb",
                        28)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
