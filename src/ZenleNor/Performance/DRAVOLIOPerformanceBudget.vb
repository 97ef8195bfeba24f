' Holds one named, immutable timing budget whose constructor clamps its millisecond thresholds.
Namespace ZenleNor.Performance
    Friend NotInheritable Class DRAVOLIOPerformanceBudget
        Friend Sub New(kind As DRAVOLIOPerformanceBudgetKind,
                       name As String,
                       targetMs As Double,
                       warningMs As Double)
            Me.Kind = kind
            Me.Name = If(name, String.Empty)
            Me.TargetMs = Math.Max(0R, targetMs)
            ' Compares against the already clamped TargetMs, so WarningMs never falls below it:
            ' target -5 and warning 3 give 0 and 3, while target 10 and warning 4 give 10 and 10.
            Me.WarningMs = Math.Max(Me.TargetMs, warningMs)
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOPerformanceBudgetKind

        Friend ReadOnly Property Name As String

        Friend ReadOnly Property TargetMs As Double

        Friend ReadOnly Property WarningMs As Double
    End Class
End Namespace
