' Drives a periodic callback from a System.Threading.Timer and routes each tick back to the
' captured synchronization context. All flags live under one lock. Start and Stop arm and disarm
' the timer. OnTimer sets a pending flag before posting, and RunCallbackOnCapturedContext clears
' it when the callback finishes, so at most one posted tick is in flight. Dispose ends the cycle
' for good, and Start is ignored after it.
Imports System.Threading

Namespace ZenleNor.SkiaScroll

    ''' <summary>
    ''' A repeater: Start() fires a callback every intervalMs ms until Stop() is called.
    ''' Re-entrancy is suppressed: if the previous tick's callback hasn't returned,
    ''' the next tick is skipped. Callbacks are delivered on the SynchronizationContext
    ''' that was current at construction time.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOScrollRepeatClock
        Implements IDisposable

        Private Const DEFAULT_INTERVAL_MS As Integer = 15

        Private ReadOnly _context As SynchronizationContext
        Private ReadOnly _intervalMs As Integer
        Private ReadOnly _callback As Action
        Private ReadOnly _gate As Object = New Object()

        Private _timer As Timer
        Private _running As Boolean
        ''' <summary>
        ''' Set from the moment a tick is posted until its callback finishes or is abandoned; while
        ''' it is set, further timer ticks are dropped rather than queued.
        ''' </summary>
        Private _callbackPending As Boolean
        Private _disposed As Boolean

        Friend Sub New(callback As Action, Optional intervalMs As Integer = DEFAULT_INTERVAL_MS)
            If callback Is Nothing Then Throw New ArgumentNullException(NameOf(callback))
            _callback = callback
            ' Intervals below 1 ms are raised to 1, so 0 or a negative value still gives a finite
            ' period.
            _intervalMs = Math.Max(1, intervalMs)
            _context = SynchronizationContext.Current
        End Sub

        Friend ReadOnly Property IsRunning As Boolean
            Get
                SyncLock _gate
                    Return _running
                End SyncLock
            End Get
        End Property

        Friend Sub Start()
            SyncLock _gate
                If _disposed OrElse _running Then Return
                _running = True
                ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordConsumerPressure(ZenleNor.Performance.DRAVOLIOPerformanceConsumerKind.ScrollRepeatClock, "DRAVOLIOScrollRepeatClock.Start")
                If _timer Is Nothing Then
                    ' The timer is created on the first Start and reused afterwards; Change rearms
                    ' it with the same due time and period.
                    _timer = New Timer(AddressOf OnTimer, Nothing, _intervalMs, _intervalMs)
                Else
                    _timer.Change(_intervalMs, _intervalMs)
                End If
            End SyncLock
        End Sub

        Friend Sub [Stop]()
            SyncLock _gate
                If Not _running Then Return
                _running = False
                ' Stop parks the timer with infinite due time and period instead of disposing it,
                ' so a later Start can resume it.
                If _timer IsNot Nothing Then _timer.Change(Timeout.Infinite, Timeout.Infinite)
            End SyncLock
        End Sub

        Private Sub OnTimer(state As Object)
            ' Timer threadpool thread — must post to captured synchronization context.
            SyncLock _gate
                If _disposed OrElse Not _running OrElse _callbackPending Then Return
                _callbackPending = True
            End SyncLock
            If _context Is Nothing Then
                ' No SynchronizationContext was captured — the tick is dropped.
                SyncLock _gate
                    _callbackPending = False
                End SyncLock
            Else
                _context.Post(AddressOf RunCallbackOnCapturedContext, Nothing)
            End If
        End Sub

        Private Sub RunCallbackOnCapturedContext(state As Object)
            ' SynchronizationContext thread — safe to invoke UI-bound callback.
            SyncLock _gate
                ' Stop or Dispose can run between the post and this call, so the state is checked
                ' again here and the pending flag is released.
                If _disposed OrElse Not _running Then
                    _callbackPending = False
                    Return
                End If
            End SyncLock
            Try
                ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordConsumerInput(ZenleNor.Performance.DRAVOLIOPerformanceConsumerKind.ScrollRepeatClock, "DRAVOLIOScrollRepeatClock.RunCallback")
                _callback()
            Finally
                ' Cleared in Finally so that a callback that throws does not block every later
                ' tick.
                SyncLock _gate
                    _callbackPending = False
                End SyncLock
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dim timerToDispose As Timer = Nothing
            SyncLock _gate
                If _disposed Then Return
                _disposed = True
                _running = False
                _callbackPending = False
                timerToDispose = _timer
                _timer = Nothing
            End SyncLock
            ' The timer is disposed outside the lock, after the flags already make any late
            ' OnTimer or posted callback return early.
            If timerToDispose IsNot Nothing Then timerToDispose.Dispose()
        End Sub

    End Class

End Namespace
