' Draws and drives an interactive list of filter rules inside a themed card: a header with Add,
' Remove and Clear buttons beside a title, a scrolling column of rule rows that each show a
' 1-based step badge, up to three condition chips and an on/off toggle, and a footer summary.
' Render resolves a responsive layout plan from the current bounds. While painting, it records the
' button rectangles, the list rectangle, the row metrics and the toggle rectangles, and the mouse
' handlers later hit-test against these, so pointer input always reflects the most recent paint.
' Mouse, keyboard and the public fluent methods all reach the same mutators. These keep the
' selection clamped, request layout and repaint, then raise RulesChanged and SelectedRuleChanged
' through wrappers that swallow handler exceptions.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' DRAVOLIOFilterBuilder
    ''' Theme-aware filter-rule builder composed from internal DRAVOLIO primitives.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFilterBuilder
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Identifies which header button is hovered or pressed; None means the pointer is not over
        ''' an enabled button.
        ''' </summary>
        Private Enum FilterAction
            None = 0
            AddRule = 1
            RemoveRule = 2
            ClearRules = 3
        End Enum

        ''' <summary>
        ''' Resolved once for the type rather than per instance; because ResolveContractOrThrow can
        ''' throw, a resolution failure surfaces when the class is first used.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFilterBuilder))
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' The control owns its rule objects: AddRule(rule) stores a Clone() and SetRules goes
        ''' through CloneRules, while ToggleRuleEnabled flips IsEnabled on the stored objects in
        ''' place.
        ''' </summary>
        Private ReadOnly _rules As New List(Of DRAVOLIOFilterRule)()
        ''' <summary>
        ''' Rebuilt on every paint of the list with one entry per drawn row, so rows scrolled out of
        ''' view have no toggle hit area until they are drawn again.
        ''' </summary>
        Private ReadOnly _toggleHits As New List(Of RuleToggleHit)()
        Private _Title As String = "Filter builder"
        ''' <summary>
        ''' -1 means no selection; every mutator passes the index through ClampIndex against the
        ''' current rule count.
        ''' </summary>
        Private _selectedRuleIndex As Integer = -1
        ''' <summary>
        ''' Index of the first rule drawn in the list, recomputed through EnsureVisibleTopIndex
        ''' whenever the selection or the rules change.
        ''' </summary>
        Private _topRuleIndex As Integer
        ''' <summary>
        ''' Hover and pressed indices use -1 for nothing; at most one of the toggle, action and rule
        ''' targets is set at a time, because the hit tests run in that priority and each later test
        ''' is skipped once an earlier one matches.
        ''' </summary>
        Private _hoverRuleIndex As Integer = -1
        Private _pressedRuleIndex As Integer = -1
        Private _hoverToggleRuleIndex As Integer = -1
        Private _pressedToggleRuleIndex As Integer = -1
        Private _hoverAction As FilterAction = FilterAction.None
        Private _pressedAction As FilterAction = FilterAction.None
        ''' <summary>
        ''' Button, content and list rectangles in device pixels from the last paint; they start
        ''' empty, so pointer hit tests find no target until Render has laid them out.
        ''' </summary>
        Private _addRect As SKRect = SKRect.Empty
        Private _removeRect As SKRect = SKRect.Empty
        Private _clearRect As SKRect = SKRect.Empty
        Private _contentRect As SKRect = SKRect.Empty
        Private _ruleListRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Cached from the last paint so that HitTestRule can rebuild the same row grid without a
        ''' canvas; the row values start at the DIP token defaults until a paint with at least one
        ''' rule replaces them.
        ''' </summary>
        Private _lastDpi As Single = 1.0F
        Private _lastRuleRowHeightPx As Single = FilterBuilderTokens.RowHeightDip
        Private _lastRuleGapPx As Single = FilterBuilderTokens.RowGapDip
        Private _lastRuleVisibleRows As Integer = FilterBuilderTokens.MaxVisibleRows

        ''' <summary>
        ''' Seeds the rules without raising RulesChanged or SelectedRuleChanged, since no handler
        ''' can yet be attached to a control that is still being built.
        ''' </summary>
        Public Shared Function Create(Optional rules As IEnumerable(Of DRAVOLIOFilterRule) = Nothing) As DRAVOLIOFilterBuilder
            Dim control As New DRAVOLIOFilterBuilder()
            control.SetRulesInternal(rules, shouldRaiseEvents:=False)
            Return control
        End Function

        ''' <summary>
        ''' Both events carry EventArgs.Empty; listeners read Rules, SelectedRule or
        ''' SelectedRuleIndex from the sender for details.
        ''' </summary>
        Public Event RulesChanged As EventHandler
        Public Event SelectedRuleChanged As EventHandler

        Public Property Title As String
            Get
                Return _Title
            End Get
            Set(value As String)
                ' The normalized title is compared ordinally with the stored one, so a value that
                ' normalizes to the current title triggers neither a layout refresh nor a repaint.
                Dim normalizedTitle = DRAVOLIOFilterBuilderPolicy.NormalizeTitle(value)
                If String.Equals(_Title, normalizedTitle, StringComparison.Ordinal) Then Return
                _Title = normalizedTitle
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilterBuilder.Title")
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property Rules As IReadOnlyList(Of DRAVOLIOFilterRule)
            Get
                ' Wraps the live list instead of copying it, so the returned view reflects later
                ' additions and removals; the rule objects inside are the stored instances, so
                ' their enabled state can also change afterwards.
                Return New ReadOnlyCollection(Of DRAVOLIOFilterRule)(_rules)
            End Get
        End Property

        Public ReadOnly Property RuleCount As Integer
            Get
                Return _rules.Count
            End Get
        End Property

        Public Property SelectedRuleIndex As Integer
            Get
                Return _selectedRuleIndex
            End Get
            Set(value As Integer)
                ' Goes through the same clamp as every other selection change and raises
                ' SelectedRuleChanged only when the clamped index differs from the current one.
                SetSelectedRuleIndex(value, shouldRaiseEvent:=True)
            End Set
        End Property

        Public ReadOnly Property SelectedRule As DRAVOLIOFilterRule
            Get
                ' Guards against -1 and any index left beyond the list, returning Nothing instead
                ' of throwing.
                If _selectedRuleIndex < 0 OrElse _selectedRuleIndex >= _rules.Count Then Return Nothing
                Return _rules(_selectedRuleIndex)
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                ' Derived from the rule count alone, so toggling a rule on or off does not change
                ' this text.
                Return DRAVOLIOFilterBuilderPolicy.BuildFooterSummary(_rules.Count)
            End Get
        End Property

        Public Function SetRules(rules As IEnumerable(Of DRAVOLIOFilterRule)) As DRAVOLIOFilterBuilder
            SetRulesInternal(rules, shouldRaiseEvents:=True)
            Return Me
        End Function

        Public Function AddRule(fieldName As String, filterOperator As DRAVOLIOFilterOperator, Optional valueText As String = Nothing) As DRAVOLIOFilterBuilder
            ' At the cap the call is silently ignored and no event fires; the + Add button and
            ' HitTestAction apply the same cap, so clicks stop registering at that point.
            If _rules.Count >= FilterBuilderTokens.MaxStoredRules Then Return Me
            _rules.Add(New DRAVOLIOFilterRule(fieldName, filterOperator, valueText, True))
            ' The new rule becomes selected without SelectedRuleChanged being raised; only
            ' RulesChanged fires for this change.
            SetSelectedRuleIndex(_rules.Count - 1, shouldRaiseEvent:=False)
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilterBuilder.AddRule")
            InvalidateVisual()
            RaiseRulesChangedSafe()
            Return Me
        End Function

        Public Function AddRule(rule As DRAVOLIOFilterRule) As DRAVOLIOFilterBuilder
            ' Null input and the cap are both ignored silently; a Clone() of the rule is stored in
            ' place of the caller's instance.
            If rule Is Nothing OrElse _rules.Count >= FilterBuilderTokens.MaxStoredRules Then Return Me
            _rules.Add(rule.Clone())
            SetSelectedRuleIndex(_rules.Count - 1, shouldRaiseEvent:=False)
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilterBuilder.AddRuleObject")
            InvalidateVisual()
            RaiseRulesChangedSafe()
            Return Me
        End Function

        Public Function RemoveSelectedRule() As DRAVOLIOFilterBuilder
            ' Without a valid selection nothing is removed; the Remove button and HitTestAction
            ' both require a selection as well.
            If _selectedRuleIndex < 0 OrElse _selectedRuleIndex >= _rules.Count Then Return Me
            _rules.RemoveAt(_selectedRuleIndex)
            ' After RemoveAt, the rules behind the removed one shift up, so the same index value
            ' now names the following rule; NormalizeSelectionAfterRuleChange re-clamps it against
            ' the new count and falls back to 0 when the clamp yields -1 but rules remain.
            NormalizeSelectionAfterRuleChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilterBuilder.RemoveSelectedRule")
            InvalidateVisual()
            RaiseRulesChangedSafe()
            ' SelectedRuleChanged fires even when the index value stays the same, because the rule
            ' at that index is now a different one.
            RaiseSelectedRuleChangedSafe()
            Return Me
        End Function

        Public Function ClearRules() As DRAVOLIOFilterBuilder
            ' Clearing an empty list is a no-op that raises no events.
            If _rules.Count = 0 Then Return Me
            _rules.Clear()
            ' Selection and scroll are reset directly to the empty-list state rather than through
            ' SetSelectedRuleIndex, and the selection event is raised explicitly below.
            _selectedRuleIndex = -1
            _topRuleIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilterBuilder.ClearRules")
            InvalidateVisual()
            RaiseRulesChangedSafe()
            RaiseSelectedRuleChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' These fluent wrappers return the same instance so that configuration calls can be
        ''' chained; WithRules raises the change events just as SetRules does.
        ''' </summary>
        Public Function WithTitle(value As String) As DRAVOLIOFilterBuilder
            Me.Title = value
            Return Me
        End Function

        Public Function WithRules(rules As IEnumerable(Of DRAVOLIOFilterRule)) As DRAVOLIOFilterBuilder
            Return Me.SetRules(rules)
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOFilterBuilder
            MyBase.SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Preferred and minimum layout sizes both come from one intrinsic measurement, taking
            ' DesiredSize or MinSize from it.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing layout context is replaced by the default that EnsureContext supplies
            ' rather than failing.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            ' The measured size is fixed from tokens and does not depend on the title or on the
            ' number of rules; width is capped at MaxWidthDip, height is unbounded, and both axes
            ' are allowed to grow, with the padding token as content inset on every side.
            Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim measured As SKSize = New SKSize(FilterBuilderTokens.PreferredWidthDip, FilterBuilderTokens.PreferredHeightDip)
            Dim minimum As SKSize = New SKSize(FilterBuilderTokens.ContractMinWidthDip, FilterBuilderTokens.ContractMinHeightDip)
            Return DRAVOLIOSizeResolver.FromMeasured(
                measured,
                minimum,
                New SKSize(FilterBuilderTokens.MaxWidthDip, Single.PositiveInfinity),
                intent,
                sizeContext,
                canGrowWidth:=True,
                canGrowHeight:=True,
                contentInset:=New DRAVOLIOLayoutInset(FilterBuilderTokens.PaddingDip, FilterBuilderTokens.PaddingDip, FilterBuilderTokens.PaddingDip, FilterBuilderTokens.PaddingDip))
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Degenerate bounds of one pixel or less skip the whole paint, which also leaves the
            ' hit rectangles from the previous paint in place.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi
            ' Bounds are snapped to whole device pixels before any layout, and the result is
            ' checked again because snapping can shrink it.
            Dim snappedBounds = PixelSnap.SnapRect(pixelBounds, dpi)
            If snappedBounds.Width <= 1.0F OrElse snappedBounds.Height <= 1.0F Then Return

            ' The plan supplies the Show flags and the pixel metrics that every draw method below
            ' reads, chosen from the snapped bounds, the size intent and the plan's thresholds.
            Dim responsiveContext = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, snappedBounds, SizeIntent, DRAVOLIOFilterBuilderLayoutPlan.Thresholds)
            Dim layoutPlan = DRAVOLIOFilterBuilderLayoutPlan.Create(responsiveContext)

            _primitives.DrawCardSurface(canvas, ctx, snappedBounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
            ' Padding is removed and the result is snapped again; padding larger than half the
            ' card inverts the rectangle, and the width check below then stops drawing.
            _contentRect = PixelSnap.SnapRect(Inset(snappedBounds, layoutPlan.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            Dim isRtl = DRAVOLIOFilterBuilderPolicy.ResolveRightToLeft()
            Dim accent = DRAVOLIOFilterBuilderPolicy.ResolveAccentColor(ctx)
            ' The header runs first because it lays out the button rectangles; the header and the
            ' list each reset the hit data they own, so nothing stale survives a repaint.
            DrawHeader(canvas, ctx, _contentRect, dpi, accent, isRtl, layoutPlan)
            DrawRuleList(canvas, ctx, _contentRect, dpi, accent, isRtl, layoutPlan)
            DrawFooter(canvas, ctx, _contentRect, dpi, accent, isRtl, layoutPlan)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, dpi As Single, accent As SKColor, isRtl As Boolean, plan As DRAVOLIOFilterBuilderLayoutPlan)
            ' Cleared before the ShowHeader check, so that when the plan hides the header, buttons
            ' from an earlier paint can no longer be clicked.
            _addRect = SKRect.Empty
            _removeRect = SKRect.Empty
            _clearRect = SKRect.Empty
            If plan Is Nothing OrElse Not plan.ShowHeader Then Return

            Dim headerRect = New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            Dim padding = plan.ActionButtonGapPx
            Dim buttonWidth = plan.ActionButtonWidthPx
            ' Button height is the plan's height, limited to the header height minus 2 dpi but not
            ' taken below 18 dpi by that limit. Example at dpi 1 with a 28 px header and a 32 px
            ' planned height: max(18, 26) = 26, min(32, 26) = 26, centered 1 px below the header
            ' top.
            Dim buttonHeight = Math.Min(plan.ActionButtonHeightPx, Math.Max(18.0F * dpi, headerRect.Height - 2.0F * dpi))
            Dim buttonTop = headerRect.Top + (headerRect.Height - buttonHeight) * 0.5F

            ' Buttons pack from the trailing edge: left-to-right puts Add at the right edge, then
            ' Remove and Clear leftward, each separated by ActionButtonGapPx; right-to-left
            ' mirrors this from the left edge. Example with header right 400, button width 60 and
            ' gap 8: Add spans 340 to 400, Remove 272 to 332 and Clear 204 to 264.
            If isRtl Then
                _addRect = New SKRect(headerRect.Left, buttonTop, headerRect.Left + buttonWidth, buttonTop + buttonHeight)
                If plan.ShowRemoveAction Then _removeRect = New SKRect(_addRect.Right + padding, buttonTop, _addRect.Right + padding + buttonWidth, buttonTop + buttonHeight)
                If plan.ShowClearAction Then
                    ' When Remove is hidden its rectangle is still empty, so Clear takes Remove's
                    ' slot next to Add instead of leaving a gap.
                    Dim clearLeft = If(_removeRect.Width > 1.0F, _removeRect.Right + padding, _addRect.Right + padding)
                    _clearRect = New SKRect(clearLeft, buttonTop, clearLeft + buttonWidth, buttonTop + buttonHeight)
                End If
            Else
                _addRect = New SKRect(headerRect.Right - buttonWidth, buttonTop, headerRect.Right, buttonTop + buttonHeight)
                If plan.ShowRemoveAction Then _removeRect = New SKRect(_addRect.Left - padding - buttonWidth, buttonTop, _addRect.Left - padding, buttonTop + buttonHeight)
                If plan.ShowClearAction Then
                    Dim clearRight = If(_removeRect.Width > 1.0F, _removeRect.Left - padding, _addRect.Left - padding)
                    _clearRect = New SKRect(clearRight - buttonWidth, buttonTop, clearRight, buttonTop + buttonHeight)
                End If
            End If

            ' The title takes whatever the header leaves after the innermost visible button plus
            ' one gap; in the example above, the left-to-right title ends at 196.
            If plan.ShowTitle Then
                Dim titleRight As Single
                If isRtl Then
                    titleRight = If(_clearRect.Width > 1.0F, _clearRect.Right + padding, If(_removeRect.Width > 1.0F, _removeRect.Right + padding, _addRect.Right + padding))
                    Dim titleRect = New SKRect(titleRight, headerRect.Top, headerRect.Right, headerRect.Bottom)

                    TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _Title, titleRect, dpi, DRAVOLIOTextStyle.Title, DRAVOLIOFilterBuilderPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Right)
                Else
                    Dim titleLeft = If(_clearRect.Width > 1.0F, _clearRect.Left - padding, If(_removeRect.Width > 1.0F, _removeRect.Left - padding, _addRect.Left - padding))
                    Dim titleRect = New SKRect(headerRect.Left, headerRect.Top, titleLeft, headerRect.Bottom)
                    TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _Title, titleRect, dpi, DRAVOLIOTextStyle.Title, DRAVOLIOFilterBuilderPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Left)

                End If
            End If

            ' The enabled flag passed here matches the condition HitTestAction checks for the same
            ' button, so a dimmed button never fires.
            If _clearRect.Width > 1.0F Then DrawActionButton(canvas, ctx, _clearRect, dpi, "Clear", FilterAction.ClearRules, accent, _rules.Count > 0)
            If _removeRect.Width > 1.0F Then DrawActionButton(canvas, ctx, _removeRect, dpi, "Remove", FilterAction.RemoveRule, accent, _selectedRuleIndex >= 0)
            If _addRect.Width > 1.0F Then DrawActionButton(canvas, ctx, _addRect, dpi, "+ Add", FilterAction.AddRule, accent, _rules.Count < FilterBuilderTokens.MaxStoredRules)
        End Sub

        Private Sub DrawActionButton(
    canvas As SKCanvas,
    ctx As JalriRexContext,
    rect As SKRect,
    dpi As Single,
    text As String,
    action As FilterAction,
    accent As SKColor,
    enabled As Boolean)

            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            ' Disabled buttons use a fixed alpha of 18 and ignore pointer state; for enabled
            ' buttons, press outranks hover, and hover shows only while no button at all is
            ' pressed.
            Dim backgroundAlpha As Byte = If(enabled, FilterBuilderTokens.ButtonFillAlpha, CByte(18))
            If enabled AndAlso _pressedAction = action Then
                backgroundAlpha = FilterBuilderTokens.ButtonPressedAlpha
            ElseIf enabled AndAlso _hoverAction = action AndAlso _pressedAction = FilterAction.None Then
                backgroundAlpha = FilterBuilderTokens.ButtonHoverAlpha
            End If

            Dim radius = FilterBuilderTokens.ActionButtonRadiusDip * dpi

            Using background = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(backgroundAlpha)
    }
                canvas.DrawRoundRect(rect, radius, radius, background)
            End Using

            Dim textColor As SKColor
            If Not enabled Then
                ' Disabled text uses the muted color, faded further to alpha 110.
                textColor = DRAVOLIOFilterBuilderPolicy.ResolveMutedTextColor(ctx).WithAlpha(110)
            Else
                textColor = DRAVOLIOFilterBuilderPolicy.ResolvePrimaryTextColor(ctx)
            End If

            ' The label is inset 6 dpi on every side and centered in the button.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                text,
                Inset(rect, 6.0F * dpi),
                dpi,
                DRAVOLIOTextStyle.Small,
                textColor,
                TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Private Sub DrawRuleList(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, dpi As Single, accent As SKColor, isRtl As Boolean, plan As DRAVOLIOFilterBuilderLayoutPlan)
            ' Cleared first, so the toggle list describes only the rows drawn in this paint, even
            ' when the list is empty and the method returns early.
            _toggleHits.Clear()
            ' The list spans the space between header and footer, with one row gap on each side,
            ' using the plan's header and footer heights.
            Dim listTop = content.Top + plan.HeaderHeightPx + plan.RowGapPx
            Dim listBottom = content.Bottom - plan.FooterHeightPx - plan.RowGapPx
            _ruleListRect = New SKRect(content.Left, listTop, content.Right, listBottom)

            If _rules.Count = 0 Then
                ' In the empty state a centered placeholder is drawn and no row metrics are
                ' cached; HitTestRule's count check then returns -1.
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No filters added", _ruleListRect, dpi, DRAVOLIOTextStyle.Label, DRAVOLIOFilterBuilderPolicy.ResolveMutedTextColor(ctx).WithAlpha(FilterBuilderTokens.EmptyTextAlpha), TypographyTextPrimitives.TextAlign.Center)
                Return
            End If

            Dim rowHeight = plan.RowHeightPx
            Dim rowGap = plan.RowGapPx
            ' Rows that fit are counted with one gap fewer than rows, so one gap is added to the
            ' height before dividing, and the result is clamped between 1 and the plan's maximum.
            ' Example: a 200 px list with 36 px rows and 4 px gaps gives floor(204 / 40) = 5 rows.
            Dim visibleRows = Math.Max(1, Math.Min(plan.MaxVisibleRows, CInt(Math.Floor((_ruleListRect.Height + rowGap) / (rowHeight + rowGap)))))
            ' HitTestRule reads these three values back so that its row grid matches what was
            ' drawn.
            _lastRuleRowHeightPx = rowHeight
            _lastRuleGapPx = rowGap
            _lastRuleVisibleRows = visibleRows
            ' EnsureVisibleTopIndex adjusts the scroll position from the selection before drawing;
            ' the loop then draws from the top index up to visibleRows rows or to the last rule,
            ' whichever comes first.
            _topRuleIndex = DRAVOLIOFilterBuilderPolicy.EnsureVisibleTopIndex(_selectedRuleIndex, _topRuleIndex, _rules.Count)
            Dim lastVisibleIndex = Math.Min(_rules.Count - 1, _topRuleIndex + visibleRows - 1)
            For index = _topRuleIndex To lastVisibleIndex
                Dim rowIndex = index - _topRuleIndex
                Dim rowTop = _ruleListRect.Top + rowIndex * (rowHeight + rowGap)
                ' Each row position is computed from the unsnapped list top and then snapped on
                ' its own.
                Dim rect = PixelSnap.SnapRect(New SKRect(_ruleListRect.Left, rowTop, _ruleListRect.Right, rowTop + rowHeight), dpi)
                DrawRuleRow(canvas, ctx, rect, dpi, accent, isRtl, index, plan)
            Next
        End Sub

        Private Sub DrawRuleRow(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single, accent As SKColor, isRtl As Boolean, index As Integer, plan As DRAVOLIOFilterBuilderLayoutPlan)
            ' Later assignments win, so the fill shows pressed over hovered over selected over the
            ' resting alpha.
            Dim selected = index = _selectedRuleIndex
            Dim hovered = index = _hoverRuleIndex
            Dim pressed = index = _pressedRuleIndex
            Dim backgroundAlpha As Byte = FilterBuilderTokens.RowFillAlpha
            If selected Then backgroundAlpha = FilterBuilderTokens.RowSelectedAlpha
            If hovered Then backgroundAlpha = FilterBuilderTokens.RowHoverAlpha
            If pressed Then backgroundAlpha = FilterBuilderTokens.RowPressedAlpha

            Dim radius = plan.RowRadiusPx
            Using background = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(backgroundAlpha)}
                canvas.DrawRoundRect(rect, radius, radius, background)
            End Using
            ' The outline is inset by half a device-scaled pixel, with its radius reduced to match
            ' but kept at least 1, so the stroke is drawn within the row's fill.
            Using border = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(FilterBuilderTokens.RowStrokeAlpha)}
                canvas.DrawRoundRect(Inset(rect, 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), border)
            End Using

            Dim rule = _rules(index)
            Dim ruleContentRect = Inset(rect, plan.RowInsetPx)
            Dim toggleText = If(rule.IsEnabled, "ON", "OFF")
            Dim toggleWidth = plan.ToggleWidthPx
            Dim stateStepWidth = plan.StepWidthPx

            Dim toggleRect As SKRect
            Dim stepRect As SKRect
            Dim detailRect As SKRect

            ' Left-to-right puts the step badge at the start and the toggle at the end, with the
            ' chip detail area between them, separated by 8 dpi on each side; right-to-left swaps
            ' the two ends. The toggle is inset 3 dpi vertically and the badge 4 dpi.
            If isRtl Then
                toggleRect = PixelSnap.SnapRect(New SKRect(ruleContentRect.Left, ruleContentRect.Top + 3.0F * dpi, ruleContentRect.Left + toggleWidth, ruleContentRect.Bottom - 3.0F * dpi), dpi)
                stepRect = PixelSnap.SnapRect(New SKRect(ruleContentRect.Right - stateStepWidth, ruleContentRect.Top + 4.0F * dpi, ruleContentRect.Right, ruleContentRect.Bottom - 4.0F * dpi), dpi)
                detailRect = New SKRect(toggleRect.Right + 8.0F * dpi, ruleContentRect.Top, stepRect.Left - 8.0F * dpi, ruleContentRect.Bottom)
            Else
                stepRect = PixelSnap.SnapRect(New SKRect(ruleContentRect.Left, ruleContentRect.Top + 4.0F * dpi, ruleContentRect.Left + stateStepWidth, ruleContentRect.Bottom - 4.0F * dpi), dpi)
                toggleRect = PixelSnap.SnapRect(New SKRect(ruleContentRect.Right - toggleWidth, ruleContentRect.Top + 3.0F * dpi, ruleContentRect.Right, ruleContentRect.Bottom - 3.0F * dpi), dpi)
                detailRect = New SKRect(stepRect.Right + 8.0F * dpi, ruleContentRect.Top, toggleRect.Left - 8.0F * dpi, ruleContentRect.Bottom)
            End If

            ' The badge is a pill whose radius is half its height, filled more strongly when the
            ' row is selected and labelled with the 1-based position.
            Using stepBackground = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(If(selected, CByte(64), CByte(28)))}
                canvas.DrawRoundRect(stepRect, stepRect.Height * 0.5F, stepRect.Height * 0.5F, stepBackground)
            End Using
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, (index + 1).ToString(CultureInfo.CurrentCulture), stepRect, dpi, DRAVOLIOTextStyle.Micro, DRAVOLIOFilterBuilderPolicy.ResolveMutedTextColor(ctx), TypographyTextPrimitives.TextAlign.Center)

            ' The field chip is always drawn. When the row gets too narrow,
            ' later chips that do not fit are skipped.
            DrawConditionChip(canvas, ctx, BuildFieldChipText(rule), detailRect, dpi, accent, 0, isRtl, plan)
            ' The operator chip needs a plan that allows at least two chips; the value chip needs
            ' three and an operator that takes a value.
            If plan.MaxConditionChips >= 2 Then DrawConditionChip(canvas, ctx, DRAVOLIOFilterBuilderPolicy.BuildOperatorCaption(rule.FilterOperator), detailRect, dpi, accent, 1, isRtl, plan)
            If plan.MaxConditionChips >= 3 AndAlso DRAVOLIOFilterBuilderPolicy.OperatorUsesValue(rule.FilterOperator) Then DrawConditionChip(canvas, ctx, BuildValueChipText(rule), detailRect, dpi, accent, 2, isRtl, plan)

            ' The toggle's rectangle is recorded after drawing, so the mouse handlers hit-test
            ' exactly where it was painted.
            DrawToggle(canvas, ctx, toggleRect, dpi, accent, toggleText, rule.IsEnabled, index, plan)
            _toggleHits.Add(New RuleToggleHit(index, toggleRect))
        End Sub

        Private Sub DrawConditionChip(canvas As SKCanvas, ctx As JalriRexContext, text As String, availableRect As SKRect, dpi As Single, accent As SKColor, order As Integer, isRtl As Boolean, plan As DRAVOLIOFilterBuilderLayoutPlan)
            ' Each chip is placed independently from the same detail rectangle, so the three calls
            ' agree on positions without sharing any state.
            If availableRect.Width <= 1.0F OrElse availableRect.Height <= 1.0F Then Return

            ' Slot widths are: field up to 120 dpi or half the area, operator up to 92 dpi or 32%,
            ' value up to 160 dpi or 38%. Their sum can exceed the area, which is what lets the
            ' bounds check below drop later chips.
            Dim gap As Single = plan.ChipGapPx
            Dim weights(2) As Single
            weights(0) = Math.Min(120.0F * dpi, availableRect.Width * 0.5F)
            weights(1) = Math.Min(92.0F * dpi, availableRect.Width * 0.32F)
            weights(2) = Math.Min(160.0F * dpi, availableRect.Width * 0.38F)

            ' A chip starts after the earlier slots' widths and gaps, measured from the leading
            ' edge. Example at dpi 1 with a 300 px area and a 6 px gap: widths 120, 92 and 114, so
            ' the field chip spans 0 to 120, the operator 126 to 218, and the value 224 to 338,
            ' which passes the right edge and is skipped.
            Dim chipLeft As Single
            If isRtl Then
                chipLeft = availableRect.Right
                For i = 0 To order
                    chipLeft -= weights(i)
                    If i < order Then chipLeft -= gap
                Next
            Else
                chipLeft = availableRect.Left
                For i = 0 To order - 1
                    chipLeft += weights(i) + gap
                Next
            End If

            Dim chipRect = PixelSnap.SnapRect(
    New SKRect(chipLeft, availableRect.Top + 4.0F * dpi, chipLeft + weights(order), availableRect.Bottom - 4.0F * dpi),
    dpi)

            ' A chip that crosses either side of the area after snapping is not drawn at all,
            ' rather than being clipped.
            If chipRect.Left < availableRect.Left OrElse chipRect.Right > availableRect.Right Then Return

            ' Fill alpha rises by 8 per slot, giving 24, 32 and 40.
            Using background = New SKPaint() With {
        .IsAntialias = True,
        .Style = SKPaintStyle.Fill,
        .Color = accent.WithAlpha(CByte(24 + order * 8))
    }
                canvas.DrawRoundRect(chipRect, chipRect.Height * 0.5F, chipRect.Height * 0.5F, background)
            End Using

            ' Text alignment follows the reading direction, with 8 dpi of horizontal padding
            ' inside the chip.
            TypographyTextPrimitives.DrawSingleLineText(
    canvas,
    ctx,
    text,
    InsetHorizontal(chipRect, 8.0F * dpi),
    dpi,
    DRAVOLIOTextStyle.Small,
    DRAVOLIOFilterBuilderPolicy.ResolvePrimaryTextColor(ctx),
    If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
        End Sub

        Private Sub DrawToggle(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single, accent As SKColor, text As String, enabledRule As Boolean, index As Integer, plan As DRAVOLIOFilterBuilderLayoutPlan)
            ' Enabled rules get a stronger base alpha, 58 against 22; hover adds 18 and press adds
            ' 32, and both apply together, with 255 as the ceiling. Example: an enabled toggle
            ' that is hovered and pressed reaches 58 + 18 + 32 = 108.
            Dim backgroundAlpha As Byte = If(enabledRule, CByte(58), CByte(22))
            If index = _hoverToggleRuleIndex Then backgroundAlpha = CByte(Math.Min(255, backgroundAlpha + 18))
            If index = _pressedToggleRuleIndex Then backgroundAlpha = CByte(Math.Min(255, backgroundAlpha + 32))

            Using background = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(backgroundAlpha)}
                canvas.DrawRoundRect(rect, rect.Height * 0.5F, rect.Height * 0.5F, background)
            End Using

            ' Draw a compact knob so enabled and disabled states remain visually
            ' distinct even when the row is narrow.
            Dim thumbSize = Math.Max(4.0F * dpi, rect.Height - 8.0F * dpi)
            ' The thumb sits 4 dpi from the right edge when the rule is enabled and 4 dpi from the
            ' left when it is not, whatever the reading direction.
            Dim thumbLeft = If(enabledRule, rect.Right - thumbSize - 4.0F * dpi, rect.Left + 4.0F * dpi)
            Using thumb = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(190)}
                canvas.DrawOval(New SKRect(thumbLeft, rect.MidY - thumbSize * 0.5F, thumbLeft + thumbSize, rect.MidY + thumbSize * 0.5F), thumb)
            End Using

            ' Without a plan the ON or OFF label is always drawn; with one, only when the plan
            ' allows toggle text.
            If plan Is Nothing OrElse plan.ShowToggleText Then TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, rect, dpi, DRAVOLIOTextStyle.Micro, DRAVOLIOFilterBuilderPolicy.ResolveMutedTextColor(ctx), TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Private Shared Function BuildFieldChipText(rule As DRAVOLIOFilterRule) As String
            ' Placeholder text stands in when there is no rule to read.
            If rule Is Nothing Then Return "Field"
            Return DRAVOLIOFilterBuilderPolicy.NormalizeFieldName(rule.FieldName)
        End Function

        Private Shared Function BuildValueChipText(rule As DRAVOLIOFilterRule) As String
            If rule Is Nothing Then Return "Value"
            Dim text = DRAVOLIOFilterBuilderPolicy.NormalizeValueText(rule.ValueText)
            ' A value that normalizes to nothing also shows "Value", so the chip never renders
            ' blank.
            If text.Length = 0 Then Return "Value"
            Return text
        End Function

        Private Sub DrawFooter(canvas As SKCanvas, ctx As JalriRexContext, content As SKRect, dpi As Single, accent As SKColor, isRtl As Boolean, plan As DRAVOLIOFilterBuilderLayoutPlan)
            ' When shown, the footer draws a hairline separator along its top edge, then the
            ' summary aligned to the reading direction.
            If plan Is Nothing OrElse Not plan.ShowFooter Then Return

            Dim footerRect = New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            Using linePaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = DRAVOLIOFilterBuilderPolicy.ResolveMutedTextColor(ctx).WithAlpha(46)}
                canvas.DrawLine(footerRect.Left, footerRect.Top, footerRect.Right, footerRect.Top, linePaint)
            End Using

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, footerRect, dpi, DRAVOLIOTextStyle.Small, DRAVOLIOFilterBuilderPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            ' Hover targets are resolved with toggles first, then header buttons, then rows, so a
            ' toggle inside a row never also highlights the row; a repaint is requested only when
            ' one of the three hover values changes.
            Dim toggleHit = HitTestToggle(ptPx)
            Dim hoverToggleIndex = If(toggleHit Is Nothing, -1, toggleHit.RuleIndex)
            Dim hoverAction = If(hoverToggleIndex < 0, HitTestAction(ptPx), FilterAction.None)
            Dim hoverRule = If(hoverAction = FilterAction.None AndAlso hoverToggleIndex < 0, HitTestRule(ptPx), -1)
            If hoverAction = _hoverAction AndAlso hoverRule = _hoverRuleIndex AndAlso hoverToggleIndex = _hoverToggleRuleIndex Then Return
            _hoverAction = hoverAction
            _hoverRuleIndex = hoverRule
            _hoverToggleRuleIndex = hoverToggleIndex
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the left button starts a press; any other button returns False.
            If button <> MouseButtons.Left Then Return False
            Dim toggleHit = HitTestToggle(ptPx)
            _pressedToggleRuleIndex = If(toggleHit Is Nothing, -1, toggleHit.RuleIndex)
            ' Press targets use the same priority as hover: a toggle hit blocks the button test,
            ' and either hit blocks the row test.
            _pressedAction = If(_pressedToggleRuleIndex < 0, HitTestAction(ptPx), FilterAction.None)
            _pressedRuleIndex = If(_pressedAction = FilterAction.None AndAlso _pressedToggleRuleIndex < 0, HitTestRule(ptPx), -1)
            If _pressedToggleRuleIndex >= 0 OrElse _pressedAction <> FilterAction.None OrElse _pressedRuleIndex >= 0 Then
                InvalidateVisual()
                Return True
            End If
            ' A press on empty space still returns True when it falls inside the content
            ' rectangle, without starting any pressed state.
            Return _contentRect.Contains(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> MouseButtons.Left Then Return False
            ' The pressed targets are captured and then cleared before acting, so the repaint
            ' after the action shows no pressed styling, and a release that matches nothing leaves
            ' no state stuck.
            Dim action = _pressedAction
            Dim ruleIndex = _pressedRuleIndex
            Dim toggleIndex = _pressedToggleRuleIndex
            _pressedAction = FilterAction.None
            _pressedRuleIndex = -1
            _pressedToggleRuleIndex = -1
            Dim toggleHit = HitTestToggle(ptPx)
            ' A click counts only when the release lands on the same target that was pressed;
            ' ToggleRuleEnabled requests its own repaint.
            If toggleIndex >= 0 AndAlso toggleHit IsNot Nothing AndAlso toggleHit.RuleIndex = toggleIndex Then
                ToggleRuleEnabled(toggleIndex)
                Return True
            End If
            ' HitTestAction rejects disabled buttons, so an action that is no longer available at
            ' release time is not applied.
            If action <> FilterAction.None AndAlso action = HitTestAction(ptPx) Then
                ApplyAction(action)
                InvalidateVisual()
                Return True
            End If
            ' Releasing on the pressed row selects it, raising SelectedRuleChanged only if the
            ' index actually changes.
            If ruleIndex >= 0 AndAlso ruleIndex = HitTestRule(ptPx) Then
                SetSelectedRuleIndex(ruleIndex, shouldRaiseEvent:=True)
                InvalidateVisual()
                Return True
            End If
            ' The press began on a target but was released elsewhere: the press is dropped, the
            ' repaint clears the pressed look, and the event is still reported as handled.
            If action <> FilterAction.None OrElse ruleIndex >= 0 OrElse toggleIndex >= 0 Then
                InvalidateVisual()
                Return True
            End If
            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' Leaving drops every hover and pressed state, so no row, toggle or button stays
            ' highlighted.
            ResetPointerState()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            ResetPointerState()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            ' Only the pressed state is cleared here; hover indices are left as they were.
            _pressedAction = FilterAction.None
            _pressedRuleIndex = -1
            _pressedToggleRuleIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            ' Keys are ignored while the control is disabled; every handled key returns True even
            ' when it changes nothing, such as Up on the first rule.
            If Not Enabled Then Return False
            Select Case keyCode
                Case Keys.Up
                    ' With no selection (-1), Up lands on 0, and so does Down, since -1 + 1 = 0;
                    ' at either end of the list the index stays where it is.
                    SetSelectedRuleIndex(Math.Max(0, _selectedRuleIndex - 1), shouldRaiseEvent:=True)
                    Return True
                Case Keys.Down
                    SetSelectedRuleIndex(Math.Min(Math.Max(0, _rules.Count - 1), _selectedRuleIndex + 1), shouldRaiseEvent:=True)
                    Return True
                ' Insert and the keypad plus key add the default rule, and Delete and Backspace
                ' remove the selected one, through the same ApplyAction path as the header
                ' buttons; the cap and selection checks inside AddRule and RemoveSelectedRule
                ' still apply.
                Case Keys.Insert, Keys.Add
                    ApplyAction(FilterAction.AddRule)
                    Return True
                Case Keys.Delete, Keys.Back
                    ApplyAction(FilterAction.RemoveRule)
                    Return True
                Case Keys.Home
                    SetSelectedRuleIndex(If(_rules.Count > 0, 0, -1), shouldRaiseEvent:=True)
                    Return True
                Case Keys.End
                    ' On an empty list this passes -1, the same value Home uses in that case.
                    SetSelectedRuleIndex(_rules.Count - 1, shouldRaiseEvent:=True)
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' Focus eligibility comes from the shared composite-content policy, based on the
            ' contract, visibility and enabled state.
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled)
        End Function

        Private Sub SetRulesInternal(rules As IEnumerable(Of DRAVOLIOFilterRule), shouldRaiseEvents As Boolean)
            ' Replaces the whole list: the old selection index is re-clamped to the new count, and
            ' when shouldRaiseEvents is set, both events fire even if the new rules match the old
            ' ones.
            _rules.Clear()
            _rules.AddRange(DRAVOLIOFilterBuilderPolicy.CloneRules(rules))
            NormalizeSelectionAfterRuleChange()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilterBuilder.SetRules")
            InvalidateVisual()
            If shouldRaiseEvents Then
                RaiseRulesChangedSafe()
                RaiseSelectedRuleChangedSafe()
            End If
        End Sub

        Private Sub SetSelectedRuleIndex(value As Integer, shouldRaiseEvent As Boolean)
            ' ClampIndex maps the request into the rule range, and an unchanged result returns
            ' before any repaint or event, so selecting the current row again stays silent.
            Dim normalizedValue = DRAVOLIOFilterBuilderPolicy.ClampIndex(value, _rules.Count)
            If _selectedRuleIndex = normalizedValue Then Return
            _selectedRuleIndex = normalizedValue
            ' The scroll position is recomputed at once, so the next paint starts from a top index
            ' that accounts for the new selection.
            _topRuleIndex = DRAVOLIOFilterBuilderPolicy.EnsureVisibleTopIndex(_selectedRuleIndex, _topRuleIndex, _rules.Count)
            InvalidateVisual()
            If shouldRaiseEvent Then RaiseSelectedRuleChangedSafe()
        End Sub

        Private Sub NormalizeSelectionAfterRuleChange()
            ' Unlike SetSelectedRuleIndex, this neither repaints nor raises events, and callers do
            ' both; the fallback to 0 means a non-empty list never leaves here without a
            ' selection.
            _selectedRuleIndex = DRAVOLIOFilterBuilderPolicy.ClampIndex(_selectedRuleIndex, _rules.Count)
            If _selectedRuleIndex < 0 AndAlso _rules.Count > 0 Then _selectedRuleIndex = 0
            _topRuleIndex = DRAVOLIOFilterBuilderPolicy.EnsureVisibleTopIndex(_selectedRuleIndex, _topRuleIndex, _rules.Count)
        End Sub

        Private Sub ApplyAction(action As FilterAction)
            ' None falls through every case and has no effect.
            Select Case action
                Case FilterAction.AddRule
                    ' Adds a placeholder rule; AddRule's own cap applies, so this does nothing
                    ' once the list is full.
                    AddRule("Field", DRAVOLIOFilterOperator.Contains, "Value")
                Case FilterAction.RemoveRule
                    RemoveSelectedRule()
                Case FilterAction.ClearRules
                    ClearRules()
            End Select
        End Sub

        Private Function HitTestToggle(pt As SKPoint) As RuleToggleHit
            ' Searches only the toggles drawn in the last paint and returns the first whose
            ' rectangle contains the point, or Nothing.
            For Each toggleHit In _toggleHits
                If toggleHit Is Nothing Then Continue For
                If toggleHit.RectPx.Contains(pt.X, pt.Y) Then Return toggleHit
            Next
            Return Nothing
        End Function

        Private Sub ToggleRuleEnabled(index As Integer)
            If index < 0 OrElse index >= _rules.Count Then Return
            ' Flips the stored rule in place and selects it without SelectedRuleChanged, raising
            ' only RulesChanged.
            _rules(index).IsEnabled = Not _rules(index).IsEnabled
            SetSelectedRuleIndex(index, shouldRaiseEvent:=False)
            InvalidateVisual()
            RaiseRulesChangedSafe()
        End Sub

        Private Function HitTestAction(pt As SKPoint) As FilterAction
            ' Each button counts only while its enabling condition holds, the same condition
            ' DrawHeader uses to dim it.
            If _addRect.Contains(pt.X, pt.Y) AndAlso _rules.Count < FilterBuilderTokens.MaxStoredRules Then Return FilterAction.AddRule
            If _removeRect.Contains(pt.X, pt.Y) AndAlso _selectedRuleIndex >= 0 Then Return FilterAction.RemoveRule
            If _clearRect.Contains(pt.X, pt.Y) AndAlso _rules.Count > 0 Then Return FilterAction.ClearRules
            Return FilterAction.None
        End Function

        Private Function HitTestRule(pt As SKPoint) As Integer
            If _rules.Count = 0 OrElse Not _ruleListRect.Contains(pt.X, pt.Y) Then Return -1
            ' Rebuilds the row grid from the last paint's cached metrics, with height floored at 1
            ' and gap at 0; the loop stops at the last rule when fewer than visibleRows remain
            ' below the top index. Example: five visible rows, seven rules and top index 4 test
            ' only rows 0 to 2.
            Dim rowHeight = Math.Max(1.0F, _lastRuleRowHeightPx)
            Dim rowGap = Math.Max(0.0F, _lastRuleGapPx)
            For rowIndex = 0 To Math.Min(_lastRuleVisibleRows - 1, _rules.Count - _topRuleIndex - 1)
                Dim rowTop = _ruleListRect.Top + rowIndex * (rowHeight + rowGap)
                Dim rowRect = New SKRect(_ruleListRect.Left, rowTop, _ruleListRect.Right, rowTop + rowHeight)
                If rowRect.Contains(pt.X, pt.Y) Then Return _topRuleIndex + rowIndex
            Next
            Return -1
        End Function

        Private Sub ResetPointerState()
            ' Skips the repaint when nothing was hovered or pressed.
            If _hoverAction = FilterAction.None AndAlso _pressedAction = FilterAction.None AndAlso _hoverRuleIndex < 0 AndAlso _pressedRuleIndex < 0 AndAlso _hoverToggleRuleIndex < 0 AndAlso _pressedToggleRuleIndex < 0 Then Return
            _hoverAction = FilterAction.None
            _pressedAction = FilterAction.None
            _hoverRuleIndex = -1
            _pressedRuleIndex = -1
            _hoverToggleRuleIndex = -1
            _pressedToggleRuleIndex = -1
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' No clamping: an inset larger than half the size yields an inverted rectangle, which
        ''' Render rejects through its width check.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
        End Function

        Private Shared Function InsetHorizontal(rect As SKRect, insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx, rect.Top, rect.Right - insetPx, rect.Bottom)
        End Function

        Private Sub RaiseRulesChangedSafe()
            ' An exception from a handler goes to the exception silencer instead of propagating to
            ' the input handler or public method that raised the event; as with any multicast
            ' delegate, handlers after the one that threw are not called.
            Try
                RaiseEvent RulesChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
        "DRAVOLIOFilterBuilder.RulesChanged",
        NameOf(RaiseRulesChangedSafe))
            End Try
        End Sub

        Private Sub RaiseSelectedRuleChangedSafe()
            Try
                RaiseEvent SelectedRuleChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
        "DRAVOLIOFilterBuilder.SelectedRuleChanged",
        NameOf(RaiseSelectedRuleChangedSafe))
            End Try
        End Sub

        Friend Function CreateFilterBuilderReadinessManifest() As DRAVOLIOFilterBuilderReadinessManifest
            ' Returns the default manifest regardless of this instance's rules or settings.
            Return DRAVOLIOFilterBuilderReadinessManifest.CreateDefault()
        End Function

        ''' <summary>
        ''' Pairs a rule index with its toggle's pixel rectangle as of one paint; the pair reflects
        ''' the list as it was when drawn.
        ''' </summary>
        Private NotInheritable Class RuleToggleHit
            Friend Sub New(ruleIndex As Integer, rectPx As SKRect)
                Me.RuleIndex = ruleIndex
                Me.RectPx = rectPx
            End Sub

            Friend ReadOnly Property RuleIndex As Integer
            Friend ReadOnly Property RectPx As SKRect
        End Class
    End Class

End Namespace
