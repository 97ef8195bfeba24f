' Provides a side drawer panel that paints a framed acrylic shell and a header band with a title,
' a separator line and an optional close glyph, then lays its children out inside a content
' rectangle. Pointer handlers track hover and press over the close glyph, and a release over it
' after a press on it raises CloseRequested. Each child either fills the content rectangle or is
' offset inside it by a stored relative rectangle. The relative rectangle must be stored before
' placement runs, and OnBoundsChanged re-places every child so they follow resizes. Layout callers
' get default, minimum and maximum sizes built from drawer tokens.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Diagnostics
Imports ZenleNor.Rendering
Imports ZenleNor.Values
Imports ZenleNor.Values.DRAVOLIOTypography
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Layout

Namespace ZenleNor.Controls
''' <summary>
''' Side container control for custom left/right drawer and route-scoped stacks.
''' It owns a framed surface, title header, close hit state, and content bounds.
''' It does not own alpha fade, docking, animation policy, navigation policy, or
''' business content.
''' </summary>
Public NotInheritable Class DRAVOLIOSidePanel
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once for the type when the class is first used and handed to the shell painter on
    ''' every render; if ResolveContractOrThrow throws here, the type initializer fails and no
    ''' instance can be created.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSidePanel))

    ''' <summary>
    ''' Owned by this instance and released in Dispose when disposing is true.
    ''' </summary>
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
    ''' <summary>
    ''' Offsets in content coordinates, keyed by child. A child with no entry, or with a zero-size
    ''' entry, fills the whole content rectangle. Entries are dropped by RemoveChild and
    ''' ClearChildren.
    ''' </summary>
    Private ReadOnly _relativeChildBounds As New Dictionary(Of DRAVOLIOControlBase, SKRect)()

    ''' <summary>
    ''' Always holds the value returned by NormalizeTitle, so the setter's ordinal comparison works
    ''' on normalized text.
    ''' </summary>
    Private _title As String = String.Empty
    Private _showCloseButton As Boolean = True

    ''' <summary>
    ''' Hover and press flags for the close glyph. They choose the background fill, with press
    ''' taking precedence over hover. They are cleared when the button is hidden, when the pointer
    ''' leaves, or when the pointer is cancelled.
    ''' </summary>
    Private _hoverClose As Boolean
    Private _pressedClose As Boolean
    ''' <summary>
    ''' Guard that lets the painter dispose and the base Dispose run only on the first call.
    ''' </summary>
    Private _disposedLocal As Boolean

    ''' <summary>
    ''' Raised only from OnMouseUp, and only when the press began on the close glyph and the release
    ''' lands on it too.
    ''' </summary>
    Public Event CloseRequested As EventHandler

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Normalizes the title the same way the Title setter does, but raises no text-change or layout
    ''' notifications.
    ''' </summary>
    Public Sub New(ByVal title As String)
        Me.New()
        _title = DRAVOLIOSidePanelSurfacePolicy.NormalizeTitle(title)
    End Sub

    Public Shared Function Create(Optional ByVal title As String = Nothing) As DRAVOLIOSidePanel
        Return New DRAVOLIOSidePanel(title)
    End Function

    ''' <summary>
    ''' Bracketed because Default is a Visual Basic keyword; it returns a panel with an empty
    ''' normalized title and the close button shown.
    ''' </summary>
    Friend Shared Function [Default]() As DRAVOLIOSidePanel
        Return Create()
    End Function

