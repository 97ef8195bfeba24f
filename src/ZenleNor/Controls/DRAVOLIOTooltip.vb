' Implements a hover tooltip control that holds show/hide state, picks its text from a static
' string or a provider callback, and draws itself only when a host asks. Callers drive it through
' ShowAt or ShowForRect, then UpdatePointer and HideTooltip; these calls only change the shared
' _state and register a frame consumer with the motion system. Each frame, _timeline advances
' opacity and the pending show and hide flags in that same state. RenderAsFloat or Render then
' hands the state to the renderer while the viewport pixel bounds are set. Visibility, enable,
' detach and focus-loss events close the tooltip at once and stop frame updates.
Imports System
Imports System.Collections.Generic
Imports SkiaSharp
Imports ZenleNor.Composition
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Motion
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values.DRAVOLIOTypography

Namespace ZenleNor.Controls

    ''' <summary>
    ''' Internal tooltip component.
    '''
    ''' Ownership:
    ''' - stores tooltip state
    ''' - computes placement / anchor / visible text
    ''' - owns opacity animation timeline
    ''' - renders tooltip panel / arrow / text
    '''
    ''' Important:
    ''' - This version does **not** own a viewport carrier.
    ''' - Rendering is driven by a parent host via <see cref="RenderAsFloat"/>.
    ''' - The parent/owner must provide:
    '''   1) hover rect
    '''   2) pointer / anchor
    '''   3) viewport logical bounds
    '''
    ''' This keeps the tooltip reusable across many control sizes / layouts.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltip
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once during shared type initialization, so a failure to resolve surfaces the
        ''' first time the class is touched, before any instance exists.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = _
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTooltip))

        ''' <summary>
        ''' Values are fixed explicitly; GetVisiblePlacement reports the one last stored in the
        ''' state.
        ''' </summary>
        Friend Enum TooltipPlacement
            Top = 0
            Bottom = 1
            Right = 2
            Left = 3
        End Enum

        ''' <summary>
        ''' Callback used by AttachProvider so the text can be computed each time it is resolved
        ''' instead of stored once.
        ''' </summary>
        Friend Delegate Function TooltipTextProvider() As String

        Private ReadOnly _renderer As TooltipRenderer
        Private ReadOnly _state As New DRAVOLIOTooltipState()
        Private ReadOnly _text As New DRAVOLIOTooltipTextStore()
        Private ReadOnly _layout As New DRAVOLIOTooltipLayoutEngine()
        Private ReadOnly _timeline As New DRAVOLIOTooltipTimeline()
        ''' <summary>
        ''' Optional host callback invoked after InvalidateVisual on every invalidation request;
        ''' exceptions it throws are swallowed, not propagated.
        ''' </summary>
        Private ReadOnly _externalInvalidate As Action
        ''' <summary>
        ''' Holds the normalized key; the setter compares case-insensitively, so a value differing
        ''' only in letter case causes no invalidation.
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"

        Friend Sub New(Optional externalInvalidate As Action = Nothing)
            _externalInvalidate = externalInvalidate
            _renderer = New TooltipRenderer()
            Visible = True
            Enabled = True
            ' Gives the control non-empty 1×1 logical bounds until a host supplies a viewport
            ' through SetViewportLogicalBounds or RenderAsFloat.
            SetLocalLayoutBoundsInternal(New SKRect(0, 0, 1, 1))
        End Sub

        Friend Property SurfaceMaterial As String
            Get
                Return _surfaceMaterialKey
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
                If Not String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then
                    _surfaceMaterialKey = normalized
                    RequestTooltipInvalidate()
                End If
            End Set
        End Property

        Friend Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOTooltip
            SurfaceMaterial = materialKey
            Return Me
        End Function

        Friend ReadOnly Property IsOpen() As Boolean
            Get
                Return _state.IsOpen
            End Get
        End Property

        Friend ReadOnly Property HasVisibleTooltip() As Boolean
            Get
                ' Uses 0.01 as the visibility floor, while the animation keeps running down to
                ' 0.001; an opacity of 0.005 is therefore still animating but is not drawn.
                Return _state.Opacity > 0.01F AndAlso Not String.IsNullOrWhiteSpace(_state.GetRenderedTooltipText())
            End Get
        End Property

        Friend Sub SetStaticText(ByVal text As String)
            _text.SetStaticText(text)
        End Sub

        Friend Sub AttachProvider(ByVal provider As TooltipTextProvider)
            _text.AttachProvider(provider)
        End Sub

        Friend Sub ClearProvider()
            _text.ClearProvider()
        End Sub

        Friend Sub SetViewportLogicalBounds(ByVal viewportLogical As SKRect)
            ' Empty, non-positive or non-finite bounds are ignored silently, so the previous
            ' bounds stay in force.
            If viewportLogical.IsEmpty OrElse viewportLogical.Width <= 0F OrElse viewportLogical.Height <= 0F Then Return
            If Not IsFinite(viewportLogical.Left) OrElse Not IsFinite(viewportLogical.Top) OrElse
               Not IsFinite(viewportLogical.Right) OrElse Not IsFinite(viewportLogical.Bottom) Then
                Return
            End If
            SetLocalLayoutBoundsInternal(viewportLogical)
            RequestTooltipInvalidate()
        End Sub

        Friend Sub SetViewportSizeLogical(ByVal width As Single, ByVal height As Single)
            If width <= 0F OrElse height <= 0F OrElse Not IsFinite(width) OrElse Not IsFinite(height) Then Return
            ' Places the viewport at the logical origin; only its size is taken from the
            ' arguments.
            SetViewportLogicalBounds(New SKRect(0, 0, width, height))
        End Sub

        Friend Sub ShowAt(ByVal clientX As Single, ByVal clientY As Single, Optional text As String = Nothing)
            ' Passes no hover rect and asks for an immediate show, so a closed tooltip appears at
            ' full opacity without a fade-in.
            ShowCore(New SKPoint(clientX, clientY), SKRect.Empty, False, text, True)
        End Sub

        Friend Sub ShowForRect(ByVal hoverRectClientPx As SKRect, ByVal clientX As Single, ByVal clientY As Single, Optional text As String = Nothing)
            ' Asks for a delayed show tied to the hover rect; once the pointer leaves that rect,
            ' UpdatePointer hides the tooltip.
            ShowCore(New SKPoint(clientX, clientY), hoverRectClientPx, True, text, False)
        End Sub

        Private Sub ShowCore(ByVal anchorPt As SKPoint, ByVal hoverRectClientPx As SKRect, ByVal hasHoverRect As Boolean, ByVal text As String, ByVal showImmediately As Boolean)
            ' Input that is not finite, or a hover rect that is not usable, closes the tooltip at
            ' once instead of leaving it anchored at a bad position.
            If Not Visible OrElse Not Enabled Then Return

            If Not IsFinite(anchorPt.X) OrElse Not IsFinite(anchorPt.Y) Then
                HideTooltipImmediate()
                Return
            End If

            If hasHoverRect AndAlso Not IsUsableRect(hoverRectClientPx) Then
                HideTooltipImmediate()
                Return
            End If

            ' A text argument replaces the stored static text permanently, not just for this show.
            If text IsNot Nothing Then _text.SetStaticText(text)

            Dim resolved = _text.ResolveText()
            ' Whitespace-only text uses the animated hide, so a tooltip already on screen fades
            ' out rather than vanishing.
            If String.IsNullOrWhiteSpace(resolved) Then
                HideTooltip()
                Return
            End If

            _state.WantsVisible = True
            _state.AnchorClientPx = anchorPt
            _state.LastPointerClientPx = anchorPt
            ' The smoothed anchor is seeded only the first time, so later shows move from the
            ' current smoothed point instead of jumping.
            If Not _state.HasAnchor Then
                _state.SmoothAnchorClientPx = anchorPt
                _state.HasAnchor = True
            End If

            If hasHoverRect Then
                _state.HoverRectClientPx = hoverRectClientPx
                _state.HasHoverRect = (Not hoverRectClientPx.IsEmpty AndAlso hoverRectClientPx.Width > 0F AndAlso hoverRectClientPx.Height > 0F)
            Else
                _state.ClearHoverRect()
            End If

            _state.PendingHide = False

            ' First branch handles a tooltip that is already open or fading. It retargets to full
            ' opacity and drops any pending show, so a fade-out reverses with no new delay.
            If _state.IsOpen OrElse _state.Opacity > 0.01F OrElse _state.TargetOpacity > 0F Then
                _state.PendingShow = False
                _state.IsOpen = True
                _state.TargetOpacity = 1F
                _state.VisibleText = resolved
                StartAnimation()
                RequestTooltipInvalidate()
                Return
            End If

            ' When a delayed show for the same text is already pending, PendingShowStartedUtc is
            ' left alone. Repeated ShowForRect calls while hovering therefore do not restart the
            ' delay. Example: the first call at time T records T, and an identical call later
            ' still leaves T.
            If _state.PendingShow AndAlso String.Equals(_state.PendingShowText, resolved, StringComparison.Ordinal) Then
                _state.PendingShowText = resolved
                _state.VisibleText = resolved
                StartAnimation()
                RequestTooltipInvalidate()
                Return
            End If

            If showImmediately Then
                _state.PendingShow = False
                _state.PendingShowText = resolved
                _state.VisibleText = resolved
                _state.IsOpen = True
                ' Opacity jumps straight to 1, skipping the fade-in that the other branches leave
                ' to the timeline.
                _state.Opacity = 1F
                _state.TargetOpacity = 1F
                StartAnimation()
                RequestTooltipInvalidate()
                Return
            End If

            ' Starts a delayed show: target opacity stays 0 and the start time is recorded,
            ' leaving _timeline to act on PendingShow during later frames. Different text from an
            ' earlier pending show also lands here and resets the start time.
            _state.PendingShow = True
            _state.PendingShowText = resolved
            _state.VisibleText = resolved
            _state.PendingShowStartedUtc = DateTime.UtcNow
            _state.TargetOpacity = 0F
            StartAnimation()
            RequestTooltipInvalidate()
        End Sub

        Friend Sub UpdatePointer(ByVal clientX As Single, ByVal clientY As Single)
            If Not Visible OrElse Not Enabled Then Return

            If Not IsFinite(clientX) OrElse Not IsFinite(clientY) Then
                HideTooltipImmediate()
                Return
            End If

            Dim pt As New SKPoint(clientX, clientY)
            ' The distance must be measured before LastPointerClientPx is overwritten on the next
            ' line; otherwise it would always be zero.
            Dim dist = DRAVOLIOTooltipTimeline.Distance(_state.LastPointerClientPx, pt)

            _state.LastPointerClientPx = pt
            _state.AnchorClientPx = pt

            ' Leaving the hover rect triggers the animated hide, which also clears the rect, so
            ' later moves do not repeat this check.
            If _state.HasHoverRect AndAlso Not DRAVOLIOTooltipTimeline.IsPointerInsideHoverRect(_state, pt) Then
                HideTooltip()
                Return
            End If

            If Not _state.HasAnchor Then
                _state.SmoothAnchorClientPx = pt
                _state.HasAnchor = True
            End If

            ' A pending hide is cancelled only while WantsVisible is still set and this step is at
            ' most 12.5 client px, reopening the tooltip at full target opacity.
            If _state.PendingHide AndAlso _state.WantsVisible AndAlso dist <= 12.5F Then
                _state.PendingHide = False
                _state.IsOpen = True
                _state.TargetOpacity = 1F
            End If

            ' Movement beyond the sticky tolerance restarts the show delay, so the delay counts
            ' from when the pointer settles.
            If _state.PendingShow AndAlso dist > DRAVOLIOTooltipTimeline.StickyMoveToleranceClientPx Then _state.PendingShowStartedUtc = DateTime.UtcNow

            ' Frame updates are requested only when something is showing or pending, so pointer
            ' moves over an idle tooltip register nothing.
            If _state.IsOpen OrElse _state.TargetOpacity > 0F OrElse _state.PendingShow OrElse _state.PendingHide Then
                StartAnimation()
                RequestTooltipInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Animated close: if anything is visible or targeted it marks a pending hide with a
        ''' timestamp for the timeline; otherwise it goes straight to the hidden state.
        ''' </summary>
        Friend Sub HideTooltip()
            _state.WantsVisible = False
            _state.PendingShow = False
            _state.ClearHoverRect()

            If _state.IsOpen OrElse _state.Opacity > 0.01F OrElse _state.TargetOpacity > 0F Then
                _state.PendingHide = True
                _state.PendingHideStartedUtc = DateTime.UtcNow
                StartAnimation()
                RequestTooltipInvalidate()
            Else
                _state.CompleteHiddenState()
                RequestTooltipInvalidate()
            End If
        End Sub

        Friend Sub HideTooltipImmediate()
            ForceCloseImmediately()
        End Sub

        Friend Sub ClearTooltip()
            ' Unlike HideTooltipImmediate, this also drops the stored text and provider before
            ' closing.
            _text.Clear()
            ForceCloseImmediately()
        End Sub

        Friend Function GetTooltipText() As String
            ' Resolves the source text now, which can differ from the snapshot returned by
            ' GetVisibleTooltipText while a show is pending or fading.
            Return _text.ResolveText()
        End Function

        Friend Function GetVisibleTooltipText() As String
            Return _state.GetRenderedTooltipText()
        End Function

        Friend Function GetVisibleOpacity() As Single
            ' Clamped, so callers never see opacity outside the 0–1 progress range even if the
            ' state overshoots.
            Return DRAVOLIOMotionSystem.ClampProgress(_state.Opacity)
        End Function

        Friend Function GetVisiblePlacement() As TooltipPlacement
            Return _state.LastPlacement
        End Function

        Friend Function GetVisibleAnchorPx(ByVal ctx As JalriRexContext) As SKPoint
            Return _layout.GetAnchorPx(ctx, _state)
        End Function

        Friend Function GetArrowSizePx(ByVal ctx As JalriRexContext) As Single
            Return _layout.GetArrowSizePx(ctx)
        End Function

        Friend Function GetVisiblePanelRectPx(ByVal ctx As JalriRexContext) As SKRect
            ' Without a context there are no pixel bounds to place the panel in, so an empty rect
            ' is returned.
            If ctx Is Nothing Then Return SKRect.Empty
            Return _layout.GetPanelRectPx(ctx, _state, GetPixelBounds(ctx))
        End Function

        Friend Function GetVisibleTextRectPx(ByVal ctx As JalriRexContext) As SKRect
            If ctx Is Nothing Then Return SKRect.Empty
            Return _layout.GetTextRectPx(ctx, _state, GetPixelBounds(ctx))
        End Function

        Friend Function GetVisibleWrappedLines(ByVal ctx As JalriRexContext, ByVal dpi As Single) As List(Of String)
            ' Wraps the rendered snapshot at the width stored in the state, so the lines match
            ' that stored layout and not the current source text.
            Return _layout.BuildWrappedLines(ctx, dpi, _state.GetRenderedTooltipText(), _state.LastTextMaxWidthPx, 8)
        End Function

        Friend Function GetVisibleLineHeightPx(ByVal ctx As JalriRexContext) As Single
            Return _layout.GetLineHeightPx(ctx)
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' The tooltip never takes keyboard focus, and HitTest below never reports a hit.
            Return False
        End Function

        Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim safeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Measures the source text, not the visible snapshot, in the small style. The Max call
            ' always yields a 300 px wrap width.
            Dim textResult = DRAVOLIOLayoutTextMeasureGateway.Measure(safeContext?.IntegrationContext, GetTooltipText(), DRAVOLIOTextStyle.Small, Math.Max(32.0F, 300.0F), True)
            Dim desired = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTooltipDesiredSize(textResult.Size, safeContext.AvailableSize)
            Dim minimum = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTooltipMinimumSize()
            ' Caps the measured size at 320 wide with unbounded height, on top of the tooltip
            ' content inset and the default overflow inset.
            Return DRAVOLIOSizeResolver.FromMeasured(desired, minimum, New SKSize(320.0F, Single.PositiveInfinity), intent, safeContext, False, False, DRAVOLIOIntrinsicControlSizeMetrics.CreateTooltipContentInset(), DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset, DRAVOLIOLayoutInset.Empty, False)
        End Function

        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' With no layout context, measurement gets unbounded space, default density and a
            ' scale of 1.
            If context Is Nothing Then Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            Return context.ToSizeContext()
        End Function

        Friend Sub RenderAsFloat(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal boundsPx As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Bounds half a pixel or smaller on either axis are treated as nothing to draw.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 0.5F OrElse boundsPx.Height <= 0.5F Then Return

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            ' Converts host pixels to logical units and runs before the visibility check, so
            ' layout bounds stay current even while hidden. Example: 0,0,1920,1080 at a DPI of 1.5
            ' becomes 0,0,1280,720.
            SetLocalLayoutBoundsInternal(New SKRect(boundsPx.Left / dpi, boundsPx.Top / dpi, boundsPx.Right / dpi, boundsPx.Bottom / dpi))
            If Not HasVisibleTooltip Then Return
            _state.SetViewportBoundsPx(boundsPx)
            ' Viewport bounds live in the state only for this render call; the Finally clears them
            ' even if the renderer throws, so later queries never see stale bounds.
            Try
                _renderer.Render(canvas, ctx, ctx.Dpi, Me)
            Finally
                _state.ClearViewportBoundsPx()
            End Try
        End Sub

        Private Sub RequestTooltipInvalidate()
            ' After disposal no invalidation is sent, not even to the external callback.
            If IsDisposed Then Return

            ' Each invalidation target is guarded separately, so a failure in InvalidateVisual
            ' still lets the external callback run.
            Try
                InvalidateVisual()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOTooltip.RequestTooltipInvalidate.InvalidateVisual", NameOf(RequestTooltipInvalidate))
            End Try

            If _externalInvalidate IsNot Nothing Then
                Try
                    _externalInvalidate()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOTooltip.RequestTooltipInvalidate.ExternalInvalidate", NameOf(RequestTooltipInvalidate))
                End Try
            End If
        End Sub

        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As JalriRexContext, ByVal pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If Not HasVisibleTooltip Then Return
            ' Uses the control's own pixel bounds as the viewport, unlike RenderAsFloat, which
            ' takes them from the host.
            _state.SetViewportBoundsPx(pixelBounds)
            Try
                _renderer.Render(canvas, ctx, ctx.Dpi, Me)
            Finally
                _state.ClearViewportBoundsPx()
            End Try
        End Sub

        Protected Overrides Function HitTest(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint) As Boolean
            Return False
        End Function

        Protected Overrides Sub OnVisibleChanged()
            MyBase.OnVisibleChanged()
            If Not Visible Then ForceCloseImmediately()
        End Sub

        Protected Overrides Sub OnEnabledChanged()
            MyBase.OnEnabledChanged()
            If Not Enabled Then ForceCloseImmediately()
        End Sub

        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            ForceCloseImmediately()
        End Sub

        Protected Overrides Sub OnMouseCancel(ByVal ctx As JalriRexContext)
            ' Cancelled input fades the tooltip out, while visibility, enable, detach and
            ' focus-loss events close it instantly.
            MyBase.OnMouseCancel(ctx)
            HideTooltip()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ByVal ctx As JalriRexContext)
            MyBase.OnHostLostFocus(ctx)
            ForceCloseImmediately()
        End Sub

        ''' <summary>
        ''' Frame callback registered by StartAnimation; returning False tells the motion system
        ''' this consumer is done. The timeline advance may register the consumer again before the
        ''' liveness check below unregisters it.
        ''' </summary>
        Private Function AdvanceTooltipMotionFrame(ByVal deltaMs As Integer) As Boolean
            If AdvanceTooltipTimeline(deltaMs) Then
                RequestTooltipInvalidate()
            End If

            ' Pending flags keep frames coming even when WantsAnimationAlive is false, so a
            ' pending show or hide still reaches its timestamped transition.
            If Not WantsAnimationAlive() AndAlso Not _state.PendingShow AndAlso Not _state.PendingHide Then
                StopAnimation()
                Return False
            End If

            Return True
        End Function

        Private Function AdvanceTooltipTimeline(ByVal deltaMs As Integer) As Boolean
            Dim changed = _timeline.Advance(_state, deltaMs)

            ' Opacity above 0.001 or a target that differs from opacity keeps the consumer
            ' registered until the fade settles.
            If _state.PendingShow OrElse _state.PendingHide OrElse _state.TargetOpacity <> _state.Opacity OrElse _state.Opacity > 0.001F Then
                StartAnimation()
            End If

            Return changed
        End Function

        Private Function WantsAnimationAlive() As Boolean
            ' A hidden or disabled tooltip never asks to stay animated through this check.
            If Not Visible OrElse Not Enabled Then Return False
            Return _state.PendingShow OrElse _state.PendingHide OrElse _state.IsOpen OrElse _state.TargetOpacity > 0F OrElse _state.Opacity > 0.001F
        End Function

        Private Sub StartAnimation()
            ' Called on almost every state change; it passes both the invalidate callback and the
            ' per-frame advance callback under one consumer name.
            DRAVOLIOMotionSystem.RegisterFrameConsumer(Me, "DRAVOLIOTooltip.Timeline", AddressOf RequestTooltipInvalidate, AddressOf AdvanceTooltipMotionFrame)
        End Sub

        Private Sub StopAnimation()
            DRAVOLIOMotionSystem.UnregisterFrameConsumer(Me)
        End Sub

        Private Sub ForceCloseImmediately()
            ' Every flag is cleared before CompleteHiddenState so no pending transition can reopen
            ' the tooltip, and frame updates stop after that.
            _state.WantsVisible = False
            _state.PendingShow = False
            _state.PendingHide = False
            _state.ClearHoverRect()
            _state.CompleteHiddenState()
            StopAnimation()
            RequestTooltipInvalidate()
        End Sub

        Private Shared Function IsUsableRect(ByVal rect As SKRect) As Boolean
            If rect.IsEmpty Then Return False
            If rect.Width <= 0F OrElse rect.Height <= 0F Then Return False
            ' A rect is usable only when non-empty, of positive size, and with all four edges
            ' finite.
            Return IsFinite(rect.Left) AndAlso IsFinite(rect.Top) AndAlso IsFinite(rect.Right) AndAlso IsFinite(rect.Bottom)
        End Function

        Private Shared Function IsFinite(ByVal value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                ' Each cleanup step is guarded on its own, so the renderer is still disposed if
                ' unregistering throws, and the base Dispose always runs.
                Try
                    StopAnimation()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltip.Dispose.StopAnimation", NameOf(Dispose))
                End Try
                Try
                    _renderer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOTooltip.Dispose.Renderer", NameOf(Dispose))
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

        Friend Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOTooltip
            ' Fluent size setters return the same instance so they can be chained with
            ' WithSurfaceMaterial.
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function WithDefaultSize() As DRAVOLIOTooltip
            SetSize(DRAVOLIOSize.Default)
            Return Me
        End Function

        Friend Function WithCompactSize() As DRAVOLIOTooltip
            SetSize(DRAVOLIOSize.Compact)
            Return Me
        End Function

        Friend Function WithLargeSize() As DRAVOLIOTooltip
            SetSize(DRAVOLIOSize.Large)
            Return Me
        End Function

        Friend Function WithFillWidthSize() As DRAVOLIOTooltip
            SetSize(DRAVOLIOSize.FillWidth)
            Return Me
        End Function

        Friend Function WithHugContentSize() As DRAVOLIOTooltip
            SetSize(DRAVOLIOSize.HugContent)
            Return Me
        End Function

        Friend Function CreateTooltipReadinessManifest() As DRAVOLIOTooltipReadinessManifest
            ' Ignores this instance's state and returns the current manifest from its factory.
            Return DRAVOLIOTooltipReadinessManifest.CreateCurrent()
        End Function

    End Class
End Namespace
