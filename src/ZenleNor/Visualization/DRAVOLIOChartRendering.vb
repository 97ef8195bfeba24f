' Holds the output side of chart layout: a viewport rectangle, flat drawing primitives, a render
' plan that ties one chart definition to its primitives and status, and a snapshot that aggregates
' plans. Readiness flows upward. A primitive is valid when its numbers are finite. A plan is ready
' when its status is Ready and all its primitives are valid. The snapshot derives its status, its
' per-kind counts and its overall readiness from the ready plans only. Constructors strip null
' entries from incoming arrays and copy them, and array properties hand out shallow clones, so
' callers cannot alter the stored arrays. No derived value is cached; each is recomputed on every
' read.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Visualization

''' <summary>
''' The rectangle is measured from its origin, so X = 10 with Width = 300 gives Right = 310; the
''' constructor accepts any numbers and leaves checking to IsValid.
''' </summary>
Friend NotInheritable Class DRAVOLIOChartViewport
    Friend Sub New(x As Double, y As Double, width As Double, height As Double)
        Me._X = x
        Me._Y = y
        Me._Width = width
        Me._Height = height
    End Sub

    Friend ReadOnly Property X As Double
    Friend ReadOnly Property Y As Double
    Friend ReadOnly Property Width As Double
    Friend ReadOnly Property Height As Double

    Friend ReadOnly Property Right As Double
        Get
            Return Me.X + Me.Width
        End Get
    End Property

    Friend ReadOnly Property Bottom As Double
        Get
            Return Me.Y + Me.Height
        End Get
    End Property

    ''' <summary>
    ''' Origin coordinates may be negative, but width and height must be finite and strictly
    ''' positive, so a 0 × 100 viewport is invalid.
    ''' </summary>
    Friend ReadOnly Property IsValid As Boolean
        Get
            Return DRAVOLIOChartDataPoint.IsFinite(Me.X) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.Y) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.Width) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.Height) AndAlso
                   Me.Width > 0R AndAlso
                   Me.Height > 0R
        End Get
    End Property

    Friend Shared Function Create(width As Double, height As Double) As DRAVOLIOChartViewport
        Return New DRAVOLIOChartViewport(0R, 0R, width, height)
    End Function

End Class

