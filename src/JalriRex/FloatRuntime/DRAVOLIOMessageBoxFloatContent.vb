' Presents a message box as float content. The float host calls RenderFloat on each paint; it
' measures the request, centers a panel in the given bounds, computes a layout, caches the panel
' rect and layout, and draws them. The pointer handlers hit-test against that cached geometry, so
' pointer input before the first render is ignored. A press on the close button, the checkbox or a
' button is remembered and acts only when the left button is released over the same target. A
' finished button press, Enter or Escape passes a MessageBoxResult to the attached session through
' Accept. The builder class wraps this content in a DRAVOLIOFloatRequest that repaints through the
' root host and gets default centered bounds.
Imports System
Imports System.Collections.Generic
Imports JalriRex.Architecture
Imports JalriRex.Components
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.FloatRuntime
    Friend NotInheritable Class DRAVOLIOMessageBoxFloatContent
        Implements IMASFloatContent
        Implements IMASFloatInputPolicy
        Implements IMASFloatRenderableContent
        Implements IMASFloatRoutedInputContent
        Implements IDisposable

        ''' <summary>
        ''' Holds the request after NormalizeRequest. When the caller passed a request, this is that
        ''' same object, so the normalization and the checkbox toggles made in PointerUpFloat show
        ''' up on the caller's request.
        ''' </summary>
        Private ReadOnly _request As MessageBoxRequest
        Private ReadOnly _renderer As MessageBoxRenderer
        ''' <summary>
        ''' Holds the hover, pressed, per-button and scroll-offset values that the renderer reads.
        ''' Only the input handlers and RenderFloat change it.
        ''' </summary>
        Private ReadOnly _state As MessageBoxInteractionState
        ''' <summary>
        ''' Holds the optional repaint callback, which may be Nothing. It is only called through
        ''' RequestInvalidate.
        ''' </summary>
        Private ReadOnly _invalidate As Action
        ''' <summary>
        ''' Resolved once in the constructor and passed to the measurement, layout and rendering
        ''' calls on every frame.
        ''' </summary>
        Private ReadOnly _contract As DRAVOLIOResolvedComponentContract

        Private _session As IMASFloatSession
        ''' <summary>
        ''' Replaced on every RenderFloat, so hit testing always uses the geometry that was last
        ''' drawn. It stays Nothing until the first render and after Dispose.
        ''' </summary>
        Private _layout As MessageBoxLayoutResult
        Private _panelRectPx As SKRect = SKRect.Empty

        ''' <summary>
        ''' Holds -1 when no button is pressed. Together with the two flags below, it records which
        ''' target the current left press began on. PointerDownFloat resets all three before it sets
        ''' one, so at most one of them is set at a time.
        ''' </summary>
        Private _pressedButtonIndex As Integer = -1
        Private _pressedClose As Boolean
        Private _pressedCheckBox As Boolean
        Private _disposed As Boolean

        Friend Sub New(request As MessageBoxRequest, Optional invalidate As Action = Nothing)
            _request = NormalizeRequest(request)
            _renderer = New MessageBoxRenderer()
            _state = New MessageBoxInteractionState()
            _invalidate = invalidate
            _contract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPanelShellContract))
        End Sub

        Public ReadOnly Property Name As String Implements IMASFloatContent.Name
            Get
                Return NameOf(DRAVOLIOMessageBoxFloatContent)
            End Get
        End Property

        Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            _session = session
        End Sub

        ''' <summary>
        ''' Uses the default clearHover, so both the press and the hover highlighting are dropped
        ''' when the session goes away.
        ''' </summary>
        Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            _session = Nothing
            ResetPointerState()
        End Sub

        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsTextInput As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Whether an outside press closes the float follows the request's AllowBackdropDismiss
        ''' setting. Outside presses are always swallowed, so they do not reach whatever lies behind
        ''' the message box.
        ''' </summary>
        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
                Return _request.AllowBackdropDismiss
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns False because KeyDownFloat handles Escape itself and completes with the
        ''' request's EscapeResult.
        ''' </summary>
        Public ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Recomputes measurement and layout on every paint, so a change in bounds or dpi is picked
        ''' up at once. The button states are resized to the number of layout rects before drawing.
        ''' The scroll offset is clamped after the new layout, because MaxContentScrollOffsetY can
        ''' shrink when the bounds get smaller.
        ''' </summary>
        Public Sub RenderFloat(canvas As SKCanvas, ctx As ThemeContext, boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat
            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 0F OrElse boundsPx.Height <= 0F Then Return

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            ' Uses the request's MetricsOverride when it is set, and otherwise a fresh set of
            ' default metrics.
            Dim metrics = If(_request.MetricsOverride, MessageBoxMetricsDefaults.Create())
            Dim measure = MessageBoxMeasureEngine.Measure(dpi, _request, ctx, metrics, _contract)
            Dim panelRect = ResolvePanelRect(boundsPx, measure, dpi, metrics)
            _panelRectPx = panelRect
            _layout = MessageBoxLayoutEngine.Compute(panelRect, dpi, _request, measure, metrics, _contract)

            EnsureButtonStates(GetButtonCount())
            ClampScrollOffset()
            _renderer.Render(canvas, ctx, panelRect, _request, _state, _layout, _contract)
        End Sub

        ''' <summary>
        ''' Centers the measured panel inside the host bounds. For example, host bounds 0,0 to
        ''' 800x600 with a measured panel of 500x900 clamp the height to 600, giving left =
        ''' (800-500)*0.5 = 150 and top = 0 before snapping.
        ''' </summary>
        Private Shared Function ResolvePanelRect(hostBoundsPx As SKRect, measure As MessageBoxMeasureResult, dpi As Single, metrics As MessageBoxMetrics) As SKRect
            If hostBoundsPx.IsEmpty Then Return SKRect.Empty

            Dim panelWidth As Single = 0F
            Dim panelHeight As Single = 0F
            If measure IsNot Nothing Then
                panelWidth = measure.PanelWidth
                panelHeight = measure.PanelHeight
            End If

            ' A measured size of 1 px or less counts as unmeasured. It falls back to the metrics'
            ' fixed size scaled by dpi, or to 450x170 when no metrics are given.
            If panelWidth <= 1F Then
                panelWidth = If(metrics Is Nothing, 450F, metrics.FixedPanelWidth) * dpi
            End If

            If panelHeight <= 1F Then
                panelHeight = If(metrics Is Nothing, 170F, metrics.FixedPanelHeight) * dpi
            End If

            ' Clamps each side into the range from 1 to the host size, so the panel never extends
            ' past the host bounds.
            panelWidth = Math.Min(Math.Max(1F, panelWidth), Math.Max(1F, hostBoundsPx.Width))
            panelHeight = Math.Min(Math.Max(1F, panelHeight), Math.Max(1F, hostBoundsPx.Height))

            Dim left = hostBoundsPx.Left + ((hostBoundsPx.Width - panelWidth) * 0.5F)
            Dim top = hostBoundsPx.Top + ((hostBoundsPx.Height - panelHeight) * 0.5F)
            Return PixelSnap.SnapRectHalf(New SKRect(left, top, left + panelWidth, top + panelHeight))
        End Function

        ''' <summary>
        ''' Once a frame has been drawn, only the panel rect counts as a hit. Before that, the whole
        ''' float bounds count.
        ''' </summary>
        Friend Function HitTestFloat(ctx As ThemeContext, boundsPx As SKRect, ptPx As SKPoint) As Boolean
            Return Contains(If(Not _panelRectPx.IsEmpty, _panelRectPx, boundsPx), ptPx)
        End Function

        ''' <summary>
        ''' Each explicit interface member forwards to the matching Friend method, so the class and
        ''' its assembly can call the handlers without casting.
        ''' </summary>
        Private Function IMASFloatRoutedInputContent_HitTestFloat(ctx As ThemeContext, boundsPx As SKRect, ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat
            Return Me.HitTestFloat(ctx, boundsPx, ptPx)
        End Function

        ''' <summary>
        ''' Refreshes the hover flags from the pointer position. It keeps _pressedButtonIndex, so a
        ''' pressed button shows as pressed only while the pointer is over it. A repaint is
        ''' requested only when some flag actually changed.
        ''' </summary>
        Friend Sub PointerMoveFloat(ctx As ThemeContext, ptPx As SKPoint)
            If _disposed OrElse _layout Is Nothing Then Return

            Dim changed = False

            ' The close button can only be hovered when the request allows a close button.
            Dim closeHover = _request.AllowCloseButton AndAlso Contains(_layout.CloseRect, ptPx)
            If _state.CloseHover <> closeHover Then
                _state.CloseHover = closeHover
                changed = True
            End If

            Dim checkBoxHover = IsCheckBoxHit(ptPx)
            If _state.CheckBoxHover <> checkBoxHover Then
                _state.CheckBoxHover = checkBoxHover
                changed = True
            End If

            If SyncButtonStatesFromPointer(ptPx, _pressedButtonIndex) Then
                changed = True
            End If

            If changed Then RequestInvalidate()
        End Sub

        Private Sub IMASFloatRoutedInputContent_PointerMoveFloat(ctx As ThemeContext, ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat
            Me.PointerMoveFloat(ctx, ptPx)
        End Sub

        ''' <summary>
        ''' Handles only the left button. Targets are checked in a fixed order: close button first,
        ''' then the checkbox, then the buttons. A press on an empty part of the panel returns True
        ''' but starts nothing, and a press outside the panel returns False.
        ''' </summary>
        Friend Function PointerDownFloat(ctx As ThemeContext, ptPx As SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean
            If _disposed Then Return False
            If button <> System.Windows.Forms.MouseButtons.Left Then Return False
            If _layout Is Nothing Then Return False

            ' Clears any earlier press but keeps the hover state, then runs the move logic so the
            ' hover flags match this point before the targets are checked.
            ResetPointerState(False)
            PointerMoveFloat(ctx, ptPx)

            If _request.AllowCloseButton AndAlso Contains(_layout.CloseRect, ptPx) Then
                _pressedClose = True
                _state.ClosePressed = True
                ClearButtonPressedStates()
                RequestInvalidate()
                Return True
            End If

            If IsCheckBoxHit(ptPx) Then
                _pressedCheckBox = True
                _state.CheckBoxPressed = True
                ClearButtonPressedStates()
                RequestInvalidate()
                Return True
            End If

            Dim idx = HitButtonIndex(ptPx)
            If idx >= 0 Then
                _pressedButtonIndex = idx
                ' Passing the new index marks that button as both hovered and pressed in a single
                ' pass.
                SyncButtonStatesFromPointer(ptPx, _pressedButtonIndex)
                RequestInvalidate()
                Return True
            End If

            ' Panel-relative test on the panel rect cached by the last RenderFloat.
            Return Contains(_panelRectPx, ptPx)
        End Function

        Private Function IMASFloatRoutedInputContent_PointerDownFloat(ctx As ThemeContext, ptPx As SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat
            Return Me.PointerDownFloat(ctx, ptPx, button)
        End Function

        ''' <summary>
        ''' Acts only when the release lands on the target where the press began. A close or button
        ''' press released elsewhere is still reported as consumed, and any release also refreshes
        ''' the hover flags.
        ''' </summary>
        Friend Function PointerUpFloat(ctx As ThemeContext, ptPx As SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean
            If _disposed Then Return False
            If button <> System.Windows.Forms.MouseButtons.Left Then Return False
            If _layout Is Nothing Then Return False

            Dim consumed = False

            If _pressedClose Then
                consumed = True
                ' A close press released off the close button falls through to the common reset at
                ' the end and completes nothing.
                If _request.AllowCloseButton AndAlso Contains(_layout.CloseRect, ptPx) Then
                    ResetPointerState()
                    Complete(MessageBoxResult.Close)
                    Return True
                End If
            End If

            ' The checkbox toggles only when the release is inside one of its rects. Either way
            ' the release returns True and leaves the float open.
            If _pressedCheckBox Then
                consumed = True
                If IsCheckBoxHit(ptPx) Then
                    _request.CheckBoxChecked = Not _request.CheckBoxChecked
                End If
                ResetPointerState(False)
                ' Passing -1 keeps hover on whatever button is under the pointer but clears every
                ' pressed flag.
                SyncButtonStatesFromPointer(ptPx, -1)
                RequestInvalidate()
                Return True
            End If

            If _pressedButtonIndex >= 0 Then
                consumed = True
                ' The index is copied first because ResetPointerState sets _pressedButtonIndex
                ' back to -1 before Complete runs.
                Dim pressed = _pressedButtonIndex
                If HitButtonIndex(ptPx) = pressed Then
                    Dim result = ResolveButtonResult(pressed)
                    ResetPointerState()
                    Complete(result)
                    Return True
                End If
            End If

            ' Runs for a release with no press, or with a press released off its target. It
            ' returns True only if a press had been recorded.
            ResetPointerState(False)
            SyncButtonStatesFromPointer(ptPx, -1)
            RequestInvalidate()
            Return consumed
        End Function

        Private Function IMASFloatRoutedInputContent_PointerUpFloat(ctx As ThemeContext, ptPx As SKPoint, button As System.Windows.Forms.MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat
            Return Me.PointerUpFloat(ctx, ptPx, button)
        End Function

        ''' <summary>
        ''' Scrolls only when the layout has scrollable content and the pointer is over the content
        ''' viewport or its scroll rail. A positive delta moves the content up by lowering the
        ''' offset. A delta of zero changes nothing but still returns True.
        ''' </summary>
        Friend Function PointerWheelFloat(ctx As ThemeContext, ptPx As SKPoint, delta As Integer) As Boolean
            If _disposed Then Return False
            If _layout Is Nothing Then Return False
            If Not _layout.HasScrollableContent Then Return False

            If Not Contains(_layout.ContentViewportRect, ptPx) AndAlso
               Not Contains(_layout.ContentScrollRailRect, ptPx) Then
                Return False
            End If

            ' Uses a step of 12% of the viewport height, with 12 px as the least. For example, a
            ' 200 px viewport gives 24, while an 80 px viewport gives 9.6, which is raised to 12.
            Dim [step] = Math.Max(12F, _layout.ContentViewportRect.Height * 0.12F)

            If delta > 0 Then
                _state.ContentScrollOffsetY -= [step]
            ElseIf delta < 0 Then
                _state.ContentScrollOffsetY += [step]
            End If

            ClampScrollOffset()
            RequestInvalidate()
            Return True
        End Function

        Private Function IMASFloatRoutedInputContent_PointerWheelFloat(ctx As ThemeContext, ptPx As SKPoint, delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat
            Return Me.PointerWheelFloat(ctx, ptPx, delta)
        End Function

        ''' <summary>
        ''' Needs no layout, so Enter and Escape work even before the first render. NormalizeRequest
        ''' has already replaced a None DefaultResult with OK and a None EscapeResult with Close.
        ''' Any other key returns False and is left to the host.
        ''' </summary>
        Friend Function KeyDownFloat(ctx As ThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
            If _disposed Then Return False

            Select Case keyCode
                Case System.Windows.Forms.Keys.Enter
                    Complete(_request.DefaultResult)
                    Return True
                Case System.Windows.Forms.Keys.Escape
                    Complete(_request.EscapeResult)
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Private Function IMASFloatRoutedInputContent_KeyDownFloat(ctx As ThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat
            Return Me.KeyDownFloat(ctx, keyCode)
        End Function

        ''' <summary>
        ''' This method, TextInputFloat and Win32ImeMessageFloat always return False, matching
        ''' AcceptsTextInput being False.
        ''' </summary>
        Friend Function KeyUpFloat(ctx As ThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
            Return False
        End Function

        Private Function IMASFloatRoutedInputContent_KeyUpFloat(ctx As ThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat
            Return Me.KeyUpFloat(ctx, keyCode)
        End Function

        Friend Function TextInputFloat(ctx As ThemeContext, text As String) As Boolean
            Return False
        End Function

        Private Function IMASFloatRoutedInputContent_TextInputFloat(ctx As ThemeContext, text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat
            Return Me.TextInputFloat(ctx, text)
        End Function

        Friend Function Win32ImeMessageFloat(ctx As ThemeContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean
            Return False
        End Function

        Private Function IMASFloatRoutedInputContent_Win32ImeMessageFloat(ctx As ThemeContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
            Return Me.Win32ImeMessageFloat(ctx, hwnd, message, wParam, lParam)
        End Function

        ''' <summary>
        ''' A None result is turned into Close, so Accept does not receive None from this method.
        ''' Without an attached session nothing happens. This method does not dispose the content or
        ''' reset its own state.
        ''' </summary>
        Private Sub Complete(result As MessageBoxResult)
            If _disposed Then Return
            If result = MessageBoxResult.None Then result = MessageBoxResult.Close

            Dim session = _session
            If session IsNot Nothing Then
                session.Accept(result)
            End If
        End Sub

        ''' <summary>
        ''' A non-None entry in ButtonResults wins. Otherwise the resolver derives the result from
        ''' the button itself. For example, with ButtonResults of OK and None, index 1 falls through
        ''' to the resolver for Buttons(1). An index that neither list covers gives None, which
        ''' Complete turns into Close.
        ''' </summary>
        Private Function ResolveButtonResult(index As Integer) As MessageBoxResult
            If index < 0 Then Return MessageBoxResult.None

            If _request.ButtonResults IsNot Nothing AndAlso
               index < _request.ButtonResults.Count Then
                Dim configured = _request.ButtonResults(index)
                If configured <> MessageBoxResult.None Then
                    Return configured
                End If
            End If

            Dim buttons = MessageBoxLayoutEngine.GetSafeButtons(_request)
            If buttons IsNot Nothing AndAlso index < buttons.Count Then
                Return MessageBoxResultResolver.Resolve(_request, buttons(index), index)
            End If

            Return MessageBoxResult.None
        End Function

        ''' <summary>
        ''' Changes the request in place when one is given, and creates a new one when it is
        ''' Nothing. If ButtonResults is missing or its count differs from the number of buttons,
        ''' the whole list is rebuilt; 3 buttons with 2 results give 3 freshly resolved entries,
        ''' dropping the 2 that were given.
        ''' </summary>
        Private Shared Function NormalizeRequest(source As MessageBoxRequest) As MessageBoxRequest
            Dim request = If(source, New MessageBoxRequest())

            request.Title = If(request.Title, String.Empty)
            request.Message = If(request.Message, String.Empty)
            request.Detail = If(request.Detail, String.Empty)

            If request.Buttons Is Nothing OrElse request.Buttons.Count = 0 Then
                request.Buttons = MessageBoxPresets.OK()
            End If

            If request.ButtonResults Is Nothing OrElse request.ButtonResults.Count <> request.Buttons.Count Then
                Dim resolved = New List(Of MessageBoxResult)()
                For i = 0 To request.Buttons.Count - 1
                    resolved.Add(MessageBoxResultResolver.Resolve(request, request.Buttons(i), i))
                Next
                request.ButtonResults = resolved
            End If

            If request.DefaultResult = MessageBoxResult.None Then
                request.DefaultResult = MessageBoxResult.OK
            End If

            If request.EscapeResult = MessageBoxResult.None Then
                request.EscapeResult = MessageBoxResult.Close
            End If

            If request.CompanyIcon Is Nothing Then
                request.CompanyIcon = New MessageBoxCompanyIconSpec()
            End If

            request.CheckBoxText = If(request.CheckBoxText, String.Empty)
            ' A hidden checkbox is always reported as unchecked.
            If Not request.ShowCheckBox Then request.CheckBoxChecked = False
            Return request
        End Function

        ''' <summary>
        ''' Returns the lowest matching index, so on a shared edge the earlier button wins. It
        ''' returns -1 when there is no layout or no button under the point.
        ''' </summary>
        Private Function HitButtonIndex(ptPx As SKPoint) As Integer
            If _layout Is Nothing OrElse _layout.ButtonRects Is Nothing Then Return -1

            For i = 0 To _layout.ButtonRects.Count - 1
                If Contains(_layout.ButtonRects(i), ptPx) Then Return i
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Tests the row, the box and the label text rects, so a click on the label also counts. An
        ''' empty rect never matches, so any part the layout leaves empty is ignored.
        ''' </summary>
        Private Function IsCheckBoxHit(ptPx As SKPoint) As Boolean
            If _layout Is Nothing Then Return False
            If Not _request.ShowCheckBox Then Return False

            Return Contains(_layout.CheckBoxRowRect, ptPx) OrElse
                   Contains(_layout.CheckBoxBoxRect, ptPx) OrElse
                   Contains(_layout.CheckBoxTextRect, ptPx)
        End Function

        ''' <summary>
        ''' Keeps the offset between 0 and MaxContentScrollOffsetY, treating a negative maximum as
        ''' 0. Without a layout the offset goes back to 0.
        ''' </summary>
        Private Sub ClampScrollOffset()
            If _layout Is Nothing Then
                _state.ContentScrollOffsetY = 0F
                Return
            End If

            Dim maxOffset = Math.Max(0F, _layout.MaxContentScrollOffsetY)
            If _state.ContentScrollOffsetY < 0F Then
                _state.ContentScrollOffsetY = 0F
            ElseIf _state.ContentScrollOffsetY > maxOffset Then
                _state.ContentScrollOffsetY = maxOffset
            End If
        End Sub

        ''' <summary>
        ''' With clearHover False, as used around presses and releases, the highlighting under the
        ''' pointer stays. The default True also clears hover and focus on every button.
        ''' </summary>
        Private Sub ResetPointerState(Optional clearHover As Boolean = True)
            _pressedButtonIndex = -1
            _pressedClose = False
            _pressedCheckBox = False

            If _state IsNot Nothing Then
                _state.ClosePressed = False
                _state.CheckBoxPressed = False
                If clearHover Then
                    _state.CloseHover = False
                    _state.CheckBoxHover = False
                End If
            End If

            ClearButtonPressedStates()
            If clearHover Then ClearButtonHoverStates()
        End Sub

        ''' <summary>
        ''' The edges are inclusive. With a rect from 10 to 20, a point at x = 20 still hits. An
        ''' empty rect never hits.
        ''' </summary>
        Private Shared Function Contains(rect As SKRect, pt As SKPoint) As Boolean
            If rect.IsEmpty Then Return False
            Return pt.X >= rect.Left AndAlso
                   pt.X <= rect.Right AndAlso
                   pt.Y >= rect.Top AndAlso
                   pt.Y <= rect.Bottom
        End Function

        ''' <summary>
        ''' Any exception from the callback is swallowed, so a failing repaint cannot interrupt
        ''' input handling or completion.
        ''' </summary>
        Private Sub RequestInvalidate()
            If _invalidate Is Nothing Then Return
            Try
                _invalidate()
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Counts the layout's button rects rather than the request's buttons, which gives 0 before
        ''' the first render.
        ''' </summary>
        Private Function GetButtonCount() As Integer
            If _layout Is Nothing OrElse _layout.ButtonRects Is Nothing Then Return 0
            Return _layout.ButtonRects.Count
        End Function

        ''' <summary>
        ''' Adds default enabled states or trims from the end until the count matches. Entries at
        ''' indexes that remain keep their current hover and pressed values.
        ''' </summary>
        Private Sub EnsureButtonStates(buttonCount As Integer)
            If _state Is Nothing Then Return
            If _state.ButtonStates Is Nothing Then _state.ButtonStates = New List(Of DRAVOLIOButtonState)()

            While _state.ButtonStates.Count < buttonCount
                _state.ButtonStates.Add(DRAVOLIOButtonState.CreateDefault(True))
            End While

            While _state.ButtonStates.Count > buttonCount
                _state.ButtonStates.RemoveAt(_state.ButtonStates.Count - 1)
            End While
        End Sub

        ''' <summary>
        ''' Every button is forced enabled and unfocused. A button is pressed only when its index
        ''' equals pressedIndex and the pointer is over it. The result tells callers whether a
        ''' repaint is needed.
        ''' </summary>
        Private Function SyncButtonStatesFromPointer(ptPx As SKPoint, pressedIndex As Integer) As Boolean
            If _layout Is Nothing OrElse _layout.ButtonRects Is Nothing Then Return False

            Dim buttonCount = _layout.ButtonRects.Count
            EnsureButtonStates(buttonCount)

            Dim changed = False
            For i = 0 To buttonCount - 1
                Dim isHovered = Contains(_layout.ButtonRects(i), ptPx)
                Dim isPressed = pressedIndex = i AndAlso isHovered
                Dim state = _state.ButtonStates(i)

                If Not state.IsEnabled Then
                    state.IsEnabled = True
                    changed = True
                End If
                If state.IsHovered <> isHovered Then
                    state.IsHovered = isHovered
                    changed = True
                End If
                If state.IsPressed <> isPressed Then
                    state.IsPressed = isPressed
                    changed = True
                End If
                If state.IsFocused Then
                    state.IsFocused = False
                    changed = True
                End If

                ' Written back to the list, so the changes take effect whether DRAVOLIOButtonState is a
                ' structure or a class.
                _state.ButtonStates(i) = state
            Next

            Return changed
        End Function

        ''' <summary>
        ''' Writes back only the entries whose pressed flag was set, leaving hover untouched.
        ''' </summary>
        Private Sub ClearButtonPressedStates()
            If _state Is Nothing OrElse _state.ButtonStates Is Nothing Then Return
            For i = 0 To _state.ButtonStates.Count - 1
                Dim state = _state.ButtonStates(i)
                If state.IsPressed Then
                    state.IsPressed = False
                    _state.ButtonStates(i) = state
                End If
            Next
        End Sub

        ''' <summary>
        ''' Clears hover, pressed and focus together, writing back only the entries that had any of
        ''' them set.
        ''' </summary>
        Private Sub ClearButtonHoverStates()
            If _state Is Nothing OrElse _state.ButtonStates Is Nothing Then Return
            For i = 0 To _state.ButtonStates.Count - 1
                Dim state = _state.ButtonStates(i)
                If state.IsHovered OrElse state.IsPressed OrElse state.IsFocused Then
                    state.IsHovered = False
                    state.IsPressed = False
                    state.IsFocused = False
                    _state.ButtonStates(i) = state
                End If
            Next
        End Sub

        ''' <summary>
        ''' Calling this a second time does nothing. Clearing the layout makes later pointer calls
        ''' return early, and RenderFloat and Complete check _disposed themselves.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                _renderer.Dispose()
            Catch
            End Try

            _session = Nothing
            _layout = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Builds float requests that show a message box in a root host. Every request uses the float
    ''' key "DRAVOLIO.MessageBox" and, by default, queues behind the float currently shown.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMessageBoxFloatRequestBuilder
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Throws for a missing host or for an owner key that is empty or only whitespace, and
        ''' trims the key it stores. A Nothing messageBox becomes a default request, which the
        ''' content then normalizes. AvailableBoundsPx is set only when the host viewport is usable.
        ''' The caller's initial bounds are used when usable, and otherwise default centered bounds
        ''' are computed.
        ''' </summary>
        Public Shared Function CreateRequest(
            rootHost As JalriRex.Host.DRAVOLIOSkiaRootHost,
            ownerKey As String,
            messageBox As MessageBoxRequest,
            Optional initialBoundsPx As SKRect = Nothing,
            Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
            Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
            Optional onOpened As System.Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As System.Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            If String.IsNullOrWhiteSpace(ownerKey) Then
                Throw New ArgumentException("MessageBox Float requires a non-empty ownerKey.", NameOf(ownerKey))
            End If

            Dim request = If(messageBox, New MessageBoxRequest())
            ' Passes the root host's RequestInvalidate, so hover, press and scroll changes in the
            ' content repaint the host.
            Dim content = New DRAVOLIOMessageBoxFloatContent(request, AddressOf rootHost.RequestInvalidate)
            Dim result As New DRAVOLIOFloatRequest With {
                .FloatKey = "DRAVOLIO.MessageBox",
                .OwnerKey = ownerKey.Trim(),
                .Content = content,
                .ShowPolicy = showPolicy,
                .Shield = If(shield, DRAVOLIOFloatShieldOptions.None),
                .OnOpened = onOpened,
                .OnClosed = onClosed
            }

            Dim surfaceBoundsPx = rootHost.GetSurfaceViewportPx(0F)
            If IsUsableRect(surfaceBoundsPx) Then
                result.AvailableBoundsPx = surfaceBoundsPx
            End If

            If IsUsableRect(initialBoundsPx) Then
                result.InitialBoundsPx = initialBoundsPx
            Else
                result.InitialBoundsPx = CreateDefaultCenteredBoundsPx(rootHost, surfaceBoundsPx, request)
            End If

            Return result
        End Function

        ''' <summary>
        ''' This preset and the Success, Warning, Error and Question presets all queue behind the
        ''' current float, pass no shield and no onOpened callback, and let CreateRequest compute
        ''' the bounds.
        ''' </summary>
        Public Shared Function Information(
            rootHost As JalriRex.Host.DRAVOLIOSkiaRootHost,
            ownerKey As String,
            message As String,
            Optional title As String = "Information",
            Optional detail As String = "",
            Optional onClosed As System.Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Return CreateRequest(
                rootHost,
                ownerKey,
                MessageBoxRequestFactory.Info(message, title, detail),
                Nothing,
                DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                Nothing,
                Nothing,
                onClosed
            )
        End Function

        Public Shared Function Success(
            rootHost As JalriRex.Host.DRAVOLIOSkiaRootHost,
            ownerKey As String,
            message As String,
            Optional title As String = "Success",
            Optional detail As String = "",
            Optional onClosed As System.Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Return CreateRequest(
                rootHost,
                ownerKey,
                MessageBoxRequestFactory.Success(message, title, detail),
                Nothing,
                DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                Nothing,
                Nothing,
                onClosed
            )
        End Function

        Public Shared Function Warning(
            rootHost As JalriRex.Host.DRAVOLIOSkiaRootHost,
            ownerKey As String,
            message As String,
            Optional title As String = "Warning",
            Optional detail As String = "",
            Optional onClosed As System.Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Return CreateRequest(
                rootHost,
                ownerKey,
                MessageBoxRequestFactory.Warning(message, title, detail),
                Nothing,
                DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                Nothing,
                Nothing,
                onClosed
            )
        End Function

        Public Shared Function [Error](
            rootHost As JalriRex.Host.DRAVOLIOSkiaRootHost,
            ownerKey As String,
            message As String,
            Optional title As String = "Error",
            Optional detail As String = "",
            Optional onClosed As System.Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Return CreateRequest(
                rootHost,
                ownerKey,
                MessageBoxRequestFactory.Error(message, title, detail),
                Nothing,
                DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                Nothing,
                Nothing,
                onClosed
            )
        End Function

        ''' <summary>
        ''' Unlike the other presets, this one takes the title before the message.
        ''' </summary>
        Public Shared Function Question(
            rootHost As JalriRex.Host.DRAVOLIOSkiaRootHost,
            ownerKey As String,
            title As String,
            message As String,
            Optional detail As String = "",
            Optional onClosed As System.Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Return CreateRequest(
                rootHost,
                ownerKey,
                MessageBoxRequestFactory.Question(title, message, detail),
                Nothing,
                DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                Nothing,
                Nothing,
                onClosed
            )
        End Function

        ''' <summary>
        ''' Builds a Question-kind request with OK and Cancel buttons and a close button, then
        ''' queues it like the other presets.
        ''' </summary>
        Public Shared Function Confirm(
            rootHost As JalriRex.Host.DRAVOLIOSkiaRootHost,
            ownerKey As String,
            title As String,
            message As String,
            Optional detail As String = "",
            Optional onClosed As System.Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Dim request = MessageBoxRequestBuilder.
                Create(MessageBoxKind.Question).
                WithTitle(title).
                WithMessage(message).
                WithDetail(detail).
                WithButtonsOKCancel().
                WithCloseButton(True).
                Build()

            Return CreateRequest(
                rootHost,
                ownerKey,
                request,
                Nothing,
                DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                Nothing,
                Nothing,
                onClosed
            )
        End Function

        ''' <summary>
        ''' Centers the fixed panel size scaled by dpi, leaving a margin of 12*dpi on each side. At
        ''' dpi 1 in an 800x600 viewport with 450x170 metrics, the result is left 175, top 215. At
        ''' dpi 2, the width of 900 is capped at 800-48 = 752, giving left 24. The rect is not
        ''' pixel-snapped.
        ''' </summary>
        Private Shared Function CreateDefaultCenteredBoundsPx(
            rootHost As JalriRex.Host.DRAVOLIOSkiaRootHost,
            availablePx As SKRect,
            messageBox As MessageBoxRequest) As SKRect

            If rootHost Is Nothing Then Return SKRect.Empty
            If Not IsUsableRect(availablePx) Then
                availablePx = rootHost.GetSurfaceViewportPx(0F)
            End If
            If Not IsUsableRect(availablePx) Then Return SKRect.Empty

            ' Floors dpi at 0.01 so a zero or negative host dpi cannot collapse the size.
            Dim dpi = Math.Max(0.01F, rootHost.GetDpi())
            Dim metrics = If(messageBox IsNot Nothing AndAlso messageBox.MetricsOverride IsNot Nothing, messageBox.MetricsOverride, MessageBoxMetricsDefaults.Create())
            Dim width = Math.Max(1F, metrics.FixedPanelWidth * dpi)
            Dim height = Math.Max(1F, metrics.FixedPanelHeight * dpi)

            width = Math.Min(width, Math.Max(1F, availablePx.Width - (24F * dpi)))
            height = Math.Min(height, Math.Max(1F, availablePx.Height - (24F * dpi)))

            Dim left = availablePx.Left + ((availablePx.Width - width) * 0.5F)
            Dim top = availablePx.Top + ((availablePx.Height - height) * 0.5F)
            Return New SKRect(left, top, left + width, top + height)
        End Function

        ''' <summary>
        ''' Both sides must be wider than 1 px, so an omitted initialBoundsPx, with zero width, is
        ''' not usable.
        ''' </summary>
        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso rect.Width > 1F AndAlso rect.Height > 1F
        End Function
    End Class
End Namespace
