' Builds a regression report by pairing each benchmark kind from a baseline suite with the same
' kind from a current suite. Both reports are first indexed by kind. Then every value of the
' benchmark kind enumeration is visited in declaration order, so a kind that is absent from either
' side still yields an entry with a missing status. One tolerance policy instance is resolved up
' front and handed to every entry and to the report, so per-scenario statuses and the report-level
' gate are judged against the same thresholds.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Performance

    ''' <summary>
    ''' Comparación entre una suite de performance baseline y una suite actual.
    ''' Verdad sustentada:
    ''' - La regresión comercial no usa averages aislados.
    ''' - Una suite con evidencia incompleta, escenarios faltantes o incompatibles
    '''   no puede quedar apta para comparación.
    ''' - La comparación operativa y el gate comparten tolerancia.
    ''' - La tolerancia debe vivir en política explícita, no hardcodeada en el comparador.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceBaselineRegressionComparator

        ''' <summary>
        ''' The private constructor keeps the class from being instantiated; it exposes only shared
        ''' methods.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' This overload compares with a freshly created default tolerance policy.
        ''' </summary>
        Friend Shared Function Compare(baselineReport As DRAVOLIOPerformanceBaselineBenchmarkReport,
                                       currentReport As DRAVOLIOPerformanceBaselineBenchmarkReport,
                                       comparisonId As String) As DRAVOLIOPerformanceBaselineRegressionReport

            Return Compare(baselineReport,
                           currentReport,
                           DRAVOLIOPerformanceRegressionTolerancePolicy.CreateDefault(),
                           comparisonId)

        End Function

        Friend Shared Function Compare(baselineReport As DRAVOLIOPerformanceBaselineBenchmarkReport,
                                       currentReport As DRAVOLIOPerformanceBaselineBenchmarkReport,
                                       policy As DRAVOLIOPerformanceRegressionTolerancePolicy,
                                       comparisonId As String) As DRAVOLIOPerformanceBaselineRegressionReport

            ' The policy is resolved once here instead of letting each entry fall back on its own,
            ' so all entries and the report reference the same thresholds.
            Dim tolerancePolicy As DRAVOLIOPerformanceRegressionTolerancePolicy =
                If(policy, DRAVOLIOPerformanceRegressionTolerancePolicy.CreateDefault())
            Dim baselineEntries As Dictionary(Of DRAVOLIOPerformanceBaselineBenchmarkKind, DRAVOLIOPerformanceBaselineBenchmarkEntry) =
                CreateEntryMap(baselineReport)
            Dim currentEntries As Dictionary(Of DRAVOLIOPerformanceBaselineBenchmarkKind, DRAVOLIOPerformanceBaselineBenchmarkEntry) =
                CreateEntryMap(currentReport)
            Dim entries As New List(Of DRAVOLIOPerformanceBaselineRegressionEntry)

            ' The loop is driven from the enumeration rather than from the reports, which gives
            ' exactly one result per kind. A kind that appears in neither report still gets an
            ' entry, and that entry reports MissingBaselineEntry.
            For Each benchmarkKind As DRAVOLIOPerformanceBaselineBenchmarkKind In [Enum].GetValues(GetType(DRAVOLIOPerformanceBaselineBenchmarkKind))
                Dim baselineEntry As DRAVOLIOPerformanceBaselineBenchmarkEntry = Nothing
                Dim currentEntry As DRAVOLIOPerformanceBaselineBenchmarkEntry = Nothing

                ' TryGetValue leaves the variable as Nothing when the kind is absent, and the
                ' entry constructor turns that into a missing status.
                baselineEntries.TryGetValue(benchmarkKind, baselineEntry)
                currentEntries.TryGetValue(benchmarkKind, currentEntry)
                entries.Add(New DRAVOLIOPerformanceBaselineRegressionEntry(benchmarkKind,
                                                                      baselineEntry,
                                                                      currentEntry,
                                                                      tolerancePolicy))

            Next

            ' A null report contributes an empty id and counts as not ready, which later forces
            ' the report status to IncompleteEvidence.
            Return New DRAVOLIOPerformanceBaselineRegressionReport(entries,
                                                              If(baselineReport Is Nothing,
                                                                 String.Empty,
                                                                 baselineReport.BaselineId),
                                                              If(currentReport Is Nothing,
                                                                 String.Empty,
                                                                 currentReport.BaselineId),
                                                              comparisonId,
                                                              baselineReport IsNot Nothing AndAlso
                                                              baselineReport.ReadyForRegressionComparison,
                                                              currentReport IsNot Nothing AndAlso
                                                              currentReport.ReadyForRegressionComparison,
                                                              tolerancePolicy)

        End Function

        ''' <summary>
        ''' Indexes a report's entries by benchmark kind. A null report yields an empty map, so
        ''' every kind later resolves as missing on that side.
        ''' </summary>
        Private Shared Function CreateEntryMap(report As DRAVOLIOPerformanceBaselineBenchmarkReport) As Dictionary(Of DRAVOLIOPerformanceBaselineBenchmarkKind, DRAVOLIOPerformanceBaselineBenchmarkEntry)

            Dim result As New Dictionary(Of DRAVOLIOPerformanceBaselineBenchmarkKind, DRAVOLIOPerformanceBaselineBenchmarkEntry)

            If report Is Nothing Then
                Return result
            End If

            For Each entry As DRAVOLIOPerformanceBaselineBenchmarkEntry In report.Entries
                ' Null entries are skipped. When two entries share a kind, the first one seen is
                ' kept and later ones are ignored rather than raising a duplicate-key error.
                If entry IsNot Nothing AndAlso
                   Not result.ContainsKey(entry.BenchmarkKind) Then
                    result.Add(entry.BenchmarkKind, entry)
                End If
            Next

            Return result

        End Function

    End Class

End Namespace
