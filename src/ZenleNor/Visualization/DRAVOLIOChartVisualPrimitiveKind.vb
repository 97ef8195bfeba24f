' Ten chart primitive kinds; Unknown is 0 and Bar is 1, unlike DRAVOLIOChartKind, where Bar is 2.
Namespace ZenleNor.Visualization
    Friend Enum DRAVOLIOChartVisualPrimitiveKind
        Unknown
        Bar
        LineSegment
        LinePoint
        PieSlice
        DonutSlice
        KpiValue
        KpiTrend
        SparklineSegment
        SparklinePoint
    End Enum
End Namespace
