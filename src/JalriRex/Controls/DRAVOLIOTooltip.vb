' Floating tooltip control that keeps its text, visibility and layout state in helper objects and
' draws through a renderer only while text is visible. Callers start it with ShowAt or ShowForRect
' and then follow the pointer with UpdatePointer. ShowCore either opens the tooltip at once,
' continues one that is open or fading, or arms a pending show that the timeline settles later.
' HideTooltip arms a pending hide, while visibility, enable, detach and focus-loss events close
' the tooltip at once. A 15 ms timer advances the timeline, each render pass advances it too, and
' every state change asks for a repaint.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Diagnostics
Imports JalriRex.Theming

Namespace JalriRex.Controls
Public NotInheritable Class DRAVOLIOTooltip
    Inherits ControlsBase

    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTooltip))

    ''' <summary>
    ''' Side of the anchor the panel was last placed on, read back from the state's LastPlacement by
    ''' GetVisiblePlacement.
    ''' </summary>
    Friend Enum TooltipPlacement
        Top = 0
        Bottom = 1
        Right = 2
        Left = 3
    End Enum

    Public Delegate Function TooltipTextProvider() As String

    Private ReadOnly _renderer As TooltipRenderer
    Private ReadOnly _state As DRAVOLIOTooltipState
    Private ReadOnly _text As DRAVOLIOTooltipTextStore
    Private ReadOnly _layout As DRAVOLIOTooltipLayoutEngine
    Private ReadOnly _timeline As DRAVOLIOTooltipTimeline

    ''' <summary>
    ''' The Windows Forms timer raises Tick on the UI thread, so tick handling and the public calls
    ''' change the state from the same thread.
    ''' </summary>
    Private ReadOnly _animTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Optional callback run after this control invalidates itself. Any exception it throws is
    ''' swallowed.
    ''' </summary>
    Private ReadOnly _externalInvalidate As Action

    Public Sub New(Optional externalInvalidate As Action = Nothing)
        _state = New DRAVOLIOTooltipState()
        _text = New DRAVOLIOTooltipTextStore()
        _layout = New DRAVOLIOTooltipLayoutEngine()
        _timeline = New DRAVOLIOTooltipTimeline()
        _externalInvalidate = externalInvalidate

        _renderer = New TooltipRenderer()
        _animTimer = New System.Windows.Forms.Timer() With {.Interval = 15}
        AddHandler _animTimer.Tick, AddressOf OnAnimTick

        Visible = True
        Enabled = True
        ' Placeholder 1x1 bounds, used until SetViewportLogicalBounds or RenderAsFloat supplies a
        ' real viewport.
        BoundsLogical = New SKRect(0, 0, 1, 1)
    End Sub

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _state.IsOpen
        End Get
    End Property

    ''' <summary>
    ''' An opacity at or below 0.01 counts as hidden, so the last frames of a fade draw nothing.
    ''' Both render paths return early when this is false.
    ''' </summary>
    Friend ReadOnly Property HasVisibleTooltip As Boolean
        Get
            Return _state.Opacity > 0.01F AndAlso Not String.IsNullOrWhiteSpace(_state.GetRenderedTooltipText())
        End Get
    End Property

    Public Sub SetStaticText(text As String)
        _text.SetStaticText(text)
    End Sub

    Public Sub AttachProvider(provider As TooltipTextProvider)
        _text.AttachProvider(provider)
    End Sub

    Public Sub ClearProvider()
        _text.ClearProvider()
    End Sub

    Public Sub SetViewportLogicalBounds(viewportLogical As SKRect)
        ' Empty or non-positive sizes are ignored, so BoundsLogical keeps the last valid viewport.
        ' For example, a width of 0 leaves it unchanged.
        If viewportLogical.IsEmpty OrElse viewportLogical.Width <= 0.0F OrElse viewportLogical.Height <= 0.0F Then Return
        BoundsLogical = viewportLogical
        RequestTooltipInvalidate()
    End Sub

    Public Sub SetViewportSizeLogical(width As Single, height As Single)
        If width <= 0.0F OrElse height <= 0.0F Then Return
        SetViewportLogicalBounds(New SKRect(0, 0, width, height))
    End Sub

    Public Sub ShowAt(clientX As Single, clientY As Single, Optional text As String = Nothing)
        ' Shows at a point with no hover rect and no delay. ShowForRect instead records a hover
        ' rect and goes through the delayed show.
        ShowCore(New SKPoint(clientX, clientY), SKRect.Empty, False, text, True)
    End Sub

    Public Sub ShowForRect(hoverRectClientPx As SKRect, clientX As Single, clientY As Single, Optional text As String = Nothing)
        ShowCore(New SKPoint(clientX, clientY), hoverRectClientPx, True, text, False)
    End Sub

    Private Sub ShowCore(anchorPt As SKPoint, hoverRectClientPx As SKRect, hasHoverRect As Boolean, text As String, showImmediately As Boolean)
        If Not Visible OrElse Not Enabled Then Return

        ' Text passed as Nothing keeps the current static text or provider. Any other value
        ' replaces the static text.
        If text IsNot Nothing Then
            _text.SetStaticText(text)
        End If

        ' Blank resolved text hides the tooltip instead of opening an empty panel.
        Dim resolvedText As String = _text.ResolveText()
        If String.IsNullOrWhiteSpace(resolvedText) Then
            HideTooltip()
            Return
        End If

        _state.WantsVisible = True
        _state.AnchorClientPx = anchorPt
        _state.LastPointerClientPx = anchorPt

        ' The smoothed anchor is seeded only once, so smoothing starts at the pointer instead of
        ' from an earlier value.
        If Not _state.HasAnchor Then
            _state.SmoothAnchorClientPx = anchorPt
            _state.HasAnchor = True
        End If

        If hasHoverRect Then
            _state.HoverRectClientPx = hoverRectClientPx
            ' Only a non-empty rect with a positive width and height counts. Otherwise
            ' HasHoverRect is false, and UpdatePointer never hides the tooltip for leaving it.
            _state.HasHoverRect = Not hoverRectClientPx.IsEmpty AndAlso
                                  hoverRectClientPx.Width > 0.0F AndAlso
                                  hoverRectClientPx.Height > 0.0F
        Else
            _state.ClearHoverRect()
        End If

        _state.PendingHide = False

        ' The tooltip is open or still fading, so it reopens directly with the new text and skips
        ' the show delay.
        If _state.IsOpen OrElse _state.Opacity > 0.01F OrElse _state.TargetOpacity > 0.0F Then
            _state.PendingShow = False
            _state.IsOpen = True
            _state.TargetOpacity = 1.0F
            _state.VisibleText = resolvedText
            StartAnimation()
            RequestTooltipInvalidate()
            Return
        End If

        ' The same text is already pending, so PendingShowStartedUtc is left alone. Repeated calls
        ' for one target then do not restart the delay.
        If _state.PendingShow AndAlso String.Equals(_state.PendingShowText, resolvedText, StringComparison.Ordinal) Then
            _state.PendingShowText = resolvedText
            _state.VisibleText = resolvedText
            StartAnimation()
            RequestTooltipInvalidate()
            Return
        End If

        ' Opacity jumps straight to 1, with no fade-in.
        If showImmediately Then
            _state.PendingShow = False
            _state.PendingShowText = resolvedText
            _state.VisibleText = resolvedText
            _state.IsOpen = True
            _state.Opacity = 1.0F
            _state.TargetOpacity = 1.0F
            StartAnimation()
            RequestTooltipInvalidate()
            Return
        End If

        ' Delayed show: the start time is recorded and the target opacity stays 0. The timeline,
        ' run on every tick and render, decides when to open.
        _state.PendingShow = True
        _state.PendingShowText = resolvedText
        _state.VisibleText = resolvedText
        _state.PendingShowStartedUtc = DateTime.UtcNow
        _state.TargetOpacity = 0.0F
        StartAnimation()
        RequestTooltipInvalidate()
    End Sub

    Public Sub UpdatePointer(clientX As Single, clientY As Single)
        If Not Visible OrElse Not Enabled Then Return

        Dim pt As New SKPoint(clientX, clientY)
        ' The distance is measured before LastPointerClientPx is overwritten, so it is the step
        ' since the previous pointer update.
        Dim moveDist As Single = DRAVOLIOTooltipTimeline.Distance(_state.LastPointerClientPx, pt)
        _state.LastPointerClientPx = pt
        _state.AnchorClientPx = pt

        ' Leaving a recorded hover rect starts a gradual hide.
        If _state.HasHoverRect AndAlso Not DRAVOLIOTooltipTimeline.IsPointerInsideHoverRect(_state, pt) Then
            HideTooltip()
            Return
        End If

        If Not _state.HasAnchor Then
            _state.SmoothAnchorClientPx = pt
            _state.HasAnchor = True
        End If

        ' A move of at most 12.5 px while a hide is pending and visibility is still wanted cancels
        ' the hide and reopens the tooltip.
        If _state.PendingHide AndAlso _state.WantsVisible AndAlso moveDist <= 12.5F Then
            _state.PendingHide = False
            _state.IsOpen = True
            _state.TargetOpacity = 1.0F
        End If

        ' A jump of more than 10 px restarts the show delay, so the delay counts from when the
        ' pointer settles. A 15 px move resets it; a 5 px move does not.
        If _state.PendingShow AndAlso moveDist > 10.0F Then
            _state.PendingShowStartedUtc = DateTime.UtcNow
        End If

        ' The timer is woken only when something is open, fading or pending.
        If _state.IsOpen OrElse _state.TargetOpacity > 0.0F OrElse _state.PendingShow OrElse _state.PendingHide Then
            StartAnimation()
            RequestTooltipInvalidate()
        End If
    End Sub

    Public Sub HideTooltip()
        _state.WantsVisible = False
        _state.PendingShow = False
        _state.ClearHoverRect()

        ' Anything still visible or heading to visible fades out through a pending hide. Otherwise
        ' the hidden state is completed at once.
        If _state.IsOpen OrElse _state.Opacity > 0.01F OrElse _state.TargetOpacity > 0.0F Then
            _state.PendingHide = True
            _state.PendingHideStartedUtc = DateTime.UtcNow
            StartAnimation()
            RequestTooltipInvalidate()
            Return
        End If

        _state.CompleteHiddenState()
        RequestTooltipInvalidate()
    End Sub

    Public Sub HideTooltipImmediate()
        ForceCloseImmediately()
    End Sub

    Public Sub ClearTooltip()
        ' The text is cleared first, so no later show can resolve the old text.
        _text.Clear()
        ForceCloseImmediately()
    End Sub

    Public Function GetTooltipText() As String
        Return _text.ResolveText()
    End Function

    Friend Function GetVisibleTooltipText() As String
        Return _state.GetRenderedTooltipText()
    End Function

    Friend Function GetVisibleOpacity() As Single
        Return DRAVOLIOTooltipTimeline.Clamp01(_state.Opacity)
    End Function

    Friend Function GetVisiblePlacement() As TooltipPlacement
        Return _state.LastPlacement
    End Function

    Friend Function GetVisibleAnchorPx(ctx As ThemeContext) As SKPoint
        Return _layout.GetAnchorPx(ctx, _state)
    End Function

    Friend Function GetArrowSizePx(ctx As ThemeContext) As Single
        Return _layout.GetArrowSizePx(ctx)
    End Function

    Friend Function GetVisiblePanelRectPx(ctx As ThemeContext) As SKRect
        ' Without a theme context there is nothing to measure, so an empty rect is returned. The
        ' text-rect getter below does the same.
        If ctx Is Nothing Then Return SKRect.Empty
        Return _layout.GetPanelRectPx(ctx, _state, GetPixelBounds(ctx))
    End Function

    Friend Function GetVisibleTextRectPx(ctx As ThemeContext) As SKRect
        If ctx Is Nothing Then Return SKRect.Empty
        Return _layout.GetTextRectPx(ctx, _state, GetPixelBounds(ctx))
    End Function

    Friend Function GetVisibleWrappedLines(ctx As ThemeContext, dpi As Single) As List(Of String)
        Return _layout.BuildWrappedLines(ctx, dpi, _state.GetRenderedTooltipText())
    End Function

    Friend Function GetVisibleLineHeightPx(ctx As ThemeContext) As Single
        Return _layout.GetLineHeightPx(ctx)
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return False
    End Function

    Friend Sub RenderAsFloat(canvas As SKCanvas, ctx As ThemeContext, boundsPx As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        ' Bounds of 0.5 px or less in either direction draw nothing.
        If boundsPx.IsEmpty OrElse boundsPx.Width <= 0.5F OrElse boundsPx.Height <= 0.5F Then Return

        ' Dpi is floored at 0.01 so the division cannot be by zero. For example, 200x100 px at a
        ' dpi of 2 gives logical bounds of 100x50.
        Dim dpi As Single = Math.Max(0.01F, ctx.Dpi)
        BoundsLogical = New SKRect(
            boundsPx.Left / dpi,
            boundsPx.Top / dpi,
            boundsPx.Right / dpi,
            boundsPx.Bottom / dpi)

        ' The timeline is advanced before the visibility check, so the frame reflects the latest
        ' fade step.
        AdvanceTooltipTimeline()

        If Not HasVisibleTooltip Then Return

        ' The renderer reads these viewport bounds through Me only while rendering. Finally clears
        ' them even if Render throws.
        _state.SetViewportBoundsPx(boundsPx)
        Try
            _renderer.Render(canvas, ctx, ctx.Dpi, Me)
        Finally
            _state.ClearViewportBoundsPx()
        End Try
    End Sub

    Private Sub RequestTooltipInvalidate()
        ' Both invalidations are guarded separately, so a failure in one still lets the other run.
        If IsDisposed Then Return

        Try
            InvalidateVisual()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex)
        End Try

        If _externalInvalidate IsNot Nothing Then
            Try
                _externalInvalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same flow as RenderAsFloat, but uses the host's pixel bounds and leaves BoundsLogical
    ''' unchanged.
    ''' </summary>
    Protected Overrides Sub Render(canvas As SKCanvas, ctx As ThemeContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return

        AdvanceTooltipTimeline()

        If Not HasVisibleTooltip Then Return

        _state.SetViewportBoundsPx(pixelBounds)
        Try
            _renderer.Render(canvas, ctx, ctx.Dpi, Me)
        Finally
            _state.ClearViewportBoundsPx()
        End Try
    End Sub

    ''' <summary>
    ''' Never hit, so the tooltip takes no mouse input and never blocks the control under it.
    ''' </summary>
    Protected Overrides Function HitTest(ctx As ThemeContext, ptPx As SKPoint) As Boolean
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

    Protected Overrides Sub OnMouseCancel(ctx As ThemeContext)
        MyBase.OnMouseCancel(ctx)
        ' A cancelled mouse interaction fades the tooltip out. Visibility, enable, detach and
        ' focus-loss changes close it at once instead.
        HideTooltip()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As ThemeContext)
        MyBase.OnHostLostFocus(ctx)
        ForceCloseImmediately()
    End Sub

    Private Sub OnAnimTick(sender As Object, e As EventArgs)
        ' A repaint is requested only when the timeline reports a visibility change.
        If AdvanceTooltipTimeline() Then
            RequestTooltipInvalidate()
        End If

        ' Pending flags keep the timer running even when the control is hidden or disabled, so a
        ' pending show or hide still gets resolved.
        If Not WantsAnimationAlive() AndAlso Not _state.PendingShow AndAlso Not _state.PendingHide Then
            StopAnimation()
        End If
    End Sub

    Private Function AdvanceTooltipTimeline() As Boolean
        Dim visibilityChanged As Boolean = _timeline.Advance(_state)

        ' Any render pass can restart a stopped timer while something is pending, opacity differs
        ' from its target, or the tooltip is not yet faded out.
        If _state.PendingShow OrElse _state.PendingHide OrElse
           _state.TargetOpacity <> _state.Opacity OrElse
           _state.Opacity > 0.001F Then
            StartAnimation()
        End If

        Return visibilityChanged
    End Function

    Private Function WantsAnimationAlive() As Boolean
        ' A hidden or disabled control never asks for the timer through this check.
        If Not Visible OrElse Not Enabled Then Return False
        Return _state.PendingShow OrElse
               _state.PendingHide OrElse
               _state.IsOpen OrElse
               _state.TargetOpacity > 0.0F OrElse
               _state.Opacity > 0.001F
    End Function

    Private Sub StartAnimation()
        If Not _animTimer.Enabled Then
            _animTimer.Start()
        End If
    End Sub

    Private Sub StopAnimation()
        If _animTimer.Enabled Then
            _animTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Clears every pending flag and finishes the hidden state with no fade. The timer is then
    ''' stopped, since nothing is left to animate.
    ''' </summary>
    Private Sub ForceCloseImmediately()
        _state.WantsVisible = False
        _state.PendingShow = False
        _state.PendingHide = False

        _state.ClearHoverRect()
        _state.CompleteHiddenState()

        StopAnimation()
        RequestTooltipInvalidate()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Each cleanup step has its own Try, so one failure does not skip the rest. The tick
        ' handler is removed before the timer is disposed.
        If disposing Then
            Try
                StopAnimation()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                RemoveHandler _animTimer.Tick, AddressOf OnAnimTick
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _animTimer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
