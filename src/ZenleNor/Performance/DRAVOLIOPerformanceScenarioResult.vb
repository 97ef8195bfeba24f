' Turns two cumulative performance snapshots into per-scenario counts and packages those counts
' with a budget, a verdict and a message. The snapshot class subtracts each "before" counter from
' its "after" counter and clamps the result to zero when the counter did not grow. The
' last-consumer fields are instead copied from the "after" snapshot. The result class stores its
' budget, snapshot and verdict exactly as supplied and does not compute the verdict itself. Its
' Passed, HasWarning and Failed properties each test the stored verdict against a single enum
' value.
Option Strict On
Option Explicit On

Namespace ZenleNor.Performance

    ''' <summary>
    ''' Immutable record of how much each counter changed during one scenario run; all values are
    ''' set in the constructor.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceScenarioSnapshot

        ''' <summary>
        ''' Both snapshots are required, and a null name becomes empty. Every Long property is the
        ''' after value minus the before value, computed through Delta, so none of them is ever
        ''' negative.
        ''' </summary>
        Friend Sub New(kind As DRAVOLIOPerformanceScenarioKind, name As String,
                       beforeSnapshot As DRAVOLIOPerformanceSnapshot, afterSnapshot As DRAVOLIOPerformanceSnapshot)
            ' Both null checks run before any field is assigned, so a partly filled instance is
            ' never produced.
            If beforeSnapshot Is Nothing Then Throw New ArgumentNullException(NameOf(beforeSnapshot))
            If afterSnapshot Is Nothing Then Throw New ArgumentNullException(NameOf(afterSnapshot))

            _Kind = kind
            _Name = If(name, String.Empty)
            ' For example, 120 frame starts before and 135 after give FrameStarts = 15.
            _FrameStarts = Delta(afterSnapshot.FrameStarts, beforeSnapshot.FrameStarts)
            _FrameCompletions = Delta(afterSnapshot.FrameCompletions, beforeSnapshot.FrameCompletions)
            _SlowFrames = Delta(afterSnapshot.SlowFrames, beforeSnapshot.SlowFrames)
            ' The source counters are named InvalidateRequests on the snapshot, while the delta is
            ' stored as InvalidationRequests; the same renaming applies to the immediate and
            ' coalesced counts below.
            _InvalidationRequests = Delta(afterSnapshot.InvalidateRequests, beforeSnapshot.InvalidateRequests)
            _ImmediateInvalidationRequests = Delta(
                afterSnapshot.ImmediateInvalidateRequests,
                beforeSnapshot.ImmediateInvalidateRequests)
            _CoalescedInvalidationRequests = Delta(
                afterSnapshot.CoalescedInvalidateRequests,
                beforeSnapshot.CoalescedInvalidateRequests)
            _SurfaceInvalidates = Delta(afterSnapshot.SurfaceInvalidates, beforeSnapshot.SurfaceInvalidates)
            _SchedulerDispatcherPosts = Delta(
                afterSnapshot.SchedulerDispatcherPosts,
                beforeSnapshot.SchedulerDispatcherPosts)
            _SchedulerPaintCompletions = Delta(
                afterSnapshot.SchedulerPaintCompletions,
                beforeSnapshot.SchedulerPaintCompletions)
            _RenderStageSamples = Delta(afterSnapshot.RenderStageSamples, beforeSnapshot.RenderStageSamples)
            _SlowRenderStages = Delta(afterSnapshot.SlowRenderStages, beforeSnapshot.SlowRenderStages)
            _CacheHits = Delta(afterSnapshot.CacheHits, beforeSnapshot.CacheHits)
            ' CacheMisses is the delta that budgets compare against WarningCacheMisses and
            ' MaximumCacheMisses.
            _CacheMisses = Delta(afterSnapshot.CacheMisses, beforeSnapshot.CacheMisses)
            _CacheInvalidations = Delta(afterSnapshot.CacheInvalidations, beforeSnapshot.CacheInvalidations)
            _VirtualizationPlanUpdates = Delta(
                afterSnapshot.VirtualizationPlanUpdates,
                beforeSnapshot.VirtualizationPlanUpdates)
            _AsyncLoadStarts = Delta(afterSnapshot.AsyncLoadStarts, beforeSnapshot.AsyncLoadStarts)
            _AsyncLoadFinishes = Delta(afterSnapshot.AsyncLoadFinishes, beforeSnapshot.AsyncLoadFinishes)
            _AsyncLoadFailures = Delta(afterSnapshot.AsyncLoadFailures, beforeSnapshot.AsyncLoadFailures)
            _MotionClockAdvances = Delta(afterSnapshot.MotionClockAdvances, beforeSnapshot.MotionClockAdvances)
            _MotionClockSlowAdvances = Delta(
                afterSnapshot.MotionClockSlowAdvances,
                beforeSnapshot.MotionClockSlowAdvances)
            ' ConsumerPressureEvents is the delta paired with the budget's consumer pressure
            ' limits.
            _ConsumerPressureEvents = Delta(
                afterSnapshot.ConsumerPressureEvents,
                beforeSnapshot.ConsumerPressureEvents)
            _ConsumerInvalidationRequests = Delta(
                afterSnapshot.ConsumerInvalidationRequests,
                beforeSnapshot.ConsumerInvalidationRequests)
            _ConsumerInputEvents = Delta(afterSnapshot.ConsumerInputEvents, beforeSnapshot.ConsumerInputEvents)
            _ConsumerStateRefreshes = Delta(
                afterSnapshot.ConsumerStateRefreshes,
                beforeSnapshot.ConsumerStateRefreshes)
            _ConsumerLayoutRefreshes = Delta(
                afterSnapshot.ConsumerLayoutRefreshes,
                beforeSnapshot.ConsumerLayoutRefreshes)
            _ConsumerRenderRefreshes = Delta(
                afterSnapshot.ConsumerRenderRefreshes,
                beforeSnapshot.ConsumerRenderRefreshes)
            _ScrollConsumerEvents = Delta(afterSnapshot.ScrollConsumerEvents, beforeSnapshot.ScrollConsumerEvents)
            _DropDownConsumerEvents = Delta(
                afterSnapshot.DropDownConsumerEvents,
                beforeSnapshot.DropDownConsumerEvents)
            _ListConsumerEvents = Delta(afterSnapshot.ListConsumerEvents, beforeSnapshot.ListConsumerEvents)
            _TileConsumerEvents = Delta(afterSnapshot.TileConsumerEvents, beforeSnapshot.TileConsumerEvents)
            _DataGridConsumerEvents = Delta(
                afterSnapshot.DataGridConsumerEvents,
                beforeSnapshot.DataGridConsumerEvents)
            _TextInputConsumerEvents = Delta(
                afterSnapshot.TextInputConsumerEvents,
                beforeSnapshot.TextInputConsumerEvents)
            _TopBarConsumerEvents = Delta(
                afterSnapshot.TopBarConsumerEvents,
                beforeSnapshot.TopBarConsumerEvents)
            _FloatRuntimeConsumerEvents = Delta(
                afterSnapshot.FloatRuntimeConsumerEvents,
                beforeSnapshot.FloatRuntimeConsumerEvents)
            _FileSystemConsumerEvents = Delta(
                afterSnapshot.FileSystemConsumerEvents,
                beforeSnapshot.FileSystemConsumerEvents)
            _MotionConsumerEvents = Delta(
                afterSnapshot.MotionConsumerEvents,
                beforeSnapshot.MotionConsumerEvents)
            _VirtualizationConsumerEvents = Delta(
                afterSnapshot.VirtualizationConsumerEvents,
                beforeSnapshot.VirtualizationConsumerEvents)
            ' These two are not deltas. They reflect the state at the "after" snapshot, whatever
            ' the "before" snapshot held.
            _LastConsumerKind = afterSnapshot.LastConsumerKind
            _LastConsumerOperation = afterSnapshot.LastConsumerOperation
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOPerformanceScenarioKind

        Friend ReadOnly Property Name As String

        Friend ReadOnly Property FrameStarts As Long

        Friend ReadOnly Property FrameCompletions As Long

        Friend ReadOnly Property SlowFrames As Long

        Friend ReadOnly Property InvalidationRequests As Long

        Friend ReadOnly Property ImmediateInvalidationRequests As Long

        Friend ReadOnly Property CoalescedInvalidationRequests As Long

        Friend ReadOnly Property SurfaceInvalidates As Long

        Friend ReadOnly Property SchedulerDispatcherPosts As Long

        Friend ReadOnly Property SchedulerPaintCompletions As Long

        Friend ReadOnly Property RenderStageSamples As Long

        Friend ReadOnly Property SlowRenderStages As Long

        Friend ReadOnly Property CacheHits As Long

        Friend ReadOnly Property CacheMisses As Long

        Friend ReadOnly Property CacheInvalidations As Long

        Friend ReadOnly Property VirtualizationPlanUpdates As Long

        Friend ReadOnly Property AsyncLoadStarts As Long

        Friend ReadOnly Property AsyncLoadFinishes As Long

        Friend ReadOnly Property AsyncLoadFailures As Long

        Friend ReadOnly Property MotionClockAdvances As Long

        Friend ReadOnly Property MotionClockSlowAdvances As Long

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

        Friend ReadOnly Property LastConsumerKind As DRAVOLIOPerformanceConsumerKind

        Friend ReadOnly Property LastConsumerOperation As String

        ''' <summary>
        ''' Returns zero whenever after is not greater than before. For example, after 5 and before
        ''' 9 give 0 rather than -4, and equal values give 0, so swapped or reset counters never
        ''' yield negative counts.
        ''' </summary>
        Private Shared Function Delta(afterValue As Long, beforeValue As Long) As Long
            Return If(afterValue <= beforeValue, 0, afterValue - beforeValue)
        End Function

    End Class

    ''' <summary>
    ''' Bundles one scenario's budget, measured deltas, verdict and message for reporting.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceScenarioResult

        ''' <summary>
        ''' Budget and snapshot are required, while null name and message become empty. Kind and
        ''' name are stored as given and are not checked against the budget's or the snapshot's own
        ''' kind and name.
        ''' </summary>
        Friend Sub New(kind As DRAVOLIOPerformanceScenarioKind, name As String,
                       budget As DRAVOLIOPerformanceScenarioBudget, snapshot As DRAVOLIOPerformanceScenarioSnapshot,
                       verdict As DRAVOLIOPerformanceScenarioVerdict, message As String)
            If budget Is Nothing Then Throw New ArgumentNullException(NameOf(budget))
            If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))

            _Kind = kind
            _Name = If(name, String.Empty)
            ' Budget and snapshot are classes, so these fields share the caller's instances; both
            ' types are immutable, so sharing them cannot change this result.
            _Budget = budget
            _Snapshot = snapshot
            ' The verdict is accepted as passed in, with no check that it matches the snapshot
            ' counts against the budget.
            _Verdict = verdict
            _Message = If(message, String.Empty)
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOPerformanceScenarioKind

        Friend ReadOnly Property Name As String

        Friend ReadOnly Property Budget As DRAVOLIOPerformanceScenarioBudget

        Friend ReadOnly Property Snapshot As DRAVOLIOPerformanceScenarioSnapshot

        Friend ReadOnly Property Verdict As DRAVOLIOPerformanceScenarioVerdict

        Friend ReadOnly Property Message As String

        ''' <summary>
        ''' True only when the verdict is Pass.
        ''' </summary>
        Friend ReadOnly Property Passed As Boolean
            Get
                Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Pass
            End Get
        End Property

        ''' <summary>
        ''' True only when the verdict is Warning, so a Fail result reports HasWarning as False even
        ''' though it crossed at least the warning tier.
        ''' </summary>
        Friend ReadOnly Property HasWarning As Boolean
            Get
                Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Warning
            End Get
        End Property

        ''' <summary>
        ''' True only when the verdict is Fail. Any verdict value other than Pass, Warning or Fail
        ''' makes all three properties False.
        ''' </summary>
        Friend ReadOnly Property Failed As Boolean
            Get
                Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Fail
            End Get
        End Property

    End Class

End Namespace
