' An immutable snapshot of one timeline step: elapsed and total time, linear and eased progress,
' the interpolated value, and the playback state.
Namespace ZenleNor.Motion
Friend NotInheritable Class DRAVOLIOMotionFrame
    Friend Sub New(elapsedMs As Integer, durationMs As Integer, linearProgress As Single, easedProgress As Single, value As Single, state As DRAVOLIOMotionPlaybackState)
        Me.ElapsedMs = elapsedMs
        Me.DurationMs = durationMs
        Me.LinearProgress = linearProgress
        Me.EasedProgress = easedProgress
        Me.Value = value
        Me.State = state
    End Sub
    Friend ReadOnly Property ElapsedMs As Integer
    Friend ReadOnly Property DurationMs As Integer
    Friend ReadOnly Property LinearProgress As Single
    Friend ReadOnly Property EasedProgress As Single
    Friend ReadOnly Property Value As Single
    Friend ReadOnly Property State As DRAVOLIOMotionPlaybackState
    ''' <summary>
    ''' Both Completed and Cancelled count as complete, so callers can stop ticking on either
    ''' without checking which one occurred.
    ''' </summary>
    Friend ReadOnly Property IsComplete As Boolean
        Get
            Return State = DRAVOLIOMotionPlaybackState.Completed OrElse State = DRAVOLIOMotionPlaybackState.Cancelled
        End Get
    End Property
End Class
End Namespace
