' Search box readiness. Ready is 0, so an unset value reads Ready; others name missing routes or a
' parallel path.
Namespace ZenleNor.SearchBoxSystem

    Friend Enum DRAVOLIOSearchBoxAdvancedReadinessStatus
        Ready = 0
        MissingSuggestionRoute = 1
        MissingRecentSearchRoute = 2
        MissingFilterRoute = 3
        MissingDataGridRoute = 4
        MissingBindingRoute = 5
        ParallelSearchPathDetected = 6
    End Enum

End Namespace
