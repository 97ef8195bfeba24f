' Collects process-wide performance counters in shared fields that any thread can update through
' the Record methods, using Interlocked so concurrent increments are not lost. Timing callers take
' a start value from Timestamp, convert it with ElapsedMs and pass the milliseconds to a Record
' method. That method stores the latest duration as whole microseconds and counts a slow sample
' when the duration reaches the matching budget's WarningMs. Every consumer record passes through
' RecordConsumerCore, which keeps an overall pressure total, the last consumer kind and operation,
' and a per-group count. CreateSnapshot copies every field into a DRAVOLIOPerformanceSnapshot, and
' no member of the class resets them.
Imports System.Threading
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Performance
    ''' <summary>
    ''' Central observed performance model and lightweight runtime recorder for ZenleNor.
    ''' Records only telemetry that can describe frame cost, callback pressure, lifecycle state
    ''' and consumer ownership involved in the active runtime path.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceSystem
        ''' <summary>
        ''' Running counts since process start; each is a Long changed only by Interlocked.Increment
        ''' and read with Interlocked.Read, which keeps 64-bit reads whole even in a 32-bit process.
        ''' </summary>
        Private Shared _FrameStarts As Long
        Private Shared _FrameCompletions As Long
        Private Shared _SlowFrames As Long
        ''' <summary>
        ''' Latest frame duration in whole microseconds, written through ToMicroseconds and turned
        ''' back into milliseconds by FromMicroseconds in CreateSnapshot.
        ''' </summary>
        Private Shared _LastFrameElapsedMicro As Long
        ''' <summary>
        ''' Last known frame size in pixels, clamped at zero and overwritten by both frame start and
        ''' frame completion, so it reflects whichever of the two ran last.
        ''' </summary>
        Private Shared _LastFrameWidthPx As Integer
        Private Shared _LastFrameHeightPx As Integer
        Private Shared _InvalidateRequests As Long
        ''' <summary>
        ''' Subset of _InvalidateRequests: only requests raised with isImmediateInteraction set.
        ''' </summary>
        Private Shared _ImmediateInvalidateRequests As Long
        ''' <summary>
        ''' Overall coalesced total; RecordCoalescedInvalidateRequest raises it, and so do both
        ''' scheduler coalesce methods, so it is at least the sum of the two scheduler coalesce
        ''' counters.
        ''' </summary>
        Private Shared _CoalescedInvalidateRequests As Long
        Private Shared _SurfaceInvalidates As Long
        Private Shared _SchedulerDispatcherPosts As Long
        Private Shared _SchedulerSurfacePendingCoalesces As Long
        Private Shared _SchedulerPaintPendingCoalesces As Long
        Private Shared _SchedulerPaintCompletions As Long
        Private Shared _NativeControlSyncSkipped As Long
        Private Shared _NativeControlSyncExecuted As Long
        Private Shared _RenderStageSamples As Long
        Private Shared _SlowRenderStages As Long
        Private Shared _LastRenderStageElapsedMicro As Long
        ''' <summary>
        ''' Stored by plain assignment rather than through Interlocked; a string reference write is
        ''' atomic, so readers see either the old name or the new one.
        ''' </summary>
        Private Shared _LastRenderStageName As String = String.Empty
        Private Shared _CacheHits As Long
        Private Shared _CacheMisses As Long
        Private Shared _CacheInvalidations As Long
        ''' <summary>
        ''' Per-kind cache counters; each hit or miss also raises _CacheHits or _CacheMisses, so
        ''' these sum to at most those totals.
        ''' </summary>
        Private Shared _TopBarStaticCacheHits As Long
        Private Shared _TopBarStaticCacheMisses As Long
        Private Shared _IconResolverCacheHits As Long
        Private Shared _IconResolverCacheMisses As Long
        Private Shared _VirtualizationMeasurementCacheHits As Long
        Private Shared _VirtualizationMeasurementCacheMisses As Long
        Private Shared _DataGridCacheHits As Long
        Private Shared _DataGridCacheMisses As Long
        Private Shared _TextInputLayoutCacheHits As Long
        Private Shared _TextInputLayoutCacheMisses As Long
        Private Shared _VirtualizationPlanUpdates As Long
        Private Shared _VirtualizationMeasurementWrites As Long
        Private Shared _VirtualizationMeasurementInvalidations As Long
        Private Shared _VirtualizationPrefixRebuilds As Long
        ''' <summary>
        ''' Last reported virtualization figures, each clamped at zero. Writes, invalidations,
        ''' prefix rebuilds and plan snapshots all overwrite the measurement count and revision, so
        ''' those two hold whichever call ran last.
        ''' </summary>
        Private Shared _LastVirtualizationItemCount As Integer
        Private Shared _LastVirtualizationRealizedCount As Integer
        Private Shared _LastVirtualizationMeasurementCount As Integer
        Private Shared _LastVirtualizationMeasurementRevision As Integer
        Private Shared _LastVirtualizationCreatedLeaseCount As Integer
        Private Shared _LastVirtualizationReusedLeaseCount As Integer
        Private Shared _AsyncLoadStarts As Long
        Private Shared _AsyncLoadCompletions As Long
        Private Shared _AsyncLoadCancellations As Long
        Private Shared _AsyncLoadFailures As Long
        Private Shared _MotionClockAdvances As Long
        Private Shared _MotionClockSlowAdvances As Long
        ''' <summary>
        ''' A gauge rather than a counter: every motion clock advance replaces it with the latest
        ''' active consumer count.
        ''' </summary>
        Private Shared _ActiveMotionConsumers As Integer
        Private Shared _MotionTimelineRunnerStarts As Long
        Private Shared _MotionTimelineRunnerCompletions As Long
        ''' <summary>
        ''' Raised once per consumer record of any type, so it equals the five typed consumer
        ''' counters below plus direct RecordConsumerPressure calls.
        ''' </summary>
        Private Shared _ConsumerPressureEvents As Long
        Private Shared _ConsumerInvalidationRequests As Long
        Private Shared _ConsumerInputEvents As Long
        Private Shared _ConsumerStateRefreshes As Long
        Private Shared _ConsumerLayoutRefreshes As Long
        Private Shared _ConsumerRenderRefreshes As Long
        ''' <summary>
        ''' Group counters filled by RecordConsumerCore; several consumer kinds share one group, and
        ''' a kind without a case only reaches the totals.
        ''' </summary>
        Private Shared _ScrollConsumerEvents As Long
        Private Shared _DropDownConsumerEvents As Long
        Private Shared _ListConsumerEvents As Long
        Private Shared _TileConsumerEvents As Long
        Private Shared _DataGridConsumerEvents As Long
        Private Shared _TextInputConsumerEvents As Long
        Private Shared _TopBarConsumerEvents As Long
        Private Shared _FloatRuntimeConsumerEvents As Long
        Private Shared _FileSystemConsumerEvents As Long
        Private Shared _MotionConsumerEvents As Long
        Private Shared _VirtualizationConsumerEvents As Long
        ''' <summary>
        ''' Enum value of the most recent consumer, stored as an Integer via CInt so
        ''' Interlocked.Exchange can be used on it.
        ''' </summary>
        Private Shared _LastConsumerKind As Integer
        Private Shared _LastConsumerOperation As String = String.Empty

        ''' <summary>
        ''' A private constructor keeps the class from being instantiated, since every member is
        ''' Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each budget is created once, when the class is first used, and then shared. Within this
        ''' class, FrameBudget, MotionClockBudget and RenderStageBudget supply the WarningMs
        ''' thresholds behind the slow-sample counts.
        ''' </summary>
        Friend Shared ReadOnly Property FrameBudget As New DRAVOLIOPerformanceBudget(DRAVOLIOPerformanceBudgetKind.Frame, "Rendered frame", 16.7, 24.0)
        Friend Shared ReadOnly Property MotionClockBudget As New DRAVOLIOPerformanceBudget(DRAVOLIOPerformanceBudgetKind.MotionClock, "Motion frame clock advance", 1.25, 2.5)
        Friend Shared ReadOnly Property RenderStageBudget As New DRAVOLIOPerformanceBudget(DRAVOLIOPerformanceBudgetKind.RenderStage, "Render stage", 1.5, 3.0)
        Friend Shared ReadOnly Property SchedulerBudget As New DRAVOLIOPerformanceBudget(DRAVOLIOPerformanceBudgetKind.Scheduler, "Frame scheduler turn", 0.35, 1.0)
        Friend Shared ReadOnly Property AsyncLoadBudget As New DRAVOLIOPerformanceBudget(DRAVOLIOPerformanceBudgetKind.AsyncLoad, "Async load completion", 50.0, 120.0)
        Friend Shared ReadOnly Property ConsumerPressureBudget As New DRAVOLIOPerformanceBudget(DRAVOLIOPerformanceBudgetKind.ConsumerPressure, "Runtime consumer pressure", 0.15, 0.5)

        ''' <summary>
        ''' Returns a raw Stopwatch tick value to pass later to ElapsedMs; it is measured in
        ''' Stopwatch ticks, not DateTime ticks.
        ''' </summary>
        Friend Shared Function Timestamp() As Long
            Return Stopwatch.GetTimestamp()
        End Function

        Friend Shared Function ElapsedMs(startTick As Long) As Double
            ' A start of zero or below is treated as never started and yields 0, rather than a
            ' duration measured from tick zero.
            If startTick <= 0 Then
                Return 0.0
            End If

            ' The tick difference is scaled by Stopwatch.Frequency; for example, with a frequency
            ' of 10,000,000 and 167,000 elapsed ticks, 167,000 * 1000 / 10,000,000 = 16.7 ms.
            Return (Stopwatch.GetTimestamp() - startTick) * 1000.0 / Stopwatch.Frequency
        End Function

        Friend Shared Sub RecordFrameStarted(widthPx As Integer, heightPx As Integer)
            ' Only the start count and frame size are recorded here; the duration arrives later
            ' through RecordFrameCompleted, so starts minus completions gives frames begun but not
            ' yet reported complete.
            Interlocked.Increment(_FrameStarts)
            Interlocked.Exchange(_LastFrameWidthPx, Math.Max(0, widthPx))
            Interlocked.Exchange(_LastFrameHeightPx, Math.Max(0, heightPx))
        End Sub

        Friend Shared Sub RecordFrameCompleted(widthPx As Integer, heightPx As Integer, elapsedMs As Double)
            ' Negative durations are clamped to zero before they are stored and before the
            ' slow-frame check.
            Dim safeElapsed As Double = Math.Max(0.0, elapsedMs)
            Interlocked.Increment(_FrameCompletions)
            Interlocked.Exchange(_LastFrameWidthPx, Math.Max(0, widthPx))
            Interlocked.Exchange(_LastFrameHeightPx, Math.Max(0, heightPx))
            Interlocked.Exchange(_LastFrameElapsedMicro, ToMicroseconds(safeElapsed))

            ' The comparison is inclusive, so a duration exactly equal to the frame budget's
            ' WarningMs already counts as a slow frame.
            If safeElapsed >= FrameBudget.WarningMs Then
                Interlocked.Increment(_SlowFrames)
            End If
        End Sub

        Friend Shared Sub RecordInvalidateRequest(isImmediateInteraction As Boolean)
            ' Every request counts toward the total, and immediate interaction requests are
            ' counted a second time in their own subset.
            Interlocked.Increment(_InvalidateRequests)

            If isImmediateInteraction Then
                Interlocked.Increment(_ImmediateInvalidateRequests)
            End If
        End Sub

        Friend Shared Sub RecordCoalescedInvalidateRequest()
            Interlocked.Increment(_CoalescedInvalidateRequests)
        End Sub

        Friend Shared Sub RecordSurfaceInvalidate()
            Interlocked.Increment(_SurfaceInvalidates)
        End Sub

        Friend Shared Sub RecordSchedulerDispatcherPost()
            Interlocked.Increment(_SchedulerDispatcherPosts)
        End Sub

        ''' <summary>
        ''' Raises both the scheduler-specific counter and the shared coalesced total, so also
        ''' calling RecordCoalescedInvalidateRequest for the same event would count it twice in the
        ''' total.
        ''' </summary>
        Friend Shared Sub RecordSchedulerCoalescedSurfacePending()
            Interlocked.Increment(_SchedulerSurfacePendingCoalesces)
            Interlocked.Increment(_CoalescedInvalidateRequests)
        End Sub

        ''' <summary>
        ''' Same double counting as the surface-pending case: both the paint-time counter and the
        ''' shared coalesced total rise.
        ''' </summary>
        Friend Shared Sub RecordSchedulerCoalescedDuringPaint()
            Interlocked.Increment(_SchedulerPaintPendingCoalesces)
            Interlocked.Increment(_CoalescedInvalidateRequests)
        End Sub

        Friend Shared Sub RecordSchedulerPaintCompleted()
            Interlocked.Increment(_SchedulerPaintCompletions)
        End Sub

        ''' <summary>
        ''' Skipped and executed native control syncs are kept as separate counters; together they
        ''' give the number of sync decisions reported.
        ''' </summary>
        Friend Shared Sub RecordNativeControlSyncSkipped()
            Interlocked.Increment(_NativeControlSyncSkipped)
        End Sub

        Friend Shared Sub RecordNativeControlSyncExecuted()
            Interlocked.Increment(_NativeControlSyncExecuted)
        End Sub

        Friend Shared Sub RecordRenderStage(stageName As String, elapsedMs As Double)
            ' Clamped like frame durations. The sample count, elapsed time and name update on
            ' every call, while the slow count rises only when the stage reaches the render stage
            ' budget's WarningMs.
            Dim safeElapsed As Double = Math.Max(0.0, elapsedMs)
            Interlocked.Increment(_RenderStageSamples)
            Interlocked.Exchange(_LastRenderStageElapsedMicro, ToMicroseconds(safeElapsed))
            ' A null stage name is stored as an empty string, so the snapshot never carries
            ' Nothing.
            _LastRenderStageName = If(stageName, String.Empty)

            If safeElapsed >= RenderStageBudget.WarningMs Then
                Interlocked.Increment(_SlowRenderStages)
            End If
        End Sub

        Friend Shared Sub RecordCacheHit(kind As DRAVOLIOPerformanceCacheKind)
            ' The total rises for every kind, including kinds that have no case below.
            Interlocked.Increment(_CacheHits)

            Select Case kind
                Case DRAVOLIOPerformanceCacheKind.TopBarStatic
                    Interlocked.Increment(_TopBarStaticCacheHits)
                Case DRAVOLIOPerformanceCacheKind.IconResolver
                    Interlocked.Increment(_IconResolverCacheHits)
                Case DRAVOLIOPerformanceCacheKind.VirtualizationMeasurement
                    Interlocked.Increment(_VirtualizationMeasurementCacheHits)
                ' Column viewport and summary caches share one data grid counter, so the snapshot
                ' cannot tell them apart.
                Case DRAVOLIOPerformanceCacheKind.DataGridColumnViewport, DRAVOLIOPerformanceCacheKind.DataGridSummary
                    Interlocked.Increment(_DataGridCacheHits)
                Case DRAVOLIOPerformanceCacheKind.TextInputLayout
                    Interlocked.Increment(_TextInputLayoutCacheHits)
            End Select
        End Sub

        Friend Shared Sub RecordCacheMiss(kind As DRAVOLIOPerformanceCacheKind)
            ' Mirrors RecordCacheHit: the total always rises, and a per-kind counter rises only
            ' for the listed kinds.
            Interlocked.Increment(_CacheMisses)

            Select Case kind
                Case DRAVOLIOPerformanceCacheKind.TopBarStatic
                    Interlocked.Increment(_TopBarStaticCacheMisses)
                Case DRAVOLIOPerformanceCacheKind.IconResolver
                    Interlocked.Increment(_IconResolverCacheMisses)
                Case DRAVOLIOPerformanceCacheKind.VirtualizationMeasurement
                    Interlocked.Increment(_VirtualizationMeasurementCacheMisses)
                Case DRAVOLIOPerformanceCacheKind.DataGridColumnViewport, DRAVOLIOPerformanceCacheKind.DataGridSummary
                    Interlocked.Increment(_DataGridCacheMisses)
                Case DRAVOLIOPerformanceCacheKind.TextInputLayout
                    Interlocked.Increment(_TextInputLayoutCacheMisses)
            End Select
        End Sub

        Friend Shared Sub RecordCacheInvalidated(kind As DRAVOLIOPerformanceCacheKind)
            ' Invalidations are kept only as a single total across all cache kinds.
            Interlocked.Increment(_CacheInvalidations)
        End Sub

        Friend Shared Sub RecordVirtualizationMeasurementWritten(measurementCount As Integer, measurementRevision As Integer)
            ' Measurement count and revision are last-writer-wins values, shared with the
            ' invalidation, prefix rebuild and snapshot records; negative inputs are stored as
            ' zero.
            Interlocked.Increment(_VirtualizationMeasurementWrites)
            Interlocked.Exchange(_LastVirtualizationMeasurementCount, Math.Max(0, measurementCount))
            Interlocked.Exchange(_LastVirtualizationMeasurementRevision, Math.Max(0, measurementRevision))
        End Sub

        Friend Shared Sub RecordVirtualizationMeasurementInvalidated(measurementCount As Integer, measurementRevision As Integer)
            Interlocked.Increment(_VirtualizationMeasurementInvalidations)
            ' Also raises the overall cache invalidation total, so one measurement invalidation
            ' shows up in both counters.
            RecordCacheInvalidated(DRAVOLIOPerformanceCacheKind.VirtualizationMeasurement)
            Interlocked.Exchange(_LastVirtualizationMeasurementCount, Math.Max(0, measurementCount))
            Interlocked.Exchange(_LastVirtualizationMeasurementRevision, Math.Max(0, measurementRevision))
        End Sub

        Friend Shared Sub RecordVirtualizationPrefixRebuilt(measurementCount As Integer, measurementRevision As Integer)
            Interlocked.Increment(_VirtualizationPrefixRebuilds)
            Interlocked.Exchange(_LastVirtualizationMeasurementCount, Math.Max(0, measurementCount))
            Interlocked.Exchange(_LastVirtualizationMeasurementRevision, Math.Max(0, measurementRevision))
        End Sub

        Friend Shared Sub RecordVirtualizationSnapshot(itemCount As Integer, realizedCount As Integer, measurementCount As Integer, measurementRevision As Integer, createdLeaseCount As Integer, reusedLeaseCount As Integer)
            ' First recorded as a virtualization consumer state refresh. This raises
            ' _ConsumerStateRefreshes, _ConsumerPressureEvents and _VirtualizationConsumerEvents,
            ' and sets the last operation to Virtualization.PlanSnapshot.
            RecordConsumerStateRefresh(DRAVOLIOPerformanceConsumerKind.VirtualizationConsumer, "Virtualization.PlanSnapshot")
            ' Next, every plan figure is replaced, each clamped at zero; for example, an item
            ' count of -3 is stored as 0.
            Interlocked.Increment(_VirtualizationPlanUpdates)
            Interlocked.Exchange(_LastVirtualizationItemCount, Math.Max(0, itemCount))
            Interlocked.Exchange(_LastVirtualizationRealizedCount, Math.Max(0, realizedCount))
            Interlocked.Exchange(_LastVirtualizationMeasurementCount, Math.Max(0, measurementCount))
            Interlocked.Exchange(_LastVirtualizationMeasurementRevision, Math.Max(0, measurementRevision))
            Interlocked.Exchange(_LastVirtualizationCreatedLeaseCount, Math.Max(0, createdLeaseCount))
            Interlocked.Exchange(_LastVirtualizationReusedLeaseCount, Math.Max(0, reusedLeaseCount))
        End Sub

        Friend Shared Sub RecordAsyncLoadStarted()
            ' Async load outcomes are counted apart from starts, and nothing here pairs a
            ' completion, cancellation or failure with its start.
            Interlocked.Increment(_AsyncLoadStarts)
        End Sub

        Friend Shared Sub RecordAsyncLoadCompleted()
            Interlocked.Increment(_AsyncLoadCompletions)
        End Sub

        Friend Shared Sub RecordAsyncLoadCancelled()
            Interlocked.Increment(_AsyncLoadCancellations)
        End Sub

        Friend Shared Sub RecordAsyncLoadFailed()
            Interlocked.Increment(_AsyncLoadFailures)
        End Sub

        Friend Shared Sub RecordMotionFrameClockAdvance(activeConsumerCount As Integer, elapsedMs As Double)
            ' Only the consumer count is clamped; elapsedMs is compared and forwarded exactly as
            ' given.
            Dim safeCount As Integer = Math.Max(0, activeConsumerCount)
            ' Each advance is also recorded as a motion consumer render refresh, so it raises the
            ' render refresh, pressure and motion group counters as well.
            RecordConsumerRenderRefresh(DRAVOLIOPerformanceConsumerKind.MotionConsumer, "Motion.FrameClockAdvance")
            Interlocked.Increment(_MotionClockAdvances)
            Interlocked.Exchange(_ActiveMotionConsumers, safeCount)

            ' Inclusive comparison against the motion clock budget's WarningMs.
            If elapsedMs >= MotionClockBudget.WarningMs Then
                Interlocked.Increment(_MotionClockSlowAdvances)
            End If

            ' After the local counters are updated, the clamped count and the raw elapsed time are
            ' forwarded to the frame diagnostics recorder.
            DRAVOLIOFrameDiagnostics.RecordMotionFramePressure(safeCount, elapsedMs)
        End Sub

        Friend Shared Sub RecordMotionTimelineRunnerStarted()
            ' Runner starts and completions are independent counters; their difference gives
            ' runners started without a matching completion record.
            Interlocked.Increment(_MotionTimelineRunnerStarts)
        End Sub

        Friend Shared Sub RecordMotionTimelineRunnerCompleted()
            Interlocked.Increment(_MotionTimelineRunnerCompletions)
        End Sub

        Friend Shared Sub RecordConsumerInvalidation(kind As DRAVOLIOPerformanceConsumerKind, Optional operation As String = Nothing)
            ' Each typed consumer method raises its own counter and then calls RecordConsumerCore;
            ' for example, one input plus one layout refresh leaves _ConsumerPressureEvents at 2
            ' and each of the two typed counters at 1.
            Interlocked.Increment(_ConsumerInvalidationRequests)
            RecordConsumerCore(kind, operation)
        End Sub

        Friend Shared Sub RecordConsumerInput(kind As DRAVOLIOPerformanceConsumerKind, Optional operation As String = Nothing)
            Interlocked.Increment(_ConsumerInputEvents)
            RecordConsumerCore(kind, operation)
        End Sub

        Friend Shared Sub RecordConsumerStateRefresh(kind As DRAVOLIOPerformanceConsumerKind, Optional operation As String = Nothing)
            Interlocked.Increment(_ConsumerStateRefreshes)
            RecordConsumerCore(kind, operation)
        End Sub

        Friend Shared Sub RecordConsumerLayoutRefresh(kind As DRAVOLIOPerformanceConsumerKind, Optional operation As String = Nothing)
            Interlocked.Increment(_ConsumerLayoutRefreshes)
            RecordConsumerCore(kind, operation)
        End Sub

        Friend Shared Sub RecordConsumerRenderRefresh(kind As DRAVOLIOPerformanceConsumerKind, Optional operation As String = Nothing)
            Interlocked.Increment(_ConsumerRenderRefreshes)
            RecordConsumerCore(kind, operation)
        End Sub

        Friend Shared Sub RecordConsumerPressure(kind As DRAVOLIOPerformanceConsumerKind, Optional operation As String = Nothing)
            ' Goes straight to RecordConsumerCore, so it raises only the pressure total, the
            ' last-consumer fields and the group counter, with no typed counter.
            RecordConsumerCore(kind, operation)
        End Sub

        Private Shared Sub RecordConsumerCore(kind As DRAVOLIOPerformanceConsumerKind, operation As String)
            ' Every consumer record reaches this point, which is why the pressure total counts all
            ' of them.
            Interlocked.Increment(_ConsumerPressureEvents)
            Interlocked.Exchange(_LastConsumerKind, CInt(kind))
            ' The last kind and operation are overwritten on every call, and a Nothing operation
            ' is stored as an empty string.
            _LastConsumerOperation = If(operation, String.Empty)

            ' Maps each kind onto one group counter; an IconResolver consumer counts in the file
            ' system group, and a kind with no case reaches only the totals above.
            Select Case kind
                Case DRAVOLIOPerformanceConsumerKind.ScrollAdapter, DRAVOLIOPerformanceConsumerKind.ScrollRepeatClock
                    Interlocked.Increment(_ScrollConsumerEvents)
                Case DRAVOLIOPerformanceConsumerKind.ComboBox, DRAVOLIOPerformanceConsumerKind.DropDownMenu, DRAVOLIOPerformanceConsumerKind.DropDownList, DRAVOLIOPerformanceConsumerKind.ContextMenu
                    Interlocked.Increment(_DropDownConsumerEvents)
                Case DRAVOLIOPerformanceConsumerKind.ListBox, DRAVOLIOPerformanceConsumerKind.ListView, DRAVOLIOPerformanceConsumerKind.TreeView
                    Interlocked.Increment(_ListConsumerEvents)
                Case DRAVOLIOPerformanceConsumerKind.TileBox
                    Interlocked.Increment(_TileConsumerEvents)
                Case DRAVOLIOPerformanceConsumerKind.DataGrid, DRAVOLIOPerformanceConsumerKind.DataView
                    Interlocked.Increment(_DataGridConsumerEvents)
                Case DRAVOLIOPerformanceConsumerKind.TextInput
                    Interlocked.Increment(_TextInputConsumerEvents)
                Case DRAVOLIOPerformanceConsumerKind.TopBar
                    Interlocked.Increment(_TopBarConsumerEvents)
                Case DRAVOLIOPerformanceConsumerKind.FloatRuntime, DRAVOLIOPerformanceConsumerKind.OverlayContent
                    Interlocked.Increment(_FloatRuntimeConsumerEvents)
                Case DRAVOLIOPerformanceConsumerKind.FilePicker, DRAVOLIOPerformanceConsumerKind.FileExplorer, DRAVOLIOPerformanceConsumerKind.IconResolver
                    Interlocked.Increment(_FileSystemConsumerEvents)
                Case DRAVOLIOPerformanceConsumerKind.MotionConsumer
                    Interlocked.Increment(_MotionConsumerEvents)
                Case DRAVOLIOPerformanceConsumerKind.VirtualizationConsumer
                    Interlocked.Increment(_VirtualizationConsumerEvents)
            End Select
        End Sub

        ''' <summary>
        ''' Each field is read separately, so the snapshot is not one instant. For example, a frame
        ''' that starts and completes between the _FrameStarts read and the _FrameCompletions read
        ''' can leave completions one higher than starts.
        ''' </summary>
        Friend Shared Function CreateSnapshot() As DRAVOLIOPerformanceSnapshot
            ' Arguments are positional, so their order must match the snapshot constructor's
            ' parameters exactly. Integer fields are read with CompareExchange(field, 0, 0), which
            ' only swaps a 0 for a 0 and so returns the current value atomically without changing
            ' it.
            Return New DRAVOLIOPerformanceSnapshot(
                Interlocked.Read(_FrameStarts),
                Interlocked.Read(_FrameCompletions),
                Interlocked.Read(_SlowFrames),
                FromMicroseconds(Interlocked.Read(_LastFrameElapsedMicro)),
                Interlocked.CompareExchange(_LastFrameWidthPx, 0, 0),
                Interlocked.CompareExchange(_LastFrameHeightPx, 0, 0),
                Interlocked.Read(_InvalidateRequests),
                Interlocked.Read(_ImmediateInvalidateRequests),
                Interlocked.Read(_CoalescedInvalidateRequests),
                Interlocked.Read(_SurfaceInvalidates),
                Interlocked.Read(_SchedulerDispatcherPosts),
                Interlocked.Read(_SchedulerSurfacePendingCoalesces),
                Interlocked.Read(_SchedulerPaintPendingCoalesces),
                Interlocked.Read(_SchedulerPaintCompletions),
                Interlocked.Read(_NativeControlSyncSkipped),
                Interlocked.Read(_NativeControlSyncExecuted),
                Interlocked.Read(_RenderStageSamples),
                Interlocked.Read(_SlowRenderStages),
                _LastRenderStageName,
                FromMicroseconds(Interlocked.Read(_LastRenderStageElapsedMicro)),
                Interlocked.Read(_CacheHits),
                Interlocked.Read(_CacheMisses),
                Interlocked.Read(_CacheInvalidations),
                Interlocked.Read(_TopBarStaticCacheHits),
                Interlocked.Read(_TopBarStaticCacheMisses),
                Interlocked.Read(_IconResolverCacheHits),
                Interlocked.Read(_IconResolverCacheMisses),
                Interlocked.Read(_VirtualizationMeasurementCacheHits),
                Interlocked.Read(_VirtualizationMeasurementCacheMisses),
                Interlocked.Read(_DataGridCacheHits),
                Interlocked.Read(_DataGridCacheMisses),
                Interlocked.Read(_TextInputLayoutCacheHits),
                Interlocked.Read(_TextInputLayoutCacheMisses),
                Interlocked.Read(_VirtualizationPlanUpdates),
                Interlocked.Read(_VirtualizationMeasurementWrites),
                Interlocked.Read(_VirtualizationMeasurementInvalidations),
                Interlocked.Read(_VirtualizationPrefixRebuilds),
                Interlocked.CompareExchange(_LastVirtualizationItemCount, 0, 0),
                Interlocked.CompareExchange(_LastVirtualizationRealizedCount, 0, 0),
                Interlocked.CompareExchange(_LastVirtualizationMeasurementCount, 0, 0),
                Interlocked.CompareExchange(_LastVirtualizationMeasurementRevision, 0, 0),
                Interlocked.CompareExchange(_LastVirtualizationCreatedLeaseCount, 0, 0),
                Interlocked.CompareExchange(_LastVirtualizationReusedLeaseCount, 0, 0),
                Interlocked.Read(_AsyncLoadStarts),
                Interlocked.Read(_AsyncLoadCompletions),
                Interlocked.Read(_AsyncLoadCancellations),
                Interlocked.Read(_AsyncLoadFailures),
                Interlocked.Read(_MotionClockAdvances),
                Interlocked.Read(_MotionClockSlowAdvances),
                Interlocked.CompareExchange(_ActiveMotionConsumers, 0, 0),
                Interlocked.Read(_MotionTimelineRunnerStarts),
                Interlocked.Read(_MotionTimelineRunnerCompletions),
                Interlocked.Read(_ConsumerPressureEvents),
                Interlocked.Read(_ConsumerInvalidationRequests),
                Interlocked.Read(_ConsumerInputEvents),
                Interlocked.Read(_ConsumerStateRefreshes),
                Interlocked.Read(_ConsumerLayoutRefreshes),
                Interlocked.Read(_ConsumerRenderRefreshes),
                Interlocked.Read(_ScrollConsumerEvents),
                Interlocked.Read(_DropDownConsumerEvents),
                Interlocked.Read(_ListConsumerEvents),
                Interlocked.Read(_TileConsumerEvents),
                Interlocked.Read(_DataGridConsumerEvents),
                Interlocked.Read(_TextInputConsumerEvents),
                Interlocked.Read(_TopBarConsumerEvents),
                Interlocked.Read(_FloatRuntimeConsumerEvents),
                Interlocked.Read(_FileSystemConsumerEvents),
                Interlocked.Read(_MotionConsumerEvents),
                Interlocked.Read(_VirtualizationConsumerEvents),
                Interlocked.CompareExchange(_LastConsumerKind, 0, 0),
                _LastConsumerOperation)
        End Function

        Private Shared Function ToMicroseconds(elapsedMs As Double) As Long
            ' Input of zero or below maps to 0 microseconds.
            If elapsedMs <= 0.0 Then Return 0
            ' Values too large to fit in a Long once scaled saturate at Long.MaxValue instead of
            ' overflowing CLng.
            If elapsedMs >= Long.MaxValue / 1000.0 Then Return Long.MaxValue
            ' CLng rounds to the nearest whole microsecond, with ties going to even; for example,
            ' 16.7 ms becomes 16700 and 0.0004 ms becomes 0.
            Return CLng(elapsedMs * 1000.0)
        End Function

        Private Shared Function FromMicroseconds(value As Long) As Double
            ' A stored value of zero or below reads as 0 ms; otherwise the value is divided back,
            ' so 16700 returns 16.7.
            If value <= 0 Then Return 0.0
            Return value / 1000.0
        End Function
    End Class
End Namespace
