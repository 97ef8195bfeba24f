' Implements a button drawn with SkiaSharp. Its properties hold the label, busy text, intent,
' personality, selection, icon delegates and size hints, and the setters ignore unchanged values.
' When a value does change, a setter raises the matching event, requests a redraw, or both.
' Pointer, keyboard, focus and enabled notifications from the base class are converted to local
' coordinates and passed, with the current _state, to the interaction controller, and ApplyResult
' stores the state it returns. When a result reports a click, PerformClick runs the Command
' delegate and then raises Click, both gated by CanActivate. Render builds a spec from the current
' properties, sets the state's enabled flag, and hands everything to the renderer along with the
' resolved contract.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Windows.Forms
Imports JalriRex.Architecture
Imports JalriRex.Components
Imports JalriRex.Composition
Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Controls

Public NotInheritable Class DRAVOLIOButton
    Inherits ControlsBase
    Implements IMASTooltipProvider
    Implements JalriRex.Composition.IMASLayoutParticipant

#Region "Fields"

    ''' <summary>
    ''' Dedicated renderer instance — disposed with this control.
    ''' </summary>
    Private ReadOnly _renderer As New DRAVOLIOButtonRenderer()

    ''' <summary>
    ''' Computes the next interaction state from the current _state and facts about the input. Every
    ''' handler's result is stored through ApplyResult rather than edited here.
    ''' </summary>
    Private ReadOnly _interactionController As New DRAVOLIOButtonInteractionController()

    ''' <summary>
    ''' Looked up by this class's type, not by any instance setting, while the fields initialize
    ''' during construction. The contract goes to the renderer and to the focus checks.
    ''' </summary>
    Private ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton))

    ''' <summary>
    ''' Live interaction state — replaced by the results of the interaction controller.
    ''' Initialized as an enabled idle state.
    ''' </summary>
    Private _state As DRAVOLIOButtonState = DRAVOLIOButtonState.CreateDefault(isEnabled:=True)

    ''' <summary>
    ''' The setters turn Nothing into an empty string, so these three fields are never Nothing after
    ''' construction. As a result, EffectiveText and the ordinal comparisons need no null checks.
    ''' </summary>
    Private _text As String        = String.Empty
    Private _busyText As String   = String.Empty
    Private _tooltip As String     = String.Empty

    ''' <summary>
    ''' Intent and personality reach drawing only through BuildButtonSpec. Changing them raises an
    ''' event and redraws but has no effect on activation.
    ''' </summary>
    Private _intent As ButtonIntent            = ButtonIntent.Default
    Private _personality As ButtonPersonality = ButtonPersonality.DRAVOLIO
    Private _isDefaultButton As Boolean          = False
    Private _isSelected As Boolean         = False
    Private _isBusy As Boolean          = False
    ''' <summary>
    ''' With the default True, a busy button cannot be activated, draws as disabled and refuses
    ''' focus. With False, it stays clickable while it shows busy text.
    ''' </summary>
    Private _disableWhileBusy As Boolean          = True

    ''' <summary>
    ''' Optional delegate that PerformClick runs before the Click event. When it is Nothing, only
    ''' Click is raised.
    ''' </summary>
    Private _command As Action(Of DRAVOLIOButton)
    ''' <summary>
    ''' Icon callbacks receive a canvas, a rectangle, a Single and a color from the renderer. When
    ''' the emphasis callback is Nothing, Render passes this one in its place.
    ''' </summary>
    Private _drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor)
    Private _drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor)
    Private _iconPlacement As DRAVOLIOButtonIconPlacement = DRAVOLIOButtonIconPlacement.Left
    ''' <summary>
    ''' Zero means no minimum. SetBounds, GetPreferredSize and GetMinLayoutSize all read these
    ''' values.
    ''' </summary>
    Private _minWidth As Single        = 0.0F
    Private _minHeight As Single        = 0.0F
    ''' <summary>
    ''' Zero means GetPreferredSize falls back to its caller's value.
    ''' </summary>
    Private _preferredWidth As Single        = 0.0F
    Private _preferredHeight As Single        = 0.0F

