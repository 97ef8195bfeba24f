' Hosts a stack of toast notifications as float content, combining a state controller that holds
' the items and timers, an interaction tracker that holds hover, press and hit areas, and a
' renderer. Each RenderFloat call advances the state by the real time since the previous tick,
' arranges the items, hands the resulting layouts to the tracker and then draws them. Hit tests
' and pointer handlers later read those stored layouts, so input is matched against the last frame
' drawn. Public calls and pointer events change the state and then request a repaint through the
' injected callback. Once disposed, every entry point returns without effect.
Imports System.Windows.Forms
Imports SkiaSharp
Imports JalriRex.FloatRuntime
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports JalriRex.Diagnostics

Namespace JalriRex.Controls

    Friend NotInheritable Class DRAVOLIOToastFloatContent
        Implements IMASFloatContent
        Implements IMASFloatRenderableContent
        Implements IMASFloatRoutedInputContent
        Implements IMASFloatInputPolicy
        Implements IDisposable

        ''' <summary>
        ''' Holds the toast list that the tracker and renderer read; ShowToast, Dismiss, Tick and
        ''' PurgeClosed all receive the same _maxVisible cap.
        ''' </summary>
        Private ReadOnly _state As New DRAVOLIOToastStateController()
        ''' <summary>
        ''' Keeps hover and press state plus the hit areas from the latest layout, and is resynced
        ''' against the item list whenever items may have changed.
        ''' </summary>
        Private ReadOnly _tracker As New DRAVOLIOToastInteractionTracker()
        Private ReadOnly _renderer As New DRAVOLIOToastRenderer()
        ''' <summary>
        ''' Repaint request supplied by the owner; it is never null after construction.
        ''' </summary>
        Private ReadOnly _invalidate As Action
        Private _session As IMASFloatSession
        ''' <summary>
        ''' Time of the previous tick, used to measure the elapsed milliseconds between frames.
        ''' </summary>
        Private _lastTickUtc As DateTime = DateTime.UtcNow
        Private _disposed As Boolean

        ' 宿主可配置项
        Private _placement As DRAVOLIOToastPlacement = DRAVOLIOToastPlacement.BottomRight
        ''' <summary>
        ''' These limits and _placement are only forwarded: the visibility cap and queue settings go
        ''' to the state controller and the placement goes to the renderer's Arrange.
        ''' </summary>
        Private _maxVisible As Integer = 4
        Private _maxQueue As Integer = 16
        Private _queueWhenFull As Boolean = True

        Public Sub New(invalidate As Action)
            ' A null callback becomes a no-op, so the rest of the class can invoke _invalidate
            ' without null checks.
            _invalidate = If(invalidate, Sub() Return)
        End Sub

        Public ReadOnly Property Name As String Implements IMASFloatContent.Name
            Get
                Return "DRAVOLIO.Toast.FloatContent"
            End Get
        End Property

        Public ReadOnly Property HasAnyToast As Boolean
            Get
                Return _state.HasAnyToast
            End Get
        End Property

        ''' <summary>
        ''' Returns the id assigned by the state controller; after disposal it returns 0 without
        ''' adding anything, and null options throw.
        ''' </summary>
        Public Function ShowToast(options As DRAVOLIOToastOptions) As Integer
            If _disposed Then Return 0
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

            Dim id As Integer = _state.ShowToast(options, _maxVisible, _maxQueue, _queueWhenFull)
            _invalidate()
            Return id
        End Function

        ''' <summary>
        ''' Repaints only when the state reports a change, so an unknown or already closed id causes
        ''' no extra frame.
        ''' </summary>
        Public Function Dismiss(toastId As Integer) As Boolean
            If _disposed Then Return False
            Dim changed As Boolean = _state.Dismiss(toastId, _maxVisible)
            If changed Then _invalidate()
            Return changed
        End Function

        Public Sub ClearAll()
            If _disposed Then Return
            _state.ClearAllImmediate()
            ' The items are cleared first, so the tracker is reset against the updated list and
            ' drops hover or press state tied to removed toasts.
            _tracker.Reset(_state.Items)
            _invalidate()
        End Sub

        Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
            _session = session
            ' Restarting the clock here keeps time spent before attachment, or while detached,
            ' from being counted as one large elapsed step on the first tick.
            _lastTickUtc = DateTime.UtcNow
        End Sub

        Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            _session = Nothing
            ' Toasts survive a detach; only the tracker's pointer state is reset.
            _tracker.Reset(_state.Items)
        End Sub

        Public Sub RenderFloat(canvas As SKCanvas,
                               ctx As ThemeContext,
                               boundsPx As SKRect) _
                               Implements IMASFloatRenderableContent.RenderFloat
            ' A missing canvas or theme context also skips the tick, so timers do not advance on
            ' frames that cannot be drawn.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return

            ' ---- 步骤 1：推进动画 / 自动关闭计时 / 队列晋升 ----
            TickCore()

            ' ---- 步骤 2：布局 ----
            Dim layouts = _renderer.Arrange(ctx, boundsPx, _state.Items, _placement)
            ' Layouts are stored in the tracker before drawing, so HitTestFloat and the pointer
            ' handlers test against exactly what this frame paints.
            _tracker.UpdateLayouts(_state.Items, layouts)

            ' ---- 步骤 3：绘制 ----
            _renderer.Render(canvas, ctx, _state.Items, layouts)

            ' 若有活动 Toast，继续驱动下一帧
            If _state.HasAnyToast Then _invalidate()
        End Sub

        ''' <summary>
        ''' Converts wall-clock time since the last tick into milliseconds, feeds it to the state
        ''' controller and then purges closed items. The tracker is resynced only when either step
        ''' reports a change.
        ''' </summary>
        Private Sub TickCore()
            Dim nowUtc = DateTime.UtcNow
            ' The 1 ms floor keeps the step positive: a frame 16.7 ms after the last one gives
            ' 16.7, while two ticks 0.3 ms apart, or a clock that moved backwards, both give 1.0.
            Dim elapsedMs As Double = Math.Max(1.0, (nowUtc - _lastTickUtc).TotalMilliseconds)
            _lastTickUtc = nowUtc

            ' The same elapsed value is passed for both time arguments, and the tracker's pressed
            ' toast id is passed so the state controller can see which toast is being held.
            Dim changed = _state.Tick(elapsedMs, elapsedMs, _tracker.PressedToastId, _maxVisible)
            ' Only the count of the returned collection is used, to decide whether a resync is
            ' needed.
            Dim visibleCloseIds = _state.PurgeClosed(_maxVisible)
            If changed OrElse visibleCloseIds.Count > 0 Then
                _tracker.SyncAgainstItems(_state.Items)
            End If
        End Sub

        ' -----------------------------------------------------------------
        ' Input policy
        Public ReadOnly Property AcceptsPointerInput As Boolean Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                ' Pointer input is accepted so the toasts' buttons can be clicked; keyboard and
                ' text input are refused below.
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

        ''' <summary>
        ''' Toast 不应该因为外部指针按下而被关闭，自动关闭由 Duration 控制。
        ''' </summary>
        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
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

        ''' <summary>
        ''' Ignores the theme context and bounds and relies only on the tracker's hit areas from the
        ''' last RenderFloat.
        ''' </summary>
        Friend Function HitTestFloat(ctx As ThemeContext,
                                      boundsPx As SKRect,
                                      ptPx As SKPoint) As Boolean _
                                      Implements IMASFloatRoutedInputContent.HitTestFloat
            If _disposed Then Return False
            Return _tracker.HitTest(ptPx)
        End Function

        Friend Sub PointerMoveFloat(ctx As ThemeContext, ptPx As SKPoint) _
               Implements IMASFloatRoutedInputContent.PointerMoveFloat
            If _disposed Then Return
            ' Repaints only when the tracker reports a hover change.
            If _tracker.UpdateHover(_state.Items, ptPx) Then _invalidate()
        End Sub

        Friend Function PointerDownFloat(ctx As ThemeContext,
                                          ptPx As SKPoint,
                                          button As MouseButtons) As Boolean _
                                          Implements IMASFloatRoutedInputContent.PointerDownFloat
            If _disposed Then Return False
            ' Only the left button starts a press; other buttons return False without touching
            ' tracker state.
            If button <> MouseButtons.Left Then Return False

            ' The tracker's change flag serves as both the repaint trigger and this handler's
            ' result.
            Dim changed = _tracker.BeginPress(_state.Items, ptPx)
            If changed Then _invalidate()
            Return changed
        End Function

        Friend Function PointerUpFloat(ctx As ThemeContext,
                                        ptPx As SKPoint,
                                        button As MouseButtons) As Boolean _
                                        Implements IMASFloatRoutedInputContent.PointerUpFloat
            If _disposed Then Return False
            If button <> MouseButtons.Left Then Return False

            ' Both hits start Empty; EndPress supplies the hit under the original press and the
            ' hit under the release.
            Dim downHit As DRAVOLIOToastHitInfo = DRAVOLIOToastHitInfo.Empty
            Dim upHit As DRAVOLIOToastHitInfo = DRAVOLIOToastHitInfo.Empty
            Dim changed = _tracker.EndPress(_state.Items, ptPx, downHit, upHit)

            ' A release that changes nothing in the tracker still requests a repaint but reports
            ' False.
            If Not changed Then
                _invalidate()
                Return False
            End If

            ' 若 down/up 在同一 toast 同一部件上 → 触发点击行为
            If downHit.ToastId = upHit.ToastId AndAlso downHit.Part = upHit.Part Then
                HandleClick(upHit)
            End If

            _invalidate()
            Return True
        End Function

        ''' <summary>
        ''' Looks the item up again by id; if the lookup yields Nothing, the click is ignored.
        ''' </summary>
        Private Sub HandleClick(hit As DRAVOLIOToastHitInfo)
            If _disposed OrElse hit.IsEmpty Then Return
            Dim item = _state.FindItem(hit.ToastId)
            If item Is Nothing Then Return

            Select Case hit.Part
                Case DRAVOLIOToastHitPart.ActionButton
                    ' 动作按钮：先执行回调，然后关闭
                    If item.ActionCallback IsNot Nothing Then
                        ' An exception from the callback is swallowed so the dismissal below still
                        ' runs. The action button dismisses regardless of Dismissible, while the
                        ' close button honours it.
                        Try
                            item.ActionCallback.Invoke()
                        Catch ex As Exception
                            DRAVOLIOExceptionSilencer.Swallow(ex)
                        End Try
                    End If
                    _state.Dismiss(item.Id, _maxVisible)
                Case DRAVOLIOToastHitPart.CloseButton
                    If item.Dismissible Then _state.Dismiss(item.Id, _maxVisible)
                Case Else
                    ' 正文区域点击不触发任何行为，Toast 通常不因为内容区点击消除
            End Select
        End Sub

        Friend Function PointerWheelFloat(ctx As ThemeContext,
                                           ptPx As SKPoint,
                                           delta As Integer) As Boolean _
                                           Implements IMASFloatRoutedInputContent.PointerWheelFloat
            ' Toast 不消费滚轮（吞不吞由 SwallowOutsidePointer 决定，已设为 False）
            Return False
        End Function

        ''' <summary>
        ''' The keyboard, text and IME hooks all report unhandled, which matches the input policy
        ''' that refuses them.
        ''' </summary>
        Friend Function KeyDownFloat(ctx As ThemeContext, keyCode As Keys) As Boolean _
                                     Implements IMASFloatRoutedInputContent.KeyDownFloat
            Return False
        End Function

        Friend Function KeyUpFloat(ctx As ThemeContext, keyCode As Keys) As Boolean _
                                   Implements IMASFloatRoutedInputContent.KeyUpFloat
            Return False
        End Function

        Friend Function TextInputFloat(ctx As ThemeContext, text As String) As Boolean _
                                       Implements IMASFloatRoutedInputContent.TextInputFloat
            Return False
        End Function

        Friend Function Win32ImeMessageFloat(ctx As ThemeContext,
                                         hwnd As IntPtr,
                                         message As Integer,
                                         wParam As IntPtr,
                                         lParam As IntPtr) As Boolean _
                                         Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat
            Return False
        End Function

        ' -----------------------------------------------------------------
        Public Sub Dispose() Implements IDisposable.Dispose
            ' _disposed is set before cleanup so repeated calls return at once. Only the renderer
            ' is disposed here, and a failure in its Dispose is swallowed so the session reference
            ' is still cleared.
            If _disposed Then Return
            _disposed = True
            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
            _session = Nothing
        End Sub

    End Class

End Namespace
