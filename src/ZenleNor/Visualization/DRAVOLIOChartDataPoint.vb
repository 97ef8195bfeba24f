Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Visualization

''' <summary>
''' One immutable chart value with its key and label. A KPI point also carries a trend as its
''' secondary value.
''' </summary>
Friend NotInheritable Class DRAVOLIOChartDataPoint
    Friend Sub New(key As String, label As String, value As Double, secondaryValue As Double, hasSecondaryValue As Boolean)
        Me._Key = NormalizeText(key)
        Me._Label = NormalizeText(label)
        Me._Value = value
        Me._SecondaryValue = If(hasSecondaryValue, secondaryValue, 0R)
        Me._HasSecondaryValue = hasSecondaryValue
    End Sub

    Friend ReadOnly Property Key As String
    Friend ReadOnly Property Label As String
    Friend ReadOnly Property Value As Double
    Friend ReadOnly Property SecondaryValue As Double
    Friend ReadOnly Property HasSecondaryValue As Boolean

    Friend Shared Function WithLabel(key As String, label As String, value As Double) As DRAVOLIOChartDataPoint
        Return New DRAVOLIOChartDataPoint(key, label, value, 0R, False)
    End Function

    Friend Shared Function WithTrend(key As String, label As String, value As Double, trendValue As Double) As DRAVOLIOChartDataPoint
        Return New DRAVOLIOChartDataPoint(key, label, value, trendValue, True)
    End Function

    ''' <summary>
    ''' NaN and both infinities are not finite.
    ''' </summary>
    Friend Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string, and other text is trimmed.
    ''' </summary>
    Friend Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function
End Class

End Namespace