#End Region ' Fields

#Region "Events"

    ''' <summary>
    ''' Raised only from PerformClick, after Command, so Click handlers also run for programmatic
    ''' and keyboard clicks.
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
    ''' <summary>
    ''' Raised once for each changed hint, so WithMinSize or WithPreferredSize can raise it twice in
    ''' one call.
    ''' </summary>
    Public Event SizeHintsChanged As EventHandler

#End Region ' Events

#Region "Constructor and Factory"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(text As String)
        Me.New()
        Me.Text = text
    End Sub

    ''' <summary>
    ''' Unlike New(text), passing Nothing skips the Text setter entirely. The label ends up empty
    ''' either way, because the setter would turn Nothing into an empty string.
    ''' </summary>
    Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOButton
        Dim btn As New DRAVOLIOButton()
        If text IsNot Nothing Then btn.Text = text
        Return btn
    End Function

#End Region ' Constructor and Factory

#Region "Content"

    ''' <summary>Primary label text.</summary>
    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so assigning Nothing to an empty label is not
            ' a change and raises nothing.
            Dim v = If(value, String.Empty)
            If Not String.Equals(_text, v, StringComparison.Ordinal) Then
                _text = v
                RaiseTextChanged()
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>Optional text shown when <see cref="IsBusy"/> is true.</summary>
    Public Property BusyText As String
        Get
            Return _busyText
        End Get
        Set(value As String)
            Dim v = If(value, String.Empty)
            If Not String.Equals(_busyText, v, StringComparison.Ordinal) Then
                _busyText = v
                ' BusyText changes raise the text notification and redraw even while the button is
                ' not busy, when EffectiveText does not depend on them.
                RaiseTextChanged()
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>Label actually rendered — <see cref="BusyText"/> when busy, else <see cref="Text"/>.</summary>
    Public ReadOnly Property EffectiveText As String
        Get
            ' Falls back to Text when the button is busy but BusyText is empty. For example,
            ' IsBusy True with BusyText "" and Text "Save" renders "Save".
            Return If(_isBusy AndAlso Not String.IsNullOrEmpty(_busyText), _busyText, _text)
        End Get
    End Property

    ''' <summary>Tooltip displayed on hover.</summary>
    Public Property Tooltip As String Implements IMASTooltipProvider.Tooltip
        Get
            Return _tooltip
        End Get
        Set(value As String)
            Dim v = If(value, String.Empty)
            If Not String.Equals(_tooltip, v, StringComparison.Ordinal) Then
                _tooltip = v
                ' Only TooltipChanged is raised. The tooltip is not part of the spec that gets
                ' drawn, so no redraw is requested.
                RaiseEvent TooltipChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

#End Region ' Content

#Region "Visual Style"

    ''' <summary>Visual personality. Default: <see cref="ButtonPersonality.DRAVOLIO"/>.</summary>
    Public Property Personality As ButtonPersonality
        Get
            Return _personality
        End Get
        Set(value As ButtonPersonality)
            If _personality <> value Then
                _personality = value
                RaiseEvent PersonalityChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>Semantic action intent. Default: <see cref="ButtonIntent.Default"/>.</summary>
    Public Property Intent As ButtonIntent
        Get
            Return _intent
        End Get
        Set(value As ButtonIntent)
            If _intent <> value Then
                _intent = value
                RaiseEvent IntentChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>True for the keyboard-default action button.</summary>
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

    ''' <summary>Alias for <see cref="IsDefaultButton"/>.</summary>
    Public Property [Default] As Boolean
        Get
            ' Reads and writes go through IsDefaultButton, so DefaultButtonChanged and the redraw
            ' happen exactly as they do there.
            Return IsDefaultButton
        End Get
        Set(value As Boolean)
            IsDefaultButton = value
        End Set
    End Property

    ''' <summary>True when the button is selected or active.</summary>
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

    ''' <summary>True when a long-running operation is in progress.</summary>
    Public Property IsBusy As Boolean
        Get
            Return _isBusy
        End Get
        Set(value As Boolean)
            If _isBusy <> value Then
                _isBusy = value
                ' The busy flag changes what CanActivate and CanRenderAsEnabled return. Both read
                ' it at the moment they are called, so the next render and the next input see the
                ' new value.
                RaiseEvent BusyChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' When true and busy, prevents activation and keyboard focus.
    ''' Default: true.
    ''' </summary>
    Public Property DisableWhileBusy As Boolean
        Get
            Return _disableWhileBusy
        End Get
        Set(value As Boolean)
            If _disableWhileBusy <> value Then
                _disableWhileBusy = value
                ' No event is raised for this option. The redraw is needed because the option
                ' changes how a busy button looks when enabled or disabled.
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>Icon placement relative to the label.</summary>
    Public Property IconPlacement As DRAVOLIOButtonIconPlacement
        Get
            Return _iconPlacement
        End Get
        Set(value As DRAVOLIOButtonIconPlacement)
            If _iconPlacement <> value Then
                _iconPlacement = value
                RaiseEvent IconChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>Gets whether a drawing delegate is currently bound.</summary>
    Public ReadOnly Property HasIcon As Boolean
        Get
            ' True when either delegate is bound, including when only the emphasis delegate is
            ' set.
            Return _drawIcon IsNot Nothing OrElse _drawIconEmphasis IsNot Nothing
        End Get
    End Property

#End Region ' Visual Style

#Region "Sizing Hints"

    ''' <summary>Minimum width hint.</summary>
    Public Property MinWidth As Single
        Get
            Return _minWidth
        End Get
        Set(value As Single)
            ' Negative values clamp to zero, and changes smaller than 0.001 are ignored. For
            ' example, going from MinWidth 10 to 10.0005 raises nothing, while setting -5 stores
            ' 0. The other three hints follow the same rule.
            Dim v = Math.Max(0.0F, value)
            If Not Math.Abs(_minWidth - v) < 0.001F Then
                _minWidth = v
                RaiseEvent SizeHintsChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>Minimum height hint.</summary>
    Public Property MinHeight As Single
        Get
            Return _minHeight
        End Get
        Set(value As Single)
            Dim v = Math.Max(0.0F, value)
            If Not Math.Abs(_minHeight - v) < 0.001F Then
                _minHeight = v
                RaiseEvent SizeHintsChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>Preferred width hint. Zero = use default.</summary>
    Public Property PreferredWidth As Single
        Get
            Return _preferredWidth
        End Get
        Set(value As Single)
            Dim v = Math.Max(0.0F, value)
            If Not Math.Abs(_preferredWidth - v) < 0.001F Then
                _preferredWidth = v
                RaiseEvent SizeHintsChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>Preferred height hint. Zero = use default.</summary>
    Public Property PreferredHeight As Single
        Get
            Return _preferredHeight
        End Get
        Set(value As Single)
            Dim v = Math.Max(0.0F, value)
            If Not Math.Abs(_preferredHeight - v) < 0.001F Then
                _preferredHeight = v
                RaiseEvent SizeHintsChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End If
        End Set
    End Property

