Namespace ZenleNor.Visualization
    Friend Enum DRAVOLIOChartKind
        ''' <summary>
        ''' Unknown is 0; Bar is 2 here but 1 in DRAVOLIOChartVisualPrimitiveKind.
        ''' </summary>
        Unknown
        Line
        Bar
        Pie
        Donut
        Kpi
        Sparkline
    End Enum
End Namespace
