' Owns vertical scrolling for one scroll-enabled application-surface region. It decides whether
' the region's content overflows; if so, it arranges the controls shifted by the current offset
' and clipped to the content viewport, draws the rail, and handles wheel and rail drag.
' ArrangeScrollableRegion must run before the pointer methods and Render do anything, because it
' sets the active flag and the pixel viewport they test. Handlers that move the offset call the
' rearrange callback instead of moving controls, so the next arrange pass recomputes slots from
' the new offset. The lazily created adapter keeps the offset across passes, and the scroll key
' decides when it resets.
Imports System.Windows.Forms
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Host
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Scroll
Imports SkiaSharp

Namespace ZenleNor.Application

    ''' <summary>
    ''' Application-surface single scroll owner. It arranges the shared layout once,
    ''' detects unavoidable vertical overflow, and routes wheel/drag through the shared Scroll facade.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationWorkspaceScrollState
        Implements IDisposable

        ''' <summary>
        ''' Step sizes are in device-independent units and are multiplied by the host DPI scale
        ''' before reaching the adapter; for example, 64 at scale 1.5 is passed as 96.
        ''' </summary>
        Private Const WHEEL_STEP_DIP As Single = 64.0F
        Private Const DRAG_STEP_DIP As Single = 48.0F
        Private Const PAGE_FRICTION As Single = 0.85F

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _requestRearrange As Action
        Private _scroll As SkiaScroll.SkiaScrollAdapter
        Private _active As Boolean
        Private _captured As Boolean
        Private _hover As Boolean
        Private _viewportLogical As SKRect = SKRect.Empty
        Private _contentViewportLogical As SKRect = SKRect.Empty
        ''' <summary>
        ''' This is the region viewport in host pixels, used for hit testing and rail metrics. It
        ''' and the logical fields below are written by the last scrolling arrange and cleared by
        ''' Deactivate.
        ''' </summary>
        Private _scrollHostPx As SKRect = SKRect.Empty
        Private _contentHeightLogical As Single
        Private _scrollKey As String = String.Empty
        Private _disposed As Boolean

        ''' <summary>
        ''' A null rearrange callback is replaced by a no-op, so RequestRearrange can invoke it
        ''' without a check.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost, requestRearrange As Action)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
            _requestRearrange = If(requestRearrange, Sub() Return)
        End Sub

        Friend ReadOnly Property HasPointerCapture As Boolean
            Get
                Return _captured
            End Get
        End Property

        ''' <summary>
        ''' Returns False when this state does not handle the region: scrolling disabled, missing
        ''' engine or dictionaries, or no adapter yet. True means handled, although a viewport of 1
        ''' logical unit or less, or a null node, adds nothing. In the scrolling case every slot
        ''' also gets a clip rect. scrollStateChanged is only ever set, never cleared, so the caller
        ''' can accumulate it over several regions.
        ''' </summary>
        Friend Function ArrangeScrollableRegion(entry As DRAVOLIOApplicationLayoutRegionEntry,
                                                 sizeProfile As DRAVOLIOSizeProfile,
                                                 integration As DRAVOLIOSizeLayoutIntegrationContext,
                                                 diagnostics As DRAVOLIOSizeLayoutDiagnosticBag,
                                                 engine As DRAVOLIOLayoutEngine,
                                                 mergedSlots As IDictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot),
                                                 clipBounds As IDictionary(Of DRAVOLIOControlBase, SKRect),
                                                 ByRef scrollStateChanged As Boolean) As Boolean
            If entry Is Nothing OrElse Not entry.IsVerticalScrollEnabled Then Return False
            If engine Is Nothing Then Return False
            If mergedSlots Is Nothing OrElse clipBounds Is Nothing Then Return False

            Dim viewportLogical = entry.BoundsLogical
            If viewportLogical.IsEmpty OrElse viewportLogical.Width <= 1.0F OrElse viewportLogical.Height <= 1.0F Then
                Deactivate()
                Return True
            End If

            Dim normalizedProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
            Dim safeIntegration = If(integration, DRAVOLIOSizeLayoutIntegrationContext.Empty)
            Dim rootNode = entry.BuildNode(normalizedProfile)
            If rootNode Is Nothing Then
                Deactivate()
                Return True
            End If

            Dim dpi = NormalizeDpi(_rootHost.GetDpi())
            Dim scrollHostPx = _rootHost.LogicalToPx(viewportLogical)
            If scrollHostPx.IsEmpty OrElse scrollHostPx.Width <= 1.0F OrElse scrollHostPx.Height <= 1.0F Then
                Deactivate()
                Return True
            End If

            Dim naturalHeight = MeasureContentHeight(rootNode, viewportLogical.Width, safeIntegration, diagnostics, engine)
            ' The 0.5 tolerance keeps rounding noise from activating scrolling. Content measuring
            ' 300.3 in a 300-high viewport is not overflow; 300.6 is.
            Dim overflows = naturalHeight > viewportLogical.Height + 0.5F
            Dim contentViewportLogical = viewportLogical
            ' Reserving the rail narrows the content, which can make wrapped content taller.
            ' Height is therefore measured again at the narrower width and tested against the
            ' reduced viewport. If the rail metrics give no usable rect, the first result stands.
            If overflows Then
                Dim metrics = ScrollRailPolicy.Build(scrollHostPx, dpi)
                If Not metrics.ContentRect.IsEmpty AndAlso metrics.ContentRect.Width > 1.0F AndAlso metrics.ContentRect.Height > 1.0F Then
                    contentViewportLogical = _rootHost.PxToLogical(metrics.ContentRect)
                    naturalHeight = MeasureContentHeight(rootNode, contentViewportLogical.Width, safeIntegration, diagnostics, engine)
                    overflows = naturalHeight > contentViewportLogical.Height + 0.5F
                End If
            End If

            ' Without overflow the rail is dropped and the content is arranged into the full
            ' viewport with no clip entries.
            If Not overflows Then
                Deactivate()
                Dim context = New DRAVOLIOLayoutContext(viewportLogical, safeIntegration, diagnostics)
                Dim plan = engine.Arrange(rootNode, context)
                AddPlanSlots(plan, mergedSlots, Nothing, clipBounds, diagnostics)
                Return True
            End If

            ' The adapter is created once the theme host supplies a context. Until then the method
            ' returns False and the region is left to the caller.
            EnsureScrollAdapter(_rootHost.ThemeHostCore.TryGetContext())
            If _scroll Is Nothing Then
                Return False
            End If

            _scroll.UpdateThemeContext(_rootHost.ThemeHostCore.TryGetContext())

            Dim key = If(entry.VerticalScrollKey, String.Empty)
            ' A different key means different content, so the offset restarts at the top.
            ' Deactivate clears the key, so coming back from a non-scrolling state with a
            ' non-empty key also resets it.
            If Not String.Equals(_scrollKey, key, StringComparison.Ordinal) Then
                _scroll.ScrollToOffset(0.0F)
            End If

            ' Content height is converted to pixels and never drops below the viewport height. For
            ' example, 800 logical units at scale 1.5 become 1200 pixels against a 450-pixel
            ' viewport.
            Dim contentPixelHeight = Math.Max(scrollHostPx.Height, naturalHeight * dpi)
            Dim previousOffset = _scroll.Offset
            ' Update may clamp the offset, for example after content shrinks. A move of more than
            ' 0.01 pixels is reported through scrollStateChanged.
            _scroll.Update(scrollHostPx, dpi, contentPixelHeight)
            Dim currentOffset = _scroll.Offset
            scrollStateChanged = scrollStateChanged OrElse Math.Abs(previousOffset - currentOffset) > 0.01F

            ' The pixel offset is turned back into logical units and the content rect moves up by
            ' it. An offset of 300 pixels at scale 1.5 puts the content top 200 logical units
            ' above the content viewport top.
            Dim offsetLogical = currentOffset / dpi
            Dim contentHeightLogical = Math.Max(contentViewportLogical.Height, naturalHeight)
            Dim contentBounds = New SKRect(contentViewportLogical.Left,
                                           contentViewportLogical.Top - offsetLogical,
                                           contentViewportLogical.Right,
                                           contentViewportLogical.Top - offsetLogical + contentHeightLogical)

            Dim renderedContext = New DRAVOLIOLayoutContext(contentBounds, safeIntegration, diagnostics)
            Dim renderedPlan = engine.Arrange(rootNode, renderedContext)
            ' Every slot from this plan is clipped to the content viewport, so controls scrolled
            ' partly out of view are cut at its edges.
            AddPlanSlots(renderedPlan, mergedSlots, contentViewportLogical, clipBounds, diagnostics)

            ' Geometry is stored only after a scrolling arrange. Pointer routing and Render read
            ' _active and _scrollHostPx set here.
            _active = True
            _viewportLogical = viewportLogical
            _contentViewportLogical = contentViewportLogical
            _scrollHostPx = scrollHostPx
            _contentHeightLogical = contentHeightLogical
            _scrollKey = key
            Return True
        End Function

        ''' <summary>
        ''' Draws only the rail, highlighted while hovered or captured. The content is positioned by
        ''' the slots produced during arrange.
        ''' </summary>
        Friend Sub Render(canvas As SKCanvas, ctx As JalriRexContext)
            If _disposed OrElse Not _active OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse _scroll Is Nothing Then Return
            _scroll.UpdateThemeContext(ctx)
            _scroll.Draw(canvas, _hover OrElse _captured)
        End Sub

        ''' <summary>
        ''' The wheel is accepted anywhere in the viewport, not just over the rail. It returns False
        ''' when the offset did not move, for example at the end of the content, so the event is
        ''' reported as not handled.
        ''' </summary>
        Friend Function PointerWheel(clientX As Integer, clientY As Integer, delta As Integer) As Boolean
            If Not CanRouteAt(clientX, clientY, includeViewport:=True) Then Return False
            If _scroll Is Nothing Then Return False

            Dim changed = _scroll.MouseWheel(delta, WHEEL_STEP_DIP * NormalizeDpi(_rootHost.GetDpi()))
            If changed Then RequestRearrange()
            Return changed
        End Function

        ''' <summary>
        ''' A press is handled only on the rail hit area. Capture is taken only when the adapter
        ''' reports a change, so a press that changes nothing stays unclaimed.
        ''' </summary>
        Friend Function PointerDown(clientX As Integer, clientY As Integer, button As MouseButtons) As Boolean
            If button <> MouseButtons.Left Then Return False
            If Not CanRouteAt(clientX, clientY, includeViewport:=False) Then Return False
            If _scroll Is Nothing Then Return False

            Dim point = New SKPoint(CSng(clientX), CSng(clientY))
            Dim changed = _scroll.MouseDown(point, DRAG_STEP_DIP * NormalizeDpi(_rootHost.GetDpi()), PAGE_FRICTION)
            If changed Then
                _captured = True
                _hover = True
                RequestRearrange()
            End If
            Return changed
        End Function

        ''' <summary>
        ''' Outside the viewport without capture, the only work is ending hover once. Inside, or
        ''' while captured, the move goes to the adapter: a changed offset triggers a rearrange, and
        ''' otherwise a hover flip only repaints. When nothing changed it returns _captured, so
        ''' moves during a drag stay claimed.
        ''' </summary>
        Friend Function PointerMove(clientX As Integer, clientY As Integer) As Boolean
            If _scroll Is Nothing OrElse Not _active Then Return False
            If Not _captured AndAlso Not ContainsPx(_scrollHostPx, clientX, clientY) Then
                If _hover Then
                    _hover = False
                    _scroll.MouseLeave()
                    _rootHost.RequestInvalidate()
                End If
                Return False
            End If

            Dim changed = _scroll.MouseMove(New SKPoint(CSng(clientX), CSng(clientY)))
            Dim previousHover = _hover
            _hover = _captured OrElse ContainsPx(_scrollHostPx, clientX, clientY)
            If changed Then
                RequestRearrange()
                Return True
            End If

            If previousHover <> _hover Then
                _rootHost.RequestInvalidate()
            End If
            Return _captured
        End Function

        ''' <summary>
        ''' Any left release while captured returns True, even when the adapter reports no change;
        ''' in that case only a repaint is requested.
        ''' </summary>
        Friend Function PointerUp(clientX As Integer, clientY As Integer, button As MouseButtons) As Boolean
            If button <> MouseButtons.Left Then Return False
            If Not _captured Then Return False

            _captured = False
            Dim changed As Boolean = False
            If _scroll IsNot Nothing Then changed = _scroll.MouseUp()
            If changed Then
                RequestRearrange()
            Else
                _rootHost.RequestInvalidate()
            End If
            Return True
        End Function

        ''' <summary>
        ''' Resets hover and capture and cancels any adapter interaction. It returns True only if
        ''' there was hover or capture to clear, which is also the only case that requests a
        ''' repaint.
        ''' </summary>
        Friend Function PointerLeaveOrCancel() As Boolean
            Dim changed = _captured OrElse _hover
            _captured = False
            _hover = False
            If _scroll IsNot Nothing Then
                _scroll.CancelInteraction()
                _scroll.MouseLeave()
            End If
            If changed Then _rootHost.RequestInvalidate()
            Return changed
        End Function

        ''' <summary>
        ''' Hit test for the whole viewport, without the rail-only restriction that PointerDown
        ''' uses.
        ''' </summary>
        Friend Function WantsPointer(clientX As Integer, clientY As Integer) As Boolean
            Return _active AndAlso ContainsPx(_scrollHostPx, clientX, clientY)
        End Function

        ''' <summary>
        ''' Creates the adapter at most once, and only when a context exists. The adapter's own
        ''' callback requests a repaint, not a rearrange.
        ''' </summary>
        Private Sub EnsureScrollAdapter(ctx As JalriRexContext)
            If _scroll Is Nothing AndAlso ctx IsNot Nothing Then
                _scroll = ScrollFactory.Create(ctx,
                    AddressOf RequestInvalidateFromScroll,
                    10.0F,
                    36.0F)
            End If
        End Sub

        ''' <summary>
        ''' Guards against adapter callbacks that arrive after the host is disposed.
        ''' </summary>
        Private Sub RequestInvalidateFromScroll()
            If _rootHost IsNot Nothing AndAlso Not _rootHost.IsDisposed Then
                _rootHost.RequestInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Does nothing after Dispose. Callback exceptions are swallowed through the
        ''' diagnostic-only boundary, so a failing rearrange does not break pointer handling.
        ''' </summary>
        Private Sub RequestRearrange()
            If _disposed Then Return
            Try
                _requestRearrange.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "Application.WorkspaceScroll.Rearrange",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' With includeViewport the whole viewport counts. Otherwise only a full-height strip at
        ''' the right edge counts, whose width is the larger of 13 DIP times the scale and the rail
        ''' width plus 4 pixels. At scale 2 with a 10-pixel rail, that is max(26, 14) = 26 pixels.
        ''' </summary>
        Private Function CanRouteAt(clientX As Integer, clientY As Integer, includeViewport As Boolean) As Boolean
            If _disposed OrElse Not _active Then Return False
            If _scroll Is Nothing Then Return False

            Dim x = CSng(clientX)
            Dim y = CSng(clientY)
            If includeViewport Then Return ContainsPx(_scrollHostPx, x, y)

            Dim rawRailWidth = 13.0F * NormalizeDpi(_rootHost.GetDpi())
            Dim metrics = ScrollRailPolicy.Build(_scrollHostPx, NormalizeDpi(_rootHost.GetDpi()))
            Dim railWidth = Math.Max(rawRailWidth, metrics.RailRect.Width + 4.0F)
            Dim railRect = New SKRect(_scrollHostPx.Right - railWidth, _scrollHostPx.Top, _scrollHostPx.Right, _scrollHostPx.Bottom)
            Return ContainsPx(railRect, x, y)
        End Function

        ''' <summary>
        ''' Returns to the inactive state but keeps the adapter and its offset; only the geometry,
        ''' flags and key are cleared.
        ''' </summary>
        Private Sub Deactivate()
            _active = False
            _captured = False
            _hover = False
            _viewportLogical = SKRect.Empty
            _contentViewportLogical = SKRect.Empty
            _scrollHostPx = SKRect.Empty
            _contentHeightLogical = 0.0F
            _scrollKey = String.Empty
        End Sub

        ''' <summary>
        ''' The first writer wins. A control already in mergedSlots, possibly from another region,
        ''' keeps its earlier slot, and an error diagnostic names its type. A clip is recorded only
        ''' when clipLogical has a value, which happens only on the scrolling path.
        ''' </summary>
        Private Shared Sub AddPlanSlots(plan As DRAVOLIOLayoutPlan,
                                        mergedSlots As IDictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot),
                                        clipLogical As SKRect?,
                                        clipBounds As IDictionary(Of DRAVOLIOControlBase, SKRect),
                                        diagnostics As DRAVOLIOSizeLayoutDiagnosticBag)
            If plan Is Nothing Then Return

            For Each pair In plan.Slots
                If pair.Key Is Nothing OrElse pair.Value Is Nothing Then Continue For
                If mergedSlots.ContainsKey(pair.Key) Then
                    If diagnostics IsNot Nothing Then
                        diagnostics.AddError(
                            "DRAVOLIOLayout.ApplicationSurfaceDuplicateControl",
                            "The same control was assigned to more than one semantic application-surface region.",
                            "Type=" & pair.Key.GetType().Name)
                    End If
                    Continue For
                End If
                mergedSlots(pair.Key) = pair.Value
                If clipLogical.HasValue Then clipBounds(pair.Key) = clipLogical.Value
            Next
        End Sub

        ''' <summary>
        ''' Measures with the width fixed at 1 or more and the height unbounded, so the result is
        ''' the content's natural height. NaN, infinite or negative heights become 0, which never
        ''' counts as overflow.
        ''' </summary>
        Private Shared Function MeasureContentHeight(node As DRAVOLIOLayoutNode,
                                                     availableWidth As Single,
                                                     integration As DRAVOLIOSizeLayoutIntegrationContext,
                                                     diagnostics As DRAVOLIOSizeLayoutDiagnosticBag,
                                                     engine As DRAVOLIOLayoutEngine) As Single
            If node Is Nothing OrElse engine Is Nothing Then Return 0.0F
            Dim width = Math.Max(1.0F, availableWidth)
            Dim context = New DRAVOLIOLayoutContext(New SKRect(0.0F, 0.0F, width, Single.PositiveInfinity), integration, diagnostics)
            Dim size = engine.Measure(node, context)
            If Single.IsNaN(size.Height) OrElse Single.IsInfinity(size.Height) OrElse size.Height < 0.0F Then Return 0.0F
            Return size.Height
        End Function

        ''' <summary>
        ''' Rects of 1 pixel or less in either dimension hit nothing, matching the thresholds
        ''' ArrangeScrollableRegion uses to deactivate.
        ''' </summary>
        Private Shared Function ContainsPx(rect As SKRect, x As Single, y As Single) As Boolean
            If rect.IsEmpty OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return False
            Return rect.Contains(x, y)
        End Function

        ''' <summary>
        ''' An invalid or non-positive DPI scale falls back to 1, so the offset division and the
        ''' step multiplications never see 0 or NaN.
        ''' </summary>
        Private Shared Function NormalizeDpi(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return value
        End Function

        ''' <summary>
        ''' Safe to call more than once. The adapter is disposed and set to Nothing, dispose-time
        ''' exceptions are swallowed, and afterwards Render and pointer routing return early.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            _active = False
            _captured = False
            _hover = False
            If _scroll IsNot Nothing Then
                Try
                    _scroll.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
                _scroll = Nothing
            End If
        End Sub
    End Class

End Namespace
