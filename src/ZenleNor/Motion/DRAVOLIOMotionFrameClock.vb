' Drives per-frame motion from one shared, lock-guarded list of callbacks keyed by owner object.
' Consumers, including timeline runners, call Register with a repaint request and a step function.
' A timer or UI adapter then calls AdvanceScheduledAnimations on each tick. That call measures one
' clamped millisecond delta, steps every consumer with it, drops those that report they are done
' or that throw, and then asks the survivors to repaint. Register and Unregister may be called at
' any time, even from inside a step callback, because the callbacks run outside the lock and each
' result is checked against the live list.
Imports ZenleNor.Motion

Namespace ZenleNor.Motion
    ''' <summary>
    ''' Frame clock dung chung cho cac consumer render Bitmap/Skia.
    ''' ÄÃĒy chÄ cháŧ invalidation; khÃīng nháš­n State vÃ  khÃīng biáŧt cháŧ tieu control cáŧĨ tháŧ.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionFrameClock
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Guards s_consumers and _lastTimestamp; every helper whose name ends in Locked expects
        ''' the caller to already hold it.
        ''' </summary>
        Private Shared ReadOnly s_syncRoot As New Object
        Private Shared ReadOnly s_consumers As New List(Of RegisteredMotionConsumer)
        ''' <summary>
        ''' Stopwatch tick of the previous advance, or 0 when no timing is running; a value of 0
        ''' makes the next delta fall back to 16 ms.
        ''' </summary>
        Private Shared _lastTimestamp As Long

        ''' <summary>
        ''' Adds or replaces the registration for owner. All existing entries for that owner are
        ''' removed before the new one is added, so the list holds at most one entry per owner and
        ''' registering again swaps in the new callbacks instead of stepping the owner twice per
        ''' tick.
        ''' </summary>
        Friend Shared Sub Register(owner As Object,
                                   consumerName As String,
                                   requestFrame As System.Action,
                                   advanceFrame As Func(Of Integer, Boolean))

            ' A registration missing any of the three pieces is ignored without throwing, so the
            ' caller gets no sign that nothing was registered.
            If owner Is Nothing OrElse requestFrame Is Nothing OrElse advanceFrame Is Nothing Then Return

            SyncLock s_syncRoot
                RemoveConsumerLocked(owner)
                s_consumers.Add(New RegisteredMotionConsumer(owner, consumerName, requestFrame, advanceFrame))

                ' Only the first consumer starts timing; later registrations keep the running
                ' timestamp, so the next delta still measures from the last tick.
                If _lastTimestamp <= 0 Then
                    _lastTimestamp = Stopwatch.GetTimestamp()
                End If
            End SyncLock

            ' The first frame is requested after the lock is released, so the callback's own work
            ' never runs while other threads are held out of the list.
            RequestFrameSafe(requestFrame)
        End Sub

        Friend Shared Sub Unregister(owner As Object)
            If owner Is Nothing Then Return

            SyncLock s_syncRoot
                RemoveConsumerLocked(owner)
                ' Emptying the list resets the timestamp, so an idle gap is not measured into the
                ' first delta after the next registration.
                If s_consumers.Count = 0 Then
                    _lastTimestamp = 0
                End If
            End SyncLock
        End Sub

        Friend Shared Function HasActiveConsumers() As Boolean
            SyncLock s_syncRoot
                Return s_consumers.Count > 0
            End SyncLock
        End Function

        Friend Shared Function ActiveConsumerCount() As Integer
            SyncLock s_syncRoot
                Return s_consumers.Count
            End SyncLock
        End Function

        ''' <summary>
        ''' Advance mot frame animation dung chung. Timer/UI adapter se goi nhom nay
        ''' khi co tick; frame clock chi giu timestamp, quet consumer, invalidate invoker
        ''' va loai bo consumer da tra ve completed/canceled.
        ''' </summary>
        Friend Shared Function AdvanceScheduledAnimations() As Boolean
            Dim activeConsumers As List(Of RegisteredMotionConsumer)

            SyncLock s_syncRoot
                If s_consumers.Count = 0 Then Return False
                ' Works on a copy, so step callbacks may Register or Unregister without changing
                ' the list being iterated.
                activeConsumers = New List(Of RegisteredMotionConsumer)(s_consumers)
            End SyncLock

            ' One delta is taken per pass, and every consumer in the pass receives the same value.
            Dim deltaMs = ComputeDeltaMs()
            Dim framesToRequest As New List(Of System.Action)
            Dim activeCount As Integer = 0
            Dim startedTick As Long = Stopwatch.GetTimestamp()

            For Each consumer In activeConsumers
                If consumer Is Nothing Then Continue For

                Dim keepRunning As Boolean = False
                Try
                    keepRunning = consumer.AdvanceFrame(deltaMs)
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                        ex,
                        Nothing,
                        NameOf(AdvanceScheduledAnimations),
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Visual\MotionSystem\Execution\DRAVOLIOMotionFrameClock.vb",
                        108
                    )
                    ' A throwing step is logged through the silencer and treated as finished, so
                    ' one failing consumer is dropped without stopping the others.
                    keepRunning = False
                End Try

                SyncLock s_syncRoot
                    ' The entry is looked up again because the step may have unregistered or
                    ' re-registered its owner. Only the exact entry that was stepped is removed
                    ' when it returns False. If the owner registered a new entry in the meantime,
                    ' that entry survives and is counted, and an owner that is no longer listed is
                    ' neither removed nor counted.
                    Dim current = FindConsumerLocked(consumer.Owner)
                    If Not keepRunning AndAlso ReferenceEquals(current, consumer) Then
                        RemoveConsumerLocked(consumer.Owner)
                        Continue For
                    End If

                    If current IsNot Nothing Then
                        activeCount += 1
                        If current.RequestFrame IsNot Nothing Then framesToRequest.Add(current.RequestFrame)
                    End If
                End SyncLock
            Next

            If activeCount = 0 Then
                SyncLock s_syncRoot
                    ' The list is checked again under the lock, since a consumer may have
                    ' registered after this pass took its copy.
                    If s_consumers.Count = 0 Then _lastTimestamp = 0
                End SyncLock
            End If

            Dim elapsedMs = ComputeElapsedMs(startedTick)
            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordMotionFrameClockAdvance(activeCount, elapsedMs)

            ' Repaint requests go out after the pass and outside the lock, one for each consumer
            ' still registered.
            For Each requestFrame In framesToRequest
                RequestFrameSafe(requestFrame)
            Next

            ' False tells the caller that no consumer remained after this pass, so its tick can
            ' stop.
            Return activeCount > 0
        End Function

        Private Shared Function ComputeDeltaMs() As Integer
            Dim now = Stopwatch.GetTimestamp()
            Dim previous As Long

            SyncLock s_syncRoot
                previous = _lastTimestamp
                _lastTimestamp = now
            End SyncLock

            If previous <= 0 Then Return 16

            ' Example: with a Stopwatch.Frequency of 10,000,000 and 166,667 ticks since the last
            ' pass, 16.67 ms rounds to 17. A 0 becomes 1 and a 300 ms stall is capped at 64, so
            ' consumers never see a zero or oversized step.
            Dim deltaMs = CInt((now - previous) * 1000.0R / Stopwatch.Frequency)
            If deltaMs <= 0 Then deltaMs = 1
            If deltaMs > 64 Then deltaMs = 64
            Return deltaMs
        End Function

        ''' <summary>
        ''' Wall time spent in one pass, reported to the performance system; a start tick of 0 or
        ''' less yields 0.
        ''' </summary>
        Private Shared Function ComputeElapsedMs(startTick As Long) As Double
            If startTick <= 0 Then Return 0.0R
            Return (Stopwatch.GetTimestamp() - startTick) * 1000.0R / Stopwatch.Frequency
        End Function

        Private Shared Sub RemoveConsumerLocked(owner As Object)
            ' Walks backwards so RemoveAt does not shift items not yet visited, and removes every
            ' entry for owner rather than only the first.
            For index = s_consumers.Count - 1 To 0 Step -1
                Dim consumer = s_consumers(index)
                If consumer IsNot Nothing AndAlso ReferenceEquals(consumer.Owner, owner) Then
                    s_consumers.RemoveAt(index)
                End If
            Next
        End Sub

        Private Shared Function FindConsumerLocked(owner As Object) As RegisteredMotionConsumer
            For Each consumer In s_consumers
                If consumer IsNot Nothing AndAlso ReferenceEquals(consumer.Owner, owner) Then
                    Return consumer
                End If
            Next

            Return Nothing
        End Function

        Private Shared Sub RequestFrameSafe(requestFrame As System.Action)
            Try
                requestFrame()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    Nothing,
                    NameOf(RequestFrameSafe),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Visual\MotionSystem\Execution\DRAVOLIOMotionFrameClock.vb",
                    183
                )
            End Try
        End Sub

        ''' <summary>
        ''' Immutable record of one registration; ConsumerName is never Nothing, and Owner is the
        ''' identity used for every lookup.
        ''' </summary>
        Private NotInheritable Class RegisteredMotionConsumer
            Friend Sub New(owner As Object,
                           consumerName As String,
                           requestFrame As System.Action,
                           advanceFrame As Func(Of Integer, Boolean))
                Me.Owner = owner
                Me.ConsumerName = If(consumerName, String.Empty)
                Me.RequestFrame = requestFrame
                Me.AdvanceFrame = advanceFrame
            End Sub

            Friend ReadOnly Property Owner As Object
            Friend ReadOnly Property ConsumerName As String
            Friend ReadOnly Property RequestFrame As System.Action
            Friend ReadOnly Property AdvanceFrame As Func(Of Integer, Boolean)
        End Class

    End Class
End Namespace
