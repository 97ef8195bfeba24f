' Holds a fixed set of benchmark entries under a benchmark name and baseline id. It summarizes how
' many entries passed, warned, failed, were measured and were ready, and decides whether the whole
' set may serve in a regression comparison. The constructor copies the input entries and computes
' the counts once. Coverage and duplicate checks run each time they are read.
' ReadyForRegressionComparison requires every required kind to be present exactly once, every
' entry to be ready, and no entry to have failed.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq

Namespace ZenleNor.Performance

Friend NotInheritable Class DRAVOLIOPerformanceBaselineBenchmarkReport
    Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOPerformanceBaselineBenchmarkEntry)
    Private ReadOnly _BenchmarkName As String
    Private ReadOnly _BaselineId As String
    Private ReadOnly _PassedCount As Integer
    Private ReadOnly _WarningCount As Integer
    Private ReadOnly _FailedCount As Integer
    Private ReadOnly _MeasuredCount As Integer
    Private ReadOnly _ReadyEntryCount As Integer
    ''' <summary>
    ''' The five kinds a report must contain for HasRequiredScenarioCoverage. RequiredBenchmarkCount
    ''' is the length of this array.
    ''' </summary>
    Private Shared ReadOnly RequiredKinds() As DRAVOLIOPerformanceBaselineBenchmarkKind = {
        DRAVOLIOPerformanceBaselineBenchmarkKind.DataGridScroll,
        DRAVOLIOPerformanceBaselineBenchmarkKind.TileBoxSelection,
        DRAVOLIOPerformanceBaselineBenchmarkKind.TileBoxScroll,
        DRAVOLIOPerformanceBaselineBenchmarkKind.VirtualizationJump,
        DRAVOLIOPerformanceBaselineBenchmarkKind.ThemeSwitch
    }

    Friend Sub New(entries As IEnumerable(Of DRAVOLIOPerformanceBaselineBenchmarkEntry), benchmarkName As String, baselineId As String)
        ' The entries are copied into a private list, so later changes to the caller's sequence do
        ' not change the report. Nothing entries are dropped, and a Nothing sequence gives an
        ' empty report.
        Dim buffer As New List(Of DRAVOLIOPerformanceBaselineBenchmarkEntry)()
        If entries IsNot Nothing Then
            For Each entry In entries
                If entry Is Nothing Then Continue For
                buffer.Add(entry)
            Next
        End If

        ' Only this read-only wrapper refers to the buffer, so the entries cannot change after
        ' construction.
        _entries = New ReadOnlyCollection(Of DRAVOLIOPerformanceBaselineBenchmarkEntry)(buffer)
        _BenchmarkName = If(benchmarkName, String.Empty).Trim()
        _BaselineId = If(baselineId, String.Empty).Trim()

        ' The counts are computed once here from the entries' own derived properties. An entry
        ' counted as Warning is not counted as Passed.
        Dim passedCount As Integer = 0
        Dim warningCount As Integer = 0
        Dim failedCount As Integer = 0
        Dim measuredCount As Integer = 0
        Dim readyEntryCount As Integer = 0
        For Each entry In _entries
            If entry.Passed Then passedCount += 1
            If entry.HasWarning Then warningCount += 1
            If entry.Failed Then failedCount += 1
            If entry.HasMeasuredNumericValues Then measuredCount += 1
            If entry.ReadyForRegressionComparison Then readyEntryCount += 1
        Next

        _PassedCount = passedCount
        _WarningCount = warningCount
        _FailedCount = failedCount
        _MeasuredCount = measuredCount
        _ReadyEntryCount = readyEntryCount
    End Sub

    Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOPerformanceBaselineBenchmarkEntry)
        Get
            Return _entries
        End Get
    End Property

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

    Friend ReadOnly Property MeasuredCount As Integer
        Get
            Return _MeasuredCount
        End Get
    End Property

    Friend ReadOnly Property ReadyEntryCount As Integer
        Get
            Return _ReadyEntryCount
        End Get
    End Property

    Friend ReadOnly Property RequiredBenchmarkCount As Integer
        Get
            Return RequiredKinds.Length
        End Get
    End Property

    Friend ReadOnly Property EntryCount As Integer
        Get
            Return _entries.Count
        End Get
    End Property

    Friend ReadOnly Property HasDataGridBaseline As Boolean
        Get
            Return ContainsKind(DRAVOLIOPerformanceBaselineBenchmarkKind.DataGridScroll)
        End Get
    End Property

    Friend ReadOnly Property HasTileBoxBaseline As Boolean
        Get
            Return ContainsKind(DRAVOLIOPerformanceBaselineBenchmarkKind.TileBoxSelection) AndAlso
                   ContainsKind(DRAVOLIOPerformanceBaselineBenchmarkKind.TileBoxScroll)
        End Get
    End Property

    Friend ReadOnly Property HasVirtualizationBaseline As Boolean
        Get
            Return ContainsKind(DRAVOLIOPerformanceBaselineBenchmarkKind.VirtualizationJump)
        End Get
    End Property

    Friend ReadOnly Property HasThemeSwitchBaseline As Boolean
        Get
            Return ContainsKind(DRAVOLIOPerformanceBaselineBenchmarkKind.ThemeSwitch)
        End Get
    End Property

    ''' <summary>
    ''' Checks only that each required kind is present, not that it appears once;
    ''' HasNoDuplicateBenchmarkKinds covers that. An empty report fails here.
    ''' </summary>
    Friend ReadOnly Property HasRequiredScenarioCoverage As Boolean
        Get
            For Each kind In RequiredKinds
                If Not ContainsKind(kind) Then Return False
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Example: two DataGridScroll entries make this False even when coverage is complete.
    ''' </summary>
    Friend ReadOnly Property HasNoDuplicateBenchmarkKinds As Boolean
        Get
            Dim seen As New HashSet(Of DRAVOLIOPerformanceBaselineBenchmarkKind)()
            For Each entry In _entries
                If seen.Contains(entry.BenchmarkKind) Then Return False
                seen.Add(entry.BenchmarkKind)
            Next
            Return True
        End Get
    End Property

    Friend ReadOnly Property HasMeasuredNumericValues As Boolean
        Get
            ' An empty report is not treated as measured, even though zero measured entries out of
            ' zero would otherwise match.
            Return EntryCount > 0 AndAlso MeasuredCount = EntryCount
        End Get
    End Property

    Friend ReadOnly Property HasStableCompatibilityProfile As Boolean
        Get
            ' Without this guard the loop below would run over nothing and return True for an
            ' empty report.
            If EntryCount = 0 Then Return False
            For Each entry In _entries
                If Not entry.HasStableCompatibilityProfile Then Return False
            Next
            Return True
        End Get
    End Property

    Friend ReadOnly Property ReadyForRegressionComparison As Boolean
        Get
            ' All conditions must hold. Example: five entries, one per required kind, all ready
            ' and none failed, under a non-blank name and id, gives True. A sixth duplicate entry
            ' or a single failed entry makes it False.
            Return Not String.IsNullOrWhiteSpace(BenchmarkName) AndAlso
                   Not String.IsNullOrWhiteSpace(BaselineId) AndAlso
                   HasRequiredScenarioCoverage AndAlso
                   HasNoDuplicateBenchmarkKinds AndAlso
                   HasMeasuredNumericValues AndAlso
                   HasStableCompatibilityProfile AndAlso
                   ReadyEntryCount = EntryCount AndAlso
                   FailedCount = 0
        End Get
    End Property

    Private Function ContainsKind(kind As DRAVOLIOPerformanceBaselineBenchmarkKind) As Boolean
        For Each entry In _entries
            If entry.BenchmarkKind = kind Then Return True
        Next
        Return False
    End Function
End Class

End Namespace
