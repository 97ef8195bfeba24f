' A two-color picker control that keeps a primary and a secondary color, marks one of them as the
' active slot, and can show an optional "apply color" check toggle. All mutable data lives in one
' state object that the layout engine, controller and renderer read and write. Render computes a
' layout, caches it, and draws from it; the pointer handlers then hit-test and drag against that
' cached layout, so input follows the last drawn frame. Committed changes from setters raise
' ColorChanged with isLivePreview False. Drags raise EditingStarted, then live-preview
' ColorChanged events, then EditingEnded followed by one committed ColorChanged.
Option Strict On
Option Explicit On

Imports SkiaSharp

Imports ZenleNor.Architecture
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Composition

Namespace ZenleNor.Components
Public NotInheritable Class DRAVOLIOColorPicker
    Inherits DRAVOLIOControlBase
    Implements IMASIntrinsicSizeContract
    Implements IMASSurfaceLayoutContract
    Implements IMASLayoutParticipant

    ''' <summary>
    ''' Resolved once for the type when the class is first used, then handed to the renderer on
    ''' every Render call.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOColorPicker))

    ''' <summary>
    ''' Holds the colors, active slot, toggle state and pointer state (hover, pressed, drag). The
    ''' controller and renderer receive this same instance, so their changes are seen here at once.
    ''' </summary>
    Private ReadOnly _state As DRAVOLIOColorPickerState = New DRAVOLIOColorPickerState()
    Private ReadOnly _layout As DRAVOLIOColorPickerLayoutEngine = New DRAVOLIOColorPickerLayoutEngine()
    Private ReadOnly _controller As DRAVOLIOColorPickerController = New DRAVOLIOColorPickerController()
    Private ReadOnly _renderer As DRAVOLIOColorPickerRenderer = New DRAVOLIOColorPickerRenderer()

    ''' <summary>
    ''' Written only by Render and read by every pointer handler for hit testing. Until the first
    ''' render it keeps the field's default value.
    ''' </summary>
    Private _lastLayout As DRAVOLIOColorPickerLayoutEngine.Layout
    ''' <summary>
    ''' Set once in Dispose. After that, Render and the pointer handlers return at once without
    ''' touching state.
    ''' </summary>
    Private _disposedLocal As Boolean

    Public Event ColorChanged As EventHandler(Of DRAVOLIOColorPickerColorChangedEventArgs)
    Public Event ApplyColorChanged As EventHandler
    Public Event EditingStarted As EventHandler
    Public Event EditingEnded As EventHandler

    Public Sub New()
    End Sub

    Public Shared Function Create() As DRAVOLIOColorPicker
        Return New DRAVOLIOColorPicker()
    End Function

    ''' <summary>
    ''' The chained calls go through the property setters, but no handler can be attached to a new
    ''' instance yet, so no listener sees the events they may raise.
    ''' </summary>
    Friend Shared Function [Default]() As DRAVOLIOColorPicker
        Return (New DRAVOLIOColorPicker()).
            WithActiveSlot(DRAVOLIOColorPickerSlot.Primary).
            WithApplyColorOption(False).
            WithApplyColorChecked(False).
            WithApplyColorText("Apply color")
    End Function

    Public Property PrimaryColor As SKColor
        Get
            Return _state.PrimaryColor
        End Get
        Set(value As SKColor)
            ' Equality guard: assigning the current color raises no event and causes no repaint.
            If _state.PrimaryColor = value Then
                Return
            End If

            _state.PrimaryColor = value
            ' The event is raised after the state is updated, so listeners that read the control
            ' see the new value. isLivePreview False marks the change as committed rather than
            ' part of a drag.
            RaiseColorChanged(isLivePreview:=False)
            InvalidateVisual()
        End Set
    End Property

    Public Property SecondaryColor As SKColor
        Get
            Return _state.SecondaryColor
        End Get
        Set(value As SKColor)
            If _state.SecondaryColor = value Then
                Return
            End If

            _state.SecondaryColor = value
            RaiseColorChanged(isLivePreview:=False)
            InvalidateVisual()
        End Set
    End Property

    Public Property ActiveSlot As DRAVOLIOColorPickerSlot
        Get
            Return _state.ActiveSlot
        End Get
        Set(value As DRAVOLIOColorPickerSlot)
            ' Any value other than Secondary is stored as Primary, so an undefined enum value
            ' becomes Primary. The guard compares the normalized value, so setting an equivalent
            ' value raises nothing.
            Dim normalized As DRAVOLIOColorPickerSlot = NormalizeSlot(value)
            If _state.ActiveSlot = normalized Then
                Return
            End If

            _state.ActiveSlot = normalized
            RaiseColorChanged(isLivePreview:=False)
            InvalidateVisual()
        End Set
    End Property

    Public ReadOnly Property ActiveColor As SKColor
        Get
            Return _state.ActiveColor
        End Get
    End Property

    Public Property ShowApplyColorOption As Boolean
        Get
            Return _state.ShowApplyColorOption
        End Get
        Set(value As Boolean)
            If _state.ShowApplyColorOption = value Then
                Return
            End If

            _state.ShowApplyColorOption = value
            ' Hiding the option forces the check off, and ApplyColorChanged is raised only if the
            ' check was on. Showing the option again does not restore the earlier check.
            If Not value AndAlso _state.ApplyColorChecked Then
                _state.ApplyColorChecked = False
                RaiseEvent ApplyColorChanged(Me, EventArgs.Empty)
            End If

            InvalidateVisual()
        End Set
    End Property

    Public Property ApplyColorChecked As Boolean
        Get
            Return _state.ApplyColorChecked
        End Get
        Set(value As Boolean)
            ' The check can only be on while the option is shown. Setting True while it is hidden
            ' stores False, and if the check was already False the setter returns with no event.
            Dim effective As Boolean = value AndAlso _state.ShowApplyColorOption
            If _state.ApplyColorChecked = effective Then
                Return
            End If

            _state.ApplyColorChecked = effective
            RaiseEvent ApplyColorChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    Public Property ApplyColorText As String
        Get
            Return _state.ApplyColorText
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string. The comparison is ordinal, so "Apply" and
            ' "apply" count as different. A text change only repaints and raises no event.
            Dim effective As String = If(value, String.Empty)
            If String.Equals(_state.ApplyColorText, effective, StringComparison.Ordinal) Then
                Return
            End If

            _state.ApplyColorText = effective
            InvalidateVisual()
        End Set
    End Property

    Public Sub SetColors(primaryColor As SKColor, secondaryColor As SKColor, Optional activeSlot As DRAVOLIOColorPickerSlot? = Nothing)
        ' When activeSlot is omitted, the current slot is kept. A supplied slot is normalized the
        ' same way as in the ActiveSlot setter.
        Dim effectiveSlot As DRAVOLIOColorPickerSlot = If(activeSlot.HasValue, NormalizeSlot(activeSlot.Value), _state.ActiveSlot)

        ' All three values are compared together, and at most one ColorChanged is raised for the
        ' batch. Separate property assignments would raise one event each.
        If _state.PrimaryColor = primaryColor AndAlso
           _state.SecondaryColor = secondaryColor AndAlso
           _state.ActiveSlot = effectiveSlot Then
            Return
        End If

        _state.PrimaryColor = primaryColor
        _state.SecondaryColor = secondaryColor
        _state.ActiveSlot = effectiveSlot
        RaiseColorChanged(isLivePreview:=False)
        InvalidateVisual()
    End Sub

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Each call runs the full measurement and keeps one field of the result. A Nothing context
        ' is measured against an infinite available size.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        ' The call goes through an interface cast because MeasureSurfaceLayout is Private. The
        ' one-argument ResolveAvailableSurfaceSize passes SKSize.Empty, whose zero sides are
        ' invalid, so the context's available size is used.
        Return CType(Me, IMASSurfaceLayoutContract).MeasureSurfaceLayout(
            context,
            ResolveAvailableSurfaceSize(context),
            intent)
    End Function

    Private Function MeasureSurfaceLayout(context As DRAVOLIOSizeContext, availableSize As SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASSurfaceLayoutContract.MeasureSurfaceLayout
        Dim resolvedContext As DRAVOLIOSizeContext = EnsureSurfaceSizeContext(context, availableSize)
        ' The only state-dependent input given to the resolver is ShowApplyColorOption, so
        ' toggling the option can change the measured size. The other arguments are fixed.
        Dim characteristics As DRAVOLIOSurfaceLayoutCharacteristics = New DRAVOLIOSurfaceLayoutCharacteristics(
            False,
            False,
            _state.ShowApplyColorOption,
            0.0F,
            0.0F,
            Nothing,
            False,
            Nothing)

        Return DRAVOLIOSurfaceLayoutSizeResolver.Resolve(
            DRAVOLIOSurfaceLayoutKind.ColorPicker,
            resolvedContext,
            availableSize,
            intent,
            characteristics)
    End Function

    Private Shared Function EnsureSurfaceSizeContext(context As DRAVOLIOSizeContext, availableSize As SKSize) As DRAVOLIOSizeContext
        ' A missing context is replaced by one with default density and scale 1.0, built around
        ' the given available size.
        If context IsNot Nothing Then Return context
        Return New DRAVOLIOSizeContext(ResolveAvailableSurfaceSize(Nothing, availableSize), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            ' With no layout context, measurement uses an unbounded size with default density and
            ' scale 1.0.
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
        End If

        Return context.ToSizeContext(context.AvailableSize)
    End Function

    Private Shared Function ResolveAvailableSurfaceSize(context As DRAVOLIOSizeContext) As SKSize
        Return ResolveAvailableSurfaceSize(context, SKSize.Empty)
    End Function

    ''' <summary>
    ''' Each axis is resolved separately. The explicit size is used if it is valid, otherwise the
    ''' context's size, otherwise positive infinity. NaN, zero, negative values and negative
    ''' infinity are invalid, while positive infinity is kept. Example: availableSize (0, 300) with
    ''' a context of (200, 400) gives (200, 300). No context with (-5, NaN) gives (infinity,
    ''' infinity).
    ''' </summary>
    Private Shared Function ResolveAvailableSurfaceSize(context As DRAVOLIOSizeContext, availableSize As SKSize) As SKSize
        Dim width As Single = availableSize.Width
        Dim height As Single = availableSize.Height

        If Single.IsNaN(width) OrElse width <= 0.0F OrElse Single.IsNegativeInfinity(width) Then
            If context IsNot Nothing Then width = context.AvailableSize.Width
        End If

        If Single.IsNaN(height) OrElse height <= 0.0F OrElse Single.IsNegativeInfinity(height) Then
            If context IsNot Nothing Then height = context.AvailableSize.Height
        End If

        ' The value taken from the context is checked again, so a context width of 0 also becomes
        ' infinity.
        If Single.IsNaN(width) OrElse width <= 0.0F OrElse Single.IsNegativeInfinity(width) Then width = Single.PositiveInfinity
        If Single.IsNaN(height) OrElse height <= 0.0F OrElse Single.IsNegativeInfinity(height) Then height = Single.PositiveInfinity
        Return New SKSize(width, height)
    End Function

    Friend Function SetBounds(bounds As SKRect) As DRAVOLIOColorPicker
        SetLocalLayoutBoundsInternal(bounds)
        Return Me
    End Function

    Friend Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOColorPicker
        ' Width and height are turned into right and bottom edges: (10, 20, 100, 50) becomes the
        ' rect left 10, top 20, right 110, bottom 70.
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        Return Me
    End Function

    Friend Function WithBounds(bounds As SKRect) As DRAVOLIOColorPicker
        Return SetBounds(bounds)
    End Function

    Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOColorPicker
        Return SetBounds(x, y, width, height)
    End Function

    ''' <summary>
    ''' The fluent With and Use methods assign through the properties, so the same equality guards,
    ''' normalization and events apply.
    ''' </summary>
    Public Function WithPrimaryColor(color As SKColor) As DRAVOLIOColorPicker
        PrimaryColor = color
        Return Me
    End Function

    Public Function WithSecondaryColor(color As SKColor) As DRAVOLIOColorPicker
        SecondaryColor = color
        Return Me
    End Function

    Public Function WithColors(primaryColor As SKColor, secondaryColor As SKColor) As DRAVOLIOColorPicker
        ' No slot is passed, so SetColors keeps the current active slot.
        SetColors(primaryColor, secondaryColor)
        Return Me
    End Function

    Public Function WithActiveSlot(slot As DRAVOLIOColorPickerSlot) As DRAVOLIOColorPicker
        ActiveSlot = slot
        Return Me
    End Function

    Public Function UsePrimarySlot() As DRAVOLIOColorPicker
        ActiveSlot = DRAVOLIOColorPickerSlot.Primary
        Return Me
    End Function

    Public Function UseSecondarySlot() As DRAVOLIOColorPicker
        ActiveSlot = DRAVOLIOColorPickerSlot.Secondary
        Return Me
    End Function

    Public Function WithApplyColorOption(enabled As Boolean) As DRAVOLIOColorPicker
        ShowApplyColorOption = enabled
        Return Me
    End Function

    Public Function WithApplyColorChecked(checkedValue As Boolean) As DRAVOLIOColorPicker
        ApplyColorChecked = checkedValue
        Return Me
    End Function

    Public Function WithApplyColorText(text As String) As DRAVOLIOColorPicker
        ApplyColorText = text
        Return Me
    End Function

    Public Function Show() As DRAVOLIOColorPicker
        Visible = True
        Return Me
    End Function

    Public Function Hide() As DRAVOLIOColorPicker
        Visible = False
        Return Me
    End Function

    Public Function WithVisible(value As Boolean) As DRAVOLIOColorPicker
        Visible = value
        Return Me
    End Function

    Public Function Enable() As DRAVOLIOColorPicker
        Enabled = True
        Return Me
    End Function

    Public Function Disable() As DRAVOLIOColorPicker
        Enabled = False
        Return Me
    End Function

    Public Function WithEnabled(value As Boolean) As DRAVOLIOColorPicker
        Enabled = value
        Return Me
    End Function

    Public Function OnColorChanged(handler As EventHandler(Of DRAVOLIOColorPickerColorChangedEventArgs)) As DRAVOLIOColorPicker
        ' Null handlers are rejected at once. The overloads that take an Action wrap it in a new
        ' lambda the caller never receives, so that subscription cannot be removed with
        ' RemoveHandler.
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        AddHandler ColorChanged, handler
        Return Me
    End Function

    Public Function OnColorChanged(handler As Action(Of SKColor, SKColor)) As DRAVOLIOColorPicker
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        AddHandler ColorChanged, Sub(sender, e) handler(e.PrimaryColor, e.SecondaryColor)
        Return Me
    End Function

    Public Function OnColorChanged(handler As Action(Of DRAVOLIOColorPickerColorChangedEventArgs)) As DRAVOLIOColorPicker
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        AddHandler ColorChanged, Sub(sender, e) handler(e)
        Return Me
    End Function

    Public Function OnApplyColorChanged(handler As EventHandler) As DRAVOLIOColorPicker
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        AddHandler ApplyColorChanged, handler
        Return Me
    End Function

    Public Function OnApplyColorChanged(handler As Action(Of Boolean)) As DRAVOLIOColorPicker
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        ' ApplyColorChecked is read when the event fires, and every raise happens after the state
        ' is updated, so the handler gets the new value.
        AddHandler ApplyColorChanged, Sub(sender, e) handler(ApplyColorChecked)
        Return Me
    End Function

    Public Function OnEditingStarted(handler As EventHandler) As DRAVOLIOColorPicker
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        AddHandler EditingStarted, handler
        Return Me
    End Function

    Public Function OnEditingStarted(handler As Action(Of DRAVOLIOColorPicker)) As DRAVOLIOColorPicker
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        ' The handler gets this control rather than the event's sender argument.
        AddHandler EditingStarted, Sub(sender, e) handler(Me)
        Return Me
    End Function

    Public Function OnEditingEnded(handler As EventHandler) As DRAVOLIOColorPicker
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        AddHandler EditingEnded, handler
        Return Me
    End Function

    Public Function OnEditingEnded(handler As Action(Of DRAVOLIOColorPicker)) As DRAVOLIOColorPicker
        If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
        AddHandler EditingEnded, Sub(sender, e) handler(Me)
        Return Me
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
        ' Skipped after dispose or when canvas or context is missing. In that case _lastLayout is
        ' not refreshed and input keeps using the older layout.
        If _disposedLocal OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return

        ' The layout is recomputed on every frame from the pixel bounds, size intent and toggle
        ' visibility, then cached for the pointer handlers.
        _lastLayout = _layout.Compute(ctx, pixelBounds, SizeIntent, _state.ShowApplyColorOption)
        _renderer.Render(canvas, ctx, pixelBounds, _lastLayout, _state, Enabled, _contract)
    End Sub

    Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        If _disposedLocal Then Return False
        If Not Enabled Then Return False
        ' Only the button value &H100000 is processed. Any other button returns False and leaves
        ' the event unhandled.
        If button <> &H100000 Then Return False

        ' Hover and pressed areas are set from the hit test before any action, so the renderer can
        ' show the press even when nothing else changes.
        _state.HoverArea = _controller.HitTest(_state, _lastLayout, ptPx)
        _state.PressedArea = _state.HoverArea

        ' A toggle click is handled entirely here. The property flip raises ApplyColorChanged, and
        ' the method returns True without starting a controller pointer session.
        If _state.HoverArea = DRAVOLIOColorPickerState.HitArea.ApplyToggle Then
            ApplyColorChecked = Not ApplyColorChecked
            InvalidateVisual()
            Return True
        End If

        ' The drag mode and slot are captured before BeginPointer so its effect can be sorted out
        ' afterwards. A new drag raises EditingStarted and then a live ColorChanged, and an
        ' already active drag raises only a live ColorChanged. With no drag, a slot change raises
        ' a committed ColorChanged. A handled press with none of these changes only repaints.
        Dim previousDrag As DRAVOLIOColorPickerState.DragMode = _state.ActiveDrag
        Dim previousSlot As DRAVOLIOColorPickerSlot = _state.ActiveSlot
        Dim handled As Boolean = _controller.BeginPointer(_state, _lastLayout, ptPx)
        If handled Then
            If previousDrag = DRAVOLIOColorPickerState.DragMode.None AndAlso _state.ActiveDrag <> DRAVOLIOColorPickerState.DragMode.None Then
                RaiseEvent EditingStarted(Me, EventArgs.Empty)
                RaiseColorChanged(isLivePreview:=True)
            ElseIf _state.ActiveDrag <> DRAVOLIOColorPickerState.DragMode.None Then
                RaiseColorChanged(isLivePreview:=True)
            ElseIf previousSlot <> _state.ActiveSlot Then
                RaiseColorChanged(isLivePreview:=False)
            End If

            InvalidateVisual()
        End If

        Return handled
    End Function

    Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
        If _disposedLocal Then Return

        ' If the control was disabled mid-drag, the next move ends the pointer session. When
        ' EndPointer reports an end, EditingEnded and a committed ColorChanged close the editing
        ' sequence for listeners.
        If Not Enabled Then
            If _controller.EndPointer(_state) Then
                RaiseEvent EditingEnded(Me, EventArgs.Empty)
                RaiseColorChanged(isLivePreview:=False)
                InvalidateVisual()
            End If
            Return
        End If

        ' An active drag takes precedence over hover. When MovePointer reports a change, a live
        ' preview is raised and the hover update is skipped.
        If _controller.MovePointer(_state, _lastLayout, ptPx) Then
            RaiseColorChanged(isLivePreview:=True)
            InvalidateVisual()
            Return
        End If

        Dim previous As DRAVOLIOColorPickerState.HitArea = _state.HoverArea
        Dim current As DRAVOLIOColorPickerState.HitArea = _controller.HitTest(_state, _lastLayout, ptPx)
        ' A repaint happens only when the hovered area actually changes, and IsHover follows that
        ' area.
        If previous = current Then Return

        _state.HoverArea = current
        _state.IsHover = current <> DRAVOLIOColorPickerState.HitArea.None
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        If _disposedLocal Then Return False
        If button <> &H100000 Then Return False

        ' The disabled check comes after the button filter, so releases of other buttons never end
        ' a session.
        If Not Enabled Then
            If _controller.EndPointer(_state) Then
                RaiseEvent EditingEnded(Me, EventArgs.Empty)
                RaiseColorChanged(isLivePreview:=False)
                InvalidateVisual()
            End If
            Return False
        End If

        ' Captured before EndPointer so the decision reflects the state at release. A handled
        ' release that was not a drag only repaints, with no EditingEnded.
        Dim wasDragging As Boolean = _state.ActiveDrag <> DRAVOLIOColorPickerState.DragMode.None
        Dim handled As Boolean = _controller.EndPointer(_state)
        ' Hover is recomputed at the release point so the highlight matches where the pointer is
        ' now.
        _state.HoverArea = _controller.HitTest(_state, _lastLayout, ptPx)
        _state.IsHover = _state.HoverArea <> DRAVOLIOColorPickerState.HitArea.None

        If handled Then
            If wasDragging Then
                RaiseEvent EditingEnded(Me, EventArgs.Empty)
                RaiseColorChanged(isLivePreview:=False)
            End If
            InvalidateVisual()
        End If

        Return handled
    End Function

    Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
        If _disposedLocal Then Return

        ' Works like a release but without a hit test. An active drag ends with EditingEnded and a
        ' committed ColorChanged.
        Dim wasDragging As Boolean = _state.ActiveDrag <> DRAVOLIOColorPickerState.DragMode.None
        If _controller.EndPointer(_state) Then
            If wasDragging Then
                RaiseEvent EditingEnded(Me, EventArgs.Empty)
                RaiseColorChanged(isLivePreview:=False)
            End If
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
        If _disposedLocal Then Return

        ' The pressed area is cleared on leave only when no drag is active, so a drag that leaves
        ' the bounds keeps its pressed area. A repaint is requested only if hover or pressed state
        ' changed.
        Dim requestInvalidate As Boolean = _state.HoverArea <> DRAVOLIOColorPickerState.HitArea.None
        _state.HoverArea = DRAVOLIOColorPickerState.HitArea.None
        _state.IsHover = False

        If _state.ActiveDrag = DRAVOLIOColorPickerState.DragMode.None AndAlso _state.PressedArea <> DRAVOLIOColorPickerState.HitArea.None Then
            _state.PressedArea = DRAVOLIOColorPickerState.HitArea.None
            requestInvalidate = True
        End If

        If requestInvalidate Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' The control takes pointer focus and stays in pointer routing, but never takes keyboard
    ''' focus.
    ''' </summary>
    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return False
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return True
    End Function

    Protected Overrides Function ExcludeFromPointerRouting() As Boolean
        Return False
    End Function

    Private Shared Function NormalizeSlot(value As DRAVOLIOColorPickerSlot) As DRAVOLIOColorPickerSlot
        If value = DRAVOLIOColorPickerSlot.Secondary Then
            Return DRAVOLIOColorPickerSlot.Secondary
        End If
        Return DRAVOLIOColorPickerSlot.Primary
    End Function

    Private Sub RaiseColorChanged(isLivePreview As Boolean)
        ' The args copy both colors and the slot as they are at raise time, so later state changes
        ' do not alter an event already delivered.
        RaiseEvent ColorChanged(Me, New DRAVOLIOColorPickerColorChangedEventArgs(_state.PrimaryColor, _state.SecondaryColor, _state.ActiveSlot, isLivePreview))
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The flag is set before cleanup, so a second Dispose returns at once. An exception from
        ' the renderer's Dispose is caught and passed to
        ' DRAVOLIOExceptionSilencer.SwallowDisposeCleanup, so MyBase.Dispose is still reached.
        If _disposedLocal Then Return
        _disposedLocal = True

        If disposing Then
            Try
                _renderer.Dispose()
            Catch ex As Exception
                Call DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOColorPicker
        ' The size intent set here is used both by measurement and by the layout computed in
        ' Render.
        SetSize(sizeIntent)
        Return Me
    End Function
End Class
End Namespace
