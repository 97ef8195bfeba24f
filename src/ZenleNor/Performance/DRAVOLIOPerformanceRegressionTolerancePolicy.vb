' Holds the thresholds used when judging how much worse a current benchmark is than its baseline.
' It has a warning and a failure level for the percentage increase in elapsed time and for the
' increase in pressure-event counts. The constructor clamps negative values to zero and raises
' each failure level to at least its warning level. CreateDefault builds the policy from the
' published default constants.
Imports System

Namespace ZenleNor.Performance

Friend NotInheritable Class DRAVOLIOPerformanceRegressionTolerancePolicy
    Friend Const DefaultWarningElapsedRegressionPercent As Double = 15R
    Friend Const DefaultFailureElapsedRegressionPercent As Double = 35R
    Friend Const DefaultWarningPressureIncreaseEvents As Long = 5L
    Friend Const DefaultFailurePressureIncreaseEvents As Long = 20L

    Private ReadOnly _WarningElapsedRegressionPercent As Double
    Private ReadOnly _FailureElapsedRegressionPercent As Double
    Private ReadOnly _WarningPressureIncreaseEvents As Long
    Private ReadOnly _FailurePressureIncreaseEvents As Long

    Friend Sub New(warningElapsedRegressionPercent As Double,
                   failureElapsedRegressionPercent As Double,
                   warningPressureIncreaseEvents As Long,
                   failurePressureIncreaseEvents As Long)
        _WarningElapsedRegressionPercent = Math.Max(0R, warningElapsedRegressionPercent)
        ' The failure level is raised to at least the clamped warning level. Example: warning 20
        ' and failure 10 give failure 20, so a failure threshold can never be stricter than its
        ' warning.
        _FailureElapsedRegressionPercent = Math.Max(_WarningElapsedRegressionPercent, failureElapsedRegressionPercent)
        _WarningPressureIncreaseEvents = Math.Max(0L, warningPressureIncreaseEvents)
        ' The same ordering rule applies to event counts. Example: warning -3 and failure 2 clamp
        ' to 0 and 2.
        _FailurePressureIncreaseEvents = Math.Max(_WarningPressureIncreaseEvents, failurePressureIncreaseEvents)
    End Sub

    Friend ReadOnly Property WarningElapsedRegressionPercent As Double
        Get
            Return _WarningElapsedRegressionPercent
        End Get
    End Property

    Friend ReadOnly Property FailureElapsedRegressionPercent As Double
        Get
            Return _FailureElapsedRegressionPercent
        End Get
    End Property

    Friend ReadOnly Property WarningPressureIncreaseEvents As Long
        Get
            Return _WarningPressureIncreaseEvents
        End Get
    End Property

    Friend ReadOnly Property FailurePressureIncreaseEvents As Long
        Get
            Return _FailurePressureIncreaseEvents
        End Get
    End Property

    Friend ReadOnly Property IsCommercialRegressionPolicy As Boolean
        Get
            ' Because of the constructor's clamping, both comparisons hold for every instance
            ' built through it.
            Return FailureElapsedRegressionPercent >= WarningElapsedRegressionPercent AndAlso
                   FailurePressureIncreaseEvents >= WarningPressureIncreaseEvents
        End Get
    End Property

    ''' <summary>
    ''' Uses 15% and 35% for elapsed time and 5 and 20 events for pressure. None of these are
    ''' changed by clamping.
    ''' </summary>
    Friend Shared Function CreateDefault() As DRAVOLIOPerformanceRegressionTolerancePolicy
        Return New DRAVOLIOPerformanceRegressionTolerancePolicy(DefaultWarningElapsedRegressionPercent,
                                                           DefaultFailureElapsedRegressionPercent,
                                                           DefaultWarningPressureIncreaseEvents,
                                                           DefaultFailurePressureIncreaseEvents)
    End Function
End Class

End Namespace
