' Draws the popup panels of an open drop-down menu with SkiaSharp. For each level in the state's
' panel rectangles, it snaps the panel and paints its surface, using either a floating popup
' surface or a frame built from the menu theme. It then clips to the rounded panel and walks that
' level's rows from top to bottom, shifted by the level's scroll offset. Row state and
' hover/pressed overlays come from the interaction resolver, and helper methods draw the text, the
' shortcut, the chevron and the check mark. Panel rectangles, level rows, scroll offsets and
' content heights are all read from the state by the same level index.
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp
Imports ZenleNor.Values.DRAVOLIOTypography
Imports ZenleNor.Values.TypographyTextPrimitives
Imports ZenleNor.Architecture
Imports ZenleNor.Rendering
Imports ZenleNor.General
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components.DropDownMenu

    ''' <summary>
    ''' Owns DropDownMenu rendering: open popup panels, rows, separators, chevrons, and item surfaces.
    ''' Row state and row overlays are delegated to DropDownMenuInteractionResolver.
    ''' </summary>
    Friend NotInheritable Class DropDownMenuRenderer
        Implements IDisposable

        ''' <summary>
        ''' Shared by all instances and resolved when the class initialises. It feeds the
        ''' corner-radius lookup in DrawPanels and the render scope below. Shared initialisers run
        ''' in textual order, so this field must stay above _scope, or the scope would be built with
        ''' Nothing.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
       DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIODropDownMenuFloatContract))

        ''' <summary>
        ''' Declares every layer this renderer may draw to; Render checks it through RequireAnyLayer
        ''' before any drawing.
        ''' </summary>
        Private Shared ReadOnly _scope As DRAVOLIOContractRenderScope =
       DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIODropDownMenuFloatContract)(
           "DropDownMenuRenderer",
           _contract,
           DRAVOLIORenderLayer.Surface,
           DRAVOLIORenderLayer.FloatingChrome,
           DRAVOLIORenderLayer.Shadow,
           DRAVOLIORenderLayer.Text,
           DRAVOLIORenderLayer.Hover,
           DRAVOLIORenderLayer.Pressed,
           DRAVOLIORenderLayer.Focus)

        ''' <summary>
        ''' One stroke paint shared by DrawChevron and DrawCheckMark. Each of them overwrites stroke
        ''' width, shader and color before drawing, so no glyph inherits settings from the previous
        ''' one.
        ''' </summary>
        Private ReadOnly _icon As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round}

        ''' <summary>
        ''' Owned by this instance and released in Dispose; it paints the theme frame when the
        ''' floating popup surface is not drawn.
        ''' </summary>
        Private ReadOnly _frameSurface As New DRAVOLIOSurfaceFramePainter()
        Private ReadOnly _interactionResolver As New DropDownMenuInteractionResolver()
        ''' <summary>
        ''' Set by the first Dispose call; afterwards Dispose returns at once and Render draws
        ''' nothing.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Each owned resource is released in its own Try, so a failure while disposing the paint
        ''' still lets the frame painter be disposed. Exceptions go to the silencer and are not
        ''' rethrown.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed = True Then
                Return
            End If

            ' The flag is set before cleanup, so a repeated call returns early even if one of the
            ' cleanups throws.
            _disposed = True

            Try
                _icon.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\Reusable\Rendering\DropDownMenuRenderer.vb", 53)
            End Try

            Try
                _frameSurface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Menus\Reusable\Rendering\DropDownMenuRenderer.vb", 59)
            End Try
        End Sub

        ''' <summary>
        ''' Public entry point. It silently does nothing after disposal, when any argument is
        ''' Nothing, or when the menu is closed.
        ''' </summary>
        Friend Sub Render(
ByVal canvas As SKCanvas,
ByVal ctx As JalriRexContext,
ByVal dpi As Single,
ByVal m As DropDownMenuState)

            If _disposed = True OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse m Is Nothing Then Exit Sub
            ' The scope must allow at least one of the main drawing layers before any panel is
            ' painted.
            _scope.RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.FloatingChrome,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text)

            ' The DPI is normalised once here; every token multiplication in DrawPanels and its
            ' helpers uses this value.
            dpi = PixelSnap.SafeDpi(dpi)
            If m.IsOpen = True Then DrawPanels(canvas, ctx, dpi, m)
        End Sub

        Private Sub DrawPanels(
ByVal canvas As SKCanvas,
ByVal ctx As JalriRexContext,
ByVal dpi As Single,
ByVal m As DropDownMenuState)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse m Is Nothing Then Exit Sub
            ' With no panel rectangles there is nothing to draw, even if the menu is marked open.
            If m.PanelRects Is Nothing OrElse m.PanelRects.Count = 0 Then Exit Sub

            Dim appTheme = ctx.Theme
            If appTheme Is Nothing Then Exit Sub
            Dim families = DRAVOLIOAppThemeContracts.Families(appTheme)

            Dim menuTheme = families.Menu
            If menuTheme Is Nothing Then Exit Sub

            ' Menu tokens are logical sizes, and multiplying by dpi gives device pixels; at dpi
            ' 1.5 every padding, row and separator size grows by half.
            Dim padX As Single = Values.MenuTokens.DropDownPanelPadX * dpi
            Dim padY As Single = Values.MenuTokens.DropDownPanelPadY * dpi
            Dim rowH As Single = Values.MenuTokens.DropDownRowHeight * dpi
            Dim separatorH As Single = Values.MenuTokens.DropDownSeparatorHeight * dpi
            Dim subIndicatorW As Single = Values.MenuTokens.DropDownRightGlyphReserve * dpi

            ' These metrics are used only to snap each panel rectangle before it is drawn.
            Dim renderMetrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)

            ' lvl indexes PanelRects, LevelRows, the scroll offsets and LevelContentHeightsPx in
            ' parallel; a level with no row list gets an empty one and paints only its surface.
            For lvl = 0 To m.PanelRects.Count - 1
                Dim rawPr = m.PanelRects(lvl)

                ' Degenerate panels are rejected before snapping and again after it, because
                ' snapping can shrink a rectangle to 1 px or less.
                If rawPr.IsEmpty Then Continue For
                If rawPr.Width <= 1.0F Then Continue For
                If rawPr.Height <= 1.0F Then Continue For

                Dim pr = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(rawPr, renderMetrics)

                If pr.IsEmpty Then Continue For
                If pr.Width <= 1.0F Then Continue For
                If pr.Height <= 1.0F Then Continue For

                ' One radius per panel is used for the surface, the clip and the row overlays, so
                ' their corners coincide.
                Dim currentCornerRadiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, pr, dpi)
                currentCornerRadiusPx = PixelSnap.SafeRadius(currentCornerRadiusPx)

                ' The first and last real rows are found so that their overlays can reach the
                ' panel's top and bottom edges instead of stopping at the padding.
                Dim rows As List(Of DRAVOLIODropDownMenuNode) = ResolveRowsForLevel(m, lvl)
                Dim firstRow = FindFirstNonSeparatorRow(rows)
                Dim lastRow = FindLastNonSeparatorRow(rows)

                ' The frame spec is built for every panel but only drawn when the floating popup
                ' surface declines to draw.
                Dim menuSurfaceSpec As DRAVOLIOSurfaceFrameSpec =
      BuildMenuFrameSpec(menuTheme.Surface)

                ' If the switchable floating popup surface reports success, the theme-derived
                ' frame is skipped entirely.
                If _frameSurface.TryDrawSwitchableFloatingPopupSurface(
canvas,
ctx,
pr,
currentCornerRadiusPx,
dpi,
1.0F) = False Then
                    _frameSurface.Draw(
    canvas,
    pr,
    currentCornerRadiusPx,
    dpi,
    menuSurfaceSpec)
                End If

                ' Save pairs with the Restore in Finally, so the round clip is removed even if a
                ' row throws; otherwise later panels and drawing outside this renderer would stay
                ' clipped.
                canvas.Save()
                Try
                    ' The clip is applied during the ClipRoundRect call, so the round rect can be
                    ' disposed straight after. The final False requests a non-antialiased clip.
                    Using clipRR As New SKRoundRect()
                    clipRR.SetRectRadii(
                        pr,
                        {New SKPoint(currentCornerRadiusPx, currentCornerRadiusPx),
                         New SKPoint(currentCornerRadiusPx, currentCornerRadiusPx),
                         New SKPoint(currentCornerRadiusPx, currentCornerRadiusPx),
                         New SKPoint(currentCornerRadiusPx, currentCornerRadiusPx)})
                    canvas.ClipRoundRect(clipRR, SKClipOperation.Intersect, False)
                    End Using

                    ' Scrolling moves content up. With panel top 100, padY 6 and offset 40, y
                    ' starts at 66, so rows above 106 are culled.
                    Dim scrollOffsetPx = m.GetScrollOffsetPx(lvl)

                    Dim visibleTop = pr.Top + padY
                    Dim visibleBottom = pr.Bottom - padY
                    Dim y = visibleTop - scrollOffsetPx

                    For ri = 0 To rows.Count - 1
                        Dim row = rows(ri)

                        ' A null entry still takes one row height, so the rows after it keep their
                        ' positions.
                        If row Is Nothing Then
                            y += rowH
                            Continue For
                        End If

                        If row.Kind = DRAVOLIODropDownMenuNodeKind.Separator Then
                            ' A separator is drawn only if any part of it touches the visible
                            ' band, but it always advances y by its own height.
                            If y + separatorH >= visibleTop AndAlso y <= visibleBottom Then
                                DrawSeparator(canvas, pr, y, dpi, menuTheme)
                            End If
                            y += separatorH
                            Continue For
                        End If

                        Dim rowTop = y
                        Dim rowBottom = y + rowH

                        ' A row that lies wholly above the band is skipped, but y still advances
                        ' so later rows land correctly.
                        If rowBottom < visibleTop Then
                            y += rowH
                            Continue For
                        End If

                        ' y only grows, so once a row starts below the band no later row can be
                        ' visible and the loop ends; the scroll hints are still drawn.
                        If rowTop > visibleBottom Then Exit For

                        Dim isFirstPanelRow = (ri = firstRow)
                        Dim isLastPanelRow = (ri = lastRow)

                        ' The overlay rectangle is wider and taller than the row; see
                        ' BuildMenuRowOverlayRect.
                        Dim rowPr As SKRect =
            BuildMenuRowOverlayRect(
                pr,
                rowTop,
                rowBottom,
                isFirstPanelRow,
                isLastPanelRow,
                dpi,
                separatorH)

                        ' A disabled menu or a disabled row forces the Disabled state; the
                        ' resolver is consulted only for rows that are enabled.
                        Dim rowDisabled As Boolean = (m.Enabled = False OrElse row.Enabled = False)
                        Dim rowState As MelneZaState =
            If(rowDisabled,
               MelneZaState.Disabled,
               _interactionResolver.ResolveRowState(m, lvl, ri))

                        If _interactionResolver.ShouldDrawRowOverlay(rowState) Then
                            _interactionResolver.DrawRowOverlay(
                canvas,
                ctx,
                dpi,
                rowPr,
                currentCornerRadiusPx,
                isFirstPanelRow,
                isLastPanelRow,
                rowState,
                m.Enabled = False,
                menuTheme.ItemSurface)
                        End If

                        ' Submenu and checked rows reserve the same right-hand slot, because both
                        ' glyphs are centred 11 logical px inside the padded right edge.
                        Dim rightReserve As Single =
            If(row.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu OrElse row.IsChecked,
               subIndicatorW,
               0.0F)
                        ' The shortcut column has a fixed width of 72 logical px, which is 90 px
                        ' at dpi 1.25, and it exists only when the shortcut text is not blank.
                        Dim shortcutReserve As Single =
            If(String.IsNullOrWhiteSpace(row.ShortcutText), 0.0F, 72.0F * dpi)

                        ' The label ends exactly where the shortcut column begins. The shortcut's
                        ' left edge is clamped to the padded left edge, so in a narrow panel the
                        ' shortcut box never starts left of the content area.
                        Dim textBounds As SKRect = PixelSnap.SnapRectHalf(
            New SKRect(pr.Left + padX,
                       rowTop,
                       pr.Right - padX - rightReserve - shortcutReserve,
                       rowBottom))
                        Dim shortcutBounds As SKRect = PixelSnap.SnapRectHalf(
            New SKRect(Math.Max(pr.Left + padX, pr.Right - padX - rightReserve - shortcutReserve),
                       rowTop,
                       pr.Right - padX - rightReserve,
                       rowBottom))

                        ' The helpers' menuEnabled argument receives the row-level result, so it
                        ' is False when either the menu or the row is disabled.
                        DrawRowText(canvas, ctx, dpi, rowState, rowDisabled = False, menuTheme, row, textBounds)
                        DrawShortcutText(canvas, ctx, dpi, rowState, rowDisabled = False, menuTheme, row.ShortcutText, shortcutBounds)

                        ' The chevron takes precedence, so a submenu row that is also checked
                        ' shows only the chevron.
                        If row.Kind = DRAVOLIODropDownMenuNodeKind.SubMenu Then
                            DrawChevron(canvas, ctx, dpi, rowState, rowDisabled = False, menuTheme, pr, rowTop, rowH, padX)
                        ElseIf row.IsChecked Then
                            DrawCheckMark(canvas, ctx, dpi, rowState, rowDisabled = False, menuTheme, pr, rowTop, rowH, padX)
                        End If

                        y += rowH
                    Next

                    ' Scroll hints are drawn after the rows and while the panel clip is still
                    ' active, so they stay inside the rounded panel.
                    DrawScrollEdgeIndicators(
        canvas,
        pr,
        dpi,
        menuTheme,
        scrollOffsetPx,
        ResolveContentHeightForLevel(m, lvl))

                Finally
                    canvas.Restore()
                End Try

            Next
        End Sub

        ''' <summary>
        ''' Derives the fallback frame from the theme's top, middle and bottom surface colors and
        ''' its border colors. Each result is a small blend of two theme colors, and the borders and
        ''' lift also get a reduced alpha.
        ''' </summary>
        Private Shared Function BuildMenuFrameSpec(ByVal surface As DRAVOLIOMenuSurfaceTheme) As DRAVOLIOSurfaceFrameSpec

            Dim topCol As SKColor = ColorMath.Mix(surface.SurfaceTop, surface.SurfaceMid, 0.06F)
            Dim midCol As SKColor = surface.SurfaceMid
            ' The bottom color is the theme bottom blended with a darkened copy of itself.
            Dim botCol As SKColor = ColorMath.Mix(
        surface.SurfaceBot,
        ColorMath.TowardBlack(surface.SurfaceBot, 0.08F),
        0.12F)

            Dim washCol As SKColor = ColorMath.Mix(surface.SurfaceMid, surface.SurfaceTop, 0.04F)

            Dim outerCol As SKColor =
        ColorMath.WithAlpha(
            ColorMath.Mix(surface.BorderOuter, surface.SurfaceMid, 0.18F),
            44.0F)

            Dim innerCol As SKColor =
        ColorMath.WithAlpha(
            ColorMath.Mix(surface.BorderInner, surface.SurfaceTop, 0.12F),
            10.0F)

            Dim hairlineCol As SKColor =
        ColorMath.WithAlpha(
            ColorMath.Mix(surface.BorderOuter, surface.BorderInner, 0.18F),
            36.0F)

            Dim liftTopCol As SKColor =
        ColorMath.WithAlpha(
            ColorMath.Mix(surface.SurfaceTop, surface.SurfaceMid, 0.12F),
            18.0F)

            Dim liftMidCol As SKColor =
        ColorMath.WithAlpha(
            ColorMath.Mix(surface.SurfaceTop, surface.SurfaceMid, 0.22F),
            10.0F)

            ' Only the outer, inner and hairline borders and the lift are enabled; glow and cold
            ' tint are switched off and their colors, alphas and widths are zeroed.
            Return New DRAVOLIOSurfaceFrameSpec() With {
        .Body = New DRAVOLIOSurfaceFrameBodySpec() With {
            .TopColor = topCol,
            .MidColor = midCol,
            .BottomColor = botCol,
            .WashColor = washCol,
            .DrawColdTint = False,
            .ColdTintColor = SKColors.Transparent,
            .ColdTintAlpha = 0
        },
        .Lift = New DRAVOLIOSurfaceFrameLiftSpec() With {
            .Draw = True,
            .TopColor = liftTopCol,
            .MidColor = liftMidCol,
            .InsetXPx = 5.0F,
            .InsetTopPx = 2.0F,
            .HeightPx = 0.0F
        },
        .Border = New DRAVOLIOSurfaceFrameBorderSpec() With {
            .OuterColor = outerCol,
            .InnerColor = innerCol,
            .HairlineColor = hairlineCol,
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

        ''' <summary>
        ''' Right-aligns the shortcut text in its column, in the color the resolver gives chevrons.
        ''' It draws nothing for blank text or for bounds of 4 px or less in either dimension. The
        ''' remaining arguments match DrawRowText, so both columns render alike except for
        ''' alignment.
        ''' </summary>
        Private Sub DrawShortcutText(
ByVal canvas As SKCanvas,
ByVal ctx As JalriRexContext,
ByVal dpi As Single,
ByVal rowState As MelneZaState,
ByVal menuEnabled As Boolean,
ByVal menuTheme As IMASMenuTheme,
ByVal text As String,
ByVal bounds As SKRect)

            If String.IsNullOrWhiteSpace(text) Then Exit Sub
            If canvas Is Nothing OrElse ctx Is Nothing OrElse menuTheme Is Nothing Then Exit Sub
            If bounds.Width <= 4.0F OrElse bounds.Height <= 4.0F Then Exit Sub

            Dim textColor As SKColor =
      _interactionResolver.ResolveChevronColor(
          ctx,
          rowState,
          menuEnabled,
          menuTheme)

            DrawSingleLineText(
    canvas,
    ctx,
    text,
    bounds,
    dpi,
    DRAVOLIOTextStyle.Body,
    textColor,
    TextAlign.Right,
    False,
    Nothing,
    0.6F,
    CByte(18),
    CByte(0),
    0.75F,
    Nothing,
    Nothing)
        End Sub

        ''' <summary>
        ''' Draws a 1-logical-px line inset 10 logical px from each panel side. At dpi 2 that is a
        ''' 20 px inset, a 2 px stroke and a line at y + 1 snapped to a half pixel. Antialiasing is
        ''' off so the rule stays crisp.
        ''' </summary>
        Private Shared Sub DrawSeparator(
  ByVal canvas As SKCanvas,
  ByVal panelRect As SKRect,
  ByVal y As Single,
  ByVal dpi As Single,
  ByVal menuTheme As IMASMenuTheme)

            If canvas Is Nothing OrElse menuTheme Is Nothing Then Exit Sub

            Dim x1 As Single = panelRect.Left + 10.0F * dpi
            Dim x2 As Single = panelRect.Right - 10.0F * dpi
            Dim lineY As Single = PixelSnap.SnapHalf(y + 1.0F * dpi * 0.5F)

            Using p As New SKPaint() With {
        .IsAntialias = False,
        .IsDither = False,
        .Style = SKPaintStyle.Stroke,
        .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
        .Color = menuTheme.Surface.BorderOuter.WithAlpha(Values.MenuTokens.DropDownRowSeparatorAlpha)}
                canvas.DrawLine(x1, lineY, x2, lineY, p)
            End Using
        End Sub

        ''' <summary>
        ''' Returns 0 for a missing state or list, an out-of-range level, or a negative stored
        ''' value; a zero height never triggers scroll hints.
        ''' </summary>
        Private Shared Function ResolveContentHeightForLevel(
    ByVal m As DropDownMenuState,
    ByVal level As Integer) As Single

            If m Is Nothing OrElse m.LevelContentHeightsPx Is Nothing Then Return 0.0F
            If level < 0 OrElse level >= m.LevelContentHeightsPx.Count Then Return 0.0F

            Return Math.Max(0.0F, m.LevelContentHeightsPx(level))
        End Function

        ''' <summary>
        ''' Draws a faint line at the top and/or bottom of the row band when content is scrolled out
        ''' of view on that side.
        ''' </summary>
        Private Shared Sub DrawScrollEdgeIndicators(
    ByVal canvas As SKCanvas,
    ByVal panelRect As SKRect,
    ByVal dpi As Single,
    ByVal menuTheme As IMASMenuTheme,
    ByVal scrollOffsetPx As Single,
    ByVal contentHeightPx As Single)

            If canvas Is Nothing OrElse menuTheme Is Nothing Then Exit Sub
            If panelRect.IsEmpty Then Exit Sub
            If panelRect.Width <= 1.0F OrElse panelRect.Height <= 1.0F Then Exit Sub

            dpi = PixelSnap.SafeDpi(dpi)

            ' DrawPanels uses the same vertical padding, so the hints line up with the visible row
            ' band.
            Dim vPadY As Single = Values.MenuTokens.DropDownPanelPadY * dpi
            ' This must use the same vertical padding as DrawPanels, so that the hints line up
            ' with the visible row band.
            Dim visibleH As Single = Math.Max(0.0F, panelRect.Height - vPadY * 2.0F)

            ' Content that fits within the band, with a 0.5 px tolerance, needs no hints.
            If contentHeightPx <= visibleH + 0.5F Then Exit Sub

            ' Take a panel 300 high with padY 6, so visibleH is 288, and content 400 high. At
            ' offset 0 only the bottom hint shows (0 < 111.5). At offset 112 only the top hint
            ' shows.
            Dim hasTop As Boolean = scrollOffsetPx > 0.5F
            Dim hasBottom As Boolean = scrollOffsetPx < (contentHeightPx - visibleH - 0.5F)

            If hasTop = False AndAlso hasBottom = False Then Exit Sub

            Dim hintPadX As Single = 12.0F * dpi
            Dim x1 As Single = panelRect.Left + hintPadX
            Dim x2 As Single = panelRect.Right - hintPadX

            ' Each hint sits 1 logical px outside the row band, in the padding, so it does not
            ' overlap a row.
            Dim yTop As Single = PixelSnap.SnapHalf(panelRect.Top + vPadY - 1.0F * dpi)
            Dim yBottom As Single = PixelSnap.SnapHalf(panelRect.Bottom - vPadY + 1.0F * dpi)

            Using p As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeCap = SKStrokeCap.Round,
        .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
        .Color = menuTheme.Surface.BorderOuter.WithAlpha(48)
    }

                If hasTop Then
                    canvas.DrawLine(x1, yTop, x2, yTop, p)
                End If

                If hasBottom Then
                    canvas.DrawLine(x1, yBottom, x2, yBottom, p)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Never returns Nothing. A missing state or list, an out-of-range level or a null entry
        ''' all yield a new empty list, so DrawPanels can loop without checks. Otherwise it returns
        ''' the state's own list.
        ''' </summary>
        Private Shared Function ResolveRowsForLevel(
    ByVal m As DropDownMenuState,
    ByVal level As Integer) As List(Of DRAVOLIODropDownMenuNode)

            If m Is Nothing Then Return New List(Of DRAVOLIODropDownMenuNode)()
            If m.LevelRows Is Nothing Then Return New List(Of DRAVOLIODropDownMenuNode)()
            If level < 0 OrElse level >= m.LevelRows.Count Then Return New List(Of DRAVOLIODropDownMenuNode)()

            Dim rows As List(Of DRAVOLIODropDownMenuNode) = m.LevelRows(level)
            If rows Is Nothing Then Return New List(Of DRAVOLIODropDownMenuNode)()

            Return rows
        End Function

        ''' <summary>
        ''' Draws the left-aligned row label. Rows with Danger intent are tinted toward the theme's
        ''' danger color, more strongly in more active states.
        ''' </summary>
        Private Sub DrawRowText(
 ByVal canvas As SKCanvas,
 ByVal ctx As JalriRexContext,
 ByVal dpi As Single,
 ByVal rowState As MelneZaState,
 ByVal menuEnabled As Boolean,
 ByVal menuTheme As IMASMenuTheme,
 ByVal row As DRAVOLIODropDownMenuNode,
 ByVal bounds As SKRect)

            If row Is Nothing OrElse String.IsNullOrEmpty(row.Text) Then Exit Sub
            If canvas Is Nothing OrElse ctx Is Nothing OrElse menuTheme Is Nothing Then Exit Sub

            Dim textColor As SKColor =
            _interactionResolver.ResolveTextColor(
                ctx,
                rowState,
                menuEnabled,
                menuTheme)

            ' The tint applies only when a theme exists and the danger color is not fully
            ' transparent. Disabled rows or menus blend 0.14 toward danger, hovered 0.34, pressed
            ' 0.38, selected 0.42, and any other state 0.24.
            If row.Intent = DRAVOLIODropDownMenuItemIntent.Danger AndAlso ctx.Theme IsNot Nothing Then
                Dim foundation = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme)

                Dim dangerColor As SKColor = foundation.Semantics.Danger
                If dangerColor.Alpha > 0 Then
                    If menuEnabled = False Then
                        textColor = ColorMath.Mix(textColor, dangerColor, 0.14F)
                    Else
                        Select Case rowState
                            Case MelneZaState.Hovered
                                textColor = ColorMath.Mix(textColor, dangerColor, 0.34F)

                            Case MelneZaState.Selected
                                textColor = ColorMath.Mix(textColor, dangerColor, 0.42F)

                            Case MelneZaState.Pressed
                                textColor = ColorMath.Mix(textColor, dangerColor, 0.38F)

                            Case Else
                                textColor = ColorMath.Mix(textColor, dangerColor, 0.24F)

                        End Select
                    End If
                End If
            End If

            DrawSingleLineText(
        canvas,
        ctx,
        row.Text,
        bounds,
        dpi,
        DRAVOLIOTextStyle.Body,
        textColor,
     TextAlign.Left,
     False,
     Nothing,
     0.6F,
     CByte(18),
     CByte(0),
     0.75F,
     Nothing,
     Nothing)
        End Sub

        ''' <summary>
        ''' Draws a right-pointing open chevron in the reserved right slot. The size is at least 7
        ''' px, so at dpi 0.75 it is clamped up from 6. At dpi 1 the size is 8 and the points are
        ''' (cx−2.8, cy−2.8), (cx+1.6, cy) and (cx−2.8, cy+2.8).
        ''' </summary>
        Private Sub DrawChevron(
        ByVal canvas As SKCanvas,
        ByVal ctx As JalriRexContext,
        ByVal dpi As Single,
        ByVal rowState As MelneZaState,
        ByVal menuEnabled As Boolean,
        ByVal menuTheme As IMASMenuTheme,
        ByVal pr As SKRect,
        ByVal rowTop As Single,
        ByVal rowH As Single,
        ByVal padX As Single)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse menuTheme Is Nothing Then Exit Sub

            Dim chevronSize As Single = Math.Max(7.0F, 8.0F * dpi)
            Dim strokeW As Single = Math.Max(1.0F, 1.35F * dpi)

            Dim cx As Single = PixelSnap.SnapHalf(pr.Right - padX - 11.0F * dpi)
            Dim cy As Single = PixelSnap.SnapHalf(rowTop + rowH * 0.5F)

            Dim chevronColor As SKColor =
            _interactionResolver.ResolveChevronColor(
                ctx,
                rowState,
                menuEnabled,
                menuTheme)

            ' The shared paint is reset here because the check mark and any earlier use may have
            ' left a different width or color.
            _icon.StrokeWidth = strokeW
            _icon.Shader = Nothing
            _icon.Color = chevronColor

            Dim p1 As New SKPoint(cx - chevronSize * 0.35F, cy - chevronSize * 0.35F)
            Dim p2 As New SKPoint(cx + chevronSize * 0.2F, cy)
            Dim p3 As New SKPoint(cx - chevronSize * 0.35F, cy + chevronSize * 0.35F)

            canvas.DrawLine(p1, p2, _icon)
            canvas.DrawLine(p2, p3, _icon)
        End Sub

        ''' <summary>
        ''' Draws a two-stroke check mark in the same slot as the chevron, in the label color rather
        ''' than the chevron color. At dpi 1 its points are (cx−3.36, cy+0.16), (cx−0.96, cy+2.56)
        ''' and (cx+3.36, cy−2.72).
        ''' </summary>
        Private Sub DrawCheckMark(
    ByVal canvas As SKCanvas,
    ByVal ctx As JalriRexContext,
    ByVal dpi As Single,
    ByVal rowState As MelneZaState,
    ByVal menuEnabled As Boolean,
    ByVal menuTheme As IMASMenuTheme,
    ByVal pr As SKRect,
    ByVal rowTop As Single,
    ByVal rowH As Single,
    ByVal padX As Single)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse menuTheme Is Nothing Then Exit Sub

            Dim checkSize As Single = Math.Max(7.0F, 8.0F * dpi)
            Dim strokeW As Single = Math.Max(1.0F, 1.45F * dpi)

            Dim cx As Single = PixelSnap.SnapHalf(pr.Right - padX - 11.0F * dpi)
            Dim cy As Single = PixelSnap.SnapHalf(rowTop + rowH * 0.5F)

            Dim checkColor As SKColor =
            _interactionResolver.ResolveTextColor(
                ctx,
                rowState,
                menuEnabled,
                menuTheme)

            _icon.StrokeWidth = strokeW
            _icon.Shader = Nothing
            _icon.Color = checkColor

            Dim p1 As New SKPoint(cx - checkSize * 0.42F, cy + checkSize * 0.02F)
            Dim p2 As New SKPoint(cx - checkSize * 0.12F, cy + checkSize * 0.32F)
            Dim p3 As New SKPoint(cx + checkSize * 0.42F, cy - checkSize * 0.34F)

            canvas.DrawLine(p1, p2, _icon)
            canvas.DrawLine(p2, p3, _icon)
        End Sub

        ''' <summary>
        ''' Returns −1 when the list has no non-null, non-separator row; in that case no row index
        ''' matches, and no overlay is stretched to the panel top.
        ''' </summary>
        Private Shared Function FindFirstNonSeparatorRow(ByVal rows As List(Of DRAVOLIODropDownMenuNode)) As Integer
            If rows Is Nothing OrElse rows.Count = 0 Then Return -1

            For i As Integer = 0 To rows.Count - 1
                Dim row = rows(i)
                If row IsNot Nothing AndAlso row.Kind <> DRAVOLIODropDownMenuNodeKind.Separator Then Return i
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Scans from the end. When only one real row exists, both indexes are equal and that row's
        ''' overlay spans the panel from top to bottom.
        ''' </summary>
        Private Shared Function FindLastNonSeparatorRow(ByVal rows As List(Of DRAVOLIODropDownMenuNode)) As Integer
            If rows Is Nothing OrElse rows.Count = 0 Then Return -1

            For i As Integer = rows.Count - 1 To 0 Step -1
                Dim row = rows(i)
                If row IsNot Nothing AndAlso row.Kind <> DRAVOLIODropDownMenuNodeKind.Separator Then Return i
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Builds the menu row overlay/active rectangle so it aligns to the open panel border
        ''' and consumes adjacent separator half-gaps. This prevents square corners from appearing
        ''' when a hover, flash, selected, or active overlay is clipped by the popup panel.
        ''' </summary>
        Private Shared Function BuildMenuRowOverlayRect(
    ByVal panelRect As SKRect,
    ByVal rowTop As Single,
    ByVal rowBottom As Single,
    ByVal isFirst As Boolean,
    ByVal isLast As Boolean,
    ByVal dpi As Single,
    ByVal separatorHeight As Single) As SKRect

            dpi = PixelSnap.SafeDpi(dpi)

            ' Overlays grow by half a separator on each inner side. With a separator of 9 px, a
            ' row from 40 to 68 gets an overlay from 35.5 to 72.5.
            Dim halfSeparator As Single = Math.Max(0.0F, separatorHeight) * 0.5F

            Dim left As Single = panelRect.Left
            Dim right As Single = panelRect.Right

            ' The first row's overlay starts at the panel top and the last row's ends at the panel
            ' bottom, covering the padding so the panel's rounded clip shapes the overlay corners.
            Dim top As Single = If(isFirst, panelRect.Top, rowTop - halfSeparator)
            Dim bottom As Single = If(isLast, panelRect.Bottom, rowBottom + halfSeparator)

            ' Degenerate input still yields a rectangle at least 1 px wide and tall.
            If right <= left Then right = left + 1.0F
            If bottom <= top Then bottom = top + 1.0F

            Return PixelSnap.SnapRectHalf(New SKRect(left, top, right, bottom))
        End Function

    End Class

End Namespace
