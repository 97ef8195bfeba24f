' Paints an open dropdown menu as one rounded floating panel per nesting level, reading the panel
' rectangles and row lists from a DropDownMenuState. Render checks its inputs against the shared
' render scope, normalizes dpi, and calls DrawPanels only while the menu is open. DrawPanels draws
' each panel's frame, clips to its rounded shape, then walks the rows from top to bottom, placing
' separators, state overlays, the label, the shortcut and either a chevron or a check mark. Row
' states and colours come from a DropDownMenuInteractionResolver, and one stroke paint is reused
' for both icon kinds. After Dispose, Render returns at once.
Option Strict On
Option Explicit On

Imports JalriRex.Architecture.DRAVOLIOArchitectureRuntime
Imports JalriRex.Theming
Imports JalriRex.Values.Typography
Imports SkiaSharp

Namespace JalriRex.Components.DropDownMenu

    ''' <summary>
    ''' Runtime renderer for the shared dropdown-menu platform.
    ''' Renders floating panels from live menu state.
    ''' </summary>
    Friend NotInheritable Class DropDownMenuRenderer
        Implements IDisposable

        ''' <summary>
        ''' Resolved once for the type and shared by all instances. Shared field initializers run in
        ''' declaration order, so this field must stay above _scope, which reads it.
        ''' </summary>
        Private Shared ReadOnly _contract As Architecture.DRAVOLIOResolvedComponentContract =
            ResolveContractOrThrow(GetType(Architecture.DRAVOLIODropDownMenuFloatContract))

        ''' <summary>
        ''' Declares the layers this renderer may draw into, including the interaction layers used
        ''' by row overlays. Render checks against this scope on every call.
        ''' </summary>
        Private Shared ReadOnly _scope As Architecture.DRAVOLIOContractRenderScope =
            CreateRenderScopeForComponent(Of Architecture.DRAVOLIODropDownMenuFloatContract)(
                "DropDownMenuRenderer",
                _contract,
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.OverlayChrome,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Hover,
                Architecture.DRAVOLIORenderLayer.Pressed,
                Architecture.DRAVOLIORenderLayer.Focus)

        ''' <summary>
        ''' A single stroke paint shared by DrawChevron and DrawCheckMark. Each of them sets stroke
        ''' width, shader and colour before drawing, so nothing carries over from one icon to the
        ''' next.
        ''' </summary>
        Private ReadOnly _icon As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round
        }

        ''' <summary>
        ''' Draws the panel body, lift and borders from the spec built by BuildMenuFrameSpec. It is
        ''' owned here and released in Dispose.
        ''' </summary>
        Private ReadOnly _frameSurface As New JalriRex.Rendering.DRAVOLIOFrameSurfacePainter()
        ''' <summary>
        ''' Supplies the per-row state, the overlay drawing and the text and chevron colours used
        ''' throughout this class.
        ''' </summary>
        Private ReadOnly _interactionResolver As New DropDownMenuInteractionResolver()
        ''' <summary>
        ''' Set by Dispose. Render checks it, so a disposed renderer draws nothing.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated calls are harmless: the flag is set before anything is released.
            If _disposed Then Return
            _disposed = True

            ' Each resource is released in its own Try, so a failure on the paint still lets the
            ' frame painter be disposed.
            Try
                _icon.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\Reusable\Rendering\DropDownMenuRenderer.vb", 53)
            End Try

            Try
                _frameSurface.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\Reusable\Rendering\DropDownMenuRenderer.vb", 59)
            End Try
        End Sub

        Public Sub Render(
        canvas As SKCanvas,
        ctx As ThemeContext,
        dpi As Single,
        m As DropDownMenuState)

            ' Missing inputs, or a disposed renderer, skip the frame silently rather than
            ' throwing.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse m Is Nothing Then
                Return
            End If

            _scope.RequireAnyLayer(
            Architecture.DRAVOLIORenderLayer.Surface,
            Architecture.DRAVOLIORenderLayer.OverlayChrome,
            Architecture.DRAVOLIORenderLayer.Shadow,
            Architecture.DRAVOLIORenderLayer.Text)

            ' Normalized once here so that every dp-to-pixel multiplication below uses the same
            ' dpi value.
            dpi = General.PixelSnap.SafeDpi(dpi)

            ' A closed menu draws nothing, even if stale panel rectangles are still present in the
            ' state.
            If m.IsOpen Then
                DrawPanels(canvas, ctx, dpi, m)
            End If
        End Sub

        ' ================================================================
        '  Floating panels
        ' ================================================================

        Private Sub DrawPanels(
        canvas As SKCanvas,
        ctx As ThemeContext,
        dpi As Single,
        m As DropDownMenuState)

            ' Repeats Render's guards because this method reads straight from the state and the
            ' theme.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse m Is Nothing Then
                Return
            End If

            ' PanelRects holds one rectangle per open level, with index 0 being the root panel. An
            ' empty list means there is nothing to place.
            If m.PanelRects Is Nothing OrElse m.PanelRects.Count = 0 Then
                Return
            End If

            Dim t = ctx.Theme
            If t Is Nothing Then
                Return
            End If

            Dim menu As IMenuTheme = t.Menu
            If menu Is Nothing Then
                Return
            End If

            ' Layout metrics are in dp and scaled by dpi. At dpi 1.5 they become padX 13.5, padY
            ' 9, rowH 42, separatorH 1.5 and chevronW 33 pixels.
            Dim padX = 9.0F * dpi
            Dim padY = 6.0F * dpi
            Dim rowH = 28.0F * dpi
            Dim separatorH = 1.0F * dpi
            Dim chevronW = 22.0F * dpi

            ' Computed once per call and shared by every level, so all panels snap their base
            ' rects the same way.
            Dim ringMetrics = General.SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)

            ' Each level pairs PanelRects(level) with LevelRows(level). A level with no matching
            ' rows still gets its frame but no rows.
            For level As Integer = 0 To m.PanelRects.Count - 1
                Dim pr = m.PanelRects(level)
                If pr.IsEmpty Then Continue For
                ' Rectangles one pixel or smaller are skipped both before snapping and again after
                ' it, because snapping can shrink a rect that was just large enough.
                If pr.Width <= 1.0F OrElse pr.Height <= 1.0F Then Continue For

                ' Base chrome starts from the shared snapped rect.
                pr = General.SurfaceRing.SnapBaseRect(pr, ringMetrics)
                If pr.IsEmpty OrElse pr.Width <= 1.0F OrElse pr.Height <= 1.0F Then Continue For

                ' The corner radius comes from the component contract and is reused for the frame,
                ' the clip and the row overlays, so all three share the same corners.
                Dim r = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, pr, dpi)
                r = General.PixelSnap.SafeRadius(r)

                Dim rows = ResolveRowsForLevel(m, level)
                ' These are -1 when the level holds only separators or null entries. No row then
                ' matches, and no overlay is stretched to the panel edges.
                Dim firstInteractiveRow = FindFirstNonSeparatorRow(rows)
                Dim lastInteractiveRow = FindLastNonSeparatorRow(rows)
                ' Rebuilt for each level from the same menu.Surface, so every panel in one call
                ' gets identical chrome.
                Dim menuFrameSpec = BuildMenuFrameSpec(menu.Surface)

                _frameSurface.Draw(canvas, pr, r, dpi, menuFrameSpec)

                ' Saved before the clip and restored in Finally, so an exception in the middle of
                ' a panel cannot leave the clip on the canvas for the next panel or for the
                ' caller.
                canvas.Save()
                Try
                    Using clipRR As New SKRoundRect()
                        ' Clips to the same rounded shape as the frame. Overlays that the first
                        ' and last rows stretch to the panel edges therefore cannot spill past the
                        ' rounded corners.
                        clipRR.SetRectRadii(pr, New SKPoint() {New SKPoint(r, r), New SKPoint(r, r), New SKPoint(r, r), New SKPoint(r, r)})
                        canvas.ClipRoundRect(clipRR, SKClipOperation.Intersect, False)
                    End Using

                    ' The first row starts padY below the panel top. With padY 9 and pr.Top 100,
                    ' it starts at 109.
                    Dim ry = pr.Top + padY

                    For i As Integer = 0 To rows.Count - 1
                        Dim row = rows(i)

                        ' A null entry still takes up a full row height, which keeps later rows at
                        ' the positions the state's layout expects.
                        If row Is Nothing Then
                            ry += rowH
                            Continue For
                        End If

                        If row.Kind = DropDownMenuNode.NodeKind.Separator Then
                            DrawSeparator(canvas, pr, ry, dpi, menu)
                            ' A separator advances the cursor by only separatorH, which is much
                            ' less than a row. At dpi 1 that is 1 pixel against 28.
                            ry += separatorH
                        Else
                            Dim rowTop As Single = ry
                            Dim rowBottom As Single = ry + rowH
                            Dim isFirstInteractiveRow As Boolean = (i = firstInteractiveRow)
                            Dim isLastInteractiveRow As Boolean = (i = lastInteractiveRow)

                            ' Middle rows grow by half a separator above and below; the first and
                            ' last interactive rows reach the panel's top and bottom edges
                            ' instead.
                            Dim highlightRect = BuildMenuRowOverlayRect(
                            pr,
                            rowTop,
                            rowBottom,
                            isFirstInteractiveRow,
                            isLastInteractiveRow,
                            dpi,
                            separatorH)

                            ' A disabled menu disables every row. Otherwise only rows whose own
                            ' Enabled flag is false are forced to Disabled, and the resolver
                            ' decides hover, pressed and similar states for the rest.
                            Dim rowDisabled As Boolean = Not m.Enabled OrElse Not row.Enabled
                            Dim rowState = If(rowDisabled, Architecture.MelneZaState.Disabled, _interactionResolver.ResolveRowState(m, level, i))

                            ' Overlay chrome (hover / selected / pressed / focus) remains
                            ' local to the dropdown menu because highlight rectangles still
                            ' include row spanning and corner-merge behavior.
                            If _interactionResolver.ShouldDrawRowOverlay(rowState) Then
                                ' The final flag passes the menu-wide disabled state separately
                                ' from rowState, which may be Disabled only for this one row.
                                _interactionResolver.DrawRowOverlay(
                                canvas,
                                ctx,
                                dpi,
                                highlightRect,
                                r,
                                isFirstInteractiveRow,
                                isLastInteractiveRow,
                                rowState,
                                Not m.Enabled,
                                menu.ItemSurface)
                            End If

                            ' Space on the right is reserved for a chevron or check mark, plus 72
                            ' dp more when a shortcut exists. At dpi 1.5, on a panel from 0 to 300
                            ' whose row has a chevron and a shortcut, the label ends at 300 - 13.5
                            ' - 33 - 108 = 145.5.
                            Dim effectiveRowReservedTrailing = If(row.Kind = DropDownMenuNode.NodeKind.SubMenu OrElse row.IsChecked, chevronW, 0F)
                            Dim effectiveTrailingReserve = If(String.IsNullOrWhiteSpace(row.ShortcutText), 0F, 72.0F * dpi)
                            Dim rowTextRect = General.PixelSnap.SnapRectHalf(
                                New SKRect(
                                    pr.Left + padX,
                                    rowTop,
                                    pr.Right - padX - effectiveRowReservedTrailing - effectiveTrailingReserve,
                                    rowBottom))
                            ' The shortcut box runs from the label's right edge up to the icon
                            ' reserve, so in the same example it spans 145.5 to 253.5. Math.Max
                            ' keeps its left edge at the padding when the panel is too narrow for
                            ' the reserves.
                            Dim shortcutRect = General.PixelSnap.SnapRectHalf(
                                New SKRect(
                                    Math.Max(pr.Left + padX, pr.Right - padX - effectiveRowReservedTrailing - effectiveTrailingReserve),
                                    rowTop,
                                    pr.Right - padX - effectiveRowReservedTrailing,
                                    rowBottom))

                            ' Not rowDisabled is passed as the enabled flag, so the text and icon
                            ' colours react to a disabled row as well as to a disabled menu.
                            DrawRowText(canvas, ctx, dpi, rowState, Not rowDisabled, menu, row, rowTextRect)
                            DrawShortcutText(canvas, ctx, dpi, rowState, Not rowDisabled, menu, row.ShortcutText, shortcutRect)

                            ' A submenu row shows only the chevron, even when it is also checked,
                            ' since both icons use the same spot.
                            If row.Kind = DropDownMenuNode.NodeKind.SubMenu Then
                                DrawChevron(canvas, ctx, dpi, rowState, Not rowDisabled, menu, pr, rowTop, rowH, padX)
                            ElseIf row.IsChecked Then
                                DrawCheckMark(canvas, ctx, dpi, rowState, Not rowDisabled, menu, pr, rowTop, rowH, padX)
                            End If

                            ry += rowH

                            ' Stops laying out rows once the cursor has passed more than one row
                            ' height below the panel. Those rows would be clipped away anyway.
                            If ry > pr.Bottom + rowH Then
                                Exit For
                            End If
                        End If
                    Next
                Finally
                    canvas.Restore()
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Derives every frame colour from the menu surface theme, using small mix fractions and
        ''' fixed low alphas (44, 10, 36, 18 and 10). This keeps the borders and the top lift faint
        ''' against the body gradient. Glow and cold tint are switched off.
        ''' </summary>
        Private Shared Function BuildMenuFrameSpec(surface As MenuSurfaceTheme) As Rendering.FrameSurfaceSpec
            Dim bodyTop = Values.ColorMath.Mix(surface.SurfaceTop, surface.SurfaceMid, 0.06F)
            Dim bodyMid = surface.SurfaceMid
            Dim bodyBottom = Values.ColorMath.Mix(surface.SurfaceBot, Values.ColorMath.TowardBlack(surface.SurfaceBot, 0.08F), 0.12F)
            Dim bodyWash = Values.ColorMath.Mix(surface.SurfaceMid, surface.SurfaceTop, 0.04F)

            Dim outerBorder = Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.BorderOuter, surface.SurfaceMid, 0.18F), 44)
            Dim innerBorder = Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.BorderInner, surface.SurfaceTop, 0.12F), 10)
            Dim hairline = Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.BorderOuter, surface.BorderInner, 0.18F), 36)
            Dim liftTop = Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.SurfaceTop, surface.SurfaceMid, 0.12F), 18)
            Dim liftMid = Values.ColorMath.WithAlpha(Values.ColorMath.Mix(surface.SurfaceTop, surface.SurfaceMid, 0.22F), 10)

            Return New Rendering.FrameSurfaceSpec With {
                .Body = New Rendering.FrameSurfaceBodySpec With {
                    .TopColor = bodyTop,
                    .MidColor = bodyMid,
                    .BottomColor = bodyBottom,
                    .WashColor = bodyWash,
                    .DrawColdTint = False,
                    .ColdTintColor = SKColors.Transparent,
                    .ColdTintAlpha = 0
                },
                .Lift = New Rendering.FrameSurfaceLiftSpec With {
                    .Draw = True,
                    .TopColor = liftTop,
                    .MidColor = liftMid,
                    .InsetXPx = 5.0F,
                    .InsetTopPx = 2.0F,
                    .HeightPx = 0.0F
                },
                .Border = New Rendering.FrameSurfaceBorderSpec With {
                    .OuterColor = outerBorder,
                    .InnerColor = innerBorder,
                    .HairlineColor = hairline,
                    .GlowColor = SKColors.Transparent,
                    .OuterStrokePx = 0.9F,
                    .InnerStrokePx = 0.7F,
                    .HairlineStrokePx = 1.05F,
                    .GlowStrokePx = 0.0F,
                    .InnerInsetPx = 1.0F,
                    .HairlineAlpha = 36,
                    .GlowAlpha = 0,
                    .GlowBlurSigmaPx = 0.0F,
                    .DrawOuter = True,
                    .DrawInner = True,
                    .DrawHairline = True,
                    .DrawGlow = False
                }
            }
        End Function

        Private Sub DrawShortcutText(
    canvas As SKCanvas,
    ctx As ThemeContext,
    dpi As Single,
    rowState As Architecture.MelneZaState,
    menuEnabled As Boolean,
    menuTheme As IMenuTheme,
    text As String,
    bounds As SKRect)

            ' Rows without a shortcut return here, which is the usual case.
            If String.IsNullOrWhiteSpace(text) Then Return
            If canvas Is Nothing OrElse ctx Is Nothing OrElse menuTheme Is Nothing Then Return
            ' When narrow panels squeeze the shortcut box to 4 pixels or less in either direction,
            ' the shortcut is dropped instead of being drawn crushed.
            If bounds.Width <= 4.0F OrElse bounds.Height <= 4.0F Then Return

            ' Uses the chevron colour rather than the text colour, so shortcuts share the muted
            ' tone of the submenu arrows.
            Dim shortcutColor = _interactionResolver.ResolveChevronColor(ctx, rowState, menuEnabled, menuTheme)

            ' Right-aligned so that shortcuts line up against the icon reserve. The remaining
            ' typography arguments match those in DrawRowText.
            Values.TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            text,
            bounds,
            dpi,
            Values.Typography.TextStyle.Body,
            shortcutColor,
            Values.TypographyTextPrimitives.TextAlign.Right,
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)
        End Sub


        Private Shared Sub DrawSeparator(
        canvas As SKCanvas,
        panelRect As SKRect,
        y As Single,
        dpi As Single,
        menuTheme As IMenuTheme)

            If canvas Is Nothing OrElse menuTheme Is Nothing Then
                Return
            End If

            ' The line is inset 10 dp from both panel edges, so separators do not touch the
            ' border.
            Dim x1 = panelRect.Left + 10.0F * dpi
            Dim x2 = panelRect.Right - 10.0F * dpi
            ' Centres the line within the separator's band of separatorH height. At dpi 2, with y
            ' at 50, the line sits at 51 before half-pixel snapping.
            Dim sy = General.PixelSnap.SnapHalf(y + 1.0F * dpi * 0.5F)

            ' Antialiasing is off and the width is at least one pixel, so the separator stays a
            ' crisp line at low dpi.
            Using pen As New SKPaint() With {
            .IsAntialias = False,
            .IsDither = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
            .Color = menuTheme.Surface.BorderOuter.WithAlpha(40)
        }
                canvas.DrawLine(x1, sy, x2, sy, pen)
            End Using
        End Sub

        ''' <summary>
        ''' Always returns a list, never Nothing. A missing state, a missing row list or an
        ''' out-of-range level all yield an empty list, so the callers can loop without checks.
        ''' </summary>
        Private Shared Function ResolveRowsForLevel(
        m As DropDownMenuState,
        level As Integer) As List(Of DropDownMenuNode)

            If m Is Nothing Then Return New List(Of DropDownMenuNode)()
            If m.LevelRows Is Nothing Then Return New List(Of DropDownMenuNode)()
            If level < 0 OrElse level >= m.LevelRows.Count Then Return New List(Of DropDownMenuNode)()

            Dim rows = m.LevelRows(level)
            If rows Is Nothing Then Return New List(Of DropDownMenuNode)()

            Return rows
        End Function

        ' ================================================================
        '  Per-row rendering
        ' ================================================================

        Private Sub DrawRowText(
        canvas As SKCanvas,
        ctx As ThemeContext,
        dpi As Single,
        rowState As Architecture.MelneZaState,
        menuEnabled As Boolean,
        menuTheme As IMenuTheme,
        row As DropDownMenuNode,
        bounds As SKRect)

            ' Rows with no text draw no label but still keep their height, their overlay and any
            ' icon.
            If row Is Nothing OrElse String.IsNullOrEmpty(row.Text) Then Return
            If canvas Is Nothing OrElse ctx Is Nothing OrElse menuTheme Is Nothing Then Return

            Dim tc As SKColor = _interactionResolver.ResolveTextColor(ctx, rowState, menuEnabled, menuTheme)

            ' Danger rows tint the resolved text colour toward the theme's danger colour. The tint
            ' grows with interaction: 0.14 when disabled, 0.24 at rest, 0.34 when hovered, 0.38
            ' when pressed and 0.42 when selected. A danger colour with zero alpha turns the tint
            ' off.
            If row.Intent = DropDownMenuItemIntent.Danger AndAlso ctx.Theme IsNot Nothing Then
                Dim danger As SKColor = ctx.Theme.Semantics.Danger

                If danger.Alpha > 0 Then
                    ' DrawPanels passes Not rowDisabled here, so a single disabled danger row also
                    ' gets the weakest tint.
                    If Not menuEnabled Then
                        tc = Values.ColorMath.Mix(tc, danger, 0.14F)
                    Else
                        Select Case rowState
                            Case Architecture.MelneZaState.Hovered
                                tc = Values.ColorMath.Mix(tc, danger, 0.34F)

                            Case Architecture.MelneZaState.Selected
                                tc = Values.ColorMath.Mix(tc, danger, 0.42F)

                            Case Architecture.MelneZaState.Pressed
                                tc = Values.ColorMath.Mix(tc, danger, 0.38F)

                            Case Else
                                tc = Values.ColorMath.Mix(tc, danger, 0.24F)
                        End Select
                    End If
                End If
            End If

            Values.TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            row.Text,
            bounds,
            dpi,
            Values.Typography.TextStyle.Body,
            tc,
            Values.TypographyTextPrimitives.TextAlign.Left,
            False,
            Nothing,
            0.6F,
            18,
            0,
            0.75F,
            Nothing,
            Nothing)
        End Sub

        Private Sub DrawChevron(
        canvas As SKCanvas,
        ctx As ThemeContext,
        dpi As Single,
        rowState As Architecture.MelneZaState,
        menuEnabled As Boolean,
        menuTheme As IMenuTheme,
        pr As SKRect,
        rowTop As Single,
        rowH As Single,
        padX As Single)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse menuTheme Is Nothing Then Return

            ' The icon size has a floor of 7 pixels. At dpi 1 it is 8; at dpi 0.5 it is 7 rather
            ' than 4.
            Dim sz As Single = Math.Max(7.0F, 8.0F * dpi)
            Dim th As Single = Math.Max(1.0F, 1.35F * dpi)
            ' The centre sits 11 dp inside the right padding, which is the middle of the 22 dp
            ' chevron reserve.
            Dim cx As Single = General.PixelSnap.SnapHalf(pr.Right - padX - 11.0F * dpi)
            Dim cy As Single = General.PixelSnap.SnapHalf(rowTop + rowH * 0.5F)

            Dim cc As SKColor = _interactionResolver.ResolveChevronColor(ctx, rowState, menuEnabled, menuTheme)

            _icon.StrokeWidth = th
            _icon.Shader = Nothing
            _icon.Color = cc

            ' These points form a right-pointing arrow. With sz 8 they sit at (cx-2.8, cy-2.8),
            ' (cx+1.6, cy) and (cx-2.8, cy+2.8).
            Dim p1 As New SKPoint(cx - sz * 0.35F, cy - sz * 0.35F)
            Dim p2 As New SKPoint(cx + sz * 0.2F, cy)
            Dim p3 As New SKPoint(cx - sz * 0.35F, cy + sz * 0.35F)

            canvas.DrawLine(p1, p2, _icon)
            canvas.DrawLine(p2, p3, _icon)
        End Sub

        Private Sub DrawCheckMark(
        canvas As SKCanvas,
        ctx As ThemeContext,
        dpi As Single,
        rowState As Architecture.MelneZaState,
        menuEnabled As Boolean,
        menuTheme As IMenuTheme,
        pr As SKRect,
        rowTop As Single,
        rowH As Single,
        padX As Single)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse menuTheme Is Nothing Then Return

            ' Uses the same size and centre as the chevron but a slightly thicker stroke, and
            ' takes the text colour rather than the chevron colour.
            Dim sz As Single = Math.Max(7.0F, 8.0F * dpi)
            Dim th As Single = Math.Max(1.0F, 1.45F * dpi)
            Dim cx As Single = General.PixelSnap.SnapHalf(pr.Right - padX - 11.0F * dpi)
            Dim cy As Single = General.PixelSnap.SnapHalf(rowTop + rowH * 0.5F)

            Dim cc As SKColor = _interactionResolver.ResolveTextColor(ctx, rowState, menuEnabled, menuTheme)

            _icon.StrokeWidth = th
            _icon.Shader = Nothing
            _icon.Color = cc

            ' A short down-stroke followed by a long up-stroke. With sz 8 the points are (cx-3.36,
            ' cy+0.16), (cx-0.96, cy+2.56) and (cx+3.36, cy-2.72).
            Dim p1 As New SKPoint(cx - sz * 0.42F, cy + sz * 0.02F)
            Dim p2 As New SKPoint(cx - sz * 0.12F, cy + sz * 0.32F)
            Dim p3 As New SKPoint(cx + sz * 0.42F, cy - sz * 0.34F)

            canvas.DrawLine(p1, p2, _icon)
            canvas.DrawLine(p2, p3, _icon)
        End Sub


        ''' <summary>
        ''' Null entries and separators are skipped, so the result is the index of the first row
        ''' that can get an overlay, or -1 if there is none.
        ''' </summary>
        Private Shared Function FindFirstNonSeparatorRow(rows As List(Of DropDownMenuNode)) As Integer
            If rows Is Nothing OrElse rows.Count = 0 Then Return -1

            For i As Integer = 0 To rows.Count - 1
                Dim row = rows(i)
                If row Is Nothing Then Continue For
                If row.Kind = DropDownMenuNode.NodeKind.Separator Then Continue For

                Return i
            Next

            Return -1
        End Function

        ''' <summary>
        ''' This mirrors FindFirstNonSeparatorRow, scanning from the end, so a trailing separator
        ''' does not stop the last real row from reaching the panel bottom.
        ''' </summary>
        Private Shared Function FindLastNonSeparatorRow(rows As List(Of DropDownMenuNode)) As Integer
            If rows Is Nothing OrElse rows.Count = 0 Then Return -1

            For i As Integer = rows.Count - 1 To 0 Step -1
                Dim row = rows(i)
                If row Is Nothing Then Continue For
                If row.Kind = DropDownMenuNode.NodeKind.Separator Then Continue For

                Return i
            Next

            Return -1
        End Function

        Private Shared Function BuildMenuRowOverlayRect(
        panelRect As SKRect,
        rowTop As Single,
        rowBottom As Single,
        isFirst As Boolean,
        isLast As Boolean,
        dpi As Single,
        separatorHeight As Single) As SKRect

            dpi = General.PixelSnap.SafeDpi(dpi)

            ' Half the separator height is added to each side of a middle row. At dpi 1.5, a row
            ' from 100 to 142 becomes 99.25 to 142.75 before snapping, so neighbouring overlays
            ' meet with no gap.
            Dim halfSeparator As Single = Math.Max(0.0F, separatorHeight) * 0.5F

            Dim left As Single = panelRect.Left
            Dim right As Single = panelRect.Right

            ' The first row's overlay starts at the panel top, covering the padY gap, and the last
            ' row's overlay runs to the panel bottom. The overlays then fill the corners that the
            ' clip rounds.
            Dim top As Single = If(isFirst, panelRect.Top, rowTop - halfSeparator)
            Dim bottom As Single = If(isLast, panelRect.Bottom, rowBottom + halfSeparator)

            ' Both guards keep the rectangle at least one pixel wide and high, even when a
            ' degenerate panel or row is passed in.
            If right <= left Then right = left + 1.0F
            If bottom <= top Then bottom = top + 1.0F

            Return General.PixelSnap.SnapRectHalf(New SKRect(left, top, right, bottom))
        End Function

    End Class
End Namespace
