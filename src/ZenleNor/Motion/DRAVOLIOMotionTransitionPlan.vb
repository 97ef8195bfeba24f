' Pairs a token with start and end values and a non-negative effective duration, which the
' timeline uses in place of the token's own duration.
Namespace ZenleNor.Motion
Friend NotInheritable Class DRAVOLIOMotionTransitionPlan
    Friend Sub New(token As DRAVOLIOMotionToken, fromValue As Single, toValue As Single, effectiveDurationMs As Integer)
        If token Is Nothing Then Throw New ArgumentNullException(NameOf(token))
        Me.Token = token
        Me.FromValue = fromValue
        Me.ToValue = toValue
        Me.EffectiveDurationMs = Math.Max(0, effectiveDurationMs)
    End Sub
    Friend ReadOnly Property Token As DRAVOLIOMotionToken
    Friend ReadOnly Property FromValue As Single
    Friend ReadOnly Property ToValue As Single
    Friend ReadOnly Property EffectiveDurationMs As Integer
    Friend ReadOnly Property ShouldAnimate As Boolean
        Get
            ' Animation requires a positive duration and values that differ by more than 0.0001.
            ' For example, moving from 1.0 to 1.00005 does not animate.
            Return EffectiveDurationMs > 0 AndAlso Math.Abs(ToValue - FromValue) > 0.0001F
        End Get
    End Property
End Class
End Namespace
