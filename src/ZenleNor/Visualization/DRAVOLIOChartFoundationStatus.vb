' Eight chart foundation states; Empty is 0 and the default, Ready is 6, and PartiallyReady
' follows it at 7.
Namespace ZenleNor.Visualization
    Friend Enum DRAVOLIOChartFoundationStatus
        Empty
        InvalidDefinition
        MissingViewport
        MissingSeries
        MissingData
        UnsupportedChartKind
        Ready
        PartiallyReady
    End Enum
End Namespace