#End Region ' Sizing Hints

#Region "Command"

    ''' <summary>
    ''' Action invoked on activation, before <see cref="Click"/>.
    ''' Receives this control as argument.
    ''' Set to Nothing to clear.
    ''' </summary>
    Public Property Command As Action(Of DRAVOLIOButton)
        Get
            Return _command
        End Get
        Set(value As Action(Of DRAVOLIOButton))
            ' Delegates are compared by reference, so a new delegate built from the same method
            ' still counts as a change and raises CommandChanged. No redraw is requested because
            ' nothing drawn depends on the command.
            If Not ReferenceEquals(_command, value) Then
                _command = value
                RaiseEvent CommandChanged(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Triggers the button action programmatically.
    ''' Guards against Disabled, Busy, and Hidden states.
    ''' </summary>
    Public Sub PerformClick()
        ' Callers can invoke this method directly, so it repeats the activation guard. A hidden,
        ' disabled or blocking-busy button ignores the call.
        If Not CanActivate() Then Return
        ' Command runs first. If it throws, Click is not raised and no redraw is requested.
        _command?.Invoke(Me)
        RaiseEvent Click(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

#End Region ' Command

#Region "Public Methods"

    ''' <summary>True when the button can be activated.</summary>
    Public Function CanActivate() As Boolean
        ' Differs from CanRenderAsEnabled only by the Visible check, so a hidden enabled button
        ' renders as enabled but cannot be activated.
        If Not Enabled Then Return False
        If Not Visible Then Return False
        If _isBusy AndAlso _disableWhileBusy Then Return False
        Return True
    End Function

    ''' <summary>Sets <see cref="IsSelected"/> to true.</summary>
    Public Sub SelectButton()
        IsSelected = True
    End Sub

    ''' <summary>Sets <see cref="IsSelected"/> to false.</summary>
    Public Sub DeselectButton()
        IsSelected = False
    End Sub

    ''' <summary>
    ''' Enables or disables busy state.
    ''' </summary>
    Public Sub SetBusy(Optional value As Boolean = True,
                       Optional busyText As String = Nothing)
        ' Passing Nothing keeps the current BusyText, while an empty string clears it. The text is
        ' set before IsBusy, so BusyChanged handlers already see the new text.
        If busyText IsNot Nothing Then Me.BusyText = busyText
        IsBusy = value
    End Sub

    ''' <summary>
    ''' Leaves BusyText in place, ready for the next busy period.
    ''' </summary>
    Public Sub ClearBusy()
        IsBusy = False
    End Sub

    ''' <summary>Sets bounds from an <see cref="SKRect"/>.</summary>
    Public Sub SetBounds(bounds As SKRect)
        SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
    End Sub

    ''' <summary>Sets bounds from explicit coordinates.</summary>
    Public Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
        ' Width and height can grow to the minimums but never drop below them. For example,
        ' SetBounds(10, 20, 50, 30) with MinWidth 80 gives a rectangle from (10, 20) to (90, 50).
        ' Preferred sizes are not applied here.
        Dim w = Math.Max(width, _minWidth)
        Dim h = Math.Max(height, _minHeight)
        BoundsLogical = New SKRect(x, y, x + w, y + h)
    End Sub

    ''' <summary>
    ''' Returns the preferred size without setting bounds.
    ''' </summary>
    Public Function GetPreferredSize(Optional fallbackWidth As Single = 120.0F,
                                     Optional fallbackHeight As Single = 36.0F) As SKSize
        ' A positive preferred value replaces the fallback, and the minimums are applied
        ' afterwards. For example, PreferredWidth 0, a fallback of 120 and MinWidth 150 give a
        ' width of 150.
        Dim w = If(_preferredWidth > 0.0F, _preferredWidth, fallbackWidth)
        Dim h = If(_preferredHeight > 0.0F, _preferredHeight, fallbackHeight)
        w = Math.Max(w, _minWidth)
        h = Math.Max(h, _minHeight)
        Return New SKSize(w, h)
    End Function

    Public Function GetPreferredLayoutSize(context As _
        JalriRex.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements _
        JalriRex.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
        ' Layout measurement falls back to a height of 44, where GetPreferredSize defaults to 36.
        ' The measure context is not consulted.
        Return GetPreferredSize(120.0F, 44.0F)
    End Function

    Public Function GetMinLayoutSize(context As _
        JalriRex.Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements _
        JalriRex.Composition.IMASLayoutParticipant.GetMinLayoutSize
        ' Returns the raw minimum hints, so a button with no hints reports a size of zero by zero.
        Return New SKSize(_minWidth, _minHeight)
    End Function
#End Region ' Public Methods

#Region "Icon API"

    ''' <summary>
    ''' Binds icon drawing delegates.
    ''' </summary>
    Public Sub SetIcon(drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
        Optional drawIconEmphasis As Action(Of SKCanvas, SKRect,
        Single, SKColor) = Nothing)
        ' Both delegates are replaced and IconChanged is raised even when the same delegates are
        ' passed again. Passing Nothing for both clears the icon, as ClearIcon does, but still
        ' raises the event.
        _drawIcon = drawIcon
        _drawIconEmphasis = drawIconEmphasis
        RaiseEvent IconChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Clears the icon bindings.
    ''' </summary>
    Public Sub ClearIcon()
        ' Returns early when nothing is bound, so repeated clears raise no event and request no
        ' redraw.
        If _drawIcon Is Nothing AndAlso _drawIconEmphasis Is Nothing Then Return
        _drawIcon = Nothing
        _drawIconEmphasis = Nothing
        RaiseEvent IconChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

#End Region ' Icon API

#Region "Fluent API"

    ''' <summary>Alias for <see cref="SetBounds(SKRect)"/>; returns Me.</summary>
    Public Function WithBounds(bounds As SKRect) As DRAVOLIOButton
        SetBounds(bounds)
        Return Me
    End Function

    ''' <summary>Alias for <see cref="SetBounds(Single,Single,Single,Single)"/>; returns Me.</summary>
    Public Function WithBounds(x As Single, y As Single,
                               width As Single, height As Single) As DRAVOLIOButton
        SetBounds(x, y, width, height)
        Return Me
    End Function

    ''' <summary>Sets <see cref="Text"/>; returns Me.</summary>
    Public Function WithText(value As String) As DRAVOLIOButton
        Me.Text = value
        Return Me
    End Function

    ''' <summary>Sets <see cref="BusyText"/>; returns Me.</summary>
    Public Function WithBusyText(value As String) As DRAVOLIOButton
        BusyText = value
        Return Me
    End Function

    ''' <summary>Sets <see cref="Tooltip"/>; returns Me.</summary>
    Public Function WithTooltip(value As String) As DRAVOLIOButton
        Tooltip = value
        Return Me
    End Function

    ''' <summary>Sets <see cref="Intent"/>; returns Me.</summary>
    Public Function WithIntent(value As ButtonIntent) As DRAVOLIOButton
        Intent = value
        Return Me
    End Function

    ''' <summary>Sets <see cref="Personality"/>; returns Me.</summary>
    Public Function WithPersonality(value As ButtonPersonality) As DRAVOLIOButton
        Personality = value
        Return Me
    End Function

    ''' <summary>Sets <see cref="IsDefaultButton"/>; returns Me.</summary>
    Public Function WithDefaultButton(Optional value As Boolean = True) As DRAVOLIOButton
        IsDefaultButton = value
        Return Me
    End Function

    ''' <summary>Sets <see cref="IsSelected"/>; returns Me.</summary>
    Public Function WithSelected(Optional value As Boolean = True) As DRAVOLIOButton
        IsSelected = value
        Return Me
    End Function

    ''' <summary>Calls <see cref="SetBusy"/>; returns Me.</summary>
    Public Function WithBusy(Optional value As Boolean = True,
                             Optional busyText As String = Nothing) As DRAVOLIOButton
        SetBusy(value, busyText)
        Return Me
    End Function

    ''' <summary>Sets <see cref="DisableWhileBusy"/>; returns Me.</summary>
    Public Function WithDisableWhileBusy(Optional value As Boolean = True) As DRAVOLIOButton
        DisableWhileBusy = value
        Return Me
    End Function

    ''' <summary>Sets <see cref="Command"/>; returns Me.</summary>
    Public Function WithCommand(action As Action(Of DRAVOLIOButton)) As DRAVOLIOButton
        Command = action
        Return Me
    End Function

    ''' <summary>Calls <see cref="SetIcon"/>; returns Me.</summary>
    Public Function WithIcon(drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
                             Optional drawIconEmphasis As Action(Of SKCanvas, SKRect,
                             Single, SKColor) = Nothing) As DRAVOLIOButton
        SetIcon(drawIcon, drawIconEmphasis)
        Return Me
    End Function

    ''' <summary>Calls <see cref="ClearIcon"/>; returns Me.</summary>
    Public Function WithoutIcon() As DRAVOLIOButton
        ClearIcon()
        Return Me
    End Function

    ''' <summary>Sets <see cref="MinWidth"/> and <see cref="MinHeight"/>; returns Me.</summary>
    Public Function WithMinSize(width As Single, height As Single) As DRAVOLIOButton
        MinWidth = width
        MinHeight = height
        Return Me
    End Function

    ''' <summary>Sets <see cref="PreferredWidth"/> and <see cref="PreferredHeight"/>; returns Me.</summary>
    Public Function WithPreferredSize(width As Single,
                                      height As Single) As DRAVOLIOButton
        PreferredWidth = width
        PreferredHeight = height
        Return Me
    End Function

    ''' <summary>Subscribes a parameterless action to <see cref="Click"/>; returns Me.</summary>
    Public Function OnClick(action As Action) As DRAVOLIOButton
        If action Is Nothing Then Return Me
        ' The wrapping lambda is not kept anywhere, so this subscription cannot later be removed
        ' with RemoveHandler.
        AddHandler Click, Sub(sender, e) action()
        Return Me
    End Function

    ''' <summary>Subscribes an action receiving this control to <see cref="Click"/>; returns Me.</summary>
    Public Function OnClick(action As Action(Of DRAVOLIOButton)) As DRAVOLIOButton
        If action Is Nothing Then Return Me
        ' Passes Me instead of the event's sender. Click is always raised with Me as the sender,
        ' so the two are the same here.
        AddHandler Click, Sub(sender, e) action(Me)
        Return Me
    End Function

    ''' <summary>Sets <see cref="Intent"/> to <see cref="ButtonIntent.Primary"/>; returns Me.</summary>
    Public Function AsPrimary() As DRAVOLIOButton
        Intent = ButtonIntent.Primary
        Return Me
    End Function

    ''' <summary>Sets <see cref="Intent"/> to <see cref="ButtonIntent.Default"/>; returns Me.</summary>
    Public Function AsDefault() As DRAVOLIOButton
        Intent = ButtonIntent.Default
        Return Me
    End Function

    ''' <summary>Sets <see cref="Intent"/> to <see cref="ButtonIntent.Subtle"/>; returns Me.</summary>
    Public Function AsSubtle() As DRAVOLIOButton
        Intent = ButtonIntent.Subtle
        Return Me
    End Function

    ''' <summary>Sets <see cref="Intent"/> to <see cref="ButtonIntent.Danger"/>; returns Me.</summary>
    Public Function AsDanger() As DRAVOLIOButton
        Intent = ButtonIntent.Danger
        Return Me
    End Function

    ''' <summary>Sets <see cref="Personality"/> to <see cref="ButtonPersonality.DRAVOLIO"/>; returns Me.</summary>
    Public Function AsDRAVOLIO() As DRAVOLIOButton
        Personality = ButtonPersonality.DRAVOLIO
        Return Me
    End Function

    ''' <summary>Sets <see cref="Personality"/> to <see cref="ButtonPersonality.Tal"/>; returns Me.</summary>
    Public Function AsTal() As DRAVOLIOButton
        Personality = ButtonPersonality.Tal
        Return Me
    End Function

    ''' <summary>Sets <see cref="IsDefaultButton"/> to true; returns Me.</summary>
    Public Function AsDefaultAction() As DRAVOLIOButton
        IsDefaultButton = True
        Return Me
    End Function

    ''' <summary>Sets <see cref="IsSelected"/> to true; returns Me.</summary>
    Public Function AsSelected() As DRAVOLIOButton
        IsSelected = True
        Return Me
    End Function

#End Region ' Fluent API

#Region "Rendering"

    ''' <summary>
    ''' Paints the button into the pre-translated <paramref name="canvas"/>.
    ''' </summary>
    Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
        ' Drawing is skipped when the canvas or theme context is missing, or when the bounds are
        ' empty or at most one pixel wide or high.
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return
        If pixelBounds.IsEmpty OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        ' The DPI and the half-pixel-snapped bounds are computed on every render and passed
        ' straight to the renderer.
        Dim dpi      = PixelSnap.SafeDpi(ctx.Dpi)
        Dim snapped  = PixelSnap.SnapRectHalf(pixelBounds)

        ' Build a runtime state snapshot from the current control state so the
        ' renderer sees the effective enabled flag.
        Dim runtimeState = _state
        ' The renderer's enabled flag comes from CanRenderAsEnabled. A busy button with
        ' DisableWhileBusy therefore draws as disabled even though the control itself is Enabled.
        runtimeState.IsEnabled = CanRenderAsEnabled()

        ' When no emphasis delegate is bound, the base icon delegate is passed for both icon
        ' slots.
        _renderer.RenderSingle(
            canvas,
            ctx,
            snapped,
            dpi,
            BuildButtonSpec(),
            runtimeState,
            _contract,
            _drawIcon,
            If(_drawIconEmphasis, _drawIcon),
            _iconPlacement)
    End Sub

