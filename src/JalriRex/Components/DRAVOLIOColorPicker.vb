' Hosts a color picker control that keeps a primary color, a secondary color, an active slot and
' an optional apply-color checkbox in one shared DRAVOLIOColorPickerState, exposing them through
' change-checked properties and chainable With/On helpers. Each paint recomputes the geometry with
' the layout engine, keeps it in _lastLayout and passes it, the state and the shared contract to
' the renderer. Pointer handlers hit-test against that kept layout and hand dragging to the
' controller, which writes hue and saturation/brightness into the state. From the controller's
' return value and the drag mode before and after, the control raises EditingStarted, live-preview
' ColorChanged while dragging, and EditingEnded followed by a final non-live ColorChanged.
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.Architecture
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Components
    Public NotInheritable Class DRAVOLIOColorPicker
        Inherits ControlsBase

        ''' <summary>
        ''' Single source of truth for colors, slot, drag mode and the apply-color flag; the
        ''' controller mutates this same instance and the renderer receives it on every paint.
        ''' </summary>
        Private ReadOnly _state As DRAVOLIOColorPickerState
        Private ReadOnly _layout As DRAVOLIOColorPickerLayoutEngine
        Private ReadOnly _controller As DRAVOLIOColorPickerController
        Private ReadOnly _renderer As DRAVOLIOColorPickerRenderer

        ''' <summary>
        ''' Geometry from the most recent Render call, used by every pointer handler for hit
        ''' testing. Being a structure, it starts with IsValid False and all-zero rectangles, so a
        ''' press that arrives before the first paint hits nothing and BeginPointer returns False.
        ''' </summary>
        Private _lastLayout As DRAVOLIOColorPickerLayoutEngine.Layout
        ''' <summary>
        ''' Set once by Dispose; every render and input path checks it first and does nothing
        ''' afterwards.
        ''' </summary>
        Private _disposedLocal As Boolean

        ''' <summary>
        ''' Resolved once for the type and shared by all instances; here it is only passed through
        ''' to the renderer.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOColorPicker))

        Public Sub New()
            _state = New DRAVOLIOColorPickerState()
            _layout = New DRAVOLIOColorPickerLayoutEngine()
            _controller = New DRAVOLIOColorPickerController()
            _renderer = New DRAVOLIOColorPickerRenderer()
        End Sub

        Public Event ColorChanged As EventHandler(Of DRAVOLIOColorPickerColorChangedEventArgs)
        Public Event ApplyColorChanged As EventHandler
        Public Event EditingStarted As EventHandler
        Public Event EditingEnded As EventHandler

        Public Shared Function Create() As DRAVOLIOColorPicker
            Return New DRAVOLIOColorPicker()
        End Function

        ''' <summary>
        ''' Preset built through the public fluent setters, so each step goes through the same
        ''' equality checks and event raising as a direct property assignment, and a step that
        ''' leaves a value unchanged raises nothing.
        ''' </summary>
        Public Shared Function [Default]() As DRAVOLIOColorPicker
            Return New DRAVOLIOColorPicker() _
            .WithActiveSlot(DRAVOLIOColorPickerSlot.Primary) _
            .WithApplyColorOption(False) _
            .WithApplyColorChecked(False) _
            .WithApplyColorText("Apply color")
        End Function

        Public Property PrimaryColor As SKColor
            Get
                Return _state.PrimaryColor
            End Get
            Set(value As SKColor)
                ' The equality guard means assigning the current color raises no ColorChanged and
                ' causes no redraw. Programmatic changes are reported with isLivePreview False,
                ' the same flag used when a drag ends.
                If _state.PrimaryColor = value Then Return
                _state.PrimaryColor = value
                RaiseColorChanged(False)
                InvalidateVisual()
            End Set
        End Property

        Public Property SecondaryColor As SKColor
            Get
                Return _state.SecondaryColor
            End Get
            Set(value As SKColor)
                ' Same rule as PrimaryColor: unchanged values are ignored and a real change raises
                ' a non-live ColorChanged.
                If _state.SecondaryColor = value Then Return
                _state.SecondaryColor = value
                RaiseColorChanged(False)
                InvalidateVisual()
            End Set
        End Property

        Public Property ActiveSlot As DRAVOLIOColorPickerSlot
            Get
                Return _state.ActiveSlot
            End Get
            Set(value As DRAVOLIOColorPickerSlot)
                ' Switching slots only redraws; no ColorChanged is raised, so listeners see the
                ' new slot only in the ActiveSlot of the next color event.
                If _state.ActiveSlot = value Then Return
                _state.ActiveSlot = value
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
                If _state.ShowApplyColorOption = value Then Return

                _state.ShowApplyColorOption = value

                ' Hiding the option also clears a checked box, so ApplyColorChecked can never stay
                ' True while the box is hidden; ApplyColorChanged fires only when that clearing
                ' actually happens.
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
                ' The requested value is ANDed with the visibility flag: while the option is
                ' hidden, setting True becomes False, and if the box is already unchecked the
                ' guard below returns without raising ApplyColorChanged.
                Dim normalized As Boolean = value AndAlso _state.ShowApplyColorOption
                If _state.ApplyColorChecked = normalized Then Return

                _state.ApplyColorChecked = normalized
                RaiseEvent ApplyColorChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        Public Property ApplyColorText As String
            Get
                Return _state.ApplyColorText
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string, so after any assignment the getter never
                ' returns Nothing; the comparison is ordinal, so a change in letter case alone
                ' still counts as a change.
                Dim text As String = If(value, String.Empty)
                If String.Equals(_state.ApplyColorText, text, StringComparison.Ordinal) Then Return
                _state.ApplyColorText = text
                InvalidateVisual()
            End Set
        End Property

        Public Function SetBounds(bounds As SKRect) As DRAVOLIOColorPicker
            BoundsLogical = bounds
            Return Me
        End Function

        ''' <summary>
        ''' Converts width and height into right and bottom edges: (10, 20, 100, 50) gives Left 10,
        ''' Top 20, Right 110, Bottom 70. Sizes are not checked, so a negative width yields a Right
        ''' smaller than Left.
        ''' </summary>
        Public Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOColorPicker
            BoundsLogical = New SKRect(x, y, x + width, y + height)
            Return Me
        End Function

        Public Function WithBounds(bounds As SKRect) As DRAVOLIOColorPicker
            Return SetBounds(bounds)
        End Function

        Public Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOColorPicker
            Return SetBounds(x, y, width, height)
        End Function

        Public Function WithPrimaryColor(color As SKColor) As DRAVOLIOColorPicker
            PrimaryColor = color
            Return Me
        End Function

        Public Function WithSecondaryColor(color As SKColor) As DRAVOLIOColorPicker
            SecondaryColor = color
            Return Me
        End Function

        ''' <summary>
        ''' Assigns primary then secondary through the properties, so changing both raises two
        ''' separate ColorChanged events, the first carrying the new primary together with the old
        ''' secondary.
        ''' </summary>
        Public Function WithColors(primaryColor As SKColor,
                                   secondaryColor As SKColor) As DRAVOLIOColorPicker
            Me.PrimaryColor = primaryColor
            Me.SecondaryColor = secondaryColor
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

        ''' <summary>
        ''' Every OnXxx helper rejects Nothing up front, attaches the handler and returns Me for
        ''' chaining.
        ''' </summary>
        Public Function OnColorChanged(handler As EventHandler(Of DRAVOLIOColorPickerColorChangedEventArgs)) As DRAVOLIOColorPicker
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler ColorChanged, handler
            Return Me
        End Function

        ''' <summary>
        ''' The adapting lambda is created here and not returned, so a handler added through this or
        ''' any other Action overload cannot later be removed with RemoveHandler.
        ''' </summary>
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
            ' The checked value is read when the event fires; every raise happens after the state
            ' is updated, so the handler sees the new value.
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
            ' Passes Me instead of the sender argument; they are the same object because every
            ' event here is raised with Me as sender.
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

        ''' <summary>
        ''' The layout is rebuilt on every paint from the current pixel bounds, DPI and apply-option
        ''' flag and kept for the pointer handlers, so hit tests use the geometry that was last
        ''' drawn. A missing canvas or theme context skips both steps and leaves the previous layout
        ''' in place.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
            If _disposedLocal OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            _lastLayout = _layout.Compute(pixelBounds, ctx.Dpi, _state.ShowApplyColorOption)
            _renderer.Render(canvas, ctx, pixelBounds, _lastLayout, _state, Me.Enabled, _contract)
        End Sub

        Protected Overrides Function OnMouseDown(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposedLocal Then Return False
            If Not Enabled Then Return False
            If button <> MouseButtons.Left Then Return False

            ' The apply-color row is tested before the color areas, so a click on it toggles the
            ' box through ApplyColorChecked (raising ApplyColorChanged) and never starts a drag.
            ' The IsEmpty test keeps a hidden or not-yet-laid-out row from catching clicks.
            If _state.ShowApplyColorOption AndAlso
               Not _lastLayout.ApplyColorRect.IsEmpty AndAlso
               _lastLayout.ApplyColorRect.Contains(ptPx.X, ptPx.Y) Then
                ApplyColorChecked = Not ApplyColorChecked
                Return True
            End If

            ' The drag mode is captured before the controller runs so a press that starts a drag
            ' can be told apart from one arriving while a drag is already active.
            Dim previousDrag = _state.ActiveDrag
            Dim changed As Boolean = _controller.BeginPointer(_state, _lastLayout, ptPx)
            ' BeginPointer returns True both for a drag start and for a slot click. A drag start
            ' raises EditingStarted and then a live ColorChanged with the color under the pointer;
            ' a slot click leaves the drag mode at None, so it only redraws and raises no color
            ' event.
            If changed Then
                If previousDrag = DRAVOLIOColorPickerState.DragMode.None AndAlso _state.ActiveDrag <> DRAVOLIOColorPickerState.DragMode.None Then
                    RaiseEvent EditingStarted(Me, EventArgs.Empty)
                    RaiseColorChanged(True)
                ElseIf _state.ActiveDrag <> DRAVOLIOColorPickerState.DragMode.None Then
                    RaiseColorChanged(True)
                End If
                InvalidateVisual()
            End If
            ' True marks the press as handled; a press on empty space returns False.
            Return changed
        End Function

        Protected Overrides Sub OnMouseMove(ctx As ThemeContext, ptPx As SKPoint)
            If _disposedLocal Then Return

            ' If the control is disabled mid-drag, the next move ends the drag the way a mouse-up
            ' would: EditingEnded, then a final non-live ColorChanged.
            If Not Enabled Then
                If _controller.EndPointer(_state) Then
                    RaiseEvent EditingEnded(Me, EventArgs.Empty)
                    RaiseColorChanged(False)
                    InvalidateVisual()
                End If
                Return
            End If

            ' MovePointer returns True only while a hue or square drag is active, so plain
            ' hovering raises nothing.
            If _controller.MovePointer(_state, _lastLayout, ptPx) Then
                RaiseColorChanged(True)
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseUp(ctx As ThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposedLocal Then Return False
            ' Only the left button ends a drag; releasing another button leaves the drag running.
            If button <> MouseButtons.Left Then Return False

            If Not Enabled Then
                If _controller.EndPointer(_state) Then
                    RaiseEvent EditingEnded(Me, EventArgs.Empty)
                    RaiseColorChanged(False)
                    InvalidateVisual()
                End If
                Return False
            End If

            ' A successful end raises EditingEnded before the final ColorChanged with
            ' isLivePreview False, giving listeners a point to commit the color after the live
            ' previews.
            Dim changed As Boolean = _controller.EndPointer(_state)
            If changed Then
                RaiseEvent EditingEnded(Me, EventArgs.Empty)
                RaiseColorChanged(False)
                InvalidateVisual()
            End If
            Return changed
        End Function

        Protected Overrides Sub OnMouseCancel(ctx As ThemeContext)
            If _disposedLocal Then Return
            ' A cancelled pointer ends an active drag with the same events as a mouse-up.
            If _controller.EndPointer(_state) Then
                RaiseEvent EditingEnded(Me, EventArgs.Empty)
                RaiseColorChanged(False)
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As ThemeContext)
            If _disposedLocal Then Return
            ' Leaving changes no state and ends no drag; it only redraws.
            InvalidateVisual()
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Builds a new event args snapshot from the state on each call, so handlers receive both
        ''' colors and the active slot as they are at the moment of raising.
        ''' </summary>
        Private Sub RaiseColorChanged(isLivePreview As Boolean)
            RaiseEvent ColorChanged(Me, New DRAVOLIOColorPickerColorChangedEventArgs(_state.PrimaryColor, _state.SecondaryColor, _state.ActiveSlot, isLivePreview))
        End Sub

        ''' <summary>
        ''' The flag is set before any cleanup, so a second Dispose call, or one made during
        ''' cleanup, does nothing.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not _disposedLocal Then
                _disposedLocal = True

                If disposing Then
                    ' A failure while disposing the renderer goes to the exception silencer so the
                    ' base class is still disposed.
                    Try
                        _renderer.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Editor\ColorPicker\DRAVOLIOColorPicker.vb", 523)
                    End Try
                End If

                ' Base disposal runs on both the explicit and the finalizer path, and only once.
                MyBase.Dispose(disposing)
            End If
        End Sub

    End Class

End Namespace
