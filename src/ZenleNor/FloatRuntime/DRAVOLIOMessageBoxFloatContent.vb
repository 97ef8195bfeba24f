' Shows a message box inside a floating surface and turns pointer and keyboard input into a
' completed result. The request is normalized once in the constructor. Each render then measures
' the panel, centers it in the host bounds, computes a layout and draws it, keeping the layout and
' panel rectangle for the input handlers that follow. Pointer input acts only when a press and its
' release land on the same target. Moves are checked in this order: header drag, then content
' scrollbar, then hover. Presses are checked in this order: close button, checkbox, scrollbar,
' buttons, header drag. Every completion goes through the attached session, and the scroll offset
' in the shared interaction state is read back from the scroll adapter and clamped to the layout's
' maximum.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports ZenleNor.Components
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Scroll
Imports ZenleNor.SkiaScroll
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' The session reference is held only between AttachSession and DetachSession or Dispose, and
    ''' every completion and header drag needs it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMessageBoxFloatContent
        Implements IMASFloatContent
        Implements IMASFloatInputPolicy
        Implements IMASFloatRenderableContent
        Implements IMASFloatRoutedInputContent
        Implements IMASFloatPointerMoveChangeAwareContent
        Implements IMASFloatSurfaceSizeContract
        Implements IDisposable

        Public ReadOnly Property Name As String
            Get
                Return "DRAVOLIOMessageBoxFloatContent"
            End Get
        End Property

        ''' <summary>
        ''' This is the caller's own request object, not a copy, after NormalizeRequest has filled
        ''' in defaults. The checkbox toggle writes CheckBoxChecked back into it, so the caller can
        ''' read the final checked state.
        ''' </summary>
        Private ReadOnly _request As MessageBoxRequest
        Private ReadOnly _renderer As MessageBoxRenderer
        ''' <summary>
        ''' Shared with the renderer: it holds the hover and pressed flags, the per-button states
        ''' and ContentScrollOffsetY that Render reads.
        ''' </summary>
        Private ReadOnly _state As MessageBoxInteractionState
        Private ReadOnly _invalidate As Action
        Private ReadOnly _panelShellDrag As New DRAVOLIOPanelShellDragController()

        Private _session As IMASFloatSession
        Private _scroll As SkiaScrollAdapter
        Private _scrollCtx As JalriRexContext
        ''' <summary>
        ''' Stays Nothing until the first RenderFloat, and Dispose sets it back to Nothing. While it
        ''' is Nothing, every pointer handler returns False, so input that arrives before the first
        ''' paint is ignored.
        ''' </summary>
        Private _layout As MessageBoxLayoutResult
        ''' <summary>
        ''' Panel rectangle from the last render. HitTestFloat and the fallback return of
        ''' PointerDownFloat use it instead of the whole host bounds.
        ''' </summary>
        Private _panelRectPx As SKRect = SKRect.Empty

        ''' <summary>
        ''' Index into _layout.ButtonRects of the button that received the press; -1 means no button
        ''' is pressed.
        ''' </summary>
        Private _pressedButtonIndex As Integer = -1
        Private _pressedClose As Boolean
        Private _pressedCheckBox As Boolean
        ''' <summary>
        ''' True from a press on the scrollbar rail until the matching release or a cancel. While it
        ''' is set, moves keep going to the scroll adapter even when the pointer leaves the rail.
        ''' </summary>
        Private _scrollDragging As Boolean
        ''' <summary>
        ''' Chooses the highlighted form of the scrollbar in DrawContentScrollbar.
        ''' </summary>
        Private _isOverScrollbar As Boolean
        Private _disposed As Boolean

        ''' <summary>
        ''' When invalidate is Nothing, RequestInvalidate does nothing, so state changes only show
        ''' up on the host's next own repaint.
        ''' </summary>
        Friend Sub New(ByVal request As MessageBoxRequest, Optional ByVal invalidate As Action = Nothing)
            _request = NormalizeRequest(request)
            _renderer = New MessageBoxRenderer()
            _state = New MessageBoxInteractionState()
            _invalidate = invalidate
        End Sub

        Public Sub AttachSession(ByVal session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            _session = session
        End Sub

        ''' <summary>
        ''' Clears the session, stops any header drag and scroll drag, and clears pressed and hover
        ''' state, so a session attached later starts from a neutral pointer state.
        ''' </summary>
        Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            _session = Nothing
            _panelShellDrag.Cancel()
            CancelScrollInteraction()
            ResetPointerState()
        End Sub

        ''' <summary>
        ''' The intent is normalized before being passed to the shared resolver with the MessageBox
        ''' surface kind.
        ''' </summary>
        Private Function MeasureFloatSurface(ByVal context As DRAVOLIOSizeContext, ByVal availableSize As SKSize, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASFloatSurfaceSizeContract.MeasureFloatSurface
            Return DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(DRAVOLIOFloatSurfaceKind.MessageBox, context, availableSize, DRAVOLIOSize.Normalize(intent))
        End Function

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
        ''' Outside clicks dismiss only when the request allows backdrop dismissal.
        ''' SwallowOutsidePointer asks for them to be swallowed in both cases.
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
        ''' Escape is not left to the host; KeyDownFloat handles it so that the request's
        ''' EscapeResult is reported.
        ''' </summary>
        Public ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Measure and layout are recomputed on every frame. The order matters: the layout must
        ''' exist before the scroll adapter is sized from its rects, button states must be resized
        ''' to the layout's button count before Render reads them, and the offset is clamped after
        ''' the adapter update so the renderer never sees an out-of-range scroll.
        ''' </summary>
        Friend Sub RenderFloat(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat

            If _disposed Then Exit Sub
            If canvas Is Nothing Then Exit Sub
            If ctx Is Nothing Then Exit Sub
            If boundsPx.IsEmpty Then Exit Sub
            If boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then Exit Sub

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' A MetricsOverride on the request replaces the default metrics for measuring, layout
            ' and the size fallbacks in ResolvePanelRect.
            Dim metrics As MessageBoxMetrics = If(_request.MetricsOverride, MessageBoxMetricsDefaults.Create())
            Dim measure As MessageBoxMeasureResult = MessageBoxMeasureEngine.Measure(dpi, _request, ctx, metrics)
            Dim panelRect As SKRect = ResolvePanelRect(boundsPx, measure, dpi, metrics)

            _panelRectPx = panelRect
            _layout = MessageBoxLayoutEngine.Compute(panelRect, dpi, _request, measure, metrics)
            EnsureScrollForContext(ctx)
            UpdateContentScrollHost(dpi)
            EnsureButtonStates(GetButtonCount())
            ClampScrollOffset()

            _renderer.Render(canvas, ctx, panelRect, _request, _state, _layout)
            DrawContentScrollbar(canvas)
        End Sub

        ''' <summary>
        ''' Centers the measured panel in the host. Example: host 800x600 at the origin, dpi 1.5,
        ''' measured size 0x0 with Nothing metrics falls back to 675x255. Left is (800-675)/2 = 62.5
        ''' and top is (600-255)/2 = 172.5, and the result is then passed through
        ''' PixelSnap.SnapRectHalf.
        ''' </summary>
        Private Shared Function ResolvePanelRect(ByVal hostBoundsPx As SKRect, ByVal measure As MessageBoxMeasureResult, ByVal dpi As Single, ByVal metrics As MessageBoxMetrics) As SKRect
            If hostBoundsPx.IsEmpty Then
                Return SKRect.Empty
            End If

            Dim width As Single = 0.0F
            Dim height As Single = 0.0F

            If measure IsNot Nothing Then
                width = measure.PanelWidth
                height = measure.PanelHeight
            End If

            ' A measured size of 1 px or less counts as unmeasured and takes the fixed size from
            ' the metrics (450x170 when metrics is Nothing), scaled by dpi.
            If width <= 1.0F Then
                width = If(metrics Is Nothing, 450.0F, metrics.FixedPanelWidth) * dpi
            End If

            If height <= 1.0F Then
                height = If(metrics Is Nothing, 170.0F, metrics.FixedPanelHeight) * dpi
            End If

            ' Each side is clamped to between 1 px and the host size. A 675 px panel in a 500 px
            ' wide host becomes 500 px wide with left equal to the host's left.
            width = Math.Min(Math.Max(1.0F, width), Math.Max(1.0F, hostBoundsPx.Width))
            height = Math.Min(Math.Max(1.0F, height), Math.Max(1.0F, hostBoundsPx.Height))

            Dim left As Single = hostBoundsPx.Left + (hostBoundsPx.Width - width) * 0.5F
            Dim top As Single = hostBoundsPx.Top + (hostBoundsPx.Height - height) * 0.5F

            Return PixelSnap.SnapRectHalf(New SKRect(left, top, left + width, top + height))
        End Function

        ''' <summary>
        ''' Before the first render, _panelRectPx is empty, so the whole bounds count as a hit.
        ''' </summary>
        Friend Function HitTestFloat(ByVal ctx As JalriRexContext, ByVal boundsPx As SKRect, ByVal ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat
            Return Contains(If(Not _panelRectPx.IsEmpty, _panelRectPx, boundsPx), ptPx)
        End Function

        Friend Sub PointerMoveFloat(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat
            If PointerMoveFloatVisualChanged(ctx, ptPx) Then
                RequestInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' A header drag takes every move and always reports a change. Next, the scrollbar may
        ''' claim the move. Only then are the close, checkbox and button hover flags recomputed, and
        ''' each flag that flips marks the visual as changed.
        ''' </summary>
        Friend Function PointerMoveFloatVisualChanged(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint) As Boolean Implements IMASFloatPointerMoveChangeAwareContent.PointerMoveFloatVisualChanged
            If _disposed Then Return False
            If _layout Is Nothing Then Return False

            If _panelShellDrag.IsDragging Then
                ' The new bounds are computed against the session's available area. They are
                ' applied only when a session is attached.
                Dim movedBoundsPx As SKRect = _panelShellDrag.DragTo(ptPx, ResolveAvailableBoundsPx())
                If _session IsNot Nothing Then
                    _session.TrySetBoundsPx(movedBoundsPx)
                End If

                Return True
            End If

            If HandleContentScrollMove(ptPx) Then Return True

            Dim changed As Boolean = False
            Dim previousCloseHover As Boolean = _state.CloseHover
            ' The close rectangle counts as hovered only when the request allows a close button.
            Dim closeHover As Boolean = _request.AllowCloseButton AndAlso Contains(_layout.CloseRect, ptPx)

            If previousCloseHover <> closeHover Then
                _state.CloseHover = closeHover
                changed = True
            End If

            Dim previousCheckBoxHover As Boolean = _state.CheckBoxHover
            Dim checkBoxHover As Boolean = IsCheckBoxHit(ptPx)
            If previousCheckBoxHover <> checkBoxHover Then
                _state.CheckBoxHover = checkBoxHover
                changed = True
            End If
            ' The current pressed index is passed so that a held button looks pressed only while
            ' the pointer is over it.
            If SyncButtonStatesFromPointer(ptPx, _pressedButtonIndex) Then
                changed = True
            End If
            Return changed
        End Function

        ''' <summary>
        ''' Only the left button is handled. ResetPointerState(False) clears earlier pressed flags
        ''' but keeps hover. PointerMoveFloat then refreshes hover for this point before targets are
        ''' tested in order. A press on empty panel background still returns True, so it is
        ''' consumed.
        ''' </summary>
        Friend Function PointerDownFloat(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat
            If _disposed Then Return False
            If button <> MouseButtons.Left Then Return False
            If _layout Is Nothing Then Return False

            ' This must run before the hover refresh. Otherwise SyncButtonStatesFromPointer would
            ' still see an old _pressedButtonIndex.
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

            If HandleContentScrollDown(ptPx) Then Return True

            Dim hitIndex As Integer = HitButtonIndex(ptPx)
            If hitIndex >= 0 Then
                _pressedButtonIndex = hitIndex
                SyncButtonStatesFromPointer(ptPx, _pressedButtonIndex)
                RequestInvalidate()
                Return True
            End If

            ' Reached only when no control was hit, so dragging can start from header areas that
            ' hold no close button.
            If TryBeginPanelShellDrag(ptPx, button) Then
                Return True
            End If

            Return Contains(_panelRectPx, ptPx)
        End Function

        ''' <summary>
        ''' An active header drag or scroll drag ends first and consumes the release. After that, a
        ''' target acts only if the release lands on the same target that took the press. Close
        ''' completes with Close and the Cancelled reason; a button completes with its resolved
        ''' result.
        ''' </summary>
        Friend Function PointerUpFloat(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat
            If _disposed Then Return False
            If button <> MouseButtons.Left Then Return False
            If _layout Is Nothing Then Return False

            If _panelShellDrag.IsDragging Then
                _panelShellDrag.EndDrag()
                RequestInvalidate()
                Return True
            End If

            If _scrollDragging Then
                _scrollDragging = False
                CompleteContentScrollPointerUp()
                RequestInvalidate()
                Return True
            End If

            ' Becomes True when a press had started on any target, so the release is consumed even
            ' when it misses that target.
            Dim sourceSeen As Boolean = False

            If _pressedClose Then
                sourceSeen = True

                If _request.AllowCloseButton AndAlso Contains(_layout.CloseRect, ptPx) Then
                    ResetPointerState(True)
                    Complete(MessageBoxResult.Close, DRAVOLIOFloatCloseReason.Cancelled)
                    Return True
                End If
            End If

            ' A checkbox release always returns True and never completes. It toggles the request's
            ' flag only when released over the checkbox row, box or text.
            If _pressedCheckBox Then
                sourceSeen = True

                If IsCheckBoxHit(ptPx) Then
                    _request.CheckBoxChecked = Not _request.CheckBoxChecked
                End If

                ResetPointerState(False)
                SyncButtonStatesFromPointer(ptPx, -1)
                RequestInvalidate()
                Return True
            End If

            If _pressedButtonIndex >= 0 Then
                sourceSeen = True

                ' Copied to a local because ResetPointerState sets the field back to -1 before
                ' Complete runs.
                Dim pressedIndex As Integer = _pressedButtonIndex
                If HitButtonIndex(ptPx) = pressedIndex Then
                    Dim completionResult As MessageBoxResult = ResolveButtonResult(pressedIndex)
                    ResetPointerState(True)
                    Complete(completionResult)
                    Return True
                End If
            End If

            ' A release that completed nothing clears the pressed flags and re-syncs button hover
            ' with no pressed index.
            ResetPointerState(False)
            SyncButtonStatesFromPointer(ptPx, -1)
            RequestInvalidate()
            Return sourceSeen
        End Function

        ''' <summary>
        ''' A drag starts only on the Header target of the shell hit test, and only when the session
        ''' can report its current bounds as the starting point.
        ''' </summary>
        Private Function TryBeginPanelShellDrag(ByVal ptPx As SKPoint, ByVal button As MouseButtons) As Boolean
            If _session Is Nothing Then Return False
            If _layout Is Nothing OrElse _layout.ShellResult Is Nothing Then Return False

            If _layout.ShellResult.HitTest(ptPx) <> DRAVOLIOPanelShellHitTarget.Header Then
                Return False
            End If

            Dim startBoundsPx As SKRect = SKRect.Empty
            If Not _session.TryGetBoundsPx(startBoundsPx) Then Return False

            Return _panelShellDrag.BeginDrag(ptPx, _layout.ShellResult, startBoundsPx, button)
        End Function

        ''' <summary>
        ''' Returns SKRect.Empty when there is no session or when reading AvailableBoundsPx throws.
        ''' </summary>
        Private Function ResolveAvailableBoundsPx() As SKRect
            If _session Is Nothing Then Return SKRect.Empty

            Try
                Return _session.AvailableBoundsPx
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "MessageBox.Float.ResolveAvailableBounds", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Return SKRect.Empty
        End Function

        ''' <summary>
        ''' Handles the wheel only when the content scrolls and the pointer is over the viewport or
        ''' the rail. The step is the larger of 12 px and 12% of the viewport height. A 200 px
        ''' viewport gives 24 px; an 80 px viewport gives 9.6, which is raised to 12.
        ''' </summary>
        Friend Function PointerWheelFloat(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat
            If _disposed Then Return False
            If _layout Is Nothing Then Return False
            If Not _layout.HasScrollableContent Then Return False
            If Not Contains(_layout.ContentViewportRect, ptPx) AndAlso _
               Not Contains(_layout.ContentScrollRailRect, ptPx) Then
                Return False
            End If

            Dim pageDelta As Single = Math.Max(12.0F, _layout.ContentViewportRect.Height * 0.12F)

            If _scroll IsNot Nothing Then
                Try
                    _scroll.MouseWheel(delta, pageDelta)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "MessageBox.Float.ScrollWheel", "PointerWheelFloat")
                End Try
            Else
                ' Without an adapter, each wheel event moves exactly one step whatever the size of
                ' delta. A positive delta lowers the offset, which scrolls toward the top.
                If delta > 0 Then
                    _state.ContentScrollOffsetY -= pageDelta
                ElseIf delta < 0 Then
                    _state.ContentScrollOffsetY += pageDelta
                End If
            End If

            ' Does nothing when there is no adapter, so the fallback offset above is kept and only
            ' clamped.
            SyncScrollOffsetFromAdapter()
            ClampScrollOffset()
            RequestInvalidate()
            Return True
        End Function

        ''' <summary>
        ''' The adapter is created lazily on the first context. If creation fails it stays Nothing,
        ''' and the next render tries again. Later, a different context object only updates the
        ''' theme. The early exit after creation skips that update in the same call.
        ''' </summary>
        Private Sub EnsureScrollForContext(ByVal ctx As JalriRexContext)
            If _disposed Then Exit Sub
            If ctx Is Nothing Then Exit Sub

            If _scroll Is Nothing Then
                Try
                    _scroll = ScrollFactory.Create(ctx, AddressOf RequestInvalidate, 10.0F, 36.0F)
                    _scrollCtx = ctx
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "MessageBox.Float.ScrollCreate", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                    _scroll = Nothing
                    _scrollCtx = Nothing
                End Try

                Exit Sub
            End If

            If Not ReferenceEquals(_scrollCtx, ctx) Then
                Try
                    _scroll.UpdateThemeContext(ctx)
                    _scrollCtx = ctx
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "MessageBox.Float.ScrollThemeUpdate", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' When the layout has nothing to scroll, the offset is reset to 0. Any scroll drag or
        ''' hover is cancelled only if one existed, so a layout that stops overflowing cannot leave
        ''' a stale drag.
        ''' </summary>
        Private Sub UpdateContentScrollHost(ByVal dpi As Single)
            If _layout Is Nothing Then
                _state.ContentScrollOffsetY = 0.0F
                Exit Sub
            End If

            If Not _layout.HasScrollableContent Then
                Dim hadScrollInteraction As Boolean = _
                    _scrollDragging OrElse _
                    _isOverScrollbar OrElse _
                    _state.ContentScrollOffsetY > 0.0F

                _state.ContentScrollOffsetY = 0.0F

                If hadScrollInteraction Then
                    CancelScrollInteraction()
                End If

                Exit Sub
            End If

            If _scroll Is Nothing Then Exit Sub
            If _layout.ContentScrollHostRect.IsEmpty Then Exit Sub

            ' The content height passed to the adapter is never smaller than the host height, so
            ' the adapter never sees content shorter than its viewport.
            Dim contentHeightPx As Single = _
                Math.Max(_layout.ContentScrollHostRect.Height, _layout.ContentRect.Height)

            Try
                _scroll.Update(_layout.ContentScrollHostRect, dpi, contentHeightPx)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "MessageBox.Float.ScrollUpdate", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            SyncScrollOffsetFromAdapter()
        End Sub

        ''' <summary>
        ''' When an adapter exists, its Offset is the source of truth, and the shared state only
        ''' mirrors it.
        ''' </summary>
        Private Sub SyncScrollOffsetFromAdapter()
            If _scroll Is Nothing Then Exit Sub

            Try
                _state.ContentScrollOffsetY = _scroll.Offset
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "MessageBox.Float.ScrollOffset", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Private Sub DrawContentScrollbar(ByVal canvas As SKCanvas)
            If _disposed Then Exit Sub
            If canvas Is Nothing Then Exit Sub
            If _layout Is Nothing Then Exit Sub
            If Not _layout.HasScrollableContent Then Exit Sub
            If _scroll Is Nothing Then Exit Sub

            Try
                _scroll.Draw(canvas, _isOverScrollbar OrElse _scrollDragging)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "MessageBox.Float.ScrollDraw", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' While dragging, or while over the widened rail, the pointer belongs to the scrollbar.
        ''' Close, checkbox and button hover are cleared so nothing else highlights, and the move is
        ''' forwarded to the adapter. The first move off the rail returns True once, so the
        ''' scrollbar is redrawn without its highlight.
        ''' </summary>
        Private Function HandleContentScrollMove(ByVal ptPx As SKPoint) As Boolean
            If _layout Is Nothing Then Return False

            If Not _layout.HasScrollableContent Then
                _isOverScrollbar = False
                _scrollDragging = False
                Return False
            End If
            If _scroll Is Nothing Then Return False

            Dim scrollbarHit As Boolean = IsContentScrollHit(ptPx)

            If _scrollDragging OrElse scrollbarHit Then
                _isOverScrollbar = True
                ClearButtonHoverStates()
                _state.CloseHover = False
                _state.CheckBoxHover = False

                Try
                    _scroll.MouseMove(ptPx)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "MessageBox.Float.ScrollMove", "HandleContentScrollMove")
                End Try

                SyncScrollOffsetFromAdapter()
                ClampScrollOffset()
                Return True
            End If

            If _isOverScrollbar Then
                _isOverScrollbar = False
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Uses the same step formula as the wheel. If the adapter's MouseDown throws, the drag
        ''' flag is cleared, but the press is still consumed and a redraw is requested.
        ''' </summary>
        Private Function HandleContentScrollDown(ByVal ptPx As SKPoint) As Boolean
            If _layout Is Nothing Then Return False
            If Not _layout.HasScrollableContent Then Return False
            If _scroll Is Nothing Then Return False
            If Not IsContentScrollHit(ptPx) Then Return False

            _isOverScrollbar = True
            _scrollDragging = True
            ClearButtonPressedStates()
            ClearButtonHoverStates()

            Dim pageDelta As Single = Math.Max(12.0F, _layout.ContentViewportRect.Height * 0.12F)

            Try
                _scroll.MouseDown(ptPx, pageDelta, 0.86F)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "MessageBox.Float.ScrollDown", "HandleContentScrollDown")
                _scrollDragging = False
            End Try

            SyncScrollOffsetFromAdapter()
            ClampScrollOffset()
            RequestInvalidate()
            Return True
        End Function

        ''' <summary>
        ''' Called only from PointerUpFloat after it has cleared _scrollDragging. The offset is read
        ''' back because the adapter may move it on release.
        ''' </summary>
        Private Sub CompleteContentScrollPointerUp()
            If _scroll Is Nothing Then Exit Sub

            Try
                _scroll.MouseUp()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "MessageBox.Float.ScrollUp", "CompleteContentScrollPointerUp")
            End Try

            SyncScrollOffsetFromAdapter()
            ClampScrollOffset()
        End Sub

        ''' <summary>
        ''' The local flags are cleared even when there is no adapter, so hover and drag cannot
        ''' outlive one.
        ''' </summary>
        Private Sub CancelScrollInteraction()
            _scrollDragging = False
            _isOverScrollbar = False

            If _scroll Is Nothing Then Exit Sub

            Try
                _scroll.CancelInteraction()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "MessageBox.Float.ScrollCancel", "CancelScrollInteraction")
            End Try
        End Sub

        ''' <summary>
        ''' The rail is widened on both sides by the larger of 3 px and 35% of its width. An 8 px
        ''' rail grows by 3 px per side to 14 px, and a 12 px rail grows by 4.2 px per side to 20.4
        ''' px.
        ''' </summary>
        Private Function IsContentScrollHit(ByVal ptPx As SKPoint) As Boolean
            If _layout Is Nothing Then Return False
            If _layout.ContentScrollRailRect.IsEmpty Then Return False

            Dim hitRect As SKRect = _layout.ContentScrollRailRect
            hitRect.Inflate(Math.Max(3.0F, hitRect.Width * 0.35F), 0.0F)
            Return Contains(hitRect, ptPx)
        End Function

        ''' <summary>
        ''' Enter completes with DefaultResult, and its close reason is derived from that result.
        ''' Escape completes with EscapeResult and the EscapeKey reason. NormalizeRequest ensures
        ''' neither result is None. Any other key is left unhandled.
        ''' </summary>
        Friend Function KeyDownFloat(ByVal ctx As JalriRexContext, ByVal keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat
            If _disposed Then Return False

            Select Case keyCode
                Case Keys.Enter
                    Complete(_request.DefaultResult)
                    Return True

                Case Keys.Escape
                    Complete(_request.EscapeResult, DRAVOLIOFloatCloseReason.EscapeKey)
                    Return True
            End Select

            Return False
        End Function

        Friend Function KeyUpFloat(ByVal ctx As JalriRexContext, ByVal keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat
            Return False
        End Function

        Friend Function TextInputFloat(ByVal ctx As JalriRexContext, ByVal text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat
            Return False
        End Function

        Friend Function Win32ImeMessageFloat(ByVal ctx As JalriRexContext, ByVal hwnd As IntPtr, ByVal message As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
            Return False
        End Function

        ''' <summary>
        ''' A None result becomes Close, and the close reason is derived from the result. For
        ''' example, Yes gives Accepted and No gives Cancelled.
        ''' </summary>
        Private Sub Complete(ByVal result As MessageBoxResult)
            If result = MessageBoxResult.None Then
                result = MessageBoxResult.Close
            End If

            Complete(result, ResolveCloseReason(result))
        End Sub

        ''' <summary>
        ''' Does nothing after Dispose or when no session is attached, so a completion attempted in
        ''' either case is dropped without error.
        ''' </summary>
        Private Sub Complete(ByVal result As MessageBoxResult, ByVal closeReason As DRAVOLIOFloatCloseReason)
            If _disposed Then Exit Sub

            If result = MessageBoxResult.None Then
                result = MessageBoxResult.Close
            End If

            Dim session As IMASFloatSession = _session
            If session Is Nothing Then Exit Sub

            Dim floatResult As DRAVOLIOFloatResult = CreateFloatResult(result)

            session.Complete(floatResult, closeReason)
        End Sub

        ''' <summary>
        ''' Cancel and No become Cancelled float results and Close becomes Dismissed. Every other
        ''' result, including OK and Yes, becomes Accepted.
        ''' </summary>
        Private Shared Function CreateFloatResult(ByVal result As MessageBoxResult) As DRAVOLIOFloatResult
            Select Case result
                Case MessageBoxResult.Cancel,
                     MessageBoxResult.No
                    Return DRAVOLIOFloatResult.Cancelled(result)

                Case MessageBoxResult.Close
                    Return DRAVOLIOFloatResult.Dismissed(result)

                Case Else
                    Return DRAVOLIOFloatResult.Accepted(result)
            End Select
        End Function

        ''' <summary>
        ''' Close shares the Cancelled reason with Cancel and No, while its float result from
        ''' CreateFloatResult is Dismissed.
        ''' </summary>
        Private Shared Function ResolveCloseReason(ByVal result As MessageBoxResult) As DRAVOLIOFloatCloseReason
            Select Case result
                Case MessageBoxResult.Cancel,
                     MessageBoxResult.No
                    Return DRAVOLIOFloatCloseReason.Cancelled

                Case MessageBoxResult.Close
                    Return DRAVOLIOFloatCloseReason.Cancelled

                Case Else
                    Return DRAVOLIOFloatCloseReason.Accepted
            End Select
        End Function

        ''' <summary>
        ''' Prefers the request's ButtonResults entry at the same index unless that entry is None.
        ''' Otherwise the resolver is asked about the layout engine's safe button list. An index
        ''' past both lists returns None, which Complete turns into Close.
        ''' </summary>
        Private Function ResolveButtonResult(ByVal index As Integer) As MessageBoxResult
            If index < 0 Then
                Return MessageBoxResult.None
            End If

            If _request.ButtonResults IsNot Nothing AndAlso _
               index < _request.ButtonResults.Count Then

                Dim requestedResult As MessageBoxResult = _request.ButtonResults(index)

                If requestedResult <> MessageBoxResult.None Then
                    Return requestedResult
                End If
            End If

            Dim buttons As IReadOnlyList(Of DRAVOLIOButtonSpec) = MessageBoxLayoutEngine.GetSafeButtons(_request)

            If buttons IsNot Nothing AndAlso index < buttons.Count Then
                Return MessageBoxResultResolver.Resolve(_request, buttons(index), index)
            End If

            Return MessageBoxResult.None
        End Function

        ''' <summary>
        ''' Mutates and returns the given request, or a new one when it is Nothing. An empty button
        ''' list becomes the OK preset. ButtonResults is rebuilt whenever its count differs from the
        ''' button count, so a partial list is replaced entirely, not padded.
        ''' </summary>
        Private Shared Function NormalizeRequest(ByVal source As MessageBoxRequest) As MessageBoxRequest
            Dim request As MessageBoxRequest = If(source, New MessageBoxRequest())

            request.Title = If(request.Title, String.Empty)
            request.Message = If(request.Message, String.Empty)
            request.Detail = If(request.Detail, String.Empty)

            If request.Buttons Is Nothing OrElse request.Buttons.Count = 0 Then
                request.Buttons = MessageBoxPresets.OK()
            End If

            If request.ButtonResults Is Nothing OrElse request.ButtonResults.Count <> request.Buttons.Count Then
                Dim results As New List(Of MessageBoxResult)()

                For i As Integer = 0 To request.Buttons.Count - 1
                    results.Add(MessageBoxResultResolver.Resolve(request, request.Buttons(i), i))
                Next

                request.ButtonResults = results
            End If

            If request.DefaultResult = MessageBoxResult.None Then request.DefaultResult = MessageBoxResult.OK
            If request.EscapeResult = MessageBoxResult.None Then request.EscapeResult = MessageBoxResult.Close
            If request.CompanyIcon Is Nothing Then request.CompanyIcon = New MessageBoxCompanyIconSpec()

            request.CheckBoxText = If(request.CheckBoxText, String.Empty)
            ' A hidden checkbox can never report checked.
            If Not request.ShowCheckBox Then request.CheckBoxChecked = False

            Return request
        End Function

        ''' <summary>
        ''' When rectangles overlap, the first match in list order wins.
        ''' </summary>
        Private Function HitButtonIndex(ByVal ptPx As SKPoint) As Integer
            If _layout Is Nothing Then Return -1
            If _layout.ButtonRects Is Nothing Then Return -1

            For i As Integer = 0 To _layout.ButtonRects.Count - 1
                If Contains(_layout.ButtonRects(i), ptPx) Then Return i
            Next

            Return -1
        End Function

        ''' <summary>
        ''' The row, box and text rectangles all count, so a click anywhere on the checkbox line
        ''' toggles it.
        ''' </summary>
        Private Function IsCheckBoxHit(ByVal ptPx As SKPoint) As Boolean
            If _layout Is Nothing Then Return False
            If Not _request.ShowCheckBox Then Return False

            Return Contains(_layout.CheckBoxRowRect, ptPx) OrElse _
                   Contains(_layout.CheckBoxBoxRect, ptPx) OrElse _
                   Contains(_layout.CheckBoxTextRect, ptPx)
        End Function

        ''' <summary>
        ''' Example: with MaxContentScrollOffsetY 120, an offset of 150 becomes 120 and -5 becomes
        ''' 0. A negative maximum is treated as 0.
        ''' </summary>
        Private Sub ClampScrollOffset()
            If _layout Is Nothing Then
                _state.ContentScrollOffsetY = 0.0F
                Exit Sub
            End If

            Dim maxContentScrollOffsetY As Single = Math.Max(0.0F, _layout.MaxContentScrollOffsetY)

            If _state.ContentScrollOffsetY < 0.0F Then
                _state.ContentScrollOffsetY = 0.0F
                Exit Sub
            End If

            If _state.ContentScrollOffsetY > maxContentScrollOffsetY Then
                _state.ContentScrollOffsetY = maxContentScrollOffsetY
            End If
        End Sub

        ''' <summary>
        ''' Pressed flags are always cleared. clearHover=False keeps hover, so a pointer that is
        ''' still over a target stays highlighted after the press ends.
        ''' </summary>
        Private Sub ResetPointerState(Optional ByVal clearHover As Boolean = True)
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

            If clearHover Then
                ClearButtonHoverStates()
            End If
        End Sub

        ''' <summary>
        ''' Edges are inclusive, and an empty rectangle never contains a point.
        ''' </summary>
        Private Shared Function Contains(ByVal rect As SKRect, ByVal pt As SKPoint) As Boolean
            If rect.IsEmpty Then Return False

            Return pt.X >= rect.Left AndAlso pt.X <= rect.Right AndAlso pt.Y >= rect.Top AndAlso pt.Y <= rect.Bottom
        End Function

        ''' <summary>
        ''' The delegate is read into a local once, and any exception from it is swallowed, so a
        ''' failing repaint callback cannot interrupt input handling.
        ''' </summary>
        Private Sub RequestInvalidate()
            Dim invalidate As Action = _invalidate

            If invalidate Is Nothing Then Exit Sub

            Try
                invalidate.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "MessageBox.Float.RequestInvalidate", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Can be called more than once; the second call returns at once. Renderer and adapter
        ''' disposal each have their own handler, and the Finally block clears the scroll fields
        ''' even when the adapter's Dispose throws.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "MessageBox.Float.RendererDispose", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Try
                If _scroll IsNot Nothing Then _scroll.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "MessageBox.Float.ScrollDispose", "Dispose")
            Finally
                _scroll = Nothing
                _scrollCtx = Nothing
            End Try

            _session = Nothing
            _panelShellDrag.Cancel()
            _layout = Nothing
        End Sub

        Private Function GetButtonCount() As Integer
            If _layout Is Nothing Then Return 0
            If _layout.ButtonRects Is Nothing Then Return 0
            Return _layout.ButtonRects.Count
        End Function

        ''' <summary>
        ''' Makes the list length equal the button count. New entries come from CreateDefault(True),
        ''' and extra entries are trimmed from the end. For example, 3 states with 2 buttons drops
        ''' index 2.
        ''' </summary>
        Private Sub EnsureButtonStates(ByVal buttonCount As Integer)
            If _state Is Nothing Then Exit Sub

            If _state.ButtonStates Is Nothing Then
                _state.ButtonStates = New List(Of DRAVOLIOButtonState)()
            End If

            While _state.ButtonStates.Count < buttonCount
                _state.ButtonStates.Add(DRAVOLIOButtonState.CreateDefault(True))
            End While

            While _state.ButtonStates.Count > buttonCount
                _state.ButtonStates.RemoveAt(_state.ButtonStates.Count - 1)
            End While
        End Sub

        ''' <summary>
        ''' Rewrites every button state from the pointer position. A state is forced enabled and
        ''' unfocused, hovered when the point is inside its rectangle, and pressed only when it is
        ''' the pressed index and also hovered. Returns True if any field changed.
        ''' </summary>
        Private Function SyncButtonStatesFromPointer(ByVal ptPx As SKPoint, ByVal pressedIndex As Integer) As Boolean
            If _layout Is Nothing Then Return False
            If _layout.ButtonRects Is Nothing Then Return False

            Dim buttonCount As Integer = _layout.ButtonRects.Count
            EnsureButtonStates(buttonCount)

            Dim changed As Boolean = False

            For i As Integer = 0 To buttonCount - 1
                Dim isHovered As Boolean = Contains(_layout.ButtonRects(i), ptPx)
                Dim isPressed As Boolean = pressedIndex = i AndAlso isHovered
                Dim state As DRAVOLIOButtonState = _state.ButtonStates(i)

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

                ' Writes the modified copy back. If DRAVOLIOButtonState is a value type, changes
                ' made only to the local would be lost.
                _state.ButtonStates(i) = state
            Next

            Return changed
        End Function

        ''' <summary>
        ''' Only entries that were pressed are written back, and hover is left as it is.
        ''' </summary>
        Private Sub ClearButtonPressedStates()
            If _state Is Nothing Then Exit Sub
            If _state.ButtonStates Is Nothing Then Exit Sub

            For i As Integer = 0 To _state.ButtonStates.Count - 1
                Dim state As DRAVOLIOButtonState = _state.ButtonStates(i)
                If state.IsPressed Then
                    state.IsPressed = False
                    _state.ButtonStates(i) = state
                End If
            Next
        End Sub

        ''' <summary>
        ''' Clears hover, pressed and focus together, and writes back only the entries that had any
        ''' of them set.
        ''' </summary>
        Private Sub ClearButtonHoverStates()
            If _state Is Nothing Then Exit Sub
            If _state.ButtonStates Is Nothing Then Exit Sub

            For i As Integer = 0 To _state.ButtonStates.Count - 1
                Dim state As DRAVOLIOButtonState = _state.ButtonStates(i)

                If state.IsHovered OrElse state.IsPressed OrElse state.IsFocused Then
                    state.IsHovered = False
                    state.IsPressed = False
                    state.IsFocused = False
                    _state.ButtonStates(i) = state
                End If
            Next
        End Sub
    End Class
End Namespace
