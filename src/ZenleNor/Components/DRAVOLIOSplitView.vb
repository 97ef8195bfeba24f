' Draws a three-pane split surface with a header, a body and a footer, and lets the user resize
' the two side panes by dragging their dividers or pressing the arrow keys. Pane widths are stored
' as fractions of the body width. Every change to them is clamped and balanced by the policy
' helpers, then follows the same sequence: layout refresh, redraw and change notification. Render
' caches the body rectangle and the metric DPI, and hit testing rebuilds pane geometry from that
' cache, so pointer input finds no divider until at least one paint has happened. A drag takes a
' snapshot of ratios, collapse flags, body width and direction when the button goes down, and each
' move recomputes the ratios from that snapshot. Intrinsic size comes from fixed tokens and does
' not depend on the pane texts.
Option Strict On
Option Explicit On
Option Infer Off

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
''' First-class DRAVOLIO split-view foundation between Layer and Panel.
'''
''' Responsibility boundary:
''' - This class owns visual shell, pane regions, collapse state, sizing intent,
'''   splitter geometry, keyboard/pointer interaction, events, and readiness.
''' - It does not own Panel docking, Stack/Grid layout, Navigation routing,
'''   View materialization, content factories, persistence, MDI, file-manager,
'''   docking engines, or routing/caching stacks.
'''
''' The component is intentionally ratio-primary so the public API can begin with
''' already-fractioned pane widths and later graduate into a pixel-aware layout
''' contract guarded by DRAVOLIOSplitViewReadinessManifest.
''' </summary>
Public NotInheritable Class DRAVOLIOSplitView
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' Identifies a divider for hover and drag state; None means no divider is hovered or being
    ''' dragged.
    ''' </summary>
    Private Enum SplitDividerSide
        None = 0
        Left = 1
        Right = 2
    End Enum

    ''' <summary>
    ''' Pane and divider rectangles for one layout pass. In left-to-right mode they sit in the order
    ''' LeftPane, LeftDivider, ContentPane, RightDivider, RightPane; right-to-left mode mirrors that
    ''' order.
    ''' </summary>
    Private Structure SplitViewGeometry
        Friend LeftPane As SKRect
        Friend LeftDivider As SKRect
        Friend ContentPane As SKRect
        Friend RightDivider As SKRect
        Friend RightPane As SKRect
    End Structure

    ''' <summary>
    ''' Resolved once per type when the class is first used; the resolver throws if the type has no
    ''' registered contract, so the failure surfaces then rather than on each paint.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSplitView))

    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
    ''' <summary>
    ''' Defaults here match the fallback strings the setters pass to normalization, so a fresh
    ''' instance and one reset with empty input show the same text.
    ''' </summary>
    Private _title As String = "Split view"
    Private _leftPaneTitle As String = "Navigation"
    Private _contentPaneTitle As String = "Content"
    Private _rightPaneTitle As String = "Details"
    Private _leftPaneText As String = "Use this pane for filters, sections, or navigation context."
    Private _contentPaneText As String = "Primary workspace content belongs here."
    Private _rightPaneText As String = "Use this pane for preview, properties, or supporting detail."
    ''' <summary>
    ''' Ratios are fractions of the body width, not pixels; BuildGeometry multiplies them by the
    ''' current body width on every layout.
    ''' </summary>
    Private _leftPaneRatio As Single = SplitViewTokens.DefaultLeftRatio
    Private _rightPaneRatio As Single = SplitViewTokens.DefaultRightRatio
    ''' <summary>
    ''' A collapsed side pane is drawn as a fixed-width strip, whatever its ratio; the ratio is kept
    ''' so expanding restores the previous width.
    ''' </summary>
    Private _leftPaneCollapsed As Boolean
    Private _rightPaneCollapsed As Boolean
    ''' <summary>
    ''' The following rectangles are cached by the last Render, in pixels. Input handlers read the
    ''' body rectangle, so they see geometry only as fresh as the last paint.
    ''' </summary>
    Private _contentRect As SKRect = SKRect.Empty
    Private _bodyRect As SKRect = SKRect.Empty
    Private _leftDividerRect As SKRect = SKRect.Empty
    Private _rightDividerRect As SKRect = SKRect.Empty
    ''' <summary>
    ''' Hover and active are separate: hover drives the highlight and cursor when idle, while active
    ''' marks the divider that owns an ongoing drag.
    ''' </summary>
    Private _hoverDivider As SplitDividerSide = SplitDividerSide.None
    Private _activeDivider As SplitDividerSide = SplitDividerSide.None
    ''' <summary>
    ''' Drag snapshot fields, captured by BeginDividerDrag. Each move computes ratios from these
    ''' start values, so rounding does not pile up over many move events.
    ''' </summary>
    Private _dragStartPointerXPx As Single
    Private _dragStartLeftRatio As Single
    Private _dragStartRightRatio As Single
    Private _dragStartLeftCollapsed As Boolean
    Private _dragStartRightCollapsed As Boolean
    ''' <summary>
    ''' Starts at 1 rather than 0 so the drag delta division can never divide by zero.
    ''' </summary>
    Private _dragStartBodyWidthPx As Single = 1.0F
    Private _dragStartIsRtl As Boolean
    ''' <summary>
    ''' Holds the metric DPI of the last paint; hit testing reuses it so the divider positions it
    ''' computes match the ones that were drawn.
    ''' </summary>
    Private _lastDpi As Single = 1.0F

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets the field through the initializer instead of the Title property, so creation causes no
    ''' layout request and raises no SplitViewChanged.
    ''' </summary>
    Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOSplitView
        Return New DRAVOLIOSplitView With {
            ._title = DRAVOLIOSplitViewPolicy.NormalizeTitle(title)
        }
    End Function

