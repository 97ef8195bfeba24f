Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Behaviors
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Controls
Imports ZenleNor.General
Imports ZenleNor.Icons
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.Diagnostics
Imports ZenleNor.Scroll
Imports ZenleNor.Performance

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Rendering "


#Region " Render "

    ''' <summary>
    ''' Each frame rebuilds the layout plan and caches the host, header, rows and rail rects. Input
    ''' handlers hit test against those caches until the next paint.
    ''' </summary>
    Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
        ' Nothing is painted for a missing canvas or context, or for bounds of 1 px or less in
        ' either direction; the same 1 px threshold guards every rect used below.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return
        End If

        ' Creates the scroll adapter and row painter before anything below reads them.
        EnsureRuntime(ctx)

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        ' The four optional metric values are passed as -1, the same call ResolveViewportHostRect
        ' makes when it has no padding, so both places snap a rect identically.
        Dim interactionMetrics As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)

        ' The snapped host rect is cached in a field because DrawContainer paints the shadow and
        ' card on it later in this method, and the viewport host is derived from it.
        _lastHostRectPx = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(pixelBounds, interactionMetrics)

        If _lastHostRectPx.Width <= 1.0F OrElse _lastHostRectPx.Height <= 1.0F Then
            Return
        End If

        ' Turns the dip settings into pixel metrics for this frame. It becomes _lastLayoutPlan,
        ' which geometry helpers read until the next paint.
        _lastLayoutPlan = DRAVOLIOListViewLayoutPlan.Create(
            ctx,
            _lastHostRectPx,
            SizeIntent,
            _viewMode,
            _rowHeightDip,
            _headerHeightDip,
            _itemIconSizeDip)

        ' When the plan collapses, all cached rects are cleared, so hit tests miss until space
        ' returns.
        If _lastLayoutPlan IsNot Nothing AndAlso _lastLayoutPlan.IsCollapsed Then
            _lastHeaderRectPx = SKRect.Empty
            _lastRowsViewportPx = SKRect.Empty
            _lastContentRectPx = SKRect.Empty
            _lastRailRectPx = SKRect.Empty
            Return
        End If

        ' The viewport host is the host rect inset by the chrome padding; for Transparent chrome
        ' it is only snapped, so content reaches the host edge.
        Dim viewportHost As SKRect = ResolveViewportHostRect(_lastHostRectPx, dpi, _lastLayoutPlan)

        If viewportHost.Width <= 1.0F OrElse viewportHost.Height <= 1.0F Then
            Return
        End If

        ' Header height is reserved only in Details with at least one column.
        Dim headerH As Single = 0.0F
        If _viewMode = DRAVOLIOListViewMode.Details AndAlso _columns.Count > 0 Then
            headerH = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.HeaderHeightPx, 0.0F)
        End If

        ' The body starts below the header band; in modes other than Details headerH is 0, so the
        ' body is the whole viewport host.
        Dim viewportBody As New SKRect(
            viewportHost.Left,
            viewportHost.Top + headerH,
            viewportHost.Right,
            viewportHost.Bottom)

        If viewportBody.Width <= 1.0F OrElse viewportBody.Height <= 1.0F Then
            Return
        End If

        ' The rail is split off the body; rows use only the content part.
        Dim railMetrics As ZenleNor.Scroll.ScrollRailPolicy.Metrics = ZenleNor.Scroll.ScrollRailPolicy.Build(viewportBody, dpi)
        ' The cached rail rect decides at the end of this method whether the scrollbar is drawn,
        ' and the content rect becomes the area rows and columns are laid out in.
        _lastRailRectPx = railMetrics.RailRect
        _lastContentRectPx = railMetrics.ContentRect

        ' Header and rows share the content rect's horizontal extent, which keeps header and body
        ' column rects aligned.
        If headerH > 0.0F Then
            _lastHeaderRectPx = New SKRect(railMetrics.ContentRect.Left, viewportHost.Top, railMetrics.ContentRect.Right, viewportHost.Top + headerH)
            _lastRowsViewportPx = railMetrics.ContentRect
        Else
            _lastHeaderRectPx = SKRect.Empty
            _lastRowsViewportPx = railMetrics.ContentRect
        End If

        ' Content height comes from a plan built with the offset before this update; the plan is
        ' rebuilt below once the scroll adapter has the new extent.
        Dim contentH As Single = ResolveViewContentHeight(ctx, dpi)

        ' The content height computed above is handed to the scroll adapter together with the body
        ' rect and dpi; without an adapter no update happens and the plans keep what
        ' ResolveViewContentHeight built.
        If _scroll IsNot Nothing Then
            _scroll.Update(viewportBody, dpi, contentH)

            ' Plans are refreshed after the scroll update, so they read the updated offset.
            If IsSharedLinearVirtualizationMode() Then
                ' For linear modes the refresh returns the plan's total extent directly; for
                ' LargeIcon the extent is read from the returned plan when there is one.
                contentH = RefreshListViewVirtualizationPlan(ctx, dpi)
            ElseIf DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLargeIconController(_viewMode) Then
                Dim largePlan As ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan = RefreshLargeIconVirtualizationPlan(ctx, dpi)
                If largePlan IsNot Nothing Then
                    contentH = largePlan.TotalExtentPx
                End If
            End If
        End If

        ' Draw order: container, mode content, rename editor, then the scrollbar on top.
        DrawContainer(canvas, ctx, dpi)

        ' List mode and any other value not named here fall through to DrawListRows, which paints
        ' plain text rows through the row painter.
        Select Case _viewMode
            Case DRAVOLIOListViewMode.Details
                DrawHeader(canvas, ctx, dpi)
                DrawDetailsRows(canvas, ctx, dpi)
            Case DRAVOLIOListViewMode.LargeIcon
                DrawLargeIconItems(canvas, ctx, dpi)
            Case DRAVOLIOListViewMode.Tiles
                DrawTileItems(canvas, ctx, dpi)
            Case Else
                DrawListRows(canvas, ctx, dpi)
        End Select

        ' Draw the inline rename editor after all item content so it appears
        ' on top of the list rows.
        DrawInlineRenameEditor(canvas, ctx, dpi)

        ' Without a rail of usable size the scrollbar is skipped entirely; its hover look comes
        ' from _scrollInteraction, not from the rows.
        If _scroll IsNot Nothing AndAlso _lastRailRectPx.Width > 1.0F AndAlso _lastRailRectPx.Height > 1.0F Then
            _scroll.Draw(canvas, _scrollInteraction.IsHover)
        End If
    End Sub

    ''' <summary>
    ''' Standalone and Embedded use the plan padding (8 dip without a plan). Transparent has none
    ''' and only snaps the rect.
    ''' </summary>
    Private Function ResolveViewportHostRect(surfaceRect As SKRect, dpi As Single, plan As DRAVOLIOListViewLayoutPlan) As SKRect
        ' A degenerate surface returns an empty rect, which Render treats as too small and stops
        ' painting.
        If surfaceRect.Width <= 1.0F OrElse surfaceRect.Height <= 1.0F Then
            Return SKRect.Empty
        End If

        Dim padPx As Single
        ' Embedded and the default branch compute the same padding, so only Transparent differs
        ' here; the visual difference between Standalone and Embedded lives in DrawContainer.
        Select Case _chromeMode
            Case DRAVOLIOListViewChromeMode.Embedded
                padPx = If(plan IsNot Nothing, plan.SurfacePaddingPx, CollectionTokens.SurfaceInnerPaddingDip * dpi)

            Case DRAVOLIOListViewChromeMode.Transparent
                padPx = 0.0F

            Case Else
                padPx = If(plan IsNot Nothing, plan.SurfacePaddingPx, CollectionTokens.SurfaceInnerPaddingDip * dpi)
        End Select

        ' Zero padding, from Transparent or from a plan whose padding is zero, snaps the rect the
        ' same way Render snaps the host rect, so the viewport matches the host exactly.
        If padPx <= 0.0F Then
            Return DRAVOLIOSurfaceInteractionRing.SnapBaseRect(surfaceRect, DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F))
        End If

        ' Example: at dpi 1.5 without a plan the padding is 8 × 1.5 = 12 px on every side, and the
        ' inset rect is then snapped to half pixels.
        Return PixelSnap.SnapRectHalf(PixelSnap.InsetAll(surfaceRect, padPx))
    End Function

    Private Sub DrawContainer(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single)
        ' Transparent draws no container at all.
        If _chromeMode = DRAVOLIOListViewChromeMode.Transparent Then
            Return
        End If

        Dim appTheme As IMASAppTheme = ctx.Theme

        ' A missing theme or frame surface family skips the whole container, shadow included, so
        ' the list paints straight onto whatever is behind it.
        If appTheme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(appTheme).FrameSurface Is Nothing Then
            Return
        End If

        Dim frame As IMASFrameSurfaceTheme = DRAVOLIOAppThemeContracts.Families(appTheme).FrameSurface
        ' The foundation surface is needed only for the shadow; when it is Nothing the shadow is
        ' skipped but the card is still painted.
        Dim surface As IMASFoundationSurfaceTheme = DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface

        ' Only Standalone gets a shadow. After the Transparent return, the card below is painted
        ' for Standalone alone; Embedded gets padding only.
        If _chromeMode = DRAVOLIOListViewChromeMode.Standalone AndAlso surface IsNot Nothing Then
            _shadow.DrawLayeredShadow(canvas, _lastHostRectPx, _contract, dpi, surface)
        End If

        If _chromeMode <> DRAVOLIOListViewChromeMode.Embedded Then
            ' The corner radius is resolved from the contract and the host rect by the same
            ' resolver DrawListRows uses for its rounded clip.
            Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, _lastHostRectPx, dpi)

            ' Falls back to the plain frame painter when the switchable card surface declines.
            If Not _surface.TryDrawSwitchableViewportCardSurface(canvas, ctx, _lastHostRectPx, radiusPx, dpi) Then
                _surface.Draw(canvas, _lastHostRectPx, radiusPx, dpi, frame)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rows come from the virtualization plan, not from the full item list.
    ''' </summary>
    Private Sub DrawListRows(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single)
        ' Both are created by EnsureRuntime at the start of Render; if either is missing there is
        ' nothing to paint rows with.
        If _rowPainter Is Nothing OrElse _scroll Is Nothing Then
            Return
        End If

        If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then
            Return
        End If

        If _items.Count <= 0 Then
            Return
        End If

        ' The save count is restored in Finally, so the clip is undone even when painting a row
        ' throws.
        Dim save As Integer = canvas.Save()
        Try
            ' Clips to the rows viewport with rounded corners so rows do not paint over the card
            ' edge.
            Dim clipRadiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, _lastRowsViewportPx, dpi)
            Using rr As New SKRoundRect()
                ' All four corners get the same radius, resolved for the rows viewport rather than
                ' the host, so the clip follows the inner edge of the card.
                rr.SetRectRadii(_lastRowsViewportPx, New SKPoint() {
                    New SKPoint(clipRadiusPx, clipRadiusPx),
                    New SKPoint(clipRadiusPx, clipRadiusPx),
                    New SKPoint(clipRadiusPx, clipRadiusPx),
                    New SKPoint(clipRadiusPx, clipRadiusPx)
                                })

                canvas.ClipRoundRect(rr, SKClipOperation.Intersect, True)
            End Using

            ' Normally returns the plan built earlier in this Render; it is rebuilt only when
            ' missing or empty, and never comes back as Nothing.
            Dim virtualPlan As ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan = EnsureListViewVirtualizationPlan(ctx, dpi)
            ' The offset read here is the one the scroll adapter holds after this frame's Update,
            ' the same one the plan was built with.
            Dim offset As Single = ResolveScrollOffsetPx()

            ' Requests must be in ascending offset order, because the loop stops at the first one
            ' below the viewport.
            For Each request As ZenleNor.Virtualization.DRAVOLIOVirtualizationItemRequest In virtualPlan.Requests
                Dim i As Integer = request.Index
                ' Requests whose index falls outside the item list are skipped rather than
                ' indexing past the end.
                If i < 0 OrElse i >= _items.Count Then
                    Continue For
                End If

                Dim item As DRAVOLIOListViewItem = _items(i)
                ' Extents are treated as at least 1 px.
                Dim rowH As Single = Math.Max(1.0F, request.ExtentPx)
                ' OffsetPx is in content space; subtracting the scroll offset moves it into the
                ' viewport.
                Dim top As Single = _lastRowsViewportPx.Top - offset + request.OffsetPx

                ' Example: viewport top 100, scroll offset 250 and request offset 200 with extent
                ' 40 give top 50 and bottom 90, above the viewport, so the row is skipped; request
                ' offset 300 gives top 150 and is drawn.
                If top + rowH < _lastRowsViewportPx.Top Then
                    Continue For
                End If

                If top > _lastRowsViewportPx.Bottom Then
                    Exit For
                End If

                ' Group headers span the full viewport width and get no interaction state.
                If item IsNot Nothing AndAlso item.IsGroupHeader Then
                    Dim groupRect As New SKRect(_lastRowsViewportPx.Left, top, _lastRowsViewportPx.Right, top + rowH)
                    DrawGroupHeaderRow(canvas, ctx, dpi, groupRect, item.Text)
                    Continue For
                End If

                ' The row painter takes the MelneZa state, so the row's interaction state is
                ' translated before drawing.
                Dim rowState As ZenleNor.Architecture.MelneZaState = ResolveRowMelneZaState(ResolveRowState(i))
                ' Row metrics receive the row index and item count as well as the viewport, top
                ' and height.
                Dim rowMetrics As ListRowLayout.RowMetrics =
                    ListRowLayout.BuildRowMetrics(_rowContract, _lastRowsViewportPx, top, rowH, dpi, i, _items.Count)

                ' Null items are not filtered here; they reach the painter with whatever text
                ' GetItemText returns for that index.
                _rowPainter.DrawRow(
                    canvas,
                    ctx,
                    rowMetrics,
                    dpi,
                    GetItemText(i),
                    rowState,
                    _rowContract)
            Next
        Finally
            canvas.RestoreToCount(save)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the plan the same way as List mode, then draws per-column cells.
    ''' </summary>
    Private Sub DrawDetailsRows(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single)
        If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then
            Return
        End If

        If _scroll Is Nothing OrElse _items.Count <= 0 Then
            Return
        End If

        ' Column rects come from the rows viewport, which has the same horizontal extent as the
        ' header.
        Dim columnRects As List(Of SKRect) = BuildColumnRects(_lastRowsViewportPx, dpi)
        ' Unlike List mode, an empty plan ends painting early, before the canvas is saved or
        ' clipped.
        Dim plan As ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan = EnsureListViewVirtualizationPlan(ctx, dpi)
        If plan Is Nothing OrElse plan.IsEmpty Then
            Return
        End If

        Dim offset As Single = ResolveScrollOffsetPx()
        Dim save As Integer = canvas.Save()

        Try
            ' Details clips to a plain antialiased rect, without the rounded corners List mode
            ' uses.
            canvas.ClipRect(_lastRowsViewportPx, SKClipOperation.Intersect, True)

            For Each request As ZenleNor.Virtualization.DRAVOLIOVirtualizationItemRequest In plan.Requests
                Dim i As Integer = request.Index
                If i < 0 OrElse i >= _items.Count Then
                    Continue For
                End If

                Dim item As DRAVOLIOListViewItem = _items(i)
                Dim rowH As Single = Math.Max(1.0F, request.ExtentPx)
                ' Same arithmetic as List mode: the request's content-space offset minus the
                ' scroll offset, anchored at the viewport top.
                Dim top As Single = _lastRowsViewportPx.Top - offset + request.OffsetPx

                If top + rowH < _lastRowsViewportPx.Top Then
                    Continue For
                End If

                If top > _lastRowsViewportPx.Bottom Then
                    Exit For
                End If

                If item IsNot Nothing AndAlso item.IsGroupHeader Then
                    Dim groupRect As New SKRect(_lastRowsViewportPx.Left, top, _lastRowsViewportPx.Right, top + rowH)
                    DrawGroupHeaderRow(canvas, ctx, dpi, groupRect, item.Text)
                    Continue For
                End If

                ' The interaction state is looked up by row index and drives the background;
                ' DrawDetailsRowCells looks the state up again for the text colour.
                Dim state As DRAVOLIOVisualInteractionState = ResolveRowState(i)
                Dim metrics As ListRowLayout.RowMetrics =
                    ListRowLayout.BuildRowMetrics(_rowContract, _lastRowsViewportPx, top, rowH, dpi, i, _items.Count)

                ' The background is painted before the cells, so text, icon and separators sit on
                ' top of the fill and border.
                DrawDetailsRowBackground(canvas, ctx, dpi, metrics, state)
                DrawDetailsRowCells(canvas, ctx, dpi, metrics, columnRects, item)
            Next
        Finally
            canvas.RestoreToCount(save)
        End Try
    End Sub

    ''' <summary>
    ''' Rows in the resting state still get the theme's row fill and border whenever their alpha is
    ''' non-zero.
    ''' </summary>
    Private Sub DrawDetailsRowBackground(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single, metrics As ZenleNor.Components.ListPopup.ListRowLayout.RowMetrics, state As DRAVOLIOVisualInteractionState)
        Dim appTheme As IMASAppTheme = ctx.Theme

        ' Without a list theme family or a row surface, nothing is painted for the row background.
        If appTheme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(appTheme).List Is Nothing Then
            Return
        End If

        Dim list = DRAVOLIOAppThemeContracts.Families(appTheme).List
        Dim rowSurface As DRAVOLIOListRowSurfaceTheme = list.RowSurface

        If rowSurface Is Nothing Then
            Return
        End If

        Dim baseFill As SKColor = rowSurface.Fill
        Dim baseBorder As SKColor = rowSurface.Border
        ' Fill and border start from the theme's row surface colours and are adjusted for the
        ' state by the overlay rules in ResolveRowFillColor and ResolveRowBorderColor.
        Dim fill As SKColor = ResolveRowFillColor(baseFill, appTheme, state)
        Dim border As SKColor = ResolveRowBorderColor(baseBorder, appTheme, state)

        ' A fully transparent colour skips its draw entirely, so a theme can turn off the fill or
        ' the border by giving it alpha 0.
        If fill.Alpha > 0 Then
            Using p As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = fill
            }
                canvas.DrawRoundRect(metrics.BodyRect, metrics.RadiusPx, metrics.RadiusPx, p)
            End Using
        End If

        ' The border stroke is 0.9 dip with a floor of 1 px: 1.8 px at dpi 2, but still 1 px at
        ' dpi 1. The paint is disposed in Finally, like the Using blocks elsewhere.
        If border.Alpha > 0 Then
            Dim borderPaint As SKPaint = New SKPaint With {
            .IsAntialias = True,
            .IsDither = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 0.9F * dpi),
            .StrokeJoin = SKStrokeJoin.Round,
            .StrokeCap = SKStrokeCap.Round,
            .Color = border
            }

            Try
                canvas.DrawRoundRect(metrics.BodyRect, metrics.RadiusPx, metrics.RadiusPx, borderPaint)

            Finally
                If borderPaint IsNot Nothing Then
                    borderPaint.Dispose()
                End If
            End Try
        End If
    End Sub

    Private Sub DrawDetailsRowCells(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single, metrics As ListRowLayout.RowMetrics, columnsPx As List(Of SKRect), item As DRAVOLIOListViewItem)
        ' A null item or an empty column list draws no cells at all, leaving only the row
        ' background.
        If item Is Nothing OrElse columnsPx Is Nothing OrElse columnsPx.Count <= 0 Then
            Return
        End If

        Dim appTheme As IMASAppTheme = ctx.Theme

        If appTheme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(appTheme).List Is Nothing Then
            Return
        End If

        Dim list = DRAVOLIOAppThemeContracts.Families(appTheme).List
        Dim rowText As DRAVOLIOListRowTextTheme = list.RowText

        If rowText Is Nothing Then
            Return
        End If

        ' IndexOf is a linear scan, so each painted row costs O(n) in the item count.
        Dim idx As Integer = _items.IndexOf(item)
        ' An item that is not in the list falls back to Normal. When the same item sits in the
        ' list twice, IndexOf finds the first, so both rows take that row's state.
        Dim state As DRAVOLIOVisualInteractionState = If(idx >= 0, ResolveRowState(idx), DRAVOLIOVisualInteractionState.Normal)
        Dim textColor As SKColor = ResolveTextColor(rowText, appTheme, state)

        ' ci walks the visible columns in order, in step with the rects BuildColumnRects produced
        ' for the rows viewport.
        For ci As Integer = 0 To columnsPx.Count - 1
            Dim colRect As SKRect = columnsPx(ci)

            ' Cell text is inset by the left and right padding tokens and spans the full row body
            ' vertically.
            Dim textRect As New SKRect(
                colRect.Left + CollectionTokens.DetailsCellPadLeftDip * dpi,
                metrics.BodyRect.Top,
                colRect.Right - CollectionTokens.DetailsCellPadRightDip * dpi,
                metrics.BodyRect.Bottom)

            ' Only the first visible column shows the icon; its text starts 7 dip after the icon.
            If ci = 0 Then
                Dim iconRect As SKRect = ResolveItemIconRect(textRect, dpi)

                ' When the icon rect has no usable size, the icon is skipped and the text keeps
                ' the full padded cell width.
                If iconRect.Width > 1.0F AndAlso iconRect.Height > 1.0F Then
                    DrawItemIcon(canvas, item, iconRect, dpi)
                    textRect = New SKRect(iconRect.Right + CollectionTokens.IconTextGapDip * dpi, textRect.Top, textRect.Right, textRect.Bottom)
                End If
            End If

            ' ci is a visible index; the alignment comes from the actual column it maps to.
            Dim actualColumnIndex As Integer = GetActualColumnIndexFromVisibleIndex(ci)
            Dim align As TypographyTextPrimitives.TextAlign = TypographyTextPrimitives.TextAlign.Left

            ' A visible index that maps to no column keeps Left alignment; GetCellText is still
            ' called with that index.
            If actualColumnIndex >= 0 AndAlso actualColumnIndex < _columns.Count Then
                Select Case _columns(actualColumnIndex).TextAlign
                    Case DRAVOLIOListViewColumnTextAlign.Center
                        align = TypographyTextPrimitives.TextAlign.Center
                    Case DRAVOLIOListViewColumnTextAlign.Right
                        align = TypographyTextPrimitives.TextAlign.Right
                    Case Else
                        align = TypographyTextPrimitives.TextAlign.Left
                End Select
            End If

            ' Each cell is drawn on one line in the Body style, using the colour resolved once for
            ' the whole row.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                item.GetCellText(actualColumnIndex),
                textRect,
                dpi,
                ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                textColor,
                align,
                False)

            ' Separators sit on the left edge of every column after the first.
            If ci > 0 Then
                ' Body separators use the hairline at alpha 16, fainter than the header's 34, and
                ' are inset 4 dip from the top and bottom of the row body.
                Using sep As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = False,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                    .Color = list.Surface.BorderHairline.WithAlpha(16)
                }
                    canvas.DrawLine(
                        PixelSnap.SnapHalf(colRect.Left),
                        metrics.BodyRect.Top + 4.0F * dpi,
                        PixelSnap.SnapHalf(colRect.Left),
                        metrics.BodyRect.Bottom - 4.0F * dpi,
                        sep)
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' Small text at reduced alpha, with a hairline 1 dip above the bottom, inset 10 dip on each
    ''' side.
    ''' </summary>
    Private Sub DrawGroupHeaderRow(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single, rowRect As SKRect, text As String)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse rowRect.Width <= 1.0F OrElse rowRect.Height <= 1.0F Then
            Return
        End If

        Dim appTheme As IMASAppTheme = ctx.Theme

        If appTheme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(appTheme).List Is Nothing Then
            Return
        End If

        Dim list = DRAVOLIOAppThemeContracts.Families(appTheme).List
        Dim lineColor As SKColor = list.Surface.BorderHairline
        Dim sepColor As SKColor = lineColor.WithAlpha(90)
        ' The colour comes from the context's primary text at alpha 190, not from the row text
        ' theme, so group headers do not change with row state.
        Dim textColor As SKColor = ctx.TextColorTheme.PrimaryText
        Dim headerTextColor As SKColor = textColor.WithAlpha(190)
        ' Text is inset 12 dip on each side, slightly more than the 10 dip inset of the hairline
        ' below it.
        Dim textRect As New SKRect(rowRect.Left + 12.0F * dpi, rowRect.Top, rowRect.Right - 12.0F * dpi, rowRect.Bottom)

        ' A Nothing title is drawn as an empty string rather than skipping the row, so the
        ' hairline still appears.
        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            If(text, String.Empty),
            textRect,
            dpi,
            ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
            headerTextColor,
            TypographyTextPrimitives.TextAlign.Left,
            False)

        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = sepColor
        }
            ' The y is snapped to a half pixel so a 1 px stroke lands on a single pixel row
            ' instead of blurring across two.
            Dim yLine As Single = PixelSnap.SnapHalf(rowRect.Bottom - 1.0F * dpi)
            canvas.DrawLine(rowRect.Left + 10.0F * dpi, yLine, rowRect.Right - 10.0F * dpi, yLine, paint)
        End Using
    End Sub

    Private Function ResolveItemRowHeightPx(index As Integer, dpi As Single) As Single
        ' dpi passes through SafeDpi first, so every fallback below scales with a sanitised value.
        Dim dpiSafe As Single = PixelSnap.SafeDpi(dpi)

        ' Group headers use the plan's header height, or 30 dip without a plan.
        If index >= 0 AndAlso index < _items.Count AndAlso _items(index) IsNot Nothing AndAlso _items(index).IsGroupHeader Then
            If _lastLayoutPlan IsNot Nothing Then
                Return _lastLayoutPlan.GroupHeaderRowHeightPx
            End If

            ' Math.Max of 28 and 30 dip is always 30 dip: 45 px at dpi 1.5.
            Return Math.Max(28.0F * dpiSafe, 30.0F * dpiSafe)
        End If

        ' Tiles use the tile row height. Other modes use the plan row height, or at least 28 dip
        ' without a plan.
        Select Case _viewMode
            Case DRAVOLIOListViewMode.Tiles
                ' Group headers were handled above, so in Tiles they keep the group header height
                ' rather than the tile height.
                Return ResolveTileRowHeight(dpiSafe)
            Case Else
                If _lastLayoutPlan IsNot Nothing Then
                    Return _lastLayoutPlan.RowHeightPx
                End If

                ' Example: a row height setting of 24 dip at dpi 1 gives 28 px, because 28 dip is
                ' the floor; 32 dip gives 32 px.
                Return Math.Max(28.0F * dpiSafe, _rowHeightDip * dpiSafe)
        End Select
    End Function

    ''' <summary>
    ''' Returns Nothing without a theme, and for the resting Enabled state.
    ''' </summary>
    Private Shared Function BuildRowOverlaySpec(rowState As DRAVOLIOVisualInteractionState, appTheme As IMASAppTheme) As DRAVOLIOVisualInteractionOverlaySpec
        If appTheme Is Nothing Then
            Return Nothing
        End If

        ' The row state is translated to the MelneZa state the resolver works with.
        Dim state As MelneZaState = ResolveRowMelneZaState(rowState)
        If state = MelneZaState.Enabled Then
            Return Nothing
        End If

        ' The method is Shared, so _rowContract must be a shared field, the same contract for
        ' every list view instance.
        Return MelneZaResolver.Build(_rowContract, state, appTheme, DRAVOLIOVisualInteractionIntent.Normal)
    End Function

    ''' <summary>
    ''' Normal and any unlisted state map to Enabled.
    ''' </summary>
    Private Shared Function ResolveRowMelneZaState(rowState As DRAVOLIOVisualInteractionState) As MelneZaState
        ' The five named states map one to one; everything else is treated as the resting Enabled
        ' state.
        Select Case rowState
            Case DRAVOLIOVisualInteractionState.Hover
                Return MelneZaState.Hovered
            Case DRAVOLIOVisualInteractionState.Pressed
                Return MelneZaState.Pressed
            Case DRAVOLIOVisualInteractionState.Selected
                Return MelneZaState.Selected
            Case DRAVOLIOVisualInteractionState.Focused
                Return MelneZaState.Focused
            Case DRAVOLIOVisualInteractionState.Disabled
                Return MelneZaState.Disabled
            Case Else
                Return MelneZaState.Enabled
        End Select
    End Function

