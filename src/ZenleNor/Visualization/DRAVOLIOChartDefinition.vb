' Builds an immutable description of one chart: its kind, title, two axis labels, a donut hole
' ratio and a read-only list of series. The constructor passes every text through
' DRAVOLIOChartDataPoint.NormalizeText, clamps the ratio and drops null series before storing
' them. The shared factory methods fix the kind. The single-series factories wrap their argument
' in a one-element array. SeriesCount, DataPointCount and IsValid are recomputed from the stored
' series on every read.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel

Namespace ZenleNor.Visualization

Friend NotInheritable Class DRAVOLIOChartDefinition
    Private ReadOnly _series As IReadOnlyList(Of DRAVOLIOChartSeries)

    ''' <summary>
    ''' donutHoleRatio is clamped into [0.2, 0.85], so 0.1 becomes 0.2, 0.9 becomes 0.85, and the
    ''' default 0.55 passes unchanged; the ratio is stored for every kind, not only Donut.
    ''' </summary>
    Friend Sub New(kind As DRAVOLIOChartKind, title As String, series As IEnumerable(Of DRAVOLIOChartSeries), Optional categoryAxisLabel As String = "", Optional valueAxisLabel As String = "", Optional donutHoleRatio As Double = 0.55R)
        Me._Kind = kind
        Me._Title = DRAVOLIOChartDataPoint.NormalizeText(title)
        Me._CategoryAxisLabel = DRAVOLIOChartDataPoint.NormalizeText(categoryAxisLabel)
        Me._ValueAxisLabel = DRAVOLIOChartDataPoint.NormalizeText(valueAxisLabel)
        Me._DonutHoleRatio = Clamp(donutHoleRatio, 0.2R, 0.85R)
        ' NormalizeSeries returns a new list, so later changes to the caller's sequence do not
        ' reach the wrapped collection.
        Me._series = New ReadOnlyCollection(Of DRAVOLIOChartSeries)(NormalizeSeries(series))
    End Sub

    Friend ReadOnly Property Kind As DRAVOLIOChartKind
    Friend ReadOnly Property Title As String
    Friend ReadOnly Property CategoryAxisLabel As String
    Friend ReadOnly Property ValueAxisLabel As String
    Friend ReadOnly Property DonutHoleRatio As Double
    Friend ReadOnly Property Series As IReadOnlyList(Of DRAVOLIOChartSeries)
        Get
            Return Me._series
        End Get
    End Property

    Friend ReadOnly Property SeriesCount As Integer
        Get
            Return Me._series.Count
        End Get
    End Property

    Friend ReadOnly Property DataPointCount As Integer
        Get
            ' Adds up each series' PointCount, which gives 0 when no series survived
            ' normalization.
            Return Me._series.Sum(Function(seriesItem As DRAVOLIOChartSeries) seriesItem.PointCount)
        End Get
    End Property

    Friend ReadOnly Property IsSupportedKind As Boolean
        Get
            Return Me.Kind = DRAVOLIOChartKind.Line OrElse
                   Me.Kind = DRAVOLIOChartKind.Bar OrElse
                   Me.Kind = DRAVOLIOChartKind.Pie OrElse
                   Me.Kind = DRAVOLIOChartKind.Donut OrElse
                   Me.Kind = DRAVOLIOChartKind.Kpi OrElse
                   Me.Kind = DRAVOLIOChartKind.Sparkline
        End Get
    End Property

    Friend ReadOnly Property IsValid As Boolean
        Get
            ' AndAlso stops at the first failing test, so an unsupported kind or an empty title is
            ' rejected before any series is inspected.
            Return Me.IsSupportedKind AndAlso
                   Me.Title.Length > 0 AndAlso
                   Me.SeriesCount > 0 AndAlso
                   Me.DataPointCount > 0 AndAlso
                   Me._series.All(Function(seriesItem As DRAVOLIOChartSeries) seriesItem.IsValid)
        End Get
    End Property

    Friend Shared Function Line(title As String, ParamArray series() As DRAVOLIOChartSeries) As DRAVOLIOChartDefinition
        Return New DRAVOLIOChartDefinition(DRAVOLIOChartKind.Line, title, series)
    End Function

    Friend Shared Function Bar(title As String, ParamArray series() As DRAVOLIOChartSeries) As DRAVOLIOChartDefinition
        Return New DRAVOLIOChartDefinition(DRAVOLIOChartKind.Bar, title, series)
    End Function

    Friend Shared Function Pie(title As String, series As DRAVOLIOChartSeries) As DRAVOLIOChartDefinition
        ' A Nothing argument becomes a one-element array holding Nothing; NormalizeSeries removes
        ' it, which leaves zero series and makes IsValid False.
        Return New DRAVOLIOChartDefinition(DRAVOLIOChartKind.Pie, title, {series})
    End Function

    Friend Shared Function Donut(title As String, series As DRAVOLIOChartSeries) As DRAVOLIOChartDefinition
        Return New DRAVOLIOChartDefinition(DRAVOLIOChartKind.Donut, title, {series})
    End Function

    Friend Shared Function Kpi(title As String, series As DRAVOLIOChartSeries) As DRAVOLIOChartDefinition
        Return New DRAVOLIOChartDefinition(DRAVOLIOChartKind.Kpi, title, {series})
    End Function

    Friend Shared Function Sparkline(title As String, series As DRAVOLIOChartSeries) As DRAVOLIOChartDefinition
        Return New DRAVOLIOChartDefinition(DRAVOLIOChartKind.Sparkline, title, {series})
    End Function

    ''' <summary>
    ''' Always returns a non-null list. Order and duplicates are kept and only null entries are
    ''' skipped; a Nothing sequence gives an empty list.
    ''' </summary>
    Private Shared Function NormalizeSeries(series As IEnumerable(Of DRAVOLIOChartSeries)) As List(Of DRAVOLIOChartSeries)
        Dim result As New List(Of DRAVOLIOChartSeries)()
        If series Is Nothing Then
            Return result
        End If

        For Each item As DRAVOLIOChartSeries In series
            If item IsNot Nothing Then
                result.Add(item)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Every comparison with NaN is false, so a NaN value passes through both tests and is returned
    ''' unchanged.
    ''' </summary>
    Private Shared Function Clamp(value As Double, minimum As Double, maximum As Double) As Double
        If value < minimum Then Return minimum
        If value > maximum Then Return maximum
        Return value
    End Function

End Class

End Namespace
