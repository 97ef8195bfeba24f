' Hosts a stack of toast notifications inside a float session. A state controller owns the toast
' items and queue, an interaction tracker turns arranged toast layouts into hover, press and hit
' results, and a renderer arranges and draws them. Show, Dismiss and ClearAll change the state,
' start or stop a frame consumer registration with the motion system, and then call the invalidate
' callback. Each motion frame ticks the state, purges closed toasts and resyncs the tracker, and
' the registration lapses once no motion remains. Each render passes fresh layouts to the tracker,
' which pointer routing then queries. The input policy takes pointer input only and lets outside
' clicks pass through.
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor
Imports ZenleNor.Theming
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Layout
Imports ZenleNor.Motion
Imports ZenleNor.Rendering

Namespace ZenleNor.Controls

    Friend NotInheritable Class DRAVOLIOToastFloatContent
        Implements IMASFloatContent
        Implements IMASFloatRenderableContent
        Implements IMASFloatRoutedInputContent
        Implements IMASFloatPointerMoveChangeAwareContent
        Implements IMASFloatInputPolicy
        Implements IMASFloatSurfaceSizeContract
        Implements IDisposable

        ''' <summary>
        ''' Holds the toast items and decides which are visible, queued, animating or closed; every
        ''' other member reads items from it.
        ''' </summary>
        Private ReadOnly _state As New DRAVOLIOToastStateController()
        ''' <summary>
        ''' Keeps per-toast hit areas plus hover and press state, and is reset or resynced whenever
        ''' the item set changes.
        ''' </summary>
        Private ReadOnly _tracker As New DRAVOLIOToastInteractionTracker()
        Private ReadOnly _renderer As New DRAVOLIOToastRenderer()
        ''' <summary>
        ''' Never Nothing, because the constructor swaps a missing callback for a no-op, so callers
        ''' invoke it without checks.
        ''' </summary>
        Private ReadOnly _invalidate As Action

        Private _session As IMASFloatSession
        ''' <summary>
        ''' Tracks registration with the motion system so that registering and unregistering each
        ''' happen only once.
        ''' </summary>
        Private _motionRegistered As Boolean
        Private _disposed As Boolean
        Private _placement As DRAVOLIOToastPlacement = DRAVOLIOToastPlacement.BottomRight
        ''' <summary>
        ''' These limits are passed to the state controller on every call, and nothing in this class
        ''' changes them: at most 4 visible, 16 queued, and queue rather than drop when full.
        ''' </summary>
        Private _maxVisible As Integer = 4
        Private _maxQueue As Integer = 16
        Private _queueWhenFull As Boolean = True

        Friend Sub New(invalidate As Action)
            _invalidate = If(invalidate, Sub()
                                         End Sub)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return "DRAVOLIO.Toast.FloatContent"
            End Get
        End Property

        ' =================================================================
        '  Public-ish API
        ' =================================================================

        Friend ReadOnly Property HasAnyToast As Boolean
            Get
                Return _state.HasAnyToast
            End Get
        End Property

        Friend Function ShowToast(options As DRAVOLIOToastOptions) As Integer
            ' After disposal no toast is created and 0 is returned in place of an id. A missing
            ' options object throws.
            If _disposed Then Return 0
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

            ' The state controller decides whether the toast shows now or waits in the queue under
            ' the limits above.
            Dim id = _state.ShowToast(options, _maxVisible, _maxQueue, _queueWhenFull)
            ' Starts the pump only after the state change, because StartMotionPump registers only
            ' when the state reports active motion.
            StartMotionPump()
            _invalidate()
            Return id
        End Function

        Friend Function Dismiss(toastId As Integer) As Boolean
            If _disposed Then Return False
            ' Repaints and restarts the pump only when the state actually dismissed something.
            Dim result = _state.Dismiss(toastId, _maxVisible)
            If result Then
                StartMotionPump()
                _invalidate()
            End If
            Return result
        End Function

        Friend Sub ClearAll()
            If _disposed Then Return
            ' Items are removed immediately, with no closing motion. The tracker is then reset
            ' against the emptied list and the pump stopped, since nothing is left to animate.
            _state.ClearAllImmediate()
            _tracker.Reset(_state.Items)
            StopMotionPump()
            _invalidate()
        End Sub

        ' =================================================================
        '  IMASFloatContent
        ' =================================================================

        Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            _session = session
            ' Toasts shown before a session existed may already be animating, so attaching tries
            ' to start the pump.
            StartMotionPump()
        End Sub

        Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            ' Detaching drops hover and press state and stops frames but keeps the toasts, so a
            ' later attach resumes them.
            _session = Nothing
            _tracker.Reset(_state.Items)
            StopMotionPump()
        End Sub

        ' =================================================================
        '  IMASFloatRenderableContent
        ' =================================================================

        Friend Sub RenderFloat(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Layouts are recomputed on every render from the current bounds, items and placement,
            ' and then passed to the tracker so hit testing matches what was drawn.
            Dim layouts = _renderer.Arrange(ctx, boundsPx, _state.Items, _placement)
            _tracker.UpdateLayouts(_state.Items, layouts)
            _renderer.Render(canvas, ctx, _state.Items, layouts)
        End Sub

        ''' <summary>
        ''' Runs as the motion system's frame callback, and its result reports whether motion
        ''' remains. On False the flag is cleared so that a later StartMotionPump can register
        ''' again.
        ''' </summary>
        Private Function AdvanceToastMotionFrame(deltaMs As Integer) As Boolean
            If _disposed Then Return False

            Dim stateChanged = TickCore(deltaMs)
            Dim hasActiveMotion = _state.HasActiveMotion(_maxVisible)
            If stateChanged Then _invalidate()
            If Not hasActiveMotion Then _motionRegistered = False
            Return hasActiveMotion
        End Function

        Private Function TickCore(deltaMs As Integer) As Boolean
            ' The normalized delta drives motion, while elapsed is the raw delta held to at least
            ' 1 ms. A delta of 0 gives 1.0, and 16 gives 16.0.
            Dim frameNorm = DRAVOLIOMotionSystem.NormalizeFrameDeltaMs(deltaMs)
            Dim elapsed = Math.Max(1.0#, deltaMs)

            Dim motionAdvanced = _state.Tick(frameNorm, elapsed, _maxVisible)
            ' Closed toasts are purged on every tick, even a tick with no motion, so finished
            ' dismissals leave the item list.
            Dim purged = _state.PurgeClosed(_maxVisible)
            If motionAdvanced OrElse purged.Count > 0 Then
                ' The tracker is resynced only when items moved or were removed, so its hover and
                ' press state never points at purged toasts.
                _tracker.SyncAgainstItems(_state.Items)
            End If

            Return motionAdvanced OrElse purged.Count > 0
        End Function

        Private Sub StartMotionPump()
            ' Registration is skipped after disposal, when already registered, or when nothing is
            ' animating.
            If _disposed OrElse _motionRegistered OrElse Not _state.HasActiveMotion(_maxVisible) Then Return
            _motionRegistered = True
            ' Registers this instance as the key, with the invalidate callback and the per-frame
            ' advance function.
            DRAVOLIOMotionSystem.RegisterFrameConsumer(Me, "DRAVOLIOToast.FloatContent", _invalidate, AddressOf AdvanceToastMotionFrame)
        End Sub

        Private Sub StopMotionPump()
            ' Unregistering only when registered keeps repeated stops from calling the motion
            ' system.
            If Not _motionRegistered Then Return
            _motionRegistered = False
            DRAVOLIOMotionSystem.UnregisterFrameConsumer(Me)
        End Sub

        Private Function IMASFloatSurfaceSizeContract_MeasureFloatSurface(context As DRAVOLIOSizeContext, availableSize As SkiaSharp.SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASFloatSurfaceSizeContract.MeasureFloatSurface
            ' The intent is normalized before the shared resolver sizes the surface as a toast
            ' stack.
            Return DRAVOLIOFloatSurfaceSizeResolver.ResolveStandardSurface(DRAVOLIOFloatSurfaceKind.ToastStack, context, availableSize, DRAVOLIOSize.Normalize(intent))
        End Function

        ' =================================================================
        '  IMASFloatInputPolicy
        ' =================================================================

        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                ' Only pointer input is routed here, which matches the keyboard, text, wheel and
                ' IME handlers below that always return False.
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IMASFloatInputPolicy.AcceptsKeyboardInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property AcceptsTextInput As Boolean Implements IMASFloatInputPolicy.AcceptsTextInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
                ' Outside clicks neither close the stack nor get swallowed, so they reach whatever
                ' lies underneath.
                Return False
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IMASFloatInputPolicy.SwallowOutsidePointer
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CloseOnEscape As Boolean Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return False
            End Get
        End Property

        ' =================================================================
        '  IMASFloatRoutedInputContent
        ' =================================================================

        Friend Function HitTestFloat(ctx As JalriRexContext, boundsPx As SKRect, ptPx As SKPoint) As Boolean Implements IMASFloatRoutedInputContent.HitTestFloat
            If _disposed Then Return False
            ' The bounds are not used; the answer comes only from the layouts the tracker received
            ' at the last render.
            Return _tracker.HitTest(ptPx)
        End Function

        Friend Sub PointerMoveFloat(ctx As JalriRexContext, ptPx As SKPoint) Implements IMASFloatRoutedInputContent.PointerMoveFloat
            ' Repaints only when the tracker reports that the hover visual changed, which avoids a
            ' redraw on every mouse move.
            If PointerMoveFloatVisualChanged(ctx, ptPx) Then
                _invalidate()
            End If
        End Sub

        Friend Function PointerMoveFloatVisualChanged(ctx As JalriRexContext, ptPx As SKPoint) As Boolean Implements IMASFloatPointerMoveChangeAwareContent.PointerMoveFloatVisualChanged
            If _disposed Then Return False
            Return _tracker.UpdateHover(_state.Items, ptPx)
        End Function

        Friend Function PointerDownFloat(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerDownFloat
            If _disposed Then Return False
            ' Presses other than the left button are left unhandled and not tracked.
            If button <> MouseButtons.Left Then Return False
            Dim handled = _tracker.BeginPress(_state.Items, ptPx)
            If handled Then _invalidate()
            Return handled
        End Function

        Friend Function PointerUpFloat(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean Implements IMASFloatRoutedInputContent.PointerUpFloat
            If _disposed Then Return False
            If button <> MouseButtons.Left Then Return False

            Dim downHit = DRAVOLIOToastHitInfo.Empty
            Dim upHit = DRAVOLIOToastHitInfo.Empty
            ' When the tracker rejects the release, the surface still repaints to clear any press
            ' visual, and the event is reported unhandled.
            If Not _tracker.EndPress(_state.Items, ptPx, downHit, upHit) Then
                _invalidate()
                Return False
            End If

            ' A click counts only when press and release hit the same toast and the same part.
            ' Pressing Close and releasing over Undo triggers nothing, yet still returns True.
            If downHit.ToastId = upHit.ToastId AndAlso downHit.Part = upHit.Part Then
                HandleClick(upHit)
                ' A click can start a dismissal, so the pump is restarted to animate it.
                StartMotionPump()
            End If
            _invalidate()
            Return True
        End Function

        Private Sub HandleClick(hit As DRAVOLIOToastHitInfo)
            ' The toast may have been purged between press and release, so a missing item is
            ' ignored.
            If _disposed OrElse hit.IsEmpty Then Return
            Dim item = _state.FindItem(hit.ToastId)
            If item Is Nothing Then Return

            Select Case hit.Part
                Case DRAVOLIOToastHitPart.CloseButton
                    ' Close honors Dismissible. Undo and Action below dismiss regardless of that
                    ' flag, after running their callback.
                    If item.Dismissible Then _state.Dismiss(item.Id, _maxVisible)

                Case DRAVOLIOToastHitPart.UndoButton
                    If item.UndoCallback IsNot Nothing Then
                        Try
                            item.UndoCallback.Invoke()
                        Catch ex As Exception
                            ' A throwing callback is swallowed as diagnostic-only, so the toast is
                            ' still dismissed afterwards.
                            DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                                 Nothing,
                                                                 DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                        End Try
                    End If
                    _state.Dismiss(item.Id, _maxVisible)

                Case DRAVOLIOToastHitPart.ActionButton
                    If item.ActionCallback IsNot Nothing Then
                        Try
                            item.ActionCallback.Invoke()
                        Catch ex As Exception
                            DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                                 Nothing,
                                                                 DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                        End Try
                    End If
                    _state.Dismiss(item.Id, _maxVisible)

                Case Else
            End Select
        End Sub

        Friend Function PointerWheelFloat(ctx As JalriRexContext, ptPx As SKPoint, delta As Integer) As Boolean Implements IMASFloatRoutedInputContent.PointerWheelFloat
            ' Wheel input is never consumed here.
            Return False
        End Function

        Friend Function KeyDownFloat(ctx As JalriRexContext, keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyDownFloat
            Return False
        End Function

        Friend Function KeyUpFloat(ctx As JalriRexContext, keyCode As Keys) As Boolean Implements IMASFloatRoutedInputContent.KeyUpFloat
            Return False
        End Function

        Friend Function TextInputFloat(ctx As JalriRexContext, text As String) As Boolean Implements IMASFloatRoutedInputContent.TextInputFloat
            Return False
        End Function

        Friend Function Win32ImeMessageFloat(ctx As JalriRexContext,
                                             hwnd As IntPtr,
                                             message As Integer,
                                             wParam As IntPtr,
                                             lParam As IntPtr) As Boolean Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
            Return False
        End Function

        ' =================================================================
        '  IDisposable
        ' =================================================================

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The pump is unregistered before anything is torn down, so the motion system stops
            ' calling the frame function.
            StopMotionPump()
            _disposed = True

            ' A renderer disposal failure is swallowed so that the tracker and state are still
            ' cleared and the session reference dropped.
            Try : _renderer.Dispose() : Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     Nothing,
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
            _tracker.Reset(_state.Items)
            _state.Clear()
            _session = Nothing
        End Sub

    End Class

End Namespace
