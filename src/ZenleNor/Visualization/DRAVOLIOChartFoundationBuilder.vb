' Turns chart definitions into render plans made only of positioned geometric primitives; no
' drawing happens here. BuildRenderPlan validates a definition and viewport, then dispatches on
' the chart kind to a private builder for bars, lines and sparklines, pie and donut slices, or KPI
' values. The checks here report problems as a Failed plan with a status and message rather than
' by throwing. BuildFoundationSnapshot applies this to a set of definitions against one shared
' viewport, and BuildBasicDashboardFoundationSnapshot feeds it a fixed sample dashboard.
' NormalizeRange is shared by the bar and line builders so their value scaling never divides by
' zero.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Namespace ZenleNor.Visualization

    ''' <summary>
    ''' Internal chart foundation builder for geometry-only render plans.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartFoundationBuilder

        Friend Const OfficialSystemName As String = "ZenleNor Chart / Visualization System Foundation"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The checks run in a fixed order, and the first one that fails decides the status. For
        ''' example, a definition with an unsupported kind and no series reports
        ''' UnsupportedChartKind, not MissingSeries. Only after every check passes does the kind
        ''' select a builder. Line and Sparkline share the line builder and differ only in the
        ''' primitive kinds they emit, while Pie and Donut share one builder through its donut flag.
        ''' </summary>
        Friend Shared Function BuildRenderPlan(definition As DRAVOLIOChartDefinition, viewport As DRAVOLIOChartViewport) As DRAVOLIOChartRenderPlan
            If definition Is Nothing Then
                Return DRAVOLIOChartRenderPlan.Failed(Nothing, viewport, DRAVOLIOChartFoundationStatus.InvalidDefinition, "Chart definition is required.")
            End If

            If viewport Is Nothing OrElse Not viewport.IsValid Then
                Return DRAVOLIOChartRenderPlan.Failed(definition, viewport, DRAVOLIOChartFoundationStatus.MissingViewport, "A valid chart viewport is required.")
            End If

            If Not definition.IsSupportedKind Then
                Return DRAVOLIOChartRenderPlan.Failed(definition, viewport, DRAVOLIOChartFoundationStatus.UnsupportedChartKind, "Chart kind is not supported by the foundation.")
            End If

            If definition.SeriesCount = 0 Then
                Return DRAVOLIOChartRenderPlan.Failed(definition, viewport, DRAVOLIOChartFoundationStatus.MissingSeries, "At least one chart series is required.")
            End If

            If definition.DataPointCount = 0 Then
                Return DRAVOLIOChartRenderPlan.Failed(definition, viewport, DRAVOLIOChartFoundationStatus.MissingData, "At least one data point is required.")
            End If

            If Not definition.IsValid Then
                Return DRAVOLIOChartRenderPlan.Failed(definition, viewport, DRAVOLIOChartFoundationStatus.InvalidDefinition, "The chart definition contains invalid series or values.")
            End If

            Select Case definition.Kind
                Case DRAVOLIOChartKind.Line
                    Return BuildLinePlan(definition, viewport, DRAVOLIOChartVisualPrimitiveKind.LineSegment, DRAVOLIOChartVisualPrimitiveKind.LinePoint)
                Case DRAVOLIOChartKind.Bar
                    Return BuildBarPlan(definition, viewport)
                Case DRAVOLIOChartKind.Pie
                    Return BuildPieOrDonutPlan(definition, viewport, False)
                Case DRAVOLIOChartKind.Donut
                    Return BuildPieOrDonutPlan(definition, viewport, True)
                Case DRAVOLIOChartKind.Kpi
                    Return BuildKpiPlan(definition, viewport)
                Case DRAVOLIOChartKind.Sparkline
                    Return BuildLinePlan(definition, viewport, DRAVOLIOChartVisualPrimitiveKind.SparklineSegment, DRAVOLIOChartVisualPrimitiveKind.SparklinePoint)
                Case Else
                    Return DRAVOLIOChartRenderPlan.Failed(definition, viewport, DRAVOLIOChartFoundationStatus.UnsupportedChartKind, "Chart kind is not supported by the foundation.")
            End Select
        End Function

        ''' <summary>
        ''' Produces one plan per definition in input order, failed plans included, so the
        ''' snapshot's plans line up with the input. A Nothing item gives an InvalidDefinition plan,
        ''' and a Nothing collection gives an empty snapshot.
        ''' </summary>
        Friend Shared Function BuildFoundationSnapshot(definitions As IEnumerable(Of DRAVOLIOChartDefinition), viewport As DRAVOLIOChartViewport, Optional sourceName As String = "Dashboard") As DRAVOLIOChartFoundationSnapshot
            Dim plans As New List(Of DRAVOLIOChartRenderPlan)()

            If definitions IsNot Nothing Then
                For Each definition As DRAVOLIOChartDefinition In definitions
                    plans.Add(BuildRenderPlan(definition, viewport))
                Next
            End If

            Return New DRAVOLIOChartFoundationSnapshot(sourceName, plans.ToArray())
        End Function

        ''' <summary>
        ''' Builds six sample charts on one 320 by 180 viewport. The revenue series feeds both the
        ''' line chart and the sparkline, and the revenue mix series feeds both the pie and the
        ''' donut.
        ''' </summary>
        Friend Shared Function BuildBasicDashboardFoundationSnapshot() As DRAVOLIOChartFoundationSnapshot
            Dim lineSeries As DRAVOLIOChartSeries = DRAVOLIOChartSeries.Create("revenue", "Revenue", New DRAVOLIOChartDataPoint() {
                DRAVOLIOChartDataPoint.WithLabel("jan", "Jan", 120.0R),
                DRAVOLIOChartDataPoint.WithLabel("feb", "Feb", 136.0R),
                DRAVOLIOChartDataPoint.WithLabel("mar", "Mar", 142.0R),
                DRAVOLIOChartDataPoint.WithLabel("apr", "Apr", 155.0R)
            })
            Dim barSeries As DRAVOLIOChartSeries = DRAVOLIOChartSeries.Create("tickets", "Tickets", New DRAVOLIOChartDataPoint() {
                DRAVOLIOChartDataPoint.WithLabel("open", "Open", 18.0R),
                DRAVOLIOChartDataPoint.WithLabel("progress", "In progress", 11.0R),
                DRAVOLIOChartDataPoint.WithLabel("closed", "Closed", 41.0R)
            })
            Dim shareSeries As DRAVOLIOChartSeries = DRAVOLIOChartSeries.Create("mix", "Revenue mix", New DRAVOLIOChartDataPoint() {
                DRAVOLIOChartDataPoint.WithLabel("services", "Services", 52.0R),
                DRAVOLIOChartDataPoint.WithLabel("licenses", "Licenses", 31.0R),
                DRAVOLIOChartDataPoint.WithLabel("support", "Support", 17.0R)
            })
            ' This is a single point with a trend value, so the KPI plan gets both a value
            ' primitive and a trend primitive.
            Dim kpiSeries As DRAVOLIOChartSeries = DRAVOLIOChartSeries.Create("kpi", "Conversion", New DRAVOLIOChartDataPoint() {
                DRAVOLIOChartDataPoint.WithTrend("conversion", "Conversion", 7.8R, 0.6R)
            })

            Dim definitions As IEnumerable(Of DRAVOLIOChartDefinition) = New DRAVOLIOChartDefinition() {
                DRAVOLIOChartDefinition.Line("Monthly revenue", New DRAVOLIOChartSeries() {lineSeries}),
                DRAVOLIOChartDefinition.Bar("Ticket status", New DRAVOLIOChartSeries() {barSeries}),
                DRAVOLIOChartDefinition.Pie("Revenue share", shareSeries),
                DRAVOLIOChartDefinition.Donut("Revenue donut", shareSeries),
                DRAVOLIOChartDefinition.Kpi("Conversion KPI", kpiSeries),
                DRAVOLIOChartDefinition.Sparkline("Revenue sparkline", lineSeries)
            }

            Return BuildFoundationSnapshot(definitions, DRAVOLIOChartViewport.Create(320.0R, 180.0R), "DashboardFoundationHarness")
        End Function

        ''' <summary>
        ''' Every point of every series gets its own slot across the viewport width, in series order
        ''' and then point order. The value range is widened to include zero, so bars grow from a
        ''' zero baseline. With the ticket values 18, 11 and 41, the range is 0 to 41 and the 41 bar
        ''' rises a full viewport height above the bottom. A 320-wide viewport gives slots of about
        ''' 106.67 and bars of about 68.27.
        ''' </summary>
        Private Shared Function BuildBarPlan(definition As DRAVOLIOChartDefinition, viewport As DRAVOLIOChartViewport) As DRAVOLIOChartRenderPlan
            Dim pointItems As New List(Of Tuple(Of DRAVOLIOChartSeries, DRAVOLIOChartDataPoint))()
            For Each seriesItem As DRAVOLIOChartSeries In definition.Series
                For Each pointItem As DRAVOLIOChartDataPoint In seriesItem.Points
                    pointItems.Add(Tuple.Create(seriesItem, pointItem))
                Next
            Next

            If pointItems.Count = 0 Then
                Return DRAVOLIOChartRenderPlan.Failed(definition, viewport, DRAVOLIOChartFoundationStatus.MissingData, "Bar chart requires at least one point.")
            End If

            Dim minValue As Double = Math.Min(0.0R, pointItems.Min(Function(item As Tuple(Of DRAVOLIOChartSeries, DRAVOLIOChartDataPoint)) item.Item2.Value))
            Dim maxValue As Double = Math.Max(0.0R, pointItems.Max(Function(item As Tuple(Of DRAVOLIOChartSeries, DRAVOLIOChartDataPoint)) item.Item2.Value))
            Dim range As Double = NormalizeRange(maxValue - minValue)
            ' The baseline is where zero falls on the vertical scale. It sits at the bottom when
            ' all values are non-negative and moves up when some values are negative.
            Dim baselineY As Double = viewport.Bottom - ((0.0R - minValue) / range * viewport.Height)
            Dim slotWidth As Double = viewport.Width / pointItems.Count
            ' Bars take 64 percent of their slot and are centred in it below. The one-unit minimum
            ' keeps them from vanishing in narrow viewports.
            Dim barWidth As Double = Math.Max(1.0R, slotWidth * 0.64R)
            Dim primitives As New List(Of DRAVOLIOChartVisualPrimitive)()

            For index As Integer = 0 To pointItems.Count - 1
                Dim seriesItem As DRAVOLIOChartSeries = pointItems(index).Item1
                Dim pointItem As DRAVOLIOChartDataPoint = pointItems(index).Item2
                Dim y As Double = viewport.Bottom - ((pointItem.Value - minValue) / range * viewport.Height)
                Dim x As Double = viewport.X + (index * slotWidth) + ((slotWidth - barWidth) / 2.0R)
                ' The top is the smaller of the value position and the baseline position, so a
                ' negative bar starts at the baseline and extends downward. The one-unit minimum
                ' height keeps zero-valued bars visible.
                Dim top As Double = Math.Min(y, baselineY)
                Dim height As Double = Math.Max(1.0R, Math.Abs(baselineY - y))

                primitives.Add(New DRAVOLIOChartVisualPrimitive(DRAVOLIOChartVisualPrimitiveKind.Bar, seriesItem.SeriesKey, pointItem.Key, pointItem.Label, pointItem.Value, x, top, barWidth, height, x + barWidth, top + height, 0.0R, 0.0R, 0.0R, 0.0R, True))
            Next

            Return New DRAVOLIOChartRenderPlan(definition, viewport, primitives.ToArray(), DRAVOLIOChartFoundationStatus.Ready, "Bar chart render plan is ready.")
        End Function

        ''' <summary>
        ''' All series share one vertical scale, from the smallest to the largest value of any
        ''' series, so their lines are comparable; unlike the bar scale, it does not include zero.
        ''' For the revenue values 120, 136, 142 and 155 the range is 35. The value 142 therefore
        ''' sits 22/35 of the height above the bottom, and at index 2 of 4 its x is two thirds of
        ''' the width from the left edge.
        ''' </summary>
        Private Shared Function BuildLinePlan(definition As DRAVOLIOChartDefinition, viewport As DRAVOLIOChartViewport, segmentKind As DRAVOLIOChartVisualPrimitiveKind, pointKind As DRAVOLIOChartVisualPrimitiveKind) As DRAVOLIOChartRenderPlan
            Dim primitives As New List(Of DRAVOLIOChartVisualPrimitive)()
            Dim allValues As Double() = definition.Series.SelectMany(Function(seriesItem As DRAVOLIOChartSeries) seriesItem.Points.Select(Function(point As DRAVOLIOChartDataPoint) point.Value)).ToArray()

            If allValues.Length = 0 Then
                Return DRAVOLIOChartRenderPlan.Failed(definition, viewport, DRAVOLIOChartFoundationStatus.MissingData, "Line chart requires at least one point.")
            End If

            Dim minValue As Double = allValues.Min()
            Dim maxValue As Double = allValues.Max()
            ' If every value is equal, the range falls to 1 and all points land on the bottom
            ' edge.
            Dim range As Double = NormalizeRange(maxValue - minValue)

            For Each seriesItem As DRAVOLIOChartSeries In definition.Series
                Dim points As DRAVOLIOChartDataPoint() = seriesItem.Points.ToArray()
                ' The previous position is reset for each series, so segments connect points
                ' within a series but never join the end of one series to the start of the next.
                Dim previousX As Double = 0.0R
                Dim previousY As Double = 0.0R
                Dim hasPrevious As Boolean = False
                ' Points are spread evenly from the left edge to the right edge. The floor of 1
                ' avoids dividing by zero, and a single point is placed at the horizontal centre
                ' instead.
                Dim denominator As Double = Math.Max(1.0R, CDbl(points.Length - 1))

                For index As Integer = 0 To points.Length - 1
                    Dim pointItem As DRAVOLIOChartDataPoint = points(index)
                    Dim x As Double = If(points.Length = 1, viewport.X + (viewport.Width / 2.0R), viewport.X + ((index / denominator) * viewport.Width))
                    Dim y As Double = viewport.Bottom - ((pointItem.Value - minValue) / range * viewport.Height)

                    If hasPrevious Then
                        ' Each segment is anchored at the previous point, with its width and
                        ' height holding the signed deltas and the current point as its end. It
                        ' carries the current point's key, label and value.
                        primitives.Add(New DRAVOLIOChartVisualPrimitive(segmentKind, seriesItem.SeriesKey, pointItem.Key, pointItem.Label, pointItem.Value, previousX, previousY, x - previousX, y - previousY, x, y, 0.0R, 0.0R, 0.0R, 0.0R, False))
                    End If

                    ' The final flag is set only on the last point of each series.
                    primitives.Add(New DRAVOLIOChartVisualPrimitive(pointKind, seriesItem.SeriesKey, pointItem.Key, pointItem.Label, pointItem.Value, x, y, 0.0R, 0.0R, x, y, 0.0R, 0.0R, 0.0R, 0.0R, index = points.Length - 1))
                    previousX = x
                    previousY = y
                    hasPrevious = True
                Next
            Next

            If primitives.Count = 0 Then
                Return DRAVOLIOChartRenderPlan.Failed(definition, viewport, DRAVOLIOChartFoundationStatus.MissingData, "Line chart produced no primitives.")
            End If

            Return New DRAVOLIOChartRenderPlan(definition, viewport, primitives.ToArray(), DRAVOLIOChartFoundationStatus.Ready, "Line chart render plan is ready.")
        End Function

        ''' <summary>
        ''' Uses only the first series and drops zero and negative values before summing, so the
        ''' slices cover exactly 360 degrees of the positive points. Slices start at -90 degrees and
        ''' follow point order. The mix values 52, 31 and 17 total 100, giving sweeps of 187.2,
        ''' 111.6 and 61.2 degrees that start at -90, 97.2 and 208.8.
        ''' </summary>
        Private Shared Function BuildPieOrDonutPlan(definition As DRAVOLIOChartDefinition, viewport As DRAVOLIOChartViewport, donut As Boolean) As DRAVOLIOChartRenderPlan
            Dim seriesItem As DRAVOLIOChartSeries = definition.Series.FirstOrDefault()

            If seriesItem Is Nothing Then
                Return DRAVOLIOChartRenderPlan.Failed(definition, viewport, DRAVOLIOChartFoundationStatus.MissingSeries, "Pie and donut charts require one series.")
            End If

            Dim points As DRAVOLIOChartDataPoint() = seriesItem.Points.Where(Function(pointItem As DRAVOLIOChartDataPoint) pointItem.Value > 0.0R).ToArray()
            Dim total As Double = points.Sum(Function(pointItem As DRAVOLIOChartDataPoint) pointItem.Value)

            If total <= 0.0R Then
                Return DRAVOLIOChartRenderPlan.Failed(definition, viewport, DRAVOLIOChartFoundationStatus.MissingData, "Pie and donut charts require positive values.")
            End If

            ' The radius is half the shorter viewport side, 90 for a 320 by 180 viewport, with a
            ' floor of 1. A donut scales it by the definition's hole ratio for the inner radius,
            ' while a pie has no hole.
            Dim outerRadius As Double = Math.Max(1.0R, Math.Min(viewport.Width, viewport.Height) / 2.0R)
            Dim innerRadius As Double = If(donut, outerRadius * definition.DonutHoleRatio, 0.0R)
            Dim centerX As Double = viewport.X + (viewport.Width / 2.0R)
            Dim centerY As Double = viewport.Y + (viewport.Height / 2.0R)
            Dim start As Double = -90.0R
            Dim primitives As New List(Of DRAVOLIOChartVisualPrimitive)()
            Dim kind As DRAVOLIOChartVisualPrimitiveKind = If(donut, DRAVOLIOChartVisualPrimitiveKind.DonutSlice, DRAVOLIOChartVisualPrimitiveKind.PieSlice)

            For Each pointItem As DRAVOLIOChartDataPoint In points
                Dim sweep As Double = pointItem.Value / total * 360.0R
                ' The final flag is true only for the first slice added.
                primitives.Add(New DRAVOLIOChartVisualPrimitive(kind, seriesItem.SeriesKey, pointItem.Key, pointItem.Label, pointItem.Value, centerX, centerY, viewport.Width, viewport.Height, centerX, centerY, start, sweep, innerRadius, outerRadius, primitives.Count = 0))
                start += sweep
            Next

            Return New DRAVOLIOChartRenderPlan(definition, viewport, primitives.ToArray(), DRAVOLIOChartFoundationStatus.Ready, If(donut, "Donut chart render plan is ready.", "Pie chart render plan is ready."))
        End Function

        ''' <summary>
        ''' Only the first point of the first series is used, and its value primitive spans the
        ''' whole viewport. A second primitive carrying the point's secondary value is added only
        ''' when the point has one.
        ''' </summary>
        Private Shared Function BuildKpiPlan(definition As DRAVOLIOChartDefinition, viewport As DRAVOLIOChartViewport) As DRAVOLIOChartRenderPlan
            Dim seriesItem As DRAVOLIOChartSeries = definition.Series.FirstOrDefault()

            If seriesItem Is Nothing OrElse seriesItem.PointCount = 0 Then
                Return DRAVOLIOChartRenderPlan.Failed(definition, viewport, DRAVOLIOChartFoundationStatus.MissingData, "KPI chart requires one value.")
            End If

            Dim pointItem As DRAVOLIOChartDataPoint = seriesItem.Points.First()
            Dim primitives As New List(Of DRAVOLIOChartVisualPrimitive)()
            primitives.Add(New DRAVOLIOChartVisualPrimitive(DRAVOLIOChartVisualPrimitiveKind.KpiValue, seriesItem.SeriesKey, pointItem.Key, pointItem.Label, pointItem.Value, viewport.X, viewport.Y, viewport.Width, viewport.Height, viewport.Right, viewport.Bottom, 0.0R, 0.0R, 0.0R, 0.0R, True))

            If pointItem.HasSecondaryValue Then
                primitives.Add(New DRAVOLIOChartVisualPrimitive(DRAVOLIOChartVisualPrimitiveKind.KpiTrend, seriesItem.SeriesKey, pointItem.Key, pointItem.Label, pointItem.SecondaryValue, viewport.X, viewport.Y, viewport.Width, viewport.Height, viewport.Right, viewport.Bottom, 0.0R, 0.0R, 0.0R, 0.0R, False))
            End If

            Return New DRAVOLIOChartRenderPlan(definition, viewport, primitives.ToArray(), DRAVOLIOChartFoundationStatus.Ready, "KPI render plan is ready.")
        End Function

        ''' <summary>
        ''' Treats spans closer to zero than one millionth as 1, so the bar and line scaling
        ''' divisions stay finite when all values are equal. Other spans are returned unchanged.
        ''' </summary>
        Private Shared Function NormalizeRange(value As Double) As Double
            If Math.Abs(value) < 0.000001R Then
                Return 1.0R
            End If

            Return value
        End Function

    End Class

End Namespace
