' Draws and manages a step indicator with an ordered list of steps, each holding a normalized
' title, a description and an explicitly set state, plus one current index. Every mutation follows
' the same order: normalize input through DRAVOLIOStepperFlowPolicy, update the list or index,
' request a size-layout refresh when the step count, text or orientation changed, call
' InvalidateVisual, and raise CurrentStepChanged last if the current index moved. Each step's
' displayed state comes from combining its stored state with the current index through the policy,
' and colors come from the render context's themes with static fallbacks. Keyboard keys and
' MoveNext/MovePrevious ask the policy for a selectable neighbour and then go through
' SetCurrentStep.
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp
Imports System.Globalization
Imports System.Windows.Forms

Namespace ZenleNor.Controls

    ''' <summary>
    ''' 步骤条控件。
    ''' DRAVOLIOStepper
    ''' 只负责横向 / 纵向步骤展示、当前步骤状态与主题绘制；
    ''' 不内置步骤跳转策略、不内置表单验证、不内置业务节点编排。
    ''' </summary>
    Public NotInheritable Class DRAVOLIOStepper
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once when the type is first initialized and shared by every instance. Render
        ''' asserts it is consumable before building any layout plan.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOStepper))

        ''' <summary>
        ''' Per-step model. Title and Description are stored already normalized, and State is the
        ''' explicitly assigned state. New steps start as Pending, and the state shown on screen is
        ''' derived later from this value together with the current index.
        ''' </summary>
        Private NotInheritable Class StepInfo
            Friend Property Title As String
            Friend Property Description As String
            Friend Property State As DRAVOLIOStepperStepState

            Friend Sub New(title As String, description As String)
                Me.Title = DRAVOLIOStepperFlowPolicy.NormalizeStepTitle(title)
                Me.Description = DRAVOLIOStepperFlowPolicy.NormalizeStepDescription(description)
                Me.State = DRAVOLIOStepperStepState.Pending
            End Sub
        End Class

        ''' <summary>
        ''' Step order is list order. Indices returned by AddStep shift down when an earlier step is
        ''' removed.
        ''' </summary>
        Private ReadOnly _steps As New List(Of StepInfo)()
        Private _orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal
        ''' <summary>
        ''' The shown mutators keep this at -1 exactly when _steps is empty, and otherwise within
        ''' 0..Count-1.
        ''' </summary>
        Private _currentIndex As Integer = -1
        ''' <summary>
        ''' Local guard so Dispose runs its body, including the base dispose, at most once.
        ''' </summary>
        Private _disposedLocal As Boolean

        ''' <summary>
        ''' The object initializer writes the private field directly, so no layout refresh or
        ''' invalidation is requested for a control that has not been hosted yet.
        ''' </summary>
        Public Shared Function Create(Optional orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal) As DRAVOLIOStepper
            Return New DRAVOLIOStepper() With {
                ._orientation = DRAVOLIOStepperFlowPolicy.NormalizeOrientation(orientation)
            }
        End Function

        ''' <summary>
        ''' Shorthand for a horizontal stepper created through Create.
        ''' </summary>
        Friend Shared Function [Default]() As DRAVOLIOStepper
            Return Create(DRAVOLIOStepperOrientation.Horizontal)
        End Function

        ''' <summary>
        ''' 步骤条方向。
        ''' </summary>
        Public Property Orientation As DRAVOLIOStepperOrientation
            Get
                Return _orientation
            End Get
            Set(value As DRAVOLIOStepperOrientation)
                ' Normalizing before the equality check means a value that normalizes to the
                ' current orientation is a no-op, with no refresh and no repaint.
                Dim normalized As DRAVOLIOStepperOrientation = DRAVOLIOStepperFlowPolicy.NormalizeOrientation(value)
                If _orientation = normalized Then Return
                _orientation = normalized
                'Orientation 会改变主轴与布局方向，属于控件的 size semantic truth；
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOStepper) & "." & NameOf(Orientation))
                ' The repaint is needed in addition to the layout refresh because Render picks
                ' DrawVertical or DrawHorizontal from this field.
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' 当前激活步骤索引，-1 表示无激活步骤。
        ''' </summary>
        Public Property CurrentIndex As Integer
            Get
                Return _currentIndex
            End Get
            Set(value As Integer)
                ' The setter goes through SetCurrentStep, so disabled targets are ignored and
                ' out-of-range values throw rather than being clamped.
                SetCurrentStep(value)
            End Set
        End Property

        ''' <summary>
        ''' 步骤数量。
        ''' </summary>
        Public ReadOnly Property StepCount As Integer
            Get
                Return _steps.Count
            End Get
        End Property

        ''' <summary>
        ''' 添加步骤并返回索引。
        ''' </summary>
        Public Function AddStep(title As String, Optional description As String = Nothing) As Integer
            ' The StepInfo constructor normalizes both texts, so the list never holds raw caller
            ' strings.
            Dim step_ As New StepInfo(title, description)
            _steps.Add(step_)
            ' The first step added to an empty stepper becomes current. CurrentStepChanged is not
            ' raised for this implicit change.
            If _currentIndex < 0 Then
                _currentIndex = 0
            End If
            'AddStep 会新增尺寸节点并可能改变默认激活态，触发 size layout refresh 与视觉刷新；
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOStepper) & ".AddStep")
            InvalidateVisual()
            ' The new step is always appended, so its index is the last position.
            Return _steps.Count - 1
        End Function

        ''' <summary>
        ''' 删除指定步骤。
        ''' </summary>
        Public Function RemoveStep(index As Integer) As DRAVOLIOStepper
            ' Throws ArgumentOutOfRangeException before anything is removed.
            ValidateIndex(index)
            _steps.RemoveAt(index)
            Dim raiseChanged As Boolean = False
            ' Keeps the current index pointing at the same logical step where possible. Example:
            ' with 5 steps and current 2, removing step 1 leaves 4 steps and current becomes 1.
            ' Removing step 4 while current is 4 clamps current to 3. Removing step 0 while
            ' current is 0 leaves current at 0, which is now the former step 1, and no event is
            ' raised.
            If _steps.Count = 0 Then
                raiseChanged = Not (_currentIndex = -1)
                _currentIndex = -1
            ElseIf _currentIndex >= _steps.Count Then
                _currentIndex = _steps.Count - 1
                raiseChanged = True
            ElseIf index <= _currentIndex AndAlso _currentIndex > 0 Then
                _currentIndex -= 1
                raiseChanged = True
            End If
            'RemoveStep 会改变步骤数量、节点宽度与默认激活态，属于 size semantic truth 变化；
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOStepper) & ".RemoveStep")
            InvalidateVisual()
            If raiseChanged Then
                ' Raised after the layout and visual requests, so handlers read the updated
                ' CurrentIndex and StepCount.
                RaiseCurrentStepChangedSafe()
            End If
            Return Me
        End Function

        ''' <summary>
        ''' 清空所有步骤。
        ''' </summary>
        Public Function ClearSteps() As DRAVOLIOStepper
            ' Clearing an already empty stepper does nothing, with no refresh and no event.
            If _steps.Count = 0 Then Return Me
            _steps.Clear()
            ' Computed before the reset. By the index invariant this is true whenever steps
            ' existed.
            Dim raiseChanged As Boolean = Not (_currentIndex = -1)
            _currentIndex = -1
            'ClearSteps 会移除全部步骤节点，属于 size semantic truth 变化；
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOStepper) & ".ClearSteps")
            InvalidateVisual()
            If raiseChanged Then
                RaiseCurrentStepChangedSafe()
            End If
            Return Me
        End Function

        ''' <summary>
        ''' 获取指定步骤标题。
        ''' </summary>
        Public Function GetStepTitle(index As Integer) As String
            ' Returns the stored normalized title, which may differ from the text passed to
            ' AddStep or SetStepText.
            ValidateIndex(index)
            Return _steps(index).Title
        End Function

        ''' <summary>
        ''' 设置步骤外显文本。
        ''' </summary>
        Public Function SetStepText(index As Integer, title As String, Optional description As String = Nothing) As DRAVOLIOStepper
            ValidateIndex(index)
            Dim targetStep As StepInfo = _steps(index)
            ' Both texts are normalized the same way as in the StepInfo constructor, so AddStep
            ' and SetStepText store comparable values.
            Dim normalizedTitle As String = DRAVOLIOStepperFlowPolicy.NormalizeStepTitle(title)
            Dim normalizedDescription As String = DRAVOLIOStepperFlowPolicy.NormalizeStepDescription(description)
            targetStep.Title = normalizedTitle
            targetStep.Description = normalizedDescription
            ' Text change notification is raised before the layout refresh. Both texts are
            ' replaced even when only the title was meant to change, and an omitted description is
            ' passed through normalization as Nothing.
            RaiseTextChanged()
            'StepText 改变标题与描述，两者都是尺寸敏感外显文本，统一回流 size layout refresh；
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOStepper) & ".SetStepText")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' 获取指定步骤状态。
        ''' </summary>
        Public Function GetStepState(index As Integer) As DRAVOLIOStepperStepState
            ValidateIndex(index)
            ' Returns the policy-derived display state for the step, combined with the current
            ' index, not the raw value stored by SetStepState.
            Return ResolveRenderState(index)
        End Function

        ''' <summary>
        ''' 设置指定步骤状态。
        ''' </summary>
        Public Function SetStepState(index As Integer, state As DRAVOLIOStepperStepState) As DRAVOLIOStepper
            ValidateIndex(index)
            ' Only a visual invalidation follows, because state changes colors and the node glyph
            ' but none of the measured sizes.
            _steps(index).State = DRAVOLIOStepperFlowPolicy.NormalizeState(state)
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' 设置当前激活步骤。
        ''' </summary>
        Public Sub SetCurrentStep(index As Integer)
            ' -1 is accepted only when there are no steps. With steps present, -1 reaches
            ' ValidateIndex and throws.
            If index = -1 AndAlso _steps.Count = 0 Then
                If _currentIndex <> -1 Then
                    _currentIndex = -1
                    InvalidateVisual()
                    RaiseCurrentStepChangedSafe()
                End If
                Return
            End If

            ValidateIndex(index)
            ' Selecting a step whose stored state is Disabled is silently ignored, with no
            ' exception and no event.
            If _steps(index).State = DRAVOLIOStepperStepState.Disabled Then Return
            ' Reselecting the current step does not raise CurrentStepChanged.
            If _currentIndex = index Then Return
            _currentIndex = index
            InvalidateVisual()
            RaiseCurrentStepChangedSafe()
        End Sub

        ''' <summary>
        ''' 激活下一步骤。
        ''' </summary>
        Public Sub MoveNext()
            ' The policy receives IsStepEnabledForSelection so it can skip disabled steps. A
            ' negative result or the unchanged index means there is nowhere to move.
            Dim nextIndex As Integer = DRAVOLIOStepperFlowPolicy.ResolveNextEnabledIndex(_currentIndex, _steps.Count, AddressOf IsStepEnabledForSelection)
            If nextIndex >= 0 AndAlso nextIndex <> _currentIndex Then
                ' Routed through SetCurrentStep so the disabled check, repaint and event stay in
                ' one place.
                SetCurrentStep(nextIndex)
            End If
        End Sub

        ''' <summary>
        ''' 激活上一步骤。
        ''' </summary>
        Public Sub MovePrevious()
            ' Mirrors MoveNext in the other direction, with the same guard against a negative or
            ' unchanged result.
            Dim previousIndex As Integer = DRAVOLIOStepperFlowPolicy.ResolvePreviousEnabledIndex(_currentIndex, _steps.Count, AddressOf IsStepEnabledForSelection)
            If previousIndex >= 0 AndAlso previousIndex <> _currentIndex Then
                SetCurrentStep(previousIndex)
            End If
        End Sub

        ''' <summary>
        ''' Fluent wrappers that apply the same rules as the property or method they call and return
        ''' this instance for chaining.
        ''' </summary>
        Public Function WithOrientation(value As DRAVOLIOStepperOrientation) As DRAVOLIOStepper
            Me.Orientation = value
            Return Me
        End Function

        Public Function WithCurrentStep(index As Integer) As DRAVOLIOStepper
            SetCurrentStep(index)
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOStepper
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Runs the full intrinsic measurement and keeps only the desired size. GetMinLayoutSize
        ''' repeats the measurement for the minimum.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            ' Stepper 的几何主体与步骤模型同源：
            ' 横向轴承载步骤轨道，纵向轴承载步骤清单；
            ' 这里统一收敛默认呼吸空间和可压缩缩小能力。
            Dim normalizedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The desired size depends only on step count and orientation tokens. Titles and
            ' descriptions do not affect measurement.
            Dim desiredSize As SKSize = ResolveDesiredSize()
            ' The minimum width is the same for both orientations. The minimum height is the
            ' vertical minimum for vertical steppers and the fixed track height for horizontal
            ' ones.
            Dim minSize As New SKSize(StepperTokens.StepperMinWidthDip, If(_orientation = DRAVOLIOStepperOrientation.Vertical, StepperTokens.StepperVerticalMinHeightDip, StepperTokens.StepperHorizontalHeightDip))
            ' The maximum is unbounded in both axes, and the intent is normalized before the
            ' resolver combines it with the measured sizes.
            Return DRAVOLIOSizeResolver.FromMeasured(desiredSize, minSize, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOSize.Normalize(intent), normalizedContext, True, _orientation = DRAVOLIOStepperOrientation.Vertical, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
        End Function

        Private Function ResolveDesiredSize() As SKSize
            ' An empty stepper is measured as if it had one step, so it still reserves one slot.
            Dim stepCountNormalized As Integer = Math.Max(1, _steps.Count)
            If _orientation = DRAVOLIOStepperOrientation.Vertical Then
                ' Vertical height grows by one row per step but never drops below the vertical
                ' minimum. Width is the minimum width regardless of count.
                Return New SKSize(StepperTokens.StepperMinWidthDip, Math.Max(StepperTokens.StepperVerticalMinHeightDip, stepCountNormalized * StepperTokens.StepperVerticalStepHeightDip))
            End If

            ' Horizontal width is one text slot per step plus a gap between neighbours. For
            ' example, with a slot width of 120 and a gap of 16, three steps give 3*120 + 2*16 =
            ' 392, raised to the minimum width if that is larger.
            Dim desiredWidth As Single = Math.Max(StepperTokens.StepperMinWidthDip, stepCountNormalized * StepperTokens.StepTextMaxWidthDip + (stepCountNormalized - 1) * StepperTokens.StepGapDip)
            Return New SKSize(desiredWidth, StepperTokens.StepperHorizontalHeightDip)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing layout context falls back to the default size context produced by
            ' EnsureContext.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            'Stepper 每次 Render 都会重新拉起主题推导的结构 token；若当前 theme/host 已无法支撑，
            'component 会在绘制入口被 architecture contract fail-fast 拦截，避免静默回退到本地样式。
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' Runs only after the cheap degenerate-bounds checks, so empty or tiny bounds return
            ' before the contract is checked.
            _contract.AssertConsumable()
            Dim plan As DRAVOLIOStepperLayoutPlan = DRAVOLIOStepperLayoutPlan.Create(ctx, pixelBounds, SizeIntent)
            Dim dpi As Single = plan.Dpi
            ' Snapping can shrink the rectangle, so the size check is repeated on the snapped
            ' bounds.
            Dim snappedBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If snappedBounds.Width <= 1.0F OrElse snappedBounds.Height <= 1.0F Then Return

            ' Both drawing paths receive the snapped bounds and the same plan, and each returns
            ' early when there are no steps.
            If _orientation = DRAVOLIOStepperOrientation.Vertical Then
                DrawVertical(canvas, ctx, snappedBounds, plan)
            Else
                DrawHorizontal(canvas, ctx, snappedBounds, plan)
            End If
        End Sub

        Private Sub DrawHorizontal(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, plan As DRAVOLIOStepperLayoutPlan)
            If plan Is Nothing Then Return
            Dim dpi As Single = plan.Dpi
            Dim stepCountLocal As Integer = _steps.Count
            If stepCountLocal <= 0 Then Return

            Dim nodeRadius As Single = plan.RadiusPx
            ' Node centers sit one radius plus the edge inset inside the bounds, so circles are
            ' not clipped at the edges.
            Dim centerY As Single = bounds.Top + plan.VerticalEdgeInsetPx + nodeRadius
            Dim left As Single = bounds.Left + nodeRadius + plan.HorizontalEdgeInsetPx
            Dim right As Single = bounds.Right - nodeRadius - plan.HorizontalEdgeInsetPx
            Dim usableWidth As Single = Math.Max(1.0F, right - left)
            ' Nodes are spread evenly between the first and last centers. Example: with bounds
            ' 0..400, a radius of 12 and an inset of 8, the centers range from 20 to 380, so 4
            ' steps get a gap of 120 and centers at 20, 140, 260 and 380. A single step gets a gap
            ' of 0 and sits at the left center.
            Dim stepGap As Single = If(stepCountLocal = 1, 0.0F, usableWidth / (stepCountLocal - 1))
            Dim isRtl As Boolean = DRAVOLIOStepperFlowPolicy.ResolveRightToLeft()

            ' Connectors are drawn before nodes so the node fills cover the line ends. The
            ' connector after step i counts as completed when i is below the current index.
            For index As Integer = 0 To stepCountLocal - 2
                Dim currentX As Single = ResolveHorizontalStepX(left, stepGap, index, stepCountLocal, isRtl)
                Dim nextX As Single = ResolveHorizontalStepX(left, stepGap, index + 1, stepCountLocal, isRtl)
                ' Each segment is trimmed by one radius at both ends. In right-to-left layout the
                ' next node lies to the left, so the offsets change sign.
                Dim startX As Single = currentX + If(isRtl, -nodeRadius, nodeRadius)
                Dim endX As Single = nextX + If(isRtl, nodeRadius, -nodeRadius)
                DrawConnector(canvas, ctx, startX, centerY, endX, centerY, plan, index < _currentIndex)
            Next

            For index As Integer = 0 To stepCountLocal - 1
                Dim centerX As Single = ResolveHorizontalStepX(left, stepGap, index, stepCountLocal, isRtl)
                DrawStepNode(canvas, ctx, centerX, centerY, plan, index)
                If plan.ShowLabels Then
                    ' The label is centered under its node with the plan's text width and extends
                    ' to the bottom of the bounds. Labels of neighbouring steps can overlap when
                    ' the gap is narrower than that width.
                    Dim labelRect As New SKRect(centerX - plan.TextMaxWidthPx / 2.0F, centerY + nodeRadius + plan.TextGapPx, centerX + plan.TextMaxWidthPx / 2.0F, bounds.Bottom)
                    DrawStepText(canvas, ctx, index, labelRect, plan, True)
                End If
            Next
        End Sub

        Private Shared Function ResolveHorizontalStepX(left As Single, stepGap As Single, index As Integer, count As Integer, isRtl As Boolean) As Single
            ' Right-to-left mirrors only the visual position. For example, with 4 steps, step 0 is
            ' placed in slot 3, the rightmost.
            Dim visualIndex As Integer = If(isRtl, count - 1 - index, index)
            Return left + stepGap * visualIndex
        End Function

        Private Sub DrawVertical(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, plan As DRAVOLIOStepperLayoutPlan)
            If plan Is Nothing Then Return
            Dim dpi As Single = plan.Dpi
            Dim stepCountLocal As Integer = _steps.Count
            If stepCountLocal <= 0 Then Return

            Dim nodeRadius As Single = plan.RadiusPx
            Dim centerX As Single = bounds.Left + nodeRadius + plan.HorizontalEdgeInsetPx
            Dim top As Single = bounds.Top + nodeRadius + plan.VerticalEdgeInsetPx
            Dim rowHeight As Single = plan.VerticalStepHeightPx

            For index As Integer = 0 To stepCountLocal - 2
                ' The connector runs from one radius below node i to one radius above node i+1,
                ' leaving the circles uncovered.
                Dim currentY As Single = top + rowHeight * index + nodeRadius
                Dim nextY As Single = top + rowHeight * (index + 1) - nodeRadius
                DrawConnector(canvas, ctx, centerX, currentY, centerX, nextY, plan, index < _currentIndex)
            Next

            For index As Integer = 0 To stepCountLocal - 1
                ' Rows are spaced by the plan's fixed row height regardless of the actual bounds
                ' height, so steps beyond the bounds are drawn outside them.
                Dim centerY As Single = top + rowHeight * index
                DrawStepNode(canvas, ctx, centerX, centerY, plan, index)
                If plan.ShowLabels Then
                    ' The label starts just right of the node, spans to the right inset, and
                    ' begins one radius above the node center so the title lines up with the node.
                    Dim labelRect As New SKRect(centerX + nodeRadius + plan.TextGapPx, centerY - nodeRadius, bounds.Right - plan.HorizontalEdgeInsetPx, centerY + rowHeight - plan.VerticalEdgeInsetPx)
                    DrawStepText(canvas, ctx, index, labelRect, plan, False)
                End If
            Next
        End Sub

        Private Sub DrawConnector(canvas As SKCanvas, ctx As JalriRexContext, x1 As Single, y1 As Single, x2 As Single, y2 As Single, plan As DRAVOLIOStepperLayoutPlan, completed As Boolean)
            Using paint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = If(plan Is Nothing, 1.0F, plan.ConnectorStrokePx),
                .Color = If(completed,
                            ResolveAccentColor(ctx).WithAlpha(StepperTokens.CompletedAlpha),
                            ResolveMutedColor(ctx).WithAlpha(StepperTokens.ConnectorAlpha))
            }
                canvas.DrawLine(x1, y1, x2, y2, paint)
            End Using
        End Sub

        Private Sub DrawStepNode(canvas As SKCanvas, ctx As JalriRexContext, x As Single, y As Single, plan As DRAVOLIOStepperLayoutPlan, index As Integer)
            If plan Is Nothing Then Return
            Dim dpi As Single = plan.Dpi
            ' Uses the policy-derived state, so the current step is styled as Current even if its
            ' stored state is Pending.
            Dim state As DRAVOLIOStepperStepState = ResolveRenderState(index)
            Dim radius As Single = plan.RadiusPx
            Dim fillColor As SKColor = ResolveStateColor(ctx, state)
            Dim strokeColor As SKColor = ResolveStrokeColor(ctx, state)

            ' The fill is painted first and the outline drawn over it, so the outline stays
            ' visible on top of the fill color.
            Using fillPaint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = fillColor
            }
                canvas.DrawCircle(x, y, radius, fillPaint)
            End Using

            Using strokePaint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, plan.ConnectorStrokePx * 0.7F),
                .Color = strokeColor
            }
                canvas.DrawCircle(x, y, radius, strokePaint)
            End Using

            Dim nodeText As String = ResolveNodeText(index, state)
            ' The glyph or number is centered in the circle's bounding square.
            Dim nodeRect As New SKRect(x - radius, y - radius, x + radius, y + radius)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, nodeText, nodeRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolveNodeTextColor(ctx, state), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawStepText(canvas As SKCanvas, ctx As JalriRexContext, index As Integer, rect As SKRect, plan As DRAVOLIOStepperLayoutPlan, center As Boolean)
            If plan Is Nothing Then Return
            Dim dpi As Single = plan.Dpi
            Dim titleText As String = _steps(index).Title
            Dim descriptionText As String = _steps(index).Description
            Dim align As TypographyTextPrimitives.TextAlign = If(center, TypographyTextPrimitives.TextAlign.Center, TypographyTextPrimitives.TextAlign.Left)
            ' The title occupies a fixed-height band, StepLabelHeightDip converted by the plan's
            ' dpi, at the top of the label rectangle.
            Dim titleRect As New SKRect(rect.Left, rect.Top, rect.Right, rect.Top + StepperTokens.StepLabelHeightDip * dpi)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, titleText, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolveTitleColor(ctx, ResolveRenderState(index)), align, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            ' The description is drawn only when the plan allows descriptions and the text is not
            ' blank. It sits directly under the title band.
            If plan.ShowDescriptions AndAlso Not String.IsNullOrWhiteSpace(descriptionText) Then
                Dim descriptionRect As New SKRect(rect.Left, titleRect.Bottom, rect.Right, titleRect.Bottom + StepperTokens.StepDescriptionHeightDip * dpi)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, descriptionText, descriptionRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolveDescriptionColor(ctx, ResolveRenderState(index)), align, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If
        End Sub

        Private Function ResolveRenderState(index As Integer) As DRAVOLIOStepperStepState
            ' Combines the step's position relative to the current index with its stored state.
            ' The caller must pass a valid index because the list is indexed directly.
            Return DRAVOLIOStepperFlowPolicy.ResolveRenderState(index, _currentIndex, _steps(index).State)
        End Function

        Private Shared Function ResolveNodeText(index As Integer, state As DRAVOLIOStepperStepState) As String
            ' Completed shows a check mark and Error shows "!". Every other state shows the
            ' 1-based position, so index 0 shows "1". The invariant culture keeps the digits
            ' independent of the thread culture.
            Select Case state
                Case DRAVOLIOStepperStepState.Completed
                    Return "✓"
                Case DRAVOLIOStepperStepState.Error
                    Return "!"
                Case Else
                    Return (index + 1).ToString(CultureInfo.InvariantCulture)
            End Select
        End Function

        Private Shared Function ResolveStateColor(ctx As JalriRexContext, state As DRAVOLIOStepperStepState) As SKColor
            Select Case state
                ' Current and Completed share the accent hue and differ only by alpha. Error uses
                ' the static danger tint rather than a theme color.
                Case DRAVOLIOStepperStepState.Current, DRAVOLIOStepperStepState.Completed
                    Return ResolveAccentColor(ctx).WithAlpha(If(state = DRAVOLIOStepperStepState.Current, StepperTokens.CurrentAlpha, StepperTokens.CompletedAlpha))
                Case DRAVOLIOStepperStepState.Error
                    Return Color.Interaction.DangerTint.WithAlpha(StepperTokens.ErrorAlpha)
                Case DRAVOLIOStepperStepState.Disabled
                    Return ResolveMutedColor(ctx).WithAlpha(StepperTokens.DisabledAlpha)
                ' Pending, and any state not listed above, uses the muted color at SurfaceAlpha.
                Case Else
                    Return ResolveMutedColor(ctx).WithAlpha(StepperTokens.SurfaceAlpha)
            End Select
        End Function

        Private Shared Function ResolveStrokeColor(ctx As JalriRexContext, state As DRAVOLIOStepperStepState) As SKColor
            ' Pending and Disabled get a faint muted outline. Every other state gets a near-opaque
            ' accent outline.
            If state = DRAVOLIOStepperStepState.Pending OrElse state = DRAVOLIOStepperStepState.Disabled Then
                Return ResolveMutedColor(ctx).WithAlpha(CByte(92))
            End If
            Return ResolveAccentColor(ctx).WithAlpha(CByte(245))
        End Function

        Private Shared Function ResolveNodeTextColor(ctx As JalriRexContext, state As DRAVOLIOStepperStepState) As SKColor
            ' Pending and Disabled nodes use a muted fill, so their number is drawn in translucent
            ' primary text. The other states are drawn in white over the stronger fill.
            If state = DRAVOLIOStepperStepState.Pending OrElse state = DRAVOLIOStepperStepState.Disabled Then
                Return ResolveTitleFallbackColor(ctx).WithAlpha(CByte(120))
            End If
            Return SKColors.White
        End Function

        Private Shared Function ResolveTitleColor(ctx As JalriRexContext, state As DRAVOLIOStepperStepState) As SKColor
            If state = DRAVOLIOStepperStepState.Disabled Then
                Return ResolveMutedColor(ctx).WithAlpha(StepperTokens.DisabledAlpha)
            End If
            ' Checked after Disabled and before the fallback. Completed, Error and any other state
            ' fall through to primary text at CompletedAlpha, and only Pending uses PendingAlpha.
            If state = DRAVOLIOStepperStepState.Current Then
                Return ResolveAccentColor(ctx).WithAlpha(StepperTokens.CurrentAlpha)
            End If
            Return ResolveTitleFallbackColor(ctx).WithAlpha(If(state = DRAVOLIOStepperStepState.Pending, StepperTokens.PendingAlpha, StepperTokens.CompletedAlpha))
        End Function

        Private Shared Function ResolveDescriptionColor(ctx As JalriRexContext, state As DRAVOLIOStepperStepState) As SKColor
            If state = DRAVOLIOStepperStepState.Disabled Then
                Return ResolveMutedColor(ctx).WithAlpha(StepperTokens.DisabledAlpha)
            End If
            ' Descriptions always stay in the muted hue, and only the alpha follows the state.
            Return ResolveMutedColor(ctx).WithAlpha(If(state = DRAVOLIOStepperStepState.Pending, StepperTokens.PendingAlpha, StepperTokens.CompletedAlpha))
        End Function

        Private Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            ' Fallback chain: brand primary, then the semantic Info color, then the static accent.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return Color.Accent.Accent2
        End Function

        Private Shared Function ResolveMutedColor(ctx As JalriRexContext) As SKColor
            ' Theme secondary text when available, otherwise the static secondary text color.
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText
            Return Color.Text.Secondary
        End Function

        Private Shared Function ResolveTitleFallbackColor(ctx As JalriRexContext) As SKColor
            ' Theme primary text when available, otherwise the static primary text color.
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText
            Return Color.Text.Primary
        End Function

        ''' <summary>
        ''' 构建当前类型的组件可复用清单真值，供测试与壳层断言直接读取。
        ''' </summary>
        Friend Function CreateStepperReadinessManifest() As DRAVOLIOStepperReadinessManifest
            ' Delegates entirely to the manifest type and reads no instance state.
            Return DRAVOLIOStepperReadinessManifest.CreateCurrent()
        End Function

        Private Function IsStepEnabledForSelection(index As Integer) As Boolean
            ' Includes a range check so the policy can probe indices beyond either end and get
            ' False instead of an exception.
            Return index >= 0 AndAlso index < _steps.Count AndAlso _steps(index).State <> DRAVOLIOStepperStepState.Disabled
        End Function

        Private Sub ValidateIndex(index As Integer)
            ' Used by every public per-index accessor. The exception names the parameter "index".
            If index < 0 OrElse index >= _steps.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(index))
            End If
        End Sub

        Public Event CurrentStepChanged As EventHandler

        Private Sub RaiseCurrentStepChangedSafe()
            Try
                ' Always raised after the state change is committed. A handler exception is
                ' swallowed and recorded as diagnostic-only, so it cannot undo the change or break
                ' the calling mutation.
                RaiseEvent CurrentStepChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOStepper) & "." & NameOf(CurrentStepChanged), DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(RaiseCurrentStepChangedSafe))
            End Try
        End Sub

        ''' <summary>
        ''' 键盘方向键切换步骤。
        ''' 横向：Left/Right；纵向：Up/Down。
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            ' A disabled control reports the key as unhandled so it can be processed elsewhere.
            If Not Enabled Then Return False
            ' The policy maps the key to a target using the orientation, right-to-left direction
            ' and the selectability predicate. The summary says Left/Right apply when horizontal
            ' and Up/Down when vertical.
            Dim nextIndex As Integer = DRAVOLIOStepperFlowPolicy.ResolveKeyboardStepIndex(keyCode, _currentIndex, _steps.Count, _orientation, DRAVOLIOStepperFlowPolicy.ResolveRightToLeft(), AddressOf IsStepEnabledForSelection)
            ' True is returned only when the step actually changes, so unhandled keys and blocked
            ' moves pass on.
            If nextIndex >= 0 AndAlso nextIndex <> _currentIndex Then
                SetCurrentStep(nextIndex)
                Return True
            End If
            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return True
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The flag is set before calling the base class, so a re-entrant Dispose returns
            ' immediately.
            If _disposedLocal Then Return
            _disposedLocal = True
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
