' An immutable motion definition: an id, a purpose, a non-negative duration, an easing and an
' essential flag.
Namespace ZenleNor.Motion
Friend NotInheritable Class DRAVOLIOMotionToken
    Friend Sub New(id As DRAVOLIOMotionTokenId, purpose As DRAVOLIOMotionPurpose, durationMs As Integer, easing As DRAVOLIOMotionEasing, isEssential As Boolean)
        Me.Id = id
        Me.Purpose = purpose
        ' A negative duration is stored as 0.
        Me.DurationMs = Math.Max(0, durationMs)
        Me.Easing = easing
        Me.IsEssential = isEssential
    End Sub
    Friend ReadOnly Property Id As DRAVOLIOMotionTokenId
    Friend ReadOnly Property Purpose As DRAVOLIOMotionPurpose
    Friend ReadOnly Property DurationMs As Integer
    Friend ReadOnly Property Easing As DRAVOLIOMotionEasing
    Friend ReadOnly Property IsEssential As Boolean
    ''' <summary>
    ''' WithDuration and WithEasing return new tokens and leave this one unchanged. WithDuration's
    ''' argument passes through the same non-negative clamp.
    ''' </summary>
    Friend Function WithDuration(durationMs As Integer) As DRAVOLIOMotionToken
        Return New DRAVOLIOMotionToken(Id, Purpose, durationMs, Easing, IsEssential)
    End Function
    Friend Function WithEasing(easing As DRAVOLIOMotionEasing) As DRAVOLIOMotionToken
        Return New DRAVOLIOMotionToken(Id, Purpose, DurationMs, easing, IsEssential)
    End Function
End Class
End Namespace