#End Region ' Rendering

#Region "Interaction Overrides"

    Protected Overrides Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
        ' Pointer positions arrive in surface pixels and are converted to control-local pixels
        ' before the hit test.
        Dim localPoint = ToLocalPoint(ctx, ptPx)
        Dim isInside = GetLocalPixelBounds(ctx).Contains(localPoint)

        Dim result = _interactionController.HandleMouseMove(
            _state,
            CanRenderAsEnabled(),
            isInside)

        ApplyResult(result)
    End Sub

    Protected Overrides Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        ' Only the left button is handled. Any other button returns False without touching _state.
        If button <> CInt(MouseButtons.Left) Then Return False

        Dim localPoint = ToLocalPoint(ctx, ptPx)
        Dim isInside = GetLocalPixelBounds(ctx).Contains(localPoint)

        Dim result = _interactionController.HandleMouseDown(
            _state,
            CanRenderAsEnabled(),
            isInside)

        ApplyResult(result)

        ' _state is updated either way, but the press is reported as handled only when it lands
        ' inside and the button can be activated.
        Return isInside AndAlso CanActivate()
    End Function

    Protected Overrides Function OnMouseUp(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then Return False

        Dim localPoint = ToLocalPoint(ctx, ptPx)
        Dim isInside = GetLocalPixelBounds(ctx).Contains(localPoint)

        Dim result = _interactionController.HandleMouseUp(
            _state,
            CanRenderAsEnabled(),
            isInside)

        ApplyResult(result)

        ' The controller decides whether this release completes a click. PerformClick then checks
        ' CanActivate again before running anything.
        If result.IsClick Then
            PerformClick()
        End If

        ' The return value depends only on CanActivate, not on whether the release happened inside
        ' the bounds.
        Return CanActivate()
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
        ' A leave is treated as a move to a point outside the bounds, so leaving and moving
        ' outside share one controller path.
        Dim result = _interactionController.HandleMouseMove(
            _state,
            CanRenderAsEnabled(),
            False)

        ApplyResult(result)
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As ThemeContext)
        ' A cancel passes only the current state. No position or enabled flag is needed.
        ApplyResult(_interactionController.HandleCancel(_state))
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As ThemeContext)
        ApplyResult(_interactionController.HandleHostLostFocus(_state))
    End Sub

    Protected Overrides Function OnKeyDown(ctx As ThemeContext, keyCode As Keys) As Boolean
        Select Case keyCode
            Case Keys.Enter, Keys.Space
                ' A blocked button returns False for Enter and Space without requesting focus or
                ' changing state.
                If Not CanActivate() Then Return False
                ' Focus is requested before the controller runs, so keyboard activation also moves
                ' focus to this button.
                RequestFocus()
                Dim result = _interactionController.HandleKeyboardActivate(_state,
                    CanRenderAsEnabled())

                ApplyResult(result)
                If result.IsClick Then
                    PerformClick()
                End If

                ' Enter and Space are reported as handled whenever activation is allowed, even
                ' when the controller reports no click.
                Return True
        End Select
        Return False
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        ' Focus requires the button to be visible, to look enabled (so a busy button that blocks
        ' activation refuses focus), and to be permitted by the contract.
        Return Visible AndAlso CanRenderAsEnabled() AndAlso DRAVOLIOFocusResolver.CanReceiveKeyboardFocus(_contract)
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return Visible AndAlso CanRenderAsEnabled() AndAlso DRAVOLIOFocusResolver.CanReceivePointerFocus(_contract)
    End Function

    Protected Overrides Sub OnGotKeyboardFocus()
        ApplyResult(_interactionController.HandleFocus(_state))
    End Sub

    Protected Overrides Sub OnLostKeyboardFocus()
        ApplyResult(_interactionController.HandleBlur(_state))
    End Sub

    Protected Overrides Sub OnEnabledChanged()
        ' Passes the effective enabled value, which also takes busy blocking into account, not
        ' just the raw Enabled flag.
        ApplyResult(_interactionController.HandleEnabledChanged(_state, CanRenderAsEnabled()))
    End Sub