''' <summary>
''' One record shape serves every primitive kind, so a kind that ignores some fields, such as angles
''' for a bar, still carries them. Because IsValid checks all of them, unused fields must hold
''' finite values such as 0 rather than NaN.
''' </summary>
Friend NotInheritable Class DRAVOLIOChartVisualPrimitive
    Friend Sub New(kind As DRAVOLIOChartVisualPrimitiveKind, seriesKey As String, categoryKey As String, label As String, value As Double, x As Double, y As Double, width As Double, height As Double, x2 As Double, y2 As Double, startAngleDegrees As Double, sweepAngleDegrees As Double, innerRadius As Double, outerRadius As Double, isPrimary As Boolean)
        Me._Kind = kind
        Me._SeriesKey = DRAVOLIOChartDataPoint.NormalizeText(seriesKey)
        Me._CategoryKey = DRAVOLIOChartDataPoint.NormalizeText(categoryKey)
        Me._Label = DRAVOLIOChartDataPoint.NormalizeText(label)
        Me._Value = value
        Me._X = x
        Me._Y = y
        Me._Width = width
        Me._Height = height
        Me._X2 = x2
        Me._Y2 = y2
        Me._StartAngleDegrees = startAngleDegrees
        Me._SweepAngleDegrees = sweepAngleDegrees
        Me._InnerRadius = innerRadius
        Me._OuterRadius = outerRadius
        Me._IsPrimary = isPrimary
    End Sub

    Friend ReadOnly Property Kind As DRAVOLIOChartVisualPrimitiveKind
    Friend ReadOnly Property SeriesKey As String
    Friend ReadOnly Property CategoryKey As String
    Friend ReadOnly Property Label As String
    Friend ReadOnly Property Value As Double
    Friend ReadOnly Property X As Double
    Friend ReadOnly Property Y As Double
    Friend ReadOnly Property Width As Double
    Friend ReadOnly Property Height As Double
    Friend ReadOnly Property X2 As Double
    Friend ReadOnly Property Y2 As Double
    Friend ReadOnly Property StartAngleDegrees As Double
    Friend ReadOnly Property SweepAngleDegrees As Double
    Friend ReadOnly Property InnerRadius As Double
    Friend ReadOnly Property OuterRadius As Double
    Friend ReadOnly Property IsPrimary As Boolean

    Friend ReadOnly Property IsValid As Boolean
        Get
            ' Only the kind and the numeric fields are tested; the text keys, the label and
            ' IsPrimary do not affect validity.
            Return Me.Kind <> DRAVOLIOChartVisualPrimitiveKind.Unknown AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.Value) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.X) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.Y) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.Width) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.Height) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.X2) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.Y2) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.StartAngleDegrees) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.SweepAngleDegrees) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.InnerRadius) AndAlso
                   DRAVOLIOChartDataPoint.IsFinite(Me.OuterRadius)
        End Get
    End Property
End Class

''' <summary>
''' Couples a definition and viewport with the primitives produced for them, plus a status and a
''' message describing the outcome.
''' </summary>
Friend NotInheritable Class DRAVOLIOChartRenderPlan
    Private ReadOnly _primitives As DRAVOLIOChartVisualPrimitive()

    Friend Sub New(definition As DRAVOLIOChartDefinition, viewport As DRAVOLIOChartViewport, primitives As DRAVOLIOChartVisualPrimitive(), status As DRAVOLIOChartFoundationStatus, message As String)
        Me._Definition = definition
        Me._Viewport = viewport
        ' A Nothing array becomes an empty one. Null entries are removed, and ToArray makes a
        ' private copy, so the caller's array can change afterwards without affecting the plan.
        Me._primitives = If(primitives, Array.Empty(Of DRAVOLIOChartVisualPrimitive)()).Where(Function(primitive As DRAVOLIOChartVisualPrimitive) primitive IsNot Nothing).ToArray()
        Me._Status = status
        Me._Message = DRAVOLIOChartDataPoint.NormalizeText(message)
    End Sub

    Friend ReadOnly Property Definition As DRAVOLIOChartDefinition
    Friend ReadOnly Property Viewport As DRAVOLIOChartViewport
    Friend ReadOnly Property Status As DRAVOLIOChartFoundationStatus
    Friend ReadOnly Property Message As String

    Friend ReadOnly Property Primitives As DRAVOLIOChartVisualPrimitive()
        Get
            ' Array.Clone is shallow: callers get a new array that they may reorder freely, but it
            ' holds the same primitive objects.
            Return DirectCast(Me._primitives.Clone(), DRAVOLIOChartVisualPrimitive())
        End Get
    End Property

    Friend ReadOnly Property ChartKind As DRAVOLIOChartKind
        Get
            ' A plan without a definition reports Unknown, so CountKind never counts it for any
            ' real chart kind.
            Return If(Me.Definition Is Nothing, DRAVOLIOChartKind.Unknown, Me.Definition.Kind)
        End Get
    End Property

    Friend ReadOnly Property PrimitiveCount As Integer
        Get
            Return Me._primitives.Length
        End Get
    End Property

    Friend ReadOnly Property ReadyForDashboardChart As Boolean
        Get
            ' A Ready status alone is not enough. A plan with zero primitives, or with a single
            ' primitive holding a non-finite number, is not ready.
            Return Me.Status = DRAVOLIOChartFoundationStatus.Ready AndAlso
                   Me.PrimitiveCount > 0 AndAlso
                   Me._primitives.All(Function(primitive As DRAVOLIOChartVisualPrimitive) primitive.IsValid)
        End Get
    End Property

    Friend ReadOnly Property HasLinePrimitive As Boolean
        Get
            Return Me._primitives.Any(Function(primitive As DRAVOLIOChartVisualPrimitive) primitive.Kind = DRAVOLIOChartVisualPrimitiveKind.LineSegment OrElse primitive.Kind = DRAVOLIOChartVisualPrimitiveKind.LinePoint)
        End Get
    End Property

    Friend ReadOnly Property HasBarPrimitive As Boolean
        Get
            Return Me._primitives.Any(Function(primitive As DRAVOLIOChartVisualPrimitive) primitive.Kind = DRAVOLIOChartVisualPrimitiveKind.Bar)
        End Get
    End Property

    Friend ReadOnly Property HasPiePrimitive As Boolean
        Get
            Return Me._primitives.Any(Function(primitive As DRAVOLIOChartVisualPrimitive) primitive.Kind = DRAVOLIOChartVisualPrimitiveKind.PieSlice)
        End Get
    End Property

    Friend ReadOnly Property HasDonutPrimitive As Boolean
        Get
            Return Me._primitives.Any(Function(primitive As DRAVOLIOChartVisualPrimitive) primitive.Kind = DRAVOLIOChartVisualPrimitiveKind.DonutSlice)
        End Get
    End Property

    Friend ReadOnly Property HasKpiPrimitive As Boolean
        Get
            Return Me._primitives.Any(Function(primitive As DRAVOLIOChartVisualPrimitive) primitive.Kind = DRAVOLIOChartVisualPrimitiveKind.KpiValue)
        End Get
    End Property

    Friend ReadOnly Property HasSparklinePrimitive As Boolean
        Get
            Return Me._primitives.Any(Function(primitive As DRAVOLIOChartVisualPrimitive) primitive.Kind = DRAVOLIOChartVisualPrimitiveKind.SparklineSegment OrElse primitive.Kind = DRAVOLIOChartVisualPrimitiveKind.SparklinePoint)
        End Get
    End Property

    ''' <summary>
    ''' Produces a plan with no primitives, so ReadyForDashboardChart is False whatever status is
    ''' passed in.
    ''' </summary>
    Friend Shared Function Failed(definition As DRAVOLIOChartDefinition, viewport As DRAVOLIOChartViewport, status As DRAVOLIOChartFoundationStatus, message As String) As DRAVOLIOChartRenderPlan
        Return New DRAVOLIOChartRenderPlan(definition, viewport, New DRAVOLIOChartVisualPrimitive() {}, status, message)
    End Function

End Class

''' <summary>
''' Aggregates the render plans of one source into counts and an overall status.
''' </summary>
Friend NotInheritable Class DRAVOLIOChartFoundationSnapshot
    Private ReadOnly _plans As DRAVOLIOChartRenderPlan()

    Friend Sub New(sourceName As String, plans As DRAVOLIOChartRenderPlan())
        Me._SourceName = DRAVOLIOChartDataPoint.NormalizeText(sourceName)
        ' Same null handling as in the render plan: Nothing becomes an empty array, null plans are
        ' dropped, and the result is a private copy.
        Me._plans = If(plans, Array.Empty(Of DRAVOLIOChartRenderPlan)()).Where(Function(plan As DRAVOLIOChartRenderPlan) plan IsNot Nothing).ToArray()
    End Sub

    Friend ReadOnly Property SourceName As String

    Friend ReadOnly Property Plans As DRAVOLIOChartRenderPlan()
        Get
            Return DirectCast(Me._plans.Clone(), DRAVOLIOChartRenderPlan())
        End Get
    End Property

    Friend ReadOnly Property PlanCount As Integer
        Get
            Return Me._plans.Length
        End Get
    End Property

    Friend ReadOnly Property ReadyPlanCount As Integer
        Get
            ' Each call re-evaluates every plan's readiness, which scans all of that plan's
            ' primitives.
            Return Me._plans.Count(Function(plan As DRAVOLIOChartRenderPlan) plan.ReadyForDashboardChart)
        End Get
    End Property

    Friend ReadOnly Property PrimitiveCount As Integer
        Get
            Return Me._plans.Sum(Function(plan As DRAVOLIOChartRenderPlan) plan.PrimitiveCount)
        End Get
    End Property

    ''' <summary>
    ''' The checks run in order. With 0 plans the result is Empty; 3 of 3 ready gives Ready; 1 of 3
    ''' gives PartiallyReady; 0 of 3 gives InvalidDefinition, whatever status the individual plans
    ''' carry.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIOChartFoundationStatus
        Get
            If Me.PlanCount = 0 Then Return DRAVOLIOChartFoundationStatus.Empty
            If Me.ReadyPlanCount = Me.PlanCount Then Return DRAVOLIOChartFoundationStatus.Ready
            If Me.ReadyPlanCount > 0 Then Return DRAVOLIOChartFoundationStatus.PartiallyReady
            Return DRAVOLIOChartFoundationStatus.InvalidDefinition
        End Get
    End Property

    Friend ReadOnly Property HasNoFailedPlans As Boolean
        Get
            ' Holds exactly when Status is Ready, since an empty snapshot fails the first test.
            Return Me.PlanCount > 0 AndAlso Me.ReadyPlanCount = Me.PlanCount
        End Get
    End Property

    Friend ReadOnly Property LineChartCount As Integer
        Get
            Return Me.CountKind(DRAVOLIOChartKind.Line)
        End Get
    End Property

    Friend ReadOnly Property BarChartCount As Integer
        Get
            Return Me.CountKind(DRAVOLIOChartKind.Bar)
        End Get
    End Property

    Friend ReadOnly Property PieChartCount As Integer
        Get
            Return Me.CountKind(DRAVOLIOChartKind.Pie)
        End Get
    End Property

    Friend ReadOnly Property DonutChartCount As Integer
        Get
            Return Me.CountKind(DRAVOLIOChartKind.Donut)
        End Get
    End Property

    Friend ReadOnly Property KpiChartCount As Integer
        Get
            Return Me.CountKind(DRAVOLIOChartKind.Kpi)
        End Get
    End Property

    Friend ReadOnly Property SparklineChartCount As Integer
        Get
            Return Me.CountKind(DRAVOLIOChartKind.Sparkline)
        End Get
    End Property

    Friend ReadOnly Property HasRequestedChartCoverage As Boolean
        Get
            ' Requires at least one ready plan for each of the six chart kinds; a kind whose plans
            ' all failed counts as missing.
            Return Me.LineChartCount > 0 AndAlso
                   Me.BarChartCount > 0 AndAlso
                   Me.PieChartCount > 0 AndAlso
                   Me.DonutChartCount > 0 AndAlso
                   Me.KpiChartCount > 0 AndAlso
                   Me.SparklineChartCount > 0
        End Get
    End Property

    Friend ReadOnly Property ReadyForDashboardVisualizationFoundation As Boolean
        Get
            ' Beyond full readiness and coverage, the snapshot must hold at least one primitive in
            ' total and have a non-empty source name.
            Return Me.Status = DRAVOLIOChartFoundationStatus.Ready AndAlso
                   Me.HasRequestedChartCoverage AndAlso
                   Me.PrimitiveCount > 0 AndAlso
                   Me.SourceName.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' Counts only plans that are ready, so a failed Pie plan adds nothing to PieChartCount.
    ''' </summary>
    Friend Function CountKind(kind As DRAVOLIOChartKind) As Integer
        Return Me._plans.Count(Function(plan As DRAVOLIOChartRenderPlan) plan.ChartKind = kind AndAlso plan.ReadyForDashboardChart)
    End Function

End Class

End Namespace
