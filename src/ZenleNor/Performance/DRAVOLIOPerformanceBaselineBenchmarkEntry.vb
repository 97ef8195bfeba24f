' Holds an immutable record of one benchmark run. It stores the benchmark kind, names, iteration
' counts, total elapsed time, and a copy of the counters from the scenario result's snapshot. The
' constructor copies every value when the entry is built, so later changes to the scenario result
' do not affect the entry. Derived properties compute the average time and classify the verdict.
' They also check that the entry has numbers, a stable profile and a kind that matches its
' scenario and consumer. ReadyForRegressionComparison combines these checks and is counted by the
' report.
Imports System

Namespace ZenleNor.Performance

Friend NotInheritable Class DRAVOLIOPerformanceBaselineBenchmarkEntry
    Private ReadOnly _BenchmarkKind As DRAVOLIOPerformanceBaselineBenchmarkKind
    Private ReadOnly _ScenarioKind As DRAVOLIOPerformanceScenarioKind
    Private ReadOnly _ConsumerKind As DRAVOLIOPerformanceConsumerKind
    Private ReadOnly _DisplayName As String
    Private ReadOnly _OperationName As String
    Private ReadOnly _CompatibilityProfile As String
    Private ReadOnly _WarmupIterations As Integer
    Private ReadOnly _MeasuredIterations As Integer
    Private ReadOnly _TotalElapsedMilliseconds As Double
    Private ReadOnly _Verdict As DRAVOLIOPerformanceScenarioVerdict
    Private ReadOnly _Message As String
    Private ReadOnly _FrameStarts As Long
    Private ReadOnly _FrameCompletions As Long
    Private ReadOnly _SlowFrames As Long
    Private ReadOnly _InvalidationRequests As Long
    Private ReadOnly _ConsumerPressureEvents As Long
    Private ReadOnly _ConsumerStateRefreshes As Long
    Private ReadOnly _ConsumerLayoutRefreshes As Long
    Private ReadOnly _ConsumerRenderRefreshes As Long
    Private ReadOnly _CacheHits As Long
    Private ReadOnly _CacheMisses As Long
    Private ReadOnly _CacheInvalidations As Long
    Private ReadOnly _SchedulerDispatcherPosts As Long
    Private ReadOnly _RenderStageSamples As Long
    Private ReadOnly _SlowRenderStages As Long
    Private ReadOnly _VirtualizationPlanUpdates As Long
    Private ReadOnly _LastConsumerOperation As String

    Friend Sub New(benchmarkKind As DRAVOLIOPerformanceBaselineBenchmarkKind,
                   displayName As String,
                   operationName As String,
                   compatibilityProfile As String,
                   warmupIterations As Integer,
                   measuredIterations As Integer,
                   totalElapsedMilliseconds As Double,
                   scenarioResult As DRAVOLIOPerformanceScenarioResult)
        ' Both checks run before any field is assigned, so a missing snapshot fails fast instead
        ' of throwing NullReferenceException partway through the copy.
        If scenarioResult Is Nothing Then Throw New ArgumentNullException(NameOf(scenarioResult))
        If scenarioResult.Snapshot Is Nothing Then Throw New ArgumentException("Scenario result must contain a snapshot.", NameOf(scenarioResult))

        _BenchmarkKind = benchmarkKind
        _ScenarioKind = scenarioResult.Kind
        ' The consumer kind comes from the snapshot's last consumer, not from a parameter.
        ' HasRequiredScenarioMapping later checks it against the benchmark kind.
        _ConsumerKind = scenarioResult.Snapshot.LastConsumerKind
        ' Nothing becomes an empty string and whitespace is trimmed, so the string properties
        ' below never return Nothing.
        _DisplayName = If(displayName, String.Empty).Trim()
        _OperationName = If(operationName, String.Empty).Trim()
        _CompatibilityProfile = If(compatibilityProfile, String.Empty).Trim()
        ' Negative counts and times are clamped to zero. A negative measuredIterations therefore
        ' leaves the entry with zero iterations, which fails HasMeasuredNumericValues.
        _WarmupIterations = Math.Max(0, warmupIterations)
        _MeasuredIterations = Math.Max(0, measuredIterations)
        _TotalElapsedMilliseconds = Math.Max(0R, totalElapsedMilliseconds)
        _Verdict = scenarioResult.Verdict
        _Message = If(scenarioResult.Message, String.Empty).Trim()

        ' The counters are copied one by one into the entry's own fields, so the entry no longer
        ' depends on the snapshot once construction ends.
        Dim snapshot As DRAVOLIOPerformanceScenarioSnapshot = scenarioResult.Snapshot
        _FrameStarts = snapshot.FrameStarts
        _FrameCompletions = snapshot.FrameCompletions
        _SlowFrames = snapshot.SlowFrames
        _InvalidationRequests = snapshot.InvalidationRequests
        _ConsumerPressureEvents = snapshot.ConsumerPressureEvents
        _ConsumerStateRefreshes = snapshot.ConsumerStateRefreshes
        _ConsumerLayoutRefreshes = snapshot.ConsumerLayoutRefreshes
        _ConsumerRenderRefreshes = snapshot.ConsumerRenderRefreshes
        _CacheHits = snapshot.CacheHits
        _CacheMisses = snapshot.CacheMisses
        _CacheInvalidations = snapshot.CacheInvalidations
        _SchedulerDispatcherPosts = snapshot.SchedulerDispatcherPosts
        _RenderStageSamples = snapshot.RenderStageSamples
        _SlowRenderStages = snapshot.SlowRenderStages
        _VirtualizationPlanUpdates = snapshot.VirtualizationPlanUpdates
        ' This value is the only snapshot string copied without the Nothing-to-empty and trim
        ' normalization applied above.
        _LastConsumerOperation = snapshot.LastConsumerOperation
    End Sub

    Friend ReadOnly Property BenchmarkKind As DRAVOLIOPerformanceBaselineBenchmarkKind
        Get
            Return _BenchmarkKind
        End Get
    End Property

    Friend ReadOnly Property ScenarioKind As DRAVOLIOPerformanceScenarioKind
        Get
            Return _ScenarioKind
        End Get
    End Property

    Friend ReadOnly Property ConsumerKind As DRAVOLIOPerformanceConsumerKind
        Get
            Return _ConsumerKind
        End Get
    End Property

    Friend ReadOnly Property DisplayName As String
        Get
            Return _DisplayName
        End Get
    End Property

    Friend ReadOnly Property OperationName As String
        Get
            Return _OperationName
        End Get
    End Property

    Friend ReadOnly Property CompatibilityProfile As String
        Get
            Return _CompatibilityProfile
        End Get
    End Property

    Friend ReadOnly Property WarmupIterations As Integer
        Get
            Return _WarmupIterations
        End Get
    End Property

    Friend ReadOnly Property MeasuredIterations As Integer
        Get
            Return _MeasuredIterations
        End Get
    End Property

    Friend ReadOnly Property TotalElapsedMilliseconds As Double
        Get
            Return _TotalElapsedMilliseconds
        End Get
    End Property

    Friend ReadOnly Property Verdict As DRAVOLIOPerformanceScenarioVerdict
        Get
            Return _Verdict
        End Get
    End Property

    Friend ReadOnly Property Message As String
        Get
            Return _Message
        End Get
    End Property

    Friend ReadOnly Property FrameStarts As Long
        Get
            Return _FrameStarts
        End Get
    End Property

    Friend ReadOnly Property FrameCompletions As Long
        Get
            Return _FrameCompletions
        End Get
    End Property

    Friend ReadOnly Property SlowFrames As Long
        Get
            Return _SlowFrames
        End Get
    End Property

    Friend ReadOnly Property InvalidationRequests As Long
        Get
            Return _InvalidationRequests
        End Get
    End Property

    Friend ReadOnly Property ConsumerPressureEvents As Long
        Get
            Return _ConsumerPressureEvents
        End Get
    End Property

    Friend ReadOnly Property ConsumerStateRefreshes As Long
        Get
            Return _ConsumerStateRefreshes
        End Get
    End Property

    Friend ReadOnly Property ConsumerLayoutRefreshes As Long
        Get
            Return _ConsumerLayoutRefreshes
        End Get
    End Property

    Friend ReadOnly Property ConsumerRenderRefreshes As Long
        Get
            Return _ConsumerRenderRefreshes
        End Get
    End Property

    Friend ReadOnly Property CacheHits As Long
        Get
            Return _CacheHits
        End Get
    End Property

    Friend ReadOnly Property CacheMisses As Long
        Get
            Return _CacheMisses
        End Get
    End Property

    Friend ReadOnly Property CacheInvalidations As Long
        Get
            Return _CacheInvalidations
        End Get
    End Property

    Friend ReadOnly Property SchedulerDispatcherPosts As Long
        Get
            Return _SchedulerDispatcherPosts
        End Get
    End Property

    Friend ReadOnly Property RenderStageSamples As Long
        Get
            Return _RenderStageSamples
        End Get
    End Property

    Friend ReadOnly Property SlowRenderStages As Long
        Get
            Return _SlowRenderStages
        End Get
    End Property

    Friend ReadOnly Property VirtualizationPlanUpdates As Long
        Get
            Return _VirtualizationPlanUpdates
        End Get
    End Property

    Friend ReadOnly Property LastConsumerOperation As String
        Get
            Return _LastConsumerOperation
        End Get
    End Property

    Friend ReadOnly Property AverageElapsedMilliseconds As Double
        Get
            ' A zero iteration count returns 0 rather than dividing by zero. Example: 120 ms over
            ' 40 iterations gives 3 ms, and 120 ms over 0 iterations gives 0.
            If MeasuredIterations <= 0 Then Return 0R
            Return TotalElapsedMilliseconds / MeasuredIterations
        End Get
    End Property

    Friend ReadOnly Property Passed As Boolean
        Get
            ' Passed, HasWarning and Failed each test one verdict value, so at most one of them is
            ' True for an entry.
            Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Pass
        End Get
    End Property

    Friend ReadOnly Property HasWarning As Boolean
        Get
            Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Warning
        End Get
    End Property

    Friend ReadOnly Property Failed As Boolean
        Get
            Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Fail
        End Get
    End Property

    Friend ReadOnly Property HasMeasuredNumericValues As Boolean
        Get
            ' The constructor already clamps the elapsed time to at least zero, so in practice
            ' this test turns on the iteration count. A NaN elapsed value passes through Math.Max
            ' unchanged and would fail the two comparisons.
            Return MeasuredIterations > 0 AndAlso TotalElapsedMilliseconds >= 0R AndAlso AverageElapsedMilliseconds >= 0R
        End Get
    End Property

    Friend ReadOnly Property HasStableCompatibilityProfile As Boolean
        Get
            ' Each of the three parts must appear somewhere in the profile, in any letter case.
            ' Extra text such as the DPI part does not matter. An empty profile fails all three.
            Return CompatibilityProfile.IndexOf("Windows desktop / WinForms", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                   CompatibilityProfile.IndexOf(".NET Framework 4.8", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                   CompatibilityProfile.IndexOf("Release|x64", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property

    Friend ReadOnly Property HasRequiredScenarioMapping As Boolean
        Get
            ' Each benchmark kind has exactly one scenario kind and one consumer kind it must pair
            ' with. For example, TileBoxScroll needs scenario TileBoxScroll and consumer TileBox,
            ' so a TileBoxScroll benchmark recorded with a DataGrid consumer is rejected.
            Select Case BenchmarkKind
                Case DRAVOLIOPerformanceBaselineBenchmarkKind.DataGridScroll
                    Return ScenarioKind = DRAVOLIOPerformanceScenarioKind.DataGridScroll AndAlso ConsumerKind = DRAVOLIOPerformanceConsumerKind.DataGrid
                Case DRAVOLIOPerformanceBaselineBenchmarkKind.TileBoxSelection
                    Return ScenarioKind = DRAVOLIOPerformanceScenarioKind.TileBoxSelection AndAlso ConsumerKind = DRAVOLIOPerformanceConsumerKind.TileBox
                Case DRAVOLIOPerformanceBaselineBenchmarkKind.TileBoxScroll
                    Return ScenarioKind = DRAVOLIOPerformanceScenarioKind.TileBoxScroll AndAlso ConsumerKind = DRAVOLIOPerformanceConsumerKind.TileBox
                Case DRAVOLIOPerformanceBaselineBenchmarkKind.VirtualizationJump
                    Return ScenarioKind = DRAVOLIOPerformanceScenarioKind.VirtualizationJump AndAlso ConsumerKind = DRAVOLIOPerformanceConsumerKind.VirtualizationConsumer
                Case DRAVOLIOPerformanceBaselineBenchmarkKind.ThemeSwitch
                    Return ScenarioKind = DRAVOLIOPerformanceScenarioKind.ThemeSwitch AndAlso ConsumerKind = DRAVOLIOPerformanceConsumerKind.ThemeSystem
                ' Any benchmark kind not listed above is never considered correctly mapped, so
                ' adding a new kind also needs a case here.
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Friend ReadOnly Property ReadyForRegressionComparison As Boolean
        Get
            ' A Warning verdict is still ready, and only Fail is excluded. The entry must also
            ' have measured iterations, the stable profile and the correct scenario and consumer
            ' mapping.
            Return HasMeasuredNumericValues AndAlso HasStableCompatibilityProfile AndAlso HasRequiredScenarioMapping AndAlso Not Failed
        End Get
    End Property
End Class

End Namespace
