' Aggregates the per-scenario regression entries into one report with a count per status and an
' overall status. The constructor drops null entries, freezes the rest in a read-only collection,
' normalises the ids and tallies the statuses into five buckets. It computes the overall status
' last, because CalculateReportStatus reads the counters and ready flags set before it. The
' release flags combine the suite-level ready flags, coverage of every benchmark kind and the
' failure count; warnings alone block neither flag.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Performance

    ''' <summary>
    ''' Reporte canónico de regresión entre una suite baseline y una suite actual.
    ''' Verdad sustentada:
    ''' - La comparación solo puede ser apta si ambos reports compartieron evidencia válida.
    ''' - Una regresión comercial puede mantenerse abierta si existen casos incompletos o solo warnings,
    '''   aunque no existan failures.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceBaselineRegressionReport

        Friend Sub New(entries As IEnumerable(Of DRAVOLIOPerformanceBaselineRegressionEntry),
                       baselineId As String,
                       currentId As String,
                       comparisonId As String,
                       baselineReady As Boolean,
                       currentReady As Boolean,
                       policy As DRAVOLIOPerformanceRegressionTolerancePolicy)

            ' Entries are copied into a list the report owns, so later changes to the caller's
            ' sequence do not alter the counts computed here.
            Dim entryList As New List(Of DRAVOLIOPerformanceBaselineRegressionEntry)
            Dim withinCount As Integer
            Dim warningTotal As Integer
            Dim failedTotal As Integer
            Dim missingCount As Integer
            Dim incompleteCount As Integer

            If entries IsNot Nothing Then
                For Each entry As DRAVOLIOPerformanceBaselineRegressionEntry In entries
                    If entry IsNot Nothing Then
                        entryList.Add(entry)
                    End If
                Next

            End If

            Me._entries = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOPerformanceBaselineRegressionEntry)(entryList)
            ' Null ids become empty strings and surrounding whitespace is removed, so a blank
            ' comparison id reads as empty when the gate checks it.
            Me.BaselineId = If(baselineId, String.Empty).Trim()
            Me.CurrentId = If(currentId, String.Empty).Trim()
            Me.ComparisonId = If(comparisonId, String.Empty).Trim()
            Me.BaselineReadyForComparison = baselineReady
            Me.CurrentReadyForComparison = currentReady
            Me.Policy = If(policy, DRAVOLIOPerformanceRegressionTolerancePolicy.CreateDefault())
            ' Each status lands in at most one bucket: missing baseline and missing current share
            ' a bucket, as do incomplete evidence and incompatible mapping. NotCompared, or any
            ' other status, is counted in none, so the buckets need not add up to EntryCount.
            For Each entry As DRAVOLIOPerformanceBaselineRegressionEntry In Me._entries
                If entry.Status = DRAVOLIOPerformanceBaselineRegressionStatus.WithinTolerance Then
                    withinCount += 1

                End If
                If entry.Status = DRAVOLIOPerformanceBaselineRegressionStatus.WarningRegression Then
                    warningTotal += 1

                End If
                If entry.Status = DRAVOLIOPerformanceBaselineRegressionStatus.FailedRegression Then
                    failedTotal += 1

                End If
                If entry.Status = DRAVOLIOPerformanceBaselineRegressionStatus.MissingBaselineEntry OrElse
                   entry.Status = DRAVOLIOPerformanceBaselineRegressionStatus.MissingCurrentEntry Then
                    missingCount += 1

                End If
                If entry.Status = DRAVOLIOPerformanceBaselineRegressionStatus.IncompleteEvidence OrElse
                   entry.Status = DRAVOLIOPerformanceBaselineRegressionStatus.IncompatibleScenarioMapping Then
                    incompleteCount += 1

                End If
            Next
            Me.WithinToleranceCount = withinCount
            Me.WarningCount = warningTotal
            Me.FailedCount = failedTotal
            Me.MissingEntryCount = missingCount
            Me.IncompleteEntryCount = incompleteCount
            Me.Status = Me.CalculateReportStatus()

        End Sub

        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOPerformanceBaselineRegressionEntry)
        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOPerformanceBaselineRegressionEntry)
            Get
                Return Me._entries

            End Get
        End Property

        Friend ReadOnly Property BaselineId As String

        Friend ReadOnly Property CurrentId As String

        Friend ReadOnly Property ComparisonId As String

        Friend ReadOnly Property BaselineReadyForComparison As Boolean

        Friend ReadOnly Property CurrentReadyForComparison As Boolean

        Friend ReadOnly Property Policy As DRAVOLIOPerformanceRegressionTolerancePolicy

        Friend ReadOnly Property WithinToleranceCount As Integer

        Friend ReadOnly Property WarningCount As Integer

        Friend ReadOnly Property FailedCount As Integer

        Friend ReadOnly Property MissingEntryCount As Integer

        Friend ReadOnly Property IncompleteEntryCount As Integer

        Friend ReadOnly Property Status As DRAVOLIOPerformanceBaselineRegressionStatus

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return Me._entries.Count

            End Get
        End Property

        ''' <summary>
        ''' Every value of the benchmark kind enumeration counts as one required comparison,
        ''' matching the one entry per kind that the comparator produces.
        ''' </summary>
        Friend ReadOnly Property RequiredComparisonCount As Integer
            Get
                Return [Enum].GetValues(GetType(DRAVOLIOPerformanceBaselineBenchmarkKind)).Length

            End Get
        End Property

        ''' <summary>
        ''' Coverage requires one entry per kind and no missing, incomplete or incompatible entries.
        ''' For example, with five kinds and five entries, one of which has MissingCurrentEntry,
        ''' coverage is False.
        ''' </summary>
        Friend ReadOnly Property HasRequiredComparisonCoverage As Boolean
            Get
                Return Me.EntryCount = Me.RequiredComparisonCount AndAlso
                       Me.MissingEntryCount = 0 AndAlso
                       Me.IncompleteEntryCount = 0

            End Get
        End Property

        Friend ReadOnly Property HasRegressionWarnings As Boolean
            Get
                Return Me.WarningCount > 0

            End Get
        End Property

        Friend ReadOnly Property HasRegressionFailures As Boolean
            Get
                Return Me.FailedCount > 0

            End Get
        End Property

        ''' <summary>
        ''' Warnings never block. The report blocks when either suite was not ready, when coverage
        ''' is incomplete, or when any entry failed.
        ''' </summary>
        Friend ReadOnly Property BlocksCommercialRelease As Boolean
            Get
                Return Not Me.BaselineReadyForComparison OrElse
                       Not Me.CurrentReadyForComparison OrElse
                       Not Me.HasRequiredComparisonCoverage OrElse
                       Me.HasRegressionFailures

            End Get
        End Property

        ''' <summary>
        ''' Stricter than the inverse of BlocksCommercialRelease, because it also needs a non-blank
        ''' comparison id; a report with an empty id can be neither blocking nor ready.
        ''' </summary>
        Friend ReadOnly Property ReadyForCommercialRegressionGate As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Me.ComparisonId) AndAlso
                       Me.BaselineReadyForComparison AndAlso
                       Me.CurrentReadyForComparison AndAlso
                       Me.HasRequiredComparisonCoverage AndAlso
                       Not Me.HasRegressionFailures

            End Get
        End Property

        ''' <summary>
        ''' The precedence is unready or incomplete evidence first, then failure, then warning.
        ''' Missing entries are folded into IncompleteEvidence here, unlike at entry level.
        ''' WithinTolerance needs every entry within tolerance and at least one entry. An empty
        ''' report therefore yields NotCompared, as does one whose entries hold statuses outside the
        ''' counted buckets.
        ''' </summary>
        Private Function CalculateReportStatus() As DRAVOLIOPerformanceBaselineRegressionStatus

            If Not Me.BaselineReadyForComparison OrElse
               Not Me.CurrentReadyForComparison OrElse
               Me.IncompleteEntryCount > 0 OrElse
               Me.MissingEntryCount > 0 Then
                Return DRAVOLIOPerformanceBaselineRegressionStatus.IncompleteEvidence

            End If
            If Me.FailedCount > 0 Then
                Return DRAVOLIOPerformanceBaselineRegressionStatus.FailedRegression

            End If
            If Me.WarningCount > 0 Then
                Return DRAVOLIOPerformanceBaselineRegressionStatus.WarningRegression

            End If
            If Me.WithinToleranceCount = Me.EntryCount AndAlso Me.EntryCount > 0 Then
                Return DRAVOLIOPerformanceBaselineRegressionStatus.WithinTolerance

            End If
            Return DRAVOLIOPerformanceBaselineRegressionStatus.NotCompared

        End Function

    End Class

End Namespace