#Region "Public Properties"

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            ' Compares the normalized text with ordinal, case-sensitive rules, so a value that
            ' normalizes to the current title raises nothing and requests no layout.
            Dim nextText As String = DRAVOLIOSidePanelSurfacePolicy.NormalizeTitle(value)
            If String.Equals(_title, nextText, StringComparison.Ordinal) Then Exit Property

            _title = nextText
            ' Notifies text listeners first, then asks for a size-driven layout pass, then
            ' repaints.
            RaiseTextChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSidePanel.Title")
            InvalidateVisual()
        End Set
    End Property

    Public Property ShowCloseButton As Boolean
        Get
            Return _showCloseButton
        End Get
        Set(ByVal value As Boolean)
            ' Hiding the button also clears hover and press so they cannot resurface when it is
            ' shown again. Showing or hiding only changes drawing inside the fixed-height header,
            ' so no layout refresh is requested.
            If _showCloseButton = value Then Exit Property

            _showCloseButton = value
            If value = False Then
                _hoverClose = False
                _pressedClose = False
            End If

            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' The With and Add helpers return Me so calls can be chained when building the panel.
    ''' </summary>
    Public Function WithTitle(ByVal value As String) As DRAVOLIOSidePanel
        Me.Title = value
        Return Me
    End Function

    Public Function WithCloseButton(ByVal value As Boolean) As DRAVOLIOSidePanel
        Me.ShowCloseButton = value
        Return Me
    End Function

    Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOSidePanel
        Me.SetSize(sizeIntent)
        Return Me
    End Function

    Public Function Add(ByVal control As DRAVOLIOControlBase) As DRAVOLIOSidePanel
        Me.AddChild(control)
        Return Me
    End Function

    ''' <summary>
    ''' The rectangle is measured from the top-left of the content area, not from the panel bounds.
    ''' </summary>
    Public Function Add(ByVal control As DRAVOLIOControlBase, ByVal relativeContentBounds As SKRect) As DRAVOLIOSidePanel
        Me.AddChild(control, relativeContentBounds)
        Return Me
    End Function

    Public Function Remove(ByVal control As DRAVOLIOControlBase) As DRAVOLIOSidePanel
        Me.RemoveChild(control)
        Return Me
    End Function

    Public Function Clear() As DRAVOLIOSidePanel
        Me.ClearChildren()
        Return Me
    End Function

    ''' <summary>
    ''' Exposes the child layer directly. Children added through it skip the placement call that
    ''' AddChild makes, so they are positioned on the next OnBoundsChanged.
    ''' </summary>
    Friend ReadOnly Property Controls As ControlsLayer
        Get
            Return Me.ChildLayerInternal
        End Get
    End Property

#End Region

#Region "Internal Content API"

    ''' <summary>
    ''' A null child throws. The child is added to the layer, placed at once, then the panel
    ''' repaints.
    ''' </summary>
    Friend Sub AddChild(ByVal child As DRAVOLIOControlBase)
        If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))

        Me.ChildLayerInternal.Add(child)
        Me.ApplyChildPlacement(child)
        Me.InvalidateVisual()
    End Sub

    Friend Sub AddChild(ByVal child As DRAVOLIOControlBase, ByVal relativeContentBounds As SKRect)
        If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))

        ' Stored before the child is added and placed so ApplyChildPlacement finds the offset on
        ' its first run. Adding the same child again overwrites its earlier rectangle.
        _relativeChildBounds(child) = NormalizeRelativeBounds(relativeContentBounds)
        Me.ChildLayerInternal.Add(child)
        Me.ApplyChildPlacement(child)
        Me.InvalidateVisual()
    End Sub

    ''' <summary>
    ''' A null child is ignored. The stored offset is removed even when the panel has no child
    ''' layer.
    ''' </summary>
    Friend Sub RemoveChild(ByVal child As DRAVOLIOControlBase)
        If child Is Nothing Then Return

        If Me.HasChildLayerInternal() = True Then Me.ChildLayerInternal.Remove(child)
        _relativeChildBounds.Remove(child)
        Me.InvalidateVisual()
    End Sub

    Friend Sub ClearChildren()
        If Me.HasChildLayerInternal() = True Then Me.ChildLayerInternal.Clear()
        _relativeChildBounds.Clear()
        Me.InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Prefers the bounds supplied by the layout engine when they exceed one unit in both
    ''' directions. Otherwise it derives the content area from BoundsLogical through the surface
    ''' policy. It returns SKRect.Empty when the panel itself is one unit or smaller, which makes
    ''' ApplyChildPlacement collapse every child.
    ''' </summary>
    Friend Function GetContentBoundsLogical() As SKRect
        Dim childLayoutBounds As SKRect = Me.GetLayoutContentBoundsLogicalInternal()
        If childLayoutBounds.Width > 1.0F AndAlso childLayoutBounds.Height > 1.0F Then
            Return childLayoutBounds
        End If

        Dim bounds As SKRect = Me.BoundsLogical
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return SKRect.Empty

        Return DRAVOLIOSidePanelSurfacePolicy.ResolveContentBounds(bounds)
    End Function


    ''' <summary>
    ''' Updates and applies the offset for one child only. It does not add the child to the layer
    ''' and does not request a repaint.
    ''' </summary>
    Friend Sub SetChildBoundsInContent(ByVal child As DRAVOLIOControlBase, ByVal relativeContentBounds As SKRect)
        If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))

        _relativeChildBounds(child) = NormalizeRelativeBounds(relativeContentBounds)
        ApplyChildPlacement(child)
    End Sub

