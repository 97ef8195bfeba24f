' Holds the outcome of comparing one benchmark kind between a baseline entry and a current entry;
' the outcome is computed once in the constructor and exposed through read-only properties. The
' constructor copies the policy thresholds and takes averages, totals, pressure counts and
' verdicts from each side, using zeros and a Fail verdict when a side is absent. It then derives
' the elapsed and pressure deltas and only after that classifies the status, because
' CalculateStatus and CreateMessage both consume those derived values. The derived flags all read
' Status, so Status alone decides whether this scenario counts as compared, warned or
' release-blocking.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Performance

    ''' <summary>
    ''' Resultado canónico de comparación de regresión para un escenario comercial.
    ''' Verdad sustentada:
    ''' - Ninguna comparación general puede quedar apta si algún escenario está incompleto.
    ''' - La mezcla explícita entre escenarios comparables e incomparables debe ser representada
    '''   como IncompatibleScenarioMapping, no como WithinTolerance.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceBaselineRegressionEntry

        ''' <summary>
        ''' The policy may be Nothing, in which case the default policy is used. Either entry may
        ''' also be Nothing, meaning that suite had no result for this kind.
        ''' </summary>
        Friend Sub New(benchmarkKind As DRAVOLIOPerformanceBaselineBenchmarkKind,
                       baselineEntry As DRAVOLIOPerformanceBaselineBenchmarkEntry,
                       currentEntry As DRAVOLIOPerformanceBaselineBenchmarkEntry,
                       policy As DRAVOLIOPerformanceRegressionTolerancePolicy)

            Dim tolerancePolicy As DRAVOLIOPerformanceRegressionTolerancePolicy =
                If(policy, DRAVOLIOPerformanceRegressionTolerancePolicy.CreateDefault())

            Me.BenchmarkKind = benchmarkKind
            Me.DisplayName = ResolveDisplayName(benchmarkKind, baselineEntry, currentEntry)
            Me.OperationName = ResolveOperationName(baselineEntry, currentEntry)
            ' The thresholds are copied onto the entry so a reader of the result can see which
            ' limits produced its status without keeping the policy.
            Me.WarningElapsedRegressionPercent = tolerancePolicy.WarningElapsedRegressionPercent
            Me.FailureElapsedRegressionPercent = tolerancePolicy.FailureElapsedRegressionPercent
            Me.WarningPressureIncreaseEvents = tolerancePolicy.WarningPressureIncreaseEvents
            Me.FailurePressureIncreaseEvents = tolerancePolicy.FailurePressureIncreaseEvents
            If baselineEntry IsNot Nothing Then
                Me.BaselineAverageElapsedMilliseconds = baselineEntry.AverageElapsedMilliseconds
                Me.BaselineTotalElapsedMilliseconds = baselineEntry.TotalElapsedMilliseconds
                Me.BaselinePressureEvents = CalculatePressureEvents(baselineEntry)
                Me.BaselineVerdict = baselineEntry.Verdict

            Else
                ' A missing side is recorded as zero time, zero pressure and a Fail verdict. The
                ' deltas below are then computed against these zeros, but the status still reports
                ' the missing side, because CalculateStatus checks for Nothing before it looks at
                ' any delta.
                Me.BaselineAverageElapsedMilliseconds = 0.0R
                Me.BaselineTotalElapsedMilliseconds = 0.0R
                Me.BaselinePressureEvents = 0
                Me.BaselineVerdict = DRAVOLIOPerformanceScenarioVerdict.Fail

            End If
            If currentEntry IsNot Nothing Then
                Me.CurrentAverageElapsedMilliseconds = currentEntry.AverageElapsedMilliseconds
                Me.CurrentTotalElapsedMilliseconds = currentEntry.TotalElapsedMilliseconds
                Me.CurrentPressureEvents = CalculatePressureEvents(currentEntry)
                Me.CurrentVerdict = currentEntry.Verdict

            Else
                Me.CurrentAverageElapsedMilliseconds = 0.0R
                Me.CurrentTotalElapsedMilliseconds = 0.0R
                Me.CurrentPressureEvents = 0
                Me.CurrentVerdict = DRAVOLIOPerformanceScenarioVerdict.Fail

            End If
            ' The delta and the percent are built from the averages only; totals are carried along
            ' but play no part in the status. For example, a baseline of 40 ms and a current of 50
            ' ms give a delta of 10 ms and a regression of 25 percent.
            Me.ElapsedDeltaMilliseconds = Me.CurrentAverageElapsedMilliseconds - Me.BaselineAverageElapsedMilliseconds
            Me.ElapsedRegressionPercent = CalculateElapsedRegressionPercent(Me.BaselineAverageElapsedMilliseconds, Me.CurrentAverageElapsedMilliseconds)
            ' A negative delta means less pressure than the baseline. It can only reach a
            ' threshold that is itself zero or negative, because the checks use greater-or-equal.
            Me.PressureDeltaEvents = Me.CurrentPressureEvents - Me.BaselinePressureEvents
            Me.Status = CalculateStatus(benchmarkKind, baselineEntry, currentEntry, tolerancePolicy, Me.ElapsedRegressionPercent, Me.PressureDeltaEvents)
            Me.Message = CreateMessage(Me.Status, Me.ElapsedRegressionPercent, Me.PressureDeltaEvents)

        End Sub

        Friend ReadOnly Property BenchmarkKind As DRAVOLIOPerformanceBaselineBenchmarkKind

        Friend ReadOnly Property DisplayName As String

        Friend ReadOnly Property OperationName As String

        Friend ReadOnly Property BaselineAverageElapsedMilliseconds As Double

        Friend ReadOnly Property CurrentAverageElapsedMilliseconds As Double

        Friend ReadOnly Property BaselineTotalElapsedMilliseconds As Double

        Friend ReadOnly Property CurrentTotalElapsedMilliseconds As Double

        Friend ReadOnly Property ElapsedDeltaMilliseconds As Double

        Friend ReadOnly Property ElapsedRegressionPercent As Double

        Friend ReadOnly Property BaselinePressureEvents As Long

        Friend ReadOnly Property CurrentPressureEvents As Long

        Friend ReadOnly Property PressureDeltaEvents As Long

        Friend ReadOnly Property BaselineVerdict As DRAVOLIOPerformanceScenarioVerdict

        Friend ReadOnly Property CurrentVerdict As DRAVOLIOPerformanceScenarioVerdict

        Friend ReadOnly Property WarningElapsedRegressionPercent As Double

        Friend ReadOnly Property FailureElapsedRegressionPercent As Double

        Friend ReadOnly Property WarningPressureIncreaseEvents As Long

        Friend ReadOnly Property FailurePressureIncreaseEvents As Long

        Friend ReadOnly Property Status As DRAVOLIOPerformanceBaselineRegressionStatus

        Friend ReadOnly Property Message As String

        ''' <summary>
        ''' True only for the three statuses produced after both sides were present, ready and
        ''' mapped to the same scenario. The missing, incomplete and incompatible statuses, and
        ''' NotCompared, all give False.
        ''' </summary>
        Friend ReadOnly Property HasMatchedComparableEntries As Boolean
            Get
                Return Me.Status = DRAVOLIOPerformanceBaselineRegressionStatus.WithinTolerance _
                    OrElse Me.Status = DRAVOLIOPerformanceBaselineRegressionStatus.WarningRegression _
                    OrElse Me.Status = DRAVOLIOPerformanceBaselineRegressionStatus.FailedRegression

            End Get
        End Property

        Friend ReadOnly Property HasRegressionWarning As Boolean
            Get
                Return Me.Status = DRAVOLIOPerformanceBaselineRegressionStatus.WarningRegression

            End Get
        End Property

        ''' <summary>
        ''' A warning does not block release, while every status that signals a failed or unusable
        ''' comparison does. NotCompared is not in this list, though CalculateStatus never assigns
        ''' it.
        ''' </summary>
        Friend ReadOnly Property BlocksCommercialRelease As Boolean
            Get
                Return Me.Status = DRAVOLIOPerformanceBaselineRegressionStatus.FailedRegression _
                    OrElse Me.Status = DRAVOLIOPerformanceBaselineRegressionStatus.IncompleteEvidence _
                    OrElse Me.Status = DRAVOLIOPerformanceBaselineRegressionStatus.MissingBaselineEntry _
                    OrElse Me.Status = DRAVOLIOPerformanceBaselineRegressionStatus.MissingCurrentEntry _
                    OrElse Me.Status = DRAVOLIOPerformanceBaselineRegressionStatus.IncompatibleScenarioMapping

            End Get
        End Property

        ''' <summary>
        ''' Combining the two flags leaves only WithinTolerance and WarningRegression as ready,
        ''' since FailedRegression is matched but blocking.
        ''' </summary>
        Friend ReadOnly Property ReadyForCommercialRegressionComparison As Boolean
            Get
                Return Me.HasMatchedComparableEntries AndAlso Not Me.BlocksCommercialRelease

            End Get
        End Property

        ''' <summary>
        ''' The checks run in a fixed priority: missing baseline, missing current, unready evidence,
        ''' kind or scenario mismatch, then the failure and warning thresholds. The presence checks
        ''' come first because the later checks dereference both entries. When both sides are
        ''' missing, the result is MissingBaselineEntry.
        ''' </summary>
        Private Shared Function CalculateStatus(benchmarkKind As DRAVOLIOPerformanceBaselineBenchmarkKind,
                                                baselineEntry As DRAVOLIOPerformanceBaselineBenchmarkEntry,
                                                currentEntry As DRAVOLIOPerformanceBaselineBenchmarkEntry,
                                                policy As DRAVOLIOPerformanceRegressionTolerancePolicy,
                                                elapsedRegressionPercent As Double,
                                                pressureDeltaEvents As Long) As DRAVOLIOPerformanceBaselineRegressionStatus

            If baselineEntry Is Nothing Then
                Return DRAVOLIOPerformanceBaselineRegressionStatus.MissingBaselineEntry

            End If
            If currentEntry Is Nothing Then
                Return DRAVOLIOPerformanceBaselineRegressionStatus.MissingCurrentEntry

            End If
            If Not baselineEntry.ReadyForRegressionComparison OrElse
               Not currentEntry.ReadyForRegressionComparison Then
                Return DRAVOLIOPerformanceBaselineRegressionStatus.IncompleteEvidence

            End If
            ' If an entry's own kind differs from the kind being compared, or the two entries
            ' disagree on scenario or consumer kind, the pair is treated as incompatible rather
            ' than compared by its numbers.
            If baselineEntry.BenchmarkKind <> benchmarkKind OrElse
               currentEntry.BenchmarkKind <> benchmarkKind Then
                Return DRAVOLIOPerformanceBaselineRegressionStatus.IncompatibleScenarioMapping

            End If
            If baselineEntry.ScenarioKind <> currentEntry.ScenarioKind OrElse
               baselineEntry.ConsumerKind <> currentEntry.ConsumerKind Then
                Return DRAVOLIOPerformanceBaselineRegressionStatus.IncompatibleScenarioMapping

            End If
            ' Failure limits are tested before warning limits, so a value past both is reported as
            ' a failure, and either metric alone is enough to trigger it. The comparisons are
            ' inclusive: with a failure limit of 25, a regression of exactly 25 percent already
            ' fails, while 24.9 falls through to the warning test.
            If elapsedRegressionPercent >= policy.FailureElapsedRegressionPercent OrElse
               pressureDeltaEvents >= policy.FailurePressureIncreaseEvents Then
                Return DRAVOLIOPerformanceBaselineRegressionStatus.FailedRegression

            End If
            If elapsedRegressionPercent >= policy.WarningElapsedRegressionPercent OrElse
               pressureDeltaEvents >= policy.WarningPressureIncreaseEvents Then
                Return DRAVOLIOPerformanceBaselineRegressionStatus.WarningRegression

            End If
            Return DRAVOLIOPerformanceBaselineRegressionStatus.WithinTolerance

        End Function

        ''' <summary>
        ''' Returns the percentage change of the current average over the baseline average; a faster
        ''' current run gives a negative value. A baseline of zero or less cannot be divided by, so
        ''' the result is 0 when the current average is also zero or less and a flat 100 otherwise.
        ''' For example, a baseline of 0 ms and a current of 8 ms give 100 percent.
        ''' </summary>
        Private Shared Function CalculateElapsedRegressionPercent(baselineAverage As Double,
                                                                  currentAverage As Double) As Double

            If baselineAverage <= 0.0R Then
                If currentAverage <= 0.0R Then
                    Return 0.0R
                End If
                Return 100.0R
            End If
            Return ((currentAverage - baselineAverage) / baselineAverage) * 100.0R

        End Function

        ''' <summary>
        ''' Sums seven separate counters into one pressure figure, so a rise in any one of them, or
        ''' a mix of small rises, moves the pressure delta. The status sees only this total, not
        ''' which counter changed.
        ''' </summary>
        Private Shared Function CalculatePressureEvents(entry As DRAVOLIOPerformanceBaselineBenchmarkEntry) As Long

            If entry Is Nothing Then
                Return 0
            End If
            Return entry.SlowFrames _
                + entry.InvalidationRequests _
                + entry.ConsumerPressureEvents _
                + entry.CacheMisses _
                + entry.CacheInvalidations _
                + entry.SchedulerDispatcherPosts _
                + entry.SlowRenderStages

        End Function

        ''' <summary>
        ''' Prefers the current entry's name, then the baseline's, and finally the enumeration name,
        ''' skipping names that are empty or only whitespace.
        ''' </summary>
        Private Shared Function ResolveDisplayName(benchmarkKind As DRAVOLIOPerformanceBaselineBenchmarkKind,
                                                   baselineEntry As DRAVOLIOPerformanceBaselineBenchmarkEntry,
                                                   currentEntry As DRAVOLIOPerformanceBaselineBenchmarkEntry) As String

            If currentEntry IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(currentEntry.DisplayName) Then
                Return currentEntry.DisplayName
            End If
            If baselineEntry IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(baselineEntry.DisplayName) Then
                Return baselineEntry.DisplayName
            End If
            Return benchmarkKind.ToString()

        End Function

        ''' <summary>
        ''' Follows the same preference as the display name, except that the baseline value is taken
        ''' without a blank check. Empty is returned only when the current value is blank and no
        ''' baseline entry exists.
        ''' </summary>
        Private Shared Function ResolveOperationName(baselineEntry As DRAVOLIOPerformanceBaselineBenchmarkEntry,
                                                     currentEntry As DRAVOLIOPerformanceBaselineBenchmarkEntry) As String

            If currentEntry IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(currentEntry.OperationName) Then
                Return currentEntry.OperationName
            End If
            If baselineEntry IsNot Nothing Then
                Return baselineEntry.OperationName
            End If
            Return String.Empty

        End Function

        ''' <summary>
        ''' Maps each status to a fixed sentence. Case Else covers NotCompared and any status not
        ''' listed above.
        ''' </summary>
        Private Shared Function CreateMessage(status As DRAVOLIOPerformanceBaselineRegressionStatus,
                                              elapsedRegressionPercent As Double,
                                              pressureDeltaEvents As Long) As String

            Select Case status
                Case DRAVOLIOPerformanceBaselineRegressionStatus.WithinTolerance
                    Return "Within tolerance."

                Case DRAVOLIOPerformanceBaselineRegressionStatus.WarningRegression
                    Return "Regression warning: elapsed or pressure delta exceeded the warning tolerance."

                Case DRAVOLIOPerformanceBaselineRegressionStatus.FailedRegression
                    Return "Regression failure: elapsed or pressure delta exceeded the commercial failure tolerance."

                Case DRAVOLIOPerformanceBaselineRegressionStatus.MissingBaselineEntry
                    Return "Baseline entry is missing."

                Case DRAVOLIOPerformanceBaselineRegressionStatus.MissingCurrentEntry
                    Return "Current entry is missing."

                Case DRAVOLIOPerformanceBaselineRegressionStatus.IncompatibleScenarioMapping
                    Return "Baseline and current entries do not share the same official scenario mapping."

                Case DRAVOLIOPerformanceBaselineRegressionStatus.IncompleteEvidence
                    Return "Baseline or current entry is not ready for regression comparison."

                Case Else
                    Return "Not compared."

            End Select

        End Function

    End Class

End Namespace
