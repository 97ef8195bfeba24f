' Draws the popup each frame and, while doing so, rebuilds the layout state that input handling
' reads. RenderFloat records the bounds, ensures a scroll adapter exists and builds metrics
' through the injected layout builder. It paints the shadow and frame in surface coordinates, then
' translates into local coordinates and clips to the rounded interior. Next it stores the row,
' item and track rectangles, updates the scroll range through the virtualization coordinator, and
' paints the realized rows and the scrollbar. Scroll requests left pending by construction or
' SyncSelectedIndexFromOwner are applied here, once the total extent is known. Canvas state is
' saved and restored around the local drawing.
Option Strict On
Option Explicit On

Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components.ListPopup

    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent

        Friend Sub RenderFloat(
        canvas As SKCanvas,
        ctx As JalriRexContext,
        boundsPx As SKRect) Implements ZenleNor.FloatRuntime.IMASFloatRenderableContent.RenderFloat

            If _disposed Then Return
            If canvas Is Nothing Then Return
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            Dim renderCtx As JalriRexContext = ctx
            ' A null runtime context falls back to the live provider, and then to the constructor
            ' context.
            If renderCtx Is Nothing Then renderCtx = ResolveContext()
            If renderCtx Is Nothing Then Return

            Dim dpi As Single = ZenleNor.General.PixelSnap.SafeDpi(renderCtx.Dpi)

            ' The bounds are stored before the remaining checks, so ToLocalPoint uses this frame's
            ' origin even when drawing stops early.
            _lastBounds = boundsPx
            EnsureScrollForContext(renderCtx)
            If _scroll Is Nothing Then Return

            Dim totalItems As Integer = ItemCount()
            If totalItems <= 0 Then
                ' Only the empty-list case clears the stored rectangles. The other early returns
                ' leave the previous frame's rectangles in place.
                ClearRuntimeRects()
                Return
            End If

            Dim appTheme = renderCtx.Theme
            If appTheme Is Nothing Then Return

            Dim surfaceTheme = DRAVOLIOAppThemeContracts.Families(appTheme).FrameSurface
            If surfaceTheme Is Nothing Then Return

            ' The builder receives the bounds size converted with CInt, which rounds to the
            ' nearest integer, so a width of 240.6 becomes 241.
            PrepareLayout(boundsPx, dpi, totalItems)

            ' The same GetMetrics call is repeated in ApplyInteriorClip with the local rectangle,
            ' so the clip lines up with the frame painted here.
            Dim surfaceMetrics = ZenleNor.General.DRAVOLIOSurfaceInteractionRing.GetMetrics(
                            dpi,
                            -1.0F, -1.0F, -1.0F, -1.0F)
            Dim baseRect = ZenleNor.General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(boundsPx, surfaceMetrics)
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return

            Dim radiusPx As Single = ZenleNor.Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, baseRect, dpi)
            radiusPx = ZenleNor.General.PixelSnap.SafeRadius(radiusPx)

            DrawFloatSurface(canvas, renderCtx, baseRect, radiusPx, dpi, surfaceTheme)

            ' Everything after Translate is in popup-local coordinates, the same space
            ' ToLocalPoint produces, so the stored rectangles match input points.
            Dim saveCount As Integer = canvas.Save()
            canvas.Translate(boundsPx.Left, boundsPx.Top)
            ApplyInteriorClip(canvas, boundsPx.Width, boundsPx.Height, radiusPx, dpi)

            ' The rectangles must be assigned before UpdateScrollHost, because it reads _rowsHost
            ' and _scrollTrack from this frame.
            AssignRuntimeRects()
            UpdateScrollHost(renderCtx, dpi, totalItems)
            RenderScrollableListContent(canvas, renderCtx, dpi, totalItems)

            canvas.RestoreToCount(saveCount)
        End Sub

        Private Sub PrepareLayout(
        boundsPx As SKRect,
        dpi As Single,
        totalItems As Integer)

            ' The result replaces _metrics entirely. Row height, areas and track all come from it
            ' and are read by both rendering and input.
            _metrics = _layoutBuilder(
            _contract,
            CInt(boundsPx.Width),
            CInt(boundsPx.Height),
            dpi,
            totalItems)
        End Sub

        Private Sub DrawFloatSurface(
        canvas As SKCanvas,
        ctx As JalriRexContext,
        baseRectPx As SKRect,
        radiusPx As Single,
        dpi As Single,
        surfaceTheme As IMASFrameSurfaceTheme)

            _shadowPainter.DrawLayeredShadow(
                canvas,
                baseRectPx,
                _contract,
                dpi,
                surfaceTheme.ShadowBase,
                ZenleNor.Architecture.DRAVOLIOShadowResolver.ResolveLayered(_contract))

            ' When the switchable popup surface draws successfully, the standard frame is skipped.
            ' The shadow above is drawn in either case.
            If _frameSurface.TryDrawSwitchableFloatingPopupSurface(canvas, ctx, baseRectPx, radiusPx, dpi, 1.0F) Then Return

            _frameSurface.Draw(
                canvas,
                baseRectPx,
                radiusPx,
                dpi,
                surfaceTheme,
                ZenleNor.Rendering.DRAVOLIOSurfaceFrameStrength.Level5,
                ZenleNor.Rendering.DRAVOLIOSurfaceFrameStrength.Level5)
        End Sub

        Private Sub ApplyInteriorClip(
        canvas As SKCanvas,
        localWidth As Single,
        localHeight As Single,
        radiusPx As Single,
        dpi As Single)

            Dim metrics = ZenleNor.General.DRAVOLIOSurfaceInteractionRing.GetMetrics(
            dpi,
            -1.0F, -1.0F, -1.0F, -1.0F)

            Dim baseRect = ZenleNor.General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(
            New SKRect(0.0F, 0.0F, localWidth, localHeight),
            metrics)

            ' The clip is inset by at least 1 px, and its corner radius is derived from the
            ' surface radius and that inset. If the inset leaves 2 px or less in either direction,
            ' no clip is applied.
            Dim insetPx As Single = Math.Max(1.0F, metrics.RingPathInsetPx)
            Dim clipRect As SKRect = baseRect
            clipRect.Inflate(-insetPx, -insetPx)
            clipRect = ZenleNor.General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(clipRect, metrics)

            Dim clipRadiusPx As Single =
            ZenleNor.General.CornerRadii.ResolveInsetRadiusPx(
                radiusPx,
                insetPx)

            If clipRect.Width > 2.0F AndAlso clipRect.Height > 2.0F Then
                Using clipPath As New SKPath()
                    clipPath.AddRoundRect(clipRect, clipRadiusPx, clipRadiusPx, SKPathDirection.Clockwise)
                    canvas.ClipPath(clipPath, SKClipOperation.Intersect, True)
                End Using
            End If
        End Sub

        Private Sub AssignRuntimeRects()
            _rowsHost = _metrics.RowsArea
            _itemsArea = _metrics.ItemsArea
            _scrollTrack = _metrics.ScrollTrack
        End Sub

        Private Sub UpdateScrollHost(
        ctx As JalriRexContext,
        dpi As Single,
        totalItems As Integer)

            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            If _scroll Is Nothing Then Return

            ' The revision changes only when the item count changes. It goes into the environment
            ' stamp together with the context and the rows-host size before the coordinator
            ' evaluates it.
            RefreshItemCollectionRevision(totalItems)
            EnsureLinearVirtualizationConfigured(totalItems, rowH)

            Dim environmentStamp = ZenleNor.Virtualization.DRAVOLIOLinearVirtualizationConsumerCoordinator.CreateEnvironmentStamp(
                ctx,
                _itemCollectionRevision,
                ZenleNor.Virtualization.DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(
                    _rowsHost.Width,
                    _rowsHost.Height),
                _rowsHost.Height)

            _virtualization.EvaluateEnvironment(environmentStamp)

            Dim totalExtent As Single = _virtualization.ResolveTotalExtent()
            ' The scroll host is the track when the layout has one, otherwise the rows area.
            _scroll.Update(
                ResolveScrollHostRect(),
                dpi,
                totalExtent)

            ' NaN means no pending offset. A pending offset is applied once as a 1 px span made
            ' visible, and is reset even if that fails.
            If Not Single.IsNaN(_pendingScrollOffset) Then
                Try
                    _scroll.EnsureVisible(_pendingScrollOffset, _pendingScrollOffset + 1.0F)
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIODropDownListFloatContent.RestoreScrollOffset",
                    "UpdateScrollHost")
                Finally
                    _pendingScrollOffset = Single.NaN
                End Try
            End If

            ' Runs after _scroll.Update, so the selected row's target offset is resolved against
            ' this frame's extent and viewport. The flag is reset even on failure, so the scroll
            ' happens at most once per request.
            If _pendingEnsureSelectedVisible Then
                Try
                    EnsureSelectedRowVisible(rowH)
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIODropDownListFloatContent.EnsureSelectedVisible",
                    "UpdateScrollHost")
                Finally
                    _pendingEnsureSelectedVisible = False
                End Try
            End If

            ' The plan is computed last, from the offset after any pending scrolls, so the rows
            ' painted below reflect the final position.
            _lastVirtualizationPlan = _virtualization.UpdateViewport(
                _scroll.Offset,
                Math.Max(0.0F, _rowsHost.Height))
        End Sub

        Private Sub RenderScrollableListContent(
        canvas As SKCanvas,
        ctx As JalriRexContext,
        dpi As Single,
        totalItems As Integer)

            If _scroll Is Nothing Then Return

            Dim rowH As Single = Math.Max(1.0F, _metrics.RowH)
            ListRenderEngine.RenderRows(
        _contract,
        canvas,
        ctx,
        ItemCount(),
        AddressOf GetItemTextSafe,
        _itemsArea,
        _rowPainter,
        _scroll,
        dpi,
        rowH,
        _hoverIndex,
        _selectedIndex,
        -1,
        _lastVirtualizationPlan)

            ' Without a track in the layout no scrollbar is drawn, but the rows above are still
            ' painted.
            If _scrollTrack.IsEmpty Then Return

            _scroll.Draw(canvas, _isOverScrollbar)
        End Sub
    End Class

End Namespace
