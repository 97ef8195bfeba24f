' Defines the viewer control: state fields, properties, layout measuring, frame rendering, and
' pointer and keyboard input. Render draws the framed stage, image, toolbar and footer. It also
' records rectangles (_lastViewerFrameRect, _lastToolbarRect, _lastViewportRect, _lastContentRect)
' and the toolbar button models in _buttons. Mouse, wheel, pan and zoom code between frames reads
' those saved values, so hit testing and fit zoom reflect the previous render. DrawViewport is
' where fit mode is enforced: each render recomputes the fit zoom for the current window and then
' refits, snaps back or clamps pan. Input handlers call the commands in the lifecycle file, which
' change state and invalidate.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.TextRendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOImageViewer
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once for the type by a shared initializer, so a contract that cannot be resolved
    ''' fails type initialization rather than a later render. Render asserts it and the focus
    ''' policies read it.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOImageViewer))
    ''' <summary>
    ''' Owned by this viewer and released in Dispose.
    ''' </summary>
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter

    Private _disposedLocal As Boolean

    Private _bitmap As SKBitmap
    ''' <summary>
    ''' True only when SetImage was told to take ownership. DisposeCurrentBitmap disposes _bitmap
    ''' only while this is set.
    ''' </summary>
    Private _ownsBitmap As Boolean
    Private _title As String = "Image viewer"
    Private _subtitle As String = String.Empty
    ''' <summary>
    ''' Display scale of the bitmap. In fit mode it follows the fit zoom that DrawViewport computes
    ''' each frame.
    ''' </summary>
    Private _zoom As Single = 1.0F
    ''' <summary>
    ''' Holds whatever NormalizeRotation returned. The code compares it to 0 and tests Mod 180 to
    ''' decide whether width and height swap.
    ''' </summary>
    Private _rotationDegrees As Integer
    Private _flippedHorizontal As Boolean
    Private _flippedVertical As Boolean
    ''' <summary>
    ''' Pan offsets in pixels, added to the centre of the zoom window when drawing and clamped by
    ''' the viewport geometry helper.
    ''' </summary>
    Private _panX As Single
    Private _panY As Single

    Private _chromeMode As DRAVOLIOImageViewerChromeMode = DRAVOLIOImageViewerChromeMode.Pinned
    Private _showFooter As Boolean = True
    ''' <summary>
    ''' In AutoHide mode this marks the toolbar as shown. It is set by hovering the toolbar area,
    ''' pressing a button or pressing a key.
    ''' </summary>
    Private _chromeHot As Boolean

    ''' <summary>
    ''' These rectangles come from the last Render and are read by hit testing, panning and zoom
    ''' code between frames. They stay Empty until the first render gets past its early returns.
    ''' </summary>
    Private _lastViewerFrameRect As SKRect = SKRect.Empty
    Private _lastToolbarRect As SKRect = SKRect.Empty
    Private _lastViewportRect As SKRect = SKRect.Empty
    ''' <summary>
    ''' Once DrawViewport runs with an image, this holds the fixed zoom window rather than the raw
    ''' content rect. Drags and wheel input are accepted only inside it.
    ''' </summary>
    Private _lastContentRect As SKRect = SKRect.Empty
    ''' <summary>
    ''' Fit zoom from the last render. ResolveFitZoom falls back to it when no usable content rect
    ''' is recorded, and DrawViewport compares it with the new value to detect the window growing.
    ''' </summary>
    Private _lastFitZoom As Single = 1.0F
    ''' <summary>
    ''' While true, each render, rotation change or fit-mode change recomputes zoom to fit and
    ''' zeroes pan.
    ''' </summary>
    Private _fitMode As Boolean = True
    ''' <summary>
    ''' Passed to the geometry helper whenever the fit zoom is computed.
    ''' </summary>
    Private _imageFitMode As DRAVOLIOImageViewerImageFitMode = DRAVOLIOImageViewerImageFitMode.Cover

    Private _hoverAction As ImageViewerAction = ImageViewerAction.None
    Private _pressedAction As ImageViewerAction = ImageViewerAction.None
    Private _draggingPan As Boolean
    ''' <summary>
    ''' Pointer position and pan captured at mouse down. Each move recomputes pan as the start pan
    ''' plus the pointer's total movement, rather than adding per-move deltas.
    ''' </summary>
    Private _dragStartPt As SKPoint
    Private _dragStartPanX As Single
    Private _dragStartPanY As Single

    ''' <summary>
    ''' Button models built by the last toolbar draw, used for hit testing. They are emptied
    ''' whenever the toolbar is not drawn, so buttons from an earlier frame cannot be hit.
    ''' </summary>
    Private _buttons() As DRAVOLIOMediaButtonModel = Array.Empty(Of DRAVOLIOMediaButtonModel)()

    ''' <summary>
    ''' Sets the backing fields directly, so no layout refresh or invalidation runs while the
    ''' control is being created.
    ''' </summary>
    Public Shared Function Create(Optional title As String = Nothing, Optional subtitle As String = Nothing) As DRAVOLIOImageViewer
        Return New DRAVOLIOImageViewer() With {
            ._title = DRAVOLIOImageViewerVisualPolicy.NormalizeText(title, "Image viewer"),
            ._subtitle = DRAVOLIOImageViewerVisualPolicy.NormalizeText(subtitle, String.Empty)
        }
    End Function

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' If the normalized text equals the current title, the setter returns before
            ' requesting layout. A real change requests a size-affecting layout refresh as well as
            ' a repaint.
            Dim normalized As String = DRAVOLIOImageViewerVisualPolicy.NormalizeText(value, "Image viewer")
            If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
            _title = normalized
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOImageViewer) & "." & NameOf(Title))
            InvalidateVisual()
        End Set
    End Property

    Public Property Subtitle As String
        Get
            Return _subtitle
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOImageViewerVisualPolicy.NormalizeText(value, String.Empty)
            If String.Equals(_subtitle, normalized, StringComparison.Ordinal) Then Return
            _subtitle = normalized
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOImageViewer) & "." & NameOf(Subtitle))
            InvalidateVisual()
        End Set
    End Property

    Public ReadOnly Property HasImage As Boolean
        Get
            ' A bitmap with zero width or height counts as no image, so commands, rendering and
            ' export all treat it as empty.
            Return Not (_bitmap Is Nothing) AndAlso _bitmap.Width > 0 AndAlso _bitmap.Height > 0
        End Get
    End Property

    Public ReadOnly Property ImageWidth As Integer
        Get
            ' Unlike HasImage, these report the bitmap's size even when it is zero, and return 0
            ' only when there is no bitmap.
            Return If(_bitmap Is Nothing, 0, _bitmap.Width)
        End Get
    End Property

    Public ReadOnly Property ImageHeight As Integer
        Get
            Return If(_bitmap Is Nothing, 0, _bitmap.Height)
        End Get
    End Property

    Friend Property ImageFitMode As DRAVOLIOImageViewerImageFitMode
        Get
            Return _imageFitMode
        End Get
        Set(value As DRAVOLIOImageViewerImageFitMode)
            ' In fit mode a new fit rule refits at once. Otherwise the current zoom is kept and
            ' only pan is clamped to the new geometry.
            If _imageFitMode = value Then Return

            _imageFitMode = value
            If _fitMode Then
                _zoom = ResolveFitZoom()
                _panX = 0.0F
                _panY = 0.0F
            Else
                ClampPanToViewport()
            End If

            RaiseViewChangedSafe()
            InvalidateVisual()
        End Set
    End Property

    Friend Function WithImageFitMode(value As DRAVOLIOImageViewerImageFitMode) As DRAVOLIOImageViewer
        ImageFitMode = value
        Return Me
    End Function

    Public Property Zoom As Single
        Get
            Return _zoom
        End Get
        Set(value As Single)
            ' Fit mode is cleared so an explicit zoom leaves fit. SetZoomInternal restores fit if
            ' the value ends up at the fit zoom.
            _fitMode = False
            SetZoomInternal(value, raiseEvents:=True)
        End Set
    End Property

    Public Property RotationDegrees As Integer
        Get
            Return _rotationDegrees
        End Get
        Set(value As Integer)
            ' Rotation changes the image's footprint, and ResolveFitZoom passes the new rotation
            ' to the geometry helper. A fitted view is therefore refit for the rotated size, for
            ' example 300x400 for a 400x300 image turned 90 degrees. A zoomed view keeps its zoom
            ' and has its pan clamped.
            Dim normalized As Integer = DRAVOLIOImageViewerVisualPolicy.NormalizeRotation(value)
            If _rotationDegrees = normalized Then Return
            _rotationDegrees = normalized

            If _fitMode Then
                _zoom = ResolveFitZoom()
                _panX = 0.0F
                _panY = 0.0F
            Else
                ClampPanToViewport()
            End If

            RaiseViewChangedSafe()
            InvalidateVisual()
        End Set
    End Property

    Public Property FlippedHorizontal As Boolean
        Get
            Return _flippedHorizontal
        End Get
        Set(value As Boolean)
            ' Flips mirror the image about its centre and leave zoom and pan unchanged.
            If _flippedHorizontal = value Then Return
            _flippedHorizontal = value
            RaiseViewChangedSafe()
            InvalidateVisual()
        End Set
    End Property

    Public Property FlippedVertical As Boolean
        Get
            Return _flippedVertical
        End Get
        Set(value As Boolean)
            If _flippedVertical = value Then Return
            _flippedVertical = value
            RaiseViewChangedSafe()
            InvalidateVisual()
        End Set
    End Property

    Public Property ChromeMode As DRAVOLIOImageViewerChromeMode
        Get
            Return _chromeMode
        End Get
        Set(value As DRAVOLIOImageViewerChromeMode)
            ' An undefined enum value is coerced to AutoHide rather than rejected.
            If Not [Enum].IsDefined(GetType(DRAVOLIOImageViewerChromeMode), value) Then
                value = DRAVOLIOImageViewerChromeMode.AutoHide
            End If

            If _chromeMode = value Then Return
            _chromeMode = value
            ' Switching to Pinned marks the toolbar as shown, and any other mode starts hidden.
            ' Hover and press are cleared because the buttons they refer to may not be drawn in
            ' the new mode.
            _chromeHot = value = DRAVOLIOImageViewerChromeMode.Pinned
            _hoverAction = ImageViewerAction.None
            _pressedAction = ImageViewerAction.None
            ' The mode decides whether layout reserves room for the toolbar, hence the
            ' size-affecting refresh.
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOImageViewer) & "." & NameOf(ChromeMode))
            InvalidateVisual()
        End Set
    End Property

    Public Property ShowFooter As Boolean
        Get
            Return _showFooter
        End Get
        Set(value As Boolean)
            If _showFooter = value Then Return
            _showFooter = value
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOImageViewer) & "." & NameOf(ShowFooter))
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Fluent wrappers around the setters; each returns the same instance for chaining.
    ''' </summary>
    Public Function WithFooter(Optional visible As Boolean = True) As DRAVOLIOImageViewer
        ShowFooter = visible
        Return Me
    End Function

    Public Function WithChromeMode(mode As DRAVOLIOImageViewerChromeMode) As DRAVOLIOImageViewer
        ChromeMode = mode
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOImageViewer
        SetSize(sizeIntent)
        Return Me
    End Function

    ''' <summary>
    ''' Both layout sizes come from MeasureIntrinsicSize, using the control's current size intent.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' The measured size does not depend on the image. Preferred, minimum and maximum width come
    ''' from MediaContainerTokens, maximum height is unbounded and the content inset is zero.
    ''' DRAVOLIOSizeResolver combines these with the intent and the resolved context.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim preferred As New SKSize(MediaContainerTokens.PreferredWidthDip, MediaContainerTokens.PreferredHeightDip)
        Dim minimum As New SKSize(MediaContainerTokens.MinWidthDip, MediaContainerTokens.MinHeightDip)
        Dim zeroInset As New DRAVOLIOLayoutInset(0.0F, 0.0F, 0.0F, 0.0F)

        Return DRAVOLIOSizeResolver.FromMeasured(
            preferred,
            minimum,
            New SKSize(MediaContainerTokens.MaxWidthDip, Single.PositiveInfinity),
            intent,
            resolvedContext,
            contentInset:=zeroInset)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' A null measure context falls back to the default context from EnsureContext.
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

    ''' <summary>
    ''' Drawing order matters: shell, preview frame surface, stage and image, docked toolbar, footer
    ''' and divider, frame outline, then a floating toolbar last so it lies over the image. Returns
    ''' for a degenerate shell or layout happen before the saved rectangles are updated, so those
    ''' keep their previous values.
    ''' </summary>
    Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
        ' The contract is asserted on every frame before anything is drawn.
        _contract.AssertConsumable()

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim snapped As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
        ' ChromeScale comes from the responsive profile for the snapped bounds and is passed to
        ' layout, toolbar and footer drawing.
        Dim chromeScale As Single = ResolveResponsiveLayoutProfile(ctx, snapped).ChromeScale
        Dim controlSurfaceComposition As DRAVOLIOComponentSurfaceMaterialComposition = DRAVOLIOImageViewerSurfacePolicy.CreateComposition()
        Dim panelShell As DRAVOLIOPanelShellSpec = CreatePanelShellSpec(snapped, dpi)
        Dim shellResult As DRAVOLIOPanelShellResult = DRAVOLIOPanelShellRenderer.Draw(canvas, ctx, dpi, panelShell)
        If shellResult Is Nothing OrElse shellResult.ContentRectPx.Width <= 1.0F OrElse shellResult.ContentRectPx.Height <= 1.0F Then Return

        Dim layout As DRAVOLIOMediaContainerLayoutPlan = ResolveLayout(shellResult.ContentRectPx, dpi, chromeScale)
        If layout.Surface.Width <= 1.0F OrElse layout.Surface.Height <= 1.0F Then Return

        ' The toolbar is drawn only when the mode and hover state call for it and the layout gave
        ' it real size.
        Dim drawToolbar As Boolean = ShouldRenderToolbarChrome() AndAlso layout.Toolbar.Width > 1.0F AndAlso layout.Toolbar.Height > 1.0F
        _lastViewerFrameRect = layout.PreviewFrame
        ' The toolbar rect is recorded whenever chrome is allowed, even while an AutoHide toolbar
        ' is hidden, so hovering that area can reveal it.
        _lastToolbarRect = If(ToolbarChromeAllowed(), layout.Toolbar, SKRect.Empty)
        _lastViewportRect = layout.Stage

        canvas.Save()
        ' Everything after the shell is clipped to its base rect. The Finally restores the canvas
        ' even if a drawing call throws.
        ClipToPanelShell(canvas, shellResult)
        Try
            Dim panelShellRailCornerRadiusPx As Single = ResolvePanelShellRailCornerRadius(shellResult, layout.Surface, dpi)
            Dim previewFrameCornerRadiusPx As Single = ResolvePreviewFrameCornerRadius(layout.PreviewFrame, dpi)
            ' This radius is the frame radius reduced by one dip and is used for the stage's top
            ' corners and the footer.
            Dim toolbarFloatingCornerRadiusPx As Single = PixelSnap.RadiusMinus(previewFrameCornerRadiusPx, 1.0F * dpi)
            If Not drawToolbar Then
                ' Emptying the button models when no toolbar is drawn stops last frame's buttons
                ' from being hit-tested.
                _buttons = Array.Empty(Of DRAVOLIOMediaButtonModel)()
            End If
            DrawPreviewFrameSurface(canvas, ctx, layout.PreviewFrame, dpi, controlSurfaceComposition, previewFrameCornerRadiusPx)
            DrawViewport(canvas, ctx, layout.Stage, layout.Viewport, dpi, controlSurfaceComposition, toolbarFloatingCornerRadiusPx)
            ' A docked toolbar is painted before the footer and outline. A floating one waits
            ' until the end so it overlays the image.
            If drawToolbar AndAlso Not layout.ToolbarFloating Then
                Me.DrawToolbar(canvas, ctx, layout.Toolbar, dpi, DRAVOLIOImageViewerVisualPolicy.ResolveRightToLeft(), floating:=False, controlSurfaceComposition, panelShellRailCornerRadiusPx, chromeScale)
            End If
            If _showFooter AndAlso layout.Footer.Width > 1.0F AndAlso layout.Footer.Height > 1.0F Then
                DrawFooter(canvas, ctx, layout.Footer, dpi, controlSurfaceComposition, toolbarFloatingCornerRadiusPx, chromeScale)
                DrawPreviewFrameFooterDivider(canvas, ctx, layout.Footer, dpi)
            End If
            DrawPreviewFrameOutline(canvas, ctx, layout.PreviewFrame, dpi, previewFrameCornerRadiusPx)
            If drawToolbar AndAlso layout.ToolbarFloating Then
                Me.DrawToolbar(canvas, ctx, layout.Toolbar, dpi, DRAVOLIOImageViewerVisualPolicy.ResolveRightToLeft(), floating:=True, controlSurfaceComposition, panelShellRailCornerRadiusPx, chromeScale)
            End If
        Finally
            canvas.Restore()
        End Try
    End Sub

    Private Function ResolveResponsiveLayoutProfile(ctx As JalriRexContext, pixelBounds As SKRect) As DRAVOLIOResponsiveLayoutProfile
        Return DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, pixelBounds, SizeIntent, Nothing)
    End Function

    ''' <summary>
    ''' Layout needs only the button count and the number of group breaks, taken from the same specs
    ''' that BuildToolbarButtons later lays out.
    ''' </summary>
    Private Function ResolveLayout(bounds As SKRect, dpi As Single, chromeScale As Single) As DRAVOLIOMediaContainerLayoutPlan
        Dim buttonSpecs() As DRAVOLIOMediaButtonSpec = ResolveToolbarButtonSpecs()
        Return DRAVOLIOMediaContainerLayoutResolver.Resolve(
            bounds,
            dpi,
            ToolbarChromeAllowed(),
            ShouldReserveToolbarChrome(),
            _showFooter,
            buttonSpecs.Length,
            DRAVOLIOMediaButtonStripLayoutResolver.CountGroupBreaks(buttonSpecs),
            chromeScale)
    End Function

    ''' <summary>
    ''' The shell has no header, normal density, 1 px padding, level 5 strengths and a root material
    ''' key from the surface policy.
    ''' </summary>
    Private Shared Function CreatePanelShellSpec(bounds As SKRect, dpi As Single) As DRAVOLIOPanelShellSpec
        Return DRAVOLIOPanelShellSpec.Create(ResolvePanelShellBounds(bounds, dpi)).
            WithoutHeader().
            WithDensity(DRAVOLIOPanelShellDensity.Normal).
            WithPadding(1.0F).
            WithStrengths(DRAVOLIOPanelShellStrength.Level5, DRAVOLIOPanelShellStrength.Level5).
            WithSurfaceMaterialKey(DRAVOLIOImageViewerSurfacePolicy.ResolveRootMaterialKey()).
            Build()
    End Function

    ''' <summary>
    ''' Insets the shell by 4 dip on every side and falls back to the full bounds if that leaves 1
    ''' px or less. At dpi 1.5 the margin is 6 px, so 100x80 bounds shrink to about 88x68 before
    ''' SnapRectHalf adjusts the edges.
    ''' </summary>
    Private Shared Function ResolvePanelShellBounds(bounds As SKRect, dpi As Single) As SKRect
        dpi = PixelSnap.SafeDpi(dpi)
        Dim margin As Single = Math.Max(0.0F, 4.0F * dpi)
        Dim insetBounds As SKRect = PixelSnap.SnapRectHalf(New SKRect(
            bounds.Left + margin,
            bounds.Top + margin,
            bounds.Right - margin,
            bounds.Bottom - margin))
        If insetBounds.Width <= 1.0F OrElse insetBounds.Height <= 1.0F Then Return PixelSnap.SnapRectHalf(bounds)
        Return insetBounds
    End Function

    Private Shared Sub ClipToPanelShell(canvas As SKCanvas, shellResult As DRAVOLIOPanelShellResult)
        If canvas Is Nothing OrElse shellResult Is Nothing Then Return
        If shellResult.BaseRectPx.Width <= 1.0F OrElse shellResult.BaseRectPx.Height <= 1.0F Then Return

        ' A negative radius is treated as zero. Zero clips to the plain rect and any other value
        ' to a rounded path, both anti-aliased.
        Dim radius As Single = Math.Max(0.0F, shellResult.RadiusPx)
        If radius <= 0.0F Then
            canvas.ClipRect(shellResult.BaseRectPx, SKClipOperation.Intersect, True)
            Return
        End If

        Using path As New SKPath()
            path.AddRoundRect(shellResult.BaseRectPx, radius, radius, SKPathDirection.Clockwise)
            canvas.ClipPath(path, SKClipOperation.Intersect, True)
        End Using
    End Sub

    Private Function ToolbarChromeAllowed() As Boolean
        Return _chromeMode <> DRAVOLIOImageViewerChromeMode.Hidden
    End Function

    ''' <summary>
    ''' The layout resolver receives both flags: Pinned sets both, AutoHide only the first, and
    ''' Hidden neither.
    ''' </summary>
    Private Function ShouldReserveToolbarChrome() As Boolean
        Return ToolbarChromeAllowed() AndAlso _chromeMode = DRAVOLIOImageViewerChromeMode.Pinned
    End Function

    ''' <summary>
    ''' Hidden never shows the toolbar and Pinned always does. AutoHide shows it while it is hot or
    ''' while a button is hovered or pressed.
    ''' </summary>
    Private Function ShouldRenderToolbarChrome() As Boolean
        If Not ToolbarChromeAllowed() Then Return False
        If _chromeMode = DRAVOLIOImageViewerChromeMode.Pinned Then Return True
        Return _chromeHot OrElse _hoverAction <> ImageViewerAction.None OrElse _pressedAction <> ImageViewerAction.None
    End Function

    Private Shared Function ResolvePreviewFrameCornerRadius(previewFrame As SKRect, dpi As Single) As Single
        If previewFrame.Width <= 1.0F OrElse previewFrame.Height <= 1.0F Then Return 0.0F
        dpi = PixelSnap.SafeDpi(dpi)
        ' The token radius at this dpi, capped at half the shorter side so corners cannot overlap.
        ' A 20 px tall frame gets at most 10 px.
        Return PixelSnap.SafeRadius(Math.Min(Math.Max(0.0F, MediaContainerTokens.PreviewFrameRadiusDip * dpi), Math.Min(previewFrame.Width, previewFrame.Height) * 0.5F))
    End Function

    Private Shared Sub DrawPreviewFrameSurface(canvas As SKCanvas, ctx As JalriRexContext, frameRect As SKRect, dpi As Single, composition As DRAVOLIOComponentSurfaceMaterialComposition, cornerRadiusPx As Single)
        If canvas Is Nothing OrElse frameRect.Width <= 1.0F OrElse frameRect.Height <= 1.0F Then Return
        Dim surfaceStrengthLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveSurfaceStrengthLevel(DRAVOLIOComponentSurfaceRegion.Viewport, 2)
        Dim borderStrengthLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveBorderStrengthLevel(DRAVOLIOComponentSurfaceRegion.Viewport, 2)
        Dim frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOImageViewerSurfacePolicy.ResolveFrameStrength(DRAVOLIOComponentSurfaceRegion.Viewport, DRAVOLIOSurfaceFrameStrength.Level1)
        DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedMediaStageSurface(canvas, ctx, frameRect, composition, DRAVOLIOComponentSurfaceRegion.Viewport, DRAVOLIOImageViewerSurfacePolicy.ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Viewport), dpi, cornerRadiusPx, opacity:=1.0F, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
    End Sub

    Private Shared Sub DrawPreviewFrameOutline(canvas As SKCanvas, ctx As JalriRexContext, frameRect As SKRect, dpi As Single, cornerRadiusPx As Single)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse frameRect.Width <= 1.0F OrElse frameRect.Height <= 1.0F Then Return

        dpi = PixelSnap.SafeDpi(dpi)
        Dim strokeWidth As Single = Math.Max(1.0F, MediaContainerTokens.PreviewFrameOutlineStrokeDip * dpi)
        ' The stroke rect is inset by half the stroke width so the whole stroke falls inside the
        ' frame. The radius shrinks by the same amount so both curves share a centre.
        Dim strokeRect As New SKRect(
            frameRect.Left + strokeWidth * 0.5F,
            frameRect.Top + strokeWidth * 0.5F,
            frameRect.Right - strokeWidth * 0.5F,
            frameRect.Bottom - strokeWidth * 0.5F)
        If strokeRect.Width <= 1.0F OrElse strokeRect.Height <= 1.0F Then Return

        Dim radius As Single = PixelSnap.SafeRadius(Math.Max(0.0F, cornerRadiusPx - strokeWidth * 0.5F))
        ' The outline uses the stage's outer border colour at alpha 118; the footer divider uses
        ' the same colour at 68.
        Dim style As DRAVOLIOMediaVisualStyle = DRAVOLIOMediaVisualStyleResolver.Resolve(ctx, dpi)
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = strokeWidth,
            .Color = ColorMath.WithAlpha(style.Stage.BorderOuter, 118)
        }
            canvas.DrawRoundRect(strokeRect, radius, radius, paint)
        End Using
    End Sub

    Private Shared Sub DrawPreviewFrameFooterDivider(canvas As SKCanvas, ctx As JalriRexContext, footerRect As SKRect, dpi As Single)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse footerRect.Width <= 1.0F OrElse footerRect.Height <= 1.0F Then Return

        dpi = PixelSnap.SafeDpi(dpi)
        Dim strokeWidth As Single = Math.Max(1.0F, MediaContainerTokens.PreviewFrameFooterDividerStrokeDip * dpi)
        ' The line sits on the footer's top edge and is snapped to a half pixel so a 1 px stroke
        ' covers a single pixel row. It is inset at least 1 px from each side and skipped if
        ' nothing is left.
        Dim y As Single = PixelSnap.SnapHalf(footerRect.Top + strokeWidth * 0.5F)
        Dim inset As Single = Math.Max(1.0F, 1.0F * dpi)
        Dim left As Single = PixelSnap.SnapHalf(footerRect.Left + inset)
        Dim right As Single = PixelSnap.SnapHalf(footerRect.Right - inset)
        If right <= left Then Return

        Dim style As DRAVOLIOMediaVisualStyle = DRAVOLIOMediaVisualStyleResolver.Resolve(ctx, dpi)
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = strokeWidth,
            .Color = ColorMath.WithAlpha(style.Stage.BorderOuter, 68)
        }
            canvas.DrawLine(left, y, right, y, paint)
        End Using
    End Sub

    ''' <summary>
    ''' Clips to the stage rect with only its top corners rounded by the given radius, then draws
    ''' the surface square inside that clip.
    ''' </summary>
    Private Sub DrawMediaStageSurface(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single, composition As DRAVOLIOComponentSurfaceMaterialComposition, topCornerRadiusPx As Single)
        If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

        Dim surfaceStrengthLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveSurfaceStrengthLevel(DRAVOLIOComponentSurfaceRegion.Viewport, 2)
        Dim borderStrengthLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveBorderStrengthLevel(DRAVOLIOComponentSurfaceRegion.Viewport, 1)
        Dim frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOImageViewerSurfacePolicy.ResolveFrameStrength(DRAVOLIOComponentSurfaceRegion.Viewport, DRAVOLIOSurfaceFrameStrength.Level1)
        canvas.Save()
        ClipToPanelShellTopRail(canvas, bounds, topCornerRadiusPx)
        Try
            DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedMediaStageSurface(canvas, ctx, bounds, composition, DRAVOLIOComponentSurfaceRegion.Viewport, DRAVOLIOImageViewerSurfacePolicy.ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Viewport), dpi, cornerRadiusPx:=0.0F, opacity:=1.0F, surfaceStrengthLevel, borderStrengthLevel, frameStrength)
        Finally
            canvas.Restore()
        End Try
    End Sub

    ''' <summary>
    ''' _buttons is rebuilt on every draw, so hit testing matches exactly what was painted. A
    ''' floating toolbar has no title.
    ''' </summary>
    Private Sub DrawToolbar(canvas As SKCanvas, ctx As JalriRexContext, toolbarRect As SKRect, dpi As Single, isRtl As Boolean, floating As Boolean, composition As DRAVOLIOComponentSurfaceMaterialComposition, railCornerRadiusPx As Single, chromeScale As Single)
        If toolbarRect.Width <= 1.0F OrElse toolbarRect.Height <= 1.0F Then
            _buttons = Array.Empty(Of DRAVOLIOMediaButtonModel)()
            Return
        End If

        If floating Then
            _buttons = BuildToolbarButtons(toolbarRect, SKRect.Empty, dpi, isRtl, floating:=True, chromeScale)
            If _buttons.Length = 0 Then Return
            DrawFloatingToolbarSurface(canvas, ctx, toolbarRect, dpi, composition)
            For i As Integer = 0 To _buttons.Length - 1
                DrawToolbarButton(canvas, ctx, _buttons(i), dpi)
            Next
            Return
        End If

        ' A docked toolbar first reserves a title slot on the leading side, which depends on
        ' right-to-left.
        Dim titleRect As SKRect = DRAVOLIOMediaToolbarLayoutResolver.ResolveTitleRect(toolbarRect, dpi, isRtl, chromeScale)
        _buttons = BuildToolbarButtons(toolbarRect, titleRect, dpi, isRtl, floating:=False, chromeScale)
        ' If the title leaves no room for any button, the title is dropped and the buttons are
        ' laid out across the whole toolbar. Buttons win over the title.
        If _buttons.Length = 0 AndAlso titleRect.Width > 1.0F Then
            titleRect = SKRect.Empty
            _buttons = BuildToolbarButtons(toolbarRect, titleRect, dpi, isRtl, floating:=False, chromeScale)
        End If
        If _buttons.Length = 0 Then Return
        DrawToolbarTitleBlock(canvas, ctx, titleRect, dpi, isRtl)
        For i As Integer = 0 To _buttons.Length - 1
            DrawToolbarButton(canvas, ctx, _buttons(i), dpi)
        Next
    End Sub

    ''' <summary>
    ''' The command lane is what the toolbar leaves after the title, and a lane of 1 px or less
    ''' yields no buttons. The vertical offset token is scaled by dpi and chromeScale.
    ''' </summary>
    Private Function BuildToolbarButtons(toolbarRect As SKRect, titleRect As SKRect, dpi As Single, isRtl As Boolean, floating As Boolean, chromeScale As Single) As DRAVOLIOMediaButtonModel()
        Dim laneRect As SKRect = DRAVOLIOMediaToolbarLayoutResolver.ResolveCommandLane(toolbarRect, titleRect, dpi, isRtl, floating, chromeScale)
        If laneRect.Width <= 1.0F OrElse laneRect.Height <= 1.0F Then Return Array.Empty(Of DRAVOLIOMediaButtonModel)()

        Return DRAVOLIOMediaButtonStripLayoutResolver.Build(
            ResolveToolbarButtonSpecs(),
            laneRect,
            toolbarRect,
            dpi,
            isRtl,
            floating,
            MediaToolbarTokens.PinnedActionVerticalOffsetDip * PixelSnap.SafeDpi(dpi) * chromeScale,
            chromeScale)
    End Function

    Private Sub DrawToolbarTitleBlock(canvas As SKCanvas, ctx As JalriRexContext, titleRect As SKRect, dpi As Single, isRtl As Boolean)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse titleRect.Width <= 1.0F OrElse titleRect.Height <= 1.0F Then Return
        ' The title block always shows the fixed caption "Preview", not the Title property.
        Dim titleTextAlign As TypographyTextPrimitives.TextAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)
        Dim mutedText As SKColor = ResolvePrimaryTextColor(ctx)
        ' mutedText actually holds the primary text colour from ResolvePrimaryTextColor. The
        ' caption draws it at alpha 242.
        Dim primaryText As SKColor = mutedText.WithAlpha(CByte(Math.Min(255, 242)))
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Preview", titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                                                    primaryText, titleTextAlign)
    End Sub

    ''' <summary>
    ''' The toolbar shows seven actions. Actual, RotateLeft and FlipVertical are absent from it and
    ''' are reached through keys or the public methods. Each spec stores the enum value as its
    ''' action id, which hit testing and drawing cast back.
    ''' </summary>
    Private Shared Function ResolveToolbarButtonSpecs() As DRAVOLIOMediaButtonSpec()
        Dim actions() As ImageViewerAction = {
            ImageViewerAction.ZoomIn,
            ImageViewerAction.ZoomOut,
            ImageViewerAction.Fit,
            ImageViewerAction.RotateRight,
            ImageViewerAction.FlipHorizontal,
            ImageViewerAction.Export,
            ImageViewerAction.Reset
        }

        Dim specs(actions.Length - 1) As DRAVOLIOMediaButtonSpec
        For i As Integer = 0 To actions.Length - 1
            Dim action As ImageViewerAction = actions(i)
            specs(i) = New DRAVOLIOMediaButtonSpec(CInt(action), ResolveToolbarLabel(action), ResolveToolbarGroup(action), ResolveToolbarGlyphKind(action))
        Next
        Return specs
    End Function

    ''' <summary>
    ''' Group ids split the strip into zoom (0), orientation (1) and the rest (2). With the order in
    ''' ResolveToolbarButtonSpecs the groups run 0,0,0,1,1,2,2, so the group changes twice.
    ''' </summary>
    Private Shared Function ResolveToolbarGroup(action As ImageViewerAction) As Integer
        Select Case action
            Case ImageViewerAction.ZoomOut, ImageViewerAction.ZoomIn, ImageViewerAction.Fit, ImageViewerAction.Actual
                Return 0
            Case ImageViewerAction.RotateLeft, ImageViewerAction.RotateRight, ImageViewerAction.FlipHorizontal, ImageViewerAction.FlipVertical
                Return 1
            Case Else
                Return 2
        End Select
    End Function

    ''' <summary>
    ''' Actions without a toolbar button get an empty label and the None glyph.
    ''' </summary>
    Private Shared Function ResolveToolbarLabel(action As ImageViewerAction) As String
        Select Case action
            Case ImageViewerAction.ZoomOut
                Return "Zoom out"
            Case ImageViewerAction.ZoomIn
                Return "Zoom in"
            Case ImageViewerAction.Fit
                Return "Fit"
            Case ImageViewerAction.RotateRight
                Return "Rotate"
            Case ImageViewerAction.FlipHorizontal
                Return "Flip"
            Case ImageViewerAction.Export
                Return "Export"
            Case ImageViewerAction.Reset
                Return "Reset"
            Case Else
                Return String.Empty
        End Select
    End Function

    Private Shared Function ResolveToolbarGlyphKind(action As ImageViewerAction) As DRAVOLIOMediaButtonGlyphKind
        Select Case action
            Case ImageViewerAction.ZoomOut
                Return DRAVOLIOMediaButtonGlyphKind.ZoomOut
            Case ImageViewerAction.ZoomIn
                Return DRAVOLIOMediaButtonGlyphKind.ZoomIn
            Case ImageViewerAction.Fit
                Return DRAVOLIOMediaButtonGlyphKind.Fit
            Case ImageViewerAction.Actual
                Return DRAVOLIOMediaButtonGlyphKind.Actual
            Case ImageViewerAction.RotateLeft
                Return DRAVOLIOMediaButtonGlyphKind.RotateLeft
            Case ImageViewerAction.RotateRight
                Return DRAVOLIOMediaButtonGlyphKind.RotateRight
            Case ImageViewerAction.FlipHorizontal
                Return DRAVOLIOMediaButtonGlyphKind.FlipHorizontal
            Case ImageViewerAction.FlipVertical
                Return DRAVOLIOMediaButtonGlyphKind.FlipVertical
            Case ImageViewerAction.Reset
                Return DRAVOLIOMediaButtonGlyphKind.Reset
            Case ImageViewerAction.Export
                Return DRAVOLIOMediaButtonGlyphKind.Export
            Case Else
                Return DRAVOLIOMediaButtonGlyphKind.None
        End Select
    End Function

    ''' <summary>
    ''' A view counts as changed once it is rotated, flipped, panned more than half a pixel or out
    ''' of fit mode. Reset is enabled only in that case.
    ''' </summary>
    Private Function IsViewMutated() As Boolean
        Return _rotationDegrees <> 0 OrElse _flippedHorizontal OrElse _flippedVertical OrElse Math.Abs(_panX) > 0.5F OrElse Math.Abs(_panY) > 0.5F OrElse Not _fitMode
    End Function

    Private Function IsToolbarActionEnabled(action As ImageViewerAction) As Boolean
        If Not HasImage Then Return False
        Select Case action
            Case ImageViewerAction.ZoomOut
                ' Every action is disabled without an image. ZoomOut is disabled at the fit zoom
                ' because SetZoomInternal never goes below it, and ZoomIn is disabled once zoom
                ' reaches 7.9999.
                Return _zoom > ResolveFitZoom() + 0.0001F
            Case ImageViewerAction.ZoomIn
                Return _zoom < 7.9999F
            Case ImageViewerAction.Reset
                Return IsViewMutated()
            Case Else
                Return True
        End Select
    End Function

    Private Shared Sub DrawFloatingToolbarSurface(canvas As SKCanvas, ctx As JalriRexContext, toolbarRect As SKRect, dpi As Single, composition As DRAVOLIOComponentSurfaceMaterialComposition)
        If canvas Is Nothing OrElse toolbarRect.Width <= 1.0F OrElse toolbarRect.Height <= 1.0F Then Return

        Dim cornerRadius As Single = PixelSnap.SafeRadius(MediaToolbarTokens.FloatingChromeRadiusDip * PixelSnap.SafeDpi(dpi))
        Dim surfaceStrengthLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveSurfaceStrengthLevel(DRAVOLIOComponentSurfaceRegion.Overlay, 4)
        Dim borderStrengthLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveBorderStrengthLevel(DRAVOLIOComponentSurfaceRegion.Overlay, 3)
        Dim frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOImageViewerSurfacePolicy.ResolveFrameStrength(DRAVOLIOComponentSurfaceRegion.Overlay, DRAVOLIOSurfaceFrameStrength.Level4)
        DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedCardSurface(canvas, ctx, toolbarRect, composition, DRAVOLIOComponentSurfaceRegion.Overlay, DRAVOLIOImageViewerSurfacePolicy.ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Overlay), dpi, cornerRadius, opacity:=1.0F, surfaceStrengthLevel, borderStrengthLevel, frameStrength, DRAVOLIOSurfaceRole.ApplicationChrome)
    End Sub

    Private Sub DrawToolbarButton(canvas As SKCanvas, ctx As JalriRexContext, button As DRAVOLIOMediaButtonModel, dpi As Single)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse button.Rect.Width <= 1.0F OrElse button.Rect.Height <= 1.0F Then Return

        Dim action As ImageViewerAction = CType(button.ActionId, ImageViewerAction)
        Dim enabled As Boolean = IsToolbarActionEnabled(action)
        Dim style As DRAVOLIOMediaVisualStyle = ResolveMediaStyle(ctx, dpi)
        ' Hover, pressed and selected looks apply only to enabled buttons. Fit shows as selected
        ' while the view is in fit mode.
        Dim state As New DRAVOLIOMediaButtonState(enabled, enabled AndAlso _hoverAction = action, enabled AndAlso _pressedAction = action, enabled AndAlso action = ImageViewerAction.Fit AndAlso _fitMode)
        DRAVOLIOMediaButtonRenderer.Draw(canvas, ctx, style, button, state, dpi)
    End Sub

    Private Sub DrawViewport(canvas As SKCanvas, ctx As JalriRexContext, stage As SKRect, viewport As SKRect, dpi As Single, composition As DRAVOLIOComponentSurfaceMaterialComposition, stageTopCornerRadiusPx As Single)
        If stage.Width <= 1.0F OrElse stage.Height <= 1.0F OrElse viewport.Width <= 1.0F OrElse viewport.Height <= 1.0F Then Return

        DrawMediaStageSurface(canvas, ctx, stage, dpi, composition, stageTopCornerRadiusPx)

        ' Recorded before the image check so the rect is defined even in the empty state. With an
        ' image it is replaced by the fixed zoom window below.
        Dim contentRect As SKRect = ResolveViewportContentRect(viewport, dpi)
        _lastContentRect = contentRect
        If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then Return
        If Not HasImage Then
            DrawEmptyState(canvas, ctx, contentRect, dpi)
            Return
        End If

        Dim fixedWindowRect As SKRect = ResolveFixedZoomWindow(contentRect)
        _lastContentRect = fixedWindowRect
        If fixedWindowRect.Width <= 1.0F OrElse fixedWindowRect.Height <= 1.0F Then Return

        ' Fit zoom is recomputed every frame for the current window, and in fit mode zoom follows
        ' it. Outside fit mode, if fit zoom rose and now meets or passes the current zoom, the
        ' view snaps back to fit. For example, zoom 0.6 with fit rising from 0.5 to 0.65 returns
        ' to fit at 0.65. Otherwise pan is clamped to the new window.
        Dim previousFitZoom As Single = _lastFitZoom
        _lastFitZoom = ResolveFitZoomForRect(fixedWindowRect)
        If _fitMode Then
            _zoom = _lastFitZoom
            _panX = 0.0F
            _panY = 0.0F
        Else
            If _lastFitZoom > previousFitZoom + 0.0001F AndAlso _zoom <= _lastFitZoom + 0.0001F Then
                _zoom = _lastFitZoom
                _fitMode = True
                _panX = 0.0F
                _panY = 0.0F
            Else
                ClampPanToViewport()
            End If
        End If
        DrawImage(canvas, ctx, fixedWindowRect, dpi)
    End Sub

    Private Sub DrawImage(canvas As SKCanvas, ctx As JalriRexContext, zoomWindow As SKRect, dpi As Single)
        If _bitmap Is Nothing Then Return

        ' The geometry helper's displayed rect is used only to skip images of 1 px or less. The
        ' drawing itself uses the canvas transform below.
        Dim imageRect As SKRect = ResolveDisplayedImageRect(zoomWindow)
        If imageRect.Width <= 1.0F OrElse imageRect.Height <= 1.0F Then Return

        ' Without a footer the window reaches the frame's bottom, so all four corners are rounded
        ' and a shadow and a border are added. With a footer only the top corners are rounded.
        Dim bottomCornersRounded As Boolean = Not _showFooter
        If bottomCornersRounded Then
            DrawImageAura(canvas, ctx, zoomWindow, dpi)
        End If
        canvas.Save()
        ClipToImageRoundRect(canvas, zoomWindow, dpi, bottomCornersRounded)

        ' Transform order is translate to the window centre plus pan, then rotate, then scale with
        ' negative factors for flips, so flips act on the image's own axes before rotation. A
        ' 400x300 bitmap at zoom 0.5 covers 200x150 px around that centre before the window clip.
        Dim center As New SKPoint(zoomWindow.MidX + _panX, zoomWindow.MidY + _panY)
        canvas.Translate(center.X, center.Y)
        canvas.RotateDegrees(_rotationDegrees)
        canvas.Scale(If(_flippedHorizontal, -_zoom, _zoom), If(_flippedVertical, -_zoom, _zoom))

        Using imagePaint As New SKPaint() With {.IsAntialias = True, .FilterQuality = SKFilterQuality.High}
            Dim destination As New SKRect(-_bitmap.Width / 2.0F, -_bitmap.Height / 2.0F, _bitmap.Width / 2.0F, _bitmap.Height / 2.0F)
            canvas.DrawBitmap(_bitmap, destination, imagePaint)
        End Using
        canvas.Restore()

        If bottomCornersRounded Then
            DrawImageBorder(canvas, ctx, zoomWindow, zoomWindow, dpi)
        End If
    End Sub

    Private Shared Sub ClipToImageRoundRect(canvas As SKCanvas, rect As SKRect, dpi As Single, bottomCornersRounded As Boolean)
        If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
        Dim radius As Single = ResolveImageCornerRadius(rect, dpi)
        If radius <= 0.0F Then
            canvas.ClipRect(rect, SKClipOperation.Intersect, True)
            Return
        End If

        Using path As New SKPath()
            If bottomCornersRounded Then
                path.AddRoundRect(rect, radius, radius, SKPathDirection.Clockwise)
            Else
                Dim radii As New SKRoundRect
                Dim zero As New SKPoint(0.0F, 0.0F)
                Dim radiusPoint As New SKPoint(radius, radius)
                ' SetRectRadii takes corners as upper-left, upper-right, lower-right, lower-left,
                ' so only the top two are rounded here.
                radii.SetRectRadii(rect, {radiusPoint, radiusPoint, zero, zero})
                path.AddRoundRect(radii, SKPathDirection.Clockwise)
            End If
            canvas.ClipPath(path, SKClipOperation.Intersect, True)
        End Using
    End Sub

    Private Shared Function ResolveImageCornerRadius(rect As SKRect, dpi As Single) As Single
        If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return 0.0F
        dpi = PixelSnap.SafeDpi(dpi)
        Return PixelSnap.SafeRadius(Math.Min(MediaContainerTokens.PreviewFrameRadiusDip * dpi, Math.Min(rect.Width, rect.Height) * 0.5F))
    End Function

    Private Sub DrawImageAura(canvas As SKCanvas, ctx As JalriRexContext, imageRect As SKRect, dpi As Single)
        If canvas Is Nothing OrElse imageRect.Width <= 1.0F OrElse imageRect.Height <= 1.0F Then Return

        Dim radius As Single = ResolveImageCornerRadius(imageRect, dpi)
        ' The shadow is the window shifted down by the offset token and drawn before the image, so
        ' the image covers all of it except the band along the lower edge.
        Dim shadowRect As New SKRect(
            imageRect.Left,
            imageRect.Top + ImageViewerTokens.ImageShadowOffsetDip * dpi,
            imageRect.Right,
            imageRect.Bottom + ImageViewerTokens.ImageShadowOffsetDip * dpi)
        DRAVOLIOShadowPainter.DrawFlatRoundRectShadow(canvas, shadowRect, radius, SKColors.Black.WithAlpha(ImageViewerTokens.ImageShadowAlpha))
    End Sub

    Private Sub DrawImageBorder(canvas As SKCanvas, ctx As JalriRexContext, stage As SKRect, imageRect As SKRect, dpi As Single)
        If canvas Is Nothing OrElse imageRect.Width <= 1.0F OrElse imageRect.Height <= 1.0F Then Return

        canvas.Save()
        ' The border is clipped to the same rect it outlines, so only the inner half of the stroke
        ' shows.
        canvas.ClipRect(stage, SKClipOperation.Intersect, True)
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, ImageViewerTokens.ImageBorderStrokeDip * dpi),
            .Color = ColorMath.WithAlpha(DRAVOLIOMediaVisualStyleResolver.Resolve(ctx, dpi).Stage.BorderOuter, 58)
        }
            Dim radius As Single = ResolveImageCornerRadius(imageRect, dpi)
            canvas.DrawRoundRect(imageRect, radius, radius, paint)
        End Using
        canvas.Restore()
    End Sub

    Private Function ResolveDisplayedImageRect(content As SKRect) As SKRect
        If _bitmap Is Nothing Then Return SKRect.Empty
        Return DRAVOLIOImageViewerViewportGeometry.ResolveDisplayedRect(content, _bitmap.Width, _bitmap.Height, _rotationDegrees, _zoom, _panX, _panY)
    End Function

    Private Shared Function ResolveViewportContentRect(viewport As SKRect, dpi As Single) As SKRect
        Return DRAVOLIOMediaViewportLayoutResolver.ResolveContentRect(viewport, dpi)
    End Function

    ''' <summary>
    ''' With no bitmap the content rect is returned unchanged. Otherwise the layout resolver picks a
    ''' fixed window inside it, and that window becomes the area zoom and pan work in.
    ''' </summary>
    Private Function ResolveFixedZoomWindow(content As SKRect) As SKRect
        If _bitmap Is Nothing Then Return content
        If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return SKRect.Empty
        Return DRAVOLIOMediaViewportLayoutResolver.ResolveFixedContentWindow(content)
    End Function

    ''' <summary>
    ''' The empty state draws a rounded-square outline with a two-segment peak above the centre,
    ''' then a title and a hint below it. All offsets are dip values multiplied by dpi.
    ''' </summary>
    Private Sub DrawEmptyState(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single)
        Dim iconSize As Single = ImageViewerTokens.EmptyGlyphSizeDip * dpi
        Dim iconRect As New SKRect(rect.MidX - iconSize / 2.0F, rect.MidY - iconSize - 4.0F * dpi, rect.MidX + iconSize / 2.0F, rect.MidY - 4.0F * dpi)
        Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 2.0F * dpi)}
            paint.Color = ResolveAccentColor(ctx).WithAlpha(184)
            canvas.DrawRoundRect(iconRect, 10.0F * dpi, 10.0F * dpi, paint)
            canvas.DrawLine(iconRect.Left + 8.0F * dpi, iconRect.Bottom - 10.0F * dpi, iconRect.Left + 20.0F * dpi, iconRect.Top + 24.0F * dpi, paint)
            canvas.DrawLine(iconRect.Left + 20.0F * dpi, iconRect.Top + 24.0F * dpi, iconRect.Right - 8.0F * dpi, iconRect.Bottom - 10.0F * dpi, paint)
        End Using

        Dim titleRect As New SKRect(rect.Left, rect.MidY + 4.0F * dpi, rect.Right, rect.MidY + 28.0F * dpi)
        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            "No image loaded",
            titleRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
            ResolvePrimaryTextColor(ctx).WithAlpha(ImageViewerTokens.TextAlpha),
            TypographyTextPrimitives.TextAlign.Center)

        Dim subtitleRect As New SKRect(rect.Left, titleRect.Bottom + 2.0F * dpi, rect.Right, titleRect.Bottom + 22.0F * dpi)
        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            "Drop in a preview image or load one from the host application.",
            subtitleRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
            ResolveMutedTextColor(ctx).WithAlpha(ImageViewerTokens.MutedTextAlpha),
            TypographyTextPrimitives.TextAlign.Center)
    End Sub

    ''' <summary>
    ''' Every point is a fraction of the icon rect, so the glyph scales with whatever rect the
    ''' footer layout gives it.
    ''' </summary>
    Private Sub DrawImageFileGlyph(canvas As SKCanvas, iconRect As SKRect, dpi As Single, color As SKColor)
        If canvas Is Nothing OrElse iconRect.Width <= 1.0F OrElse iconRect.Height <= 1.0F Then Return
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.4F * dpi),
            .Color = color,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round
        }
            canvas.DrawRoundRect(iconRect, 4.0F * dpi, 4.0F * dpi, paint)
            canvas.DrawCircle(iconRect.Left + iconRect.Width * 0.68F, iconRect.Top + iconRect.Height * 0.32F, 2.2F * dpi, paint)
            canvas.DrawLine(iconRect.Left + iconRect.Width * 0.16F, iconRect.Bottom - iconRect.Height * 0.22F,
                            iconRect.Left + iconRect.Width * 0.4F, iconRect.Top + iconRect.Height * 0.54F, paint)
            canvas.DrawLine(iconRect.Left + iconRect.Width * 0.4F, iconRect.Top + iconRect.Height * 0.54F,
                            iconRect.Left + iconRect.Width * 0.58F, iconRect.Bottom - iconRect.Height * 0.32F, paint)
            canvas.DrawLine(iconRect.Left + iconRect.Width * 0.58F, iconRect.Bottom - iconRect.Height * 0.32F,
                            iconRect.Right - iconRect.Width * 0.14F, iconRect.Bottom - iconRect.Height * 0.18F, paint)
        End Using
    End Sub

    Private Sub DrawZoomBadge(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single, accent As SKColor, textColor As SKColor)
        If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
        dpi = PixelSnap.SafeDpi(dpi)
        Dim style As DRAVOLIOMediaVisualStyle = DRAVOLIOMediaVisualStyleResolver.Resolve(ctx, dpi)
        DRAVOLIOMediaControlPainter.DrawChipSurface(canvas, rect, style, dpi, selected:=True)

        ' Zoom is shown as a whole percent with halves rounded away from zero, so 0.125 shows as
        ' 13% and 1.0 as 100%.
        Dim zoomPercent As Integer = CInt(Math.Round(_zoom * 100.0F, MidpointRounding.AwayFromZero))
        ' The dot diameter is at least 6 px, so its radius is at least 3 px.
        Dim dotRadius As Single = Math.Max(6.0F, MediaFooterTokens.StatusDotSizeDip * dpi) * 0.5F
        Dim dotCenterX As Single = rect.Left + 17.0F * dpi
        Dim dotCenterY As Single = rect.MidY

        Dim statusDotColor As SKColor = ResolveFooterStatusDotColor(ctx, accent)
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = statusDotColor.WithAlpha(224)
        }
            canvas.DrawCircle(dotCenterX, dotCenterY, dotRadius, paint)
        End Using

        ' The text starts 28 dip in, leaving room for the dot centred at 17 dip, and ends 10 dip
        ' before the right edge.
        Dim textRect As New SKRect(rect.Left + 28.0F * dpi, rect.Top, rect.Right - 10.0F * dpi, rect.Bottom)
        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            zoomPercent.ToString(CultureInfo.InvariantCulture) & "%",
            textRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
            textColor.WithAlpha(236),
            TypographyTextPrimitives.TextAlign.Center)
    End Sub

    Private Shared Function ResolveFooterStatusDotColor(ctx As JalriRexContext, fallbackAccent As SKColor) As SKColor
        ' The status dot uses the semantic Success colour when a semantic theme exists and the
        ' passed accent otherwise.
        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Success
        Return fallbackAccent
    End Function

    ''' <summary>
    ''' The footer draws a rail surface, a leading icon chip and glyph, a title and metadata line, a
    ''' separator, the zoom badge and a menu glyph, each placed by
    ''' DRAVOLIOMediaFooterLayoutResolver.
    ''' </summary>
    Private Sub DrawFooter(canvas As SKCanvas, ctx As JalriRexContext, footerRect As SKRect, dpi As Single, composition As DRAVOLIOComponentSurfaceMaterialComposition, railCornerRadiusPx As Single, chromeScale As Single)
        If footerRect.Width <= 1.0F OrElse footerRect.Height <= 1.0F Then Return

        Dim accent As SKColor = ResolveAccentColor(ctx)
        Dim primaryText As SKColor = ResolvePrimaryTextColor(ctx)
        Dim mutedText As SKColor = ResolveMutedTextColor(ctx)
        ' The surface rect depends on _lastContentRect and _lastViewerFrameRect, which earlier
        ' steps of this same Render have already updated, because DrawViewport runs before
        ' DrawFooter.
        Dim footerSurfaceRect As SKRect = DRAVOLIOMediaFooterLayoutResolver.ResolveVisualSurfaceRect(footerRect, _lastViewerFrameRect, _lastContentRect, dpi, chromeScale)
        DrawFooterRailSurface(canvas, ctx, footerSurfaceRect, dpi, composition, railCornerRadiusPx)

        Dim footerLayout As DRAVOLIOMediaFooterLayoutPlan = DRAVOLIOMediaFooterLayoutResolver.Resolve(footerRect, dpi, chromeScale)
        DrawFooterIconChip(canvas, ctx, footerLayout.IconChip, dpi)
        DrawImageFileGlyph(canvas, footerLayout.IconGlyph, dpi, accent.WithAlpha(220))
        If footerLayout.InfoLine.Width > 1.0F Then
            ' The metadata resolver combines title, subtitle, the "Image viewer" fallback and the
            ' bitmap dimensions into the title and metadata strings.
            Dim footerMetadata As DRAVOLIOMediaFooterMetadata = DRAVOLIOMediaFooterMetadataResolver.Resolve(_title, _subtitle, "Image viewer", ImageWidth, ImageHeight)
            DrawFooterInfoLine(canvas, ctx, footerLayout, dpi, footerMetadata.TitleText, footerMetadata.MetadataText, primaryText, mutedText)
        End If

        DrawFooterRightSeparator(canvas, footerLayout.MenuSeparator, dpi, accent)
        DrawZoomBadge(canvas, ctx, footerLayout.ZoomBadge, dpi, accent, primaryText)
        DrawFooterMenuButton(canvas, footerLayout.MenuButton, footerLayout.MenuGlyph, dpi, accent)
    End Sub

    Private Sub DrawFooterInfoLine(canvas As SKCanvas, ctx As JalriRexContext, layout As DRAVOLIOMediaFooterLayoutPlan, dpi As Single, titleText As String, metadataText As String, primaryText As SKColor, mutedText As SKColor)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse layout.InfoLine.Width <= 1.0F OrElse layout.InfoLine.Height <= 1.0F Then Return

        titleText = DRAVOLIOImageViewerVisualPolicy.NormalizeText(titleText, "Image viewer")
        metadataText = DRAVOLIOImageViewerVisualPolicy.NormalizeText(metadataText, String.Empty)

        Dim titleWidth As Single = MeasureFooterTextWidth(ctx, titleText, DRAVOLIOTypography.DRAVOLIOTextStyle.Title)
        ' The title rect is trimmed to the measured width plus 6 dip and capped by the layout's
        ' title slot. If that would leave 1 px or less, the slot's right edge is used. For
        ' example, a 120 px title at dpi 1 in a 300 px slot gets a 126 px rect.
        Dim titleRightLimit As Single = Math.Min(layout.TitleText.Right, layout.InfoLine.Left + titleWidth + 6.0F * dpi)
        If titleRightLimit <= layout.InfoLine.Left + 1.0F Then titleRightLimit = layout.TitleText.Right

        Dim titleRect As New SKRect(layout.InfoLine.Left, layout.InfoLine.Top, Math.Min(layout.InfoLine.Right, titleRightLimit), layout.InfoLine.Bottom)
        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            titleText,
            titleRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
            primaryText.WithAlpha(CByte(Math.Min(255, 242))),
            TypographyTextPrimitives.TextAlign.Left)

        ' Metadata is skipped when it is empty or its slot is 2 px wide or less.
        If metadataText.Length = 0 OrElse layout.MetadataText.Width <= 2.0F OrElse layout.MetadataText.Height <= 1.0F Then Return
        Dim metadataRect As SKRect = layout.MetadataText
        If metadataRect.Width <= 2.0F Then Return
        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            metadataText,
            metadataRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
            mutedText.WithAlpha(CByte(Math.Min(255, 198))),
            TypographyTextPrimitives.TextAlign.Left)
    End Sub

    Private Shared Function MeasureFooterTextWidth(ctx As JalriRexContext, text As String, style As DRAVOLIOTypography.DRAVOLIOTextStyle) As Single
        If ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse String.IsNullOrEmpty(text) Then Return 0.0F
        ' Width comes from the theme's paint for that style; the colour passed does not affect
        ' measuring. A missing context, typography or paint gives 0.
        Dim paint As SKPaint = ctx.Typography.GetPaint(style, SKColors.Black)
        If paint Is Nothing Then Return 0.0F
        Return DRAVOLIOShapedText.MeasureWidth(text, paint)
    End Function

    Private Shared Sub DrawFooterIconChip(canvas As SKCanvas, ctx As JalriRexContext, chip As SKRect, dpi As Single)
        If canvas Is Nothing OrElse chip.Width <= 1.0F OrElse chip.Height <= 1.0F Then Return

        Dim footerButtonsStyle As DRAVOLIOMediaVisualStyle = ResolveMediaStyle(ctx, dpi)
        DRAVOLIOMediaControlPainter.DrawChipSurface(canvas, chip, footerButtonsStyle, dpi, selected:=False)
    End Sub

    Private Shared Sub DrawFooterRailSurface(canvas As SKCanvas, ctx As JalriRexContext, footerRect As SKRect, dpi As Single, composition As DRAVOLIOComponentSurfaceMaterialComposition, railCornerRadiusPx As Single)
        If canvas Is Nothing OrElse footerRect.Width <= 1.0F OrElse footerRect.Height <= 1.0F Then Return
        Dim surfaceStrengthLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveSurfaceStrengthLevel(DRAVOLIOComponentSurfaceRegion.Footer, 2)
        ' The footer rail draws no border and uses the lowest frame strength. Only the surface
        ' level comes from the policy.
        Dim borderStrengthLevel As Integer = 0
        Dim frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level1
        canvas.Save()
        ClipToPanelShellBottomRail(canvas, footerRect, railCornerRadiusPx)
        Try
            DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedCardSurface(canvas, ctx, footerRect, composition, DRAVOLIOComponentSurfaceRegion.Footer, DRAVOLIOImageViewerSurfacePolicy.ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Footer), dpi, cornerRadiusPx:=0.0F, opacity:=1.0F, surfaceStrengthLevel, borderStrengthLevel, frameStrength, DRAVOLIOSurfaceRole.ApplicationChrome)
        Finally
            canvas.Restore()
        End Try
    End Sub

    Private Shared Sub DrawFooterRightSeparator(canvas As SKCanvas, separator As SKRect, dpi As Single, accent As SKColor)
        If canvas Is Nothing OrElse separator.Height <= 1.0F Then Return
        dpi = PixelSnap.SafeDpi(dpi)
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = accent.WithAlpha(34)
        }
            canvas.DrawLine(separator.Left, separator.Top, separator.Left, separator.Bottom, paint)
        End Using
    End Sub

    ''' <summary>
    ''' buttonRect is used only in the size check; only the glyph is drawn.
    ''' </summary>
    Private Shared Sub DrawFooterMenuButton(canvas As SKCanvas, buttonRect As SKRect, glyphRect As SKRect, dpi As Single, accent As SKColor)
        If canvas Is Nothing OrElse buttonRect.Width <= 1.0F OrElse buttonRect.Height <= 1.0F OrElse glyphRect.Width <= 1.0F OrElse glyphRect.Height <= 1.0F Then Return
        DrawFooterMenuGlyph(canvas, glyphRect, dpi, accent.WithAlpha(214))
    End Sub

    ''' <summary>
    ''' Three dots and three lines sit at 28%, 50% and 72% of the glyph height. Stroke and dot sizes
    ''' have fixed minimums at low dpi.
    ''' </summary>
    Private Shared Sub DrawFooterMenuGlyph(canvas As SKCanvas, glyphRect As SKRect, dpi As Single, color As SKColor)
        If canvas Is Nothing OrElse glyphRect.Width <= 1.0F OrElse glyphRect.Height <= 1.0F Then Return
        dpi = PixelSnap.SafeDpi(dpi)
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.4F, 1.8F * dpi),
            .Color = color,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round
        }
            Dim dotRadius As Single = Math.Max(1.2F, 1.45F * dpi)
            Dim dotX As Single = glyphRect.Left + glyphRect.Width * 0.18F
            Dim lineStart As Single = glyphRect.Left + glyphRect.Width * 0.38F
            Dim lineEnd As Single = glyphRect.Right - glyphRect.Width * 0.12F
            Dim topY As Single = glyphRect.Top + glyphRect.Height * 0.28F
            Dim midY As Single = glyphRect.MidY
            Dim bottomY As Single = glyphRect.Bottom - glyphRect.Height * 0.28F

            canvas.DrawCircle(dotX, topY, dotRadius, paint)
            canvas.DrawCircle(dotX, midY, dotRadius, paint)
            canvas.DrawCircle(dotX, bottomY, dotRadius, paint)

            canvas.DrawLine(lineStart, topY, lineEnd, topY, paint)
            canvas.DrawLine(lineStart, midY, lineEnd, midY, paint)
            canvas.DrawLine(lineStart, bottomY, lineEnd, bottomY, paint)
        End Using
    End Sub

    ''' <summary>
    ''' Colour lookup tries the media theme first, then the text colour theme, then a built-in
    ''' default.
    ''' </summary>
    Private Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.MediaTheme IsNot Nothing Then Return ctx.MediaTheme.Text.Primary
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText
        Return Color.Text.Primary
    End Function

    Private Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.MediaTheme IsNot Nothing Then Return ctx.MediaTheme.Text.Muted
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.MutedText
        Return SKColors.Gray
    End Function

    ''' <summary>
    ''' Accent falls back from the media toolbar accent to brand primary, then semantic info, then a
    ''' fixed blue.
    ''' </summary>
    Private Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.MediaTheme IsNot Nothing Then Return ctx.MediaTheme.Toolbar.Accent
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
        Return SKColors.DodgerBlue
    End Function

    Private Shared Function ResolveMediaStyle(ctx As JalriRexContext, dpi As Single) As DRAVOLIOMediaVisualStyle
        Return DRAVOLIOMediaVisualStyleResolver.Resolve(ctx, dpi)
    End Function

    ''' <summary>
    ''' Inner radius for rails inside the shell: the shell radius minus the largest inset between
    ''' shell and content surface, never below zero. With a 12 px radius and insets of 1, 1, 4 and 1
    ''' px, the rail radius is 8 px.
    ''' </summary>
    Private Shared Function ResolvePanelShellRailCornerRadius(shellResult As DRAVOLIOPanelShellResult, contentSurface As SKRect, dpi As Single) As Single
        If shellResult Is Nothing OrElse shellResult.BaseRectPx.Width <= 1.0F OrElse contentSurface.Width <= 1.0F Then Return 0.0F

        dpi = PixelSnap.SafeDpi(dpi)
        Dim leftInset As Single = Math.Max(0.0F, contentSurface.Left - shellResult.BaseRectPx.Left)
        Dim rightInset As Single = Math.Max(0.0F, shellResult.BaseRectPx.Right - contentSurface.Right)
        Dim topInset As Single = Math.Max(0.0F, contentSurface.Top - shellResult.BaseRectPx.Top)
        Dim bottomInset As Single = Math.Max(0.0F, shellResult.BaseRectPx.Bottom - contentSurface.Bottom)
        Dim strongestInset As Single = Math.Max(Math.Max(leftInset, rightInset), Math.Max(topInset, bottomInset))
        Return PixelSnap.SafeRadius(Math.Max(0.0F, shellResult.RadiusPx - strongestInset))
    End Function

    Private Shared Sub ClipToPanelShellTopRail(canvas As SKCanvas, railRect As SKRect, radiusPx As Single)
        ClipToPanelShellEdgeRail(canvas, railRect, radiusPx, topRail:=True)
    End Sub

    Private Shared Sub ClipToPanelShellBottomRail(canvas As SKCanvas, railRect As SKRect, radiusPx As Single)
        ClipToPanelShellEdgeRail(canvas, railRect, radiusPx, topRail:=False)
    End Sub

    Private Shared Sub ClipToPanelShellEdgeRail(canvas As SKCanvas, railRect As SKRect, radiusPx As Single, topRail As Boolean)
        If canvas Is Nothing OrElse railRect.Width <= 1.0F OrElse railRect.Height <= 1.0F Then Return

        ' The radius is capped at half the rail's shorter side. Top rails round the upper corners
        ' and bottom rails the lower ones.
        radiusPx = Math.Max(0.0F, Math.Min(radiusPx, Math.Min(railRect.Width, railRect.Height) * 0.5F))
        If radiusPx <= 0.0F Then
            canvas.ClipRect(railRect, SKClipOperation.Intersect, True)
            Return
        End If

        Using path As New SKPath()
            Dim radii As New SKRoundRect()
            Dim zero As New SKPoint(0.0F, 0.0F)
            Dim radius As New SKPoint(radiusPx, radiusPx)
            If topRail Then
                radii.SetRectRadii(railRect, {radius, radius, zero, zero})
            Else
                radii.SetRectRadii(railRect, {zero, zero, radius, radius})
            End If
            path.AddRoundRect(radii, SKPathDirection.Clockwise)
            canvas.ClipPath(path, SKClipOperation.Intersect, True)
        End Using
    End Sub

    ''' <summary>
    ''' AutoHide visibility is updated first, but it is frozen during a drag. While dragging, pan is
    ''' recomputed from the press point and clamped, and ViewChanged waits until mouse up. Otherwise
    ''' hover follows whichever enabled toolbar button is under the pointer.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
        Dim chromeChanged As Boolean = UpdateChromeHotState(ptPx)

        If _draggingPan Then
            _panX = _dragStartPanX + (ptPx.X - _dragStartPt.X)
            _panY = _dragStartPanY + (ptPx.Y - _dragStartPt.Y)
            ClampPanToViewport()
            InvalidateVisual()
            Return
        End If

        Dim newHover As ImageViewerAction = HitTestToolbar(ptPx)
        If _hoverAction = newHover Then
            If chromeChanged Then InvalidateVisual()
            Return
        End If
        _hoverAction = newHover
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        ' Only the single button code compared here is handled; other buttons are reported as not
        ' handled.
        If button <> 1048576 Then
            Return False
        End If
        ' A toolbar press only records the action, which runs on mouse up over the same button.
        Dim toolbarAction As ImageViewerAction = HitTestToolbar(ptPx)
        If toolbarAction <> ImageViewerAction.None Then
            _chromeHot = True
            _pressedAction = toolbarAction
            InvalidateVisual()
            Return True
        End If

        ' A press on the image is consumed even when it cannot pan, for example in fit mode. A
        ' press elsewhere in the viewport is also consumed but does nothing.
        If HasImage AndAlso _lastContentRect.Contains(ptPx.X, ptPx.Y) Then
            If CanPanCurrentView() Then
                _fitMode = False
                _draggingPan = True
                _dragStartPt = ptPx
                _dragStartPanX = _panX
                _dragStartPanY = _panY
            End If
            Return True
        End If

        Return _lastViewportRect.Contains(ptPx.X, ptPx.Y)
    End Function

    Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> 1048576 Then
            Return False
        End If
        ' The action runs only if the pointer is still over the same enabled button, so sliding
        ' off before release cancels it. Press state is cleared either way.
        If _pressedAction <> ImageViewerAction.None Then
            Dim pressed As ImageViewerAction = _pressedAction
            _pressedAction = ImageViewerAction.None
            If HitTestToolbar(ptPx) = pressed Then
                ExecuteToolbarAction(pressed)
            End If
            InvalidateVisual()
            Return True
        End If

        ' Ending a drag does a final clamp and raises ViewChanged once for the whole drag.
        If _draggingPan Then
            _draggingPan = False
            ClampPanToViewport()
            RaiseViewChangedSafe()
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Wheel input is claimed only over the image window while an image is shown.
    ''' </summary>
    Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
        Return HasImage AndAlso _lastContentRect.Contains(ptPx.X, ptPx.Y)
    End Function

    Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint) As Boolean
        If Not WantsPointerWheel(ctx, ptPx) Then Return False
        ' Returns False when zoom cannot move further in the wheel's direction: at 7.9999 going
        ' up, or at the fit zoom going down.
        If delta > 0 Then Return _zoom < 7.9999F
        If delta < 0 Then Return _zoom > ResolveFitZoom() + 0.0001F
        Return False
    End Function

    Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
        ' Each wheel event is one ZoomStep anchored at the pointer, whatever the size of its
        ' delta. A zero delta does nothing.
        If delta > 0 Then
            SetZoomAroundPoint(_zoom * ImageViewerTokens.ZoomStep, ptPx, raiseEvents:=True)
        ElseIf delta < 0 Then
            SetZoomAroundPoint(_zoom / ImageViewerTokens.ZoomStep, ptPx, raiseEvents:=True)
        End If
    End Sub

    Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
        ' A drag keeps all interaction state across a leave. Otherwise hover, press and the hot
        ' flag are cleared if any was set.
        If _draggingPan Then Return
        If _hoverAction = ImageViewerAction.None AndAlso _pressedAction = ImageViewerAction.None AndAlso Not _chromeHot Then Return

        _hoverAction = ImageViewerAction.None
        _pressedAction = ImageViewerAction.None
        _chromeHot = False
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Cancel and focus loss drop any drag or press without applying it and without raising
    ''' ViewChanged.
    ''' </summary>
    Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
        ClearInteractionState()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
        ClearInteractionState()
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
        ' Any key reveals an AutoHide toolbar, including keys this handler does not use.
        If _chromeMode = DRAVOLIOImageViewerChromeMode.AutoHide Then _chromeHot = True

        Select Case keyCode
            Case Keys.Add, Keys.Oemplus
                ZoomIn() : Return True
            Case Keys.Subtract, Keys.OemMinus
                ZoomOut() : Return True
            Case Keys.F
                FitToView() : Return True
            Case Keys.D0, Keys.NumPad0
                ActualSize() : Return True
            Case Keys.R
                RotateRight() : Return True
            Case Keys.L
                RotateLeft() : Return True
            Case Keys.H
                FlipHorizontal() : Return True
            Case Keys.V
                FlipVertical() : Return True
            Case Keys.Home
                ResetView() : Return True
            Case Keys.Left
                ' Left and Right are swapped in right-to-left mode. Every step is the token dip
                ' value times dpi, and PanBy ignores it in fit mode or when the image cannot pan.
                PanBy(If(DRAVOLIOImageViewerVisualPolicy.ResolveRightToLeft(), ImageViewerTokens.PanKeyboardStepDip, -ImageViewerTokens.PanKeyboardStepDip) * PixelSnap.SafeDpi(ctx.Dpi), 0.0F) : Return True
            Case Keys.Right
                PanBy(If(DRAVOLIOImageViewerVisualPolicy.ResolveRightToLeft(), -ImageViewerTokens.PanKeyboardStepDip, ImageViewerTokens.PanKeyboardStepDip) * PixelSnap.SafeDpi(ctx.Dpi), 0.0F) : Return True
            Case Keys.Up
                PanBy(0.0F, -ImageViewerTokens.PanKeyboardStepDip * PixelSnap.SafeDpi(ctx.Dpi)) : Return True
            Case Keys.Down
                PanBy(0.0F, ImageViewerTokens.PanKeyboardStepDip * PixelSnap.SafeDpi(ctx.Dpi)) : Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Focus eligibility is delegated to the composite focus policy, using the contract and the
    ''' current Visible and Enabled state.
    ''' </summary>
    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
    End Function

    ''' <summary>
    ''' Returns True only when an AutoHide toolbar's visibility flips, so OnMouseMove knows to
    ''' repaint. The state is frozen while a button is pressed or a pan drag is active.
    ''' </summary>
    Private Function UpdateChromeHotState(ptPx As SKPoint) As Boolean
        If _chromeMode <> DRAVOLIOImageViewerChromeMode.AutoHide Then Return False
        If _pressedAction <> ImageViewerAction.None OrElse _draggingPan Then Return False

        Dim hot As Boolean = False
        If _lastToolbarRect.Width > 1.0F AndAlso _lastToolbarRect.Height > 1.0F Then
            hot = _lastToolbarRect.Contains(ptPx.X, ptPx.Y)
        End If

        If _chromeHot = hot Then Return False
        _chromeHot = hot
        Return True
    End Function

    Private Function HitTestToolbar(ptPx As SKPoint) As ImageViewerAction
        ' Nothing is hit while the toolbar is hidden. Disabled buttons hit as None, so they get no
        ' hover or press.
        If Not ShouldRenderToolbarChrome() Then Return ImageViewerAction.None
        Dim hitActionId As Integer
        If Not DRAVOLIOMediaButtonHitTester.TryHitTest(_buttons, ptPx, hitActionId) Then Return ImageViewerAction.None
        Dim action As ImageViewerAction = CType(hitActionId, ImageViewerAction)
        Return If(IsToolbarActionEnabled(action), action, ImageViewerAction.None)
    End Function

    Private Sub ExecuteToolbarAction(action As ImageViewerAction)
        ' Every action requires an image. Export only raises ExportRequested; writing the file is
        ' left to a handler, which can call ExportTransformedImage.
        If Not HasImage Then Return
        Select Case action
            Case ImageViewerAction.ZoomOut
                ZoomOut()
            Case ImageViewerAction.ZoomIn
                ZoomIn()
            Case ImageViewerAction.Fit
                FitToView()
            Case ImageViewerAction.Actual
                ActualSize()
            Case ImageViewerAction.RotateLeft
                RotateLeft()
            Case ImageViewerAction.RotateRight
                RotateRight()
            Case ImageViewerAction.FlipHorizontal
                FlipHorizontal()
            Case ImageViewerAction.FlipVertical
                FlipVertical()
            Case ImageViewerAction.Reset
                ResetView()
            Case ImageViewerAction.Export
                RaiseExportRequestedSafe()
        End Select
    End Sub

    ''' <summary>
    ''' The integer values are stored as button action ids and cast back in HitTestToolbar and
    ''' DrawToolbarButton.
    ''' </summary>
    Private Enum ImageViewerAction As Integer
        None = 0
        ZoomOut = 1
        ZoomIn = 2
        Fit = 3
        Actual = 4
        RotateLeft = 5
        RotateRight = 6
        FlipHorizontal = 7
        FlipVertical = 8
        Reset = 9
        Export = 10
    End Enum
End Class

End Namespace
