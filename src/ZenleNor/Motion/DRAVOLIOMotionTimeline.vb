' Steps one transition plan through time and produces frames. Advance adds clamped deltas until
' the elapsed time reaches the plan's duration. Complete jumps to the end, and Cancel stops at the
' current time.
Namespace ZenleNor.Motion
Friend NotInheritable Class DRAVOLIOMotionTimeline
    Private ReadOnly _plan As DRAVOLIOMotionTransitionPlan
    Private _elapsedMs As Integer
    Private _state As DRAVOLIOMotionPlaybackState
    Friend Sub New(plan As DRAVOLIOMotionTransitionPlan)
        If plan Is Nothing Then Throw New ArgumentNullException(NameOf(plan))
        _plan = plan
        _elapsedMs = 0
        ' A plan that will not animate starts out Completed, so Advance returns frames immediately
        ' without adding time.
        _state = If(plan.ShouldAnimate, DRAVOLIOMotionPlaybackState.Running, DRAVOLIOMotionPlaybackState.Completed)
    End Sub
    Friend ReadOnly Property Plan As DRAVOLIOMotionTransitionPlan
        Get
            Return _plan
        End Get
    End Property
    Friend ReadOnly Property State As DRAVOLIOMotionPlaybackState
        Get
            Return _state
        End Get
    End Property
    Friend Function CurrentFrame() As DRAVOLIOMotionFrame
        Return CreateFrame(_elapsedMs, _state)
    End Function
    Friend Function Advance(deltaMs As Integer) As DRAVOLIOMotionFrame
        If _state = DRAVOLIOMotionPlaybackState.Cancelled OrElse _state = DRAVOLIOMotionPlaybackState.Completed Then
            Return CurrentFrame()
        End If

        ' Worked example with a 180 ms plan: advancing by 100 gives 100 ms and Running. Advancing
        ' by 100 again gives 200, which is capped to 180 and becomes Completed.
        _elapsedMs += DRAVOLIOMotionClock.NormalizeDeltaMs(deltaMs)
        If _elapsedMs >= _plan.EffectiveDurationMs Then
            _elapsedMs = _plan.EffectiveDurationMs
            _state = DRAVOLIOMotionPlaybackState.Completed
        Else
            _state = DRAVOLIOMotionPlaybackState.Running
        End If
        Return CreateFrame(_elapsedMs, _state)
    End Function
    Friend Function Complete() As DRAVOLIOMotionFrame
        _elapsedMs = _plan.EffectiveDurationMs
        _state = DRAVOLIOMotionPlaybackState.Completed
        Return CurrentFrame()
    End Function
    ''' <summary>
    ''' Cancel keeps the current elapsed time, so the returned frame holds the partial value at that
    ''' point.
    ''' </summary>
    Friend Function Cancel() As DRAVOLIOMotionFrame
        _state = DRAVOLIOMotionPlaybackState.Cancelled
        Return CurrentFrame()
    End Function
    Private Function CreateFrame(elapsedMs As Integer, state As DRAVOLIOMotionPlaybackState) As DRAVOLIOMotionFrame
        Dim duration As Integer = Math.Max(0, _plan.EffectiveDurationMs)
        ' A zero duration gives progress 1, which puts the value at ToValue. For example, From 0,
        ' To 10 and eased progress 0.875 give a value of 8.75.
        Dim rawProgress As Single = If(duration <= 0, 1.0F, DRAVOLIOMotionEasingEvaluator.Clamp01(CSng(elapsedMs) / CSng(duration)))
        Dim easedProgress As Single = DRAVOLIOMotionEasingEvaluator.Evaluate(_plan.Token.Easing, rawProgress)
        Dim value As Single = _plan.FromValue + (_plan.ToValue - _plan.FromValue) * easedProgress
        Return New DRAVOLIOMotionFrame(elapsedMs, duration, rawProgress, easedProgress, value, state)
    End Function
End Class
End Namespace