#Region "Split View Public API"

    ''' <summary>
    ''' Raised after any visible or layout state change, including each pointer move that changes a
    ''' ratio during a drag, so handlers may run many times per drag.
    ''' </summary>
    Public Event SplitViewChanged As EventHandler

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' Normalization happens before the comparison, so setting a value that normalizes to
            ' the current title causes no refresh and no event.
            Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizeTitle(value)

            If Not String.Equals(_title, normalized, StringComparison.Ordinal) Then
                _title = normalized
                ' The title change requests a layout refresh as well as a redraw; the pane title
                ' and text setters below only redraw.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSplitView.Title")
                InvalidateVisual()
                RaiseSplitViewChangedSafe()
            End If
        End Set
    End Property

    Public Property LeftPaneTitle As String
        Get
            Return _leftPaneTitle
        End Get
        Set(value As String)
            ' The second argument is the fallback that normalization uses, and it matches the
            ' field's initial value.
            Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizePaneTitle(value, "Navigation")

            If Not String.Equals(_leftPaneTitle, normalized, StringComparison.Ordinal) Then
                _leftPaneTitle = normalized
                InvalidateVisual()
                RaiseSplitViewChangedSafe()
            End If
        End Set
    End Property

    Public Property ContentPaneTitle As String
        Get
            Return _contentPaneTitle
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizePaneTitle(value, "Content")

            If Not String.Equals(_contentPaneTitle, normalized, StringComparison.Ordinal) Then
                _contentPaneTitle = normalized
                InvalidateVisual()
                RaiseSplitViewChangedSafe()
            End If
        End Set
    End Property

    Public Property RightPaneTitle As String
        Get
            Return _rightPaneTitle
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizePaneTitle(value, "Details")

            If Not String.Equals(_rightPaneTitle, normalized, StringComparison.Ordinal) Then
                _rightPaneTitle = normalized
                InvalidateVisual()
                RaiseSplitViewChangedSafe()
            End If
        End Set
    End Property

    Public Property LeftPaneText As String
        Get
            Return _leftPaneText
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizePaneText(
                value,
                "Use this pane for filters, sections, or navigation context.")

            If Not String.Equals(_leftPaneText, normalized, StringComparison.Ordinal) Then
                _leftPaneText = normalized
                InvalidateVisual()
                RaiseSplitViewChangedSafe()
            End If
        End Set
    End Property

    Public Property ContentPaneText As String
        Get
            Return _contentPaneText
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizePaneText(
                value,
                "Primary workspace content belongs here.")

            If Not String.Equals(_contentPaneText, normalized, StringComparison.Ordinal) Then
                _contentPaneText = normalized
                InvalidateVisual()
                RaiseSplitViewChangedSafe()
            End If
        End Set
    End Property

    Public Property RightPaneText As String
        Get
            Return _rightPaneText
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizePaneText(
                value,
                "Use this pane for preview, properties, or supporting detail.")

            If Not String.Equals(_rightPaneText, normalized, StringComparison.Ordinal) Then
                _rightPaneText = normalized
                InvalidateVisual()
                RaiseSplitViewChangedSafe()
            End If
        End Set
    End Property

    Public Property LeftPaneRatio As Single
        Get
            Return _leftPaneRatio
        End Get
        Set(value As Single)
            ' The old pair is captured because NormalizeSideRatios can adjust both ratios; a
            ' change to either one counts as a change.
            Dim oldLeft As Single = _leftPaneRatio
            Dim oldRight As Single = _rightPaneRatio
            _leftPaneRatio = DRAVOLIOSplitViewPolicy.ClampRatio(value)
            ' Clamps the new left ratio, then lets the policy rebalance the pair ByRef. For
            ' example, a request that leaves too little room for content can also lower the right
            ' ratio.
            DRAVOLIOSplitViewPolicy.NormalizeSideRatios(_leftPaneRatio, _rightPaneRatio)

            ' The 0.001 tolerance stops float noise from firing events. Only a real change expands
            ' the left pane, so assigning the current ratio leaves a collapsed pane collapsed.
            If Not (Math.Abs(oldLeft - _leftPaneRatio) < 0.001F) OrElse Not (Math.Abs(oldRight - _rightPaneRatio) < 0.001F) Then
                _leftPaneCollapsed = False
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSplitView.LeftPaneRatio")
                InvalidateVisual()
                RaiseSplitViewChangedSafe()
            End If
        End Set
    End Property

    Public Property RightPaneRatio As Single
        Get
            Return _rightPaneRatio
        End Get
        Set(value As Single)
            Dim oldLeft As Single = _leftPaneRatio
            Dim oldRight As Single = _rightPaneRatio
            ' Mirrors LeftPaneRatio: clamp this side, rebalance both sides, and expand the right
            ' pane only when something actually changed.
            _rightPaneRatio = DRAVOLIOSplitViewPolicy.ClampRatio(value)
            DRAVOLIOSplitViewPolicy.NormalizeSideRatios(_leftPaneRatio, _rightPaneRatio)

            If Not (Math.Abs(oldLeft - _leftPaneRatio) < 0.001F) OrElse Not (Math.Abs(oldRight - _rightPaneRatio) < 0.001F) Then
                _rightPaneCollapsed = False
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSplitView.RightPaneRatio")
                InvalidateVisual()
                RaiseSplitViewChangedSafe()
            End If
        End Set
    End Property

    Public Property IsLeftPaneCollapsed As Boolean
        Get
            Return _leftPaneCollapsed
        End Get
        Set(value As Boolean)
            ' No-op when the flag is unchanged, so repeated collapse calls raise no duplicate
            ' events. The ratio is untouched, so expanding restores the earlier width.
            If _leftPaneCollapsed <> value Then
                _leftPaneCollapsed = value
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSplitView.IsLeftPaneCollapsed")
                InvalidateVisual()
                RaiseSplitViewChangedSafe()
            End If
        End Set
    End Property

    Public Property IsRightPaneCollapsed As Boolean
        Get
            Return _rightPaneCollapsed
        End Get
        Set(value As Boolean)
            If _rightPaneCollapsed <> value Then
                _rightPaneCollapsed = value
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSplitView.IsRightPaneCollapsed")
                InvalidateVisual()
                RaiseSplitViewChangedSafe()
            End If
        End Set
    End Property

    Public ReadOnly Property SummaryText As String
        Get
            ' Built from the current collapse flags and ratios on every read; the header pill
            ' reads it on each paint.
            Return DRAVOLIOSplitViewPolicy.BuildSummary(
                _leftPaneCollapsed,
                _rightPaneCollapsed,
                _leftPaneRatio,
                _rightPaneRatio)
        End Get
    End Property

    ''' <summary>
    ''' Each assignment goes through its property setter, so up to three SplitViewChanged events can
    ''' fire, one per text that actually changes.
    ''' </summary>
    Public Function SetPaneTexts(leftText As String,
                                 contentText As String,
                                 rightText As String) As DRAVOLIOSplitView
        LeftPaneText = leftText
        ContentPaneText = contentText
        RightPaneText = rightText
        Return Me
    End Function

    Public Function CollapseLeft(Optional collapsed As Boolean = True) As DRAVOLIOSplitView
        IsLeftPaneCollapsed = collapsed
        Return Me
    End Function

    Public Function CollapseRight(Optional collapsed As Boolean = True) As DRAVOLIOSplitView
        IsRightPaneCollapsed = collapsed
        Return Me
    End Function

    ''' <summary>
    ''' May raise up to two events, one per pane that was collapsed.
    ''' </summary>
    Public Function ExpandAll() As DRAVOLIOSplitView
        IsLeftPaneCollapsed = False
        IsRightPaneCollapsed = False
        Return Me
    End Function

    Public Function WithTitle(value As String) As DRAVOLIOSplitView
        Title = value
        Return Me
    End Function

    ''' <summary>
    ''' Fluent wrapper; the stored size intent is later read by measurement and by the layout plan
    ''' in Render.
    ''' </summary>
    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOSplitView
        SetSize(sizeIntent)
        Return Me
    End Function

#End Region

#Region "Intrinsic Size"

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Preferred and minimum sizes come from the same measurement, so they are always
        ' consistent with each other.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' A missing layout context falls back to the metrics' default size context, so measurement
    ''' still works outside a layout pass.
    ''' </summary>
    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext,
                                         intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim ctx As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)

        ' The desired, minimum and maximum sizes are fixed tokens, and the maximum height is
        ' unbounded; pane texts and ratios do not affect measurement. Padding is applied on all
        ' four sides.
        Return DRAVOLIOSizeResolver.FromMeasured(
            New SKSize(SplitViewTokens.PreferredWidthDip, SplitViewTokens.PreferredHeightDip),
            New SKSize(SplitViewTokens.MinWidthDip, SplitViewTokens.MinHeightDip),
            New SKSize(SplitViewTokens.MaxWidthDip, Single.PositiveInfinity),
            intent,
            ctx,
            True,
            True,
            New DRAVOLIOLayoutInset(SplitViewTokens.PaddingDip, SplitViewTokens.PaddingDip, SplitViewTokens.PaddingDip, SplitViewTokens.PaddingDip),
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

#End Region

    Protected Overrides Sub Render(canvas As SKCanvas,
                                   ctx As JalriRexContext,
                                   pixelBounds As SKRect)
        ' Skips painting entirely when there is no canvas or context, or when the area is one
        ' pixel or less in either direction.
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        ' Stored first as a fallback; it is overwritten a few steps later by the plan's metric
        ' DPI, which is the value hit testing must use.
        _lastDpi = dpi

        ' Snapping the outer bounds to whole device pixels keeps the card edges crisp; the snapped
        ' size can still collapse to one pixel or less, hence the second check.
        Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

        Dim plan As DRAVOLIOSplitViewLayoutPlan = DRAVOLIOSplitViewLayoutPlan.Create(
            ctx,
            bounds,
            SizeIntent)

        Dim metricDpi As Single = plan.MetricDpi
        ' The metric DPI scales all dip tokens in the header, panes and footer, while the raw DPI
        ' is used only for snapping and the card surface.
        _lastDpi = metricDpi

        _primitives.DrawCardSurface(
            canvas,
            ctx,
            bounds,
            dpi,
            _contract,
            DRAVOLIOCardVisualStyle.Secondary)

        ' Inset does not clamp, so heavy padding can produce a negative or zero size; the next
        ' check catches that before any child drawing.
        _contentRect = PixelSnap.SnapRect(Inset(bounds, plan.PaddingPx), dpi)

        If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

        ' Direction is resolved once per paint and passed down, so the header, panes and footer
        ' all use the same direction.
        Dim isRtl As Boolean = DRAVOLIOSplitViewPolicy.ResolveRightToLeft()
        Dim accent As SKColor = DRAVOLIOSplitViewPolicy.ResolveAccentColor(ctx)

        ' Header and footer take fixed-height bands of the content rectangle; DrawPanes derives
        ' the body from the space between them.
        DrawHeader(canvas, ctx, _contentRect, metricDpi, isRtl)
        DrawPanes(canvas, ctx, _contentRect, metricDpi, accent, isRtl)
        DrawFooter(canvas, ctx, _contentRect, metricDpi, isRtl)
    End Sub

    Private Sub DrawHeader(canvas As SKCanvas,
                           ctx As JalriRexContext,
                           content As SKRect,
                           dpi As Single,
                           isRtl As Boolean)
        Dim headerRect As SKRect = New SKRect(
            content.Left,
            content.Top,
            content.Right,
            content.Top + (SplitViewTokens.HeaderHeightDip * dpi))

        ' The summary pill is capped both in absolute size and as a share of the header. Example:
        ' a 600 px header at DPI 1 gives min(320, 264) = 264 px.
        Dim pillWidth As Single = Math.Min(320.0F * dpi, headerRect.Width * 0.44F)

        ' In right-to-left mode the pill moves to the left edge and the title takes the remaining
        ' space on the right.
        Dim titleRect As SKRect = If(isRtl,
            New SKRect(headerRect.Left + pillWidth, headerRect.Top, headerRect.Right, headerRect.Bottom),
            New SKRect(headerRect.Left, headerRect.Top, headerRect.Right - pillWidth, headerRect.Bottom))

        Dim pillRect As SKRect = If(isRtl,
            New SKRect(headerRect.Left, headerRect.Top, headerRect.Left + pillWidth, headerRect.Bottom),
            New SKRect(headerRect.Right - pillWidth, headerRect.Top, headerRect.Right, headerRect.Bottom))

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            _title,
            titleRect,
            dpi,
            DRAVOLIOTextStyle.Title,
            DRAVOLIOSplitViewPolicy.ResolvePrimaryTextColor(ctx),
            If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            SummaryText,
            pillRect,
            dpi,
            DRAVOLIOTextStyle.Micro,
            DRAVOLIOSplitViewPolicy.ResolveMutedTextColor(ctx),
            If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right),
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)
    End Sub

    Private Sub DrawPanes(canvas As SKCanvas,
                          ctx As JalriRexContext,
                          content As SKRect,
                          dpi As Single,
                          accent As SKColor,
                          isRtl As Boolean)
        ' The body sits 12 dip below the header and 12 dip above the footer. A very short control
        ' can make bodyTop exceed bodyBottom, and the size check then skips all pane drawing.
        Dim bodyTop As Single = content.Top + (SplitViewTokens.HeaderHeightDip * dpi) + (12.0F * dpi)
        Dim bodyBottom As Single = content.Bottom - (SplitViewTokens.FooterHeightDip * dpi) - (12.0F * dpi)
        ' Cached for hit testing and drag math; input before the first successful paint sees an
        ' empty body and finds no divider.
        _bodyRect = PixelSnap.SnapRect(New SKRect(content.Left, bodyTop, content.Right, bodyBottom), dpi)

        If _bodyRect.Width <= 1.0F OrElse _bodyRect.Height <= 1.0F Then Return

        ' The translucent body fill is painted before its outline, so the stroke stays visible on
        ' top.
        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = accent.WithAlpha(SplitViewTokens.SurfaceFillAlpha)
        }
            canvas.DrawRoundRect(_bodyRect, 18.0F * dpi, 18.0F * dpi, fill)
        End Using

        Using stroke As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, dpi),
            .Color = accent.WithAlpha(SplitViewTokens.SurfaceStrokeAlpha)
        }
            canvas.DrawRoundRect(_bodyRect, 18.0F * dpi, 18.0F * dpi, stroke)
        End Using

        ' Geometry is rebuilt from the current ratios and collapse flags on every paint, and the
        ' divider rectangles are cached from this same result.
        Dim geometry As SplitViewGeometry = BuildGeometry(_bodyRect, dpi, isRtl)
        _leftDividerRect = geometry.LeftDivider
        _rightDividerRect = geometry.RightDivider

        ' Panes and dividers alternate in draw order, so each divider is painted over the panes
        ' drawn before it. The content pane is always passed as not collapsed.
        DrawPane(
            canvas,
            ctx,
            geometry.LeftPane,
            _leftPaneTitle,
            _leftPaneText,
            _leftPaneCollapsed,
            dpi,
            accent,
            isRtl,
            "L")

        DrawDivider(canvas, geometry.LeftDivider, dpi, accent, SplitDividerSide.Left)

        DrawPane(
            canvas,
            ctx,
            geometry.ContentPane,
            _contentPaneTitle,
            _contentPaneText,
            False,
            dpi,
            accent,
            isRtl,
            "C")

        DrawDivider(canvas, geometry.RightDivider, dpi, accent, SplitDividerSide.Right)

        DrawPane(
            canvas,
            ctx,
            geometry.RightPane,
            _rightPaneTitle,
            _rightPaneText,
            _rightPaneCollapsed,
            dpi,
            accent,
            isRtl,
            "R")
    End Sub

    Private Sub DrawPane(canvas As SKCanvas,
                         ctx As JalriRexContext,
                         rect As SKRect,
                         title As String,
                         text As String,
                         collapsed As Boolean,
                         dpi As Single,
                         accent As SKColor,
                         isRtl As Boolean,
                         glyph As String)
        If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

        ' Snapped again because BuildGeometry output may be scaled and offset. This keeps fill and
        ' stroke on whole pixels.
        Dim snapped As SKRect = PixelSnap.SnapRect(rect, dpi)

        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = accent.WithAlpha(If(collapsed, CByte(34), SplitViewTokens.PaneFillAlpha))
        }
            canvas.DrawRoundRect(snapped, SplitViewTokens.PaneRadiusDip * dpi, SplitViewTokens.PaneRadiusDip * dpi, fill)
        End Using

        Using stroke As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, dpi),
            .Color = accent.WithAlpha(SplitViewTokens.PaneStrokeAlpha)
        }
            canvas.DrawRoundRect(snapped, SplitViewTokens.PaneRadiusDip * dpi, SplitViewTokens.PaneRadiusDip * dpi, stroke)
        End Using

        Dim padding As Single = SplitViewTokens.PanePaddingDip * dpi
        ' Pane padding can consume a narrow pane entirely; then only the pane frame is drawn.
        Dim inner As SKRect = Inset(snapped, padding)
        If inner.Width <= 1.0F OrElse inner.Height <= 1.0F Then Return

        Dim textAlign As TypographyTextPrimitives.TextAlign =
            If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)

        ' Compact mode applies when the pane is collapsed or simply narrow (under 90 dip). That
        ' way a pane squeezed by scaling shows a centered glyph and title instead of clipped body
        ' text.
        If collapsed OrElse inner.Width < (90.0F * dpi) Then
            ' The chip is at most ChipHeightDip tall but is cut short by the inner bottom on short
            ' panes.
            Dim collapsedGlyphRect As New SKRect(
                inner.Left,
                inner.Top,
                inner.Right,
                Math.Min(inner.Bottom, inner.Top + (SplitViewTokens.ChipHeightDip * dpi)))

            Using glyphFill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(SplitViewTokens.ChipFillAlpha)
            }
                ' A radius far larger than the rectangle gives the chip fully rounded ends.
                canvas.DrawRoundRect(collapsedGlyphRect, 999.0F, 999.0F, glyphFill)
            End Using

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                glyph,
                collapsedGlyphRect,
                dpi,
                DRAVOLIOTextStyle.Label,
                DRAVOLIOSplitViewPolicy.ResolvePrimaryTextColor(ctx),
                TypographyTextPrimitives.TextAlign.Center,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            ' The title band starts 8 dip below the chip and ends 34 dip below the chip's bottom,
            ' clamped to the inner area.
            Dim collapsedTitleRect As New SKRect(
                inner.Left,
                collapsedGlyphRect.Bottom + (8.0F * dpi),
                inner.Right,
                Math.Min(inner.Bottom, collapsedGlyphRect.Bottom + (34.0F * dpi)))

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                title,
                collapsedTitleRect,
                dpi,
                DRAVOLIOTextStyle.Label,
                DRAVOLIOSplitViewPolicy.ResolveMutedTextColor(ctx),
                TypographyTextPrimitives.TextAlign.Center,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            ' Compact panes stop here, so content hints are drawn only in the full layout.
            Return
        End If

        Dim titleRect As New SKRect(
            inner.Left,
            inner.Top,
            inner.Right,
            inner.Top + (30.0F * dpi))

        Dim textRect As New SKRect(
            inner.Left,
            titleRect.Bottom + (6.0F * dpi),
            inner.Right,
            titleRect.Bottom + (32.0F * dpi))

        Dim stateRect As New SKRect(
            inner.Left,
            textRect.Bottom + (8.0F * dpi),
            inner.Right,
            textRect.Bottom + (30.0F * dpi))

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            title,
            titleRect,
            dpi,
            DRAVOLIOTextStyle.Section,
            DRAVOLIOSplitViewPolicy.ResolvePrimaryTextColor(ctx),
            textAlign,
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            text,
            textRect,
            dpi,
            DRAVOLIOTextStyle.Label,
            DRAVOLIOSplitViewPolicy.ResolveMutedTextColor(ctx),
            textAlign,
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            "Resizable surface",
            stateRect,
            dpi,
            DRAVOLIOTextStyle.Label,
            DRAVOLIOSplitViewPolicy.ResolveMutedTextColor(ctx).WithAlpha(150),
            textAlign,
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)

        ' Hints take the snapped pane rectangle rather than the padded one, so they apply their
        ' own 14 dip margins.
        DrawPaneContentHints(canvas, snapped, dpi, accent)
    End Sub

    Private Sub DrawDivider(canvas As SKCanvas,
                            rect As SKRect,
                            dpi As Single,
                            accent As SKColor,
                            side As SplitDividerSide)
        If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

        ' The grip's visual width comes from its own token, separate from the wider hit width used
        ' to build the divider rectangle.
        Dim gripWidth As Single = SplitViewTokens.DividerVisualWidthDip * dpi
        Dim x As Single = rect.MidX

        ' The track is about 2 device pixels wide at DPI 1, centered on the divider, and inset 16
        ' dip from its top and bottom.
        Dim lineRect As New SKRect(
            x - Math.Max(1.0F, dpi),
            rect.Top + (16.0F * dpi),
            x + Math.Max(1.0F, dpi),
            rect.Bottom - (16.0F * dpi))

        Using line As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = accent.WithAlpha(SplitViewTokens.DividerTrackAlpha)
        }
            canvas.DrawRoundRect(lineRect, 999.0F, 999.0F, line)
        End Using

        ' The grip spans 38% of the divider height each way from the middle, capped at 120 dip
        ' each way. Example: a 400 px divider at DPI 1 gives a 304 px grip.
        Dim gripRect As New SKRect(
            x - (gripWidth * 0.5F),
            rect.MidY - Math.Min(rect.Height * 0.38F, 120.0F * dpi),
            x + (gripWidth * 0.5F),
            rect.MidY + Math.Min(rect.Height * 0.38F, 120.0F * dpi))

        ' Precedence is active over hover over default, because the active check runs last.
        Dim alpha As Byte = SplitViewTokens.DividerAlpha
        If _hoverDivider = side Then alpha = SplitViewTokens.DividerHoverAlpha
        If _activeDivider = side Then alpha = SplitViewTokens.DividerActiveAlpha

        Using grip As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = accent.WithAlpha(alpha)
        }
            canvas.DrawRoundRect(gripRect, 999.0F, 999.0F, grip)
        End Using
    End Sub

    Private Sub DrawFooter(canvas As SKCanvas,
                           ctx As JalriRexContext,
                           content As SKRect,
                           dpi As Single,
                           isRtl As Boolean)
        Dim footerRect As SKRect = PixelSnap.SnapRect(
            New SKRect(
                content.Left,
                content.Bottom - (SplitViewTokens.FooterHeightDip * dpi),
                content.Right,
                content.Bottom),
            dpi)

        ' Resolved here again rather than passed in, so the footer always uses the context's
        ' accent color.
        Dim accent As SKColor = DRAVOLIOSplitViewPolicy.ResolveAccentColor(ctx)

        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = accent.WithAlpha(SplitViewTokens.FooterFillAlpha)
        }
            canvas.DrawRoundRect(footerRect, 12.0F * dpi, 12.0F * dpi, fill)
        End Using

        Using stroke As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, dpi),
            .Color = accent.WithAlpha(SplitViewTokens.FooterStrokeAlpha)
        }
            canvas.DrawRoundRect(footerRect, 12.0F * dpi, 12.0F * dpi, stroke)
        End Using

        ' Text is inset 10 dip horizontally inside the footer band; its full height is kept for
        ' vertical centering.
        Dim inner As New SKRect(
            footerRect.Left + (10.0F * dpi),
            footerRect.Top,
            footerRect.Right - (10.0F * dpi),
            footerRect.Bottom)

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            "Visual split surface only — content hosting, routing, persistence, and dock engines stay outside.",
            inner,
            dpi,
            DRAVOLIOTextStyle.Label,
            DRAVOLIOSplitViewPolicy.ResolveMutedTextColor(ctx).WithAlpha(SplitViewTokens.FooterTextAlpha),
            If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)
    End Sub

    Private Sub DrawPaneContentHints(canvas As SKCanvas,
                                     rect As SKRect,
                                     dpi As Single,
                                     accent As SKColor)
        ' Hints are drawn only in panes at least 120 by 118 dip, and only when their baseline
        ' stays more than 84 dip below the pane top, which leaves room above them for the text
        ' bands.
        If rect.Width < (120.0F * dpi) OrElse rect.Height < (118.0F * dpi) Then Return

        Dim left As Single = rect.Left + (14.0F * dpi)
        Dim right As Single = rect.Right - (14.0F * dpi)
        Dim bottom As Single = rect.Bottom - (46.0F * dpi)

        If bottom <= rect.Top + (84.0F * dpi) Then Return

        ' Example: a 300 px wide pane at DPI 1 gives width 272, a first bar of min(168.6, 170) =
        ' 168.6 px and a second bar of min(119.7, 128) = 119.7 px.
        Dim width As Single = right - left
        Dim line1 As New SKRect(
            left,
            bottom,
            left + Math.Min(width * 0.62F, 170.0F * dpi),
            bottom + (9.0F * dpi))

        Dim line2 As New SKRect(
            left,
            line1.Bottom + (8.0F * dpi),
            left + Math.Min(width * 0.44F, 128.0F * dpi),
            line1.Bottom + (17.0F * dpi))

        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = accent.WithAlpha(28)
        }
            canvas.DrawRoundRect(line1, 999.0F, 999.0F, fill)
        End Using

        Using fill As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = accent.WithAlpha(CByte(18))
        }
            canvas.DrawRoundRect(line2, 999.0F, 999.0F, fill)
        End Using
    End Sub

    Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
        ' While dragging, moves only update ratios and the cursor. Hover is not recomputed, so the
        ' highlight stays on the dragged divider even if the pointer slides off it.
        If _activeDivider <> SplitDividerSide.None Then
            UpdateActiveDividerFromPoint(ptPx)
            UpdateDividerCursor()
            Return
        End If

        Dim newHover As SplitDividerSide = HitTestDivider(ptPx)
        ' Repaints only when the hovered divider changes, not on every move.
        If newHover <> _hoverDivider Then
            _hoverDivider = newHover
            UpdateDividerCursor()
            InvalidateVisual()
        End If
    End Sub

    Protected Overrides Function OnMouseDown(ctx As JalriRexContext,
                                              ptPx As SKPoint,
                                              button As Integer) As Boolean
        ' Non-left buttons and presses away from a divider return False, so the host can route
        ' them elsewhere.
        If button <> MouseButtons.Left Then Return False

        Dim side As SplitDividerSide = HitTestDivider(ptPx)
        If side = SplitDividerSide.None Then Return False

        BeginDividerDrag(side, ptPx)
        UpdateDividerCursor()
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ctx As JalriRexContext,
                                            ptPx As SKPoint,
                                            button As Integer) As Boolean
        If button <> MouseButtons.Left Then Return False

        ' Captured before EndDividerDrag clears the active divider, so the return value reports
        ' whether this release actually ended a drag.
        Dim wasDragging As Boolean = _activeDivider <> SplitDividerSide.None

        EndDividerDrag()
        ' Hover is recomputed at the release point so the highlight and cursor are correct without
        ' waiting for another move.
        _hoverDivider = HitTestDivider(ptPx)
        UpdateDividerCursor()
        InvalidateVisual()

        Return wasDragging
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
        ' Leaving the bounds during a drag does not end it. The resize cursor is kept and moves
        ' continue until the button is released.
        If _activeDivider <> SplitDividerSide.None Then
            UpdateDividerCursor()
            Return
        End If

        _hoverDivider = SplitDividerSide.None
        ResetDividerCursor()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Cancel and focus loss both abandon the drag and clear hover and cursor. Ratios keep whatever
    ''' the last move applied and are not restored to the drag start.
    ''' </summary>
    Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
        EndDividerDrag()
        _hoverDivider = SplitDividerSide.None
        ResetDividerCursor()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
        EndDividerDrag()
        _hoverDivider = SplitDividerSide.None
        ResetDividerCursor()
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As JalriRexContext,
                                            keyCode As Keys) As Boolean
        ' Escape ends an active drag but leaves the current ratios in place; without an active
        ' drag it is not handled.
        If keyCode = Keys.Escape AndAlso _activeDivider <> SplitDividerSide.None Then
            EndDividerDrag()
            _hoverDivider = SplitDividerSide.None
            ResetDividerCursor()
            InvalidateVisual()
            Return True
        End If

        ' Both dividers move in the arrow's direction. In left-to-right mode, Left shrinks the
        ' left pane by 0.02 and grows the right pane by the same amount; right-to-left mode flips
        ' the signs because the panes are mirrored.
        If keyCode = Keys.Left Then
            AdjustKeyboardRatio(If(DRAVOLIOSplitViewPolicy.ResolveRightToLeft(), 0.02F, -0.02F))
            Return True
        End If

        If keyCode = Keys.Right Then
            AdjustKeyboardRatio(If(DRAVOLIOSplitViewPolicy.ResolveRightToLeft(), -0.02F, 0.02F))
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Keyboard focus is required because the arrow keys resize the panes.
    ''' </summary>
    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return True
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return False
    End Function

    Private Sub UpdateDividerCursor()
        ' The horizontal resize cursor is shown whenever a divider is hovered or being dragged.
        DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(
            _activeDivider <> SplitDividerSide.None OrElse _hoverDivider <> SplitDividerSide.None)
    End Sub

    Private Sub ResetDividerCursor()
        DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(False)
    End Sub

