' A thin control that hosts a splitter controller between the explorer's tree and list.
' UpdateLayout stores the pixel rectangles computed elsewhere and sets the control's local bounds
' to the splitter rectangle divided by dpi. Mouse events go to the controller for hit testing,
' hover and dragging; the control updates the resize cursor and repaints when the controller
' reports a change. Drawing is delegated to the controller, and the control never takes keyboard
' focus. Size measurement goes through the shared intrinsic size metrics, so the width is capped
' at the grip token.
Imports System
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Architecture
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components

Friend NotInheritable Class DRAVOLIOFileExplorerSplitterControl
    Inherits DRAVOLIOControlBase
    Implements IMASIntrinsicSizeContract
    Implements IMASLayoutParticipant

    ''' <summary>
    ''' Resolved once when the type is first used, and shared by all instances.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFileExplorerSplitterControl))

    Private ReadOnly _controller As DRAVOLIOFileExplorerSplitterController
    ''' <summary>
    ''' Pixel values from the last UpdateLayout; hit testing, dragging and drawing all read these,
    ''' so they stay stale until UpdateLayout is called again.
    ''' </summary>
    Private _usableRectPx As SKRect = SKRect.Empty
    Private _splitterRectPx As SKRect = SKRect.Empty
    Private _splitterCenterXPx As Single = 0.0F
    Private _layoutScale As Single = 1.0F

    Friend Sub New(ByVal controller As DRAVOLIOFileExplorerSplitterController)
        If controller Is Nothing Then Throw New ArgumentNullException(NameOf(controller))
        _controller = controller
        Name = "ExplorerSplitter"
    End Sub

    Friend Sub UpdateLayout(ByVal usableRectPx As SKRect,
                            ByVal splitterRectPx As SKRect,
                            ByVal splitterCenterXPx As Single,
                            ByVal dpi As Single,
                            Optional ByVal layoutScale As Single = 1.0F)
        _usableRectPx = usableRectPx
        _splitterRectPx = splitterRectPx
        _splitterCenterXPx = splitterCenterXPx
        ' Uses the same 0.62–1.22 clamp as the layout calculator, so drag math works in the same
        ' scale the layout used.
        _layoutScale = NormalizeLayoutScale(layoutScale)

        ' An unusable dpi becomes 1, so the division below cannot produce infinite or NaN bounds.
        If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
            dpi = 1.0F
        End If

        SetLocalLayoutBoundsInternal(New SKRect(
            splitterRectPx.Left / dpi,
            splitterRectPx.Top / dpi,
            splitterRectPx.Right / dpi,
            splitterRectPx.Bottom / dpi))
    End Sub

    Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
    End Function

    Private Function IMASLayoutParticipant_GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return Me.GetPreferredLayoutSize(context)
    End Function

    Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
    End Function

    Private Function IMASLayoutParticipant_GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return Me.GetMinLayoutSize(context)
    End Function

    Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult
        Dim normalizedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim desiredSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveFileExplorerSplitterDesiredSize(normalizedContext.AvailableSize)
        Dim minimumSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveFileExplorerSplitterMinimumSize()

        ' The maximum width is the grip token and the height is unbounded, so the splitter can
        ' stretch vertically but not widen.
        Return DRAVOLIOSizeResolver.FromMeasured(
                desiredSize,
                minimumSize,
                New SKSize(ZenleNor.Values.FileBrowserTokens.ExplorerSplitterGripWidth, Single.PositiveInfinity),
                DRAVOLIOSize.Normalize(intent),
                normalizedContext,
                False,
                True,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateFileExplorerSplitterHitOverflowInset(desiredSize, normalizedContext.Density),
                False)
    End Function

    Private Function IMASIntrinsicSizeContract_MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Return Me.MeasureIntrinsicSize(context, intent)
    End Function

    Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' A missing context measures against unbounded space with default density and a scale of
        ' 1.
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    Private Shared Function NormalizeLayoutScale(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
        Return Math.Max(0.62F, Math.Min(1.22F, value))
    End Function

    Private Sub UpdateSplitterCursor()
        ' The resize cursor is shown only while the controller reports hover or an active drag.
        DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(_controller IsNot Nothing AndAlso (_controller.IsHover OrElse _controller.IsDragging))
    End Sub

    Private Shared Sub ResetSplitterCursor()
        DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(False)
    End Sub

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return False
    End Function

    Protected Overrides Function HitTest(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint) As Boolean
        If Not Me.Enabled Then Return False
        ' A disabled splitter ignores every hit, so it receives no mouse events that depend on hit
        ' testing.
        Return _controller.HitTest(_splitterRectPx, ptPx, If(ctx Is Nothing, 1.0F, ctx.Dpi))
    End Function

    Protected Overrides Sub OnMouseMove(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint)
        If ctx Is Nothing OrElse Not Me.Enabled Then Return

        Dim changed As Boolean
        ' During a drag, movement is measured against the usable rectangle, so the split can move
        ' beyond the grip's own bounds.
        If _controller.IsDragging Then
            changed = _controller.UpdateDrag(_usableRectPx, PixelSnap.SafeDpi(ctx.Dpi), ptPx, _layoutScale)
        Else
            changed = _controller.UpdateHover(_splitterRectPx, ptPx, PixelSnap.SafeDpi(ctx.Dpi))
        End If

        UpdateSplitterCursor()

        If changed Then InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
        If ctx Is Nothing OrElse Not Me.Enabled Then Return False
        ' Only button code 1048576 is handled; any other button returns False, so the event stays
        ' unconsumed.
        If button <> 1048576 Then Return False

        If _controller.BeginDrag(_splitterRectPx, ptPx, PixelSnap.SafeDpi(ctx.Dpi)) Then
            UpdateSplitterCursor()
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    Protected Overrides Function OnMouseUp(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
        If ctx Is Nothing OrElse Not Me.Enabled Then Return False
        If button <> 1048576 Then Return False

        If _controller.EndDrag(_splitterRectPx, ptPx, PixelSnap.SafeDpi(ctx.Dpi)) Then
            UpdateSplitterCursor()
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    Protected Overrides Sub OnMouseLeave(ByVal ctx As JalriRexContext)
        ' Leaving during a drag is ignored, so the drag continues when the pointer moves past the
        ' narrow grip.
        If _controller.IsDragging Then Return
        If _controller.IsHover Then
            _controller.ResetInteraction()
            ResetSplitterCursor()
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Sub OnMouseCancel(ByVal ctx As JalriRexContext)
        ' A cancel and a host focus loss both abort any hover or drag and restore the normal
        ' cursor, so no drag is left running.
        _controller.CancelInteraction()
        ResetSplitterCursor()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ByVal ctx As JalriRexContext)
        _controller.CancelInteraction()
        ResetSplitterCursor()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub Render(ByVal canvas As SkiaSharp.SKCanvas, ByVal ctx As JalriRexContext, ByVal pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        ' The controller draws from the usable rectangle and the stored center X, not from
        ' pixelBounds.
        _controller.Draw(canvas, ctx, PixelSnap.SafeDpi(ctx.Dpi), _usableRectPx, _splitterCenterXPx)
    End Sub

    ''' <summary>
    ''' Fluent size setters return the same instance, so they can be chained during construction.
    ''' </summary>
    Friend Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOFileExplorerSplitterControl
        SetSize(sizeIntent)
        Return Me
    End Function

    Friend Function WithDefaultSize() As DRAVOLIOFileExplorerSplitterControl
        SetSize(DRAVOLIOSize.Default)
        Return Me
    End Function

    Friend Function WithCompactSize() As DRAVOLIOFileExplorerSplitterControl
        SetSize(DRAVOLIOSize.Compact)
        Return Me
    End Function

    Friend Function WithLargeSize() As DRAVOLIOFileExplorerSplitterControl
        SetSize(DRAVOLIOSize.Large)
        Return Me
    End Function

    Friend Function WithFillWidthSize() As DRAVOLIOFileExplorerSplitterControl
        SetSize(DRAVOLIOSize.FillWidth)
        Return Me
    End Function

    Friend Function WithHugContentSize() As DRAVOLIOFileExplorerSplitterControl
        SetSize(DRAVOLIOSize.HugContent)
        Return Me
    End Function

End Class

End Namespace
