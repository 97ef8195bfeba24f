' Plays one transition plan to its end by letting the shared frame clock step a timeline and
' handing each resulting frame to the caller's applyFrame callback. Start applies the first frame
' and, when the plan animates, registers AdvanceFrame with the frame clock under the owner object.
' The clock then calls AdvanceFrame each tick until the timeline reports completion. CompleteNow
' jumps to the final frame and raises completed, Cancel stops on the cancel frame without raising
' it, and Dispose only stops; each of these unregisters the owner. A runner is single-use: once
' finished, it ignores Start.
Imports ZenleNor.Motion

Namespace ZenleNor.Motion
    ''' <summary>
    ''' Runner dung chung cho transition/frame-clock timeline.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionTimelineRunner
        Implements System.IDisposable

        ''' <summary>
        ''' Key for the frame clock. Since the clock keeps one entry per owner, a second runner
        ''' started with the same owner replaces this runner's registration, and ending either
        ''' runner unregisters whatever that owner holds.
        ''' </summary>
        Private ReadOnly _owner As Object
        Private ReadOnly _consumerName As String
        Private ReadOnly _timeline As DRAVOLIOMotionTimeline
        Private ReadOnly _requestFrame As System.Action
        Private ReadOnly _applyFrame As System.Action(Of DRAVOLIOMotionFrame)
        Private ReadOnly _completed As System.Action(Of DRAVOLIOMotionFrame)

        ''' <summary>
        ''' _finished is also set by ApplyFrameSafe when applyFrame throws, which is why the code
        ''' checks it right after applying a frame.
        ''' </summary>
        Private _started As Boolean
        Private _finished As Boolean
        Private _disposed As Boolean

        Friend Sub New(owner As Object,
                       consumerName As String,
                       plan As DRAVOLIOMotionTransitionPlan,
                       requestFrame As System.Action,
                       applyFrame As System.Action(Of DRAVOLIOMotionFrame),
                       Optional completed As System.Action(Of DRAVOLIOMotionFrame) = Nothing)

            ' completed is the only optional callback; every other argument is required and fails
            ' fast.
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If plan Is Nothing Then Throw New ArgumentNullException(NameOf(plan))
            If requestFrame Is Nothing Then Throw New ArgumentNullException(NameOf(requestFrame))
            If applyFrame Is Nothing Then Throw New ArgumentNullException(NameOf(applyFrame))

            _owner = owner
            _consumerName = If(consumerName, String.Empty)
            _timeline = DRAVOLIOMotionSystem.CreateTimeline(plan)
            _requestFrame = requestFrame
            _applyFrame = applyFrame
            _completed = completed
        End Sub

        ''' <summary>
        ''' Stays False for a plan that completes during Start, because _finished is already set
        ''' when Start returns.
        ''' </summary>
        Friend ReadOnly Property IsRunning As Boolean
            Get
                Return _started AndAlso Not _finished AndAlso Not _disposed
            End Get
        End Property

        Friend ReadOnly Property Plan As DRAVOLIOMotionTransitionPlan
            Get
                Return _timeline.Plan
            End Get
        End Property

        Friend Sub Start()
            If _disposed OrElse _finished OrElse _started Then Return

            _started = True
            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordMotionTimelineRunnerStarted()

            Dim frame = _timeline.CurrentFrame()
            ApplyFrameSafe(frame)

            ' applyFrame threw on the first frame, so the run ends without registering, without
            ' completed and without a repaint.
            If _finished Then Return

            If Not _timeline.Plan.ShouldAnimate Then
                CompleteNow()
                Return
            End If

            ' Registering also makes the clock request the first repaint at once.
            DRAVOLIOMotionFrameClock.Register(_owner,
                                         _consumerName,
                                         _requestFrame,
                                         AddressOf AdvanceFrame)
        End Sub

        Friend Sub CompleteNow()
            If _disposed OrElse _finished Then Return

            ' The runner is marked finished and unregistered before any callback runs, so a
            ' completed handler that starts a new runner for the same owner keeps its new
            ' registration. This works even if Start was never called.
            Dim frame = _timeline.Complete()
            _finished = True
            DRAVOLIOMotionFrameClock.Unregister(_owner)
            ApplyFrameSafe(frame)
            ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordMotionTimelineRunnerCompleted()
            CompleteSafe(frame)
            ' A last repaint request makes the final frame visible.
            RequestFrameSafe()
        End Sub

        Friend Sub Cancel()
            If _disposed OrElse _finished Then Return

            ' Unlike CompleteNow, Cancel raises no completed callback and records no completion
            ' metric.
            Dim frame = _timeline.Cancel()
            _finished = True
            DRAVOLIOMotionFrameClock.Unregister(_owner)
            ApplyFrameSafe(frame)
            RequestFrameSafe()
        End Sub

        Private Function AdvanceFrame(deltaMs As Integer) As Boolean
            If _disposed OrElse _finished Then Return False

            ' Runs inside the frame clock's pass; returning False lets the clock drop the entry.
            Dim frame = _timeline.Advance(deltaMs)
            ApplyFrameSafe(frame)

            ' A throwing applyFrame ends the run here without completed, and the clock removes the
            ' entry because False is returned.
            If _finished Then Return False

            If frame.IsComplete Then
                _finished = True
                ' Unregistering here means the clock finds no current entry for the owner and
                ' neither counts nor repaints it, so RequestFrameSafe below supplies the final
                ' repaint.
                DRAVOLIOMotionFrameClock.Unregister(_owner)
                ZenleNor.Performance.DRAVOLIOPerformanceSystem.RecordMotionTimelineRunnerCompleted()
                CompleteSafe(frame)
                RequestFrameSafe()
                Return False
            End If

            Return True
        End Function

        Private Sub ApplyFrameSafe(frame As DRAVOLIOMotionFrame)
            Try
                _applyFrame(frame)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    Nothing,
                    NameOf(ApplyFrameSafe),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Visual\MotionSystem\Execution\DRAVOLIOMotionTimelineRunner.vb",
                    129
                )
                _finished = True
            End Try
        End Sub

        Private Sub CompleteSafe(frame As DRAVOLIOMotionFrame)
            If _completed Is Nothing Then Return

            Try
                _completed(frame)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    Nothing,
                    NameOf(CompleteSafe),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Visual\MotionSystem\Execution\DRAVOLIOMotionTimelineRunner.vb",
                    140
                )
            End Try
        End Sub

        Private Sub RequestFrameSafe()
            Try
                _requestFrame()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    Nothing,
                    NameOf(RequestFrameSafe),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Visual\MotionSystem\Execution\DRAVOLIOMotionTimelineRunner.vb",
                    148
                )
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub

            ' Dispose applies no frame, raises no callback and requests no repaint; afterwards
            ' every other method returns at once.
            _disposed = True
            _finished = True
            DRAVOLIOMotionFrameClock.Unregister(_owner)
        End Sub

    End Class
End Namespace
