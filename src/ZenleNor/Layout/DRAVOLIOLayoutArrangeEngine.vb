' Turns a layout node tree and a context into a DRAVOLIOLayoutPlan. Arrange resets the navigation
' counter and opens the measure engine's per-pass cache. It measures the root to get the plan's
' desired size, then places nodes recursively through ArrangeCore, and closes the cache in a
' Finally block. ArrangeCore hands composite kinds to their layout classes together with the
' shared measure engine and this engine, and those classes call back into ArrangeCore for their
' children. Control nodes end in ArrangeControl, which writes one slot per control into the shared
' dictionary. The counter and the cache are instance state, so one instance cannot run two Arrange
' passes at the same time.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Controls

Namespace ZenleNor.Layout
' The only layout component allowed to resolve final slots. It consumes partial
' measurement facts, applies padding/margin/alignment/gap, forwards host-assigned
' sizes into composite nodes, and emits a DRAVOLIOLayoutPlan keyed by DRAVOLIO controls.
Friend NotInheritable Class DRAVOLIOLayoutArrangeEngine
    ''' <summary>
    ''' Created once and passed to every composite layout, so within a pass arrangement reuses the
    ''' sizes cached during the measure sweep.
    ''' </summary>
    Private ReadOnly _measure As DRAVOLIOLayoutMeasureEngine
    ''' <summary>
    ''' Gives each control slot its order index in the sequence ArrangeControl reaches controls, so
    ''' the first placed control gets 0.
    ''' </summary>
    Private _navigationCounter As Integer

    Public Sub New()
        _measure = New DRAVOLIOLayoutMeasureEngine()
    End Sub

    Friend Function Arrange(node As DRAVOLIOLayoutNode, context As DRAVOLIOLayoutContext) As DRAVOLIOLayoutPlan
        Dim slots As New Dictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot)()
        ' Reset before the early return, so every call starts numbering from zero.
        _navigationCounter = 0

        ' Missing input or empty bounds yields a plan with no slots and an empty desired size, and
        ' the measure cache is never opened.
        If node Is Nothing OrElse context Is Nothing OrElse context.BoundsLogical.IsEmpty Then
            Return New DRAVOLIOLayoutPlan(SkiaSharp.SKSize.Empty, slots)
        End If

        _measure.BeginPassCache()
        Try
            ' The desired size is only reported in the plan; arrangement always uses BoundsLogical
            ' as its bounds, whatever this size is.
            Dim desiredSize As SkiaSharp.SKSize = _measure.Measure(node, context)
            ArrangeCore(node, context.BoundsLogical, context, slots)
            Return New DRAVOLIOLayoutPlan(desiredSize, slots)
        Finally
            _measure.EndPassCache()
        End Try

    End Function

    Friend Sub ArrangeCore(node As DRAVOLIOLayoutNode, bounds As SkiaSharp.SKRect, context As DRAVOLIOLayoutContext, slots As IDictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot))
        ' Empty bounds drop the whole subtree, so none of its controls get slots.
        If node Is Nothing OrElse bounds.IsEmpty Then Return

        Select Case node.Kind
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Control
                ArrangeControl(node, bounds, context, slots)
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Grid
                DRAVOLIOGridLayout.Arrange(node, bounds, context, _measure, Me, slots)
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.SplitPane
                DRAVOLIOSplitPaneLayout.Arrange(node, bounds, context, _measure, Me, slots)
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Flow
                DRAVOLIOFlowLayout.Arrange(node, bounds, context, _measure, Me, slots)
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.TileGrid
                DRAVOLIOTileGridLayout.Arrange(node, bounds, context, _measure, Me, slots)
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Page
                DRAVOLIOPageLayout.Arrange(node, bounds, context, _measure, Me, slots)
            Case DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind.Section
                DRAVOLIOSectionLayout.Arrange(node, bounds, context, _measure, Me, slots)
            ' Any kind not listed above is arranged as a stack.
            Case Else
                DRAVOLIOStackLayout.Arrange(node, bounds, context, _measure, Me, slots)
        End Select
    End Sub

    Private Sub ArrangeControl(node As DRAVOLIOLayoutNode, bounds As SkiaSharp.SKRect, context As DRAVOLIOLayoutContext, slots As IDictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot))
        ' Null or hidden controls get no slot and do not use up a navigation index.
        If node.Control Is Nothing OrElse slots Is Nothing Then Return
        If Not node.Control.Visible Then Return

        Dim controlAvailable As SkiaSharp.SKRect = DRAVOLIOLayoutInset.ApplyInside(bounds, node.Margin)
        ' A margin as wide as the bounds leaves no room, and the control is skipped.
        If controlAvailable.IsEmpty OrElse controlAvailable.Width <= 0.0! OrElse controlAvailable.Height <= 0.0! Then Return

        ' The size passed is the margin-reduced rectangle, so the cached registry result is only
        ' reused when measurement asked at exactly this size.
        Dim result As DRAVOLIOSizeResult = _measure.ResolveControlSizeResult(
            node,
            New SkiaSharp.SKSize(controlAvailable.Width, controlAvailable.Height),
            context)
        ' The fallback is only for alignment; the slot factory still receives the raw result,
        ' which may be Nothing.
        Dim sizeResult As DRAVOLIOSizeResult = If(result Is Nothing, DRAVOLIOIntrinsicSizeRegistry.EmptyResult(), result)
        Dim slotBounds As SkiaSharp.SKRect = ApplyAlignment(
            controlAvailable,
            sizeResult.DesiredSize,
            node.ForcedOuterWidth,
            node.ForcedOuterHeight,
            node.Alignment,
            sizeResult.CanGrowWidth)
        Dim slot As DRAVOLIOLayoutSlot = DRAVOLIOLayoutSlotFactory.CreateForResolvedSize(
            node.Control,
            slotBounds,
            result,
            _navigationCounter)
        ' The index advances even when the control turns out to be a duplicate.
        _navigationCounter += 1

        ' A duplicate is reported, and then its slot is overwritten, so the last arrangement of a
        ' control wins.
        If slots.ContainsKey(node.Control) Then
            context.Diagnostics.AddError("DRAVOLIOLayout.DuplicateControl",
            "The same control was arranged more than once in one DRAVOLIOLayoutPlan.",
            "Type=" & node.Control.GetType().Name)
        End If
        slots(node.Control) = slot
    End Sub

    ''' <summary>
    ''' Example: available (10,20)-(210,70) with desired 80x30 and Center gives width 80 and left
    ''' 10+(200-80)/2=70, so the slot is (70,20,150,50). With Stretch and allowStretchWidth the
    ''' width becomes 200. A forced width of 120 raises 80 to 120, capped at 200. Height never
    ''' stretches; only a forced height grows it, and the top is always the available top.
    ''' </summary>
    Private Shared Function ApplyAlignment(availableBounds As SkiaSharp.SKRect, desired As SkiaSharp.SKSize, forcedOuterWidth As Single, forcedOuterHeight As Single, alignment As DRAVOLIOLayoutCrossAlignment, allowStretchWidth As Boolean) As SkiaSharp.SKRect
        Dim availableWidth As Single = Math.Max(0.0!, availableBounds.Width)
        Dim availableHeight As Single = Math.Max(0.0!, availableBounds.Height)
        Dim width As Single = Math.Min(Math.Max(0.0!, desired.Width), availableWidth)
        Dim height As Single = Math.Min(Math.Max(0.0!, desired.Height), availableHeight)
        Dim forcedWidth As Single = DRAVOLIOLayoutNode.SafeNonNegative(forcedOuterWidth)
        Dim forcedHeight As Single = DRAVOLIOLayoutNode.SafeNonNegative(forcedOuterHeight)

        ' forced composite sizes must win over control sizing
        If forcedWidth > 0.0! Then
            width = Math.Min(Math.Max(width, forcedWidth), availableWidth)
        ElseIf alignment = DRAVOLIOLayoutCrossAlignment.Stretch Then
            If allowStretchWidth Then
                width = availableWidth
            End If
        End If

        If forcedHeight > 0.0! Then
            height = Math.Min(Math.Max(height, forcedHeight), availableHeight)
        End If

        Dim left As Single = availableBounds.Left
        If alignment = DRAVOLIOLayoutCrossAlignment.Center Then left = availableBounds.Left + Math.Max(0.0!, (availableBounds.Width - width) / 2.0!)
        ' End aligns the slot's right edge with the available right edge.
        If alignment = DRAVOLIOLayoutCrossAlignment.End Then left = availableBounds.Right - width

        ' The slot top equals the content slot top so host controls can keep using
        ' top-aligned logical/physical mapping without a new placement rule.
        Return New SkiaSharp.SKRect(left, availableBounds.Top, left + width, availableBounds.Top + height)
    End Function

End Class
End Namespace
