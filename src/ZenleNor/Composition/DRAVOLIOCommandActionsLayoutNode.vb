' Lays out command action controls in a single row at one shared width. When space runs short it
' first shrinks every action toward a minimum width, then moves trailing actions behind an
' overflow button. The constructor turns the actions into deduplicated layout items. Measure
' reports the width the row needs with every action at its preferred width. Arrange asks
' ResolveFitPlan how many actions fit, places that many from the left, adds the overflow button
' after them, and records the actions left out. Clicking the overflow button passes the actions
' left out by the most recent Arrange to the overflow presenter registry.
Imports System
Imports System.Collections.Generic
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Composition
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOCommandActionsLayoutNode
        Inherits DRAVOLIOLayoutNodeBase

        ''' <summary>
        ''' Not one of Items; Arrange adds it to the result by itself, and only when the fit plan
        ''' asks for overflow.
        ''' </summary>
        Private ReadOnly _overflowButton As DRAVOLIOButton
        ''' <summary>
        ''' Cleared at the start of every Arrange and refilled with the visible actions that did not
        ''' fit, so it always reflects the latest Arrange. It stays empty after an early return.
        ''' </summary>
        Private ReadOnly _lastOverflowActions As List(Of DRAVOLIOControlBase) = New List(Of DRAVOLIOControlBase)()

        ''' <summary>
        ''' Padding of Nothing gives the all-zero structure value. Spacing is stored by the base
        ''' class and used both for the gaps between actions and for the gap before the overflow
        ''' button.
        ''' </summary>
        Friend Sub New(actions As IEnumerable(Of DRAVOLIOControlBase), Optional spacing As Single = 0.0F, Optional padding As DRAVOLIOLayoutThickness = Nothing)
            MyBase.New(CreateItems(actions), spacing, padding, DRAVOLIOLayoutAlignment.Center)
            _overflowButton = DRAVOLIOButton.Create("⋯").AsSubtle()
            _overflowButton.Name = "DRAVOLIO_CommandActions_Overflow"
            ' The command ignores the button argument and only opens the overflow for the last
            ' arranged state.
            _overflowButton.WithCommand(Sub(button As DRAVOLIOButton) PresentOverflow())
        End Sub

        ''' <summary>
        ''' Always reports room for every visible action at preferred width, because overflow is
        ''' only decided in Arrange. For example, 3 visible actions at width 167.2 with Spacing 9
        ''' give 3 * 167.2 + 2 * 9 = 519.6, plus horizontal padding. The height is the action height
        ''' plus padding, even when there are no actions.
        ''' </summary>
        Public Overrides Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize
            If context Is Nothing Then
                ' A missing context is swapped for an empty one, so validation still runs instead
                ' of failing on Nothing.
                context = New DRAVOLIOLayoutMeasureContext(SKSize.Empty, integrationContext:=Nothing)
            End If
            ValidateCommon(context, NameOf(DRAVOLIOCommandActionsLayoutNode))

            Dim profile As DRAVOLIOSizeProfile = DRAVOLIORuntimeSizeProfileService.Current
            Dim actionWidth As Single = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionWidth(profile)
            Dim actionHeight As Single = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionHeight(profile)
            Dim visibleCount As Integer = CountVisibleActions()
            Dim width As Single = 0F
            If visibleCount > 0 Then
                width = actionWidth * visibleCount + Spacing * Math.Max(0, visibleCount - 1)
            End If

            Return New SKSize(width + Padding.Horizontal, actionHeight + Padding.Vertical)
        End Function

        ''' <summary>
        ''' Every exit path returns a result. On an early exit the result holds no placements, which
        ''' leaves no action and no overflow button placed.
        ''' </summary>
        Public Overrides Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
            Dim result As DRAVOLIOLayoutArrangeResult = New DRAVOLIOLayoutArrangeResult()
            ' Cleared before any early return, so a stale overflow list never outlives the arrange
            ' pass that produced it.
            _lastOverflowActions.Clear()
            If context Is Nothing OrElse context.BoundsLogical.IsEmpty Then
                Return result
            End If

            Dim contentRect As SKRect = ResolveContentRect(context.BoundsLogical, Padding)
            If contentRect.IsEmpty Then
                Return result
            End If

            Dim visible As List(Of DRAVOLIOLayoutItem) = CollectVisibleItems(Items)
            If visible.Count = 0 Then
                Return result
            End If

            Dim profile As DRAVOLIOSizeProfile = DRAVOLIORuntimeSizeProfileService.Current
            Dim preferredWidth As Single = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionWidth(profile)
            Dim minimumWidth As Single = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionMinimumWidth(profile)
            Dim overflowWidth As Single = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionOverflowWidth(profile)
            ' The action height is clamped to the content height, so actions never spill
            ' vertically out of the padded bounds.
            Dim actionHeight As Single = Math.Min(DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionHeight(profile), contentRect.Height)
            If actionHeight <= 0F OrElse contentRect.Width <= 0F Then
                Return result
            End If

            Dim plan As DRAVOLIOCommandActionsFitPlan = ResolveFitPlan(visible.Count, contentRect.Width, preferredWidth, minimumWidth, overflowWidth, Spacing)
            ' Happens when not even the overflow button fits in the content width.
            If plan.VisibleActionCount <= 0 AndAlso Not plan.ShowOverflow Then
                Return result
            End If

            ' Visible items from index VisibleActionCount onward are the ones the overflow button
            ' will present.
            RememberOverflowActions(visible, plan.VisibleActionCount)

            ' Centers the row vertically. Because actionHeight is already at most the content
            ' height, the Max only guards against rounding.
            Dim top As Single = contentRect.Top + Math.Max(0F, (contentRect.Height - actionHeight) / 2F)
            Dim left As Single = contentRect.Left
            For index As Integer = 0 To plan.VisibleActionCount - 1
                Dim item As DRAVOLIOLayoutItem = visible(index)
                Dim actionRect As SKRect = New SKRect(left, top, left + plan.ActionWidth, top + actionHeight)
                ArrangeChild(item, actionRect, context, result)
                ' After the loop, left sits one Spacing past the last placed action, which is
                ' where the overflow button starts.
                left = actionRect.Right + Spacing
            Next

            If plan.ShowOverflow Then
                ' The overflow width is clipped to what remains of the content width. If nothing
                ' remains, the button is skipped, although its actions were still recorded for
                ' presentation.
                Dim availableOverflowWidth As Single = Math.Min(plan.OverflowWidth, Math.Max(0F, contentRect.Right - left))
                If availableOverflowWidth > 0F Then
                    Dim overflowRect As SKRect = New SKRect(left, top, left + availableOverflowWidth, top + actionHeight)
                    Dim overflowSlot As DRAVOLIOLayoutSlot = DRAVOLIOLayoutSlotFactory.CreateForControl(_overflowButton, overflowRect, context.IntegrationContext, _overflowButton.SizeIntent, 0)
                    result.Add(New DRAVOLIOLayoutPlacement(_overflowButton, overflowRect, Nothing, overflowSlot))
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Runs once, at construction. Nothing entries and repeated instances (by HashSet equality)
        ''' are dropped, and the first occurrence keeps its position. The width range and the fixed
        ''' height come from the size profile current at that moment, while Arrange re-reads the
        ''' tokens on every pass.
        ''' </summary>
        Private Shared Function CreateItems(actions As IEnumerable(Of DRAVOLIOControlBase)) As IEnumerable(Of DRAVOLIOLayoutItem)
            Dim created As List(Of DRAVOLIOLayoutItem) = New List(Of DRAVOLIOLayoutItem)()
            Dim seen As HashSet(Of DRAVOLIOControlBase) = New HashSet(Of DRAVOLIOControlBase)()
            If actions Is Nothing Then
                Return created
            End If

            For Each action In actions
                If action Is Nothing OrElse seen.Contains(action) Then
                    Continue For
                End If
                seen.Add(action)
                created.Add(DRAVOLIOComposition.Item(
                                    action,
                                    DRAVOLIOSizePolicy.Range(DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionMinimumWidth(DRAVOLIORuntimeSizeProfileService.Current),
                                                        DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionWidth(DRAVOLIORuntimeSizeProfileService.Current)),
                                    DRAVOLIOSizePolicy.Fixed(DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionHeight(DRAVOLIORuntimeSizeProfileService.Current)),
                                    DRAVOLIOLayoutAlignment.Center,
                                    Nothing,
                                    ""))
            Next
            Return created
        End Function

        ''' <summary>
        ''' Counts the same items that CollectVisibleItems would return in Arrange, skipping Nothing
        ''' and hidden items.
        ''' </summary>
        Private Function CountVisibleActions() As Integer
            Dim count As Integer = 0
            For Each item In Items
                If item IsNot Nothing AndAlso item.IsVisibleForLayout Then count += 1
            Next
            Return count
        End Function

        ''' <summary>
        ''' Starts at visibleActionCount clamped to zero, so a plan with no visible actions sends
        ''' every visible control to the overflow list. Items without a control are skipped.
        ''' </summary>
        Private Sub RememberOverflowActions(visible As List(Of DRAVOLIOLayoutItem), visibleActionCount As Integer)
            If visible Is Nothing Then
                Return
            End If

            For index As Integer = Math.Max(0, visibleActionCount) To visible.Count - 1
                Dim item As DRAVOLIOLayoutItem = visible(index)
                If item IsNot Nothing AndAlso item.Control IsNot Nothing Then
                    _lastOverflowActions.Add(item.Control)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Does nothing when the last Arrange put nothing in overflow. The result of TryPresent is
        ''' ignored.
        ''' </summary>
        Private Sub PresentOverflow()
            If _lastOverflowActions.Count = 0 Then
                Return
            End If

            DRAVOLIOCommandActionsOverflowPresenterRegistry.TryPresent(_overflowButton, _lastOverflowActions.AsReadOnly())
        End Sub

        ''' <summary>
        ''' Tries three layouts in order: all actions at preferred width, all actions shrunk evenly
        ''' but not below the minimum, then fewer actions plus an overflow slot. For example, 4
        ''' actions with width 500, preferred 167.2, minimum 121.6, overflow 76 and spacing 9: all
        ''' at preferred needs 695.8. Shrinking gives (500 - 27) / 4 = 118.25, which is below the
        ''' minimum. With 3 visible, (500 - 76 - 27) / 3 = 132.33 fits, so the result is 3 actions
        ''' at 132.33 plus overflow.
        ''' </summary>
        Private Shared Function ResolveFitPlan(
                                              actionCount As Integer,
                                              availableWidth As Single,
                                              preferredActionWidth As Single,
                                              minimumActionWidth As Single,
                                              overflowActionWidth As Single,
                                              actionSpacing As Single) As DRAVOLIOCommandActionsFitPlan
            Dim count As Integer = Math.Max(0, actionCount)
            Dim safeWidth As Single = SafeLength(availableWidth)
            ' An invalid preferred width falls back to 1, so the divisions and comparisons below
            ' always see a positive width.
            Dim preferred As Single = SafePositive(preferredActionWidth, 1F)
            ' The minimum is never above the preferred width; an invalid minimum becomes the
            ' preferred width, which turns off shrinking.
            Dim minimum As Single = Math.Min(preferred, SafePositive(minimumActionWidth, preferred))
            ' The overflow width is capped at the preferred width; an invalid one falls back to
            ' the minimum.
            Dim overflowWidth As Single = Math.Min(preferred, SafePositive(overflowActionWidth, minimum))
            Dim safeSpacing As Single = SafeLength(actionSpacing)
            If count <= 0 OrElse safeWidth <= 0F Then
                Return DRAVOLIOCommandActionsFitPlan.Empty()
            End If

            Dim allActionsWidth As Single = preferred * count + safeSpacing * Math.Max(0, count - 1)
            If allActionsWidth <= safeWidth Then
                Return New DRAVOLIOCommandActionsFitPlan(count, preferred, False, 0F)
            End If

            Dim adaptiveActionWidth As Single = (safeWidth - safeSpacing * Math.Max(0, count - 1)) / count
            If adaptiveActionWidth >= minimum Then
                Return New DRAVOLIOCommandActionsFitPlan(count, Math.Min(preferred, adaptiveActionWidth), False, 0F)
            End If

            ' Each step hides one more action. The overflow slot takes the hidden action's place
            ' in the spacing count, so the gaps stay visibleCount (actions plus overflow, minus
            ' one).
            For visibleCount As Integer = count - 1 To 0 Step -1
                Dim itemCountWithOverflow As Integer = visibleCount + 1
                Dim spacingWidth As Single = safeSpacing * Math.Max(0, itemCountWithOverflow - 1)
                Dim remainingWidth As Single = safeWidth - overflowWidth - spacingWidth
                ' With no actions left, only the overflow button is offered, and only if it fits
                ' on its own.
                If visibleCount = 0 Then
                    If overflowWidth <= safeWidth Then
                        Return New DRAVOLIOCommandActionsFitPlan(0, 0F, True, overflowWidth)
                    End If
                ElseIf remainingWidth > 0F Then
                    Dim actionWidth As Single = remainingWidth / visibleCount
                    If actionWidth >= minimum Then
                        Return New DRAVOLIOCommandActionsFitPlan(visibleCount, Math.Min(preferred, actionWidth), True, overflowWidth)
                    End If
                End If
            Next

            ' Reached only when even the overflow button is wider than the available width.
            Return DRAVOLIOCommandActionsFitPlan.Empty()
        End Function

        ''' <summary>
        ''' NaN, infinite and negative values become 0; zero itself is kept.
        ''' </summary>
        Private Shared Function SafeLength(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0F Then
                Return 0F
            End If
            Return value
        End Function

        ''' <summary>
        ''' Unlike SafeLength, this also rejects zero. The fallback is itself clamped to be
        ''' non-negative.
        ''' </summary>
        Private Shared Function SafePositive(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0F Then
                Return Math.Max(0F, fallback)
            End If
            Return value
        End Function

        ''' <summary>
        ''' The constructor sanitizes its inputs, so VisibleActionCount is never negative and both
        ''' widths are finite and non-negative.
        ''' </summary>
        Private NotInheritable Class DRAVOLIOCommandActionsFitPlan
            Friend Sub New(visibleActionCount As Integer, actionWidth As Single, showOverflow As Boolean, overflowWidth As Single)
                _VisibleActionCount = Math.Max(0, visibleActionCount)
                _ActionWidth = SafeLength(actionWidth)
                _ShowOverflow = showOverflow
                _OverflowWidth = SafeLength(overflowWidth)
            End Sub

            Friend ReadOnly Property VisibleActionCount As Integer
            Friend ReadOnly Property ActionWidth As Single
            Friend ReadOnly Property ShowOverflow As Boolean
            Friend ReadOnly Property OverflowWidth As Single

            ''' <summary>
            ''' Arrange treats this plan (no actions, no overflow) as "place nothing".
            ''' </summary>
            Friend Shared Function Empty() As DRAVOLIOCommandActionsFitPlan
                Return New DRAVOLIOCommandActionsFitPlan(0, 0F, False, 0F)
            End Function
        End Class
    End Class
End Namespace
