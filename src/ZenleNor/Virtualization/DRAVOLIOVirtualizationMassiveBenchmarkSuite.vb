' Two immutable classes: one describes a reproducible virtualization stress load, and the other
' pairs that load with what one run observed. Constructors clamp counts and indexes to zero or
' above instead of rejecting them, so IsValid judges the inputs later. The result derives an upper
' bound on realized items from the scenario's viewport and estimated item extent. Passed combines
' the run's flags, that bound, and agreement between the stored counters and the diagnostics
' snapshot. Neither class runs anything: a caller builds the scenario, runs it elsewhere, then
' constructs the result from its measurements.
Option Explicit On
Option Strict On
Option Infer Off

Namespace ZenleNor.Virtualization

    ''' <summary>
    ''' Describe un escenario de stress para validar virtualización masiva.
    ''' Representa una carga técnica reproducible.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationBenchmarkScenario

        Private _Id As String
        Private _ItemCount As Integer
        Private _EstimatedItemExtentPx As Single
        Private _ViewportExtentPx As Single
        Private _TargetIndex As Integer
        Private _OverscanItemCount As Integer
        Private _ExtentStrategy As DRAVOLIOVirtualizationExtentStrategy

        Friend Sub New(ByVal id As String, _
                       ByVal itemCount As Integer, _
                       ByVal estimatedItemExtentPx As Single, _
                       ByVal viewportExtentPx As Single, _
                       ByVal targetIndex As Integer, _
                       Optional ByVal overscanItemCount As Integer = 2, _
                       Optional ByVal extentStrategy As DRAVOLIOVirtualizationExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)
            ' A null id becomes empty and surrounding whitespace is trimmed, so a blank id fails
            ' IsValid.
            _Id = If(id, String.Empty).Trim()
            _ItemCount = Math.Max(0, itemCount)
            ' The estimated extent is stored as given, unlike the viewport extent; a zero,
            ' negative or non-finite estimate is caught only by IsValid.
            _EstimatedItemExtentPx = estimatedItemExtentPx
            _ViewportExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(viewportExtentPx)
            ' The target index is clamped at zero but is not compared with ItemCount here, so it
            ' may lie past the last item.
            _TargetIndex = Math.Max(0, targetIndex)
            _OverscanItemCount = Math.Max(0, overscanItemCount)
            _ExtentStrategy = extentStrategy
        End Sub

        Friend ReadOnly Property Id As String
            Get
                Return _Id
            End Get
        End Property

        Friend ReadOnly Property ItemCount As Integer
            Get
                Return _ItemCount
            End Get
        End Property

        Friend ReadOnly Property EstimatedItemExtentPx As Single
            Get
                Return _EstimatedItemExtentPx
            End Get
        End Property

        Friend ReadOnly Property ViewportExtentPx As Single
            Get
                Return _ViewportExtentPx
            End Get
        End Property

        Friend ReadOnly Property TargetIndex As Integer
            Get
                Return _TargetIndex
            End Get
        End Property

        Friend ReadOnly Property OverscanItemCount As Integer
            Get
                Return _OverscanItemCount
            End Get
        End Property

        Friend ReadOnly Property ExtentStrategy As DRAVOLIOVirtualizationExtentStrategy
            Get
                Return _ExtentStrategy
            End Get
        End Property

        ''' <summary>
        ''' All five conditions must hold. Requiring both extents to be finite and positive also
        ''' guards the division in ExpectedMaxRealizedCount. Enum.IsDefined rejects a strategy value
        ''' cast from an integer that names no member.
        ''' </summary>
        Friend ReadOnly Property IsValid As Boolean
            Get
                Return Id.Length > 0 AndAlso _
                       ItemCount > 0 AndAlso _
                       DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(EstimatedItemExtentPx) AndAlso _
                       DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(ViewportExtentPx) AndAlso _
                       [Enum].IsDefined(GetType(DRAVOLIOVirtualizationExtentStrategy), ExtentStrategy)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Resultado observable de la ejecución de un escenario de benchmark.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationBenchmarkResult

        ''' <summary>
        ''' May be Nothing; every derived property below checks for that before reading the
        ''' scenario.
        ''' </summary>
        Private _Scenario As DRAVOLIOVirtualizationBenchmarkScenario
        Private _RealizedCount As Integer
        Private _MeasurementCount As Integer
        Private _MeasurementRevision As Integer
        Private _ElapsedTicks As Long
        Private _ScrollRequestCorrect As Boolean
        Private _RealizedRangeContainsTarget As Boolean
        Private _Diagnostics As DRAVOLIOVirtualizationDiagnosticsSnapshot

        Friend Sub New(ByVal scenario As DRAVOLIOVirtualizationBenchmarkScenario, _
                       ByVal realizedCount As Integer, _
                       ByVal measurementCount As Integer, _
                       ByVal measurementRevision As Integer, _
                       ByVal elapsedTicks As Long, _
                       ByVal scrollRequestCorrect As Boolean, _
                       ByVal realizedRangeContainsTarget As Boolean, _
                       ByVal diagnostics As DRAVOLIOVirtualizationDiagnosticsSnapshot)

            ' Counters and ticks are clamped to zero or above, while flags and the snapshot are
            ' kept as passed, so a negative measurement count is stored and later compared as 0.
            _Scenario = scenario
            _RealizedCount = Math.Max(0, realizedCount)
            _MeasurementCount = Math.Max(0, measurementCount)
            _MeasurementRevision = Math.Max(0, measurementRevision)
            _ElapsedTicks = Math.Max(0L, elapsedTicks)
            _ScrollRequestCorrect = scrollRequestCorrect
            _RealizedRangeContainsTarget = realizedRangeContainsTarget
            _Diagnostics = diagnostics
        End Sub

        Friend ReadOnly Property Scenario As DRAVOLIOVirtualizationBenchmarkScenario
            Get
                Return _Scenario
            End Get
        End Property

        Friend ReadOnly Property RealizedCount As Integer
            Get
                Return _RealizedCount
            End Get
        End Property

        Friend ReadOnly Property MeasurementCount As Integer
            Get
                Return _MeasurementCount
            End Get
        End Property

        Friend ReadOnly Property MeasurementRevision As Integer
            Get
                Return _MeasurementRevision
            End Get
        End Property

        Friend ReadOnly Property ElapsedTicks As Long
            Get
                Return _ElapsedTicks
            End Get
        End Property

        Friend ReadOnly Property ScrollRequestCorrect As Boolean
            Get
                Return _ScrollRequestCorrect
            End Get
        End Property

        Friend ReadOnly Property RealizedRangeContainsTarget As Boolean
            Get
                Return _RealizedRangeContainsTarget
            End Get
        End Property

        Friend ReadOnly Property Diagnostics As DRAVOLIOVirtualizationDiagnosticsSnapshot
            Get
                Return _Diagnostics
            End Get
        End Property

        Friend ReadOnly Property ExpectedMaxRealizedCount As Integer
            Get
                If Scenario Is Nothing OrElse Not Scenario.IsValid Then
                    Return 0
                End If

                ' Items needed to fill the viewport, plus overscan on both sides, plus four spare.
                ' Example: viewport 600 and estimate 48 give 12.5, ceiling 13, overscan 2 adds 4,
                ' and the slack adds 4, for a bound of 21. Math.Max keeps the bound at 1 or more.
                Return Math.Max(1, CInt(Math.Ceiling(Scenario.ViewportExtentPx / Scenario.EstimatedItemExtentPx)) + (Scenario.OverscanItemCount * 2) + 4)
            End Get
        End Property

        Friend ReadOnly Property RealizedToLogicalItemRatio As Single
            Get
                ' This check needs only a positive item count, not a valid scenario. Example: 21
                ' realized out of 100000 items gives 0.00021.
                If Scenario Is Nothing OrElse Scenario.ItemCount <= 0 Then
                    Return 0.0F
                End If

                Return CSng(RealizedCount) / CSng(Scenario.ItemCount)
            End Get
        End Property

        Friend ReadOnly Property IsBoundedRealizationProof As Boolean
            Get
                If Scenario Is Nothing OrElse Not Scenario.IsValid Then
                    Return False
                End If

                ' At least one item must be realized, but no more than the bound and strictly
                ' fewer than ItemCount. So a tiny list fails even when it is correct: 10 items
                ' with a bound of 21, all 10 realized, does not pass.
                Return RealizedCount > 0 AndAlso _
                       RealizedCount <= ExpectedMaxRealizedCount AndAlso _
                       RealizedCount < Scenario.ItemCount
            End Get
        End Property

        Friend ReadOnly Property Passed As Boolean
            Get
                ' A missing snapshot fails the run outright rather than skipping the cross-checks.
                If Scenario Is Nothing OrElse Not Scenario.IsValid OrElse Diagnostics Is Nothing Then
                    Return False
                End If

                ' Beyond the run's own flags, the snapshot's item count must match the scenario's,
                ' and its measurement count and revision must equal the values stored here after
                ' clamping. That way a result built from counters that disagree with the
                ' diagnostics never passes.
                Return ScrollRequestCorrect AndAlso _
                       RealizedRangeContainsTarget AndAlso _
                       IsBoundedRealizationProof AndAlso _
                       Diagnostics.ItemCount = Scenario.ItemCount AndAlso _
                       Diagnostics.MeasurementCount = MeasurementCount AndAlso _
                       Diagnostics.MeasurementRevision = MeasurementRevision
            End Get
        End Property

    End Class

End Namespace
