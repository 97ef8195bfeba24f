' Paints a horizontally scrolling tab strip onto a SkiaSharp canvas and answers hit tests against
' the same geometry. Layout comes from DRAVOLIOTabLayout, item chrome and text colours from
' DRAVOLIOTabItemStateRenderer, and this class adds the viewport plate, navigation pockets,
' chevrons, seams, edge fades and truncated labels. Render validates the theme into an env,
' computes the layout and writes scroll metrics back to the owner control. It can also recompute
' the layout after a pending reveal-selected request, then draws the background, then the clipped
' items, then the overlays. HitIndex and HitNavButton rebuild the layout from the owner's current
' scroll offset, so their hit areas match the last paint while bounds, DPI, items and offset are
' unchanged. Text measurement shares one SKPaint whose TextSize is rewritten on each call.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports JalriRex.Values
Imports JalriRex.Values.Typography
Imports JalriRex.General
Imports JalriRex.Diagnostics
Imports JalriRex.Controls

Namespace JalriRex.Components

    ''' <summary>
    ''' Owns the shadow painter and the measuring paint and disposes both. The primitives painter
    ''' comes from the caller and is not disposed here.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTabRenderer
        Implements IDisposable

        ''' <summary>
        ''' Caller-owned painter, shared with the item state renderer built in the constructor.
        ''' </summary>
        Private ReadOnly _p As SurfacePrimitivesPainter
        ''' <summary>
        ''' Created per renderer, passed to _state so item shadows use it, and released in Dispose.
        ''' </summary>
        Private ReadOnly _shadow As SurfaceShadowPainter = New SurfaceShadowPainter()
        Private ReadOnly _state As DRAVOLIOTabItemStateRenderer
        ''' <summary>
        ''' Used here only for text width measurement. MeasureTabTextWidth and FitTextToWidth set
        ''' TextSize before every measurement, so the value left over from an earlier call never
        ''' matters.
        ''' </summary>
        Private ReadOnly _measurePaint As SKPaint = New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .LcdRenderText = True,
            .SubpixelText = True
        }

        ''' <summary>
        ''' Set once by Dispose. Afterwards Render draws nothing, HitIndex returns -1 and
        ''' HitNavButton returns None.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New(primitives As SurfacePrimitivesPainter)
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            _p = primitives
            ' Must come after _p is assigned, because the state renderer receives the same
            ' primitives painter and shadow painter that this class uses.
            _state = New DRAVOLIOTabItemStateRenderer(_p, _shadow)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' The flag is raised before any release, so a second Dispose call returns immediately
            ' even if the first one threw part way.
            _disposed = True

            ' Each resource is released in its own Try, so a failure disposing the paint still
            ' lets the shadow painter be disposed. Exceptions are handed to the silencer instead
            ' of escaping Dispose.
            Try
                _measurePaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Drawing order matters: strip background, then viewport plate, seams and nav buttons,
        ''' then items clipped to the viewport, then edge fades on top. Each later pass paints over
        ''' the earlier ones.
        ''' </summary>
        Friend Sub Render(
            canvas As SKCanvas,
            ctx As ThemeContext,
            owner As DRAVOLIOTabControl,
            contract As DRAVOLIOResolvedComponentContract,
            pixelBounds As SKRect
        )
            If _disposed Then Return
            ' Missing inputs make the call a no-op rather than an exception.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing OrElse contract Is Nothing Then Return

            ' Declares every layer this renderer paints into for the contract and checks the same
            ' set. It runs before the size and item-count checks, so it happens even when nothing
            ' ends up drawn.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOTabControl)(
                "DRAVOLIOTabRenderer",
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Selection,
                DRAVOLIORenderLayer.Focus).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Selection,
                DRAVOLIORenderLayer.Focus)

            ' A bounds rectangle 1px wide or tall or smaller draws nothing, including the strip
            ' background.
            If pixelBounds.Width <= 1 OrElse pixelBounds.Height <= 1 Then Return
            If owner.Items.Count <= 0 Then Return

            Dim env As New DRAVOLIOTabRenderEnv()
            ' If any required theme section is missing, the whole render is skipped.
            If Not TryBuildEnv(ctx, env) Then Return

            ' The measuring lambda captures env.Dpi, so tab widths are measured at the same
            ' sanitized DPI used for drawing. The layout uses the owner's current scroll offset.
            Dim lay = DRAVOLIOTabLayout.Compute(
                pixelBounds,
                env.Dpi,
                owner.Items,
                Function(text As String) MeasureTabTextWidth(text, env.Dpi),
                owner.ScrollOffsetPx)

            ' Gives the owner the maximum scroll and viewport width from this layout, before any
            ' reveal request is considered.
            owner.UpdateScrollMetrics(lay.MaxScrollOffset, lay.ViewportW)

            ' The request is consumed on the left of AndAlso, so a pending request is cleared even
            ' when SelectedIndex is -1 and nothing is revealed.
            If owner.ConsumeEnsureSelectedVisibleRequest() AndAlso owner.SelectedIndex >= 0 Then
                ' The target offset is computed against the first layout, which used the offset in
                ' effect before the reveal.
                Dim targetOffset = DRAVOLIOTabLayout.GetScrollOffsetToRevealItem(lay, owner.SelectedIndex)
                owner.RequestEnsureSelectedVisible(targetOffset)

                ' Rebuilt because RequestEnsureSelectedVisible may change owner.ScrollOffsetPx.
                ' Painting and the refreshed metrics must use the offset that results from the
                ' request, not the stale one.
                lay = DRAVOLIOTabLayout.Compute(
                    pixelBounds,
                    env.Dpi,
                    owner.Items,
                    Function(text As String) MeasureTabTextWidth(text, env.Dpi),
                    owner.ScrollOffsetPx)

                owner.UpdateScrollMetrics(lay.MaxScrollOffset, lay.ViewportW)
            End If

            ' The strip background is drawn first, so the plate, pockets and items all paint over
            ' it.
            _state.DrawStrip(canvas, lay, lay.StripR, env)

            ' Both branches draw the plate. Seams and navigation buttons appear only when the
            ' layout reports overflow.
            If lay.HasOverflow Then
                DrawViewportPlate(canvas, lay, contract, env)
                DrawNavBaySeams(canvas, lay, env)
                ' When overflowing, both buttons are drawn. A button whose ShowLeftNav or
                ' ShowRightNav flag is False still appears, in its disabled look.
                DrawNavButton(canvas, ctx, lay, lay.LeftNavR, DRAVOLIOTabNavButtonKind.LeftButton, owner, contract, env)
                DrawNavButton(canvas, ctx, lay, lay.RightNavR, DRAVOLIOTabNavButtonKind.RightButton, owner, contract, env)
            Else
                DrawViewportPlate(canvas, lay, contract, env)
            End If

            ' The save count is restored in Finally, so the viewport clip never leaks into the
            ' edge-fade pass or to the caller, even if an item draw throws.
            Dim saveCount = canvas.Save()
            Try
                ' Clips with antialiasing off, so tabs scrolled partly out of view are cut on a
                ' hard edge.
                canvas.ClipRect(lay.ViewportR, SKClipOperation.Intersect, False)

                For i As Integer = 0 To owner.Items.Count - 1
                    Dim item = owner.Items(i)
                    ' A Nothing entry is skipped, but i still advances, so item rectangles keep
                    ' matching their list positions.
                    If item Is Nothing Then Continue For

                    ' The intersection is used only to test visibility. The full itemR is drawn
                    ' and the canvas clip trims it. Example with a viewport spanning x 0..320: an
                    ' item at 300..420 clips to 300..320, 20px wide, and is drawn; an item at
                    ' 320..440 yields Empty and is skipped.
                    Dim itemR = DRAVOLIOTabLayout.ComputeItemRect(lay, i)
                    Dim clippedR = IntersectRect(itemR, lay.ViewportR)
                    If clippedR.Width <= 1 OrElse clippedR.Height <= 1 Then Continue For

                    Dim st = ResolveItemState(owner, i, item.Enabled)
                    ' Only the selected, enabled tab gets the focus treatment, and only while the
                    ' control holds keyboard focus.
                    Dim focused As Boolean = (item.Enabled AndAlso owner.HasKeyboardFocus AndAlso i = owner.SelectedIndex)

                    ' Chrome is drawn before the label, so the text sits on top of the fill and
                    ' rim.
                    _state.DrawItem(canvas, lay, itemR, st, item.Enabled, focused, env)
                    DrawItemText(canvas, ctx, lay, itemR, item.Text, st, item.Enabled, env)
                Next

            Finally
                canvas.RestoreToCount(saveCount)
            End Try

            ' Drawn after the clip is restored and after all items, so the fades cover the tabs at
            ' the scrolled edges.
            If lay.HasOverflow Then
                DrawViewportEdgeFade(canvas, lay, env)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the layout from scratch with the same DPI sanitizing and measuring as Render.
        ''' It does not apply a pending reveal request, so it reflects the offset the owner
        ''' currently holds. Returns -1 when disposed, given missing arguments, or when there are no
        ''' items.
        ''' </summary>
        Friend Function HitIndex(
            ctx As ThemeContext,
            pixelBounds As SKRect,
            ptPx As SKPoint,
            owner As DRAVOLIOTabControl
        ) As Integer
            If _disposed Then Return -1
            If ctx Is Nothing OrElse owner Is Nothing Then Return -1
            If owner.Items.Count <= 0 Then Return -1

            ' Same SafeDpi call as TryBuildEnv, so measured tab widths here equal the widths used
            ' when painting.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim lay = DRAVOLIOTabLayout.Compute(
                pixelBounds,
                dpi,
                owner.Items,
                Function(text As String) MeasureTabTextWidth(text, dpi),
                owner.ScrollOffsetPx)

            Return DRAVOLIOTabLayout.HitIndex(lay, ptPx)
        End Function

        ''' <summary>
        ''' Mirrors HitIndex, but asks the layout which navigation button, if any, lies under the
        ''' point. Returns None on the same early-exit conditions.
        ''' </summary>
        Friend Function HitNavButton(
            ctx As ThemeContext,
            pixelBounds As SKRect,
            ptPx As SKPoint,
            owner As DRAVOLIOTabControl
        ) As DRAVOLIOTabNavButtonKind
            If _disposed Then Return DRAVOLIOTabNavButtonKind.None
            If ctx Is Nothing OrElse owner Is Nothing Then Return DRAVOLIOTabNavButtonKind.None
            If owner.Items.Count <= 0 Then Return DRAVOLIOTabNavButtonKind.None

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim lay = DRAVOLIOTabLayout.Compute(
                pixelBounds,
                dpi,
                owner.Items,
                Function(text As String) MeasureTabTextWidth(text, dpi),
                owner.ScrollOffsetPx)

            Return DRAVOLIOTabLayout.HitNavButton(lay, ptPx)
        End Function