#End Region

#Region " Header Rendering "

    ''' <summary>
    ''' Draws the header and caches its column rects for resize hit testing.
    ''' </summary>
    Private Sub DrawHeader(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single)
        ' Render leaves the header rect empty outside Details or without columns, so this returns
        ' early in those cases.
        If _lastHeaderRectPx.Width <= 1.0F OrElse _lastHeaderRectPx.Height <= 1.0F Then
            Return
        End If

        If _columns.Count <= 0 Then
            Return
        End If

        Dim appTheme As IMASAppTheme = ctx.Theme

        If appTheme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(appTheme).List Is Nothing Then
            Return
        End If

        Dim list = DRAVOLIOAppThemeContracts.Families(appTheme).List
        ' The fill lies 34 % of the way from the surface top colour to the mid colour, drawn at
        ' alpha 102.
        Dim fillTop As SKColor = ColorMath.Mix(list.Surface.SurfaceTop, list.Surface.SurfaceMid, 0.34F)
        Dim headerFill As SKColor = fillTop.WithAlpha(102)
        ' The line colour is the list hairline; the header underline uses it at alpha 92 and
        ' column separators at alpha 34.
        Dim lineColor As SKColor = list.Surface.BorderHairline
        Dim headerLine As SKColor = lineColor.WithAlpha(92)
        Dim textColor As SKColor = ctx.TextColorTheme.PrimaryText

        Using p As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = headerFill
        }
            ' The fill covers the whole header rect with square corners, under the underline,
            ' separators and labels.
            canvas.DrawRect(_lastHeaderRectPx, p)
        End Using

        Using pen As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = headerLine
        }
            ' The underline runs the full header width at the snapped bottom edge.
            canvas.DrawLine(_lastHeaderRectPx.Left, PixelSnap.SnapHalf(_lastHeaderRectPx.Bottom), _lastHeaderRectPx.Right, PixelSnap.SnapHalf(_lastHeaderRectPx.Bottom), pen)
        End Using

        ' The cached list is replaced each paint; resize hit tests between paints use these rects.
        Dim colRects As List(Of SKRect) = BuildColumnRects(_lastHeaderRectPx, dpi)
        _lastHeaderColumnRectsPx = colRects

        ' visualIndex is a visible position; the actual column is looked up below for its label
        ' and sort state.
        For visualIndex As Integer = 0 To colRects.Count - 1
            Dim colRect As SKRect = colRects(visualIndex)

            If visualIndex > 0 Then
                Using sep As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = False,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                    .Color = lineColor.WithAlpha(34)
                }
                    canvas.DrawLine(PixelSnap.SnapHalf(colRect.Left), _lastHeaderRectPx.Top + 4.0F * dpi, PixelSnap.SnapHalf(colRect.Left), _lastHeaderRectPx.Bottom - 4.0F * dpi, sep)
                End Using
            End If

            Dim actualColumnIndex As Integer = GetActualColumnIndexFromVisibleIndex(visualIndex)

            ' A visible position that maps to no column still gets its separator but no label or
            ' arrow.
            If actualColumnIndex >= 0 AndAlso actualColumnIndex < _columns.Count Then
                Dim drawSortIndicator As Boolean =
                    actualColumnIndex = _sortColumnIndex AndAlso _sortDirection <> DRAVOLIOListViewSortDirection.None

                ' A sorted column reserves 14 dip at the right for the arrow, so its text is cut
                ' short before it.
                Dim reservedSortWidth As Single = If(drawSortIndicator, 14.0F * dpi, 0.0F)
                ' Example: a sorted 120 px column at dpi 1 leaves 120 - 10 - 8 - 14 = 88 px for
                ' the label; unsorted, it gets 102 px.
                Dim textRect As New SKRect(
                    colRect.Left + 10.0F * dpi,
                    colRect.Top,
                    colRect.Right - 8.0F * dpi - reservedSortWidth,
                    colRect.Bottom)

                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    If(_columns(actualColumnIndex).Text, String.Empty),
                    textRect,
                    dpi,
                    ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                    textColor,
                    TypographyTextPrimitives.TextAlign.Left,
                    False)

                If drawSortIndicator Then
                    ' The arrow sits in a band 6 to 16 dip from the column's right edge.
                    Dim sortRect As New SKRect(
                        colRect.Right - 16.0F * dpi,
                        colRect.Top,
                        colRect.Right - CollectionTokens.SortArrowRightInsetDip * dpi,
                        colRect.Bottom)

                    ' The arrow uses the header text colour, which DrawSortArrow softens to alpha
                    ' 190.
                    DrawSortArrow(canvas, sortRect, dpi, textColor, _sortDirection)
                End If
            End If
        Next

        ' The resize cue is drawn last, over the separators, and reads the column rects cached
        ' just above in this paint.
        DrawColumnResizeCue(canvas, ctx, dpi)
    End Sub

    ''' <summary>
    ''' Ascending draws an upward triangle, Descending a downward one, at least 5 by 4 px.
    ''' </summary>
    Private Shared Sub DrawSortArrow(canvas As SKCanvas, rect As SKRect, dpi As Single, color As SKColor, direction As DRAVOLIOListViewSortDirection)
        If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
            Return
        End If

        ' None has no arrow, so nothing is drawn even when called for a sorted column.
        If direction = DRAVOLIOListViewSortDirection.None Then
            Return
        End If

        Dim x As Single = rect.MidX
        Dim y As Single = rect.MidY
        ' The triangle is 6 by 5 dip with floors of 5 and 4 px: 6 by 5 px at dpi 1, and 5 by 4 px
        ' at dpi 0.5.
        Dim w As Single = Math.Max(5.0F, 6.0F * dpi)
        Dim h As Single = Math.Max(4.0F, 5.0F * dpi)

        Using p As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .Color = color.WithAlpha(190)
        }
            Using path As New SKPath()
                If direction = DRAVOLIOListViewSortDirection.Ascending Then
                    ' Ascending: the apex is at the top centre and the base runs along the bottom.
                    path.MoveTo(x, y - h * 0.5F)
                    path.LineTo(x - w * 0.5F, y + h * 0.5F)
                    path.LineTo(x + w * 0.5F, y + h * 0.5F)
                Else
                    ' Descending: the base runs along the top and the apex is at the bottom
                    ' centre.
                    path.MoveTo(x - w * 0.5F, y - h * 0.5F)
                    path.LineTo(x + w * 0.5F, y - h * 0.5F)
                    path.LineTo(x, y + h * 0.5F)
                End If

                path.Close()
                canvas.DrawPath(path, p)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Marks the right edge of the dragged column, or of the hovered column when no drag is active.
    ''' </summary>
    Private Sub DrawColumnResizeCue(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse _lastHeaderRectPx.Width <= 1.0F OrElse _lastHeaderRectPx.Height <= 1.0F Then
            Return
        End If

        ' With no hovered column and no drag in progress there is no edge to mark.
        If _columnResize.HoverColumnIndex < 0 AndAlso Not _columnResize.IsDragging Then
            Return
        End If

        ' A drag in progress takes precedence over hover, so the cue stays on the dragged column
        ' even while the pointer passes others.
        Dim actualIndex As Integer = If(_columnResize.IsDragging, _columnResize.DragColumnIndex, _columnResize.HoverColumnIndex)

        If actualIndex < 0 Then
            Return
        End If

        ' Resize state holds actual column indices, while the cached rects are per visible column.
        Dim visualIndex As Integer = GetVisibleColumnIndex(actualIndex)

        ' The index must fall within the rects DrawHeader cached in this paint; an index without a
        ' visible slot draws no cue.
        If visualIndex < 0 OrElse visualIndex >= _lastHeaderColumnRectsPx.Count Then
            Return
        End If

        Dim colRect As SKRect = _lastHeaderColumnRectsPx(visualIndex)
        ' Snapping the right edge to a half pixel keeps the 1 px cue sharp.
        Dim edgeX As Single = PixelSnap.SnapHalf(colRect.Right)

        ' The cue uses the soft brand colour at alpha 130, inset 4 dip at top and bottom like the
        ' column separators.
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Brand.BrandPrimarySoft.WithAlpha(130)
        }
            canvas.DrawLine(edgeX, _lastHeaderRectPx.Top + 4.0F * dpi, edgeX, _lastHeaderRectPx.Bottom - 4.0F * dpi, paint)
        End Using
    End Sub

    ''' <summary>
    ''' Also refreshes the plan for the current mode; an empty list drops the plan.
    ''' </summary>
    Private Function ResolveViewContentHeight(ctx As JalriRexContext, dpi As Single) As Single
        If _items.Count <= 0 Then
            ' Clearing the plan makes the Ensure methods rebuild on demand instead of walking a
            ' plan left from a non-empty list.
            _lastVirtualizationPlan = Nothing
            Return 0.0F
        End If

        ' LargeIcon uses the grouped band plan; Details, List and Tiles use the linear plan, whose
        ' refresh returns the extent directly.
        Select Case _viewMode
            Case DRAVOLIOListViewMode.LargeIcon
                _lastVirtualizationPlan = RefreshLargeIconVirtualizationPlan(ctx, dpi)
                Return If(_lastVirtualizationPlan Is Nothing, 0.0F, _lastVirtualizationPlan.TotalExtentPx)

            Case DRAVOLIOListViewMode.Details,
                 DRAVOLIOListViewMode.List,
                 DRAVOLIOListViewMode.Tiles
                Return RefreshListViewVirtualizationPlan(ctx, dpi)

            Case Else
                ' Any other mode assumes a uniform height taken from index 0: 100 items at 28 px
                ' give 2800 px.
                Return _items.Count * ResolveItemRowHeightPx(0, dpi)
        End Select
    End Function


    Private Function IsSharedLinearVirtualizationMode() As Boolean
        Return DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLinearController(_viewMode)
    End Function

    ''' <summary>
    ''' Default row extent handed to the coordinator; per-index heights come from the callback.
    ''' </summary>
    Private Function ResolveDefaultLinearItemExtentPx(dpi As Single) As Single
        ' Mirrors the non-group-header branch of ResolveItemRowHeightPx, but without passing dpi
        ' through SafeDpi.
        Select Case _viewMode
            Case DRAVOLIOListViewMode.Tiles
                Return ResolveTileRowHeight(dpi)

            Case Else
                If _lastLayoutPlan IsNot Nothing Then
                    Return _lastLayoutPlan.RowHeightPx
                End If

                Return Math.Max(28.0F * dpi, _rowHeightDip * dpi)
        End Select
    End Function

    ''' <summary>
    ''' Builds the linear plan and returns its total extent. The two revisions tell the coordinator
    ''' when items or layout have changed.
    ''' </summary>
    Private Function RefreshListViewVirtualizationPlan(ctx As JalriRexContext, dpi As Single) As Single
        ' Returns 0 without touching the stored plan when the shared linear controller does not
        ' handle this mode.
        If Not IsSharedLinearVirtualizationMode() Then
            Return 0.0F
        End If

        ' Without a viewport, the previous plan is kept and 0 is returned.
        If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then
            Return 0.0F
        End If

        ' The height callback captures dpi, so per-index heights, group headers included, use the
        ' same scale as the default extent passed beside it.
        _lastVirtualizationPlan = _virtualization.PrepareLinearPlan(
            ctx,
            _items,
            _viewMode,
            ResolveDefaultLinearItemExtentPx(dpi),
            _lastRowsViewportPx,
            ResolveScrollOffsetPx(),
            _itemCollectionRevision,
            _layoutRevision,
            Function(index As Integer) ResolveItemRowHeightPx(index, dpi))

        ' A Nothing plan reads as zero extent, which becomes the content height for the scroll
        ' adapter.
        Return If(_lastVirtualizationPlan Is Nothing, 0.0F, _lastVirtualizationPlan.TotalExtentPx)
    End Function

    ''' <summary>
    ''' Refreshed only when missing or empty; otherwise the plan built during this Render is reused.
    ''' An empty plan object is returned instead of Nothing so callers can iterate it.
    ''' </summary>
    Private Function EnsureListViewVirtualizationPlan(ctx As JalriRexContext, dpi As Single) As ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan
        ' An empty plan counts as missing, so a plan that realised nothing is rebuilt on each
        ' call.
        If _lastVirtualizationPlan Is Nothing OrElse _lastVirtualizationPlan.IsEmpty Then
            RefreshListViewVirtualizationPlan(ctx, dpi)
        End If

        ' If(a, b) returns the stored plan when present, otherwise a new plan with an empty range,
        ' no requests and zero extent, so callers can loop without a null check.
        Return If(_lastVirtualizationPlan, New ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan(
            ZenleNor.Virtualization.DRAVOLIOVirtualizationRange.Empty,
            Array.Empty(Of ZenleNor.Virtualization.DRAVOLIOVirtualizationItemRequest)(),
            0.0F,
            0,
            0,
            0))
    End Function

    ''' <summary>
    ''' Returns a fresh empty plan, without storing it, when the shared controller does not handle
    ''' this mode or there is no viewport.
    ''' </summary>
    Private Function RefreshLargeIconVirtualizationPlan(ctx As JalriRexContext, dpi As Single) As ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan
        ' The fallback plans returned here are not stored, so _lastVirtualizationPlan keeps its
        ' previous value in those cases.
        If Not DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLargeIconController(_viewMode) Then
            Return New ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan(
                ZenleNor.Virtualization.DRAVOLIOVirtualizationRange.Empty,
                Array.Empty(Of ZenleNor.Virtualization.DRAVOLIOVirtualizationItemRequest)(),
                0.0F,
                0,
                0,
                0)
        End If

        If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then
            Return New ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan(
                ZenleNor.Virtualization.DRAVOLIOVirtualizationRange.Empty,
                Array.Empty(Of ZenleNor.Virtualization.DRAVOLIOVirtualizationItemRequest)(),
                0.0F,
                0,
                0,
                0)
        End If

        Dim tileSize As SKSize = ResolveLargeIconTileSize(dpi)
        ' Same column count as hit testing and painting, raised to at least 1.
        Dim columnCount As Integer = ResolveLargeIconColumnCount(tileSize.Width)
        If columnCount <= 0 Then
            columnCount = 1
        End If

        ' Shares _lastVirtualizationPlan with the linear modes. Each request here is a band (a
        ' group header or one grid row), not a single item.
        _lastVirtualizationPlan = _virtualization.PrepareLargeIconPlan(
            ctx,
            _items,
            tileSize.Height,
            columnCount,
            _lastRowsViewportPx,
            ResolveScrollOffsetPx(),
            _itemCollectionRevision,
            _layoutRevision,
            Function(index As Integer) ResolveItemRowHeightPx(index, dpi))

        Return _lastVirtualizationPlan
    End Function

    Private Function EnsureLargeIconVirtualizationPlan(ctx As JalriRexContext, dpi As Single) As ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan
        ' Same rebuild-when-missing-or-empty rule as the linear version, but rebuilding through
        ' the LargeIcon refresh.
        If _lastVirtualizationPlan Is Nothing OrElse _lastVirtualizationPlan.IsEmpty Then
            RefreshLargeIconVirtualizationPlan(ctx, dpi)
        End If

        Return If(_lastVirtualizationPlan, New ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan(
            ZenleNor.Virtualization.DRAVOLIOVirtualizationRange.Empty,
            Array.Empty(Of ZenleNor.Virtualization.DRAVOLIOVirtualizationItemRequest)(),
            0.0F,
            0,
            0,
            0))
    End Function

    ''' <summary>
    ''' A failing getter, a negative offset and a non-finite offset all read as 0.
    ''' </summary>
    Private Function ResolveScrollOffsetPx() As Single
        ' Without a scroll adapter the view is treated as unscrolled.
        If _scroll Is Nothing Then
            Return 0.0F
        End If

        Dim offset As Single = 0.0F

        Try
            ' Any exception from the getter is reported through the silencer and the offset stays
            ' 0.
            offset = _scroll.Offset
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "ResolveScrollOffsetPx", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\Rendering\DRAVOLIOListView.Rendering.Virtualization.vb", 135)
            offset = 0.0F
        End Try

        ' Example: an offset of -12 or NaN yields 0, while 340.5 is returned unchanged.
        If offset < 0.0F OrElse Single.IsNaN(offset) OrElse Single.IsInfinity(offset) Then
            Return 0.0F
        End If

        Return offset
    End Function

    ''' <summary>
    ''' Without a plan, tile rows are at least 68 dip.
    ''' </summary>
    Private Function ResolveTileRowHeight(dpi As Single) As Single
        If _lastLayoutPlan IsNot Nothing Then
            Return _lastLayoutPlan.TileRowHeightPx
        End If

        ' Takes the larger of 68 dip and the row height token for the Large icon size mode.
        Return Math.Max(68.0F * dpi, ZenleNor.Values.CollectionTokens.RowHeightDip(ZenleNor.Values.DRAVOLIOListTreeIconSizeMode.Large) * dpi)
    End Function

    ''' <summary>
    ''' Without a plan, tiles are 104 dip square.
    ''' </summary>
    Private Function ResolveLargeIconTileSize(dpi As Single) As SKSize
        If _lastLayoutPlan IsNot Nothing Then
            Return _lastLayoutPlan.LargeIconTileSizePx
        End If

        ' Both arguments of each Max are equal, so each side is 104 dip: 156 px at dpi 1.5.
        Return New SKSize(
            Math.Max(104.0F * dpi, 104.0F * dpi),
            Math.Max(104.0F * dpi, 104.0F * dpi))
    End Function

    ''' <summary>
    ''' A 500 px viewport with 104 px tiles fits floor(4.8) = 4 columns. The result is never below
    ''' 1.
    ''' </summary>
    Private Function ResolveLargeIconColumnCount(tileWidthPx As Single) As Integer
        ' Without a viewport width, one column is assumed.
        If _lastRowsViewportPx.Width <= 1.0F Then
            Return 1
        End If

        If tileWidthPx <= 1.0F Then
            Return 1
        End If

        ' Floor means a partial column never counts; a 80 px viewport with 104 px tiles gives
        ' floor(0.77) = 0, which is raised to 1 below.
        Dim cols As Integer = CInt(Math.Floor(_lastRowsViewportPx.Width / tileWidthPx))

        If cols < 1 Then
            cols = 1
        End If

        Return cols
    End Function

    ''' <summary>
    ''' Leftover width is split evenly: 500 - 4 × 104 = 84, so the grid starts 42 px in.
    ''' </summary>
    Private Function ResolveLargeIconGridLeftPx(cols As Integer, tileWidthPx As Single) As Single
        If _lastRowsViewportPx.Width <= 1.0F Then
            Return _lastRowsViewportPx.Left
        End If

        If cols <= 0 OrElse tileWidthPx <= 1.0F Then
            Return _lastRowsViewportPx.Left
        End If

        Dim contentWidth As Single = cols * tileWidthPx
        Dim extra As Single = _lastRowsViewportPx.Width - contentWidth

        ' When the tiles fill or overflow the width, the grid starts at the viewport's left edge
        ' and nothing is centred.
        If extra <= 0.0F Then
            Return _lastRowsViewportPx.Left
        End If

        Return _lastRowsViewportPx.Left + extra * 0.5F
    End Function

    ''' <summary>
    ''' Headers add their row height, and each run of items adds whole tile rows. With 4 columns,
    ''' 104 px tiles and 30 px headers, [header, 6 items, header, 1 item] gives 30 + 208 + 30 + 104
    ''' = 372.
    ''' </summary>
    Private Function ResolveLargeIconGroupedContentHeight(dpi As Single) As Single
        If _items.Count <= 0 Then
            Return 0.0F
        End If

        Dim tileSize As SKSize = ResolveLargeIconTileSize(dpi)
        Dim cols As Integer = ResolveLargeIconColumnCount(tileSize.Width)

        If cols <= 0 Then
            cols = 1
        End If

        Dim total As Single = 0.0F
        Dim i As Integer = 0

        While i < _items.Count
            Dim item As DRAVOLIOListViewItem = _items(i)

            ' Each group header adds its own row height, taken from ResolveItemRowHeightPx.
            If item IsNot Nothing AndAlso item.IsGroupHeader Then
                total += ResolveItemRowHeightPx(i, dpi)
                i += 1
                Continue While
            End If

            Dim itemCount As Integer = 0

            ' The inner loop consumes one run of items up to the next header; null entries count
            ' as tiles.
            While i < _items.Count
                Dim probe As DRAVOLIOListViewItem = _items(i)

                If probe IsNot Nothing AndAlso probe.IsGroupHeader Then
                    Exit While
                End If

                itemCount += 1
                i += 1
            End While

            If itemCount > 0 Then
                ' Rows are rounded up: 6 items in 4 columns need 2 rows, and 1 item still needs a
                ' full row.
                Dim itemRows As Integer = CInt(Math.Ceiling(itemCount / cols))
                total += itemRows * tileSize.Height
            End If
        End While

        Return total
    End Function

    ''' <summary>
    ''' Returns the content-space band of the grid row holding the item, without the scroll offset,
    ''' for EnsureVisible.
    ''' </summary>
    Private Function TryResolveLargeIconItemScrollBand(index As Integer, dpi As Single, ByRef top As Single, ByRef bottom As Single) As Boolean
        ' Both outputs are zeroed first, so a False result leaves defined values.
        top = 0.0F
        bottom = 0.0F

        If index < 0 OrElse index >= _items.Count Then
            Return False
        End If

        ' Null and unselectable items have no band to scroll to.
        If _items(index) Is Nothing OrElse Not _items(index).IsSelectable Then
            Return False
        End If

        Dim tileSize As SKSize = ResolveLargeIconTileSize(dpi)
        Dim cols As Integer = ResolveLargeIconColumnCount(tileSize.Width)

        If cols <= 0 Then
            cols = 1
        End If

        ' cursorY accumulates content-space height the same way
        ' ResolveLargeIconGroupedContentHeight does, headers and whole tile rows alike.
        Dim cursorY As Single = 0.0F
        Dim i As Integer = 0

        While i < _items.Count
            Dim current As DRAVOLIOListViewItem = _items(i)

            If current IsNot Nothing AndAlso current.IsGroupHeader Then
                cursorY += ResolveItemRowHeightPx(i, dpi)
                i += 1
                Continue While
            End If

            Dim segmentStart As Integer = i
            Dim itemCount As Integer = 0

            While i < _items.Count
                Dim probe As DRAVOLIOListViewItem = _items(i)
                If probe IsNot Nothing AndAlso probe.IsGroupHeader Then
                    Exit While
                End If

                itemCount += 1
                i += 1
            End While

            If itemCount > 0 Then
                If index >= segmentStart AndAlso index < segmentStart + itemCount Then
                    Dim local As Integer = index - segmentStart
                    ' Example: with 4 columns, a run starting at 3 and index 9 gives local 6 and
                    ' row 6 \ 4 = 1, so top = cursorY + 1 × tile height.
                    Dim rowIndex As Integer = local \ cols

                    top = cursorY + rowIndex * tileSize.Height
                    bottom = top + tileSize.Height
                    Return True
                End If

                ' A run that does not hold the index adds its full row count and the walk moves on
                ' to the next header or run.
                Dim rowsTotal As Integer = CInt(Math.Ceiling(itemCount / cols))
                cursorY += rowsTotal * tileSize.Height
            End If
        End While

        Return False
    End Function

    Private Sub DrawTileItems(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single)
        If _scroll Is Nothing OrElse _items.Count <= 0 Then
            Return
        End If

        If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then
            Return
        End If

        Dim save As Integer = canvas.Save()

        Try
            ' Tiles clip without antialiasing.
            canvas.ClipRect(_lastRowsViewportPx, SKClipOperation.Intersect, False)

            ' Tiles are a linear mode, so they walk the same plan as List and Details, one request
            ' per tile row.
            Dim plan As ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan = EnsureListViewVirtualizationPlan(ctx, dpi)
            Dim offset As Single = ResolveScrollOffsetPx()

            For Each request As ZenleNor.Virtualization.DRAVOLIOVirtualizationItemRequest In plan.Requests
                Dim i As Integer = request.Index
                If i < 0 OrElse i >= _items.Count Then
                    Continue For
                End If

                Dim item As DRAVOLIOListViewItem = _items(i)
                Dim cardHeight As Single = Math.Max(1.0F, request.ExtentPx)
                ' Same content-to-viewport arithmetic as the other linear modes.
                Dim top As Single = _lastRowsViewportPx.Top - offset + request.OffsetPx

                If top + cardHeight < _lastRowsViewportPx.Top Then
                    Continue For
                End If

                If top > _lastRowsViewportPx.Bottom Then
                    Exit For
                End If

                If item IsNot Nothing AndAlso item.IsGroupHeader Then
                    Dim groupRect As New SKRect(_lastRowsViewportPx.Left, top, _lastRowsViewportPx.Right, top + cardHeight)
                    DrawGroupHeaderRow(canvas, ctx, dpi, groupRect, item.Text)
                    Continue For
                End If

                ' Unlike List mode, null items are skipped outright here.
                If item Is Nothing Then
                    Continue For
                End If

                Dim state As DRAVOLIOVisualInteractionState = ResolveRowState(i)
                Dim metrics As ListRowLayout.RowMetrics =
                    ListRowLayout.BuildRowMetrics(_rowContract, _lastRowsViewportPx, top, cardHeight, dpi, i, _items.Count)

                ' Tiles reuse the Details row background for their state.
                DrawDetailsRowBackground(canvas, ctx, dpi, metrics, state)
                ' Content is drawn over the background with the same state, so text colour follows
                ' hover and selection.
                DrawTileItemContent(canvas, ctx, dpi, metrics.BodyRect, item, state)
            Next
        Finally
            canvas.RestoreToCount(save)
        End Try
    End Sub

    ''' <summary>
    ''' The icon sits on the left, vertically centred. The title occupies the band from textTop to
    ''' subTextTop, with the first sub item below it.
    ''' </summary>
    Private Sub DrawTileItemContent(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single, bodyRect As SKRect, item As DRAVOLIOListViewItem, state As DRAVOLIOVisualInteractionState)
        If item Is Nothing OrElse bodyRect.Width <= 1.0F OrElse bodyRect.Height <= 1.0F Then
            Return
        End If

        Dim appTheme As IMASAppTheme = ctx.Theme

        If appTheme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(appTheme).List Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(appTheme).List.RowText Is Nothing Then
            Return
        End If

        ' Each metric comes from the layout plan, or from its dip token times dpi when there is no
        ' plan.
        Dim iconSizePx As Single = If(_lastLayoutPlan IsNot Nothing,
                                      _lastLayoutPlan.TileIconSizePx,
                                      CollectionTokens.TileIconSizeDip * dpi)
        Dim iconLeftPx As Single = If(_lastLayoutPlan IsNot Nothing,
                                      _lastLayoutPlan.TileIconLeftPx,
                                      CollectionTokens.TileIconLeftDip * dpi)
        Dim textGapPx As Single = If(_lastLayoutPlan IsNot Nothing,
                                     _lastLayoutPlan.TileTextGapPx,
                                     CollectionTokens.TileTextGapDip * dpi)
        Dim textTopPx As Single = If(_lastLayoutPlan IsNot Nothing,
                                     _lastLayoutPlan.TileTextTopPx,
                                     CollectionTokens.TileTextTopDip * dpi)
        Dim subTextTopPx As Single = If(_lastLayoutPlan IsNot Nothing,
                                        _lastLayoutPlan.TileSubTextTopPx,
                                        CollectionTokens.TileSubTextTopDip * dpi)
        Dim bottomPadPx As Single = If(_lastLayoutPlan IsNot Nothing,
                                       _lastLayoutPlan.TileBottomPadPx,
                                       CollectionTokens.TileBottomPadDip * dpi)

        ' The icon is a square of iconSizePx, offset from the body's left edge and centred on the
        ' body's vertical midpoint.
        Dim iconRect As New SKRect(
            bodyRect.Left + iconLeftPx,
            bodyRect.MidY - iconSizePx * 0.5F,
            bodyRect.Left + iconLeftPx + iconSizePx,
            bodyRect.MidY + iconSizePx * 0.5F)

        DrawItemIcon(canvas, item, iconRect, dpi)

        Dim textColor As SKColor = ResolveTextColor(DRAVOLIOAppThemeContracts.Families(appTheme).List.RowText, appTheme, state)
        ' The title rect uses textGapPx both as its gap from the icon and as its right inset.
        Dim textRect As New SKRect(
            iconRect.Right + textGapPx,
            bodyRect.Top + textTopPx,
            bodyRect.Right - textGapPx,
            bodyRect.Top + subTextTopPx)

        TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            item.Text,
            textRect,
            dpi,
            ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
            textColor,
            TypographyTextPrimitives.TextAlign.Left,
            False)

        Dim secondary As String = String.Empty

        ' Only the first sub item is shown as secondary text, and only when it is not blank and
        ' the plan allows it.
        If item.SubItems IsNot Nothing AndAlso item.SubItems.Count > 0 Then
            secondary = item.SubItems(0)
        End If

        If Not String.IsNullOrWhiteSpace(secondary) Then
            ' Without a plan the secondary line is shown; a plan can hide it.
            Dim showTileSecondaryText As Boolean = _lastLayoutPlan Is Nothing OrElse _lastLayoutPlan.ShowTileSecondaryText

            If showTileSecondaryText Then
                ' The secondary line runs from subTextTopPx down to the bottom padding and is
                ' drawn in the Small style at alpha 170.
                Dim secondaryRect As New SKRect(
                    iconRect.Right + textGapPx,
                    bodyRect.Top + subTextTopPx,
                    bodyRect.Right - textGapPx,
                    bodyRect.Bottom - bottomPadPx)

                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    secondary,
                    secondaryRect,
                    dpi,
                    ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                    textColor.WithAlpha(170),
                    TypographyTextPrimitives.TextAlign.Left,
                    False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each plan request is one band: a group header or one grid row of items.
    ''' </summary>
    Private Sub DrawLargeIconItems(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single)
        If _scroll Is Nothing OrElse _items.Count <= 0 Then
            Return
        End If

        If _lastRowsViewportPx.Width <= 1.0F OrElse _lastRowsViewportPx.Height <= 1.0F Then
            Return
        End If

        ' Tile size, column count and grid left are computed once and shared by every band in this
        ' paint.
        Dim tileSize As SKSize = ResolveLargeIconTileSize(dpi)
        Dim cols As Integer = ResolveLargeIconColumnCount(tileSize.Width)

        If cols <= 0 Then
            cols = 1
        End If

        Dim gridLeft As Single = ResolveLargeIconGridLeftPx(cols, tileSize.Width)
        Dim offset As Single = ResolveScrollOffsetPx()
        ' Builds the band plan only when the stored one is missing or empty.
        Dim plan As ZenleNor.Virtualization.DRAVOLIOVirtualizationRealizationPlan = EnsureLargeIconVirtualizationPlan(ctx, dpi)
        Dim save As Integer = canvas.Save()

        Try
            canvas.ClipRect(_lastRowsViewportPx, SKClipOperation.Intersect, False)

            For Each request As ZenleNor.Virtualization.DRAVOLIOVirtualizationItemRequest In plan.Requests
                Dim band As DRAVOLIOListViewLargeIconRowBand = Nothing
                ' request.Index names a band, not an item; a band the coordinator cannot supply is
                ' skipped.
                If Not _virtualization.TryGetLargeIconBand(request.Index, band) Then
                    Continue For
                End If

                ' Same content-to-viewport arithmetic as the linear modes, using the band's offset
                ' and extent.
                Dim top As Single = _lastRowsViewportPx.Top - offset + request.OffsetPx

                If top + request.ExtentPx < _lastRowsViewportPx.Top Then
                    Continue For
                End If

                If top > _lastRowsViewportPx.Bottom Then
                    Exit For
                End If

                ' Header bands draw the header item's text across the full viewport width, outside
                ' the tile grid.
                If band.IsGroupHeader Then
                    Dim headerIndex As Integer = band.HeaderItemIndex
                    If headerIndex >= 0 AndAlso headerIndex < _items.Count Then
                        Dim groupHeader As DRAVOLIOListViewItem = _items(headerIndex)
                        If groupHeader IsNot Nothing Then
                            Dim groupRect As New SKRect(_lastRowsViewportPx.Left, top, _lastRowsViewportPx.Right, top + request.ExtentPx)
                            DrawGroupHeaderRow(canvas, ctx, dpi, groupRect, groupHeader.Text)
                        End If
                    End If
                    Continue For
                End If

                ' An item band runs from FirstItemIndex to LastItemIndex and fills columns from
                ' the left.
                For itemIndex As Integer = band.FirstItemIndex To band.LastItemIndex
                    If itemIndex < 0 OrElse itemIndex >= _items.Count Then
                        Continue For
                    End If

                    ' The column is the item's offset within its band; items beyond the column
                    ' count are skipped.
                    Dim columnIndex As Integer = itemIndex - band.FirstItemIndex
                    If columnIndex < 0 OrElse columnIndex >= cols Then
                        Continue For
                    End If

                    ' Example: grid left 42, column 2 and 104 px tiles put the cell at 42 + 208 =
                    ' 250.
                    Dim cellLeft As Single = gridLeft + columnIndex * tileSize.Width
                    Dim cellTop As Single = top

                    ' Every cell in a band shares the band's top, so these checks compare the tile
                    ' height, not the band extent, against the viewport.
                    If cellTop + tileSize.Height < _lastRowsViewportPx.Top Then
                        Continue For
                    End If

                    If cellTop > _lastRowsViewportPx.Bottom Then
                        Continue For
                    End If

                    ' Each tile is inset by the tile pad on every side.
                    Dim tileRect As New SKRect(
                        cellLeft + If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTilePadPx, CollectionTokens.LargeIconTilePadDip * dpi),
                        cellTop + If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTilePadPx, CollectionTokens.LargeIconTilePadDip * dpi),
                        cellLeft + tileSize.Width - If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTilePadPx, CollectionTokens.LargeIconTilePadDip * dpi),
                        cellTop + tileSize.Height - If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTilePadPx, CollectionTokens.LargeIconTilePadDip * dpi))

                    ' A pad of 4 px turns a 104 px cell into a 96 by 96 px tile; the item index is
                    ' passed so the tile's interaction state can be looked up.
                    DrawLargeIconItem(canvas, ctx, dpi, tileRect, _items(itemIndex), itemIndex)
                Next
            Next
        Finally
            canvas.RestoreToCount(save)
        End Try
    End Sub

    Private Sub DrawLargeIconItem(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single, tileRect As SKRect, item As DRAVOLIOListViewItem, index As Integer)
        ' Group header items are never drawn as tiles, even if a band reaches one.
        If item Is Nothing OrElse item.IsGroupHeader OrElse tileRect.Width <= 1.0F OrElse tileRect.Height <= 1.0F Then
            Return
        End If

        ' The background comes first, so the icon and label sit on top of it.
        Dim state As DRAVOLIOVisualInteractionState = ResolveRowState(index)
        DrawLargeIconItemBackground(canvas, ctx, dpi, tileRect, state)

        Dim iconSizePx As Single = If(_lastLayoutPlan IsNot Nothing,
                                      _lastLayoutPlan.LargeIconIconSizePx,
                                      CollectionTokens.LargeIconViewIconSizeDip * dpi)
        ' The icon is centred horizontally and placed the top pad below the tile's top edge.
        Dim iconRect As New SKRect(
            tileRect.MidX - iconSizePx * 0.5F,
            tileRect.Top + If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTopPadPx, CollectionTokens.LargeIconTopPadDip * dpi),
            tileRect.MidX + iconSizePx * 0.5F,
            tileRect.Top + If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTopPadPx, CollectionTokens.LargeIconTopPadDip * dpi) + iconSizePx)

        ' The icon is drawn even without a list theme; only the label needs the theme.
        DrawItemIcon(canvas, item, iconRect, dpi)

        Dim appTheme As IMASAppTheme = ctx.Theme
        If appTheme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(appTheme).List Is Nothing OrElse
           DRAVOLIOAppThemeContracts.Families(appTheme).List.RowText Is Nothing Then
            Return
        End If

        Dim textColor As SKColor = ResolveTextColor(DRAVOLIOAppThemeContracts.Families(appTheme).List.RowText, appTheme, state)
        ' The plan can hide the text, leaving only the icon.
        Dim showLargeIconText As Boolean = _lastLayoutPlan Is Nothing OrElse _lastLayoutPlan.ShowLargeIconText
        If showLargeIconText Then
            Dim textTop As Single = iconRect.Bottom + If(_lastLayoutPlan IsNot Nothing,
                                                         _lastLayoutPlan.LargeIconTextGapPx,
                                                         CollectionTokens.LargeIconTextGapDip * dpi)
            Dim textHeight As Single = If(_lastLayoutPlan IsNot Nothing,
                                          _lastLayoutPlan.LargeIconTextHeightPx,
                                          CollectionTokens.LargeIconTextHeightDip * dpi)
            Dim textSidePad As Single = If(_lastLayoutPlan IsNot Nothing,
                                           _lastLayoutPlan.LargeIconTextSidePadPx,
                                           CollectionTokens.LargeIconTextSidePadDip * dpi)
            Dim textBottomPad As Single = If(_lastLayoutPlan IsNot Nothing,
                                             _lastLayoutPlan.LargeIconTextBottomPadPx,
                                             CollectionTokens.LargeIconTextBottomPadDip * dpi)
            ' The label bottom is the smaller of the text band and the tile's bottom padding:
            ' textTop 80, height 18, tile bottom 100 and pad 4 give min(96, 98) = 96.
            Dim textRect As New SKRect(
                tileRect.Left + textSidePad,
                textTop,
                tileRect.Right - textSidePad,
                Math.Min(tileRect.Bottom - textBottomPad, textTop + textHeight))

            ' The label is a single centred line in the Small style, using the state-adjusted text
            ' colour.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                item.Text,
                textRect,
                dpi,
                ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                textColor,
                TypographyTextPrimitives.TextAlign.Center,
                False)
        End If
    End Sub

    ''' <summary>
    ''' Tiles in the resting state get no background at all, unlike Details rows.
    ''' </summary>
    Private Sub DrawLargeIconItemBackground(canvas As SKCanvas, ctx As JalriRexContext, dpi As Single, tileRect As SKRect, state As DRAVOLIOVisualInteractionState)
        If canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        Dim appTheme As IMASAppTheme = ctx.Theme

        If appTheme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(appTheme).List Is Nothing OrElse
           DRAVOLIOAppThemeContracts.Families(appTheme).List.RowSurface Is Nothing Then
            Return
        End If

        If state = DRAVOLIOVisualInteractionState.Normal Then
            Return
        End If

        ' Fill and border go through the same overlay rules as Details rows.
        Dim fill As SKColor = ResolveRowFillColor(DRAVOLIOAppThemeContracts.Families(appTheme).List.RowSurface.Fill, appTheme, state)
        Dim border As SKColor = ResolveRowBorderColor(DRAVOLIOAppThemeContracts.Families(appTheme).List.RowSurface.Border, appTheme, state)
        ' Without a plan the corner radius is 8 dip.
        Dim radiusPx As Single = If(_lastLayoutPlan IsNot Nothing,
                                    _lastLayoutPlan.LargeIconRadiusPx,
                                    8.0F * dpi)

        If fill.Alpha > 0 Then
            Using paint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = fill
            }
                canvas.DrawRoundRect(tileRect, radiusPx, radiusPx, paint)
            End Using
        End If

        If border.Alpha > 0 Then
            ' The border stroke matches the Details row border: 0.9 dip with a floor of 1 px.
            Using paint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 0.9F * dpi),
                .Color = border
            }
                canvas.DrawRoundRect(tileRect, radiusPx, radiusPx, paint)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' LargeIcon centres the icon 2 dip below the top, and Tiles places it 12 dip from the left.
    ''' Every other mode puts it at the left edge. All are vertically centred except LargeIcon.
    ''' </summary>
    Private Function ResolveItemIconRect(cellRect As SKRect, dpi As Single) As SKRect
        If cellRect.Width <= 1.0F OrElse cellRect.Height <= 1.0F Then
            Return SKRect.Empty
        End If

        Dim dpiSafe As Single = PixelSnap.SafeDpi(dpi)
        ' The size comes from GetItemIconSizeDip, so LargeIcon and Tiles use fixed sizes and
        ' Details and List the clamped setting.
        Dim iconSizePx As Single = GetItemIconSizeDip() * dpiSafe

        Select Case _viewMode
            Case DRAVOLIOListViewMode.LargeIcon
                ' Example: 64 dip at dpi 1 in a 100 px cell starting at x 0 gives left 18 and
                ' right 82, with the top 2 px below the cell top.
                Return New SKRect(
                    cellRect.MidX - iconSizePx * 0.5F,
                    cellRect.Top + 2.0F * dpiSafe,
                    cellRect.MidX + iconSizePx * 0.5F,
                    cellRect.Top + 2.0F * dpiSafe + iconSizePx)

            Case DRAVOLIOListViewMode.Tiles
                ' The left offset comes from the dip token here, not from the layout plan.
                Return New SKRect(
                    cellRect.Left + CollectionTokens.TileIconLeftDip * dpiSafe,
                    cellRect.MidY - iconSizePx * 0.5F,
                    cellRect.Left + CollectionTokens.TileIconLeftDip * dpiSafe + iconSizePx,
                    cellRect.MidY + iconSizePx * 0.5F)
        End Select

        ' In Details the cell passed in is the padded text rect, so the icon starts at the cell
        ' padding and is centred vertically.
        Return New SKRect(cellRect.Left, cellRect.MidY - iconSizePx * 0.5F, cellRect.Left + iconSizePx, cellRect.MidY + iconSizePx * 0.5F)
    End Function

    ''' <summary>
    ''' LargeIcon and Tiles use fixed icon sizes. Only Details and List honour ItemIconSizeDip,
    ''' clamped to the band.
    ''' </summary>
    Private Function GetItemIconSizeDip() As Single
        Select Case _viewMode
            Case DRAVOLIOListViewMode.LargeIcon
                Return 64.0F
            Case DRAVOLIOListViewMode.Tiles
                Return 44.0F
            Case Else
                ' The stored size is clamped to the range allowed for the current icon size mode.
                Return CollectionTokens.ClampIconSizeDip(_itemIconSizeDip, _iconSizeMode)
        End Select
    End Function

    Private Sub DrawItemIcon(canvas As SKCanvas, item As DRAVOLIOListViewItem, rect As SKRect, dpi As Single)
        If canvas Is Nothing OrElse item Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
            Return
        End If

        Dim iconResult As DRAVOLIOIconResult = Nothing

        ' A resolver that throws is treated like one that found nothing.
        If _iconResolver IsNot Nothing Then
            Try
                ' The request carries the item, the current mode's icon size and dpi.
                Dim request As DRAVOLIOIconRequest = DRAVOLIOIconRequestMapper.FromListItem(item, GetItemIconSizeDip(), dpi)
                iconResult = _iconResolver.ResolveIcon(request)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "DrawItemIcon", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\Rendering\DRAVOLIOListView.Rendering.Icons.vb", 93)
                iconResult = Nothing
            End Try
        End If

        ' The fallback glyph is a folder or a file, chosen by item kind.
        If iconResult Is Nothing OrElse Not iconResult.HasIcon Then
            iconResult = If(
                item.IsFolder,
                DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Folder),
                DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File))
        End If

        ' The painter receives the result, the target rect, dpi and the item's opacity.
        DRAVOLIOIconResultPainter.Draw(canvas, iconResult, rect, dpi, ResolveIconOpacity(item))
    End Sub

    Private Shared Function ResolveIconOpacity(item As DRAVOLIOListViewItem) As Single
        ' Returns full opacity for every item; the item is not inspected.
        Return 1.0F
    End Function

    ''' <summary>
    ''' Only Hover, Selected and Pressed get a tint blended with the overlay fill; other states
    ''' return the base fill.
    ''' </summary>
    Private Shared Function ResolveRowFillColor(baseFill As SKColor, appTheme As IMASAppTheme, rowState As DRAVOLIOVisualInteractionState) As SKColor
        If appTheme Is Nothing Then
            Return baseFill
        End If

        Dim overlay As DRAVOLIOVisualInteractionOverlaySpec = BuildRowOverlaySpec(rowState, appTheme)

        If Not overlay.FillEnabled OrElse overlay.Fill.Alpha = 0 Then
            Return baseFill
        End If

        Dim accent As SKColor = overlay.Fill
        ' accentA is the accent alpha as a 0 to 1 fraction; 128 gives about 0.502.
        Dim accentA As Single = PixelSnap.Clamp01(accent.Alpha / 255.0F)

        If accentA <= 0.0F Then
            Return baseFill
        End If

        Dim baseTint As SKColor

        Select Case rowState
            Case DRAVOLIOVisualInteractionState.Hover
                ' Hover: the top surface is mixed 32 % toward the soft brand colour, then 8 %
                ' toward the highlight.
                baseTint = ColorMath.Mix(
                    ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceTop, DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft, 0.32F),
                    DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight,
                    0.08F)

            Case DRAVOLIOVisualInteractionState.Selected
                ' Selected: the mid surface is mixed 42 % toward the soft brand colour, then 14 %
                ' toward the highlight, the strongest of the three tints.
                baseTint = ColorMath.Mix(
                    ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceMid, DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft, 0.42F),
                    DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight,
                    0.14F)

            Case DRAVOLIOVisualInteractionState.Pressed
                ' Pressed: the mid surface is mixed 26 % toward the soft brand colour, then 12 %
                ' toward the primary brand colour.
                baseTint = ColorMath.Mix(
                    ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceMid, DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft, 0.26F),
                    DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimary,
                    0.12F)

            Case Else
                Return baseFill
        End Select

        ' The colour sits halfway between tint and accent, and alpha scales with the accent's own
        ' alpha: an accent alpha of 128 gives 128 × (0.3 + 0.5 × 0.502) ≈ 71.
        Dim effectiveColor As SKColor = ColorMath.Mix(baseTint, accent, 0.5F)
        Dim effectiveAlpha As Integer = CInt(accent.Alpha * (0.3F + 0.5F * accentA))
        ' Clamped to 0 to 255 before the byte conversion; a full accent alpha of 255 gives 255 ×
        ' 0.8 = 204.
        effectiveAlpha = Math.Max(0, Math.Min(255, effectiveAlpha))
        Return effectiveColor.WithAlpha(CByte(effectiveAlpha))
    End Function

    Private Shared Function ResolveRowBorderColor(baseBorder As SKColor, appTheme As IMASAppTheme, rowState As DRAVOLIOVisualInteractionState) As SKColor
        If appTheme Is Nothing Then
            Return baseBorder
        End If

        ' Borders follow the overlay ring, not its fill, so a state can change the fill without
        ' the border or the other way round.
        Dim overlay As DRAVOLIOVisualInteractionOverlaySpec = BuildRowOverlaySpec(rowState, appTheme)
        If Not overlay.RingEnabled OrElse overlay.Ring.Alpha = 0 Then
            Return baseBorder
        End If

        Dim accent As SKColor = overlay.Ring
        Dim accentA As Single = PixelSnap.Clamp01(accent.Alpha / 255.0F)

        If accentA <= 0.0F Then
            Return baseBorder
        End If

        ' Example: a ring alpha of 200 gives 200 × (0.24 + 0.56 × 0.784) ≈ 136.
        Dim effectiveColor As SKColor = ColorMath.Mix(baseBorder, accent, 0.55F)
        Dim effectiveAlpha As Integer = CInt(accent.Alpha * (0.24F + 0.56F * accentA))
        ' Clamped before the byte conversion, as for the fill.
        effectiveAlpha = Math.Max(0, Math.Min(255, effectiveAlpha))
        Return effectiveColor.WithAlpha(CByte(effectiveAlpha))
    End Function

    ''' <summary>
    ''' Disabled uses the theme's disabled text colour. Hover, Selected and Pressed pull the normal
    ''' text colour toward the ring colour.
    ''' </summary>
    Private Shared Function ResolveTextColor(rowText As DRAVOLIOListRowTextTheme, appTheme As IMASAppTheme, rowState As DRAVOLIOVisualInteractionState) As SKColor
        If rowText Is Nothing Then
            ' Without a text theme the text falls back to black.
            Return SKColors.Black
        End If

        If appTheme Is Nothing Then
            Return rowText.Normal
        End If

        ' Disabled is checked before the overlay, so a disabled row ignores the ring.
        If rowState = DRAVOLIOVisualInteractionState.Disabled Then
            Return rowText.Disabled
        End If

        Dim overlay As DRAVOLIOVisualInteractionOverlaySpec = BuildRowOverlaySpec(rowState, appTheme)
        If Not overlay.RingEnabled OrElse overlay.Ring.Alpha = 0 Then
            Return rowText.Normal
        End If

        Dim accent As SKColor = overlay.Ring
        Dim accentA As Single = PixelSnap.Clamp01(accent.Alpha / 255.0F)

        If accentA <= 0.0F Then
            Return rowText.Normal
        End If

        ' Example: a Selected row with a fully opaque ring mixes 28 % of the ring colour into the
        ' text.
        Dim mixAmount As Single
        Select Case rowState
            Case DRAVOLIOVisualInteractionState.Hover
                ' At full ring alpha Hover mixes 18 % and Pressed 14 %; a ring alpha of 128
                ' roughly halves these to about 9 % and 7 %.
                mixAmount = 0.18F * accentA
            Case DRAVOLIOVisualInteractionState.Selected
                mixAmount = 0.28F * accentA
            Case DRAVOLIOVisualInteractionState.Pressed
                mixAmount = 0.14F * accentA
            Case Else
                mixAmount = 0.0F
        End Select

        mixAmount = PixelSnap.Clamp01(mixAmount)
        If mixAmount <= 0.0F Then
            Return rowText.Normal
        End If

        ' The normal text colour is pulled toward the ring colour by the clamped amount.
        Return ColorMath.Mix(rowText.Normal, accent, mixAmount)
    End Function

#End Region

#End Region

End Class

End Namespace