#Region "Split Geometry"

    Private Function BuildGeometry(body As SKRect,
                                   dpi As Single,
                                   isRtl As Boolean) As SplitViewGeometry
        ' All tokens are in dip and are converted with the given DPI, which must match the DPI
        ' used to paint for hit tests to line up.
        Dim gap As Single = SplitViewTokens.PaneGapDip * dpi
        Dim dividerWidth As Single = SplitViewTokens.DividerHitWidthDip * dpi
        Dim collapsedWidth As Single = SplitViewTokens.CollapseStripWidthDip * dpi

        ' A collapsed pane gets the fixed strip width; an expanded pane gets its ratio times the
        ' body width.
        Dim leftWidth As Single = If(_leftPaneCollapsed,
                                     collapsedWidth,
                                     body.Width * _leftPaneRatio)

        Dim rightWidth As Single = If(_rightPaneCollapsed,
                                      collapsedWidth,
                                      body.Width * _rightPaneRatio)

        ' Content keeps at least 260 dip or 46% of the body, whichever is smaller. Four gaps and
        ' two divider widths are also reserved, and at least two collapsed-strip widths stay
        ' usable.
        Dim minContent As Single = Math.Min(260.0F * dpi, body.Width * 0.46F)
        Dim usableWidth As Single = Math.Max(
            collapsedWidth * 2.0F,
            body.Width - minContent - (gap * 4.0F) - (dividerWidth * 2.0F))

        ' When the side panes would crowd the content, only expanded panes are scaled down;
        ' collapsed strips keep their width. Example: if gaps and dividers took 56 px of a 600 px
        ' body at ratios 0.25/0.25, usable is 284, scale is 284/300, and each pane becomes about
        ' 142 px.
        If leftWidth + rightWidth > usableWidth Then
            Dim scale As Single = usableWidth / Math.Max(1.0F, leftWidth + rightWidth)
            If Not _leftPaneCollapsed Then leftWidth *= scale
            If Not _rightPaneCollapsed Then rightWidth *= scale
        End If

        Dim result As New SplitViewGeometry()
        ' Panes and dividers are inset vertically by one gap from the body edges.
        Dim top As Single = body.Top + gap
        Dim bottom As Single = body.Bottom - gap

        ' In right-to-left mode the left pane is placed at the right edge and the right pane at
        ' the left edge. Each divider sits on the content side of its pane, and content fills the
        ' space between the dividers.
        If isRtl Then
            result.LeftPane = PixelSnap.SnapRect(
                New SKRect(body.Right - gap - leftWidth, top, body.Right - gap, bottom),
                dpi)

            result.LeftDivider = PixelSnap.SnapRect(
                New SKRect(result.LeftPane.Left - dividerWidth, top, result.LeftPane.Left, bottom),
                dpi)

            result.RightPane = PixelSnap.SnapRect(
                New SKRect(body.Left + gap, top, body.Left + gap + rightWidth, bottom),
                dpi)

            result.RightDivider = PixelSnap.SnapRect(
                New SKRect(result.RightPane.Right, top, result.RightPane.Right + dividerWidth, bottom),
                dpi)

            result.ContentPane = PixelSnap.SnapRect(
                New SKRect(result.RightDivider.Right + gap, top, result.LeftDivider.Left - gap, bottom),
                dpi)
        Else
            result.LeftPane = PixelSnap.SnapRect(
                New SKRect(body.Left + gap, top, body.Left + gap + leftWidth, bottom),
                dpi)

            result.LeftDivider = PixelSnap.SnapRect(
                New SKRect(result.LeftPane.Right, top, result.LeftPane.Right + dividerWidth, bottom),
                dpi)

            result.RightPane = PixelSnap.SnapRect(
                New SKRect(body.Right - gap - rightWidth, top, body.Right - gap, bottom),
                dpi)

            result.RightDivider = PixelSnap.SnapRect(
                New SKRect(result.RightPane.Left - dividerWidth, top, result.RightPane.Left, bottom),
                dpi)

            result.ContentPane = PixelSnap.SnapRect(
                New SKRect(result.LeftDivider.Right + gap, top, result.RightDivider.Left - gap, bottom),
                dpi)
        End If

        ' If rounding or oversized panes leave no content width, content falls back to the whole
        ' body width and overlaps the side panes instead of being hidden.
        If result.ContentPane.Width < 1.0F Then
            result.ContentPane = New SKRect(body.Left + gap, top, body.Right - gap, bottom)
        End If

        Return result
    End Function

    Private Function HitTestDivider(point As SKPoint) As SplitDividerSide
        ' An empty cache means no paint has run yet, so there is nothing to hit.
        If _bodyRect.Width <= 1.0F OrElse _bodyRect.Height <= 1.0F Then
            Return SplitDividerSide.None
        End If

        ' Geometry is rebuilt from the cached body and DPI with the current ratios. This is needed
        ' during drags, where the ratios change between paints.
        Dim geometry As SplitViewGeometry = BuildGeometry(
            _bodyRect,
            DRAVOLIOResizeInteractionPolicy.SafeDpi(_lastDpi),
            DRAVOLIOSplitViewPolicy.ResolveRightToLeft())

        ' The left divider is tested first, so it wins if the two grip areas ever overlap.
        If HitTestDividerGrip(
            geometry.LeftDivider,
            point,
            _hoverDivider = SplitDividerSide.Left) Then
            Return SplitDividerSide.Left
        End If

        If HitTestDividerGrip(
            geometry.RightDivider,
            point,
            _hoverDivider = SplitDividerSide.Right) Then
            Return SplitDividerSide.Right
        End If

        Return SplitDividerSide.None
    End Function

    Private Function HitTestDividerGrip(dividerRect As SKRect,
                                        point As SKPoint,
                                        retainExistingHover As Boolean) As Boolean
        If dividerRect.Width <= 1.0F OrElse dividerRect.Height <= 1.0F Then Return False

        ' A different half-width token applies while this divider is already hovered, so keeping
        ' hover can use a different tolerance from gaining it.
        Dim gripHalfWidthLogical As Single = If(retainExistingHover, SplitViewTokens.DividerGripRetainHalfWidthDip, SplitViewTokens.DividerGripHalfWidthDip)
        Dim gripRect As SKRect = DRAVOLIOResizeInteractionPolicy.ResolveVerticalGripRect(
            dividerRect.MidX,
            dividerRect.Top,
            dividerRect.Bottom,
            DRAVOLIOResizeInteractionPolicy.SafeDpi(_lastDpi),
            gripHalfWidthLogical)

        ' The grip area is clipped horizontally to the divider's own rectangle, so a wide grip
        ' never reaches into the neighboring panes.
        Dim hitRect As New SKRect(
            Math.Max(gripRect.Left, dividerRect.Left),
            gripRect.Top,
            Math.Min(gripRect.Right, dividerRect.Right),
            gripRect.Bottom)

        Return hitRect.Contains(point.X, point.Y)
    End Function

