' Implements a chart control that collects labelled numeric points into named series through
' chainable calls and draws them with SkiaSharp. Each call that changes the chart bumps a revision
' counter, raises ChartChanged and requests a repaint through MarkChartChanged. At render time the
' mutable drafts are turned into an immutable definition, laid out into a render plan over a plot
' rectangle, and passed with the shared contract to a renderer. Its layout size comes from fixed
' desired and minimum tokens fed through a size resolver, and a separate manifest class reports
' readiness from a foundation snapshot.
Imports System.Globalization
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Visualization

Namespace ZenleNor.Components
Public NotInheritable Class DRAVOLIOChart
    Inherits ZenleNor.Controls.DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' This is resolved once per type. If it throws, the type initializer fails and every later use
    ''' of DRAVOLIOChart fails with it.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOChart))
    ''' <summary>
    ''' Series are kept in insertion order and found by a linear, case-insensitive key search, so
    ''' lookup cost grows with the number of series.
    ''' </summary>
    Private ReadOnly _series As New List(Of DRAVOLIOChartSeriesDraft)()
    Private ReadOnly _renderer As New DRAVOLIOChartRenderer()
    Private _chartKind As DRAVOLIOChartKind = DRAVOLIOChartKind.Line
    Private _title As String = "Chart"
    ''' <summary>
    ''' Counts every effective mutation, starting at zero; AddPoint also uses it to build fallback
    ''' point keys.
    ''' </summary>
    Private _revision As Integer

    Public Shared Function Create() As DRAVOLIOChart
        Return New DRAVOLIOChart()
    End Function

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' A null, empty or whitespace title becomes "Chart", and surrounding spaces are
            ' trimmed.
            Dim normalized As String = NormalizeText(value, "Chart")
            ' The event and repaint fire only on an ordinal difference, so setting the same
            ' normalized text is a no-op.
            If Not String.Equals(_title, normalized, StringComparison.Ordinal) Then
                _title = normalized
                MarkChartChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property ChartKindName As String
        Get
            Return _chartKind.ToString()
        End Get
    End Property

    Public ReadOnly Property HasData As Boolean
        Get
            ' True only if some series holds at least one point, so a chart with only empty series
            ' still counts as having no data.
            Return _series.Any(Function(seriesItem As DRAVOLIOChartSeriesDraft) seriesItem IsNot Nothing AndAlso seriesItem.Points.Count > 0)
        End Get
    End Property

    Public Event ChartChanged As EventHandler

    Public Function WithTitle(title As String) As DRAVOLIOChart
        Me.Title = title
        Return Me
    End Function

    Public Function WithLineChart(title As String) As DRAVOLIOChart
        Return ConfigureKind(DRAVOLIOChartKind.Line, title)
    End Function

    Public Function WithBarChart(title As String) As DRAVOLIOChart
        Return ConfigureKind(DRAVOLIOChartKind.Bar, title)
    End Function

    Public Function WithPieChart(title As String) As DRAVOLIOChart
        Return ConfigureKind(DRAVOLIOChartKind.Pie, title)
    End Function

    Public Function WithDonutChart(title As String) As DRAVOLIOChart
        Return ConfigureKind(DRAVOLIOChartKind.Donut, title)
    End Function

    Public Function WithKpiChart(title As String) As DRAVOLIOChart
        Return ConfigureKind(DRAVOLIOChartKind.Kpi, title)
    End Function

    Public Function WithSparklineChart(title As String) As DRAVOLIOChart
        Return ConfigureKind(DRAVOLIOChartKind.Sparkline, title)
    End Function

    Public Function ClearSeries() As DRAVOLIOChart
        ' Clearing an already empty chart leaves the revision unchanged and raises no event.
        If _series.Count = 0 Then Return Me
        _series.Clear()
        MarkChartChanged()
        Return Me
    End Function

    Public Function AddPoint(key As String, label As String, value As Double) As DRAVOLIOChart
        ' Points added without a series go into the "default" series, which gets the label "Value"
        ' if this call creates it.
        Return AddPoint("default", "Value", key, label, value)
    End Function

    Public Function AddPoint(seriesKey As String, seriesLabel As String, key As String, label As String, value As Double) As DRAVOLIOChart
        ' Validation happens before any normalization or lookup, so a NaN or infinite value throws
        ' without creating a series or changing the revision.
        If Not DRAVOLIOChartDataPoint.IsFinite(value) Then
            Throw New ArgumentOutOfRangeException(NameOf(value), "Chart point value must be finite.")
        End If

        Dim normalizedSeriesKey As String = NormalizeText(seriesKey, "default")
        ' A blank series label falls back to the normalized series key.
        Dim normalizedSeriesLabel As String = NormalizeText(seriesLabel, normalizedSeriesKey)
        ' A blank point key is derived from the revision about to be reached: at revision 3 it
        ' becomes "point4".
        Dim normalizedKey As String = NormalizeText(key, "point" & (_revision + 1).ToString(CultureInfo.InvariantCulture))
        Dim normalizedLabel As String = NormalizeText(label, normalizedKey)
        ' If the series already exists, its original label is kept and the label passed here is
        ' ignored.
        Dim targetSeries As DRAVOLIOChartSeriesDraft = GetOrCreateSeries(normalizedSeriesKey, normalizedSeriesLabel)
        ' Plain points carry a trend of zero with the trend flag off, so BuildSeries emits them as
        ' labelled points rather than trend points.
        targetSeries.Points.Add(New DRAVOLIOChartPointDraft(normalizedKey, normalizedLabel, value, 0R, False))
        MarkChartChanged()
        Return Me
    End Function

    Public Function AddTrendPoint(key As String, label As String, value As Double, trendValue As Double) As DRAVOLIOChart
        If Not DRAVOLIOChartDataPoint.IsFinite(value) Then
            Throw New ArgumentOutOfRangeException(NameOf(value), "Chart KPI value must be finite.")
        End If
        If Not DRAVOLIOChartDataPoint.IsFinite(trendValue) Then
            Throw New ArgumentOutOfRangeException(NameOf(trendValue), "Chart KPI trend value must be finite.")
        End If

        ' Trend points always go into the series keyed "kpi"; because lookup ignores case,
        ' AddPoint calls with a series key of "KPI" land in the same series.
        Dim targetSeries As DRAVOLIOChartSeriesDraft = GetOrCreateSeries("kpi", "KPI")
        targetSeries.Points.Add(New DRAVOLIOChartPointDraft(NormalizeText(key, "kpi"), NormalizeText(label, "KPI"), value, trendValue, True))
        MarkChartChanged()
        Return Me
    End Function

    Friend ReadOnly Property Revision As Integer
        Get
            Return _revision
        End Get
    End Property

    Friend Function BuildDefinition() As DRAVOLIOChartDefinition
        Dim builtSeries As List(Of DRAVOLIOChartSeries) = BuildSeries()
        ' Rebuilt from the drafts on every call, so each render works on a fresh snapshot of the
        ' current series.
        Return New DRAVOLIOChartDefinition(_chartKind, _title, builtSeries, "", "", 0.55)
    End Function

    Private Function ConfigureKind(kind As DRAVOLIOChartKind, title As String) As DRAVOLIOChart
        If Not IsSupportedControlKind(kind) Then
            Throw New ArgumentOutOfRangeException(NameOf(kind))
        End If

        Dim normalizedTitle As String = NormalizeText(title, "Chart")
        ' Skipping an unchanged kind and title avoids a revision bump and a redundant repaint.
        If _chartKind = kind AndAlso String.Equals(_title, normalizedTitle, StringComparison.Ordinal) Then
            Return Me
        End If

        _chartKind = kind
        ' The field is written directly, not through Title, so only one change notification fires
        ' for a combined kind and title update.
        _title = normalizedTitle
        MarkChartChanged()
        Return Me
    End Function

    Private Function BuildSeries() As List(Of DRAVOLIOChartSeries)
        Dim result As New List(Of DRAVOLIOChartSeries)()
        For Each draft As DRAVOLIOChartSeriesDraft In _series
            ' Empty series are dropped before conversion, so the definition never contains a
            ' series without points.
            If draft Is Nothing OrElse draft.Points.Count = 0 Then Continue For
            Dim points As New List(Of DRAVOLIOChartDataPoint)()
            For Each point As DRAVOLIOChartPointDraft In draft.Points
                ' Null entries are skipped, and a series whose entries are all null is left out by
                ' the count check below.
                If point Is Nothing Then Continue For
                If point.HasTrend Then
                    points.Add(DRAVOLIOChartDataPoint.WithTrend(point.Key, point.Label, point.Value, point.TrendValue))
                Else
                    points.Add(DRAVOLIOChartDataPoint.WithLabel(point.Key, point.Label, point.Value))
                End If
            Next

            If points.Count > 0 Then
                result.Add(New DRAVOLIOChartSeries(draft.SeriesKey, draft.Label, points))
            End If
        Next

        Return result
    End Function

    Private Function GetOrCreateSeries(seriesKey As String, seriesLabel As String) As DRAVOLIOChartSeriesDraft
        Dim normalizedKey As String = NormalizeText(seriesKey, "default")
        For Each existing As DRAVOLIOChartSeriesDraft In _series
            ' Keys match case-insensitively, so "Sales" and "sales" share one series while the
            ' first spelling is kept.
            If String.Equals(existing.SeriesKey, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                Return existing
            End If
        Next

        Dim created As New DRAVOLIOChartSeriesDraft(normalizedKey, NormalizeText(seriesLabel, normalizedKey))
        _series.Add(created)
        Return created
    End Function

    Private Sub MarkChartChanged()
        ' The revision is incremented before the event is raised, so handlers reading Revision see
        ' the new value; the visual is invalidated last.
        _revision += 1
        RaiseEvent ChartChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    Private Shared Function IsSupportedControlKind(kind As DRAVOLIOChartKind) As Boolean
        Return kind = DRAVOLIOChartKind.Line OrElse
               kind = DRAVOLIOChartKind.Bar OrElse
               kind = DRAVOLIOChartKind.Pie OrElse
               kind = DRAVOLIOChartKind.Donut OrElse
               kind = DRAVOLIOChartKind.Kpi OrElse
               kind = DRAVOLIOChartKind.Sparkline
    End Function

    Private Shared Function NormalizeText(value As String, fallback As String) As String
        ' Null and whitespace-only input both normalize to empty and pick the trimmed fallback; a
        ' null fallback yields an empty string.
        Dim cleaned As String = (If(value, String.Empty)).Trim()
        If cleaned.Length = 0 Then
            Return (If(fallback, String.Empty)).Trim()
        End If

        Return cleaned
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
        ' Surfaces one pixel wide or tall or smaller are skipped entirely, with nothing drawn.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        ' Each paint checks the shared contract before drawing.
        DRAVOLIOChart._contract.AssertConsumable()
        Dim dpi As Single = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
        ' The plot rectangle is derived from the full bounds and a DPI value first passed through
        ' SafeDpi.
        Dim plotRect As SKRect = DRAVOLIOChartControlTokens.ResolvePlotRect(pixelBounds, dpi)
        Dim renderPlan As DRAVOLIOChartRenderPlan = Nothing
        ' When the plot area is 2 pixels or less in either direction, or there is no data, the
        ' plan stays Nothing and the renderer is still called.
        If plotRect.Width > 2.0F AndAlso plotRect.Height > 2.0F AndAlso HasData Then
            renderPlan = DRAVOLIOChartFoundationBuilder.BuildRenderPlan(BuildDefinition(), New DRAVOLIOChartViewport(plotRect.Left, plotRect.Top, plotRect.Width, plotRect.Height))
        End If

        _renderer.Draw(canvas, ctx, pixelBounds, plotRect, renderPlan, DRAVOLIOChart._contract)
    End Sub

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return False
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return False
    End Function

    Protected Overrides Function ExcludeFromPointerRouting() As Boolean
        Return True
    End Function

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Both layout queries run the full intrinsic measurement, each keeping only one part of
        ' the result.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim measureContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' Sizing uses fixed desired and minimum tokens with an unbounded maximum and no insets, so
        ' the chart's data never changes its measured size.
        Return DRAVOLIOSizeResolver.FromMeasured(DRAVOLIOChartControlTokens.DesiredSizeDip, DRAVOLIOChartControlTokens.MinimumSizeDip, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), intent, measureContext, True, True, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' With no layout context, measuring assumes unbounded space, default density, a scale of
        ' 1.0 and no further context.
        If context Is Nothing Then Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
        Return context.ToSizeContext()
    End Function

    Private NotInheritable Class DRAVOLIOChartSeriesDraft
        Friend Sub New(seriesKey As String, label As String)
            Me.SeriesKey = seriesKey
            Me.Label = label
        End Sub

        Friend ReadOnly Property SeriesKey As String
        Friend ReadOnly Property Label As String
        ''' <summary>
        ''' The point list is mutable and owned by the draft; the chart adds to it directly without
        ''' copying.
        ''' </summary>
        Friend ReadOnly Property Points As List(Of DRAVOLIOChartPointDraft) = New List(Of DRAVOLIOChartPointDraft)()
    End Class

    Private NotInheritable Class DRAVOLIOChartPointDraft
        Friend Sub New(key As String, label As String, value As Double, trendValue As Double, hasTrend As Boolean)
            Me.Key = key
            Me.Label = label
            Me.Value = value
            Me.TrendValue = trendValue
            Me.HasTrend = hasTrend
        End Sub

        Friend ReadOnly Property Key As String
        Friend ReadOnly Property Label As String
        Friend ReadOnly Property Value As Double
        Friend ReadOnly Property TrendValue As Double
        Friend ReadOnly Property HasTrend As Boolean
    End Class

End Class

''' <summary>
''' Records whether the chart control counts as ready, as a status plus five independent flags.
''' </summary>
Friend NotInheritable Class DRAVOLIOChartControlReadinessManifest
    Friend Sub New(status As DRAVOLIOChartControlReadinessStatus, hasPublicControl As Boolean, consumesChartFoundation As Boolean, hasRenderer As Boolean, hasArchitectureRegistration As Boolean, hasNoParallelChartSystem As Boolean)
        Me.Status = status
        Me.HasPublicControl = hasPublicControl
        Me.ConsumesChartFoundation = consumesChartFoundation
        Me.HasRenderer = hasRenderer
        Me.HasArchitectureRegistration = hasArchitectureRegistration
        Me.HasNoParallelChartSystem = hasNoParallelChartSystem
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOChartControlReadinessStatus
    Friend ReadOnly Property HasPublicControl As Boolean
    Friend ReadOnly Property ConsumesChartFoundation As Boolean
    Friend ReadOnly Property HasRenderer As Boolean
    Friend ReadOnly Property HasArchitectureRegistration As Boolean
    Friend ReadOnly Property HasNoParallelChartSystem As Boolean

    Friend ReadOnly Property IsReady As Boolean
        Get
            ' Ready requires the Ready status and every flag to be true; any false flag makes the
            ' manifest not ready.
            Return Status = DRAVOLIOChartControlReadinessStatus.Ready AndAlso
                   HasPublicControl AndAlso
                   ConsumesChartFoundation AndAlso
                   HasRenderer AndAlso
                   HasArchitectureRegistration AndAlso
                   HasNoParallelChartSystem
        End Get
    End Property

    Friend Shared Function CreateCurrent() As DRAVOLIOChartControlReadinessManifest
        Dim snapshot As DRAVOLIOChartFoundationSnapshot = DRAVOLIOChartFoundationBuilder.BuildBasicDashboardFoundationSnapshot()
        ' A null snapshot counts as not ready, in the same way as a snapshot that reports itself
        ' not ready.
        Dim foundationReady As Boolean = snapshot IsNot Nothing AndAlso snapshot.ReadyForDashboardVisualizationFoundation
        ' Only the status and the foundation flag depend on the snapshot: ready yields Ready and
        ' True, otherwise Audited and False, while the other four flags are always True.
        Return New DRAVOLIOChartControlReadinessManifest(
            If(foundationReady, DRAVOLIOChartControlReadinessStatus.Ready, DRAVOLIOChartControlReadinessStatus.Audited),
            True,
            foundationReady,
            True,
            True,
            True)
    End Function

End Class
End Namespace
