' Skia-drawn single-selection list of strings. Each Render draws the shadow and frame surface. If
' there are items and enough room, it records the host and content rects, sizes the virtualization
' from the row height, updates the scroll adapter, clips to the inner rounded rect, and draws the
' realized rows and the scrollbar. The input handlers rely on the rects, row height and plan
' cached here from the last frame. The hover, press and selection indices they maintain are passed
' back to the row renderer.
Option Strict On
Option Explicit On

Imports ZenleNor.Theming
Imports SkiaSharp
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Components.ListRendering
Imports ZenleNor.Scroll
Imports ZenleNor.Controls
Imports ZenleNor.Developer
Imports ZenleNor.Architecture
Imports ZenleNor.Rendering

Namespace ZenleNor.Components
    Partial Public NotInheritable Class DRAVOLIOListBox
        Inherits DRAVOLIOControlBase
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract
        Implements ZenleNor.Layout.IMASScrollContentSizeContract
        Implements ZenleNor.Composition.IMASLayoutParticipant

        ''' <summary>
        ''' Both contracts are resolved once per type, so a failure in ResolveContractOrThrow
        ''' surfaces as a type initialization error the first time the class is used.
        ''' </summary>
        Private Shared ReadOnly _rowContract As Architecture.DRAVOLIOResolvedComponentContract = Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(ZenleNor.Components.ListRendering.DRAVOLIOListRowContract))
        Private Shared ReadOnly _contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract = ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOListBox))

        Public Event SelectionChanged As EventHandler

        Private ReadOnly _items As New List(Of String)
        ''' <summary>
        ''' A read-only wrapper over _items that is built once in the constructor and handed out by
        ''' Items.
        ''' </summary>
        Private ReadOnly _itemsView As IReadOnlyList(Of String)
        Private _frameSurface As DRAVOLIOSurfaceFramePainter
        Private _rowPainter As ListRowPainter
        Private _scroll As SkiaScroll.SkiaScrollAdapter
        Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
        Private ReadOnly _virtualization As New Virtualization.DRAVOLIOLinearVirtualizationConsumerCoordinator()
        ''' <summary>
        ''' Row indices into _items, with -1 meaning none. The item-collection methods shift or
        ''' clear them on every removal or clear.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Row height in pixels from the last frame, 42 until the first render. It is the wheel
        ''' step and the virtualization row size between frames.
        ''' </summary>
        Private _lastRowH As Single = 42.0F
        Private _isOverScrollbar As Boolean = False
        ''' <summary>
        ''' Host is the padded surface and content is the host minus the scroll rail. Empty means no
        ''' rows were laid out in the last frame, which turns off hit testing.
        ''' </summary>
        Private _lastHost As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
        Private _lastContent As SkiaSharp.SKRect = SkiaSharp.SKRect.Empty
        Private _lastLayoutPlan As DRAVOLIOListBoxLayoutPlan = Nothing
        Private _lastVirtualizationPlan As Virtualization.DRAVOLIOVirtualizationRealizationPlan
        ''' <summary>
        ''' Bumped on every item change and stamped into the virtualization environment so it can
        ''' detect changes to the list.
        ''' </summary>
        Private _itemCollectionRevision As Integer

        Public Sub New()
            _itemsView = _items.AsReadOnly()
            _lastVirtualizationPlan = Nothing
            _itemCollectionRevision = 0
        End Sub

        Protected Overrides Sub Render(canvas As SkiaSharp.SKCanvas, ctx As ZenleNor.Theming.JalriRexContext, pixelBounds As SkiaSharp.SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Bounds of 1 px or less in either dimension draw nothing.
            If pixelBounds.Width <= 1 OrElse pixelBounds.Height <= 1 Then Return

            EnsureRenderResources(ctx)

            Dim dpi = General.PixelSnap.SafeDpi(ctx.Dpi)

            Dim theme = ctx.Theme
            If theme Is Nothing Then
                Return
            End If

            Dim frameSurface = ZenleNor.Theming.DRAVOLIOAppThemeContracts.Families(theme).FrameSurface
            If frameSurface Is Nothing Then
                Return
            End If

            Dim surfaceMetrics = General.DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim surfaceRect = General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, surfaceMetrics)
            ' A collapsed plan resets transient state and returns before anything, including the
            ' frame, is drawn.
            _lastLayoutPlan = DRAVOLIOListBoxLayoutPlan.Create(ctx, surfaceRect, SizeIntent)
            If _lastLayoutPlan IsNot Nothing AndAlso _lastLayoutPlan.IsCollapsed Then
                ResetTransientState(dpi)
                Return
            End If

            If surfaceRect.Width <= 1 OrElse surfaceRect.Height <= 1 Then
                Return
            End If

            Dim radius = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, surfaceRect, dpi)
            radius = General.PixelSnap.SafeRadius(radius)

            ' The shadow is drawn only while the control is enabled.
            If Me.Enabled Then
                Dim shadowSpec = Architecture.DRAVOLIOShadowResolver.ResolveLayered(_contract)
                _shadowPainter.DrawLayeredShadow(canvas, surfaceRect, _contract, dpi, frameSurface.ShadowBase, shadowSpec)
            End If

            If _frameSurface IsNot Nothing Then
                ' The painter first tries the switchable viewport card surface. If that does not
                ' draw, it uses the standard frame at Level5 strength for both arguments. The
                ' plain round-rect fill is used only when no frame painter exists.
                If Not _frameSurface.TryDrawSwitchableViewportCardSurface(canvas, ctx, surfaceRect, radius, dpi, 1.0F) Then
                    _frameSurface.Draw(canvas, surfaceRect, radius, dpi, frameSurface, ZenleNor.Rendering.DRAVOLIOSurfaceFrameStrength.Level5, ZenleNor.Rendering.DRAVOLIOSurfaceFrameStrength.Level5)
                End If
            Else
                Using fill As New SkiaSharp.SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SkiaSharp.SKPaintStyle.Fill,
                    .Color = frameSurface.FallbackFill
                }
                    canvas.DrawRoundRect(surfaceRect, radius, radius, fill)
                End Using
            End If

            ' An empty list shows just the frame, and transient state is reset so stale hover or
            ' press cannot survive.
            If _items.Count <= 0 Then
                ResetTransientState(dpi)
                Return
            End If

            ' Padding and row height come from the layout plan, or else from the collection tokens
            ' at the current DPI.
            Dim padding As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.SurfacePaddingPx, Values.CollectionTokens.SurfacePaddingPx(dpi))
            Dim rowH As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.RowHeightPx, Values.CollectionTokens.RowHeightPx(Values.DRAVOLIOListTreeIconSizeMode.Medium, dpi))
            _lastRowH = System.Math.Max(1.0F, rowH)

            Dim hostRect = General.PixelSnap.SnapRectHalf(General.PixelSnap.InsetAll(surfaceRect, padding))
            ' A padded host of 8 px or less in either dimension is too small for rows, so only the
            ' frame is kept.
            If hostRect.Width <= 8 OrElse hostRect.Height <= 8 Then
                ResetTransientState(dpi)
                Return
            End If

            Dim contentRect = Scroll.ScrollRailPolicy.Build(hostRect, dpi).ContentRect
            _lastHost = hostRect
            _lastContent = contentRect

            ' The extent must be computed before _scroll.Update, and the viewport plan is taken
            ' after it, so the plan reads the adapter's offset for this frame's extent.
            Dim totalContentHeightPx As Single = PrepareLinearVirtualization(ctx, hostRect, _items.Count, _lastRowH)
            _scroll.Update(hostRect, dpi, totalContentHeightPx)
            _lastVirtualizationPlan = UpdateLinearVirtualizationViewport(hostRect)

            ' The clip is the snapped surface inset by the ring path inset, at least 1 px. Its
            ' corner radius is reduced for the same inset so the rows stay inside the frame's
            ' rounded border.
            Dim clipMetrics = General.DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim clipSurfaceRect = General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(surfaceRect, clipMetrics)
            Dim clipSurfaceRadius = General.PixelSnap.SafeRadius(Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, clipSurfaceRect, dpi))
            Dim clipInset = Math.Max(1.0F, clipMetrics.RingPathInsetPx)
            Dim clipRect = clipSurfaceRect
            clipRect.Inflate(-clipInset, -clipInset)
            clipRect = General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(clipRect, clipMetrics)
            Dim clipInnerRadius = General.CornerRadii.ResolveInsetRadiusPx(clipSurfaceRadius, clipInset)

            ' The canvas state is saved before clipping, and RestoreToCount at the end removes the
            ' clip for later drawing.
            Dim save = canvas.Save()
            ' A clip rect of 2 px or less is skipped and rows are drawn unclipped.
            If clipRect.Width > 2 AndAlso clipRect.Height > 2 Then
                Using clipPath As New SkiaSharp.SKPath()
                    clipPath.AddRoundRect(clipRect, clipInnerRadius, clipInnerRadius)
                    canvas.ClipPath(clipPath, SkiaSharp.SKClipOperation.Intersect, True)
                End Using
            End If

            ' Rows are drawn through the GetItemText callback, which turns an out-of-range index
            ' into an empty string. The realization plan limits drawing to the visible rows.
            ListRenderEngine.RenderRows(
                _rowContract,
                canvas,
                ctx,
                _items.Count,
                AddressOf GetItemText,
                contentRect,
                _rowPainter,
                _scroll,
                dpi,
                _lastRowH,
                _hoverIndex,
                _selectedIndex,
                _pressedIndex,
                _lastVirtualizationPlan
            )

            ' The scrollbar is drawn after the rows and inside the clip, highlighted according to
            ' the last hover state.
            _scroll.Draw(canvas, Me._isOverScrollbar)
            canvas.RestoreToCount(save)
        End Sub

    End Class
End Namespace