#End Region

#Region "Layout Overrides"

    ''' <summary>
    ''' The base update runs first so GetContentBoundsLogical sees the new bounds before children
    ''' are re-placed.
    ''' </summary>
    Protected Overrides Sub OnBoundsChanged()
        MyBase.OnBoundsChanged()
        ApplyAllChildPlacements()
    End Sub

    ''' <summary>
    ''' Runs a full intrinsic measurement with the current SizeIntent and keeps DesiredSize.
    ''' GetMinLayoutSize runs the same measurement and keeps MinSize.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
        Return Me.MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
    End Function

    Private Function IMASLayoutParticipant_GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return Me.GetPreferredLayoutSize(context)
    End Function

    Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
        Return Me.MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
    End Function

    Private Function IMASLayoutParticipant_GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return Me.GetMinLayoutSize(context)
    End Function

    Friend Function MeasureIntrinsicSize(ByVal context As ZenleNor.Layout.DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        ' The result depends only on tokens, the policy inset, the normalized intent and the size
        ' context; the title and children take no part in it.
        Dim sizeContext As ZenleNor.Layout.DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)

        Dim defaultSize As New SKSize(DrawerTokens.DefaultWidthDip, DrawerTokens.DefaultHeightDip)
        Dim minimumSize As New SKSize(DrawerTokens.MinWidthDip, DrawerTokens.MinHeightDip)
        ' Only the width has a token maximum; the height is left unbounded.
        Dim maximumSize As New SKSize(DrawerTokens.MaxWidthDip, Single.PositiveInfinity)
        Dim contentInset As DRAVOLIOLayoutInset = DRAVOLIOSidePanelSurfacePolicy.ResolveContentInset()

        Return DRAVOLIOSizeResolver.FromMeasured(
            defaultSize,
            minimumSize,
            maximumSize,
            DRAVOLIOSize.Normalize(intent),
            sizeContext,
            True,
            True,
            contentInset,
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As ZenleNor.Layout.DRAVOLIOSizeContext
        ' A missing layout context falls back to whatever EnsureContext produces for Nothing.
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

#End Region

#Region "Rendering - Panel Only"

    Protected Overrides Sub Render(ByVal canvas As SKCanvas,
                                   ByVal ctx As JalriRexContext,
                                   ByVal pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        ' Rendering stops when the bounds are one pixel or smaller, both before and after
        ' snapping, because snapping can shrink the rectangle.
        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

        ' DRAVOLIOSidePanel owns panel rendering only. Child backdrop and fade
        ' policies are resolved by the owning navigation/layout surface.
        _primitives.DrawPanelShellAcrylic_NoShadow(canvas, ctx, bounds, dpi, _contract)

        ' Drawn after the shell so the separator, title and close glyph sit on top of it.
        DrawHeader(canvas, ctx, bounds, dpi)
    End Sub

    Private Sub DrawHeader(ByVal canvas As SKCanvas,
                           ByVal ctx As JalriRexContext,
                           ByVal bounds As SKRect,
                           ByVal dpi As Single)
        ' Header height scales with dpi. For example, a token of 48 at dpi 1.5 gives a 72-pixel
        ' band from the top of the snapped bounds.
        Dim headerH As Single = DrawerTokens.HeaderHeightDip * dpi
        Dim header As New SKRect(bounds.Left, bounds.Top, bounds.Right, bounds.Top + headerH)

        ' The stroke is clamped to at least one pixel so the separator stays visible at low dpi.
        ' It runs along the header's bottom edge, inset by the left and right padding.
        Using separatorPaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, DrawerTokens.SeparatorStrokeDip * dpi),
            .Color = ResolveSeparatorColor(ctx)
        }
            canvas.DrawLine(
                header.Left + DrawerTokens.PaddingLeftDip * dpi,
                header.Bottom,
                header.Right - DrawerTokens.PaddingRightDip * dpi,
                header.Bottom,
                separatorPaint)
        End Using

        ' The title spans from the left padding to the right edge minus the close reserve. At dpi
        ' 2 with the button shown, 104 pixels are kept free on the right.
        Dim titleRect As New SKRect(
            header.Left + DrawerTokens.PaddingLeftDip * dpi,
            header.Top,
            header.Right - ResolveCloseReservePx(dpi),
            header.Bottom)

        ' Body-style, single-line, left-aligned text clipped to titleRect, drawn in the title
        ' color.
        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            ResolveTitleText(),
            titleRect,
            dpi,
            DRAVOLIOTextStyle.Body,
            ResolveTitleColor(ctx),
            TypographyTextPrimitives.TextAlign.Left,
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)

        If _showCloseButton Then
            DrawCloseButton(canvas, ctx, header, dpi)
        End If
    End Sub

    Private Sub DrawCloseButton(ByVal canvas As SKCanvas,
                                ByVal ctx As JalriRexContext,
                                ByVal header As SKRect,
                                ByVal dpi As Single)
        ' Uses the same policy geometry as IsCloseHit, so the drawn glyph and the clickable area
        ' match, apart from pixel snapping.
        Dim btn As SKRect = ResolveCloseButtonBoundsPx(header, dpi)
        If btn.Width <= 1.0F OrElse btn.Height <= 1.0F Then Return

        ' The rounded background appears only while hovered or pressed; pressed uses
        ' ClosePressedFillAlpha instead of the hover alpha.
        If _hoverClose OrElse _pressedClose Then
            Using hoverPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveCloseFillColor(ctx, _pressedClose)
            }
                Dim radius As Single = DrawerTokens.CloseButtonRadiusDip * dpi
                canvas.DrawRoundRect(btn, radius, radius, hoverPaint)
            End Using
        End If

        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, DrawerTokens.CloseGlyphStrokeDip * dpi),
            .StrokeCap = SKStrokeCap.Round,
            .Color = ResolveTitleColor(ctx).WithAlpha(DrawerTokens.CloseGlyphAlpha)
        }
            ' Two diagonals form the X, inset by pad on every side. For a 32-pixel button at
            ' (100,10) with pad 10, the lines run (110,20)-(122,32) and (122,20)-(110,32).
            Dim pad As Single = DrawerTokens.CloseGlyphInsetDip * dpi
            canvas.DrawLine(btn.Left + pad, btn.Top + pad, btn.Right - pad, btn.Bottom - pad, paint)
            canvas.DrawLine(btn.Right - pad, btn.Top + pad, btn.Left + pad, btn.Bottom - pad, paint)
        End Using
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal ctx As JalriRexContext, ByVal ptPx As SKPoint)
        ' A repaint happens only when the hover state flips. IsCloseHit is false while the button
        ' is hidden, so hover stays false then.
        Dim hover As Boolean = IsCloseHit(ctx, ptPx)
        If hover = _hoverClose Then Exit Sub

        _hoverClose = hover
        Me.InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ByVal ctx As JalriRexContext,
                                             ByVal ptPx As SKPoint,
                                             ByVal button As Integer) As Boolean
        ' The press is claimed by returning True only for a left-button press over a visible close
        ' glyph on an enabled panel; every other press returns False.
        If Me.Enabled = False OrElse _showCloseButton = False Then Return False
        ' The button argument is compared with the Windows Forms Left value converted to an
        ' integer.
        If button <> CInt(Windows.Forms.MouseButtons.Left) Then Return False
        If IsCloseHit(ctx, ptPx) = False Then Return False

        ' Focus is requested before the pressed state is set, and hover is forced on so the
        ' pressed fill shows at once.
        Me.RequestFocus()
        _pressedClose = True
        _hoverClose = True
        Me.InvalidateVisual()
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ByVal ctx As JalriRexContext,
                                           ByVal ptPx As SKPoint,
                                           ByVal button As Integer) As Boolean
        ' Acts only when the press started on the close glyph. A release elsewhere ends the press
        ' without raising the event, yet still returns True to consume the release that pairs with
        ' the claimed press.
        If _pressedClose = False Then Return False

        Dim hit As Boolean = IsCloseHit(ctx, ptPx)
        ' The flags are updated before the event is raised, so a handler already sees the press as
        ' ended.
        _pressedClose = False
        _hoverClose = hit

        If hit Then RaiseCloseRequestedSafe()

        Me.InvalidateVisual()
        Return True
    End Function

    Protected Overrides Sub OnMouseLeave(ByVal ctx As JalriRexContext)
        ' Clearing the press here means a drag off the panel followed by a release returns False
        ' from OnMouseUp and raises nothing.
        If _hoverClose = False AndAlso _pressedClose = False Then Exit Sub

        _hoverClose = False
        _pressedClose = False
        Me.InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseCancel(ByVal ctx As JalriRexContext)
        ' Clears the flags and repaints unconditionally, even when nothing was set.
        _hoverClose = False
        _pressedClose = False
        Me.InvalidateVisual()
    End Sub

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return True
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return True
    End Function

#End Region

#Region "Private placement"

    ''' <summary>
    ''' Re-places every child in the array returned by GetSnapshot. It does nothing when the panel
    ''' has no child layer.
    ''' </summary>
    Private Sub ApplyAllChildPlacements()
        If Not Me.HasChildLayerInternal() Then Exit Sub
        Dim childSnapshot() As DRAVOLIOControlBase = Me.ChildLayerInternal.GetSnapshot()
        For i As Integer = 0 To childSnapshot.Length - 1
            Dim child As DRAVOLIOControlBase = childSnapshot(i)
            ApplyChildPlacement(child)
        Next
    End Sub

    ''' <summary>
    ''' There are three outcomes. A degenerate content area collapses the child to Empty. A missing
    ''' or zero-size offset makes the child fill the content area. Otherwise the offset is shifted
    ''' by the content origin: content (16,60,336,600) with offset (0,10,200,50) gives
    ''' (16,70,216,110).
    ''' </summary>
    Private Sub ApplyChildPlacement(ByVal child As DRAVOLIOControlBase)
        If child Is Nothing Then Exit Sub

        Dim content As SKRect = Me.GetContentBoundsLogical()
        If content.Width <= 1.0F OrElse content.Height <= 1.0F Then
            child.SetLocalLayoutBoundsInternal(SKRect.Empty)
            Exit Sub
        End If

        Dim rel As SKRect = SKRect.Empty
        If _relativeChildBounds.TryGetValue(child, rel) = False OrElse rel.Width <= 0.0F OrElse rel.Height <= 0.0F Then
            child.SetLocalLayoutBoundsInternal(content)
            Exit Sub
        End If

        child.SetLocalLayoutBoundsInternal(New SKRect(
            content.Left + rel.Left,
            content.Top + rel.Top,
            content.Left + rel.Right,
            content.Top + rel.Bottom))
    End Sub

    Private Shared Function NormalizeRelativeBounds(ByVal value As SKRect) As SKRect
        Return DRAVOLIOSidePanelSurfacePolicy.NormalizeRelativeBounds(value)
    End Function

    Private Function IsCloseHit(ByVal ctx As JalriRexContext,
                                ByVal ptPx As SKPoint) As Boolean
        ' Uses unsnapped pixel bounds and falls back to a dpi of 1 when no context is given. It
        ' returns False while the button is hidden or when the bounds are one pixel or smaller.
        If _showCloseButton = False Then Return False

        Dim bounds As SKRect = Me.GetPixelBounds(ctx)
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return False

        Dim dpi As Single = PixelSnap.SafeDpi(If(ctx Is Nothing, 1.0F, ctx.Dpi))
        ' The header geometry is the one DrawHeader draws. Hit testing uses unsnapped pixel
        ' bounds, while drawing uses snapped ones.
        Dim header As New SKRect(bounds.Left, bounds.Top, bounds.Right, bounds.Top + DrawerTokens.HeaderHeightDip * dpi)
        Dim closeRect As SKRect = ResolveCloseButtonBoundsPx(header, dpi)
        Return closeRect.Contains(ptPx.X, ptPx.Y)
    End Function

    Private Shared Function ResolveCloseButtonBoundsPx(ByVal header As SKRect,
                                                       ByVal dpi As Single) As SKRect
        Return DRAVOLIOSidePanelSurfacePolicy.ResolveCloseButtonBoundsPx(header, dpi)
    End Function

    ''' <summary>
    ''' Space reserved to the right of the title: 52 dip when the close button is shown, otherwise
    ''' just the right padding.
    ''' </summary>
    Private Function ResolveCloseReservePx(ByVal dpi As Single) As Single
        If _showCloseButton = False Then Return DrawerTokens.PaddingRightDip * dpi
        Return 52.0F * dpi
    End Function

    Private Function ResolveTitleText() As String
        Return DRAVOLIOSidePanelSurfacePolicy.ResolveRenderTitle(_title)
    End Function

    Private Shared Function NormalizeText(ByVal value As String) As String
        Return DRAVOLIOSidePanelSurfacePolicy.NormalizeTitle(value)
    End Function

    ''' <summary>
    ''' Uses the theme's primary text color when the context carries a text theme, otherwise the
    ''' static primary color; either way TitleTextAlpha replaces the alpha.
    ''' </summary>
    Private Shared Function ResolveTitleColor(ByVal ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.PrimaryText.WithAlpha(DrawerTokens.TitleTextAlpha)
        End If

        Return ZenleNor.Values.Color.Text.Primary.WithAlpha(DrawerTokens.TitleTextAlpha)
    End Function

    ''' <summary>
    ''' Follows the same theme-or-static fallback as the title color, but with secondary text and
    ''' SeparatorAlpha.
    ''' </summary>
    Private Shared Function ResolveSeparatorColor(ByVal ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(DrawerTokens.SeparatorAlpha)
        End If

        Return ZenleNor.Values.Color.Text.Secondary.WithAlpha(DrawerTokens.SeparatorAlpha)
    End Function

    ''' <summary>
    ''' The close background reuses the title color and swaps in the press or hover alpha.
    ''' </summary>
    Private Shared Function ResolveCloseFillColor(ByVal ctx As JalriRexContext,
                                                  ByVal pressed As Boolean) As SKColor
        Dim baseColor As SKColor = ResolveTitleColor(ctx)
        Return baseColor.WithAlpha(If(pressed, DrawerTokens.ClosePressedFillAlpha, DrawerTokens.CloseHoverFillAlpha))
    End Function

    ''' <summary>
    ''' A handler exception is passed to SwallowBoundary as diagnostic-only and not rethrown, so
    ''' OnMouseUp still repaints and returns True. Handlers after the one that threw are not
    ''' invoked.
    ''' </summary>
    Private Sub RaiseCloseRequestedSafe()
        Try
            RaiseEvent CloseRequested(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "DRAVOLIOSidePanel.CloseRequested",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                NameOf(RaiseCloseRequestedSafe),
                "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Drawer\DRAVOLIOSidePanel.vb",
                496)
        End Try
    End Sub

#End Region

#Region "Audit Readiness"

    ''' <summary>
    ''' Returns CreateCurrent without reading any state of this instance.
    ''' </summary>
    Friend Function CreateSidePanelReadinessManifest() As DRAVOLIOSidePanelReadinessManifest
        Return DRAVOLIOSidePanelReadinessManifest.CreateCurrent()
    End Function

#End Region

#Region "Disposal"

    ''' <summary>
    ''' The guard makes repeated calls no-ops. A failing painter dispose is swallowed so
    ''' MyBase.Dispose still runs, and the painter is left alone when disposing is False.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If _disposedLocal Then Exit Sub
        _disposedLocal = True

        If disposing Then
            Try
                _primitives.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    Nothing,
                    NameOf(Dispose),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Drawer\DRAVOLIOSidePanel.vb",
                    516)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
End Namespace