#End Region

#Region "Divider Interaction"

    Private Sub BeginDividerDrag(side As SplitDividerSide,
                                 point As SKPoint)
        _activeDivider = side
        ' Hover is forced to the dragged side so its highlight and cursor stay on while the
        ' pointer wanders.
        _hoverDivider = side
        _dragStartPointerXPx = point.X
        _dragStartLeftRatio = _leftPaneRatio
        _dragStartRightRatio = _rightPaneRatio
        _dragStartLeftCollapsed = _leftPaneCollapsed
        _dragStartRightCollapsed = _rightPaneCollapsed
        ' Body width is snapshotted, and floored at 1, so pointer deltas keep the same scale for
        ' the whole drag even if the layout changes.
        _dragStartBodyWidthPx = Math.Max(1.0F, _bodyRect.Width)
        _dragStartIsRtl = DRAVOLIOSplitViewPolicy.ResolveRightToLeft()
    End Sub

    ''' <summary>
    ''' Snapshot fields are reset to the current state rather than zeroed ratios, so stale start
    ''' values cannot leak into a later drag.
    ''' </summary>
    Private Sub EndDividerDrag()
        _activeDivider = SplitDividerSide.None
        _dragStartPointerXPx = 0.0F
        _dragStartLeftRatio = _leftPaneRatio
        _dragStartRightRatio = _rightPaneRatio
        _dragStartLeftCollapsed = _leftPaneCollapsed
        _dragStartRightCollapsed = _rightPaneCollapsed
        _dragStartBodyWidthPx = 1.0F
        _dragStartIsRtl = False
    End Sub

    Private Sub UpdateActiveDividerFromPoint(point As SKPoint)
        If _bodyRect.Width <= 1.0F OrElse _activeDivider = SplitDividerSide.None Then Return

        ' Despite its name, this value is a fraction of the body width. Example: a 50 px move on a
        ' 1000 px body gives 0.05.
        Dim dragDeltaPx As Single =
            (point.X - _dragStartPointerXPx) /
            Math.Max(1.0F, _dragStartBodyWidthPx)

        Dim nextLeftRatio As Single = _dragStartLeftRatio
        Dim nextRightRatio As Single = _dragStartRightRatio
        Dim nextLeftCollapsed As Boolean = _dragStartLeftCollapsed
        Dim nextRightCollapsed As Boolean = _dragStartRightCollapsed

        ' Dragging a divider always expands its pane. In left-to-right mode, moving the left
        ' divider right grows the left pane, while moving the right divider right shrinks the
        ' right pane; right-to-left mode flips both signs.
        If _activeDivider = SplitDividerSide.Left Then
            nextLeftCollapsed = False
            nextLeftRatio = DRAVOLIOSplitViewPolicy.ClampRatio(
                _dragStartLeftRatio + If(_dragStartIsRtl, -dragDeltaPx, dragDeltaPx))
        ElseIf _activeDivider = SplitDividerSide.Right Then
            nextRightCollapsed = False
            nextRightRatio = DRAVOLIOSplitViewPolicy.ClampRatio(
                _dragStartRightRatio + If(_dragStartIsRtl, dragDeltaPx, -dragDeltaPx))
        End If

        DRAVOLIOSplitViewPolicy.NormalizeSideRatios(
            nextLeftRatio,
            nextRightRatio)

        ' Collapse flags count as a change, so grabbing a collapsed pane's divider expands it at
        ' once, even if the ratios have not moved meaningfully.
        Dim changed As Boolean =
            nextLeftCollapsed <> _leftPaneCollapsed OrElse
            nextRightCollapsed <> _rightPaneCollapsed OrElse
            DRAVOLIOResizeInteractionPolicy.HasMeaningfulRatioChange(_leftPaneRatio, nextLeftRatio) OrElse
            DRAVOLIOResizeInteractionPolicy.HasMeaningfulRatioChange(_rightPaneRatio, nextRightRatio)

        If changed Then
            _leftPaneCollapsed = nextLeftCollapsed
            _rightPaneCollapsed = nextRightCollapsed
            _leftPaneRatio = nextLeftRatio
            _rightPaneRatio = nextRightRatio
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSplitView.PointerResize")
            InvalidateVisual()
            RaiseSplitViewChangedSafe()
        End If
    End Sub

    Private Sub AdjustKeyboardRatio(delta As Single)
        ' With both side panes collapsed there is nothing to resize, so the key is swallowed
        ' without raising an event.
        If _leftPaneCollapsed AndAlso _rightPaneCollapsed Then Return

        ' A collapsed pane keeps its ratio and its collapsed state, so with one side collapsed
        ' only the other side moves.
        If Not _leftPaneCollapsed Then
            _leftPaneRatio = DRAVOLIOSplitViewPolicy.ClampRatio(_leftPaneRatio + delta)
        End If

        If Not _rightPaneCollapsed Then
            _rightPaneRatio = DRAVOLIOSplitViewPolicy.ClampRatio(_rightPaneRatio - delta)
        End If

        ' The refresh, redraw and event sequence runs on every key press, even when clamping left
        ' the ratios unchanged.
        DRAVOLIOSplitViewPolicy.NormalizeSideRatios(_leftPaneRatio, _rightPaneRatio)
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSplitView.KeyboardResize")
        InvalidateVisual()
        RaiseSplitViewChangedSafe()
    End Sub

    ''' <summary>
    ''' No clamping is done: an inset larger than half the size produces an inverted rectangle,
    ''' which callers catch with their width and height checks.
    ''' </summary>
    Private Shared Function Inset(rect As SKRect,
                                  amount As Single) As SKRect
        Return New SKRect(
            rect.Left + amount,
            rect.Top + amount,
            rect.Right - amount,
            rect.Bottom - amount)
    End Function

#End Region

#Region "Events and Readiness"

    Private Sub RaiseSplitViewChangedSafe()
        ' Exceptions from subscribers are caught and passed to the silencer, so a failing handler
        ' cannot break the input or render path that raised the event.
        Try
            RaiseEvent SplitViewChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                ex,
                "DRAVOLIOSplitView.SplitViewChanged",
                "RaiseSplitViewChangedSafe",
                "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Container\SplitView\DRAVOLIOSplitView.Events.vb",
                27)
        End Try
    End Sub

    Friend Function CreateSplitViewReadinessManifest() As DRAVOLIOSplitViewReadinessManifest
        ' Built only from defaults; no state of this instance goes into the manifest.
        Return DRAVOLIOSplitViewReadinessManifest.CreateDefault()
    End Function

#End Region

End Class

End Namespace
