' Implements a blocking modal message box as overlay content. The host drives it through OnOpen,
' Render, the pointer, wheel and key handlers, and OnClose. Each handler first rebuilds
' measurement, panel placement, layout and a hit map, but only when the host bounds or DPI have
' changed. Input updates one shared MessageBoxInteractionState (button states, close and checkbox
' hover and press, scroll offset), which the renderer draws from, and then asks the owning
' OverlayService to repaint. A button click, a close-glyph click, Escape, Enter or Space, or an
' allowed backdrop click ends the dialog through Complete, which records the result once;
' CompleteAndClose then asks the owner to close the overlay.
Imports JalriRex.Components


Namespace JalriRex.Controls

    ''' <summary>
    ''' MessageBoxOverlayContent Class.
    ''' Representa el contenido overlay de un MessageBox DRAVOLIO.
    ''' No decide colores ni zIndex: solo estado/render/layout/hit/input.
    ''' </summary>
    Friend NotInheritable Class MessageBoxOverlayContent
        Implements JalriRex.Overlay.OverlayContent
        Implements JalriRex.Overlay.IOverlayInputPolicy
        Implements JalriRex.Overlay.IOverlayKeyboardHandler
        Implements JalriRex.Overlay.IOverlayOwnerAware
        Implements IDisposable

        ''' <summary>
        ''' Resolved once for the type and shared by every instance. The same contract is passed to
        ''' measurement, layout and rendering, so all three read the same rules.
        ''' </summary>
        Private Shared ReadOnly _contract As JalriRex.Architecture.DRAVOLIOResolvedComponentContract =
            JalriRex.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(MessageBoxOverlayContent))
        ''' <summary>
        ''' Never Nothing after the constructor. MouseUp writes the checkbox toggle into
        ''' CheckBoxChecked on this object, so a caller that passed its own request sees the new
        ''' value there.
        ''' </summary>
        Private ReadOnly _request As MessageBoxRequest
        Private ReadOnly _metrics As MessageBoxMetrics
        ''' <summary>
        ''' Called on every layout check. A provider that returns Nothing or throws makes
        ''' ResolveContext return Nothing, and the layout step is skipped.
        ''' </summary>
        Private ReadOnly _contextProvider As Func(Of JalriRex.Theming.ThemeContext)
        ''' <summary>
        ''' Invoked from Complete, which is guarded by _isCompleted, so it runs at most once per
        ''' open.
        ''' </summary>
        Private ReadOnly _completedCallback As Action(Of MessageBoxResult)
        Private ReadOnly _renderer As JalriRex.Rendering.MessageBoxRenderer
        Private ReadOnly _buttonInteractionController As JalriRex.Components.DRAVOLIOButtonInteractionController
        ''' <summary>
        ''' Set by the host through SetOverlayOwner. While it is Nothing, InvalidateOverlay and
        ''' CompleteAndClose skip the host calls without error.
        ''' </summary>
        Private _overlayOwner As JalriRex.Overlay.OverlayService
        Private _disposed As Boolean

        ''' <summary>
        ''' _isOpen gates every input handler and Render; _isCompleted makes the first recorded
        ''' result win until OnOpen clears it.
        ''' </summary>
        Private _isOpen As Boolean
        Private _isCompleted As Boolean
        Private _result As MessageBoxResult = MessageBoxResult.None

        ''' <summary>
        ''' Last bounds received in Render. Input handlers get no bounds, so they reuse these; while
        ''' still empty, no layout is computed from input.
        ''' </summary>
        Private _hostBoundsPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
        Private _panelRectPx As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty

        ''' <summary>
        ''' _measure and _layout are replaced on each relayout, while _hitMap is refilled in place.
        ''' _interaction survives relayouts, so hover, focus and scroll offset persist across a
        ''' resize.
        ''' </summary>
        Private _measure As JalriRex.Rendering.MessageBoxMeasureResult
        Private _layout As JalriRex.Rendering.MessageBoxLayoutResult
        Private _hitMap As JalriRex.Rendering.MessageBoxHitMap
        Private _interaction As JalriRex.Rendering.MessageBoxInteractionState

        ''' <summary>
        ''' EnsureLayout compares the context DPI against this value; together with _layoutDirty it
        ''' decides whether to recompute.
        ''' </summary>
        Private _lastDpi As Single = 1.0F
        Private _layoutDirty As Boolean = True
        ''' <summary>
        ''' Index of the button pressed in MouseDown, or -1. MouseUp only tests this button, so
        ''' pressing one button and releasing over another activates neither.
        ''' </summary>
        Private _pressedButtonIndex As Integer = -1
        ''' <summary>
        ''' Used by MouseWheel to ignore wheel input while the pointer is outside the panel. It is
        ''' cleared on open, close and mouse leave.
        ''' </summary>
        Private _lastMousePoint As SkiaSharp.SKPoint = SkiaSharp.SKPoint.Empty
        Private _hasLastMousePoint As Boolean

        ''' <summary>
        ''' A Nothing request is replaced by a default one. Metrics are taken from the argument
        ''' first, then from the request's MetricsOverride, then from MessageBoxMetricsDefaults. All
        ''' working objects are created up front, so the handlers never see Nothing for them.
        ''' </summary>
        Public Sub New(
        request As MessageBoxRequest,
        contextProvider As Func(Of JalriRex.Theming.ThemeContext),
        Optional metrics As MessageBoxMetrics = Nothing,
        Optional completedCallback As Action(Of MessageBoxResult) = Nothing)

            _request = If(request, New MessageBoxRequest())
            _metrics = If(metrics, If(_request.MetricsOverride, MessageBoxMetricsDefaults.Create()))
            _contextProvider = contextProvider
            _completedCallback = completedCallback
            _renderer = New JalriRex.Rendering.MessageBoxRenderer()
            _buttonInteractionController = New JalriRex.Components.DRAVOLIOButtonInteractionController()
            _measure = New JalriRex.Rendering.MessageBoxMeasureResult()
            _layout = New JalriRex.Rendering.MessageBoxLayoutResult()
            _hitMap = New JalriRex.Rendering.MessageBoxHitMap()
            _interaction = New JalriRex.Rendering.MessageBoxInteractionState()
        End Sub

        Public ReadOnly Property Result As MessageBoxResult
            Get
                Return _result
            End Get
        End Property

        Public ReadOnly Property IsCompleted As Boolean
            Get
                Return _isCompleted
            End Get
        End Property

        ''' <summary>
        ''' Together with the policy properties below, this makes the dialog modal: input behind it
        ''' is blocked, outside pointer input is swallowed and captured, and the host never closes
        ''' it on an outside click.
        ''' </summary>
        Public ReadOnly Property Kind As JalriRex.Overlay.OverlayKind _
            Implements JalriRex.Overlay.IOverlayInputPolicy.Kind
            Get
                Return JalriRex.Overlay.OverlayKind.Blocking
            End Get
        End Property

        Public ReadOnly Property BlocksInputBehind As Boolean _
            Implements JalriRex.Overlay.IOverlayInputPolicy.BlocksInputBehind
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsPointerInput As Boolean _
            Implements JalriRex.Overlay.IOverlayInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean _
            Implements JalriRex.Overlay.IOverlayInputPolicy.AcceptsKeyboardInput
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Dismissing by a click on the area around the panel is decided in MouseDown from
        ''' AllowBackdropDismiss, not by the host policy.
        ''' </summary>
        Public ReadOnly Property CloseOnOutsidePointer As Boolean _
            Implements JalriRex.Overlay.IOverlayInputPolicy.CloseOnOutsidePointer
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean _
            Implements JalriRex.Overlay.IOverlayInputPolicy.SwallowOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property WantsPointerCaptureOutside As Boolean _
            Implements JalriRex.Overlay.IOverlayInputPolicy.WantsPointerCaptureOutside
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property RequiresPreciseHitTest As Boolean _
            Implements JalriRex.Overlay.IOverlayInputPolicy.RequiresPreciseHitTest
            Get
                Return False
            End Get
        End Property

        Public Sub SetOverlayOwner(owner As JalriRex.Overlay.OverlayService) _
            Implements JalriRex.Overlay.IOverlayOwnerAware.SetOverlayOwner
            _overlayOwner = owner
        End Sub

        ''' <summary>
        ''' Resets result, completion and pointer state, so the same instance can be opened again.
        ''' The layout is marked dirty, so the next Render or input event measures afresh.
        ''' </summary>
        Public Sub OnOpen() Implements JalriRex.Overlay.OverlayContent.OnOpen
            If _disposed Then Exit Sub

            _isOpen = True
            _isCompleted = False
            _result = MessageBoxResult.None
            _pressedButtonIndex = -1
            _hasLastMousePoint = False
            _layoutDirty = True
            _interaction.Reset()
        End Sub

        ''' <summary>
        ''' A close started by the host rather than by the dialog still produces a result from
        ''' ResolveCloseResult. When the dialog itself already completed, _isCompleted keeps the
        ''' first result.
        ''' </summary>
        Public Sub OnClose() Implements JalriRex.Overlay.OverlayContent.OnClose
            If _disposed Then Exit Sub

            If Not _isCompleted Then
                Complete(ResolveCloseResult())
            End If

            _isOpen = False
            _pressedButtonIndex = -1
            _hasLastMousePoint = False
            CancelInteraction()
        End Sub

        ''' <summary>
        ''' Bounds of 1 pixel or less, or a missing context, skip the frame. A bounds change marks
        ''' the layout dirty.
        ''' </summary>
        Public Sub Render(canvas As SkiaSharp.SKCanvas, bounds As SkiaSharp.SKRect, dpi As Single) _
            Implements JalriRex.Overlay.OverlayContent.Render
            If _disposed OrElse Not _isOpen Then Exit Sub
            If canvas Is Nothing OrElse bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Exit Sub

            Dim ctx = ResolveContext()
            If ctx Is Nothing Then Exit Sub

            ' The render DPI is stored here, but layout uses the context DPI. If the two differ,
            ' EnsureLayout sees the mismatch and recomputes at the context DPI.
            _lastDpi = JalriRex.General.PixelSnap.SafeDpi(dpi)

            If Not _hostBoundsPx.Equals(bounds) Then
                _hostBoundsPx = bounds
                _layoutDirty = True
            End If

            EnsureLayout(ctx, bounds)
            ' Relayout can shrink the maximum offset. For example, if the maximum drops from 120
            ' to 40 after a resize, an offset of 100 becomes 40 before drawing.
            ClampScrollOffset()

            DrawBackdrop(canvas, bounds)

            ' The renderer draws from the panel rect, the request and the current interaction
            ' state; it makes no input decisions.
            _renderer.Render(canvas, ctx, _panelRectPx, _request, _interaction, _layout, _contract)
        End Sub

        ''' <summary>
        ''' Recomputes hover for the close glyph, the checkbox row (only when ShowCheckBox is set)
        ''' and each button, and repaints only if something changed.
        ''' </summary>
        Public Sub MouseMove(pt As SkiaSharp.SKPoint) _
        Implements JalriRex.Overlay.OverlayContent.MouseMove

            If _disposed OrElse Not _isOpen Then Exit Sub

            _lastMousePoint = pt
            _hasLastMousePoint = True

            EnsureLayoutFromCurrentContext()
            EnsureButtonStatesCapacity()

            Dim changed As Boolean = False

            Dim closeHover As Boolean = Not _hitMap.CloseRect.IsEmpty AndAlso _hitMap.CloseRect.Contains(pt)
            If _interaction.CloseHover <> closeHover Then
                _interaction.CloseHover = closeHover
                changed = True
            End If

            Dim checkHover As Boolean = _request.ShowCheckBox AndAlso
            Not _hitMap.CheckBoxRowRect.IsEmpty AndAlso
            _hitMap.CheckBoxRowRect.Contains(pt)
            If _interaction.CheckBoxHover <> checkHover Then
                _interaction.CheckBoxHover = checkHover
                changed = True
            End If

            Dim buttons = GetSafeButtons()
            ' Only indexes that have both a spec and a hit rectangle are updated. With 3 specs and
            ' 2 rects, only buttons 0 and 1 are processed.
            For i As Integer = 0 To Math.Min(buttons.Count, _hitMap.ButtonRects.Count) - 1
                Dim spec = buttons(i)
                Dim enabled As Boolean = spec IsNot Nothing AndAlso spec.IsEnabled
                Dim hover As Boolean = _hitMap.ButtonRects(i).Contains(pt)

                ' The controller returns the new state and whether to repaint.
                ' ApplyButtonInteractionResult stores that state and ORs the repaint flag into
                ' changed.
                Dim result = _buttonInteractionController.HandleMouseMove(
            _interaction.ButtonStates(i),
            enabled,
            hover)

                ApplyButtonInteractionResult(i, result, changed)
            Next

            If changed Then
                InvalidateOverlay()
            End If
        End Sub

        ''' <summary>
        ''' Handles left presses only. It returns True only when a backdrop dismiss consumed the
        ''' click; every press inside the panel returns False.
        ''' </summary>
        Public Function MouseDown(pt As SkiaSharp.SKPoint, button As Windows.Forms.MouseButtons) As Boolean _
            Implements JalriRex.Overlay.OverlayContent.MouseDown

            If _disposed OrElse Not _isOpen Then Return False
            If button <> Windows.Forms.MouseButtons.Left Then Return False

            _lastMousePoint = pt
            _hasLastMousePoint = True

            EnsureLayoutFromCurrentContext()
            EnsureButtonStatesCapacity()

            ' A press outside the panel clears all button presses. If backdrop dismiss is not
            ' allowed, it only repaints and lets the event pass.
            If Not _panelRectPx.Contains(pt) Then
                _pressedButtonIndex = -1
                ClearButtonPressedStates()

                If _request.AllowBackdropDismiss Then
                    CompleteAndClose(ResolveEscapeResult())
                    Return True
                End If

                InvalidateOverlay()
                Return False
            End If

            Dim changed As Boolean = False

            Dim closePressed As Boolean =
        Not _hitMap.CloseRect.IsEmpty AndAlso
        _hitMap.CloseRect.Contains(pt)

            If _interaction.ClosePressed <> closePressed Then
                _interaction.ClosePressed = closePressed
                changed = True
            End If

            ' A press on the checkbox row takes priority over the buttons and the close glyph, and
            ' clears their pressed state. The toggle itself waits for MouseUp.
            If _request.ShowCheckBox Then
                If Not _hitMap.CheckBoxRowRect.IsEmpty AndAlso
            _hitMap.CheckBoxRowRect.Contains(pt) Then

                    _pressedButtonIndex = -1
                    ClearButtonPressedStates()
                    _interaction.ClosePressed = False

                    If Not _interaction.CheckBoxPressed Then
                        _interaction.CheckBoxPressed = True
                        changed = True
                    End If

                    If changed Then
                        InvalidateOverlay()
                    End If

                    Return False
                End If
            End If

            Dim buttons = GetSafeButtons()
            ' The hit test scans every hit rectangle. Indexes past the spec count are never
            ' pressed, because the loop below stops at buttonCount.
            Dim hitIndex As Integer = HitTestButtonIndex(pt)
            Dim buttonCount As Integer = Math.Min(buttons.Count, _hitMap.ButtonRects.Count)

            ' -1 when the press landed on empty panel space, so MouseUp will activate nothing.
            _pressedButtonIndex = hitIndex

            If hitIndex >= 0 Then
                ' A mouse press also moves keyboard focus, so a later Enter or Space targets the
                ' same button.
                SetFocusedButtonIndex(hitIndex)
            End If

            For i As Integer = 0 To buttonCount - 1
                Dim spec = buttons(i)
                Dim enabled As Boolean = spec IsNot Nothing AndAlso spec.IsEnabled

                ' The hit button receives a press; every other button is treated as a move away,
                ' which drops any stale hover or press it held.
                If i = hitIndex Then
                    Dim result = _buttonInteractionController.HandleMouseDown(
                _interaction.ButtonStates(i),
                enabled,
                True)

                    ApplyButtonInteractionResult(i, result, changed)
                Else
                    Dim result = _buttonInteractionController.HandleMouseMove(
                _interaction.ButtonStates(i),
                enabled,
                False)

                    ApplyButtonInteractionResult(i, result, changed)
                End If
            Next

            If changed Then
                InvalidateOverlay()
            End If

            Return False
        End Function

        ''' <summary>
        ''' Each kind of press is honoured only if released over the same target: the close glyph,
        ''' the checkbox row, or the button stored in _pressedButtonIndex.
        ''' </summary>
        Public Sub MouseUp(pt As SkiaSharp.SKPoint, button As Windows.Forms.MouseButtons) _
        Implements JalriRex.Overlay.OverlayContent.MouseUp

            If _disposed OrElse Not _isOpen OrElse button <> Windows.Forms.MouseButtons.Left Then Exit Sub

            _lastMousePoint = pt
            _hasLastMousePoint = True

            EnsureLayoutFromCurrentContext()
            EnsureButtonStatesCapacity()

            ' The close press is cleared before any test, so a release away from the glyph cancels
            ' it.
            Dim closeWasPressed As Boolean = _interaction.ClosePressed
            _interaction.ClosePressed = False

            If closeWasPressed Then
                If Not _hitMap.CloseRect.IsEmpty AndAlso
            _hitMap.CloseRect.Contains(pt) Then

                    _pressedButtonIndex = -1
                    CompleteAndClose(ResolveCloseResult())
                    Exit Sub
                End If
            End If

            ' A pending checkbox press ends the release here, whether or not the toggle happens,
            ' so no button can fire on the same release.
            If _interaction.CheckBoxPressed Then
                Dim checkWasHovered As Boolean =
            _request.ShowCheckBox AndAlso
            Not _hitMap.CheckBoxRowRect.IsEmpty AndAlso
            _hitMap.CheckBoxRowRect.Contains(pt)

                _interaction.CheckBoxPressed = False

                If checkWasHovered Then
                    _request.CheckBoxChecked = Not _request.CheckBoxChecked
                End If

                InvalidateOverlay()
                Exit Sub
            End If

            Dim buttons = GetSafeButtons()
            Dim buttonCount As Integer = Math.Min(buttons.Count, _hitMap.ButtonRects.Count)
            ' Seeded with closeWasPressed, so a cancelled close press still triggers a repaint.
            Dim changed As Boolean = closeWasPressed

            If _pressedButtonIndex >= 0 AndAlso _pressedButtonIndex < buttonCount Then
                Dim i As Integer = _pressedButtonIndex
                Dim spec = buttons(i)
                Dim enabled As Boolean = spec IsNot Nothing AndAlso spec.IsEnabled
                Dim hovered As Boolean = _hitMap.ButtonRects(i).Contains(pt)

                Dim result = _buttonInteractionController.HandleMouseUp(
            _interaction.ButtonStates(i),
            enabled,
            hovered)

                ApplyButtonInteractionResult(i, result, changed)
                _pressedButtonIndex = -1

                ' The controller decides IsClick from the pressed state, enabled and hovered. The
                ' result resolver maps the spec and its index to a MessageBoxResult.
                If result.IsClick Then
                    CompleteAndClose(
                MessageBoxResultResolver.Resolve(_request, spec, i))
                    Exit Sub
                End If
            Else
                _pressedButtonIndex = -1
            End If

            If changed Then
                InvalidateOverlay()
            End If
        End Sub

        ''' <summary>
        ''' Wheel input only scrolls scrollable content, and only while the last known pointer is
        ''' inside the panel. With no known point, as after MouseLeave, the scroll still applies.
        ''' </summary>
        Public Sub MouseWheel(delta As Integer) _
            Implements JalriRex.Overlay.OverlayContent.MouseWheel

            If _disposed OrElse Not _isOpen Then Exit Sub

            EnsureLayoutFromCurrentContext()

            If Not _hitMap.HasScrollableContent Then
                Exit Sub
            End If

            If _hasLastMousePoint Then
                If Not _hitMap.PanelRect.Contains(_lastMousePoint) Then
                    Exit Sub
                End If
            End If

            Dim lineStep As Single = Math.Max(1.0F, _hitMap.LineScrollStepY)
            ' One notch is 120 units. With a 48 px line step, delta 120 lowers the offset by 48
            ' and delta -240 raises it by 96; ScrollTo then clamps the result.
            Dim target As Single = _interaction.ContentScrollOffsetY -
        CSng(delta / 120.0F) * lineStep

            ScrollTo(target)
        End Sub

        Public Sub MouseLeave() _
            Implements JalriRex.Overlay.OverlayContent.MouseLeave

            If _disposed OrElse Not _isOpen Then Exit Sub

            _hasLastMousePoint = False
            _pressedButtonIndex = -1
            CancelInteraction()
        End Sub

        ''' <summary>
        ''' Drops transient pointer state for the close glyph and every button. It does not repaint,
        ''' so callers that need a redraw must request it.
        ''' </summary>
        Public Sub CancelInteraction() _
            Implements JalriRex.Overlay.OverlayContent.CancelInteraction

            If _disposed Then Exit Sub

            _interaction.CloseHover = False
            _interaction.ClosePressed = False
            _pressedButtonIndex = -1
            ClearButtonHoverPressedStates()
            ' No tocar CheckBoxChecked: mantiene estado binding válido.
            ' No limpiar focused buttons: el foco de botón es keyboard-first y no daña input.
        End Sub

        ''' <summary>
        ''' Returns True when the key was consumed. It reads layout first, so focus and scroll
        ''' limits match the current hit map.
        ''' </summary>
        Public Function KeyDown(keyCode As Windows.Forms.Keys) As Boolean _
            Implements JalriRex.Overlay.IOverlayKeyboardHandler.KeyDown

            If _disposed OrElse Not _isOpen Then Return False

            EnsureLayoutFromCurrentContext()
            EnsureButtonStatesCapacity()

            Select Case keyCode

                Case Keys.Escape
                    CompleteAndClose(ResolveEscapeResult())
                    Return True

                Case Keys.Enter
                    ' Targets the focused button first, then the first enabled default, then the
                    ' first enabled button.
                    Return ActivateFocusedOrDefaultButton()

                Case Keys.Space
                    Return ActivateFocusedButtonOnly()

                Case Keys.Tab
                    ' The key code carries no modifiers, so Shift is read from the live keyboard
                    ' state through Control.ModifierKeys.
                    If (Windows.Forms.Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                        FocusPreviousButton()
                    Else
                        FocusNextButton()
                    End If

                    Return True

                Case Keys.Left
                    FocusPreviousButton()
                    Return True

                Case Keys.Right
                    FocusNextButton()
                    Return True

                ' Up and Down scroll when the content overflows; otherwise they move focus like
                ' Left and Right.
                Case Keys.Up
                    If _hitMap.HasScrollableContent Then
                        ScrollBy(-Math.Max(1.0F, _hitMap.LineScrollStepY))
                    Else
                        FocusPreviousButton()
                    End If

                    Return True

                Case Keys.Down
                    If _hitMap.HasScrollableContent Then
                        ScrollBy(Math.Max(1.0F, _hitMap.LineScrollStepY))
                    Else
                        FocusNextButton()
                    End If

                    Return True

                ' When nothing scrolls, this case and the three after it end without a Return,
                ' reach Return False, and leave the key to the host.
                Case Keys.PageUp
                    If _hitMap.HasScrollableContent Then
                        ScrollBy(-Math.Max(1.0F, _hitMap.PageScrollStepY))
                        Return True
                    End If

                Case Keys.PageDown
                    If _hitMap.HasScrollableContent Then
                        ScrollBy(Math.Max(1.0F, _hitMap.PageScrollStepY))
                        Return True
                    End If

                Case Keys.Home
                    If _hitMap.HasScrollableContent Then
                        ScrollTo(0.0F)
                        Return True
                    End If

                Case Keys.End
                    If _hitMap.HasScrollableContent Then
                        ScrollTo(Math.Max(0.0F, _hitMap.MaxContentScrollOffsetY))
                        Return True
                    End If

            End Select

            Return False
        End Function

        ''' <summary>
        ''' Key releases are never consumed.
        ''' </summary>
        Public Function KeyUp(keyCode As Windows.Forms.Keys) As Boolean _
            Implements JalriRex.Overlay.IOverlayKeyboardHandler.KeyUp

            Return False
        End Function

        ''' <summary>
        ''' Before the first Render the host bounds are empty. Layout is then skipped, and hit tests
        ''' run against the empty hit map.
        ''' </summary>
        Private Sub EnsureLayoutFromCurrentContext()
            Dim ctx = ResolveContext()
            If ctx Is Nothing Then Exit Sub
            If _hostBoundsPx.IsEmpty Then Exit Sub

            EnsureLayout(ctx, _hostBoundsPx)
        End Sub

        ''' <summary>
        ''' Runs the pipeline in dependency order: measure, center the panel, lay out inside it,
        ''' copy into the hit map, size the button states, then pick focus. Focus needs sized
        ''' states, and the hit map needs the layout.
        ''' </summary>
        Private Sub EnsureLayout(ctx As JalriRex.Theming.ThemeContext, hostBoundsPx As SkiaSharp.SKRect)
            If ctx Is Nothing OrElse hostBoundsPx.IsEmpty OrElse hostBoundsPx.Width <= 1.0F OrElse hostBoundsPx.Height <= 1.0F Then
                Exit Sub
            End If

            Dim dpi As Single = JalriRex.General.PixelSnap.SafeDpi(ctx.Dpi)

            ' Recomputes only when the layout is dirty or the DPI has moved by 0.001 or more.
            If Not _layoutDirty AndAlso Math.Abs(dpi - _lastDpi) < 0.001F Then
                Exit Sub
            End If

            _lastDpi = dpi

            _measure = JalriRex.Rendering.MessageBoxMeasureEngine.Measure(
        dpi, _request, ctx, _metrics, _contract)

            _panelRectPx = JalriRex.Rendering.MessageBoxHostPlacement.CenterInRect(
        hostBoundsPx, _measure.PanelWidth, _measure.PanelHeight)

            _layout = JalriRex.Rendering.MessageBoxLayoutEngine.Compute(
        _panelRectPx, dpi, _request, _measure, _metrics, _contract)

            RebuildHitMap(dpi)
            EnsureButtonStatesCapacity()
            EnsureInitialFocus()

            _layoutDirty = False
        End Sub

        ''' <summary>
        ''' Converts the dip scroll steps to pixels. At 40 dip and DPI 1.5 the line step is 60 px;
        ''' with a 300 px viewport and a 20 dip overlap (30 px), the page step is 270 px. A 50 px
        ''' viewport would give 20 px, so the line step of 60 is used instead.
        ''' </summary>
        Private Sub RebuildHitMap(dpi As Single)
            _hitMap.PanelRect = _panelRectPx
            _hitMap.CloseRect = _layout.CloseRect
            _hitMap.CheckBoxRowRect = _layout.CheckBoxRowRect

            _hitMap.ButtonRects.Clear()

            If _layout.ButtonRects IsNot Nothing Then
                _hitMap.ButtonRects.AddRange(_layout.ButtonRects)
            End If

            _hitMap.ContentViewportRect = _layout.ContentViewportRect
            _hitMap.ContentScrollRailRect = _layout.ContentScrollRailRect
            _hitMap.HasScrollableContent = _layout.HasScrollableContent
            _hitMap.MaxContentScrollOffsetY = _layout.MaxContentScrollOffsetY
            _hitMap.LineScrollStepY = _metrics.ContentScrollWheelStepDip * dpi
            _hitMap.PageScrollStepY = Math.Max(
        _hitMap.LineScrollStepY,
        _layout.ContentViewportRect.Height - (_metrics.ContentScrollPageOverlapDip * dpi))
        End Sub

        ''' <summary>
        ''' Matches states to specs by index. Missing states are added with defaults from the spec's
        ''' enabled flag, extra ones are removed from the end, and a pressed index past the new
        ''' count is dropped.
        ''' </summary>
        Private Sub EnsureButtonStatesCapacity()
            Dim buttons = GetSafeButtons()
            Dim count As Integer = buttons.Count

            If _interaction.ButtonStates Is Nothing Then
                _interaction.ButtonStates = New List(Of JalriRex.Rendering.DRAVOLIOButtonState)(count)
            End If

            While _interaction.ButtonStates.Count < count
                Dim spec = buttons(_interaction.ButtonStates.Count)
                Dim enabled As Boolean = spec IsNot Nothing AndAlso spec.IsEnabled
                _interaction.ButtonStates.Add(JalriRex.Rendering.DRAVOLIOButtonState.CreateDefault(enabled))
            End While

            While _interaction.ButtonStates.Count > count
                _interaction.ButtonStates.RemoveAt(_interaction.ButtonStates.Count - 1)
            End While

            If _pressedButtonIndex >= count Then
                _pressedButtonIndex = -1
            End If
        End Sub

        ''' <summary>
        ''' Keeps an existing focus on an enabled button. Otherwise focus goes to the first enabled
        ''' default, then to the first enabled button, and if none is enabled, no button is focused.
        ''' For [disabled default, Cancel, OK default], focus lands on index 2.
        ''' </summary>
        Private Sub EnsureInitialFocus()
            Dim buttons = GetSafeButtons()
            If buttons.Count = 0 Then
                ClearFocusedButtonStates()
                Exit Sub
            End If

            Dim focusedIndex = GetFocusedButtonIndex()

            If focusedIndex >= 0 AndAlso
        focusedIndex < buttons.Count AndAlso
        buttons(focusedIndex).IsEnabled Then
                Exit Sub
            End If

            For i As Integer = 0 To buttons.Count - 1
                If buttons(i).IsEnabled AndAlso buttons(i).IsDefault Then
                    SetFocusedButtonIndex(i)
                    Exit Sub
                End If
            Next

            For i As Integer = 0 To buttons.Count - 1
                If buttons(i).IsEnabled Then
                    SetFocusedButtonIndex(i)
                    Exit Sub
                End If
            Next

            ClearFocusedButtonStates()
        End Sub

        ''' <summary>
        ''' Steps forward with wraparound and skips disabled buttons, trying at most one full cycle.
        ''' From -1 the first candidate is index 0. With 3 buttons, focus on 2 and button 0
        ''' disabled, focus moves to 1.
        ''' </summary>
        Private Sub FocusNextButton()
            Dim buttons = GetSafeButtons()
            If buttons.Count = 0 Then Exit Sub

            Dim index As Integer = GetFocusedButtonIndex()

            For n As Integer = 0 To buttons.Count - 1
                index += 1
                If index >= buttons.Count Then index = 0

                If buttons(index).IsEnabled Then
                    SetFocusedButtonIndex(index)
                    Exit Sub
                End If
            Next
        End Sub

        ''' <summary>
        ''' From -1 the first step gives -2, which wraps to the last index, so Shift+Tab with no
        ''' focus starts at the end.
        ''' </summary>
        Private Sub FocusPreviousButton()
            Dim buttons = GetSafeButtons()
            If buttons.Count = 0 Then Exit Sub

            Dim index As Integer = GetFocusedButtonIndex()

            For n As Integer = 0 To buttons.Count - 1
                index -= 1
                If index < 0 Then index = buttons.Count - 1

                If buttons(index).IsEnabled Then
                    SetFocusedButtonIndex(index)
                    Exit Sub
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns False only when no button can be activated.
        ''' </summary>
        Private Function ActivateFocusedOrDefaultButton() As Boolean
            Dim buttons = GetSafeButtons()
            If buttons.Count = 0 Then Return False

            Dim focusedIndex = GetFocusedButtonIndex()

            If focusedIndex >= 0 AndAlso focusedIndex < buttons.Count AndAlso buttons(focusedIndex).IsEnabled Then
                CompleteAndClose(MessageBoxResultResolver.Resolve(_request, buttons(focusedIndex), focusedIndex))
                Return True
            End If

            For i As Integer = 0 To buttons.Count - 1
                If buttons(i).IsEnabled AndAlso buttons(i).IsDefault Then
                    CompleteAndClose(MessageBoxResultResolver.Resolve(_request, buttons(i), i))
                    Return True
                End If
            Next

            For i As Integer = 0 To buttons.Count - 1
                If buttons(i).IsEnabled Then
                    CompleteAndClose(MessageBoxResultResolver.Resolve(_request, buttons(i), i))
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Space never falls back to a default button; without an enabled focused button, it is not
        ''' consumed.
        ''' </summary>
        Private Function ActivateFocusedButtonOnly() As Boolean
            Dim buttons = GetSafeButtons()
            If buttons.Count = 0 Then Return False

            Dim index As Integer = GetFocusedButtonIndex()
            If index < 0 OrElse index >= buttons.Count OrElse Not buttons(index).IsEnabled Then
                Return False
            End If

            CompleteAndClose(MessageBoxResultResolver.Resolve(_request, buttons(index), index))
            Return True
        End Function

        ''' <summary>
        ''' Each button gets focus or blur from the controller. A disabled button is then forced to
        ''' not enabled, not focused and not pressed, and always flags a repaint. An out-of-range
        ''' index, such as -1, blurs every button.
        ''' </summary>
        Private Sub SetFocusedButtonIndex(index As Integer)
            Dim buttons = GetSafeButtons()
            EnsureButtonStatesCapacity()

            Dim changed As Boolean = False

            For i As Integer = 0 To Math.Min(buttons.Count, _interaction.ButtonStates.Count) - 1
                Dim spec = buttons(i)
                Dim enabled As Boolean = spec IsNot Nothing AndAlso spec.IsEnabled

                Dim result As DRAVOLIOButtonInteractionResult

                If i = index Then
                    result = _buttonInteractionController.HandleFocus(_interaction.ButtonStates(i))
                Else
                    result = _buttonInteractionController.HandleBlur(_interaction.ButtonStates(i))
                End If

                If Not enabled Then
                    Dim disabled = result.State
                    disabled.IsEnabled = False
                    disabled.IsFocused = False
                    disabled.IsPressed = False
                    result.State = disabled
                    result.ShouldInvalidate = True
                End If

                ApplyButtonInteractionResult(i, result, changed)
            Next
        End Sub

        ''' <summary>
        ''' Returns the first focused index, or -1 when none is focused or the state list is
        ''' missing.
        ''' </summary>
        Private Function GetFocusedButtonIndex() As Integer
            If _interaction.ButtonStates Is Nothing Then Return -1

            For i As Integer = 0 To _interaction.ButtonStates.Count - 1
                If _interaction.ButtonStates(i).IsFocused Then Return i
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Also clears pressed, so no button is left looking active without focus. Each state is
        ''' read, changed and written back into the list.
        ''' </summary>
        Private Sub ClearFocusedButtonStates()
            If _interaction.ButtonStates Is Nothing Then Exit Sub

            For i As Integer = 0 To _interaction.ButtonStates.Count - 1
                Dim state = _interaction.ButtonStates(i)
                state.IsFocused = False
                state.IsPressed = False
                _interaction.ButtonStates(i) = state
            Next
        End Sub

        Private Sub ClearButtonPressedStates()
            If _interaction.ButtonStates Is Nothing Then Exit Sub

            For i As Integer = 0 To _interaction.ButtonStates.Count - 1
                Dim state = _interaction.ButtonStates(i)
                state.IsPressed = False
                _interaction.ButtonStates(i) = state
            Next
        End Sub

        Private Sub ClearButtonHoverPressedStates()
            If _interaction.ButtonStates Is Nothing Then Exit Sub

            For i As Integer = 0 To _interaction.ButtonStates.Count - 1
                Dim state = _interaction.ButtonStates(i)
                state.IsHovered = False
                state.IsPressed = False
                _interaction.ButtonStates(i) = state
            Next
        End Sub

        ''' <summary>
        ''' Out-of-range indexes are ignored. The ByRef flag is only ever set to True, so a caller's
        ''' loop accumulates repaint requests across buttons.
        ''' </summary>
        Private Sub ApplyButtonInteractionResult(index As Integer,
                                         result As JalriRex.Components.DRAVOLIOButtonInteractionResult,
                                         ByRef invalidate As Boolean)

            If _interaction.ButtonStates Is Nothing Then Exit Sub
            If index < 0 OrElse index >= _interaction.ButtonStates.Count Then Exit Sub

            _interaction.ButtonStates(index) = result.State

            If result.ShouldInvalidate Then
                invalidate = True
            End If
        End Sub

        ''' <summary>
        ''' Returns the first rectangle that contains the point, so where rectangles overlap, the
        ''' lower index wins.
        ''' </summary>
        Private Function HitTestButtonIndex(pt As SkiaSharp.SKPoint) As Integer
            If _hitMap Is Nothing OrElse _hitMap.ButtonRects Is Nothing Then
                Return -1
            End If

            For i As Integer = 0 To _hitMap.ButtonRects.Count - 1
                If _hitMap.ButtonRects(i).Contains(pt) Then
                    Return i
                End If
            Next

            Return -1
        End Function

        Private Sub ScrollBy(deltaY As Single)
            ScrollTo(_interaction.ContentScrollOffsetY + deltaY)
        End Sub

        ''' <summary>
        ''' Clamps to [0, max], with a negative max treated as 0. It repaints only when the offset
        ''' moves more than 0.01 px. For example, offset 100 with max 140 and target 180 becomes 140
        ''' and repaints; a repeat at 140 does nothing.
        ''' </summary>
        Private Sub ScrollTo(targetY As Single)
            Dim previous As Single = _interaction.ContentScrollOffsetY
            _interaction.ContentScrollOffsetY = Clamp(
        targetY,
        0.0F,
        Math.Max(0.0F, _hitMap.MaxContentScrollOffsetY))

            If Math.Abs(previous - _interaction.ContentScrollOffsetY) > 0.01F Then
                InvalidateOverlay()
            End If
        End Sub

        ''' <summary>
        ''' Repeats the ScrollTo clamp without repainting, since it runs inside Render.
        ''' </summary>
        Private Sub ClampScrollOffset()
            _interaction.ContentScrollOffsetY = Clamp(
        _interaction.ContentScrollOffsetY,
        0.0F,
        Math.Max(0.0F, _hitMap.MaxContentScrollOffsetY))
        End Sub

        ''' <summary>
        ''' Exceptions from the provider are swallowed and reported as Nothing, which every caller
        ''' treats as no context.
        ''' </summary>
        Private Function ResolveContext() As JalriRex.Theming.ThemeContext
            If _contextProvider Is Nothing Then Return Nothing

            Try
                Return _contextProvider.Invoke()
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Delegates to the layout engine, so hit rectangles, button states and key handling all
        ''' index the same button list the layout used.
        ''' </summary>
        Private Function GetSafeButtons() As IReadOnlyList(Of DRAVOLIOButtonSpec)
            Return JalriRex.Rendering.MessageBoxLayoutEngine.GetSafeButtons(_request)
        End Function

        ''' <summary>
        ''' Used when the dialog is closed without a button; it returns the request's EscapeResult
        ''' unless that is None, and Close otherwise.
        ''' </summary>
        Private Function ResolveCloseResult() As MessageBoxResult
            If _request Is Nothing Then Return MessageBoxResult.Close

            If _request.EscapeResult <> MessageBoxResult.None Then
                Return _request.EscapeResult
            End If

            Return MessageBoxResult.Close
        End Function

        ''' <summary>
        ''' Used for Escape and backdrop dismiss, with the same fallback to Close when EscapeResult
        ''' is None.
        ''' </summary>
        Private Function ResolveEscapeResult() As MessageBoxResult
            If _request Is Nothing Then
                Return MessageBoxResult.Close
            End If

            If _request.EscapeResult <> MessageBoxResult.None Then
                Return _request.EscapeResult
            End If

            Return MessageBoxResult.Close
        End Function

        ''' <summary>
        ''' Completion comes first, so the result is already recorded before the host closes the
        ''' overlay; if OnClose follows, it finds the dialog completed. Exceptions from the close
        ''' request are ignored.
        ''' </summary>
        Private Sub CompleteAndClose(result As MessageBoxResult)
            Complete(result)

            If _overlayOwner IsNot Nothing Then
                Try
                    _overlayOwner.CloseInteractiveOverlay()
                Catch ex As Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Only the first call records a result, and None is replaced by the close result. Result
        ''' and IsCompleted are set before the callback runs, so the callback can read them; its
        ''' exceptions are ignored.
        ''' </summary>
        Private Sub Complete(result As MessageBoxResult)
            If _isCompleted Then Exit Sub

            If result = MessageBoxResult.None Then
                result = ResolveCloseResult()
            End If

            _result = result
            _isCompleted = True

            If _completedCallback IsNot Nothing Then
                Try
                    _completedCallback(result)
                Catch ex As Exception
                End Try
            End If
        End Sub

        Private Shared Sub DrawBackdrop(canvas As SkiaSharp.SKCanvas, hostRectPx As SkiaSharp.SKRect)
        End Sub

        ''' <summary>
        ''' The minimum is checked first, so it wins if minValue exceeds maxValue. The callers pass
        ''' a non-negative max to keep the range valid.
        ''' </summary>
        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

        ''' <summary>
        ''' A failing or missing owner just means no repaint is requested.
        ''' </summary>
        Private Sub InvalidateOverlay()
            If _overlayOwner IsNot Nothing Then
                Try
                    _overlayOwner.Invalidate()
                Catch ex As Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' The flag is set before anything else, so the handlers become no-ops and a second Dispose
        ''' returns at once. Exceptions from disposing the renderer are ignored.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            Try
                _renderer.Dispose()
            Catch ex As Exception
            End Try
        End Sub

    End Class

End Namespace
