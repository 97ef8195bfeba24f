' Implements a horizontal tab strip that keeps an ordered list of tab items, one selected index,
' and hover and press state for tabs and navigation buttons, and scrolls the strip when the tabs
' overflow. Drawing and geometry are handed to a DRAVOLIOTabRenderer, which the mouse and tooltip
' code ask which tab or navigation button lies under a pixel point. The Friend members
' UpdateScrollMetrics, ConsumeEnsureSelectedVisibleRequest and RequestEnsureSelectedVisible bring
' scroll limits in and let the pending bring-selection-into-view flag be read and answered.
' Scrolling is animated by a motion timeline runner that moves the drawn offset toward a clamped
' target.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Components
Imports ZenleNor.Layout
Imports ZenleNor.Motion
Imports ZenleNor.Rendering
Imports ZenleNor.Theming

Namespace ZenleNor.Controls
    Public NotInheritable Class DRAVOLIOTabControl
        Inherits DRAVOLIOControlBase
        Implements Composition.IMASLayoutParticipant
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance. Each constructor asserts it
        ''' before doing anything else, and each Render hands it to the renderer.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTabControl))

        ''' <summary>
        ''' This list is the only store of tabs. The view below wraps the same list read-only, so
        ''' Items reflects later adds and clears while callers cannot modify it.
        ''' </summary>
        Private ReadOnly _items As New List(Of DRAVOLIOTabItem)()
        Private ReadOnly _itemsView As IReadOnlyList(Of DRAVOLIOTabItem)
        Private ReadOnly _renderer As DRAVOLIOTabRenderer

        ''' <summary>
        ''' Index fields use -1 for none. The selected index is either -1 or the position of an
        ''' enabled item, as the setter and AddTab enforce.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        Private _hoverNav As DRAVOLIOTabNavButtonKind = DRAVOLIOTabNavButtonKind.None
        Private _pressedNav As DRAVOLIOTabNavButtonKind = DRAVOLIOTabNavButtonKind.None
        ''' <summary>
        ''' This field holds the offset currently drawn. The target is where the running animation
        ''' ends and the start is where it began. The drawn offset and the target are kept within 0
        ''' to the maximum by ClampScroll.
        ''' </summary>
        Private _scrollOffsetPx As Single = 0.0F
        Private _targetScrollOffsetPx As Single = 0.0F
        Private _scrollMotionStartPx As Single = 0.0F
        Private _maxScrollOffsetPx As Single = 0.0F
        ''' <summary>
        ''' Width of the visible strip as last reported through UpdateScrollMetrics. It sizes each
        ''' navigation scroll step and stays 0 until that call.
        ''' </summary>
        Private _viewportWidthPx As Single = 0.0F
        ''' <summary>
        ''' Set by the SelectedIndex setter, by AddTab's automatic selection and by the keyboard and
        ''' click paths through EnsureSelectedVisible.
        ''' </summary>
        Private _pendingEnsureSelectedVisible As Boolean = False
        Private _scrollMotionRunner As DRAVOLIOMotionTimelineRunner

        Public Event SelectedIndexChanged As EventHandler
        Public Event SelectedItemChanged As EventHandler

        Public Sub New()
            _contract.AssertConsumable()
            _itemsView = _items.AsReadOnly()
            _renderer = New DRAVOLIOTabRenderer(New DRAVOLIOVisualPrimitivesPainter())
            ' Starts with a local box 320 pixels wide and as tall as the tabs height token, until
            ' SetBounds replaces it.
            SetLocalLayoutBoundsInternal(New SkiaSharp.SKRect(0.0F, 0.0F, 320.0F, Values.TabsTokens.Height))
        End Sub

        Public Shared Function Create() As DRAVOLIOTabControl
            Return New DRAVOLIOTabControl()
        End Function
        Friend Sub SetBounds(bounds As SkiaSharp.SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            ' Negative sizes collapse to zero instead of inverting the rect. For example, x=10
            ' with width=-5 gives Left = Right = 10.
            SetLocalLayoutBoundsInternal(New SkiaSharp.SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
        End Sub
        Friend Function WithBounds(bounds As SkiaSharp.SKRect) As DRAVOLIOTabControl
            SetBounds(bounds)
            Return Me
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOTabControl
            SetBounds(x, y, width, height)
            Return Me
        End Function
        Public Function WithTab(text As String, Optional key As String = "", Optional enabled As Boolean = True) As DRAVOLIOTabControl
            AddTab(text, key, enabled)
            Return Me
        End Function

        Public Function WithSelectedIndex(value As Integer) As DRAVOLIOTabControl
            SelectedIndex = value
            Return Me
        End Function

        Public ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOTabItem)
            Get
                Return _itemsView
            End Get
        End Property

        ''' <summary>
        ''' These read-only views expose interaction and scroll state. The control itself is the
        ''' only writer of these fields.
        ''' </summary>
        Friend ReadOnly Property HoverIndex As Integer
            Get
                Return _hoverIndex
            End Get
        End Property

        Public ReadOnly Property PressedIndex As Integer
            Get
                Return _pressedIndex
            End Get
        End Property

        Friend ReadOnly Property HoverNavButton As DRAVOLIOTabNavButtonKind
            Get
                Return _hoverNav
            End Get
        End Property

        Friend ReadOnly Property PressedNavButton As DRAVOLIOTabNavButtonKind
            Get
                Return _pressedNav
            End Get
        End Property

        Friend ReadOnly Property ScrollOffsetPx As Single
            Get
                Return _scrollOffsetPx
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                ' Out-of-range or disabled indices normalise to -1, so assigning one clears the
                ' selection. With three tabs and index 2 selected, assigning 5 yields -1, which
                ' differs from 2, so both events fire.
                Dim normalized As Integer = NormalizeSelectableIndex(value)
                ' Assigning the current value again does nothing: no events and no scroll request.
                If _selectedIndex = normalized Then Return
                _selectedIndex = normalized
                ' Flags the new selection to be brought into view once the flag is read through
                ' ConsumeEnsureSelectedVisibleRequest.
                _pendingEnsureSelectedVisible = True
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property SelectedItem As DRAVOLIOTabItem
            Get
                ' Guards against -1 and against any index beyond the list.
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then Return Nothing
                Return _items(_selectedIndex)
            End Get
        End Property

        Public Function AddTab(text As String, Optional key As String = "", Optional enabled As Boolean = True) As DRAVOLIOTabItem
            Dim item As New DRAVOLIOTabItem(text, key, enabled)
            _items.Add(item)
            ' The first enabled tab added while nothing is selected becomes the selection. The
            ' field is written directly, so no selection events fire for this automatic pick.
            ' Disabled tabs added first stay unselected until an enabled one arrives.
            If _selectedIndex < 0 AndAlso enabled Then
                _selectedIndex = _items.Count - 1
                _pendingEnsureSelectedVisible = True
            End If
            InvalidateVisual()
            Return item
        End Function

        Public Sub ClearTabs()
            ' Every index, nav state, scroll value and the pending flag are reset together and any
            ' animation is stopped, so no stale index can point past the empty list. Unlike the
            ' setter, this raises no selection events.
            _items.Clear()
            _selectedIndex = -1
            _hoverIndex = -1
            _pressedIndex = -1
            _hoverNav = DRAVOLIOTabNavButtonKind.None
            _pressedNav = DRAVOLIOTabNavButtonKind.None
            _scrollOffsetPx = 0.0F
            _targetScrollOffsetPx = 0.0F
            _maxScrollOffsetPx = 0.0F
            _viewportWidthPx = 0.0F
            _pendingEnsureSelectedVisible = False
            StopAnimation()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Both layout entry points measure through MeasureIntrinsicSize with the current size
        ''' intent and take different parts of its result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(context)
            Return MeasureIntrinsicSize(sizeContext, SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
            Dim sizeContext As DRAVOLIOSizeContext = CreateSizeContext(context)
            Return MeasureIntrinsicSize(sizeContext, SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The preferred size grows with the tab labels, while the minimum size does not depend
            ' on the items.
            Dim preferred As SkiaSharp.SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTabsDesiredSize(ResolveIntrinsicTabsWidth(sizeContext))
            Dim minimum As SkiaSharp.SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTabsMinimumSize()
            Dim contentInset As DRAVOLIOLayoutInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateTabsContentInset()
            Dim visualOverflowInset As DRAVOLIOLayoutInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateTabsVisualOverflowInset()
            Dim hitOverflowInset As DRAVOLIOLayoutInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateTabsHitOverflowInset(preferred, sizeContext.Density)
            ' The maximum size passed here is unbounded in both directions.
            Return DRAVOLIOSizeResolver.FromMeasured(preferred, minimum, New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity), intent, sizeContext, True, False, contentInset, visualOverflowInset, hitOverflowInset, False)
        End Function

        Private Function ResolveIntrinsicTabsWidth(context As DRAVOLIOSizeContext) As Single
            ' An empty control still reports a fixed placeholder width.
            If _items.Count <= 0 Then Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveTabsEmptyWidth()

            ' The width is the horizontal padding, plus each item's width derived from its
            ' measured Body-style label, plus one gap between each neighbouring pair. Three tabs
            ' give padding + three item widths + two gaps. A null item counts as an empty label.
            Dim result As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTabsHorizontalPaddingWidth()
            For i As Integer = 0 To _items.Count - 1
                Dim item As DRAVOLIOTabItem = _items(i)
                Dim label As String = If(item Is Nothing, String.Empty, item.Text)
                Dim labelWidth As Single = DRAVOLIOLayoutTextMeasureGateway.Measure(context?.IntegrationContext, label, ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, Single.PositiveInfinity, False).Size.Width
                result += DRAVOLIOIntrinsicControlSizeMetrics.ResolveTabsItemWidth(labelWidth)
                If i > 0 Then
                    result += DRAVOLIOIntrinsicControlSizeMetrics.ResolveTabsItemGap()
                End If
            Next
            Return result
        End Function

        Private Shared Function CreateSizeContext(context As Composition.DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' Without a measure context, sizing uses an unbounded available size, default density
            ' and a scale of 1.
            If context Is Nothing Then Return New DRAVOLIOSizeContext(New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SkiaSharp.SKCanvas, ctx As JalriRexContext, pixelBounds As SkiaSharp.SKRect)
            _renderer.Render(canvas, ctx, Me, _contract, pixelBounds)
        End Sub

        Protected Overrides Function HitTest(ctx As JalriRexContext, ptPx As SkiaSharp.SKPoint) As Boolean
            ' Hit testing uses GetPixelHitBounds, while the mouse handlers below locate tabs
            ' within GetPixelBounds.
            Return GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SkiaSharp.SKPoint)
            Dim bounds As SkiaSharp.SKRect = GetPixelBounds(ctx)
            ' Navigation buttons take priority. When the pointer is over one, tab hover is cleared
            ' so only one element looks hovered.
            Dim navHover As DRAVOLIOTabNavButtonKind = _renderer.HitNavButton(ctx, bounds, ptPx, Me)
            _hoverNav = navHover
            If navHover <> DRAVOLIOTabNavButtonKind.None Then
                _hoverIndex = -1
            Else
                _hoverIndex = _renderer.HitIndex(ctx, bounds, ptPx, Me)
            End If
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SkiaSharp.SKPoint, button As Integer) As Boolean
            ' Only the left button starts a press. Other buttons return False and leave the event
            ' unhandled.
            If button <> CInt(MouseButtons.Left) Then Return False
            ' Focus is requested before the hit test, so a left click anywhere in the control,
            ' even between tabs, gives it keyboard focus.
            RequestFocus()
            Dim bounds As SkiaSharp.SKRect = GetPixelBounds(ctx)
            _pressedNav = _renderer.HitNavButton(ctx, bounds, ptPx, Me)
            If _pressedNav <> DRAVOLIOTabNavButtonKind.None Then
                _pressedIndex = -1
                InvalidateVisual()
                Return True
            End If
            _pressedIndex = _renderer.HitIndex(ctx, bounds, ptPx, Me)
            InvalidateVisual()
            ' Returns True only when the press landed on a tab, since nav presses have already
            ' returned above.
            Return _pressedIndex >= 0
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SkiaSharp.SKPoint, button As Integer) As Boolean
            ' Releasing any other button abandons a pending press without acting on it.
            If button <> CInt(MouseButtons.Left) Then
                _pressedIndex = -1
                _pressedNav = DRAVOLIOTabNavButtonKind.None
                InvalidateVisual()
                Return False
            End If

            Dim bounds As SkiaSharp.SKRect = GetPixelBounds(ctx)
            Dim navUp As DRAVOLIOTabNavButtonKind = _renderer.HitNavButton(ctx, bounds, ptPx, Me)
            ' Press state is copied and cleared before acting, so a click counts only when the
            ' release lands on the same button or tab that was pressed. Pressing one tab and
            ' releasing on another does nothing.
            Dim pressedNavSnapshot As DRAVOLIOTabNavButtonKind = _pressedNav
            _pressedNav = DRAVOLIOTabNavButtonKind.None
            If navUp <> DRAVOLIOTabNavButtonKind.None AndAlso navUp = pressedNavSnapshot Then
                ScrollByNav(navUp)
                Return True
            End If

            Dim upIndex As Integer = _renderer.HitIndex(ctx, bounds, ptPx, Me)
            Dim pressedIndexSnapshot As Integer = _pressedIndex
            _pressedIndex = -1
            If upIndex >= 0 AndAlso upIndex = pressedIndexSnapshot Then
                ' SelectIndexIfEnabled ignores disabled tabs, yet EnsureSelectedVisible still runs
                ' and asks again for the existing selection to be shown.
                SelectIndexIfEnabled(upIndex)
                EnsureSelectedVisible()
                Return True
            End If
            InvalidateVisual()
            ' A release over a tab or button that was not the pressed one is still reported as
            ' handled.
            Return upIndex >= 0 OrElse navUp <> DRAVOLIOTabNavButtonKind.None
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            _hoverIndex = -1
            _pressedIndex = -1
            _hoverNav = DRAVOLIOTabNavButtonKind.None
            _pressedNav = DRAVOLIOTabNavButtonKind.None
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            _hoverIndex = -1
            _pressedIndex = -1
            _hoverNav = DRAVOLIOTabNavButtonKind.None
            _pressedNav = DRAVOLIOTabNavButtonKind.None
            ' Unlike leave, cancel also stops a running scroll animation. The offset stays at its
            ' current in-between value and the target is unchanged.
            StopAnimation()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            _hoverIndex = -1
            _pressedIndex = -1
            _hoverNav = DRAVOLIOTabNavButtonKind.None
            _pressedNav = DRAVOLIOTabNavButtonKind.None
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Returning True lets the control take keyboard focus for the arrow, Home/End and paging
        ''' keys.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            ' With no tabs, every key falls through unhandled.
            If _items.Count <= 0 Then Return False
            Select Case keyCode
                Case Keys.Left
                    MoveSelection(-1)
                    EnsureSelectedVisible()
                    Return True
                Case Keys.Right
                    MoveSelection(1)
                    EnsureSelectedVisible()
                    Return True
                Case Keys.Home
                    SelectFirstEnabled()
                    EnsureSelectedVisible()
                    Return True
                Case Keys.End
                    SelectLastEnabled()
                    EnsureSelectedVisible()
                    Return True
                Case Keys.PageUp
                    ' Paging steps from the target offset rather than the drawn one, so presses
                    ' made during an animation add up. With a step of 120, two quick PageDown
                    ' presses from 0 aim at 240.
                    AnimateScrollTo(_targetScrollOffsetPx - DRAVOLIOTabPremiumVisualPolicy.ResolveNavigationScrollStep(_viewportWidthPx, ResolveCurrentDpi(ctx)))
                    Return True
                Case Keys.PageDown
                    AnimateScrollTo(_targetScrollOffsetPx + DRAVOLIOTabPremiumVisualPolicy.ResolveNavigationScrollStep(_viewportWidthPx, ResolveCurrentDpi(ctx)))
                    Return True
                Case Keys.Enter, Keys.Space
                    ' Enter and Space are consumed only when something is selected, and they just
                    ' repaint.
                    If _selectedIndex >= 0 Then
                        InvalidateVisual()
                        Return True
                    End If
            End Select
            Return False
        End Function

        ''' <summary>
        ''' Walks at most Count steps in the given direction, wrapping at both ends, and stops at
        ''' the first enabled item. With four tabs and index 3 selected, delta +1 wraps to 0, and if
        ''' 0 is disabled it tries 1. With no selection the walk starts from 0, so the first
        ''' candidate is 1 (or the last tab for -1) and index 0 is checked last. If no other tab is
        ''' enabled, the walk ends on the current index and the setter treats that as unchanged.
        ''' </summary>
        Private Sub MoveSelection(delta As Integer)
            If _items.Count <= 0 Then Return
            Dim start As Integer = If(_selectedIndex >= 0, _selectedIndex, 0)
            For i As Integer = 0 To _items.Count - 1
                start += delta
                If start < 0 Then start = _items.Count - 1
                If start >= _items.Count Then start = 0
                If _items(start) IsNot Nothing AndAlso _items(start).Enabled Then
                    SelectedIndex = start
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Home and End pick the first or last enabled tab. If no tab is enabled, the selection is
        ''' left as it is.
        ''' </summary>
        Private Sub SelectFirstEnabled()
            For i As Integer = 0 To _items.Count - 1
                If _items(i) IsNot Nothing AndAlso _items(i).Enabled Then
                    SelectedIndex = i
                    Return
                End If
            Next
        End Sub

        Private Sub SelectLastEnabled()
            For i As Integer = _items.Count - 1 To 0 Step -1
                If _items(i) IsNot Nothing AndAlso _items(i).Enabled Then
                    SelectedIndex = i
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Out-of-range and disabled targets only repaint, which clears the pressed look without
        ''' changing the selection.
        ''' </summary>
        Private Sub SelectIndexIfEnabled(index As Integer)
            If index < 0 OrElse index >= _items.Count Then
                InvalidateVisual()
                Return
            End If
            Dim item As DRAVOLIOTabItem = _items(index)
            If item Is Nothing OrElse Not item.Enabled Then
                InvalidateVisual()
                Return
            End If
            SelectedIndex = index
        End Sub

        ''' <summary>
        ''' Backs the SelectedIndex setter. It returns -1 for anything that is not the index of an
        ''' enabled item.
        ''' </summary>
        Private Function NormalizeSelectableIndex(index As Integer) As Integer
            If _items.Count <= 0 Then Return -1
            If index < 0 OrElse index >= _items.Count Then Return -1
            Dim item As DRAVOLIOTabItem = _items(index)
            If item Is Nothing OrElse Not item.Enabled Then Return -1
            Return index
        End Function

        Private Sub ScrollByNav(kind As DRAVOLIOTabNavButtonKind)
            ' The step is derived from the reported viewport width, and passing Nothing makes
            ' ResolveCurrentDpi use a scale of 1.
            Dim [step] As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveNavigationScrollStep(_viewportWidthPx, ResolveCurrentDpi(Nothing))
            Select Case kind
                Case DRAVOLIOTabNavButtonKind.LeftButton
                    AnimateScrollTo(_targetScrollOffsetPx - [step])
                Case DRAVOLIOTabNavButtonKind.RightButton
                    AnimateScrollTo(_targetScrollOffsetPx + [step])
            End Select
        End Sub

        ''' <summary>
        ''' Only raises the pending flag and repaints. The actual scroll target arrives later
        ''' through RequestEnsureSelectedVisible.
        ''' </summary>
        Private Sub EnsureSelectedVisible()
            _pendingEnsureSelectedVisible = True
            InvalidateVisual()
        End Sub

        Private Sub AnimateScrollTo(targetPx As Single)
            ' The target is clamped first, so scrolling past either end stops at 0 or at the
            ' maximum. A remaining distance of 0.25 pixels or less snaps at once with no
            ' animation, for example offset 100 and target 100.2.
            _targetScrollOffsetPx = ClampScroll(targetPx)
            If Math.Abs(_targetScrollOffsetPx - _scrollOffsetPx) <= 0.25F Then
                _scrollOffsetPx = _targetScrollOffsetPx
                StopAnimation()
                InvalidateVisual()
                Return
            End If

            ' Any running animation is disposed, and the new one starts from the offset currently
            ' drawn, so retargeting mid-animation continues from where the strip is.
            StopAnimation()
            _scrollMotionStartPx = _scrollOffsetPx
            ' The plan animates a progress value from 0 to 1, which ApplyScrollMotionFrame maps
            ' onto pixels. When the plan says not to animate, the offset jumps straight to the
            ' target.
            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.SelectionMove, 0.0F, 1.0F)
            If Not plan.ShouldAnimate Then
                _scrollOffsetPx = _targetScrollOffsetPx
                InvalidateVisual()
                Return
            End If
            _scrollMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIOTabControl.TabScroll", plan, AddressOf InvalidateVisual, AddressOf ApplyScrollMotionFrame, AddressOf CompleteScrollMotionFrame)
            _scrollMotionRunner.Start()
            InvalidateVisual()
        End Sub

        Private Sub ApplyScrollMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            Dim normalized As Single = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            ' Progress maps linearly onto the range: start 100, target 300 and progress 0.25 give
            ' 150. Progress is clamped first and the result clamped again, in case the maximum
            ' shrank after the animation began.
            _scrollOffsetPx = ClampScroll(_scrollMotionStartPx + (_targetScrollOffsetPx - _scrollMotionStartPx) * normalized)
            InvalidateVisual()
        End Sub

        Private Sub CompleteScrollMotionFrame(frame As DRAVOLIOMotionFrame)
            ' Completion pins the offset exactly to the target and drops the runner reference, so
            ' a later StopAnimation has nothing to dispose.
            _scrollOffsetPx = _targetScrollOffsetPx
            _scrollMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        Private Sub StopAnimation()
            ' Disposes and forgets the runner. With no runner it does nothing, which lets callers
            ' invoke it unconditionally.
            If _scrollMotionRunner IsNot Nothing Then
                _scrollMotionRunner.Dispose()
                _scrollMotionRunner = Nothing
            End If
        End Sub

        Friend Sub UpdateScrollMetrics(maxScrollOffsetPx As Single, viewportWidthPx As Single)
            ' Negative inputs become 0, and both offsets are clamped again to the new range. If
            ' the maximum drops from 400 to 150, an offset of 300 becomes 150. Until the first
            ' call the maximum is 0, so every scroll clamps to 0.
            _maxScrollOffsetPx = Math.Max(0.0F, maxScrollOffsetPx)
            _viewportWidthPx = Math.Max(0.0F, viewportWidthPx)
            _scrollOffsetPx = ClampScroll(_scrollOffsetPx)
            _targetScrollOffsetPx = ClampScroll(_targetScrollOffsetPx)
        End Sub

        Friend Sub RequestEnsureSelectedVisible(targetOffsetPx As Single)
            ' The pending flag is cleared before scrolling, so each raised request is answered
            ' once.
            _pendingEnsureSelectedVisible = False
            AnimateScrollTo(targetOffsetPx)
        End Sub

        Friend Function ConsumeEnsureSelectedVisibleRequest() As Boolean
            ' Reports the pending flag without clearing it. Only RequestEnsureSelectedVisible and
            ' ClearTabs reset it.
            Return _pendingEnsureSelectedVisible
        End Function

        Friend Function ClampScroll(value As Single) As Single
            ' Keeps values within 0 to the current maximum. With a maximum of 0, every value
            ' becomes 0.
            If value < 0.0F Then Return 0.0F
            If value > _maxScrollOffsetPx Then Return _maxScrollOffsetPx
            Return value
        End Function

        Private Shared Function ResolveCurrentDpi(ctx As JalriRexContext) As Single
            ' Falls back to 1 for a missing context or for a zero, negative, NaN or infinite DPI.
            If ctx IsNot Nothing Then
                Dim value As Single = ctx.Dpi
                If value > 0.0F AndAlso Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) Then Return value
            End If
            Return 1.0F
        End Function

        ' ============================================================
        ' Tooltip hit-test
        ' - Left / Right nav     -> not handled
        ' - Tab body             -> return true, text=Text
        ' ============================================================
        Public Function TryGetTooltipTextAt(clientX As Single,
                                            clientY As Single,
                                            ByRef text As String) As Boolean

            ' The out parameter is reset first, so every False return leaves it empty.
            text = String.Empty

            If _items Is Nothing OrElse _items.Count = 0 Then
                Return False
            End If

            If Host Is Nothing Then
                Return False
            End If

            Dim ctx As ZenleNor.Theming.JalriRexContext = Nothing
            Try
                ctx = Host.TryGetContext()
            Catch ex As Exception
                ' A failure to get the context is swallowed and treated as no context, so the
                ' lookup returns False instead of passing the exception on.
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, "TryGetTooltipTextAt", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Selectors\Tabs\DRAVOLIOTabControl.Tooltip.vb", 28)
                ctx = Nothing
            End Try

            If ctx Is Nothing Then
                Return False
            End If

            Dim dpi As Single = ctx.Dpi
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = 1.0F
            End If

            ' Client coordinates are scaled by DPI into the pixel space the renderer hit-tests in.
            ' At scale 1.5, client point (10, 5) becomes (15, 7.5).
            Dim ptPx As New SkiaSharp.SKPoint(
                clientX * dpi,
                clientY * dpi)

            Dim pixelBounds As SkiaSharp.SKRect = GetPixelBounds(ctx)

            ' Bounds of one pixel or less in either direction are treated as not laid out.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return False
            End If

            If Not pixelBounds.Contains(ptPx.X, ptPx.Y) Then
                Return False
            End If

            If _renderer.HitNavButton(ctx, pixelBounds, ptPx, Me) <> ZenleNor.Components.DRAVOLIOTabNavButtonKind.None Then
                Return False
            End If

            Dim index As Integer = _renderer.HitIndex(ctx, pixelBounds, ptPx, Me)
            If index < 0 OrElse index >= _items.Count Then
                Return False
            End If

            Dim tab As DRAVOLIOTabItem = _items(index)
            If tab Is Nothing Then
                Return False
            End If

            ' Text can be Nothing when set directly through the property, so it is coalesced
            ' before trimming. Labels made only of whitespace give no tooltip.
            Dim label As String = If(tab.Text, String.Empty).Trim()
            If label.Length = 0 Then
                Return False
            End If

            text = label
            Return True
        End Function

        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            ' Detaching stops the scroll animation and clears pointer state, but keeps the
            ' selection and the scroll offsets.
            StopAnimation()
            _hoverIndex = -1
            _pressedIndex = -1
            _hoverNav = DRAVOLIOTabNavButtonKind.None
            _pressedNav = DRAVOLIOTabNavButtonKind.None
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ' Each cleanup step is guarded separately, so a failure while stopping the
                ' animation still lets the renderer be disposed, and the base Dispose always runs.
                Try
                    StopAnimation()
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Selectors\Tabs\DRAVOLIOTabControl.Lifetime.vb", 35)
                End Try
                Try
                    _renderer.Dispose()
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Selectors\Tabs\DRAVOLIOTabControl.Lifetime.vb", 41)
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTabControl
            Me.SetSize(sizeIntent)
            Return Me
        End Function
    End Class
End Namespace
