' Holds the value objects a diagnostics dashboard renders: a layout-pass snapshot, a summary of a
' performance baseline report, and individual display metrics. Each constructor normalizes its
' input, turning null strings into empty ones and clamping negative counts and values to zero, so
' the read-only properties need no further guards. The baseline summary comes only from
' FromReport, which copies a report's counts and derives one awareness status from them, or from
' the shared Unavailable instance when there is no report. Metrics format their own value for
' display using the invariant culture.
Imports System.Globalization
Imports ZenleNor.Performance

Namespace ZenleNor.DiagnosticsDashboard

    Friend NotInheritable Class DRAVOLIODiagnosticsDashboardLayoutSnapshot
        ''' <summary>
        ''' Shared placeholder with FactsAvailable False, telling consumers that no layout facts
        ''' were gathered; FromCounts is the way to mark counts as real.
        ''' </summary>
        Friend Shared ReadOnly Empty As New DRAVOLIODiagnosticsDashboardLayoutSnapshot(0L, 0, "", False)

        Private _LayoutPassCount As Long
        Private _ElementCount As Integer
        Private _OwnerName As String
        Private _FactsAvailable As Boolean

        Friend Sub New(layoutPassCount As Long, elementCount As Integer, ownerName As String, factsAvailable As Boolean)
            ' Negative inputs are clamped to zero, so neither count is ever negative.
            _LayoutPassCount = Math.Max(0L, layoutPassCount)
            _ElementCount = Math.Max(0, elementCount)
            _OwnerName = If(ownerName, String.Empty)
            _FactsAvailable = factsAvailable
        End Sub

        Friend ReadOnly Property LayoutPassCount As Long
            Get
                Return _LayoutPassCount
            End Get
        End Property

        Friend ReadOnly Property ElementCount As Integer
            Get
                Return _ElementCount
            End Get
        End Property

        Friend ReadOnly Property OwnerName As String
            Get
                Return _OwnerName
            End Get
        End Property

        Friend ReadOnly Property FactsAvailable As Boolean
            Get
                Return _FactsAvailable
            End Get
        End Property

        Friend ReadOnly Property HasElementFacts As Boolean
            Get
                Return FactsAvailable AndAlso
                       Not (ElementCount < 0)
            End Get
        End Property

        ''' <summary>
        ''' Always marks facts as available, unlike Empty; negative counts are still clamped to zero
        ''' by the constructor.
        ''' </summary>
        Friend Shared Function FromCounts(layoutPassCount As Long,
                                          elementCount As Integer,
                                          ownerName As String) As DRAVOLIODiagnosticsDashboardLayoutSnapshot
            Return New DRAVOLIODiagnosticsDashboardLayoutSnapshot(layoutPassCount, elementCount, ownerName, True)
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIODiagnosticsDashboardBaselineReference
        ''' <summary>
        ''' FromReport returns this for a null report; its Unavailable status makes IsAvailable
        ''' False and so suppresses the regression warning.
        ''' </summary>
        Friend Shared ReadOnly Unavailable As New DRAVOLIODiagnosticsDashboardBaselineReference(
            String.Empty,
            String.Empty,
            0,
            0,
            0,
            0,
            0,
            0,
            False,
            DRAVOLIODiagnosticsDashboardBaselineAwarenessStatus.Unavailable)

        Private _BenchmarkName As String
        Private _BaselineId As String
        Private _EntryCount As Integer
        Private _RequiredBenchmarkCount As Integer
        Private _ReadyEntryCount As Integer
        Private _PassedCount As Integer
        Private _WarningCount As Integer
        Private _FailedCount As Integer
        Private _ReadyForRegressionComparison As Boolean
        Private _Status As DRAVOLIODiagnosticsDashboardBaselineAwarenessStatus

        ''' <summary>
        ''' The constructor is private, so instances come only from FromReport or Unavailable, and
        ''' Status is always either Unavailable or derived from a report's counts.
        ''' </summary>
        Private Sub New(benchmarkName As String,
                        baselineId As String,
                        entryCount As Integer,
                        requiredBenchmarkCount As Integer,
                        readyEntryCount As Integer,
                        passedCount As Integer,
                        warningCount As Integer,
                        failedCount As Integer,
                        readyForRegressionComparison As Boolean,
                        status As DRAVOLIODiagnosticsDashboardBaselineAwarenessStatus)
            ' Names are trimmed as well as null-guarded, so surrounding whitespace from the report
            ' is dropped.
            _BenchmarkName = If(benchmarkName, String.Empty).Trim()
            _BaselineId = If(baselineId, String.Empty).Trim()
            ' Counts below zero are stored as zero.
            _EntryCount = Math.Max(0, entryCount)
            _RequiredBenchmarkCount = Math.Max(0, requiredBenchmarkCount)
            _ReadyEntryCount = Math.Max(0, readyEntryCount)
            _PassedCount = Math.Max(0, passedCount)
            _WarningCount = Math.Max(0, warningCount)
            _FailedCount = Math.Max(0, failedCount)
            _ReadyForRegressionComparison = readyForRegressionComparison
            _Status = status
        End Sub

        Friend ReadOnly Property BenchmarkName As String
            Get
                Return _BenchmarkName
            End Get
        End Property

        Friend ReadOnly Property BaselineId As String
            Get
                Return _BaselineId
            End Get
        End Property

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _EntryCount
            End Get
        End Property

        Friend ReadOnly Property RequiredBenchmarkCount As Integer
            Get
                Return _RequiredBenchmarkCount
            End Get
        End Property

        Friend ReadOnly Property ReadyEntryCount As Integer
            Get
                Return _ReadyEntryCount
            End Get
        End Property

        Friend ReadOnly Property PassedCount As Integer
            Get
                Return _PassedCount
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return _WarningCount
            End Get
        End Property

        Friend ReadOnly Property FailedCount As Integer
            Get
                Return _FailedCount
            End Get
        End Property

        Friend ReadOnly Property ReadyForRegressionComparison As Boolean
            Get
                Return _ReadyForRegressionComparison
            End Get
        End Property

        Friend ReadOnly Property Status As DRAVOLIODiagnosticsDashboardBaselineAwarenessStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property IsAvailable As Boolean
            Get
                Return Status <> DRAVOLIODiagnosticsDashboardBaselineAwarenessStatus.Unavailable
            End Get
        End Property

        Friend ReadOnly Property HasRequiredCoverage As Boolean
            Get
                ' Requires a nonzero requirement, so with RequiredBenchmarkCount 0 this is False
                ' even when entries exist. With 5 required and 5 entries it is True; with 4
                ' entries it is False.
                Return EntryCount >= RequiredBenchmarkCount AndAlso RequiredBenchmarkCount > 0
            End Get
        End Property

        Friend ReadOnly Property HasRegressionRiskWarning As Boolean
            Get
                ' For an available reference, a missing readiness flag, any warning or any failure
                ' raises this; the Unavailable instance never does, even though its readiness flag
                ' is False.
                Return IsAvailable AndAlso
                       (Not ReadyForRegressionComparison OrElse
                        WarningCount > 0 OrElse
                        FailedCount > 0)
            End Get
        End Property

        Friend Shared Function FromReport(report As DRAVOLIOPerformanceBaselineBenchmarkReport) As DRAVOLIODiagnosticsDashboardBaselineReference
            If report Is Nothing Then Return Unavailable

            Dim itsStatus As DRAVOLIODiagnosticsDashboardBaselineAwarenessStatus
            ' Status precedence is failure, then warning, then incomplete coverage, then Ready. A
            ' report with 1 failure and 3 warnings gives FailedBaseline; one with no failures or
            ' warnings that is not ready gives IncompleteCoverage.
            If report.FailedCount > 0 Then
                itsStatus = DRAVOLIODiagnosticsDashboardBaselineAwarenessStatus.FailedBaseline
            ElseIf report.WarningCount > 0 Then
                itsStatus = DRAVOLIODiagnosticsDashboardBaselineAwarenessStatus.WarningBaseline
            ElseIf Not report.ReadyForRegressionComparison Then
                itsStatus = DRAVOLIODiagnosticsDashboardBaselineAwarenessStatus.IncompleteCoverage
            Else
                itsStatus = DRAVOLIODiagnosticsDashboardBaselineAwarenessStatus.Ready
            End If

            ' Counts pass through the private constructor, which clamps negative values to zero;
            ' the status was chosen above from the report's unclamped counts.
            Return New DRAVOLIODiagnosticsDashboardBaselineReference(
                report.BenchmarkName,
                report.BaselineId,
                report.EntryCount,
                report.RequiredBenchmarkCount,
                report.ReadyEntryCount,
                report.PassedCount,
                report.WarningCount,
                report.FailedCount,
                report.ReadyForRegressionComparison,
                itsStatus)
        End Function

    End Class

    ''' <summary>
    ''' One dashboard value with its unit, source and warning flag; there are no setters, so it
    ''' cannot change after construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODiagnosticsDashboardMetric
        Private _Kind As DRAVOLIODiagnosticsDashboardMetricKind
        Private _Title As String
        Private _Value As Double
        Private _UnitName As String
        Private _SourceName As String
        Private _IsAvailable As Boolean
        Private _IsWarning As Boolean
        Private _Description As String

        Friend Sub New(kind As DRAVOLIODiagnosticsDashboardMetricKind,
                       title As String,
                       value As Double,
                       unitName As String,
                       sourceName As String,
                       isAvailable As Boolean,
                       isWarning As Boolean,
                       description As String)
            _Kind = kind
            _Title = If(title, String.Empty)
            ' Negative values are stored as zero, so they display as 0.
            _Value = Math.Max(0.0, value)
            _UnitName = If(unitName, String.Empty)
            _SourceName = If(sourceName, String.Empty)
            _IsAvailable = isAvailable
            _IsWarning = isWarning
            _Description = If(description, String.Empty)
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIODiagnosticsDashboardMetricKind
            Get
                Return _Kind
            End Get
        End Property

        Friend ReadOnly Property Title As String
            Get
                Return _Title
            End Get
        End Property

        Friend ReadOnly Property Value As Double
            Get
                Return _Value
            End Get
        End Property

        Friend ReadOnly Property UnitName As String
            Get
                Return _UnitName
            End Get
        End Property

        Friend ReadOnly Property SourceName As String
            Get
                Return _SourceName
            End Get
        End Property

        Friend ReadOnly Property IsAvailable As Boolean
            Get
                Return _IsAvailable
            End Get
        End Property

        Friend ReadOnly Property IsWarning As Boolean
            Get
                Return _IsWarning
            End Get
        End Property

        Friend ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property

        Friend ReadOnly Property DisplayValue As String
            Get
                ' An unavailable metric shows n/a whatever its stored value.
                If Not IsAvailable Then Return "n/a"

                ' The value is rounded to three decimals and formatted with the invariant culture,
                ' so the decimal separator is always a dot. For example, 1.23456 with unit ms
                ' shows 1.235 ms, and 2.0 shows 2 because the 0.### pattern drops trailing zeros.
                Dim itsNumberText = Math.Round(Value, 3).ToString("0.###", CultureInfo.InvariantCulture)
                ' A blank or whitespace-only unit leaves the number on its own, with no trailing
                ' space.
                Return If(String.IsNullOrWhiteSpace(UnitName), itsNumberText, itsNumberText & " " & UnitName)
            End Get
        End Property

    End Class

End Namespace