#Region "Env / state"

        ''' <summary>
        ''' Checks every theme section the drawing methods dereference, so they can read
        ''' env.Tabs.Strip, Item, Nav and Text and env.Surface without their own null checks. Fills
        ''' the env only when every check passes.
        ''' </summary>
        Private Function TryBuildEnv(ctx As ThemeContext, ByRef env As DRAVOLIOTabRenderEnv) As Boolean
            If ctx Is Nothing Then Return False
            If ctx.Theme Is Nothing Then Return False
            If ctx.Theme.Surface Is Nothing Then Return False
            If ctx.TabTheme Is Nothing Then Return False
            If ctx.TabTheme.Strip Is Nothing Then Return False
            If ctx.TabTheme.Item Is Nothing Then Return False
            If ctx.TabTheme.Nav Is Nothing Then Return False
            If ctx.TabTheme.Text Is Nothing Then Return False

            ' The DPI is sanitized once here and reused by every drawing helper through env.Dpi.
            env.Dpi = PixelSnap.SafeDpi(ctx.Dpi)
            env.RingMetrics = SurfaceRing.GetMetrics(env.Dpi)
            env.AppTheme = ctx.Theme
            env.Surface = ctx.Theme.Surface
            env.Tabs = ctx.TabTheme
            Return True
        End Function

        ''' <summary>
        ''' Priority runs Disabled, Pressed, Selected, Hover, Normal. A selected tab being pressed
        ''' renders Pressed, and a selected tab under the mouse renders Selected, not Hover.
        ''' </summary>
        Private Shared Function ResolveItemState(owner As DRAVOLIOTabControl, index As Integer, isEnabled As Boolean) As InteractionState
            If Not isEnabled Then Return InteractionState.Disabled
            If index = owner.PressedIndex Then Return InteractionState.Pressed
            If index = owner.SelectedIndex Then Return InteractionState.Selected
            If index = owner.HoverIndex Then Return InteractionState.Hover
            Return InteractionState.Normal
        End Function

        ''' <summary>
        ''' Pads the item rectangle horizontally, fits the label with an ellipsis, then draws it
        ''' centred inside a clip of the padded area.
        ''' </summary>
        Private Overloads Sub DrawItemText(
            canvas As SKCanvas,
            ctx As ThemeContext,
            lay As DRAVOLIOTabLayout.Metrics,
            itemR As SKRect,
            text As String,
            st As InteractionState,
            isEnabled As Boolean,
            env As DRAVOLIOTabRenderEnv
        )

            ' Whitespace-only labels draw nothing, although the tab chrome has already been
            ' painted.
            If String.IsNullOrWhiteSpace(text) Then Return

            Dim r = itemR
            ' Padding is applied horizontally only. The text rectangle keeps the full item height.
            r.Inflate(-lay.TextPadX, 0)
            r = PixelSnap.SnapRectHalf(r)
            ' Checked after snapping, because snapping can shrink a very narrow rectangle further.
            If r.Width <= 2 OrElse r.Height <= 2 Then Return

            Dim tc As SKColor = _state.ResolveTextColor(st, isEnabled, env)
            ' Truncation measures with _measurePaint at the same font size used for layout widths,
            ' against the padded width.
            Dim drawText As String = FitTextToWidth(text, r.Width, env.Dpi)
            If String.IsNullOrEmpty(drawText) Then Return

            Dim save = canvas.Save()
            Try
                ' The extra clip keeps glyph overhang inside the padded text area, not just inside
                ' the viewport.
                canvas.ClipRect(r, SKClipOperation.Intersect, False)

                ' Centred single-line body text in the resolved state colour. The remaining
                ' arguments are passed through to the typography helper unchanged.
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    drawText,
                    r,
                    env.Dpi,
                    Typography.TextStyle.Body,
                    tc,
                    TypographyTextPrimitives.TextAlign.Center,
                    False,
                    Nothing,
                    0.60F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)

            Finally
                canvas.RestoreToCount(save)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' A button counts as enabled only when the layout's matching Show flag is set. Its state
        ''' follows the priority Disabled, Pressed, Hover, Normal; there is no Selected state. The
        ''' pocket surface uses a rectangle widened toward the viewport, while the glyph uses the
        ''' snapped button rectangle.
        ''' </summary>
        Private Sub DrawNavButton(canvas As SKCanvas,
                          ctx As ThemeContext,
                          lay As DRAVOLIOTabLayout.Metrics,
                          buttonR As SKRect,
                          kind As DRAVOLIOTabNavButtonKind,
                          owner As DRAVOLIOTabControl,
                          contract As DRAVOLIOResolvedComponentContract,
                          env As DRAVOLIOTabRenderEnv)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If buttonR.Width <= 1 OrElse buttonR.Height <= 1 Then Return

            ' The owner reports which button kind is hovered or pressed; each flag is true only
            ' for the matching kind.
            Dim isHover As Boolean = (owner.HoverNavButton = kind)
            Dim isPressed As Boolean = (owner.PressedNavButton = kind)

            Dim enabled As Boolean
            ' Any kind other than the left or right button is treated as disabled.
            Select Case kind
                Case DRAVOLIOTabNavButtonKind.LeftButton
                    enabled = lay.ShowLeftNav

                Case DRAVOLIOTabNavButtonKind.RightButton
                    enabled = lay.ShowRightNav

                Case Else
                    enabled = False
            End Select

            Dim st As InteractionState = InteractionState.Normal
            If Not enabled Then
                st = InteractionState.Disabled
            ElseIf isPressed Then
                st = InteractionState.Pressed
            ElseIf isHover Then
                st = InteractionState.Hover
            End If

            Dim buttonPx = PixelSnap.SnapRectHalf(buttonR)
            If buttonPx.Width <= 1 OrElse buttonPx.Height <= 1 Then Return

            ' The pocket is widened on its viewport side, so its square edge reaches past the
            ' button rectangle toward the plate.
            Dim pocketR = ExpandNavPocketTowardViewport(buttonPx, kind, env.Dpi)

            ' Draw the button's own nav pocket surface.
            DrawNavPocketSurface(canvas, lay, pocketR, kind, st, contract, env)

            ' The glyph is laid out in buttonPx, not the widened pocket, so the chevron stays
            ' centred on the hit area.
            DrawNavPocketGlyph(canvas, buttonPx, kind, st, enabled, env)
        End Sub

        ''' <summary>
        ''' Widens the rectangle by at least 1px, scaled by DPI, on the side facing the viewport. At
        ''' DPI 1.5 the left button's right edge moves right by 1.5px and the right button's left
        ''' edge moves left by 1.5px. Other kinds are only snapped.
        ''' </summary>
        Private Shared Function ExpandNavPocketTowardViewport(
            r As SKRect,
            kind As DRAVOLIOTabNavButtonKind,
            dpi As Single
        ) As SKRect
            Dim pad As Single = Math.Max(1.0F, 1.0F * PixelSnap.SafeDpi(dpi))
            Dim rr = r

            Select Case kind
                Case DRAVOLIOTabNavButtonKind.LeftButton
                    rr.Right += pad

                Case DRAVOLIOTabNavButtonKind.RightButton
                    rr.Left -= pad
            End Select

            Return PixelSnap.SnapRectHalf(rr)
        End Function

        ''' <summary>
        ''' Layers up to five passes over a pocket-shaped path: a flat lift fill, a vertical
        ''' gradient fill, a top gloss, a rim stroke, and an inner rim when pressed. Each pass is
        ''' skipped when its alpha stays zero. Normal state draws nothing, so an idle button shows
        ''' only its chevron.
        ''' </summary>
        Private Sub DrawNavPocketSurface(canvas As SKCanvas,
                                 lay As DRAVOLIOTabLayout.Metrics,
                                 pocketR As SKRect,
                                 kind As DRAVOLIOTabNavButtonKind,
                                 st As InteractionState,
                                 contract As DRAVOLIOResolvedComponentContract,
                                 env As DRAVOLIOTabRenderEnv)
            If st = InteractionState.Normal Then Return
            If pocketR.Width <= 1 OrElse pocketR.Height <= 1 Then Return

            Dim pocketPx = PixelSnap.SnapRectHalf(pocketR)
            ' The contract's surface radius is scaled down before SafeRadius, and
            ' BuildNavPocketPath clamps it again to the rectangle size.
            Dim rad = PixelSnap.SafeRadius(
                DRAVOLIORadiusResolver.ResolveSurfacePx(contract, pocketPx, env.Dpi) * 0.82F)

            Dim fill As SKColor = SKColors.Transparent
            Dim lift As SKColor = SKColors.Transparent
            Dim gloss As SKColor = SKColors.Transparent
            Dim rim As SKColor = SKColors.Transparent

            Dim liftA As Byte = 0
            Dim fillA As Byte = 0
            Dim glossA As Byte = 0
            Dim rimA As Byte = 0

            ' States outside Hover, Pressed and Disabled leave every alpha at zero, so no pass
            ' runs.
            Select Case st
                Case InteractionState.Hover
                    fill = ColorMath.Mix(env.AppTheme.Brand.BrandHighlight, env.Tabs.Strip.WashColor, 0.34F)
                    lift = ColorMath.Mix(env.AppTheme.Brand.BrandSilverSoft, env.AppTheme.Brand.BrandHighlight, 0.28F)
                    gloss = SKColors.White
                    rim = ColorMath.Mix(env.Tabs.Strip.RimColor, env.AppTheme.Brand.BrandHighlight, 0.18F)

                    liftA = 34
                    fillA = 26
                    glossA = 18
                    rimA = 24

                Case InteractionState.Pressed
                    fill = ColorMath.Mix(env.AppTheme.Brand.BrandPrimaryStrong, env.Surface.SurfaceBot, 0.24F)
                    lift = ColorMath.Mix(env.AppTheme.Brand.BrandHighlight, env.AppTheme.Brand.BrandPrimaryStrong, 0.36F)
                    gloss = SKColors.White
                    rim = ColorMath.Mix(env.Tabs.Strip.RimColor, env.AppTheme.Brand.BrandPrimaryStrong, 0.24F)

                    liftA = 48
                    fillA = 34
                    glossA = 12
                    rimA = 30

                ' Disabled draws only the lift pass and the rim, both at alpha 12 and both in the
                ' semantic disabled colour.
                Case InteractionState.Disabled
                    fill = env.AppTheme.Semantics.Disabled
                    rim = env.AppTheme.Semantics.Disabled
                    liftA = 12
                    fillA = 0
                    glossA = 0
                    rimA = 12
            End Select

            Using navPath = BuildNavPocketPath(pocketPx, rad, kind)
                If liftA > 0 Then
                    Using liftPaint As New SKPaint()
                        liftPaint.IsAntialias = True
                        liftPaint.IsDither = True
                        liftPaint.Style = SKPaintStyle.Fill
                        ' The lift pass uses the fill colour's RGB with liftA. The lift colour is
                        ' used only by the gradient pass below.
                        liftPaint.Color = New SKColor(fill.Red, fill.Green, fill.Blue, liftA)
                        canvas.DrawPath(navPath, liftPaint)
                    End Using
                End If

                If fillA > 0 Then
                    Using fillPaint As New SKPaint()
                        fillPaint.IsAntialias = True
                        fillPaint.IsDither = True
                        fillPaint.Style = SKPaintStyle.Fill
                        ' The alpha steps down from top to bottom. For Hover, fillA 26 gives 34,
                        ' 26 and 12; for Pressed, 34 gives 42, 34 and 20. Min and Max keep each
                        ' result inside the byte range before CByte.
                        fillPaint.Shader = SKShader.CreateLinearGradient(
                            New SKPoint(pocketPx.Left, pocketPx.Top),
                            New SKPoint(pocketPx.Left, pocketPx.Bottom),
                            New SKColor() {
                                New SKColor(lift.Red, lift.Green, lift.Blue, CByte(Math.Min(255, fillA + 8))),
                                New SKColor(lift.Red, lift.Green, lift.Blue, fillA),
                                New SKColor(lift.Red, lift.Green, lift.Blue, CByte(Math.Max(0, fillA - 14)))
                            },
                            New Single() {0F, 0.5F, 1F},
                            SKShaderTileMode.Clamp)

                        canvas.DrawPath(navPath, fillPaint)
                    End Using
                End If

                If glossA > 0 Then
                    Dim glossR = pocketPx
                    ' The gloss covers the upper 58% of the pocket. For a 30px-tall pocket it ends
                    ' 17.4px below the top and fades to transparent there.
                    glossR.Bottom = pocketPx.Top + (pocketPx.Height * 0.58F)

                    ' The gloss radius is 90% of the pocket radius, with a 1px floor so very small
                    ' radii still produce a valid path.
                    Using glossPath = BuildNavPocketPath(glossR, Math.Max(1.0F, rad * 0.9F), kind)
                        Using glossPaint As New SKPaint()
                            glossPaint.IsAntialias = True
                            glossPaint.IsDither = True
                            glossPaint.Style = SKPaintStyle.Fill
                            glossPaint.Shader = SKShader.CreateLinearGradient(
                                New SKPoint(glossR.Left, glossR.Top),
                                New SKPoint(glossR.Left, glossR.Bottom),
                                New SKColor() {
                                    New SKColor(gloss.Red, gloss.Green, gloss.Blue, glossA),
                                    New SKColor(gloss.Red, gloss.Green, gloss.Blue, CByte(0))
                                },
                                New Single() {0F, 1F},
                                SKShaderTileMode.Clamp)

                            canvas.DrawPath(glossPath, glossPaint)
                        End Using
                    End Using
                End If

                If rimA > 0 Then
                    Using rimPaint As New SKPaint()
                        rimPaint.IsAntialias = True
                        rimPaint.IsDither = True
                        rimPaint.Style = SKPaintStyle.Stroke
                        ' The rim is never thinner than 1px, even if the layout's hairline width
                        ' is smaller.
                        rimPaint.StrokeWidth = Math.Max(1.0F, lay.HairW)
                        rimPaint.Color = New SKColor(rim.Red, rim.Green, rim.Blue, rimA)
                        canvas.DrawPath(navPath, rimPaint)
                    End Using
                End If

                If st = InteractionState.Pressed Then
                    ' Pressed only. The inner rim is inset by max(1, 1.05×DPI) and its radius is
                    ' reduced by the same amount. InsetRect returns the original rectangle if the
                    ' inset would collapse it.
                    Dim innerR = InsetRect(pocketPx, Math.Max(1.0F, 1.05F * env.Dpi))
                    Dim innerRad = Math.Max(1.0F, rad - Math.Max(1.0F, 1.05F * env.Dpi))

                    Using innerPath = BuildNavPocketPath(innerR, innerRad, kind)
                        Using innerRimPaint As New SKPaint()
                            innerRimPaint.IsAntialias = True
                            innerRimPaint.IsDither = True
                            innerRimPaint.Style = SKPaintStyle.Stroke
                            innerRimPaint.StrokeWidth = Math.Max(1.0F, lay.HairW * 0.9F)
                            innerRimPaint.Color = New SKColor(255, 255, 255, 12)
                            canvas.DrawPath(innerPath, innerRimPaint)
                        End Using
                    End Using
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Rounds only the two corners away from the viewport and keeps the viewport side square.
        ''' The radius is clamped to half the shorter side; for a 24×32 rectangle and radius 20 it
        ''' becomes 12. The caller owns and disposes the returned path.
        ''' </summary>
        Private Function BuildNavPocketPath(r As SKRect, radiusPx As Single, kind As DRAVOLIOTabNavButtonKind) As SKPath
            Dim rad As Single = Math.Min(radiusPx, Math.Min(r.Width, r.Height) * 0.5F)
            Dim p As New SKPath()

            If kind = DRAVOLIOTabNavButtonKind.LeftButton Then
                ' Sharp edge faces the viewport on the right.
                p.MoveTo(r.Right, r.Top)
                p.LineTo(r.Left + rad, r.Top)
                p.QuadTo(r.Left, r.Top, r.Left, r.Top + rad)
                p.LineTo(r.Left, r.Bottom - rad)
                p.QuadTo(r.Left, r.Bottom, r.Left + rad, r.Bottom)
                p.LineTo(r.Right, r.Bottom)
                p.Close()
            Else
                ' Sharp edge faces the viewport on the left.
                p.MoveTo(r.Left, r.Top)
                p.LineTo(r.Right - rad, r.Top)
                p.QuadTo(r.Right, r.Top, r.Right, r.Top + rad)
                p.LineTo(r.Right, r.Bottom - rad)
                p.QuadTo(r.Right, r.Bottom, r.Right - rad, r.Bottom)
                p.LineTo(r.Left, r.Bottom)
                p.Close()
            End If

            Return p
        End Function

        ''' <summary>
        ''' Shifts the nav icon colour toward disabled, highlight or strong brand colours by state,
        ''' picks a glow alpha, then insets the button rectangle for the chevron. At DPI 1 the inset
        ''' is 8.5px horizontally and 6.5px vertically, so a 32×40 button yields a 15×27 icon box.
        ''' </summary>
        Private Sub DrawNavPocketGlyph(canvas As SKCanvas,
                               pocketR As SKRect,
                               kind As DRAVOLIOTabNavButtonKind,
                               st As InteractionState,
                               isEnabled As Boolean,
                               env As DRAVOLIOTabRenderEnv)
            Dim iconCol As SKColor = env.Tabs.Nav.IconColor
            Dim glowA As Byte = 18

            ' Disabled takes precedence over any hover or pressed state.
            If Not isEnabled Then
                iconCol = ColorMath.Mix(iconCol, env.AppTheme.Semantics.Disabled, 0.46F)
                glowA = 8
            Else
                ' Normal and any other state keep the theme icon colour and the default glow alpha
                ' of 18.
                Select Case st
                    Case InteractionState.Hover
                        iconCol = ColorMath.Mix(iconCol, env.AppTheme.Brand.BrandHighlight, 0.14F)
                        glowA = 24

                    Case InteractionState.Pressed
                        iconCol = ColorMath.Mix(iconCol, env.AppTheme.Brand.BrandPrimaryStrong, 0.20F)
                        glowA = 30
                End Select
            End If

            Dim iconR = pocketR
            iconR.Inflate(-Math.Max(8.0F, 8.5F * env.Dpi), -Math.Max(6.0F, 6.5F * env.Dpi))
            iconR = PixelSnap.SnapRectHalf(iconR)

            DrawChevronGlyph(canvas, iconR, kind, iconCol, st, isEnabled, glowA, env)
        End Sub

        ''' <summary>
        ''' Draws the chevron as two cubic curves meeting at a tip that points in the button's
        ''' direction, sized from the shorter side of r. A wider white stroke at glowAlpha is drawn
        ''' first and the coloured stroke on top, so the glow shows as a halo.
        ''' </summary>
        Private Sub DrawChevronGlyph(canvas As SKCanvas,
                             r As SKRect,
                             kind As DRAVOLIOTabNavButtonKind,
                             iconCol As SKColor,
                             st As InteractionState,
                             isEnabled As Boolean,
                             glowAlpha As Byte,
                             env As DRAVOLIOTabRenderEnv)
            If r.Width <= 1 OrElse r.Height <= 1 Then Return

            ' The stroke is at least 1.8px and snapped to a half pixel, to keep the line crisp.
            Dim strokeW As Single = PixelSnap.SnapHalf(Math.Max(1.8F, 2.0F * env.Dpi))

            Dim cx = (r.Left + r.Right) * 0.5F
            Dim cy = (r.Top + r.Bottom) * 0.5F

            ' When pressed, the whole chevron shifts by at least 0.35px in the direction it
            ' points.
            If st = InteractionState.Pressed Then
                Dim pressShift As Single = Math.Max(0.35F, 0.5F * env.Dpi)
                If kind = DRAVOLIOTabNavButtonKind.LeftButton Then
                    cx -= pressShift
                ElseIf kind = DRAVOLIOTabNavButtonKind.RightButton Then
                    cx += pressShift
                End If
            End If

            ' Every offset scales with the shorter side. With w = 15: dx 2.4, dy 3.15 and barbLen
            ' 2.85. A left chevron then has its tip at cx − 2.4 and its arm ends at cx + 2.4, cy ±
            ' 3.15.
            Dim w = Math.Min(r.Width, r.Height)
            Dim dx As Single = w * 0.16F
            Dim dy As Single = w * 0.21F
            Dim barbLen As Single = w * 0.19F

            Dim pTop, pMid, pBot, cT1, cT2, cB1, cB2 As SKPoint

            If kind = DRAVOLIOTabNavButtonKind.LeftButton Then
                pTop = New SKPoint(cx + dx, cy - dy)
                pMid = New SKPoint(cx - dx, cy)
                pBot = New SKPoint(cx + dx, cy + dy)

                cT1 = New SKPoint(cx + (dx * 0.35F), cy - (dy * 0.72F))
                cT2 = New SKPoint(cx - dx + barbLen, cy - barbLen)
                cB1 = New SKPoint(cx - dx + barbLen, cy + barbLen)
                cB2 = New SKPoint(cx + (dx * 0.35F), cy + (dy * 0.72F))
            Else
                pTop = New SKPoint(cx - dx, cy - dy)
                pMid = New SKPoint(cx + dx, cy)
                pBot = New SKPoint(cx - dx, cy + dy)

                cT1 = New SKPoint(cx - (dx * 0.35F), cy - (dy * 0.72F))
                cT2 = New SKPoint(cx + dx - barbLen, cy - barbLen)
                cB1 = New SKPoint(cx + dx - barbLen, cy + barbLen)
                cB2 = New SKPoint(cx - (dx * 0.35F), cy + (dy * 0.72F))
            End If

            Using p As New SKPath()
                p.MoveTo(pTop)
                p.CubicTo(cT1, cT2, pMid)
                p.CubicTo(cB1, cB2, pBot)

                Using glowPaint As New SKPaint()
                    glowPaint.IsAntialias = True
                    glowPaint.IsDither = True
                    glowPaint.Style = SKPaintStyle.Stroke
                    glowPaint.StrokeCap = SKStrokeCap.Round
                    glowPaint.StrokeJoin = SKStrokeJoin.Round
                    ' The glow stroke is wider than the icon stroke by max(0.55, 0.7×DPI).
                    glowPaint.StrokeWidth = strokeW + Math.Max(0.55F, 0.7F * env.Dpi)
                    glowPaint.Color = New SKColor(255, 255, 255, glowAlpha)
                    canvas.DrawPath(p, glowPaint)
                End Using

                Using iconPaint As New SKPaint()
                    iconPaint.IsAntialias = True
                    iconPaint.IsDither = True
                    iconPaint.Style = SKPaintStyle.Stroke
                    iconPaint.StrokeCap = SKStrokeCap.Round
                    iconPaint.StrokeJoin = SKStrokeJoin.Round
                    iconPaint.StrokeWidth = strokeW
                    iconPaint.Color = iconCol
                    canvas.DrawPath(p, iconPaint)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Fades the viewport edge only on the sides whose navigation is shown. The fade width is
        ''' min(16×DPI, 9% of the viewport width): a 200px viewport at DPI 1 gives min(16, 18) = 16.
        ''' A width of 2px or less skips both fades.
        ''' </summary>
        Private Sub DrawViewportEdgeFade(canvas As SKCanvas,
                                         lay As DRAVOLIOTabLayout.Metrics,
                                         env As DRAVOLIOTabRenderEnv)
            If lay.ViewportR.Width <= 1 OrElse lay.ViewportR.Height <= 1 Then Return

            Dim w As Single = Math.Min(16.0F * env.Dpi, lay.ViewportR.Width * 0.09F)
            If w <= 2 Then Return

            Dim fadeBase As SKColor = ColorMath.Mix(env.Tabs.Strip.FillTop, env.Surface.SurfaceTop, 0.16F)
            ' The gradient runs from alpha 90 at the outer edge to 0 inward, over a colour mixed
            ' from the strip top fill and the surface top.
            Dim opaque As SKColor = WithAlpha(fadeBase, 90)
            Dim clear As SKColor = WithAlpha(fadeBase, 0)

            If lay.ShowLeftNav Then
                ' Inset 1px from the viewport's outer, top and bottom edges.
                Dim leftR As New SKRect(
                    lay.ViewportR.Left + 1.0F,
                    lay.ViewportR.Top + 1.0F,
                    lay.ViewportR.Left + w,
                    lay.ViewportR.Bottom - 1.0F)

                Using p As New SKPaint()
                    p.IsAntialias = True
                    p.Shader = SKShader.CreateLinearGradient(
                        New SKPoint(leftR.Left, leftR.MidY),
                        New SKPoint(leftR.Right, leftR.MidY),
                        New SKColor() {opaque, clear},
                        New Single() {0.0F, 1.0F},
                        SKShaderTileMode.Clamp)
                    canvas.DrawRect(leftR, p)
                End Using
            End If

            If lay.ShowRightNav Then
                Dim rightR As New SKRect(
                    lay.ViewportR.Right - w,
                    lay.ViewportR.Top + 1.0F,
                    lay.ViewportR.Right - 1.0F,
                    lay.ViewportR.Bottom - 1.0F)

                Using p As New SKPaint()
                    p.IsAntialias = True
                    p.Shader = SKShader.CreateLinearGradient(
                        New SKPoint(rightR.Left, rightR.MidY),
                        New SKPoint(rightR.Right, rightR.MidY),
                        New SKColor() {clear, opaque},
                        New Single() {0.0F, 1.0F},
                        SKShaderTileMode.Clamp)
                    canvas.DrawRect(rightR, p)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Insets the viewport by max(1, 1.2×DPI) and snaps it, then paints a gradient chip base
        ''' without shadow, a wash and inner gloss, and an idle rim in a colour mixed from the strip
        ''' and item rims.
        ''' </summary>
        Private Sub DrawViewportPlate(canvas As SKCanvas,
                              lay As DRAVOLIOTabLayout.Metrics,
                              contract As DRAVOLIOResolvedComponentContract,
                              env As DRAVOLIOTabRenderEnv)
            If lay.ViewportR.Width <= 1 OrElse lay.ViewportR.Height <= 1 Then Return

            Dim r = lay.ViewportR
            r.Inflate(-Math.Max(1.0F, 1.2F * env.Dpi), -Math.Max(1.0F, 1.2F * env.Dpi))
            r = PixelSnap.SnapRectHalf(r)

            Dim rad = PixelSnap.SafeRadius(
                DRAVOLIORadiusResolver.ResolveSurfacePx(contract, r, env.Dpi) * 0.82F)

            Dim top As SKColor = ColorMath.Mix(env.Tabs.Strip.FillTop, env.Surface.SurfaceTop, 0.12F)
            Dim bot As SKColor = ColorMath.Mix(env.Tabs.Strip.FillBottom, env.Surface.SurfaceMid, 0.1F)

            Dim baseSpec As New SurfacePrimitivesPainter.ChipBaseSpec() With {
                .Top = top,
                .Bot = bot,
                .MidT = 0.555F,
                .TopAlpha = 255,
                .MidAlpha = 255,
                .BotAlpha = 255
            }

            Dim fxSpec As New SurfacePrimitivesPainter.ChipFxSpec() With {
                .WashColor = ColorMath.Mix(env.Tabs.Strip.WashColor, env.AppTheme.Brand.BrandHighlight, 0.04F),
                .WashAlpha = 20,
                .InnerGlossColor = SKColors.White,
                .InnerGlossAlpha = 16,
                .InnerGlossFadeT = 0.26F,
                .InnerInsetMul = 0.03F,
                .InnerRadMul = 0.98F
            }

            ' The base must be drawn before the effects. Both calls receive the same rectangle,
            ' radius and baseSpec, so the effects line up with the base.
            _p.DrawChipBaseNoShadow(canvas, r, rad, env.Dpi, baseSpec)
            _p.DrawChipFx(canvas, r, rad, env.Dpi, baseSpec, fxSpec)

            SurfaceRing.DrawIdleRim(
                canvas,
                r,
                rad,
                ColorMath.Mix(env.Tabs.Strip.RimColor, env.Tabs.Item.BaseRim, 0.18F),
                34,
                Math.Max(1.0F, lay.HairW),
                env.Dpi)
        End Sub

        ''' <summary>
        ''' Draws faint vertical hairlines just outside the viewport on each side that has a
        ''' navigation rectangle, inset 4px from the viewport's top and bottom.
        ''' </summary>
        Private Sub DrawNavBaySeams(canvas As SKCanvas,
                                    lay As DRAVOLIOTabLayout.Metrics,
                                    env As DRAVOLIOTabRenderEnv)
            If Not lay.HasOverflow Then Return

            Dim a As Byte = 18
            Dim seam As SKColor = ColorMath.Mix(env.Tabs.Strip.RimColor, env.Tabs.Item.BaseRim, 0.22F)

            Using p As New SKPaint()
                p.IsAntialias = True
                p.IsDither = True
                p.Style = SKPaintStyle.Stroke
                p.Color = New SKColor(seam.Red, seam.Green, seam.Blue, a)
                p.StrokeWidth = Math.Max(1.0F, lay.HairW)

                If Not lay.LeftNavR.IsEmpty Then
                    ' The seam sits at least 1px left of the viewport edge, or 0.5×DPI when that
                    ' is larger; the right seam mirrors it.
                    Dim x = lay.ViewportR.Left - Math.Max(1.0F, 0.5F * env.Dpi)
                    canvas.DrawLine(
                        x,
                        lay.ViewportR.Top + 4.0F,
                        x,
                        lay.ViewportR.Bottom - 4.0F,
                        p)
                End If

                If Not lay.RightNavR.IsEmpty Then
                    Dim x = lay.ViewportR.Right + Math.Max(1.0F, 0.5F * env.Dpi)
                    canvas.DrawLine(
                        x,
                        lay.ViewportR.Top + 4.0F,
                        x,
                        lay.ViewportR.Bottom - 4.0F,
                        p)
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Returns the label width at font size max(11, 13×DPI), rounded up to a whole pixel; null
        ''' or empty text measures 0. At DPI 0.75 the size would be 9.75, so the 11px floor applies.
        ''' </summary>
        Private Function MeasureTabTextWidth(text As String, dpi As Single) As Single
            Dim t = If(text, String.Empty)
            If t.Length = 0 Then Return 0F

            _measurePaint.TextSize = Math.Max(11.0F, 13.0F * PixelSnap.SafeDpi(dpi))
            Return CSng(Math.Ceiling(_measurePaint.MeasureText(t)))
        End Function

        ''' <summary>
        ''' Returns the full text if it fits. It returns empty when maxWidth is 4 or less or when
        ''' the ellipsis alone does not fit. Otherwise it drops characters from the end one at a
        ''' time and keeps the first prefix-plus-ellipsis that fits, so the longest fitting prefix
        ''' wins. If no prefix fits, it returns just the ellipsis.
        ''' </summary>
        Private Function FitTextToWidth(text As String, maxWidth As Single, dpi As Single) As String
            Dim src As String = If(text, String.Empty)
            If src.Length = 0 Then Return String.Empty
            If maxWidth <= 4 Then Return String.Empty

            _measurePaint.TextSize = Math.Max(11.0F, 13.0F * PixelSnap.SafeDpi(dpi))

            If _measurePaint.MeasureText(src) <= maxWidth Then
                Return src
            End If

            If _measurePaint.MeasureText("…") > maxWidth Then
                Return String.Empty
            End If

            For len As Integer = src.Length - 1 To 1 Step -1
                ' Trailing spaces are trimmed before the ellipsis: for "Hello world" at length 6
                ' the prefix "Hello " becomes "Hello…".
                Dim candidate = src.Substring(0, len).TrimEnd() & "…"
                If _measurePaint.MeasureText(candidate) <= maxWidth Then
                    Return candidate
                End If
            Next

            Return "…"
        End Function

        ''' <summary>
        ''' Returns SKRect.Empty when the rectangles do not overlap or only touch. Its zero width
        ''' then fails the caller's greater-than-1 check.
        ''' </summary>
        Private Shared Function IntersectRect(a As SKRect, b As SKRect) As SKRect
            Dim x1 As Single = Math.Max(a.Left, b.Left)
            Dim y1 As Single = Math.Max(a.Top, b.Top)
            Dim x2 As Single = Math.Min(a.Right, b.Right)
            Dim y2 As Single = Math.Min(a.Bottom, b.Bottom)

            If x2 <= x1 OrElse y2 <= y1 Then Return SKRect.Empty
            Return New SKRect(x1, y1, x2, y2)
        End Function

        ''' <summary>
        ''' Keeps the RGB channels and replaces only the alpha.
        ''' </summary>
        Private Shared Function WithAlpha(c As SKColor, a As Byte) As SKColor
            Return New SKColor(c.Red, c.Green, c.Blue, a)
        End Function

        ''' <summary>
        ''' If the inset would leave no width or height, the original rectangle is returned
        ''' unsnapped, so callers still get a drawable area.
        ''' </summary>
        Private Shared Function InsetRect(r As SKRect, inset As Single) As SKRect
            Dim rr = r
            rr.Inflate(-inset, -inset)
            If rr.Width <= 0 OrElse rr.Height <= 0 Then Return r
            Return PixelSnap.SnapRectHalf(rr)
        End Function

    End Class
End Namespace
