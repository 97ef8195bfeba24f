' Hosts child controls inside a panel-shell frame and splits them into fixed children, placed
' against the frame's content rectangle, and scrollable children, placed inside a viewport and
' shifted by a scroll adapter's offset. Each Render draws the frame through
' DRAVOLIOPanelShellDialogHost, stores the returned result, and then builds a layout plan from
' that result's content rectangle to place every child. The plan's viewport, pixel host rectangle
' and content height are cached in fields that the pointer and wheel handlers read, so scrolling
' input does nothing until a render has produced a usable plan. A nested overlay child, kept last
' in the child layer, calls back into the host to draw the scrollbar above the content.
' Measurement goes to the shared surface-layout resolver as a PanelShell surface.
Imports System.Windows.Forms
Imports ZenleNor.Application
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Scroll
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' 泛用 PanelShell 容器。
    ''' 這層是控制項，不是 Theme 專用 Dialog。
    ''' Theme 只能透過 ShellOptions 改顏色、文字與按鈕配置。
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellFloatHost
        Inherits DRAVOLIOControlBase
        Implements IMASPanelShellHostedContent
        Implements IMASPanelShellScrollableHostedContent
        Implements IMASIntrinsicSizeContract
        Implements IMASSurfaceLayoutContract
        Implements IMASLayoutParticipant, IDisposable

        ''' <summary>
        ''' Fixed children are offset from the content rectangle with no scroll shift and no clip.
        ''' Scrollable children are offset from the viewport, moved up by the scroll offset and
        ''' clipped to the viewport.
        ''' </summary>
        Private Enum ContentZone
            Fixed
            Scrollable
        End Enum

        ''' <summary>
        ''' Bounds of each hosted child in logical units, relative to the origin of its zone. The
        ''' keys also serve as the set of hosted children for ClearContent and for the scroll
        ''' extent.
        ''' </summary>
        Private ReadOnly _contentBounds As New Dictionary(Of DRAVOLIOControlBase, SKRect)()
        ''' <summary>
        ''' A child with no entry here is treated as Scrollable by both ResolveContentZone and
        ''' CalculateScrollableExtentLogical.
        ''' </summary>
        Private ReadOnly _contentZones As New Dictionary(Of DRAVOLIOControlBase, ContentZone)()
        ''' <summary>
        ''' Draws the scrollbar. It is a child of the host but is kept out of both content
        ''' dictionaries, and the add and remove paths ignore it.
        ''' </summary>
        Private ReadOnly _scrollOverlay As DRAVOLIOPanelShellScrollOverlay
        ''' <summary>
        ''' Held privately. The property copies it with SafeClone on both get and set, so a caller's
        ''' instance is never the stored one.
        ''' </summary>
        Private _shellOptions As DRAVOLIOPanelShellDialogOptions

        ''' <summary>
        ''' Frame result from the most recent Render. HitTest and the content-rectangle lookup both
        ''' read it, and it stays Empty until the first draw.
        ''' </summary>
        Private _lastPanelShellResult As DRAVOLIOPanelShellResult = DRAVOLIOPanelShellResult.Empty

        Private _closeHover As Boolean
        Private _closePressed As Boolean
        ''' <summary>
        ''' Created lazily by EnsureScroll on the first render. It is disposed and set to Nothing by
        ''' ResetScrollRuntime, then recreated on the next render.
        ''' </summary>
        Private _scroll As SkiaScroll.SkiaScrollAdapter
        ''' <summary>
        ''' Viewport bounds relative to the content rectangle. Nothing means the whole content
        ''' rectangle is the viewport.
        ''' </summary>
        Private _scrollableAreaRelative As SKRect?
        Private _scrollableAreaGroupBoxOptions As DRAVOLIOApplicationPanelShellContentGroupBox
        Private _scrollableAreaGroupBox As DRAVOLIOGroupBox
        ''' <summary>
        ''' Already passed through SafeDpiValue, so it is always positive and finite.
        ''' </summary>
        Private _scrollableAreaGroupBoxDpi As Single = 1.0F
        ''' <summary>
        ''' These four fields cache the last successful layout plan. The pointer handlers and
        ''' IsScrollRequired read them, and ClearLastPanelShellFloatLayoutPlan empties them when a
        ''' plan cannot be built.
        ''' </summary>
        Private _lastContentLogical As SKRect = SKRect.Empty
        Private _lastScrollViewportLogical As SKRect = SKRect.Empty
        ''' <summary>
        ''' Holds the plan's ScrollHostPx, which is narrower than the viewport by the scrollbar
        ''' inset whenever scrolling is required.
        ''' </summary>
        Private _lastScrollViewportPx As SKRect = SKRect.Empty
        Private _scrollContentHeightLogical As Single
        Private _isScrollbarHover As Boolean
        Private _disposed As Boolean

        Public Property PanelShellDragEnabled As Boolean = True Implements IMASPanelShellHostedContent.PanelShellDragEnabled
        Public Property PanelShellCloseEnabled As Boolean = True Implements IMASPanelShellHostedContent.PanelShellCloseEnabled

        ''' <summary>
        ''' Pixel inset applied to the left, right and bottom of the frame. TopVisualPadPx replaces
        ''' it for the top edge only. Negative values are treated as zero.
        ''' </summary>
        Friend Property VisualPadPx As Single = 0.0F
        Friend Property TopVisualPadPx As Single = 0.0F
        ''' <summary>
        ''' Pixel gap taken off the right of the scroll host while scrolling is required. It is
        ''' divided by the DPI before being applied in logical units.
        ''' </summary>
        Friend Property ScrollbarEdgeInsetPx As Single = 6.0F

        ''' <summary>
        ''' Starts from selection-dialog options and registers the overlay as the first child. Each
        ''' later content add moves the overlay back to the end of the layer.
        ''' </summary>
        Friend Sub New()
            _shellOptions = DRAVOLIOPanelShellDialogOptions.SelectionDialog("DRAVOLIO")
            _scrollOverlay = New DRAVOLIOPanelShellScrollOverlay(Me) With {
                .Name = "DRAVOLIOPanelShellFloatScrollOverlay"
            }
            ChildLayerInternal.Add(_scrollOverlay)
        End Sub

        ''' <summary>
        ''' Reads return a copy, so changing the returned object has no effect until it is assigned
        ''' back. Assigning a value stores a copy and repaints.
        ''' </summary>
        Friend Property ShellOptions As DRAVOLIOPanelShellDialogOptions
            Get
                Return DRAVOLIOPanelShellDialogOptions.SafeClone(_shellOptions)
            End Get
            Set(value As DRAVOLIOPanelShellDialogOptions)
                _shellOptions = DRAVOLIOPanelShellDialogOptions.SafeClone(value)
                InvalidateVisual()
            End Set
        End Property

        Friend ReadOnly Property LastPanelShellResult As DRAVOLIOPanelShellResult Implements IMASPanelShellHostedContent.LastPanelShellResult
            Get
                Return _lastPanelShellResult
            End Get
        End Property

        ''' <summary>
        ''' The bounds are relative to the top-left of the shell's content rectangle and do not move
        ''' when the content scrolls. Adding a child that is already hosted replaces its bounds and
        ''' zone.
        ''' </summary>
        Friend Sub AddFixedContent(child As DRAVOLIOControlBase, relativeContentBoundsLogical As SKRect)
            AddContentCore(child, relativeContentBoundsLogical, ContentZone.Fixed)
        End Sub

        ''' <summary>
        ''' The bounds are relative to the top-left of the scroll viewport. The largest Bottom among
        ''' scrollable children sets the scrollable content height.
        ''' </summary>
        Friend Sub AddScrollableContent(child As DRAVOLIOControlBase, relativeScrollableBoundsLogical As SKRect)
            AddContentCore(child, relativeScrollableBoundsLogical, ContentZone.Scrollable)
        End Sub

        ''' <summary>
        ''' Only stores the settings. They take effect the next time SetScrollableArea is called,
        ''' and a non-positive, NaN or infinite dpi becomes 1.
        ''' </summary>
        Friend Sub ConfigureScrollableAreaGroupBox(options As DRAVOLIOApplicationPanelShellContentGroupBox, dpi As Single)
            _scrollableAreaGroupBoxOptions = options
            _scrollableAreaGroupBoxDpi = SafeDpiValue(dpi)
        End Sub

        ''' <summary>
        ''' Returns the area that was actually applied. When group-box framing is active, the group
        ''' box is hosted as fixed content at the given bounds and the viewport shrinks to the box's
        ''' inner bounds. Otherwise the given bounds are used unchanged.
        ''' </summary>
        Friend Function SetScrollableArea(relativeContentBoundsLogical As SKRect) As SKRect
            Dim scrollableArea As SKRect = ResolveEffectiveScrollableArea(relativeContentBoundsLogical)
            _scrollableAreaRelative = scrollableArea

            InvalidateVisual()
            Return scrollableArea
        End Function

        ''' <summary>
        ''' Ignores null input and the overlay. Removing a child that is not hosted only triggers a
        ''' repaint.
        ''' </summary>
        Friend Sub RemoveContent(child As DRAVOLIOControlBase)
            If child Is Nothing Then Return

            If ReferenceEquals(child, _scrollOverlay) Then Return

            If HasChildLayerInternal() Then
                ChildLayerInternal.Remove(child)
            End If

            _contentBounds.Remove(child)
            _contentZones.Remove(child)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Iterates over a snapshot of the keys. The group box reference is dropped, so the next
        ''' framed SetScrollableArea creates a new one. The scroll adapter is also disposed, and the
        ''' next Render creates a fresh adapter with no offset.
        ''' </summary>
        Friend Sub ClearContent()
            If HasChildLayerInternal() Then
                For Each child As DRAVOLIOControlBase In New List(Of DRAVOLIOControlBase)(_contentBounds.Keys)
                    If child IsNot Nothing Then
                        ChildLayerInternal.Remove(child)
                    End If
                Next
            End If

            _contentBounds.Clear()
            _contentZones.Clear()
            _scrollableAreaRelative = Nothing
            _scrollableAreaGroupBox = Nothing

            ResetScrollRuntime()
            EnsureScrollOverlayLast()

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Returns early when neither flag changes, which avoids repainting on every pointer move.
        ''' </summary>
        Friend Sub SetPanelShellCloseButtonInteraction(isHover As Boolean, isPressed As Boolean)
            If _closeHover = isHover AndAlso _closePressed = isPressed Then Return

            _closeHover = isHover
            _closePressed = isPressed
            InvalidateVisual()
        End Sub

        Private Sub IMASPanelShellHostedContent_SetPanelShellCloseButtonInteraction(isHover As Boolean, isPressed As Boolean) Implements IMASPanelShellHostedContent.SetPanelShellCloseButtonInteraction
            SetPanelShellCloseButtonInteraction(isHover, isPressed)
        End Sub

        ''' <summary>
        ''' Returns False for every request.
        ''' </summary>
        Public Function RequestPanelShellClose() As Boolean Implements IMASPanelShellHostedContent.RequestPanelShellClose
            Return False
        End Function

        ''' <summary>
        ''' Measures with the control's own SizeIntent. A null context measures against unbounded
        ''' space at scale 1.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Function ZenleNorComposition_IMASLayoutParticipantGetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function ZenleNorComposition_IMASLayoutParticipantGetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        ''' <summary>
        ''' Available size comes only from the context, because ResolveAvailableSize is given an
        ''' empty size and falls back to the context's values.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            Return MeasureSurfaceLayout(context, ResolveAvailableSize(context), intent)
        End Function

        Private Function ZenleNorLayout_IMASIntrinsicSizeContractMeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureIntrinsicSize(context, intent)
        End Function

        ''' <summary>
        ''' A null context is replaced by a default one before the available size is resolved. The
        ''' fixed characteristics tell the resolver how this surface behaves.
        ''' </summary>
        Friend Function MeasureSurfaceLayout(context As DRAVOLIOSizeContext, availableSize As SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            Dim sizeContext As DRAVOLIOSizeContext = EnsureSizeContext(context, availableSize)
            Dim available As SKSize = ResolveAvailableSize(sizeContext, availableSize)
            Dim characteristics As New DRAVOLIOSurfaceLayoutCharacteristics(
                True,
                False,
                False,
                0.0F,
                0.0F,
                Nothing,
                False,
                Nothing)

            Return DRAVOLIOSurfaceLayoutSizeResolver.Resolve(
                DRAVOLIOSurfaceLayoutKind.PanelShell,
                sizeContext,
                available,
                intent,
                characteristics)
        End Function

        Private Function ZenleNorLayout_IMASSurfaceLayoutContractMeasureSurfaceLayout(context As DRAVOLIOSizeContext, availableSize As SKSize, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASSurfaceLayoutContract.MeasureSurfaceLayout
            Return MeasureSurfaceLayout(context, availableSize, intent)
        End Function

        ''' <summary>
        ''' The fallback context uses the default density and a scale of 1.
        ''' </summary>
        Private Shared Function EnsureSizeContext(context As DRAVOLIOSizeContext, availableSize As SKSize) As DRAVOLIOSizeContext
            If context IsNot Nothing Then
                Return context
            End If

            Return New DRAVOLIOSizeContext(
                ResolveAvailableSize(Nothing, availableSize),
                DRAVOLIOControlDensity.Default,
                1.0F,
                Nothing)
        End Function

        Private Shared Function ResolveAvailableSize(context As DRAVOLIOSizeContext) As SKSize
            Return ResolveAvailableSize(context, SKSize.Empty)
        End Function

        ''' <summary>
        ''' A NaN, non-positive or negative-infinite dimension is treated as unset. It is taken from
        ''' the context first and becomes positive infinity if still unset. For example, width 0
        ''' with a context width of 400 gives 400, and width 0 with no context gives infinity.
        ''' Positive infinity passes through unchanged.
        ''' </summary>
        Private Shared Function ResolveAvailableSize(context As DRAVOLIOSizeContext, availableSize As SKSize) As SKSize
            Dim availableWidth As Single = availableSize.Width
            Dim availableHeight As Single = availableSize.Height

            If Single.IsNaN(availableWidth) OrElse availableWidth <= 0.0F OrElse Single.IsNegativeInfinity(availableWidth) Then
                If context IsNot Nothing Then
                    availableWidth = context.AvailableSize.Width
                End If
            End If

            If Single.IsNaN(availableHeight) OrElse availableHeight <= 0.0F OrElse Single.IsNegativeInfinity(availableHeight) Then
                If context IsNot Nothing Then
                    availableHeight = context.AvailableSize.Height
                End If
            End If

            If Single.IsNaN(availableWidth) OrElse availableWidth <= 0.0F OrElse Single.IsNegativeInfinity(availableWidth) Then
                availableWidth = Single.PositiveInfinity
            End If

            If Single.IsNaN(availableHeight) OrElse availableHeight <= 0.0F OrElse Single.IsNegativeInfinity(availableHeight) Then
                availableHeight = Single.PositiveInfinity
            End If

            Return New SKSize(availableWidth, availableHeight)
        End Function

        ''' <summary>
        ''' A null context produces an unbounded size context at scale 1 with default density.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(
                    New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                    DRAVOLIOControlDensity.Default,
                    1.0F,
                    Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' The order matters: the adapter must exist before layout feeds it, and the frame must be
        ''' drawn first because LayoutContentChildren reads the content rectangle from the result
        ''' stored here. Bounds of 2 px or less skip everything, which leaves the previous result
        ''' and cached plan in place.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 2.0F OrElse pixelBounds.Height <= 2.0F Then Return

            EnsureScroll(ctx)

            ' Insets the frame by the visual pads. The shell draws on a copy of the options.
            Dim frameBounds As SKRect = ResolveShellBoundsPx(pixelBounds)
            _lastPanelShellResult = DRAVOLIOPanelShellDialogHost.Draw(
                canvas,
                ctx,
                ctx.Dpi,
                frameBounds,
                DRAVOLIOPanelShellDialogOptions.SafeClone(_shellOptions),
                _closeHover,
                _closePressed)

            LayoutContentChildren(ctx)
        End Sub

        ''' <summary>
        ''' After the first frame draw, hits are limited to the frame's base rectangle, so the pad
        ''' area around it lets pointer input through. Before that, the base class decides.
        ''' </summary>
        Protected Overrides Function HitTest(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            Dim result As DRAVOLIOPanelShellResult = _lastPanelShellResult
            If result IsNot Nothing AndAlso Not result.BaseRectPx.IsEmpty Then
                Return result.BaseRectPx.Contains(ptPx.X, ptPx.Y)
            End If

            Return MyBase.HitTest(ctx, ptPx)
        End Function

        ''' <summary>
        ''' The adapter sees every move, including moves outside the viewport, so a drag keeps
        ''' tracking. Hover is recomputed against the cached scroll host rectangle and repaints only
        ''' when it changes. Returns what the adapter reports, not the hover change.
        ''' </summary>
        Friend Function TryHandlePanelShellScrollPointerMove(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            If _scroll Is Nothing Then Return False
            If Not IsScrollRequired() Then Return False

            Dim changed As Boolean = _scroll.MouseMove(ptPx)
            Dim hover As Boolean = _lastScrollViewportPx.Contains(ptPx.X, ptPx.Y)

            If hover <> _isScrollbarHover Then
                _isScrollbarHover = hover
                InvalidateVisual()
            End If

            Return changed
        End Function

        Private Function IMASPanelShellScrollableHostedContent_TryHandlePanelShellScrollPointerMove(ctx As JalriRexContext, ptPx As SKPoint) As Boolean Implements IMASPanelShellScrollableHostedContent.TryHandlePanelShellScrollPointerMove
            Return TryHandlePanelShellScrollPointerMove(ctx, ptPx)
        End Function

        ''' <summary>
        ''' Only a left click inside the cached scroll host rectangle, while scrolling is required,
        ''' reaches the adapter.
        ''' </summary>
        Friend Function TryHandlePanelShellScrollPointerDown(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean
            If button <> MouseButtons.Left Then Return False
            If _scroll Is Nothing Then Return False
            If Not IsScrollRequired() Then Return False
            If Not _lastScrollViewportPx.Contains(ptPx.X, ptPx.Y) Then Return False

            Return _scroll.MouseDown(ptPx, ScrollStepPx(ctx), 0.92F)
        End Function

        Private Function IMASPanelShellScrollableHostedContent_TryHandlePanelShellScrollPointerDown(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean Implements IMASPanelShellScrollableHostedContent.TryHandlePanelShellScrollPointerDown
            Return TryHandlePanelShellScrollPointerDown(ctx, ptPx, button)
        End Function

        ''' <summary>
        ''' Not limited to the viewport or to whether scrolling is required, so a press that started
        ''' a drag is always released.
        ''' </summary>
        Friend Function TryHandlePanelShellScrollPointerUp(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean
            If _scroll Is Nothing Then Return False
            Return _scroll.MouseUp()
        End Function

        Private Function IMASPanelShellScrollableHostedContent_TryHandlePanelShellScrollPointerUp(ctx As JalriRexContext, ptPx As SKPoint, button As MouseButtons) As Boolean Implements IMASPanelShellScrollableHostedContent.TryHandlePanelShellScrollPointerUp
            Return TryHandlePanelShellScrollPointerUp(ctx, ptPx, button)
        End Function

        ''' <summary>
        ''' The wheel is consumed only when the pointer is inside the cached scroll host rectangle
        ''' and the content overflows.
        ''' </summary>
        Friend Function TryHandlePanelShellScrollWheel(ctx As JalriRexContext, ptPx As SKPoint, delta As Integer) As Boolean
            If _scroll Is Nothing Then Return False
            If Not IsScrollRequired() Then Return False
            If Not _lastScrollViewportPx.Contains(ptPx.X, ptPx.Y) Then Return False

            Return _scroll.MouseWheel(delta, ScrollStepPx(ctx))
        End Function

        Private Function IMASPanelShellScrollableHostedContent_TryHandlePanelShellScrollWheel(ctx As JalriRexContext, ptPx As SKPoint, delta As Integer) As Boolean Implements IMASPanelShellScrollableHostedContent.TryHandlePanelShellScrollWheel
            Return TryHandlePanelShellScrollWheel(ctx, ptPx, delta)
        End Function

        ''' <summary>
        ''' Also called from OnDetached so that a drag does not survive removal from the tree.
        ''' </summary>
        Public Sub CancelPanelShellScrollInteraction() Implements IMASPanelShellScrollableHostedContent.CancelPanelShellScrollInteraction
            If _scroll IsNot Nothing Then
                _scroll.CancelInteraction()
            End If
        End Sub

        ''' <summary>
        ''' Called from the overlay's Render. It draws nothing until the adapter exists and the last
        ''' plan showed overflow.
        ''' </summary>
        Friend Sub DrawScrollOverlay(canvas As SKCanvas, ctx As JalriRexContext)
            If _scroll Is Nothing Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If Not IsScrollRequired() Then Return

            _scroll.Draw(canvas, _isScrollbarHover)
        End Sub

        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            CancelPanelShellScrollInteraction()
        End Sub

        ''' <summary>
        ''' Repeated calls do nothing. After disposal, Render returns immediately.
        ''' </summary>
        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub

            _disposed = True
            ResetScrollRuntime()
        End Sub

        ''' <summary>
        ''' Falls back to the given bounds when framing is off, when those bounds are too small, or
        ''' when the box's inner bounds come out too small. In the last case the group box has still
        ''' been hosted.
        ''' </summary>
        Private Function ResolveEffectiveScrollableArea(relativeContentBoundsLogical As SKRect) As SKRect
            If Not ShouldFrameScrollableArea() Then
                Return relativeContentBoundsLogical
            End If

            If Not IsUsableBounds(relativeContentBoundsLogical) Then
                Return relativeContentBoundsLogical
            End If

            EnsureScrollableAreaGroupBox(relativeContentBoundsLogical)

            Dim innerBounds As SKRect =
                _scrollableAreaGroupBoxOptions.ResolveInnerContentBoundsLogical(
                    relativeContentBoundsLogical,
                    _scrollableAreaGroupBoxDpi)

            If Not IsUsableBounds(innerBounds) Then
                Return relativeContentBoundsLogical
            End If

            Return innerBounds
        End Function

        Private Function ShouldFrameScrollableArea() As Boolean
            If _scrollableAreaGroupBoxOptions Is Nothing Then Return False
            If Not _scrollableAreaGroupBoxOptions.Enabled Then Return False

            Return _scrollableAreaGroupBoxOptions.Placement = DRAVOLIOApplicationPanelShellContentGroupBox.PlacementKind.ScrollableArea
        End Function

        ''' <summary>
        ''' The group box is created once and reused. Calling AddContentCore again overwrites its
        ''' bounds entry, so a new area moves the existing box.
        ''' </summary>
        Private Sub EnsureScrollableAreaGroupBox(relativeBoundsLogical As SKRect)
            If _scrollableAreaGroupBoxOptions Is Nothing Then
                Return
            End If

            If _scrollableAreaGroupBox Is Nothing Then
                _scrollableAreaGroupBox = _scrollableAreaGroupBoxOptions.CreateControl(_scrollableAreaGroupBoxDpi)
                ' The name combines the host's name with a fixed suffix and falls back to a
                ' default prefix when the host has no name.
                _scrollableAreaGroupBox.Name = If(Me.Name, "DRAVOLIOPanelShell") & "_ScrollableAreaGroupBox"
            End If

            AddContentCore(_scrollableAreaGroupBox, relativeBoundsLogical, ContentZone.Fixed)
        End Sub

        ''' <summary>
        ''' A null child throws, but the overlay is silently ignored. Removing the child before
        ''' adding it again moves a re-added child to the end of the layer, and the overlay is then
        ''' moved after it.
        ''' </summary>
        Private Sub AddContentCore(child As DRAVOLIOControlBase, relativeBoundsLogical As SKRect, zone As ContentZone)
            If child Is Nothing Then
                Throw New ArgumentNullException(NameOf(child))
            End If

            If ReferenceEquals(child, _scrollOverlay) Then
                Return
            End If

            _contentBounds(child) = relativeBoundsLogical
            _contentZones(child) = zone

            If HasChildLayerInternal() Then
                ChildLayerInternal.Remove(child)
            End If

            ChildLayerInternal.Add(child)
            EnsureScrollOverlayLast()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The overlay is removed and added again so that it sits last in the layer.
        ''' </summary>
        Private Sub EnsureScrollOverlayLast()
            If Not HasChildLayerInternal() Then
                Return
            End If

            If _scrollOverlay IsNot Nothing Then
                ChildLayerInternal.Remove(_scrollOverlay)
                ChildLayerInternal.Add(_scrollOverlay)
            End If
        End Sub

        ''' <summary>
        ''' For example, pixelBounds (0,0,300,200) with VisualPadPx 4 and TopVisualPadPx 10 gives
        ''' (4,10,296,196). The bottom uses the side inset, not the top one. If the result is 1 px
        ''' or less in either dimension, the uninset bounds are returned.
        ''' </summary>
        Private Function ResolveShellBoundsPx(pixelBounds As SKRect) As SKRect
            Dim inset As Single = Math.Max(0.0F, VisualPadPx)
            Dim topInset As Single = Math.Max(0.0F, TopVisualPadPx)

            Dim frame As New SKRect(
                pixelBounds.Left + inset,
                pixelBounds.Top + topInset,
                pixelBounds.Right - inset,
                pixelBounds.Bottom - inset)

            If frame.Width <= 1.0F OrElse frame.Height <= 1.0F Then
                Return pixelBounds
            End If

            Return frame
        End Function

        ''' <summary>
        ''' A failed plan clears the cached viewport and height, which turns scrolling input off.
        ''' Children then keep the placement from the last successful layout.
        ''' </summary>
        Private Sub LayoutContentChildren(ctx As JalriRexContext)
            If ctx Is Nothing Then Return

            Dim plan As New PanelShellFloatLayoutPlan()
            If Not TryBuildPanelShellFloatLayoutPlan(ctx, plan) Then
                ClearLastPanelShellFloatLayoutPlan()
                Return
            End If

            _lastContentLogical = plan.ContentBoundsLogical
            _lastScrollViewportLogical = plan.ScrollViewportLogical
            _lastScrollViewportPx = plan.ScrollHostPx
            _scrollContentHeightLogical = plan.ScrollContentHeightLogical

            If _scroll IsNot Nothing Then
                ' The adapter works in pixels, so the logical content height is scaled by the same
                ' DPI as the host rectangle.
                _scroll.Update(
                    plan.ScrollHostPx,
                    plan.Dpi,
                    plan.ScrollContentHeightLogical * plan.Dpi)
            End If

            For Each item As KeyValuePair(Of DRAVOLIOControlBase, SKRect) In _contentBounds
                Dim child As DRAVOLIOControlBase = item.Key
                If child Is Nothing Then
                    Continue For
                End If

                ' Fixed children get no offset and no clip. Scrollable children are shifted by the
                ' scroll offset and clipped to the full viewport, not the narrower scroll host.
                If ResolveContentZone(child) = ContentZone.Fixed Then
                    SetChildBoundsFromPlan(
                        child,
                        plan.ContentBoundsLogical,
                        item.Value,
                        offsetLogical:=0.0F,
                        clipLogical:=Nothing)
                Else
                    SetChildBoundsFromPlan(
                        child,
                        plan.ScrollViewportLogical,
                        item.Value,
                        plan.ScrollOffsetLogical,
                        plan.ScrollViewportLogical)
                End If
            Next

            ' The overlay takes the viewport as both its bounds and its clip, so the scrollbar
            ' draws over the scroll area.
            _scrollOverlay.SetLayoutPlacementInternal(plan.ScrollViewportLogical, plan.ScrollViewportLogical)
        End Sub

        ''' <summary>
        ''' Each step can fail when a rectangle is no larger than 0.5 logical units, and plan is
        ''' reset first so that a failure leaves a default value.
        ''' </summary>
        Private Function TryBuildPanelShellFloatLayoutPlan(
            ctx As JalriRexContext,
            ByRef plan As PanelShellFloatLayoutPlan
        ) As Boolean

            plan = Nothing
            If ctx Is Nothing Then Return False

            Dim content As SKRect = ResolveCurrentContentBoundsLogical(ctx)
            If Not IsUsableBounds(content) Then
                Return False
            End If

            Dim scrollViewport As SKRect = ResolveScrollViewportLogical(content)
            If Not IsUsableBounds(scrollViewport) Then
                Return False
            End If

            ' The DPI is sanitized here, which is why the divisions below cannot divide by zero.
            Dim dpi As Single = SafeDpi(ctx)
            Dim extent As Single = CalculateScrollableExtentLogical()
            Dim requiresScroll As Boolean = ShouldRequireScroll(extent, scrollViewport)
            Dim scrollHostLogical As SKRect = ResolveScrollHostLogical(scrollViewport, requiresScroll, dpi)
            If Not IsUsableBounds(scrollHostLogical) Then
                Return False
            End If

            Dim offsetLogical As Single = 0.0F
            If _scroll IsNot Nothing Then
                ' The adapter's offset is in pixels. For example, 63 px at DPI 1.5 is 42 logical
                ' units.
                offsetLogical = _scroll.Offset / dpi
            End If

            plan = New PanelShellFloatLayoutPlan(
                content,
                scrollViewport,
                scrollHostLogical,
                ToPx(scrollHostLogical, dpi),
                extent,
                offsetLogical,
                dpi)

            Return plan.IsValid
        End Function

        Private Sub ClearLastPanelShellFloatLayoutPlan()
            _lastContentLogical = SKRect.Empty
            _lastScrollViewportLogical = SKRect.Empty
            _lastScrollViewportPx = SKRect.Empty
            _scrollContentHeightLogical = 0.0F
        End Sub

        ''' <summary>
        ''' Null input and children without a zone entry default to Scrollable.
        ''' </summary>
        Private Function ResolveContentZone(child As DRAVOLIOControlBase) As ContentZone
            If child Is Nothing Then Return ContentZone.Scrollable
            If _contentZones.ContainsKey(child) Then Return _contentZones(child)
            Return ContentZone.Scrollable
        End Function

        ''' <summary>
        ''' Leaves the viewport unchanged when no scrolling is needed. Otherwise the inset moves the
        ''' right edge in. For example, a right edge of 300 with a 6 px inset at DPI 1.5 becomes
        ''' 296, and it never moves left of the left edge.
        ''' </summary>
        Private Function ResolveScrollHostLogical(
            scrollViewportLogical As SKRect,
            requiresScroll As Boolean,
            dpi As Single
        ) As SKRect

            Dim result As SKRect = scrollViewportLogical
            If Not requiresScroll Then Return result

            Dim edgeInsetLogical As Single = Math.Max(0.0F, ScrollbarEdgeInsetPx) / dpi
            result.Right = Math.Max(result.Left, result.Right - edgeInsetLogical)

            Return result
        End Function

        ''' <summary>
        ''' Allows half a logical unit of slack. With a viewport height of 200, content of 200.4
        ''' does not scroll but 200.6 does. An empty viewport never scrolls.
        ''' </summary>
        Private Shared Function ShouldRequireScroll(contentHeightLogical As Single, viewportLogical As SKRect) As Boolean
            If viewportLogical.IsEmpty Then Return False
            Return contentHeightLogical > viewportLogical.Height + 0.5F
        End Function

        ''' <summary>
        ''' Adds the relative bounds to the origin's top-left and subtracts the offset from both
        ''' vertical edges. For example, origin (10,20), relative (0,50,100,80) and offset 30 give
        ''' (10,40,110,70).
        ''' </summary>
        Private Sub SetChildBoundsFromPlan(
            child As DRAVOLIOControlBase,
            originLogical As SKRect,
            relativeBoundsLogical As SKRect,
            offsetLogical As Single,
            clipLogical As SKRect?
        )

            If child Is Nothing Then Return

            Dim bounds As New SKRect(
                originLogical.Left + relativeBoundsLogical.Left,
                originLogical.Top + relativeBoundsLogical.Top - offsetLogical,
                originLogical.Left + relativeBoundsLogical.Right,
                originLogical.Top + relativeBoundsLogical.Bottom - offsetLogical)

            child.SetLayoutPlacementInternal(bounds, clipLogical)
        End Sub

        ''' <summary>
        ''' Rectangles of 0.5 logical units or less in either dimension count as unusable.
        ''' </summary>
        Private Shared Function IsUsableBounds(bounds As SKRect) As Boolean
            Return Not bounds.IsEmpty AndAlso bounds.Width > 0.5F AndAlso bounds.Height > 0.5F
        End Function

        ''' <summary>
        ''' Each edge of the relative area is clamped into the content rectangle. For example,
        ''' content (10,20,310,220) with relative (0,0,400,150) gives (10,20,310,170). If clamping
        ''' collapses the area, the whole content rectangle is used.
        ''' </summary>
        Private Function ResolveScrollViewportLogical(contentLogical As SKRect) As SKRect
            If contentLogical.IsEmpty Then Return contentLogical
            If Not _scrollableAreaRelative.HasValue Then Return contentLogical

            Dim relative As SKRect = _scrollableAreaRelative.Value
            Dim left As Single = contentLogical.Left + Clamp(relative.Left, 0.0F, contentLogical.Width)
            Dim top As Single = contentLogical.Top + Clamp(relative.Top, 0.0F, contentLogical.Height)
            Dim right As Single = contentLogical.Left + Clamp(relative.Right, 0.0F, contentLogical.Width)
            Dim bottom As Single = contentLogical.Top + Clamp(relative.Bottom, 0.0F, contentLogical.Height)

            If right <= left OrElse bottom <= top Then Return contentLogical

            Return New SKRect(left, top, right, bottom)
        End Function

        ''' <summary>
        ''' Takes the largest Bottom among scrollable children, in viewport-relative logical units.
        ''' Their Top values are ignored, and a negative result is floored to 0.
        ''' </summary>
        Private Function CalculateScrollableExtentLogical() As Single
            Dim extent As Single = 0.0F

            For Each item As KeyValuePair(Of DRAVOLIOControlBase, SKRect) In _contentBounds
                Dim zone As ContentZone = ContentZone.Scrollable
                If _contentZones.ContainsKey(item.Key) Then
                    zone = _contentZones(item.Key)
                End If

                If zone = ContentZone.Scrollable Then
                    If item.Value.Bottom > extent Then
                        extent = item.Value.Bottom
                    End If
                End If
            Next

            Return Math.Max(0.0F, extent)
        End Function

        ''' <summary>
        ''' Converts the frame's pixel content rectangle to logical units. Before the first frame
        ''' draw, it falls back to the control's own logical bounds.
        ''' </summary>
        Private Function ResolveCurrentContentBoundsLogical(ctx As JalriRexContext) As SKRect
            Dim result As DRAVOLIOPanelShellResult = _lastPanelShellResult
            If result Is Nothing OrElse result.ContentRectPx.IsEmpty Then
                Return BoundsLogical
            End If

            Dim dpi As Single = SafeDpi(ctx)
            Return New SKRect(
                result.ContentRectPx.Left / dpi,
                result.ContentRectPx.Top / dpi,
                result.ContentRectPx.Right / dpi,
                result.ContentRectPx.Bottom / dpi)
        End Function

        ''' <summary>
        ''' On later renders, the existing adapter only receives the current theme context, which
        ''' keeps its offset.
        ''' </summary>
        Private Sub EnsureScroll(ctx As JalriRexContext)
            If ctx Is Nothing Then
                Return
            End If

            If _scroll Is Nothing Then
                _scroll = ScrollFactory.Create(
                    ctx,
                    AddressOf InvalidateVisual,
                    10.0F,
                    36.0F)
                Return
            End If

            _scroll.UpdateThemeContext(ctx)
        End Sub

        ''' <summary>
        ''' Errors from disposing the adapter are passed to the silencer rather than thrown. Hover
        ''' is also reset so that the next adapter starts clean.
        ''' </summary>
        Private Sub ResetScrollRuntime()
            If _scroll Is Nothing Then Return

            Try
                _scroll.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    "DRAVOLIOPanelShellFloatHost.ResetScrollRuntime")
            End Try

            _scroll = Nothing
            _isScrollbarHover = False
        End Sub

        Private Function IsScrollRequired() As Boolean
            Return ShouldRequireScroll(_scrollContentHeightLogical, _lastScrollViewportLogical)
        End Function

        ''' <summary>
        ''' One step is 42 logical units, scaled to pixels by the current DPI.
        ''' </summary>
        Private Function ScrollStepPx(ctx As JalriRexContext) As Single
            Return 42.0F * SafeDpi(ctx)
        End Function

        Private Shared Function SafeDpi(ctx As JalriRexContext) As Single
            Return SafeDpiValue(If(ctx Is Nothing, 1.0F, ctx.Dpi))
        End Function

        ''' <summary>
        ''' Any non-positive, NaN or infinite value becomes 1, so callers can divide by the result.
        ''' </summary>
        Private Shared Function SafeDpiValue(value As Single) As Single
            If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 1.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' Multiplies each edge by the DPI. This is the inverse of the division in
        ''' ResolveCurrentContentBoundsLogical.
        ''' </summary>
        Private Shared Function ToPx(logical As SKRect, dpi As Single) As SKRect
            Return New SKRect(
                logical.Left * dpi,
                logical.Top * dpi,
                logical.Right * dpi,
                logical.Bottom * dpi)
        End Function

        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

        ''' <summary>
        ''' A snapshot of one layout pass, in logical units unless the name says Px.
        ''' LayoutContentChildren copies parts of it into the host's cache fields.
        ''' </summary>
        Private Structure PanelShellFloatLayoutPlan
            Friend ReadOnly ContentBoundsLogical As SKRect
            Friend ReadOnly ScrollViewportLogical As SKRect
            Friend ReadOnly ScrollHostLogical As SKRect
            Friend ReadOnly ScrollHostPx As SKRect
            Friend ReadOnly ScrollContentHeightLogical As Single
            Friend ReadOnly ScrollOffsetLogical As Single
            Friend ReadOnly Dpi As Single

            Friend Sub New(
                contentBoundsValue As SKRect,
                scrollViewportValue As SKRect,
                scrollHostValue As SKRect,
                scrollHostPxValue As SKRect,
                scrollContentHeightValue As Single,
                scrollOffsetValue As Single,
                dpiValue As Single
            )
                ContentBoundsLogical = contentBoundsValue
                ScrollViewportLogical = scrollViewportValue
                ScrollHostLogical = scrollHostValue
                ScrollHostPx = scrollHostPxValue
                ScrollContentHeightLogical = scrollContentHeightValue
                ScrollOffsetLogical = scrollOffsetValue
                Dpi = dpiValue
            End Sub

            ''' <summary>
            ''' Repeats the usability checks on the content, viewport and pixel host rectangles and
            ''' confirms that the DPI is positive and finite. The logical scroll host is not checked
            ''' here because the build step already tested it.
            ''' </summary>
            Friend ReadOnly Property IsValid As Boolean
                Get
                    Return Not ContentBoundsLogical.IsEmpty AndAlso
                       ContentBoundsLogical.Width > 0.5F AndAlso
                       ContentBoundsLogical.Height > 0.5F AndAlso
                       Not ScrollViewportLogical.IsEmpty AndAlso
                       ScrollViewportLogical.Width > 0.5F AndAlso
                       ScrollViewportLogical.Height > 0.5F AndAlso
                       Not ScrollHostPx.IsEmpty AndAlso
                       ScrollHostPx.Width > 0.5F AndAlso
                       ScrollHostPx.Height > 0.5F AndAlso
                       Dpi > 0.0F AndAlso
                       Not Single.IsNaN(Dpi) AndAlso
                       Not Single.IsInfinity(Dpi)
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Draws nothing of its own and delegates to the owner's DrawScrollOverlay. It refuses hit
        ''' tests and both kinds of focus, so pointer input reaches the children beneath it.
        ''' </summary>
        Friend NotInheritable Class DRAVOLIOPanelShellScrollOverlay
            Inherits DRAVOLIOControlBase

            Private ReadOnly _owner As DRAVOLIOPanelShellFloatHost

            Friend Sub New(owner As DRAVOLIOPanelShellFloatHost)
                _owner = owner
            End Sub

            Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
                If _owner Is Nothing Then Return
                _owner.DrawScrollOverlay(canvas, ctx)
            End Sub

            Protected Overrides Function HitTest(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
                Return False
            End Function

            Protected Overrides Function WantsKeyboardFocus() As Boolean
                Return False
            End Function

            Protected Overrides Function WantsPointerFocus() As Boolean
                Return False
            End Function

            ''' <summary>
            ''' These fluent helpers set the overlay's size intent and return the same instance for
            ''' chaining.
            ''' </summary>
            Friend Function WithSize(requestedSize As DRAVOLIOSize) As DRAVOLIOPanelShellScrollOverlay
                SetSize(requestedSize)
                Return Me
            End Function

            Friend Function WithDefaultSize() As DRAVOLIOPanelShellScrollOverlay
                SetSize(DRAVOLIOSize.Default)
                Return Me
            End Function

            Friend Function WithCompactSize() As DRAVOLIOPanelShellScrollOverlay
                SetSize(DRAVOLIOSize.Compact)
                Return Me
            End Function

            Friend Function WithLargeSize() As DRAVOLIOPanelShellScrollOverlay
                SetSize(DRAVOLIOSize.Large)
                Return Me
            End Function

            Friend Function WithFillWidthSize() As DRAVOLIOPanelShellScrollOverlay
                SetSize(DRAVOLIOSize.FillWidth)
                Return Me
            End Function

            Friend Function WithHugContentSize() As DRAVOLIOPanelShellScrollOverlay
                SetSize(DRAVOLIOSize.HugContent)
                Return Me
            End Function
        End Class

        ''' <summary>
        ''' These fluent helpers set the size intent that the measurement methods pass as
        ''' SizeIntent, and return the host for chaining.
        ''' </summary>
        Friend Function WithSize(requestedSize As DRAVOLIOSize) As DRAVOLIOPanelShellFloatHost
            SetSize(requestedSize)
            Return Me
        End Function

        Friend Function WithDefaultSize() As DRAVOLIOPanelShellFloatHost
            SetSize(DRAVOLIOSize.Default)
            Return Me
        End Function

        Friend Function WithCompactSize() As DRAVOLIOPanelShellFloatHost
            SetSize(DRAVOLIOSize.Compact)
            Return Me
        End Function

        Friend Function WithLargeSize() As DRAVOLIOPanelShellFloatHost
            SetSize(DRAVOLIOSize.Large)
            Return Me
        End Function

        Friend Function WithFillWidthSize() As DRAVOLIOPanelShellFloatHost
            SetSize(DRAVOLIOSize.FillWidth)
            Return Me
        End Function

        Friend Function WithHugContentSize() As DRAVOLIOPanelShellFloatHost
            SetSize(DRAVOLIOSize.HugContent)
            Return Me
        End Function
    End Class
End Namespace
