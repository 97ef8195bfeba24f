Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel

Namespace ZenleNor.Visualization

''' <summary>
''' One named, immutable list of chart points. Nothing points are dropped at construction.
''' </summary>
Friend NotInheritable Class DRAVOLIOChartSeries
    Private ReadOnly _points As IReadOnlyList(Of DRAVOLIOChartDataPoint)

    ''' <summary>
    ''' Key and label are trimmed, and Nothing becomes an empty string, so a key that is blank or
    ''' only whitespace ends with length zero and later fails IsValid.
    ''' </summary>
    Friend Sub New(seriesKey As String, label As String, points As IEnumerable(Of DRAVOLIOChartDataPoint))
        Me._SeriesKey = DRAVOLIOChartDataPoint.NormalizeText(seriesKey)
        Me._Label = DRAVOLIOChartDataPoint.NormalizeText(label)
        Dim kept As New List(Of DRAVOLIOChartDataPoint)()
        If points IsNot Nothing Then
            ' The input is enumerated once and copied here, so later changes to the source
            ' collection never reach this series; Nothing entries are skipped, so three points
            ' with one Nothing give PointCount 2.
            kept.AddRange(points.Where(Function(point As DRAVOLIOChartDataPoint) point IsNot Nothing))
        End If
        Me._points = New ReadOnlyCollection(Of DRAVOLIOChartDataPoint)(kept)
    End Sub

    Friend ReadOnly Property SeriesKey As String
    Friend ReadOnly Property Label As String

    Friend ReadOnly Property Points As IReadOnlyList(Of DRAVOLIOChartDataPoint)
        Get
            Return Me._points
        End Get
    End Property

    Friend ReadOnly Property PointCount As Integer
        Get
            Return Me._points.Count
        End Get
    End Property

    ''' <summary>
    ''' Needs a key, at least one point, and finite values (the trend too, where a point has one).
    ''' </summary>
    Friend ReadOnly Property IsValid As Boolean
        Get
            ' Construction never rejects bad data, so callers check validity here. A point holding
            ' NaN or an infinity makes the whole series invalid. A trend is checked only when
            ' HasSecondaryValue is set, since otherwise its stored value is just 0.
            Return Me.SeriesKey.Length > 0 AndAlso
                   Me.PointCount > 0 AndAlso
                   Me._points.All(Function(point As DRAVOLIOChartDataPoint) DRAVOLIOChartDataPoint.IsFinite(point.Value) AndAlso
                                      (Not point.HasSecondaryValue OrElse DRAVOLIOChartDataPoint.IsFinite(point.SecondaryValue)))
        End Get
    End Property

    Friend Shared Function Create(seriesKey As String, label As String, points As IEnumerable(Of DRAVOLIOChartDataPoint)) As DRAVOLIOChartSeries
        Return New DRAVOLIOChartSeries(seriesKey, label, points)
    End Function
End Class

End Namespace