#End Region ' Interaction Overrides

#Region "Private Helpers"

    Private Sub ApplyResult(result As DRAVOLIOButtonInteractionResult)
        ' The state in the result replaces _state entirely, and a repaint is requested only when
        ' the controller asks for one.
        _state = result.State
        If result.ShouldInvalidate Then InvalidateVisual()
    End Sub

    Private Function CanRenderAsEnabled() As Boolean
        If Not Enabled Then Return False
        If _isBusy AndAlso _disableWhileBusy Then Return False
        Return True
    End Function

    Private Function BuildButtonSpec() As DRAVOLIOButtonSpec
        ' Uses EffectiveText, so the busy label is the one drawn while the button is busy.
        Return New DRAVOLIOButtonSpec(EffectiveText,
                                 _personality,
                                 _intent,
                                 _isDefaultButton,
                                 _isSelected,
                                 CanRenderAsEnabled())
    End Function

    Private Function ToLocalPoint(ctx As ThemeContext, surfacePoint As SKPoint) As _
        SKPoint
        Dim pixelBounds = GetPixelBounds(ctx)
        ' Subtracts the control's pixel origin. For example, with bounds starting at (100, 40),
        ' surface point (130, 55) maps to (30, 15), which is then tested against
        ' GetLocalPixelBounds.
        Return New SKPoint(surfacePoint.X - pixelBounds.Left, surfacePoint.Y -
            pixelBounds.Top)
    End Function

    Private Function GetLocalPixelBounds(ctx As ThemeContext) As SKRect
        Dim pixelBounds = GetPixelBounds(ctx)
        ' Same size as the pixel bounds but anchored at (0, 0), matching the coordinates produced
        ' by ToLocalPoint.
        Return New SKRect(0.0F, 0.0F, pixelBounds.Width, pixelBounds.Height)
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The renderer is disposed only on explicit disposal. Any exception it throws goes to
            ' the silencer, so MyBase.Dispose still runs.
            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region ' Private Helpers

End Class

End Namespace
