' Static helpers that build benchmark entries and reports and run a regression comparison between
' two reports. Each entry made by CreateEntry carries the official compatibility profile, so it
' meets the profile check in DRAVOLIOPerformanceBaselineBenchmarkEntry. Each report made by
' CreateReport carries the official benchmark name, which satisfies the report's non-blank name
' requirement for ReadyForRegressionComparison. The usual flow is: wrap scenario results in
' entries, group the entries into a report, then compare a baseline report against a current one.
Imports System
Imports System.Collections.Generic

Namespace ZenleNor.Performance

''' <summary>
''' Has only shared members. The private constructor below prevents instantiation.
''' </summary>
Friend NotInheritable Class DRAVOLIOPerformanceBaselineBenchmarkBuilder
    Friend Const OfficialBenchmarkName As String = "ZenleNor Baseline Performance Benchmarks"

    Friend Shared ReadOnly Property OfficialCompatibilityProfile As String
        Get
            ' The entry's HasStableCompatibilityProfile looks for three of the slash- and
            ' semicolon-separated parts of this text, case-insensitively. The trailing DPI part is
            ' not checked, but removing any of the other three parts makes every built entry fail
            ' readiness.
            Return "Windows desktop / WinForms; .NET Framework 4.8; Release|x64; Compatibility Matrix DPI proof set"
        End Get
    End Property

    Private Sub New()
    End Sub

    Friend Shared Function CreateEntry(benchmarkKind As DRAVOLIOPerformanceBaselineBenchmarkKind,
                                       displayName As String,
                                       operationName As String,
                                       warmupIterations As Integer,
                                       measuredIterations As Integer,
                                       totalElapsedMilliseconds As Double,
                                       scenarioResult As DRAVOLIOPerformanceScenarioResult) As DRAVOLIOPerformanceBaselineBenchmarkEntry
        ' Callers cannot pass a profile through this path. The entry constructor trims and clamps
        ' the remaining arguments and throws if scenarioResult or its Snapshot is Nothing.
        Return New DRAVOLIOPerformanceBaselineBenchmarkEntry(benchmarkKind,
                                                        displayName,
                                                        operationName,
                                                        OfficialCompatibilityProfile,
                                                        warmupIterations,
                                                        measuredIterations,
                                                        totalElapsedMilliseconds,
                                                        scenarioResult)
    End Function

    Friend Shared Function CreateReport(entries As IEnumerable(Of DRAVOLIOPerformanceBaselineBenchmarkEntry), baselineId As String) As DRAVOLIOPerformanceBaselineBenchmarkReport
        Return New DRAVOLIOPerformanceBaselineBenchmarkReport(entries, OfficialBenchmarkName, baselineId)
    End Function

    Friend Shared Function CompareRegression(baselineReport As DRAVOLIOPerformanceBaselineBenchmarkReport,
                                             currentReport As DRAVOLIOPerformanceBaselineBenchmarkReport,
                                             comparisonId As String) As DRAVOLIOPerformanceBaselineRegressionReport
        ' Forwards to the comparator without a policy. Any defaults it applies live in
        ' DRAVOLIOPerformanceBaselineRegressionComparator.
        Return DRAVOLIOPerformanceBaselineRegressionComparator.Compare(baselineReport, currentReport, comparisonId)
    End Function

    Friend Shared Function CompareRegression(baselineReport As DRAVOLIOPerformanceBaselineBenchmarkReport,
                                             currentReport As DRAVOLIOPerformanceBaselineBenchmarkReport,
                                             policy As DRAVOLIOPerformanceRegressionTolerancePolicy,
                                             comparisonId As String) As DRAVOLIOPerformanceBaselineRegressionReport
        ' Overload for callers that supply their own tolerance policy, for example one made by
        ' DRAVOLIOPerformanceRegressionTolerancePolicy.CreateDefault or with custom thresholds.
        Return DRAVOLIOPerformanceBaselineRegressionComparator.Compare(baselineReport,
                                                                  currentReport,
                                                                  policy,
                                                                  comparisonId)
    End Function
End Class

End Namespace
