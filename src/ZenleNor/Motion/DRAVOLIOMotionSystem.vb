' Gives controls one entry point for motion. It resolves tokens, turns them into transition plans
' and timelines whose duration is adjusted for the current reduced-motion setting, evaluates
' easing, and forwards frame-consumer calls to DRAVOLIOMotionFrameClock. The reduced-motion mode
' is the only state; it is shared process-wide behind a lock, and each plan reads it once, through
' ResolveEffectiveDurationMs, at the moment the plan is built. A typical path is
' CreateTransitionPlan, then CreateTimelineRunner, then Start on the runner, after which the frame
' clock steps it.
Imports ZenleNor.Motion

Namespace ZenleNor.Motion
    ''' <summary>
    ''' Facade Ãgua query trung tÃĒm cho chuyÃŠn Äáŧng DRAVOLIO.
    ''' ÄÃĒy lÃ  táš§ng chung phÃ­a dÆ°áŧi, khÃīng pháŧĨ thuáŧc component/control cáŧĨ tháŧ.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionSystem
        Private Sub New()
        End Sub

        Private Shared ReadOnly s_syncRoot As New Object
        ''' <summary>
        ''' Process-wide mode read by every plan; it starts at FullMotion, which leaves token
        ''' durations unchanged.
        ''' </summary>
        Private Shared _reducedMotionMode As DRAVOLIOMotionReducedMotionMode = DRAVOLIOMotionReducedMotionMode.FullMotion

        Friend Shared Property ReducedMotionMode As DRAVOLIOMotionReducedMotionMode
            Get
                SyncLock s_syncRoot
                    Return _reducedMotionMode
                End SyncLock
            End Get
            Set(value As DRAVOLIOMotionReducedMotionMode)
                SyncLock s_syncRoot
                    _reducedMotionMode = value
                End SyncLock
            End Set
        End Property

        Friend Shared Function GetToken(id As DRAVOLIOMotionTokenId) As DRAVOLIOMotionToken
            Return DRAVOLIOMotionTokenCatalog.GetToken(id)
        End Function

        ''' <summary>
        ''' The effective duration is fixed into the plan here, so changing ReducedMotionMode later
        ''' does not shorten plans already created.
        ''' </summary>
        Friend Shared Function CreateTransitionPlan(tokenId As DRAVOLIOMotionTokenId, fromValue As Single, toValue As Single) As DRAVOLIOMotionTransitionPlan
            Dim token = GetToken(tokenId)
            Return New DRAVOLIOMotionTransitionPlan(token, fromValue, toValue, ResolveEffectiveDurationMs(token))
        End Function

        Friend Shared Function CreateTransitionPlan(tokenId As DRAVOLIOMotionTokenId,
                                                    fromValue As Single,
                                                    toValue As Single,
                                                    durationMs As Integer,
                                                    easing As DRAVOLIOMotionEasing) As DRAVOLIOMotionTransitionPlan
            ' The caller's duration and easing replace the token's before reduced motion is
            ' applied, so even an explicit duration is capped in the reduced modes.
            Dim token = GetToken(tokenId).WithDuration(durationMs).WithEasing(easing)
            Return New DRAVOLIOMotionTransitionPlan(token, fromValue, toValue, ResolveEffectiveDurationMs(token))
        End Function

        ''' <summary>
        ''' Shortens the token duration in proportion to how much of fullDistance this move covers.
        ''' Example: a 200 ms token with fullDistance 100, moving from 20 to 45, covers 25, a ratio
        ''' of 0.25, which gives 50 ms. A ratio of 1 or more keeps the full duration, so longer
        ''' moves are never slowed down. A zero-length move, a zero fullDistance or a zero duration
        ''' also keeps the unscaled value.
        ''' </summary>
        Friend Shared Function CreateDistanceScaledTransitionPlan(tokenId As DRAVOLIOMotionTokenId,
                                                                  fromValue As Single,
                                                                  toValue As Single,
                                                                  fullDistance As Single) As DRAVOLIOMotionTransitionPlan
            Dim token = GetToken(tokenId)
            Dim durationMs = ResolveEffectiveDurationMs(token)
            Dim fullAbsDistance = Math.Abs(fullDistance)
            Dim toAbsDistance = Math.Abs(toValue - fromValue)

            If durationMs > 0 AndAlso fullAbsDistance > 0.0001F AndAlso toAbsDistance > 0.0001F Then
                Dim distanceRatio = toAbsDistance / fullAbsDistance
                If distanceRatio < 1.0F Then
                    ' Math.Max keeps a tiny but nonzero move at 1 ms instead of letting it round
                    ' down to 0.
                    durationMs = Math.Max(1, CInt(CDbl(durationMs) * distanceRatio))
                End If
            End If

            ' The token is passed through unchanged; only the plan's effective duration is scaled.
            Return New DRAVOLIOMotionTransitionPlan(token, fromValue, toValue, durationMs)
        End Function

        Friend Shared Function CreateTimeline(plan As DRAVOLIOMotionTransitionPlan) As DRAVOLIOMotionTimeline
            Return New DRAVOLIOMotionTimeline(plan)
        End Function

        Friend Shared Function CreateTimeline(tokenId As DRAVOLIOMotionTokenId, fromValue As Single, toValue As Single) As DRAVOLIOMotionTimeline
            Return CreateTimeline(CreateTransitionPlan(tokenId, fromValue, toValue))
        End Function

        Friend Shared Function Evaluate(easing As DRAVOLIOMotionEasing, progress As Single) As Single
            Return DRAVOLIOMotionEasingEvaluator.Evaluate(easing, progress)
        End Function

        Friend Shared Function ClampProgress(progress As Single) As Single
            Return DRAVOLIOMotionEasingEvaluator.Clamp01(progress)
        End Function

        Friend Shared Function NormalizeFrameDeltaMs(deltaMs As Integer) As Integer
            Return DRAVOLIOMotionClock.NormalizeDeltaMs(deltaMs)
        End Function

        ''' <summary>
        ''' Returns the eased progress of a single frame of deltaMs measured from the start, not
        ''' accumulated. With a 200 ms effective duration and 16 ms, raw progress is 0.08 before
        ''' easing. A zero effective duration, such as a non-essential token under
        ''' DisableNonEssentialMotion, reports 1 at once.
        ''' </summary>
        Friend Shared Function ResolveFrameProgress(tokenId As DRAVOLIOMotionTokenId, deltaMs As Integer) As Single
            Dim plan = CreateTransitionPlan(tokenId, 0.0F, 1.0F)
            If plan.EffectiveDurationMs <= 0 Then Return 1.0F

            ' Math.Max guarantees at least 1 ms after normalization. rawProgress is not clamped
            ' here and can exceed 1 when deltaMs is longer than the duration.
            Dim rawProgress = CSng(Math.Max(1, NormalizeFrameDeltaMs(deltaMs))) / CSng(plan.EffectiveDurationMs)
            Return Evaluate(plan.Token.Easing, rawProgress)
        End Function

        ''' <summary>
        ''' elapsedMs is the caller's running total and is updated in place. Example: with a
        ''' duration of 200, elapsedMs 190 and deltaMs 16, the total becomes 206 and is clamped to
        ''' 200, so raw progress lands exactly on 1. The plan is rebuilt on every call, so a mode
        ''' change mid-animation changes the duration used for the remaining frames.
        ''' </summary>
        Friend Shared Function AdvanceScalarProgress(tokenId As DRAVOLIOMotionTokenId,
                                                     ByRef elapsedMs As Integer,
                                                     deltaMs As Integer) As Single
            Dim plan = CreateTransitionPlan(tokenId, 0.0F, 1.0F)
            If plan.EffectiveDurationMs <= 0 Then
                ' Resetting elapsedMs lets the same variable start a later animation without stale
                ' time.
                elapsedMs = 0
                Return 1.0F
            End If

            elapsedMs += NormalizeFrameDeltaMs(deltaMs)
            If elapsedMs > plan.EffectiveDurationMs Then elapsedMs = plan.EffectiveDurationMs

            Dim rawProgress = CSng(elapsedMs) / CSng(plan.EffectiveDurationMs)
            Return Evaluate(plan.Token.Easing, rawProgress)
        End Function

        Friend Shared Sub RegisterFrameConsumer(owner As Object,
                                                consumerName As String,
                                                requestFrame As System.Action,
                                                advanceFrame As Func(Of Integer, Boolean))
            DRAVOLIOMotionFrameClock.Register(owner, consumerName, requestFrame, advanceFrame)
        End Sub

        Friend Shared Sub UnregisterFrameConsumer(owner As Object)
            DRAVOLIOMotionFrameClock.Unregister(owner)
        End Sub

        Friend Shared Function HasActiveFrameConsumers() As Boolean
            Return DRAVOLIOMotionFrameClock.HasActiveConsumers()
        End Function

        Friend Shared Function ActiveFrameConsumerCount() As Integer
            Return DRAVOLIOMotionFrameClock.ActiveConsumerCount()
        End Function

        Friend Shared Function AdvanceScheduledFrameConsumers() As Boolean
            Return DRAVOLIOMotionFrameClock.AdvanceScheduledAnimations()
        End Function

        ''' <summary>
        ''' The runner is only constructed here; nothing moves until the caller calls Start on it.
        ''' </summary>
        Friend Shared Function CreateTimelineRunner(owner As Object,
                                                    consumerName As String,
                                                    plan As DRAVOLIOMotionTransitionPlan,
                                                    requestFrame As System.Action,
                                                    applyFrame As System.Action(Of DRAVOLIOMotionFrame),
                                                    Optional completed As System.Action(Of DRAVOLIOMotionFrame) = Nothing) As DRAVOLIOMotionTimelineRunner
            Return New DRAVOLIOMotionTimelineRunner(owner, consumerName, plan, requestFrame, applyFrame, completed)
        End Function

        Friend Shared Function EvaluateReadiness() As DRAVOLIOMotionReadinessReport
            Return DRAVOLIOMotionReadinessGate.Evaluate()
        End Function

        ''' <summary>
        ''' Examples for a 300 ms token: PreferReducedMotion gives 120 if essential and 60 if not,
        ''' DisableNonEssentialMotion gives 80 or 0, and FullMotion or any other mode gives 300.
        ''' Tokens already shorter than a cap keep their own length, and a Nothing token gives 0.
        ''' </summary>
        Friend Shared Function ResolveEffectiveDurationMs(token As DRAVOLIOMotionToken) As Integer
            If token Is Nothing Then Return 0

            Dim mode As DRAVOLIOMotionReducedMotionMode

            ' The mode is read once under the lock, so the whole decision uses one consistent
            ' value.
            SyncLock s_syncRoot
                mode = _reducedMotionMode
            End SyncLock

            Select Case mode
                Case DRAVOLIOMotionReducedMotionMode.PreferReducedMotion
                    Return If(token.IsEssential,
                              Math.Min(token.DurationMs, 120),
                              Math.Min(token.DurationMs, 60))
                Case DRAVOLIOMotionReducedMotionMode.DisableNonEssentialMotion
                    Return If(token.IsEssential,
                              Math.Min(token.DurationMs, 80),
                              0)
                Case Else
                    Return token.DurationMs
            End Select
        End Function

    End Class
End Namespace
