' Paints a scrolling list of selector rows on a SkiaSharp canvas and maps pointer positions back
' to row indices. RenderList builds a theme environment and asks SelectorItemLayout for the
' visible index range. It then draws every visible row's shadow unclipped, clips to the list rect
' and paints each row: the chip surface through SelectorItemStateRenderer, then the count badge,
' icon and label inside the chip's rounded clip. Each row's colors follow one state chosen from
' the owner's selected, pressed and hover indices. The renderer owns a shadow painter shared with
' its state renderer, plus two glyph paints; Dispose releases all three, after which rendering and
' hit testing do nothing.
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.Icons
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.General
Imports ZenleNor.TextRendering

Namespace ZenleNor.Components

    ''' <summary>
    ''' Renderer عناصر SelectorItem.
    ''' - This renderer handles list geometry, item rows, chips, badges, and icons.
    ''' - Selector chip surface rendering is delegated to SelectorItemStateRenderer.
    ''' - Item hierarchy: SelectorItemRenderer -> SelectorItemStateRenderer -> DRAVOLIOVisualPrimitivesPainter.
    '''
    ''' AGENT CONTEXT - EXACT OWNERSHIP WHEN EDITING THIS FILE:
    ''' 1. NEW OWNERSHIP: Selector item rows, separators, key-label/badge layout, icon color states, and selector icon rendering.
    ''' 2. MAY MODIFY: This file only for selector item painting.
    ''' 3. DELEGATES: Surface/hover/pressed chip rendering to SelectorItemStateRenderer.
    ''' 4. DELEGATES: SelectorItem state/geometry to SelectorItemLayout.
    ''' 5. FORBIDDEN ACTIONS: Do not move icon/badge painting into SelectorItemStateRenderer.
    '''
    ''' SAFETY RULES:
    ''' - Never change X/Y 
    ''' - Never change _shadow.DrawLayeredShadow signature
    ''' </summary>
    Friend NotInheritable Class SelectorItemRenderer
        Implements IDisposable

        ''' <summary>
        ''' Resolved once per type for the selector item control and shared by every instance; it
        ''' feeds the shadow painter and the corner radius resolver.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(Controls.DRAVOLIOSelectorItemControl))

        ''' <summary>
        ''' Declares the five layers this renderer may paint. RenderList checks them through
        ''' RequireAnyLayer before drawing anything.
        ''' </summary>
        Private Shared ReadOnly _scope As DRAVOLIOContractRenderScope =
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of Controls.DRAVOLIOSelectorItemControl)(
                "SelectorItemRenderer",
                _contract,
                New DRAVOLIORenderLayer() {
                    DRAVOLIORenderLayer.Surface,
                    DRAVOLIORenderLayer.Shadow,
                    DRAVOLIORenderLayer.Text,
                    DRAVOLIORenderLayer.Hover,
                    DRAVOLIORenderLayer.Pressed
                })

        Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter
        ''' <summary>
        ''' Created here and passed to the state renderer in the constructor, so this class is its
        ''' only disposer.
        ''' </summary>
        Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
        ''' <summary>
        ''' Receives both _primitives and _shadow, so chip surfaces and item shadows are drawn with
        ''' the same painter instances.
        ''' </summary>
        Private ReadOnly _chipState As SelectorItemStateRenderer
        ''' <summary>
        ''' Set at the start of Dispose. RenderList and HitIndex check it, so calls after disposal
        ''' draw nothing and hit nothing.
        ''' </summary>
        Private _disposed As Boolean

        ' Cached glyph paints per-renderer. Same lifetime model as the DrawIcon glyph pair.
        Private ReadOnly _glyphFill As New SKPaint() With {
            .IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill
        }
        ''' <summary>
        ''' Reused for the final icon outline pass. DrawIcon rewrites its color, width, caps, joins
        ''' and shader on every call.
        ''' </summary>
        Private ReadOnly _glyphStroke As New SKPaint() With {
            .IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke
        }

        ''' <summary>
        ''' Multiplied by DPI before use, so at DPI 1.5 a badge is never narrower than 72 px.
        ''' </summary>
        Private Const BadgeMinWidthPx As Single = 48.0F
        ''' <summary>
        ''' Applied to measured text width plus padding, so wide counts get 10 percent extra room.
        ''' </summary>
        Private Const BadgeWidthFactor As Single = 1.1F
        ''' <summary>
        ''' Fraction of row height kept clear above and below the badge divider, before the 6 px
        ''' floor and the 24 percent cap are applied.
        ''' </summary>
        Private Const BadgeDividerInsetFactor As Single = 0.18F
        Private Const IconFillAlpha As Byte = 235 ' matches DRAVOLIO surface.icon foreground role alpha.
        Private Const IconStrokeAlpha As Byte = 90 ' reduced for simpler, cleaner line-art.
        ''' <summary>
        ''' Fraction of icon width used as the outline stroke width. For a 20 px icon this gives 1.9
        ''' px, above the DPI floor at DPI 1.
        ''' </summary>
        Private Const IconStrokeWidthFactor As Single = 0.095F
        Private Const IconStrokeMinPx As Single = 1.0F

        ''' <summary>
        ''' The state renderer is handed this instance's shadow painter, so both paint through one
        ''' DRAVOLIOShadowPainter. This class creates it and disposes it.
        ''' </summary>
        Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter)
            ' Fails at once on a null painter, so no later drawing path has to check it.
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            _primitives = primitives
            _chipState = New SelectorItemStateRenderer(_primitives, _shadow)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            ' Each resource is released in its own Try block, so a failure on one still lets the
            ' others be released. Failures are passed to the silencer instead of escaping Dispose.
            Try
                _shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose",
                                                           "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Selectors\SelectorItem\SelectorItemRenderer.vb",
                                                           74)
            End Try

            Try
                _glyphFill.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose",
                                                           "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Selectors\SelectorItem\SelectorItemRenderer.vb",
                                                           79)
            End Try

            Try
                _glyphStroke.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose",
                                                           "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Selectors\SelectorItem\SelectorItemRenderer.vb",
                                                           84)
            End Try

        End Sub

        ''' <summary>
        ''' Renders the category list with scroll, clipping, and item shadows.
        ''' </summary>
        Friend Sub RenderList(canvas As SKCanvas,
                              ctx As JalriRexContext,
                              lay As SelectorItemLayout.Metrics,
                              owner As SelectorItem,
                              scrollOffset As Single,
                              contentShiftX As Single,
                              needScroll As Boolean)
            ' Missing inputs or a disposed renderer make the call a silent no-op rather than an
            ' error. An empty list rect also ends it before any layer check.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing Then Exit Sub
            If lay.ListR.IsEmpty Then Exit Sub

            _scope.RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed)

            ' An empty item list paints nothing, not even shadows.
            Dim n As Integer = owner.Items.Count
            If n <= 0 Then Exit Sub

            Dim env As New SelectorItemRenderEnv()
            ' A missing theme, selector family or surface foundation skips the whole frame.
            If Not TryBuildEnv(ctx, env) Then Exit Sub

            Dim firstVis As Integer = -1
            Dim lastVis As Integer = -1
            ' The layout decides which rows intersect the viewport for this scroll offset. Only
            ' those indices are shadowed and painted, which bounds the per-frame work to visible
            ' rows.
            If Not SelectorItemLayout.TryComputeVisibleIndexRange(lay, scrollOffset, n, needScroll, firstVis, lastVis) Then
                Exit Sub
            End If

            ' Shadows are drawn before the clip is set, so they can spill past the list edges.
            ' Because they are drawn first, chips painted later sit on top of them.
            DrawItemShadows(canvas, lay, firstVis, lastVis, scrollOffset, contentShiftX, needScroll, env)

            ' The save count is captured so the Finally block restores the canvas exactly, even if
            ' an item draw throws. Without that, the list clip would leak into whatever the caller
            ' draws next.
            Dim saveCount As Integer = canvas.Save()
            Try
                ' Intersect with anti-aliasing limits row surfaces, badges and labels to the list
                ' viewport, so partly scrolled rows are cut cleanly at its edge.
                canvas.ClipRect(lay.ListR, SKClipOperation.Intersect, True)
                DrawItems(canvas, ctx, lay, owner, firstVis, lastVis, scrollOffset, contentShiftX, needScroll, env)
            Finally
                canvas.RestoreToCount(saveCount)
            End Try
        End Sub

        ''' <summary>بمنع أي Hit outside ListR.</summary>
        Friend Function HitIndex(lay As SelectorItemLayout.Metrics,
                                 ptPx As SKPoint,
                                 scrollOffset As Single,
                                 count As Integer,
                                 needScroll As Boolean,
                                 contentShiftX As Single) As Integer
            ' Returns -1 after disposal, the same value a miss produces in this code path.
            If _disposed Then Return -1
            ' All geometry comes from SelectorItemLayout, with the same scroll, shift and
            ' needScroll inputs that RenderList uses, so a hit matches the row painted under the
            ' pointer.
            Return SelectorItemLayout.HitCategoryIndex(lay, ptPx, scrollOffset, count, needScroll, contentShiftX)
        End Function

        Private Function TryBuildEnv(ctx As JalriRexContext, ByRef env As SelectorItemRenderEnv) As Boolean
            ' Fills env from the theme in one pass, so every draw helper reads the same DPI, ring
            ' metrics and color families for the whole frame.
            Dim t As IMASAppTheme = ctx.Theme
            If t Is Nothing Then Return False
            If DRAVOLIOAppThemeContracts.Families(t).SelectorItem Is Nothing Then Return False
            If DRAVOLIOAppThemeContracts.Foundation(t).Surface Is Nothing Then Return False

            ' DPI goes through PixelSnap.SafeDpi before anything scales by it. Ring metrics are
            ' derived from this value.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim cat As ZenleNor.Theming.IMASSelectorItemTheme = DRAVOLIOAppThemeContracts.Families(t).SelectorItem

            env.ThemeContext = ctx
            env.Dpi = dpi
            env.RingMetrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
            env.Core = cat.Core
            env.Chip = cat.Chip
            env.Badge = cat.Badge
            env.Surface = DRAVOLIOAppThemeContracts.Foundation(t).Surface
            env.Foundation = DRAVOLIOAppThemeContracts.Foundation(t)
            env.AppTheme = t
            Return True
        End Function

        ' ----- layer 1: shadow ------------------------------------------------

        Private Sub DrawItemShadows(canvas As SKCanvas,
                                    lay As SelectorItemLayout.Metrics,
                                    firstIndex As Integer,
                                    lastIndex As Integer,
                                    scrollOffset As Single,
                                    contentShiftX As Single,
                                    needScroll As Boolean,
                                    env As SelectorItemRenderEnv)
            ' Multi-pass shadow: draw each category's shadow in its own window
            ' so categories behave like independent buttons sharing the host bed.
            For i As Integer = firstIndex To lastIndex
                ' Uses the same raw rect and the same snapping as DrawSingleItem, so each shadow
                ' lines up with the chip painted over it.
                Dim baseR As SKRect = GetItemRawRect(lay, i, scrollOffset, contentShiftX, needScroll)
                If baseR.IsEmpty Then Continue For

                Dim glow As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(baseR, env.RingMetrics)
                ' Rects of 1 px or less after snapping are skipped, matching the item pass, so no
                ' shadow is drawn without a chip.
                If glow.Width <= 1.0F OrElse glow.Height <= 1.0F Then Continue For

                _shadow.DrawLayeredShadow(canvas, glow, _contract, env.Dpi, env.Surface)
            Next
        End Sub

        ' ----- layer 2..N: item surfaces, badges, icons, labels ---------------

        Private Sub DrawItems(canvas As SKCanvas,
                              ctx As JalriRexContext,
                              lay As SelectorItemLayout.Metrics,
                              owner As SelectorItem,
                              firstIndex As Integer,
                              lastIndex As Integer,
                              scrollOffset As Single,
                              contentShiftX As Single,
                              needScroll As Boolean,
                              env As SelectorItemRenderEnv)
            ' A null entry in the visible range is skipped; other rows still paint.
            For i As Integer = firstIndex To lastIndex
                Dim it As DRAVOLIOSelectorItemEntry = owner.Items(i)
                If it Is Nothing Then Continue For
                DrawSingleItem(canvas, ctx, lay, owner, it, i, scrollOffset, contentShiftX, needScroll, env)
            Next
        End Sub

        Private Sub DrawSingleItem(canvas As SKCanvas,
                                   ctx As JalriRexContext,
                                   lay As SelectorItemLayout.Metrics,
                                   owner As SelectorItem,
                                   it As DRAVOLIOSelectorItemEntry,
                                   index As Integer,
                                   scrollOffset As Single,
                                   contentShiftX As Single,
                                   needScroll As Boolean,
                                   env As SelectorItemRenderEnv)

            ' The raw rect depends on scroll offset and content shift. Snapping then aligns it to
            ' the interaction ring grid before any drawing.
            Dim baseR As SKRect = GetItemRawRect(lay, index, scrollOffset, contentShiftX, needScroll)
            If baseR.IsEmpty Then Exit Sub

            Dim snapped As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(baseR, env.RingMetrics)
            If snapped.Width <= 1.0F OrElse snapped.Height <= 1.0F Then Exit Sub

            ' The radius is computed once per row and used both for the chip surface and for the
            ' clip below, so content is trimmed at the same corners the surface shows.
            Dim radiusPx As Single = ResolveChipRadius(snapped, env.Dpi)
            Dim st As MelneZaState = ResolveItemState(owner, index)

            ' The surface is painted outside the clip, giving the state renderer the full snapped
            ' rect.
            DrawChipSurface(canvas, lay, snapped, radiusPx, st, env)

            ' Badge, icon and label are clipped to the chip's rounded rect, so none of them bleeds
            ' past its corners.
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, snapped, radiusPx,
                Sub()
                    ' Text and icon colors come from the state renderer before the badge is drawn,
                    ' so all three parts read the same state.
                    Dim txtCol As SKColor = _chipState.ResolveItemTextColor(st, env)
                    Dim iconCol As SKColor = _chipState.ResolveItemIconColor(st, env)
                    Dim badgeR As SKRect = DrawBadge(canvas, ctx, lay, snapped, it, st, env)
                    ' The order is strict: the label needs both the badge rect and the icon rect
                    ' to place itself. If either is empty, the lambda returns and nothing after it
                    ' is drawn. The chip surface stays drawn.
                    If badgeR.IsEmpty Then Exit Sub

                    Dim iconR As SKRect = DrawIcon(canvas, lay, snapped, it, iconCol, st, env)
                    If iconR.IsEmpty Then Exit Sub

                    DrawLabel(canvas, ctx, lay, snapped, iconR, badgeR, it.Label, txtCol, st, env)
                End Sub)
        End Sub

        ''' <summary>Raw rect before snap. SelectorItemLayout owns scroll math.</summary>
        Private Function GetItemRawRect(lay As SelectorItemLayout.Metrics,
                                        index As Integer,
                                        scrollOffset As Single,
                                        contentShiftX As Single,
                                        needScroll As Boolean) As SKRect
            Return SelectorItemLayout.ComputeCategoryRawRect(
                lay, index, scrollOffset, contentShiftX, needScroll)
        End Function

        Private Shared Function ResolveChipRadius(baseR As SKRect, dpi As Single) As Single
            Return PixelSnap.SafeRadius(DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, baseR, dpi))
        End Function

        Private Shared Function ResolveItemState(owner As SelectorItem, index As Integer) As MelneZaState
            ' Indices are compared one by one, so a row can match more than one of them.
            Dim isSelected As Boolean = index = owner.SelectedIndex
            Dim isHover As Boolean = index = owner.HoverIndex
            Dim isPressed As Boolean = index = owner.PressedIndex

            ' Priority is Selected, then Pressed, then Hovered. A row that is both selected and
            ' hovered shows Selected, and a pressed row under the pointer shows Pressed.
            If isSelected Then Return MelneZaState.Selected
            If isPressed Then Return MelneZaState.Pressed
            If isHover Then Return MelneZaState.Hovered
            Return MelneZaState.None
        End Function

        Private Sub DrawChipSurface(canvas As SKCanvas,
                                    lay As SelectorItemLayout.Metrics,
                                    baseR As SKRect,
                                    radiusPx As Single,
                                    st As MelneZaState,
                                    env As SelectorItemRenderEnv)
            _chipState.DrawSurface(
                canvas,
                lay,
                baseR,
                radiusPx,
                st,
                env)
        End Sub

        ' ----- badge / divider / icon / label ---------------------------------

        Private Function DrawBadge(canvas As SKCanvas,
                                   ctx As JalriRexContext,
                                   lay As SelectorItemLayout.Metrics,
                                   baseR As SKRect,
                                   it As DRAVOLIOSelectorItemEntry,
                                   st As MelneZaState,
                                   env As SelectorItemRenderEnv) As SKRect
            ' Negative counts are shown as 0, so a count of -3 renders "0".
            Dim badgeText As String = Math.Max(0, it.Count).ToString()

            ' Badge width follows the configured text metadata in addition to theme paddings.
            Dim badgeTextPaint As SKPaint = ctx.Typography?.GetPaint(
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body, env.Badge.TextColor)
            ' Without typography there is no way to measure the badge. The empty rect returned
            ' here also stops the icon and label for this row.
            If badgeTextPaint Is Nothing Then Return SKRect.Empty

            Dim badgeTextW As Single = DRAVOLIOShapedText.MeasureWidth(badgeText, badgeTextPaint)
            Dim badgeExtra As Single = 12.0F * env.Dpi
            ' Width is the larger of the DPI-scaled minimum and padded text width times 1.1. At
            ' DPI 1, text 10 px wide gives (10+12)*1.1 = 24.2, so 48 wins. Text 40 px wide gives
            ' 52*1.1 = 57.2, which is then snapped by SnapHalf.
            Dim badgeW As Single = Math.Max(BadgeMinWidthPx * env.Dpi, (badgeTextW + badgeExtra) * BadgeWidthFactor)
            badgeW = PixelSnap.SnapHalf(badgeW)

            ' The badge takes the full row height at the right edge of the chip.
            Dim badgeR As New SKRect(baseR.Right - badgeW, baseR.Top,
                                     baseR.Right, baseR.Bottom)
            badgeR = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(badgeR, env.RingMetrics)
            If badgeR.Width <= 1.0F OrElse badgeR.Height <= 1.0F Then Return SKRect.Empty

            ' The backing is drawn first, then the divider on the badge's left edge, then the
            ' count text on top.
            DrawBadgeBack(canvas, badgeR, baseR, st, env)
            DrawBadgeDivider(canvas, lay, baseR, badgeR, st, env)

            Dim badgeTextColor As SKColor = _chipState.ResolveBadgeTextColor(st, env)
            ' Only selected rows get an extra glow pass under the count, using a fixed color at
            ' alpha 72. It is drawn before the main text so the text sits above it.
            If st = MelneZaState.Selected Then
                Dim glowColor As SKColor = ColorMath.WithAlpha(SKColor.Parse("#F4F8FD"), 72.0F)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, badgeText, badgeR, env.Dpi,
                                                            DRAVOLIOTypography.DRAVOLIOTextStyle.Body, glowColor,
                                                            TypographyTextPrimitives.TextAlign.Center, True, glowColor,
                                                            0.0F, glowColor.Alpha, 0, 0.75F)
            End If

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, badgeText, badgeR, env.Dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Body, badgeTextColor,
                                                        TypographyTextPrimitives.TextAlign.Center, False, Nothing,
                                                        0.6F, 18, 0, 0.75F)

            Return badgeR
        End Function

        Private Sub DrawBadgeBack(canvas As SKCanvas,
                                          badgeR As SKRect,
                                          baseR As SKRect,
                                          st As MelneZaState,
                                          env As SelectorItemRenderEnv)
            Dim backColor As SKColor = env.Badge.BackColor
            ' The badge base color is mixed toward a brand or surface color per state: 10 percent
            ' toward the highlight on hover, 18 percent toward the soft primary when selected, 10
            ' percent toward the bottom surface when pressed. None keeps the theme color.
            Select Case st
                Case MelneZaState.Hovered
                    backColor = ColorMath.Mix(backColor, env.Foundation.Brand.BrandHighlight, 0.1F)
                Case MelneZaState.Selected
                    backColor = ColorMath.Mix(backColor, env.Foundation.Brand.BrandPrimarySoft, 0.18F)
                Case MelneZaState.Pressed
                    backColor = ColorMath.Mix(backColor, env.Surface.SurfaceBot, 0.1F)
            End Select

            ' The fill stays very faint, from alpha 14 (none) to 34 (selected). Any state outside
            ' these four keeps alpha 0 and skips the fill.
            Dim backAlpha As Byte = 0
            Select Case st
                Case MelneZaState.None : backAlpha = 14
                Case MelneZaState.Hovered : backAlpha = 24
                Case MelneZaState.Pressed : backAlpha = 18
                Case MelneZaState.Selected : backAlpha = 34
            End Select
            If backAlpha = 0 Then Exit Sub

            ' The inset is 2 px per DPI unit with a 2 px floor, so DPI 0.5 still gives 2 px and
            ' DPI 1.5 gives 3 px.
            Dim innerInsetX As Single = Math.Max(2.0F * env.Dpi, 2.0F)
            Dim innerInsetY As Single = Math.Max(2.0F * env.Dpi, 2.0F)
            Dim fillR As SKRect = badgeR
            fillR.Inflate(-innerInsetX, -innerInsetY)
            ' Fills 2 px or smaller after insetting are skipped.
            If fillR.Width <= 2.0F OrElse fillR.Height <= 2.0F Then Exit Sub

            ' The corner radius is the smaller of half the fill height and 32 percent of the row
            ' height. For a 40 px row with a 36 px fill: min(18, 12.8) = 12.8.
            Dim shapeRadius As Single = Math.Max(0.0F, Math.Min(fillR.Height / 2.0F, baseR.Height * 0.32F))

            Using backPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = ColorMath.WithAlpha(backColor, backAlpha)
            }
                canvas.DrawRoundRect(fillR, shapeRadius, shapeRadius, backPaint)
            End Using
        End Sub

        Private Sub DrawBadgeDivider(canvas As SKCanvas,
                                     lay As SelectorItemLayout.Metrics,
                                     baseR As SKRect,
                                     badgeR As SKRect,
                                     st As MelneZaState,
                                     env As SelectorItemRenderEnv)
            ' A faint vertical hairline acts as a soft divider between name and count.
            ' The line uses core.Hairline tinted toward BrandHighlight for warmth.
            Dim divW As Single = Math.Max(1.0F, lay.HairW)
            Dim col As SKColor = ColorMath.Mix(env.Core.Hairline, env.Foundation.Brand.BrandHighlight, 0.22F)
            Dim alpha As Byte
            Select Case st
                Case MelneZaState.Hovered : alpha = 42
                Case MelneZaState.Selected : alpha = 58
                Case MelneZaState.Pressed : alpha = 36
                Case Else : alpha = 30
            End Select

            ' Anti-aliasing is off and coordinates are half-snapped, so the hairline stays crisp
            ' instead of smearing over two pixel columns.
            Using divPaint As New SKPaint() With {
                .IsAntialias = False,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeCap = SKStrokeCap.Butt,
                .StrokeJoin = SKStrokeJoin.Miter,
                .StrokeWidth = divW,
                .Shader = Nothing,
                .Color = col.WithAlpha(alpha)
            }
                Dim dx As Single = PixelSnap.SnapHalf(badgeR.Left)
                Dim vInset As Single = baseR.Height * BadgeDividerInsetFactor
                ' The cap is applied after the 6 px floor, so on short rows the cap wins. A 40 px
                ' row gets 7.2 px; a 20 px row gets min(6, 4.8) = 4.8 px.
                vInset = Math.Max(vInset, 6.0F * env.Dpi)
                vInset = Math.Min(vInset, baseR.Height * 0.24F)
                Dim dyT As Single = PixelSnap.SnapHalf(baseR.Top + vInset)
                Dim dyB As Single = PixelSnap.SnapHalf(baseR.Bottom - vInset)
                canvas.DrawLine(dx, dyT, dx, dyB, divPaint)
            End Using
        End Sub

        Private Function DrawIcon(canvas As SKCanvas,
                                          lay As SelectorItemLayout.Metrics,
                                          baseR As SKRect,
                                          it As DRAVOLIOSelectorItemEntry,
                                          iconCol As SKColor,
                                          st As MelneZaState,
                                          env As SelectorItemRenderEnv) As SKRect
            ' Compose icon rect from centered icon box + padding.
            ' This keeps the glyph box fixed while base rect changes with state.
            Dim iconSize As Single = lay.IconBox
            ' The icon box is anchored at the chip's left padding and centered vertically. It is
            ' then shrunk by IconInset on every side and snapped.
            Dim iconR As New SKRect(baseR.Left + lay.XPad,
                                    baseR.MidY - iconSize / 2,
                                    baseR.Left + lay.XPad + iconSize,
                                    baseR.MidY + iconSize / 2)
            iconR.Inflate(-lay.IconInset, -lay.IconInset)
            iconR = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(iconR, env.RingMetrics)
            ' An icon that collapses to 1 px or less returns empty, which also stops the label.
            If iconR.Width <= 1.0F OrElse iconR.Height <= 1.0F Then Return SKRect.Empty

            ' The cached glyph stroke paint has its color/width/cap/join/shader
            ' overwritten each call so a state change is visible without rebuilding.
            Using ringPaint As New SKPaint() With {
                .IsAntialias = True, .IsDither = False, .Style = SKPaintStyle.Fill, .Color = SKColors.Transparent}
                Dim clr As SKColor = iconCol
                ' The fill tint is the icon color mixed 42 percent toward white, at 55 percent of
                ' its alpha. An icon alpha of 200 gives 110, and the None case below then scales
                ' that to about 60.
                Dim fillCol As SKColor = ColorMath.Mix(iconCol, SKColors.White, 0.42F).WithAlpha(CByte(iconCol.Alpha * 0.55F))
                Dim haloCol As SKColor = ColorMath.Mix(iconCol, env.Foundation.Brand.BrandHighlight, 0.35F).WithAlpha(40)

                ' Each state sets halo alpha, fill strength and outline color. Hover forces the
                ' outline fully opaque, selection mixes it 22 percent toward the strong primary,
                ' and pressed drops it to alpha 220.
                Select Case st
                    Case MelneZaState.None
                        haloCol = haloCol.WithAlpha(22)
                        fillCol = fillCol.WithAlpha(CByte(fillCol.Alpha * 0.55F))
                    Case MelneZaState.Hovered
                        haloCol = haloCol.WithAlpha(38)
                        fillCol = fillCol.WithAlpha(CByte(fillCol.Alpha * 0.85F))
                        clr = clr.WithAlpha(255)
                    Case MelneZaState.Selected
                        haloCol = haloCol.WithAlpha(52)
                        fillCol = fillCol.WithAlpha(CByte(fillCol.Alpha * 1.0F))
                        clr = ColorMath.Mix(clr, env.Foundation.Brand.BrandPrimaryStrong, 0.22F)
                    Case MelneZaState.Pressed
                        haloCol = haloCol.WithAlpha(26)
                        fillCol = fillCol.WithAlpha(CByte(fillCol.Alpha * 0.65F))
                        clr = clr.WithAlpha(220)
                End Select

                ' The glyph is drawn three times from widest to narrowest stroke: a halo at 14
                ' percent of icon width, an inner tint at 8.5 percent, then the outline. At 20 px
                ' wide that is 2.8, 1.7 and 1.9 px.
                Using halo As New SKPaint() With {
                    .IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, iconR.Width * 0.14F), .Color = haloCol, .StrokeCap = SKStrokeCap.Round, .StrokeJoin = SKStrokeJoin.Round, .BlendMode = SKBlendMode.SrcOver}
                    ' The transparent ring paint is passed to every pass.
                    DRAVOLIOSvgProjectIconProvider.DrawIcon(canvas, MapGlyphKind(it.Glyph), iconR, halo.Color, env.Dpi, halo, ringPaint)
                End Using

                Using inner As New SKPaint() With {
                    .IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, iconR.Width * 0.085F), .Color = fillCol, .StrokeCap = SKStrokeCap.Round, .StrokeJoin = SKStrokeJoin.Round, .BlendMode = SKBlendMode.SrcOver}
                    DRAVOLIOSvgProjectIconProvider.DrawIcon(canvas, MapGlyphKind(it.Glyph), iconR, inner.Color, env.Dpi, inner, ringPaint)
                End Using

                _glyphStroke.Color = clr
                ' The width floor is 1.08 px per DPI unit, so small icons keep a visible outline
                ' at high DPI.
                _glyphStroke.StrokeWidth = Math.Max(IconStrokeMinPx * env.Dpi * 1.08F, iconR.Width * IconStrokeWidthFactor)
                _glyphStroke.StrokeCap = SKStrokeCap.Round
                _glyphStroke.StrokeJoin = SKStrokeJoin.Round
                _glyphStroke.Shader = Nothing
                DRAVOLIOSvgProjectIconProvider.DrawIcon(canvas, MapGlyphKind(it.Glyph), iconR, clr, env.Dpi, _glyphStroke, ringPaint)
            End Using
            Return iconR
        End Function

        Private Shared Function MapGlyphKind(k As DRAVOLIOSelectorItemGlyphKind) As DRAVOLIOSvgProjectIconKind
            ' Glyph kinds map one to one by name. Any value not listed, including future enum
            ' members, draws the Unsorted icon.
            Select Case k
                Case DRAVOLIOSelectorItemGlyphKind.All : Return DRAVOLIOSvgProjectIconKind.All
                Case DRAVOLIOSelectorItemGlyphKind.UI : Return DRAVOLIOSvgProjectIconKind.UI
                Case DRAVOLIOSelectorItemGlyphKind.Files : Return DRAVOLIOSvgProjectIconKind.Files
                Case DRAVOLIOSelectorItemGlyphKind.Media : Return DRAVOLIOSvgProjectIconKind.Media
                Case DRAVOLIOSelectorItemGlyphKind.Communication : Return DRAVOLIOSvgProjectIconKind.Communication
                Case DRAVOLIOSelectorItemGlyphKind.Security : Return DRAVOLIOSvgProjectIconKind.Security
                Case DRAVOLIOSelectorItemGlyphKind.Network : Return DRAVOLIOSvgProjectIconKind.Network
                Case DRAVOLIOSelectorItemGlyphKind.Devices : Return DRAVOLIOSvgProjectIconKind.Devices
                Case DRAVOLIOSelectorItemGlyphKind.System : Return DRAVOLIOSvgProjectIconKind.System
                Case Else : Return DRAVOLIOSvgProjectIconKind.Unsorted
            End Select
        End Function

        Private Sub DrawLabel(canvas As SKCanvas,
                              ctx As JalriRexContext,
                              lay As SelectorItemLayout.Metrics,
                              baseR As SKRect,
                              iconR As SKRect,
                              badgeR As SKRect,
                              label As String,
                              textCol As SKColor,
                              st As MelneZaState,
                              env As SelectorItemRenderEnv)
            ' The label is centered across the whole row, not just the gap between icon and badge.
            Dim textR As SKRect = BuildSmartCenteredTextRect(baseR, iconR, badgeR, lay.TextGap, env.RingMetrics)
            If textR.Width <= 1.0F OrElse textR.Height <= 1.0F Then Exit Sub

            ' Text halo / base / tint colors vary per state.
            Dim textCol0 As SKColor = textCol
            Dim textHalo As SKColor = ColorMath.Mix(textCol, SKColors.White, 0.4F).WithAlpha(CByte(textCol.Alpha * 0.55F))
            Dim textTint As SKColor = ColorMath.Mix(textCol, env.Foundation.Brand.BrandHighlight, 0.35F).WithAlpha(32)

            Select Case st
                Case MelneZaState.None
                    ' In the None state the tint alpha is 0, so the tint pass below is skipped and
                    ' only the halo and body draw.
                    textTint = textTint.WithAlpha(0)
                    textHalo = textHalo.WithAlpha(CByte(textHalo.Alpha * 0.45F))
                    textCol0 = textCol0.WithAlpha(220)
                Case MelneZaState.Hovered
                    textTint = textTint.WithAlpha(36)
                    textHalo = textHalo.WithAlpha(CByte(textHalo.Alpha * 0.85F))
                    textCol0 = textCol0.WithAlpha(255)
                Case MelneZaState.Selected
                    textTint = textTint.WithAlpha(48)
                    textHalo = textHalo.WithAlpha(CByte(textHalo.Alpha * 1.0F))
                    ' Selected text keeps its alpha and mixes 20 percent toward the strong primary
                    ' instead. Hover forces alpha 255 and pressed uses 200.
                    textCol0 = ColorMath.Mix(textCol0, env.Foundation.Brand.BrandPrimaryStrong, 0.2F)
                Case MelneZaState.Pressed
                    textTint = textTint.WithAlpha(22)
                    textHalo = textHalo.WithAlpha(CByte(textHalo.Alpha * 0.65F))
                    textCol0 = textCol0.WithAlpha(200)
            End Select

            ' Each extra pass is drawn only when its alpha is above zero, so no invisible text is
            ' drawn.
            If textTint.Alpha > 0 Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, label, textR, env.Dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Body, textTint,
                                                        TypographyTextPrimitives.TextAlign.Center, True, textTint, 0.0F, textTint.Alpha, 0, 0.75F)
            End If

            If textHalo.Alpha > 0 Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, label, textR, env.Dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Body, textHalo,
                                                        TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, textHalo.Alpha, 0.55F, textHalo, SKColors.Transparent)
            End If

            ' The body text is drawn last, so it sits above the tint and halo.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, label, textR, env.Dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Body, textCol0,
                                                        TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F)
        End Sub

        Private Shared Function BuildSmartCenteredTextRect(baseR As SKRect,
                                                           iconR As SKRect,
                                                           badgeR As SKRect,
                                                           textGap As Single,
                                                           rm As DRAVOLIOSurfaceInteractionRing.Metrics) As SKRect
            ' The reserve is the space the icon side needs (icon right edge plus gap) or the badge
            ' side needs (badge left edge minus gap), whichever is larger.
            Dim leftReserved As Single = Math.Max(0.0F, (iconR.Right + textGap) - baseR.Left)
            Dim rightReserved As Single = Math.Max(0.0F, baseR.Right - (badgeR.Left - textGap))
            Dim reserve As Single = Math.Max(leftReserved, rightReserved)
            ' The same reserve is cut from both sides, so the text stays centered in the row. With
            ' a row from 0 to 200, icon right at 40, badge left at 150 and gap 8, the reserves are
            ' 48 and 58, giving a text span of 58 to 142.
            Dim textR As SKRect = New SKRect(baseR.Left + reserve, baseR.Top, baseR.Right - reserve, baseR.Bottom)
            textR = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(textR, rm)
            ' If symmetric centering leaves 8 px or less, the span between icon and badge is used
            ' instead. That is wider but no longer centered on the row.
            If textR.Width <= 8.0F Then
                textR = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(
                    New SKRect(iconR.Right + textGap, baseR.Top, badgeR.Left - textGap, baseR.Bottom), rm)
            End If
            Return textR
        End Function

    End Class

End Namespace
