' Adapts a layer of controls into floating content by drawing the layer into the float's bounds
' and routing the float's pointer, wheel, key, text and IME input to it. Each frame, the pixel
' bounds are converted to logical units and pushed onto every root control before the layer
' renders. Pointer events go first to the first root control that offers scrollable panel-shell
' handling, then to panel-shell close-button and header-drag handling, and only then to the layer
' surface. Close hover and pressed flags and the drag controller keep state from one pointer event
' to the next, and the attached session supplies bounds for dragging and is cancelled when a close
' is not handled by the hosted content. After Dispose, most entry points return early.
Imports System
Imports System.Windows.Forms
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime
    Friend NotInheritable Class DRAVOLIOFloatControlsContent
        Implements IMASFloatContent
        Implements IMASFloatInputPolicy
        Implements IMASFloatRenderableContent
        Implements IMASFloatRoutedInputContent
        Implements IMASFloatPointerMoveChangeAwareContent
        Implements IDisposable

        Private ReadOnly _layer As ControlsLayer
        Private ReadOnly _name As String
        ''' <summary>
        ''' May be Nothing. RequestInvalidate checks for that and swallows any exception the
        ''' callback throws.
        ''' </summary>
        Private ReadOnly _invalidate As Action
        Private ReadOnly _themeHost As ThemeHost
        ''' <summary>
        ''' Holds header-drag state from a left press on the header until the pointer is released or
        ''' the drag is cancelled.
        ''' </summary>
        Private ReadOnly _panelShellDrag As New DRAVOLIOPanelShellDragController()

        ''' <summary>
        ''' Set by AttachSession and cleared by DetachSession and Dispose. Header drags and
        ''' close-button cancellation need it, and each checks it for Nothing first.
        ''' </summary>
        Private _session As IMASFloatSession
        ''' <summary>
        ''' Mirrors the close-button state last pushed to the hosted content through
        ''' SetPanelShellCloseButtonInteraction. Only a left press over an enabled close button sets
        ''' it to True.
        ''' </summary>
        Private _panelShellClosePressed As Boolean
        Private _panelShellCloseHovered As Boolean
        Private _disposed As Boolean

        Friend Sub New(name As String, themeHost As ThemeHost, invalidate As Action)
            If themeHost Is Nothing Then Throw New ArgumentNullException("themeHost")

            ' A null name is stored as an empty string.
            _name = If(name, String.Empty)
            _themeHost = themeHost
            _invalidate = invalidate
            ' Layer repaint requests go through RequestInvalidate, so they are ignored after
            ' disposal and their exceptions are swallowed.
            _layer = New ControlsLayer(AddressOf RequestInvalidate)
            _layer.SetHost(_themeHost)
        End Sub

        Friend ReadOnly Property Layer As ControlsLayer
            Get
                Return _layer
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Friend ReadOnly Property Session As IMASFloatSession
            Get
                Return _session
            End Get
        End Property

        ''' <summary>
        ''' Input policy defaults: pointer and keyboard input are accepted, text input is not, an
        ''' outside pointer closes the float and is swallowed, and Escape closes it. Callers can
        ''' change each of these.
        ''' </summary>
        Public Property AcceptsPointerInput As Boolean = True Implements IMASFloatInputPolicy.AcceptsPointerInput
        Public Property AcceptsKeyboardInput As Boolean = True Implements IMASFloatInputPolicy.AcceptsKeyboardInput
        Public Property AcceptsTextInput As Boolean = False Implements IMASFloatInputPolicy.AcceptsTextInput
        Public Property CloseOnOutsidePointer As Boolean = True Implements IMASFloatInputPolicy.CloseOnOutsidePointer
        Public Property SwallowOutsidePointer As Boolean = True Implements IMASFloatInputPolicy.SwallowOutsidePointer
        Public Property CloseOnEscape As Boolean = True Implements IMASFloatInputPolicy.CloseOnEscape

        Friend Sub Add(root As DRAVOLIOControlBase)
            ' The disposed check comes before the null check, so a null root after disposal is
            ' ignored instead of throwing.
            If _disposed Then Return
            If root Is Nothing Then Throw New ArgumentNullException("root")
            _layer.Add(root)
        End Sub

        Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            ' As in Add, a disposed instance ignores even a null session.
            If _disposed Then Return
            If session Is Nothing Then Throw New ArgumentNullException("session")
            _session = session
        End Sub

        ''' <summary>
        ''' Not guarded by the disposed flag. It clears close-button and scroll interaction while
        ''' the controls are still reachable, then drops the session.
        ''' </summary>
        Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            ResetPanelShellCloseInteraction()
            _session = Nothing
        End Sub

        Public Sub RenderFloat(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Root bounds are refreshed on every render, so the root controls follow the float's
            ' current size and position.
            UpdateRootBoundsLogical(ctx, boundsPx)
            _layer.Render(canvas, ctx)
        End Sub

        Public Function HitTestFloat(ctx As JalriRexContext, boundsPx As SKRect, ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat
            If _disposed Then Return False
            If ctx Is Nothing Then Return False
            ' The whole float rectangle counts as a hit, whatever controls lie under the point.
            Return boundsPx.Contains(ptPx.X, ptPx.Y)
        End Function

        Public Sub PointerMoveFloat(ctx As JalriRexContext, ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat
            ' A repaint is requested only when the move changed something visible.
            If PointerMoveFloatVisualChanged(ctx, ptPx) Then RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Priority order is scrollable content, then an active header drag, then the close button,
        ''' then the layer surface. The result tells the caller whether a repaint is needed.
        ''' </summary>
        Public Function PointerMoveFloatVisualChanged(ctx As JalriRexContext, ptPx As SKPoint) As Boolean Implements IMASFloatPointerMoveChangeAwareContent.PointerMoveFloatVisualChanged
            If _disposed OrElse ctx Is Nothing Then Return False
            If TryRoutePanelShellScrollablePointerMove(ctx, ptPx) Then Return True

            If _panelShellDrag.IsDragging Then
                ' Passing False clears any pressed state, so the close button shows neither hover
                ' nor press while the float is dragged.
                SetPanelShellCloseInteractionAtPoint(ptPx, False)
                ' The target bounds come from the pointer and the available area, which is empty
                ' when there is no session or reading it throws. The result of TrySetBoundsPx is
                ' ignored, and every drag move is reported as a visual change.
                Dim target As SKRect = _panelShellDrag.DragTo(ptPx, ResolveAvailableBoundsPx())
                If _session IsNot Nothing Then _session.TrySetBoundsPx(target)
                Return True
            End If

            ' Passing the current pressed flag keeps a press only while the pointer stays over the
            ' close button. Once the pointer slides off, pressed becomes False and does not return
            ' on re-entry, so the release then goes to the layer surface.
            Dim closeInteractionChanged As Boolean = SetPanelShellCloseInteractionAtPoint(ptPx, _panelShellClosePressed)
            ' While the close button is hovered or pressed, the surface receives no move, so
            ' controls underneath do not react to the pointer.
            If _panelShellCloseHovered OrElse _panelShellClosePressed Then Return closeInteractionChanged
            Dim surfaceChanged As Boolean = _layer.MouseMoveSurface(ctx, ptPx)
            Return closeInteractionChanged OrElse surfaceChanged
        End Function

        ''' <summary>
        ''' Once past the guards, every press is reported as handled, even when only the layer
        ''' surface received it.
        ''' </summary>
        Public Function PointerDownFloat(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat
            If _disposed OrElse ctx Is Nothing Then Return False
            If TryRoutePanelShellScrollablePointerDown(ctx, ptPx, button) Then Return True
            If TryRoutePanelShellPointerDown(ptPx, button) Then Return True
            _layer.MouseDownSurface(ctx, ptPx, CInt(button))
            Return True
        End Function

        Public Function PointerUpFloat(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat
            If _disposed OrElse ctx Is Nothing Then Return False
            If TryRoutePanelShellScrollablePointerUp(ctx, ptPx, button) Then Return True
            ' Ending a drag takes the release, so neither the close button nor the surface sees
            ' it.
            If _panelShellDrag.IsDragging Then
                _panelShellDrag.EndDrag()
                RequestInvalidate()
                Return True
            End If
            ' Reached only if the press is still held, meaning the pointer never left the close
            ' button since the press.
            If _panelShellClosePressed Then Return CompletePanelShellCloseButtonPress(ptPx)
            _layer.MouseUpSurface(ctx, ptPx, CInt(button))
            Return True
        End Function

        Public Function PointerWheelFloat(ctx As JalriRexContext, ptPx As SKPoint, delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat
            If _disposed OrElse ctx Is Nothing Then Return False
            If TryRoutePanelShellScrollableWheel(ctx, ptPx, delta) Then Return True
            _layer.MouseWheelSurface(ctx, ptPx, delta)
            Return True
        End Function

        ''' <summary>
        ''' Key events skip all panel-shell handling and return the layer's own result.
        ''' </summary>
        Public Function KeyDownFloat(ctx As JalriRexContext, keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat
            If _disposed OrElse ctx Is Nothing Then Return False
            Return _layer.KeyDown(ctx, keyCode)
        End Function

        Public Function KeyUpFloat(ctx As JalriRexContext, keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat
            If _disposed OrElse ctx Is Nothing Then Return False
            Return _layer.KeyUp(ctx, keyCode)
        End Function

        Public Function TextInputFloat(ctx As JalriRexContext, text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat
            ' Empty or null text is rejected before reaching the layer.
            If _disposed OrElse ctx Is Nothing OrElse String.IsNullOrEmpty(text) Then Return False
            Return _layer.TextInput(ctx, text)
        End Function

        Public Function Win32ImeMessageFloat(ctx As JalriRexContext, hwnd As IntPtr, message As Integer, wParam As IntPtr, lParam As IntPtr) As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
            If _disposed OrElse ctx Is Nothing Then Return False
            Return _layer.Win32ImeMessage(ctx, hwnd, message, wParam, lParam)
        End Function

        ''' <summary>
        ''' Handles only left presses, and only while a session is attached and the hosted content
        ''' has a last panel-shell result to hit-test against. A close-button hit takes precedence
        ''' over the header. A header press starts a drag only when dragging is enabled and the
        ''' session's current bounds can be read. Otherwise it returns False, so the press falls
        ''' through to the layer surface.
        ''' </summary>
        Private Function TryRoutePanelShellPointerDown(ptPx As SKPoint,
                                                       button As MouseButtons) As Boolean
            If button <> MouseButtons.Left Then Return False
            If _session Is Nothing Then Return False

            Dim hosted As IMASPanelShellHostedContent = Nothing
            If Not TryGetPanelShellHostedContent(hosted) OrElse hosted Is Nothing Then Return False
            Dim result As DRAVOLIOPanelShellResult = hosted.LastPanelShellResult
            If result Is Nothing Then Return False

            Dim target As DRAVOLIOPanelShellHitTarget = result.HitTest(ptPx)
            If target = DRAVOLIOPanelShellHitTarget.CloseButton AndAlso hosted.PanelShellCloseEnabled Then
                _panelShellClosePressed = True
                hosted.SetPanelShellCloseButtonInteraction(True, True)
                RequestInvalidate()
                Return True
            End If

            If target <> DRAVOLIOPanelShellHitTarget.Header Then Return False
            If Not hosted.PanelShellDragEnabled Then Return False

            ' Starting a drag clears close-button state and also cancels any scroll interaction on
            ' the scrollable content.
            ResetPanelShellCloseInteraction()
            Dim startBoundsPx As SKRect = SKRect.Empty
            If Not _session.TryGetBoundsPx(startBoundsPx) Then Return False
            Return _panelShellDrag.BeginDrag(ptPx, result, startBoundsPx, button)
        End Function

        ''' <summary>
        ''' Updates close hover and press for a pointer position and returns whether either flag
        ''' changed. When there is no hosted content, or no result, or close is disabled, both flags
        ''' are cleared and the return value is True if either flag had been set.
        ''' </summary>
        Private Function SetPanelShellCloseInteractionAtPoint(ptPx As SKPoint,
                                                              keepPressed As Boolean) As Boolean
            Dim hosted As IMASPanelShellHostedContent = Nothing
            If Not TryGetPanelShellHostedContent(hosted) OrElse hosted Is Nothing Then
                ' Without hosted content there is nobody to notify, so only the local flags are
                ' reset.
                Dim oldHoverOrPressed As Boolean = _panelShellCloseHovered OrElse _panelShellClosePressed
                _panelShellCloseHovered = False
                _panelShellClosePressed = False
                Return oldHoverOrPressed
            End If

            Dim result As DRAVOLIOPanelShellResult = hosted.LastPanelShellResult
            If result Is Nothing OrElse Not hosted.PanelShellCloseEnabled Then
                Dim oldHoverOrPressed As Boolean = _panelShellCloseHovered OrElse _panelShellClosePressed
                hosted.SetPanelShellCloseButtonInteraction(False, False)
                _panelShellCloseHovered = False
                _panelShellClosePressed = False
                Return oldHoverOrPressed
            End If

            Dim closeHovered As Boolean = result.HitTest(ptPx) = DRAVOLIOPanelShellHitTarget.CloseButton
            ' This can only keep an existing press. A new press starts only in
            ' TryRoutePanelShellPointerDown.
            Dim closePressed As Boolean = keepPressed AndAlso _panelShellClosePressed AndAlso closeHovered
            Dim changed As Boolean = _panelShellCloseHovered <> closeHovered OrElse _panelShellClosePressed <> closePressed
            _panelShellCloseHovered = closeHovered
            _panelShellClosePressed = closePressed
            hosted.SetPanelShellCloseButtonInteraction(closeHovered, closePressed)
            Return changed
        End Function

        ''' <summary>
        ''' Finishes a close-button press and always reports the release as handled. The close
        ''' counts only when the release point is over an enabled close button. The hosted content
        ''' gets the first chance to handle it through RequestPanelShellClose. If that returns
        ''' False, the session is cancelled, and any exception from Cancel is swallowed.
        ''' </summary>
        Private Function CompletePanelShellCloseButtonPress(ptPx As SKPoint) As Boolean
            Dim hosted As IMASPanelShellHostedContent = Nothing
            If Not TryGetPanelShellHostedContent(hosted) OrElse hosted Is Nothing Then
                _panelShellClosePressed = False
                Return True
            End If

            Dim releasedOnClose As Boolean = False
            Dim result As DRAVOLIOPanelShellResult = hosted.LastPanelShellResult
            If result IsNot Nothing AndAlso hosted.PanelShellCloseEnabled Then
                releasedOnClose = result.HitTest(ptPx) = DRAVOLIOPanelShellHitTarget.CloseButton
            End If

            _panelShellClosePressed = False
            ' The button stays hovered only if the pointer was released over it.
            hosted.SetPanelShellCloseButtonInteraction(releasedOnClose, False)
            RequestInvalidate()

            If releasedOnClose Then
                If hosted.RequestPanelShellClose() Then Return True
                If _session IsNot Nothing Then
                    Try
                        _session.Cancel()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "CompletePanelShellCloseButtonPress", , 434)
                    End Try
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Clears the local close flags, cancels any scroll interaction, and tells the hosted
        ''' content that the close button is neither hovered nor pressed.
        ''' </summary>
        Private Sub ResetPanelShellCloseInteraction()
            _panelShellClosePressed = False
            _panelShellCloseHovered = False

            Dim scrollable As IMASPanelShellScrollableHostedContent = Nothing
            If TryGetPanelShellScrollableHostedContent(scrollable) AndAlso scrollable IsNot Nothing Then
                scrollable.CancelPanelShellScrollInteraction()
            End If

            Dim hosted As IMASPanelShellHostedContent = Nothing
            If TryGetPanelShellHostedContent(hosted) AndAlso hosted IsNot Nothing Then
                hosted.SetPanelShellCloseButtonInteraction(False, False)
            End If
        End Sub

        ''' <summary>
        ''' Each of these routers lets the first scrollable root control claim the event. Each
        ''' returns False when there is no such control or when it declines the event.
        ''' </summary>
        Private Function TryRoutePanelShellScrollablePointerMove(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            Dim scrollable As IMASPanelShellScrollableHostedContent = Nothing
            If Not TryGetPanelShellScrollableHostedContent(scrollable) OrElse scrollable Is Nothing Then Return False
            Return scrollable.TryHandlePanelShellScrollPointerMove(ctx, ptPx)
        End Function

        Private Function TryRoutePanelShellScrollablePointerDown(ctx As JalriRexContext,
                                                               ptPx As SKPoint,
                                                               button As MouseButtons) As Boolean
            Dim scrollable As IMASPanelShellScrollableHostedContent = Nothing
            If Not TryGetPanelShellScrollableHostedContent(scrollable) OrElse scrollable Is Nothing Then Return False
            Return scrollable.TryHandlePanelShellScrollPointerDown(ctx, ptPx, button)
        End Function

        Private Function TryRoutePanelShellScrollablePointerUp(ctx As JalriRexContext,
                                                             ptPx As SKPoint,
                                                             button As MouseButtons) As Boolean
            Dim scrollable As IMASPanelShellScrollableHostedContent = Nothing
            If Not TryGetPanelShellScrollableHostedContent(scrollable) OrElse scrollable Is Nothing Then Return False
            Return scrollable.TryHandlePanelShellScrollPointerUp(ctx, ptPx, button)
        End Function

        Private Function TryRoutePanelShellScrollableWheel(ctx As JalriRexContext,
                                                         ptPx As SKPoint,
                                                         delta As Integer) As Boolean
            Dim scrollable As IMASPanelShellScrollableHostedContent = Nothing
            If Not TryGetPanelShellScrollableHostedContent(scrollable) OrElse scrollable Is Nothing Then Return False
            Return scrollable.TryHandlePanelShellScrollWheel(ctx, ptPx, delta)
        End Function

        ''' <summary>
        ''' Takes a fresh snapshot on each call and returns the first root control that implements
        ''' the interface, in snapshot order. The ByRef argument is set to Nothing first, so it is
        ''' Nothing whenever the result is False.
        ''' </summary>
        Private Function TryGetPanelShellScrollableHostedContent(ByRef scrollable As IMASPanelShellScrollableHostedContent) As Boolean
            scrollable = Nothing
            Dim snapshot() As DRAVOLIOControlBase = _layer.GetSnapshot()
            For Each control As DRAVOLIOControlBase In snapshot
                If control Is Nothing Then Continue For
                scrollable = TryCast(control, IMASPanelShellScrollableHostedContent)
                If scrollable IsNot Nothing Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Same scan as the scrollable lookup. One pointer event can run several of these scans.
        ''' </summary>
        Private Function TryGetPanelShellHostedContent(ByRef hosted As IMASPanelShellHostedContent) As Boolean
            hosted = Nothing
            Dim snapshot() As DRAVOLIOControlBase = _layer.GetSnapshot()
            For Each control As DRAVOLIOControlBase In snapshot
                If control Is Nothing Then Continue For
                hosted = TryCast(control, IMASPanelShellHostedContent)
                If hosted IsNot Nothing Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns SKRect.Empty when there is no session or when reading the session's available
        ''' bounds throws.
        ''' </summary>
        Private Function ResolveAvailableBoundsPx() As SKRect
            If _session Is Nothing Then Return SKRect.Empty
            Try
                Return _session.AvailableBoundsPx
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "ResolveAvailableBoundsPx", , 513)
                Return SKRect.Empty
            End Try
        End Function

        ''' <summary>
        ''' Divides the pixel bounds by ctx.Dpi to get logical units, and falls back to 1 when that
        ''' value is zero, negative, NaN or infinite. For example, bounds (100, 50, 500, 350) with a
        ''' value of 1.25 become (80, 40, 400, 280). Every root control receives the same rectangle.
        ''' </summary>
        Private Sub UpdateRootBoundsLogical(ctx As JalriRexContext, boundsPx As SKRect)
            If ctx Is Nothing Then Return
            Dim dpi As Single = ctx.Dpi
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F

            Dim logical As New SKRect(boundsPx.Left / dpi,
                                      boundsPx.Top / dpi,
                                      boundsPx.Right / dpi,
                                      boundsPx.Bottom / dpi)

            Dim snapshot() As DRAVOLIOControlBase = _layer.GetSnapshot()
            For Each control As DRAVOLIOControlBase In snapshot
                If control Is Nothing Then Continue For
                ' Skips controls already within tolerance of the target, so unchanged frames
                ' trigger no layout.
                If SameRectLogical(control.BoundsLogical, logical) Then Continue For
                control.SetLocalLayoutBoundsInternal(logical)
            Next
        End Sub

        ''' <summary>
        ''' Two rectangles match when each edge differs by at most 0.001 logical units.
        ''' </summary>
        Private Shared Function SameRectLogical(left As SKRect, right As SKRect) As Boolean
            Return Math.Abs(left.Left - right.Left) <= 0.001F AndAlso
                   Math.Abs(left.Top - right.Top) <= 0.001F AndAlso
                   Math.Abs(left.Right - right.Right) <= 0.001F AndAlso
                   Math.Abs(left.Bottom - right.Bottom) <= 0.001F
        End Function

        ''' <summary>
        ''' Does nothing after disposal. Exceptions from the callback are swallowed so that input
        ''' and render paths keep running.
        ''' </summary>
        Private Sub RequestInvalidate()
            If _disposed Then Return
            Try
                If _invalidate IsNot Nothing Then _invalidate.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RequestInvalidate", , 559)
            End Try
        End Sub

        ''' <summary>
        ''' Can be called more than once safely. The flag is set first, so repaint requests made
        ''' during teardown are ignored. Close interaction is reset while the layer is still alive,
        ''' because the reset looks up root controls. Then the session is dropped, the drag is
        ''' cancelled, and the layer is disposed, with any exception from disposal swallowed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            ResetPanelShellCloseInteraction()
            _session = Nothing
            _panelShellDrag.Cancel()
            Try
                _layer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Dispose", , 574)
            End Try
        End Sub
    End Class
End Namespace
