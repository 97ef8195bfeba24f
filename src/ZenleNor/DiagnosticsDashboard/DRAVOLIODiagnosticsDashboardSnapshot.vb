' Holds a fixed list of dashboard metrics and works out readiness flags from them. The constructor
' drops null entries and copies the input into a private array, and Metrics hands out a clone, so
' outside code cannot change what the snapshot holds. Every availability check goes through
' GetMetric, which takes the first metric of a kind, so if a kind appears twice only its first
' entry counts. The flags build on each other: ReadyForReadOnlyDisplay needs the render, layout,
' element and virtualization groups, and ReadyForBaselineAwareDisplay also needs all five baseline
' benchmark metrics.
Namespace ZenleNor.DiagnosticsDashboard
    ''' <summary>
    ''' Thread-safe immutable result of the official read-only dashboard builder.
    ''' It contains no live object references and cannot mutate runtime state.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODiagnosticsDashboardSnapshot
        Private ReadOnly _metrics() As DRAVOLIODiagnosticsDashboardMetric
        ''' <summary>
        ''' Set only in the constructor, where a null source name becomes an empty string.
        ''' </summary>
        Private _SourceName As String

        Friend Sub New(metrics() As DRAVOLIODiagnosticsDashboardMetric, sourceName As String)
            ' A null array becomes an empty one (upper bound -1 gives length 0), so _metrics is
            ' never null and MetricCount is 0.
            Dim inputMetrics() As DRAVOLIODiagnosticsDashboardMetric = If(metrics, New DRAVOLIODiagnosticsDashboardMetric(-1) {})
            ' Null entries are dropped, so three entries with one Nothing give MetricCount 2.
            ' ToArray builds a new array, so later changes to the caller's array do not reach the
            ' snapshot.
            _metrics = inputMetrics.Where(Function(metric) metric IsNot Nothing).ToArray()
            _SourceName = If(sourceName, String.Empty)
        End Sub

        Friend ReadOnly Property SourceName As String
            Get
                Return _SourceName
            End Get
        End Property

        Friend ReadOnly Property Metrics() As DRAVOLIODiagnosticsDashboardMetric()
            Get
                ' The clone is shallow: callers get a new array that holds the same metric
                ' objects.
                Return DirectCast(_metrics.Clone(), DRAVOLIODiagnosticsDashboardMetric())
            End Get
        End Property

        Friend ReadOnly Property MetricCount As Integer
            Get
                Return _metrics.Length
            End Get
        End Property

        ''' <summary>
        ''' This and HasHeavyUiSurface are constants, so their terms in ReadyForReadOnlyDisplay
        ''' always pass.
        ''' </summary>
        Friend ReadOnly Property IsReadOnlyFoundation As Boolean
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property HasHeavyUiSurface As Boolean
            Get
                Return False
            End Get
        End Property

        Friend ReadOnly Property HasRenderMetrics As Boolean
            Get
                ' Both render kinds must be present and available; if either is missing or
                ' unavailable, the result is false.
                Return HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.RenderTime) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.RenderStageTime)
            End Get
        End Property

        Friend ReadOnly Property HasLayoutMetrics As Boolean
            Get
                Return HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.LayoutPasses)
            End Get
        End Property

        Friend ReadOnly Property HasElementMetrics As Boolean
            Get
                Return HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.ElementCount)
            End Get
        End Property

        Friend ReadOnly Property HasVirtualizationMetrics As Boolean
            Get
                ' All three virtualization kinds are required, and a missing ratio alone makes
                ' this false.
                Return HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedItemCount) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.VirtualizedRealizedCount) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.VirtualizationRealizationRatio)
            End Get
        End Property

        Friend ReadOnly Property HasBaselineBenchmarkMetrics As Boolean
            Get
                Return HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkReadiness) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkEntryCount) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkReadyEntryCount) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkWarningCount) AndAlso
                       HasAvailableMetric(DRAVOLIODiagnosticsDashboardMetricKind.BaselineBenchmarkFailedCount)
            End Get
        End Property

        Friend ReadOnly Property WarningMetricCount As Integer
            Get
                ' Counts the metrics marked as warnings, whether or not they are available.
                Return _metrics.Where(Function(metric) metric.IsWarning).Count()
            End Get
        End Property

        Friend ReadOnly Property HasWarnings As Boolean
            Get
                Return WarningMetricCount > 0
            End Get
        End Property

        Friend ReadOnly Property ReadyForBaselineAwareDisplay As Boolean
            Get
                ' Depends on ReadyForReadOnlyDisplay, so a true result here means that flag is
                ' true as well.
                Return ReadyForReadOnlyDisplay AndAlso
                       HasBaselineBenchmarkMetrics
            End Get
        End Property

        Friend ReadOnly Property ReadyForReadOnlyDisplay As Boolean
            Get
                Return IsReadOnlyFoundation AndAlso
                       Not HasHeavyUiSurface AndAlso
                       HasRenderMetrics AndAlso
                       HasLayoutMetrics AndAlso
                       HasElementMetrics AndAlso
                       HasVirtualizationMetrics
            End Get
        End Property

        Friend Function GetMetric(kind As DRAVOLIODiagnosticsDashboardMetricKind) As DRAVOLIODiagnosticsDashboardMetric
            ' Returns Nothing when no metric has the kind, and the first match when several do.
            Return _metrics.FirstOrDefault(Function(metric) metric.Kind = kind)
        End Function

        Private Function HasAvailableMetric(kind As DRAVOLIODiagnosticsDashboardMetricKind) As Boolean
            Dim metric As DRAVOLIODiagnosticsDashboardMetric = GetMetric(kind)
            ' A metric that is present but not available counts the same as a missing one.
            Return metric IsNot Nothing AndAlso
                   metric.IsAvailable
        End Function
    End Class
End Namespace
