' Captures one fixed set of performance measurements covering frames, invalidation and scheduling,
' native control sync, render stages, caches, virtualization, async loads, motion and consumer
' events. Values enter only through the constructor. It floors every numeric argument at zero,
' turns null strings into empty strings and maps the raw consumer kind integer through
' NormalizeConsumerKind. Everything is then exposed through read-only properties, and two computed
' properties add selected counters together on each read. Dozens of neighbouring parameters share
' the Long type, so a call that swaps two arguments still compiles; callers must keep the exact
' positional order.
Namespace ZenleNor.Performance
''' <summary>
''' NotInheritable and Friend, so instances are built only inside this assembly and no subclass can
''' add state. Once an instance is constructed, no member shown here changes any of its values.
''' </summary>
Friend NotInheritable Class DRAVOLIOPerformanceSnapshot
    ''' <summary>
    ''' Counters arrive as Long, last-seen sizes and counts as Integer, and durations as Double
    ''' milliseconds. The consumer kind arrives as a plain Integer rather than the enum, so any raw
    ''' value can be passed and then normalized here. Each parameter is written to the backing field
    ''' of its matching auto-property, which is the only way a ReadOnly auto-property can be
    ''' assigned.
    ''' </summary>
    Friend Sub New(frameStarts As Long, frameCompletions As Long, slowFrames As Long,
                   lastFrameElapsedMs As Double, lastFrameWidthPx As Integer,
                   lastFrameHeightPx As Integer, invalidateRequests As Long,
                   immediateInvalidateRequests As Long, coalescedInvalidateRequests As Long,
                   surfaceInvalidates As Long, schedulerDispatcherPosts As Long,
                   schedulerSurfacePendingCoalesces As Long, schedulerPaintPendingCoalesces As Long,
                   schedulerPaintCompletions As Long, nativeControlSyncSkipped As Long,
                   nativeControlSyncExecuted As Long, renderStageSamples As Long,
                   slowRenderStages As Long, lastRenderStageName As String,
                   lastRenderStageElapsedMs As Double, cacheHits As Long,
                   cacheMisses As Long, cacheInvalidations As Long,
                   topBarStaticCacheHits As Long, topBarStaticCacheMisses As Long,
                   iconResolverCacheHits As Long, iconResolverCacheMisses As Long,
                   virtualizationMeasurementCacheHits As Long, virtualizationMeasurementCacheMisses As Long,
                   dataGridCacheHits As Long, dataGridCacheMisses As Long,
                   textInputLayoutCacheHits As Long, textInputLayoutCacheMisses As Long,
                   virtualizationPlanUpdates As Long, virtualizationMeasurementWrites As Long,
                   virtualizationMeasurementInvalidations As Long, virtualizationPrefixRebuilds As Long,
                   lastVirtualizationItemCount As Integer, lastVirtualizationRealizedCount As Integer,
                   lastVirtualizationMeasurementCount As Integer, lastVirtualizationMeasurementRevision As Integer,
                   lastVirtualizationCreatedLeaseCount As Integer, lastVirtualizationReusedLeaseCount As Integer,
                   asyncLoadStarts As Long, asyncLoadCompletions As Long,
                   asyncLoadCancellations As Long, asyncLoadFailures As Long,
                   motionClockAdvances As Long, motionClockSlowAdvances As Long,
                   activeMotionConsumers As Integer, motionTimelineRunnerStarts As Long,
                   motionTimelineRunnerCompletions As Long, consumerPressureEvents As Long,
                   consumerInvalidationRequests As Long, consumerInputEvents As Long,
                   consumerStateRefreshes As Long, consumerLayoutRefreshes As Long,
                   consumerRenderRefreshes As Long,
                   scrollConsumerEvents As Long, dropDownConsumerEvents As Long,
                   listConsumerEvents As Long, tileConsumerEvents As Long,
                   dataGridConsumerEvents As Long, textInputConsumerEvents As Long,
                   topBarConsumerEvents As Long, floatRuntimeConsumerEvents As Long,
                   fileSystemConsumerEvents As Long, motionConsumerEvents As Long,
                   virtualizationConsumerEvents As Long, lastConsumerKindValue As Integer,
                   lastConsumerOperation As String)
        ' Each counter is clamped with Math.Max against zero. A negative input such as -3 is
        ' stored as 0, while 0 and positive values pass unchanged, so readers can rely on no
        ' counter property being negative.
        _FrameStarts = Math.Max(0L, frameStarts)
        _FrameCompletions = Math.Max(0L, frameCompletions)
        _SlowFrames = Math.Max(0L, slowFrames)
        ' The Double overload floors elapsed time at 0.0, so -1.5 becomes 0.0. A NaN input is not
        ' replaced, because Math.Max returns NaN when either argument is NaN.
        _LastFrameElapsedMs = Math.Max(0.0, lastFrameElapsedMs)
        ' Pixel dimensions use the Integer overload with a literal 0, which keeps the field as
        ' Integer; a reported width of -1 is stored as 0.
        _LastFrameWidthPx = Math.Max(0, lastFrameWidthPx)
        _LastFrameHeightPx = Math.Max(0, lastFrameHeightPx)
        _InvalidateRequests = Math.Max(0L, invalidateRequests)
        _ImmediateInvalidateRequests = Math.Max(0L, immediateInvalidateRequests)
        _CoalescedInvalidateRequests = Math.Max(0L, coalescedInvalidateRequests)
        _SurfaceInvalidates = Math.Max(0L, surfaceInvalidates)
        _SchedulerDispatcherPosts = Math.Max(0L, schedulerDispatcherPosts)
        _SchedulerSurfacePendingCoalesces = Math.Max(0L, schedulerSurfacePendingCoalesces)
        _SchedulerPaintPendingCoalesces = Math.Max(0L, schedulerPaintPendingCoalesces)
        _SchedulerPaintCompletions = Math.Max(0L, schedulerPaintCompletions)
        _NativeControlSyncSkipped = Math.Max(0L, nativeControlSyncSkipped)
        _NativeControlSyncExecuted = Math.Max(0L, nativeControlSyncExecuted)
        _RenderStageSamples = Math.Max(0L, renderStageSamples)
        _SlowRenderStages = Math.Max(0L, slowRenderStages)
        ' If returns the empty string when the argument is Nothing, so LastRenderStageName is
        ' never Nothing and can be used without a null check.
        _LastRenderStageName = If(lastRenderStageName, String.Empty)
        _LastRenderStageElapsedMs = Math.Max(0.0, lastRenderStageElapsedMs)
        _CacheHits = Math.Max(0L, cacheHits)
        _CacheMisses = Math.Max(0L, cacheMisses)
        _CacheInvalidations = Math.Max(0L, cacheInvalidations)
        _TopBarStaticCacheHits = Math.Max(0L, topBarStaticCacheHits)
        _TopBarStaticCacheMisses = Math.Max(0L, topBarStaticCacheMisses)
        _IconResolverCacheHits = Math.Max(0L, iconResolverCacheHits)
        _IconResolverCacheMisses = Math.Max(0L, iconResolverCacheMisses)
        _VirtualizationMeasurementCacheHits = Math.Max(0L, virtualizationMeasurementCacheHits)
        _VirtualizationMeasurementCacheMisses = Math.Max(0L, virtualizationMeasurementCacheMisses)
        _DataGridCacheHits = Math.Max(0L, dataGridCacheHits)
        _DataGridCacheMisses = Math.Max(0L, dataGridCacheMisses)
        _TextInputLayoutCacheHits = Math.Max(0L, textInputLayoutCacheHits)
        _TextInputLayoutCacheMisses = Math.Max(0L, textInputLayoutCacheMisses)
        _VirtualizationPlanUpdates = Math.Max(0L, virtualizationPlanUpdates)
        _VirtualizationMeasurementWrites = Math.Max(0L, virtualizationMeasurementWrites)
        _VirtualizationMeasurementInvalidations = Math.Max(0L, virtualizationMeasurementInvalidations)
        _VirtualizationPrefixRebuilds = Math.Max(0L, virtualizationPrefixRebuilds)
        ' These Integer values get the same zero floor as the Long counters, so the measurement
        ' revision, for example, can never be read back as negative.
        _LastVirtualizationItemCount = Math.Max(0, lastVirtualizationItemCount)
        _LastVirtualizationRealizedCount = Math.Max(0, lastVirtualizationRealizedCount)
        _LastVirtualizationMeasurementCount = Math.Max(0, lastVirtualizationMeasurementCount)
        _LastVirtualizationMeasurementRevision = Math.Max(0, lastVirtualizationMeasurementRevision)
        _LastVirtualizationCreatedLeaseCount = Math.Max(0, lastVirtualizationCreatedLeaseCount)
        _LastVirtualizationReusedLeaseCount = Math.Max(0, lastVirtualizationReusedLeaseCount)
        _AsyncLoadStarts = Math.Max(0L, asyncLoadStarts)
        _AsyncLoadCompletions = Math.Max(0L, asyncLoadCompletions)
        _AsyncLoadCancellations = Math.Max(0L, asyncLoadCancellations)
        _AsyncLoadFailures = Math.Max(0L, asyncLoadFailures)
        _MotionClockAdvances = Math.Max(0L, motionClockAdvances)
        _MotionClockSlowAdvances = Math.Max(0L, motionClockSlowAdvances)
        ' Unlike the Long counters around it, ActiveMotionConsumers is an Integer, and it is
        ' floored at zero in the same way.
        _ActiveMotionConsumers = Math.Max(0, activeMotionConsumers)
        _MotionTimelineRunnerStarts = Math.Max(0L, motionTimelineRunnerStarts)
        _MotionTimelineRunnerCompletions = Math.Max(0L, motionTimelineRunnerCompletions)
        _ConsumerPressureEvents = Math.Max(0L, consumerPressureEvents)
        _ConsumerInvalidationRequests = Math.Max(0L, consumerInvalidationRequests)
        _ConsumerInputEvents = Math.Max(0L, consumerInputEvents)
        _ConsumerStateRefreshes = Math.Max(0L, consumerStateRefreshes)
        _ConsumerLayoutRefreshes = Math.Max(0L, consumerLayoutRefreshes)
        _ConsumerRenderRefreshes = Math.Max(0L, consumerRenderRefreshes)
        _ScrollConsumerEvents = Math.Max(0L, scrollConsumerEvents)
        _DropDownConsumerEvents = Math.Max(0L, dropDownConsumerEvents)
        _ListConsumerEvents = Math.Max(0L, listConsumerEvents)
        _TileConsumerEvents = Math.Max(0L, tileConsumerEvents)
        _DataGridConsumerEvents = Math.Max(0L, dataGridConsumerEvents)
        _TextInputConsumerEvents = Math.Max(0L, textInputConsumerEvents)
        _TopBarConsumerEvents = Math.Max(0L, topBarConsumerEvents)
        _FloatRuntimeConsumerEvents = Math.Max(0L, floatRuntimeConsumerEvents)
        _FileSystemConsumerEvents = Math.Max(0L, fileSystemConsumerEvents)
        _MotionConsumerEvents = Math.Max(0L, motionConsumerEvents)
        _VirtualizationConsumerEvents = Math.Max(0L, virtualizationConsumerEvents)
        ' The kind is validated rather than cast directly, so LastConsumerKind always holds a
        ' named enum member. A value that matches a named member is kept as that member.
        _LastConsumerKind = NormalizeConsumerKind(lastConsumerKindValue)
        ' The operation text is stored as given, except that Nothing becomes an empty string; no
        ' trimming or length limit is applied.
        _LastConsumerOperation = If(lastConsumerOperation, String.Empty)
    End Sub

    ''' <summary>
    ''' These auto-properties have no setter. Their values are fixed by the constructor for the life
    ''' of the instance, so a snapshot reads the same from every place that holds it.
    ''' </summary>
    Friend ReadOnly Property FrameStarts As Long
    Friend ReadOnly Property FrameCompletions As Long
    Friend ReadOnly Property SlowFrames As Long
    ''' <summary>
    ''' Elapsed values are Double milliseconds, so fractions of a millisecond are kept exactly as
    ''' passed.
    ''' </summary>
    Friend ReadOnly Property LastFrameElapsedMs As Double
    Friend ReadOnly Property LastFrameWidthPx As Integer
    Friend ReadOnly Property LastFrameHeightPx As Integer
    Friend ReadOnly Property InvalidateRequests As Long
    Friend ReadOnly Property ImmediateInvalidateRequests As Long
    Friend ReadOnly Property CoalescedInvalidateRequests As Long
    Friend ReadOnly Property SurfaceInvalidates As Long
    Friend ReadOnly Property SchedulerDispatcherPosts As Long
    Friend ReadOnly Property SchedulerSurfacePendingCoalesces As Long
    Friend ReadOnly Property SchedulerPaintPendingCoalesces As Long
    Friend ReadOnly Property SchedulerPaintCompletions As Long
    Friend ReadOnly Property NativeControlSyncSkipped As Long
    Friend ReadOnly Property NativeControlSyncExecuted As Long
    Friend ReadOnly Property RenderStageSamples As Long
    Friend ReadOnly Property SlowRenderStages As Long
    Friend ReadOnly Property LastRenderStageName As String
    Friend ReadOnly Property LastRenderStageElapsedMs As Double
    Friend ReadOnly Property CacheHits As Long
    Friend ReadOnly Property CacheMisses As Long
    Friend ReadOnly Property CacheInvalidations As Long
    Friend ReadOnly Property TopBarStaticCacheHits As Long
    Friend ReadOnly Property TopBarStaticCacheMisses As Long
    Friend ReadOnly Property IconResolverCacheHits As Long
    Friend ReadOnly Property IconResolverCacheMisses As Long
    Friend ReadOnly Property VirtualizationMeasurementCacheHits As Long
    Friend ReadOnly Property VirtualizationMeasurementCacheMisses As Long
    Friend ReadOnly Property DataGridCacheHits As Long
    Friend ReadOnly Property DataGridCacheMisses As Long
    Friend ReadOnly Property TextInputLayoutCacheHits As Long
    Friend ReadOnly Property TextInputLayoutCacheMisses As Long
    Friend ReadOnly Property VirtualizationPlanUpdates As Long
    Friend ReadOnly Property VirtualizationMeasurementWrites As Long
    Friend ReadOnly Property VirtualizationMeasurementInvalidations As Long
    Friend ReadOnly Property VirtualizationPrefixRebuilds As Long
    Friend ReadOnly Property LastVirtualizationItemCount As Integer
    Friend ReadOnly Property LastVirtualizationRealizedCount As Integer
    Friend ReadOnly Property LastVirtualizationMeasurementCount As Integer
    Friend ReadOnly Property LastVirtualizationMeasurementRevision As Integer
    Friend ReadOnly Property LastVirtualizationCreatedLeaseCount As Integer
    Friend ReadOnly Property LastVirtualizationReusedLeaseCount As Integer
    Friend ReadOnly Property AsyncLoadStarts As Long
    Friend ReadOnly Property AsyncLoadCompletions As Long
    Friend ReadOnly Property AsyncLoadCancellations As Long
    Friend ReadOnly Property AsyncLoadFailures As Long
    Friend ReadOnly Property MotionClockAdvances As Long
    Friend ReadOnly Property MotionClockSlowAdvances As Long
    Friend ReadOnly Property ActiveMotionConsumers As Integer
    Friend ReadOnly Property MotionTimelineRunnerStarts As Long
    Friend ReadOnly Property MotionTimelineRunnerCompletions As Long
    Friend ReadOnly Property ConsumerPressureEvents As Long
    Friend ReadOnly Property ConsumerInvalidationRequests As Long
    Friend ReadOnly Property ConsumerInputEvents As Long
    Friend ReadOnly Property ConsumerStateRefreshes As Long
    Friend ReadOnly Property ConsumerLayoutRefreshes As Long
    Friend ReadOnly Property ConsumerRenderRefreshes As Long
    Friend ReadOnly Property ScrollConsumerEvents As Long
    Friend ReadOnly Property DropDownConsumerEvents As Long
    Friend ReadOnly Property ListConsumerEvents As Long
    Friend ReadOnly Property TileConsumerEvents As Long
    Friend ReadOnly Property DataGridConsumerEvents As Long
    Friend ReadOnly Property TextInputConsumerEvents As Long
    Friend ReadOnly Property TopBarConsumerEvents As Long
    Friend ReadOnly Property FloatRuntimeConsumerEvents As Long
    Friend ReadOnly Property FileSystemConsumerEvents As Long
    Friend ReadOnly Property MotionConsumerEvents As Long
    Friend ReadOnly Property VirtualizationConsumerEvents As Long
    ''' <summary>
    ''' Always a defined member of DRAVOLIOPerformanceConsumerKind, because the constructor routes
    ''' the raw integer through NormalizeConsumerKind.
    ''' </summary>
    Friend ReadOnly Property LastConsumerKind As DRAVOLIOPerformanceConsumerKind
    Friend ReadOnly Property LastConsumerOperation As String

    ''' <summary>
    ''' Computed on every read from the aggregate CacheHits and CacheMisses only; per-area counters
    ''' such as TopBarStaticCacheHits are not added in. With 30 hits and 10 misses it returns 40,
    ''' giving a hit ratio of 30 / 40 = 0.75. When both are 0 the result is 0, so a caller dividing
    ''' by it must check for zero first.
    ''' </summary>
    Friend ReadOnly Property CacheRequests As Long
        Get
            Return CacheHits + CacheMisses
        End Get
    End Property

    ''' <summary>
    ''' Adds the three ending outcomes of an async load: with 5 completions, 1 cancellation and 2
    ''' failures it returns 8. Comparing it with AsyncLoadStarts is left to the caller; nothing here
    ''' requires the sum to stay at or below the start count.
    ''' </summary>
    Friend ReadOnly Property AsyncLoadFinishes As Long
        Get
            Return AsyncLoadCompletions + AsyncLoadCancellations + AsyncLoadFailures
        End Get
    End Property

    ''' <summary>
    ''' Enum.IsDefined throws ArgumentException when the value's type differs from the enum's
    ''' underlying type, so this check only works while DRAVOLIOPerformanceConsumerKind keeps
    ''' Integer as its underlying type. Any value with no named member, such as -1 or an unnamed
    ''' combination of members, maps to Generic instead of being stored as an undefined enum value.
    ''' </summary>
    Private Shared Function NormalizeConsumerKind(value As Integer) As DRAVOLIOPerformanceConsumerKind
        ' The Integer is boxed into an Object for Enum.IsDefined, which compares it against the
        ' enum's named values. Only on a match is the same number cast to the enum.
        If [Enum].IsDefined(GetType(DRAVOLIOPerformanceConsumerKind), value) Then Return CType(value, DRAVOLIOPerformanceConsumerKind)
        ' Generic is the fallback for every value that matched no named member.
        Return DRAVOLIOPerformanceConsumerKind.Generic
    End Function
End Class
End Namespace
