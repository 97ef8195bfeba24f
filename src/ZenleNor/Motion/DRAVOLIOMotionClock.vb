' Clamps a per-tick elapsed-time delta to the range 0 to 1000 milliseconds.
Namespace ZenleNor.Motion
Friend NotInheritable Class DRAVOLIOMotionClock
    Private Sub New()
    End Sub
    Friend Shared Function NormalizeDeltaMs(deltaMs As Integer) As Integer
        If deltaMs < 0 Then Return 0
        If deltaMs > 1000 Then Return 1000
        Return deltaMs
    End Function
End Class
End Namespace
