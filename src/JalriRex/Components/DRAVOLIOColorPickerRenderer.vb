' Paints a colour picker onto a SkiaSharp canvas from a precomputed layout and picker state.
' Render is the only entry point, and it draws in a fixed back-to-front order: the acrylic
' surface, the two-colour preview, the saturation/value box, the hue bar, the optional
' apply-colour toggle and the two slot rows. Each part snaps its rectangle, resolves a corner
' radius from the component contract, paints fills and gradients, adds strokes and markers, and
' covers the result with a disabled wash when the picker is disabled. The class owns three painter
' objects, which Dispose releases; after disposal, Render draws nothing.
Imports SkiaSharp
Imports JalriRex

Namespace JalriRex.Components
    ''' <summary>
    ''' The renderer keeps no per-frame state; everything it needs arrives as arguments to Render,
    ''' and the fields below hold only reusable painters.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOColorPickerRenderer
        Implements IDisposable

#Region "Fields"

        ''' <summary>
        ''' The surface, shadow and toggle painters are created once per renderer and released in
        ''' Dispose, so a renderer can be reused across frames.
        ''' </summary>
        Private ReadOnly _surface As Rendering.SurfacePrimitivesPainter = New Rendering.SurfacePrimitivesPainter()
        Private ReadOnly _shadow As Rendering.SurfaceShadowPainter = New Rendering.SurfaceShadowPainter()
        Private ReadOnly _toggle As ToggleSwitchPainter = New ToggleSwitchPainter()
        ''' <summary>
        ''' Set at the start of Dispose; Render checks it and returns without drawing once it is
        ''' true.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Resolved once, when the type is first used. If ResolveContractOrThrow throws, the Shared
        ''' initializer fails and the type cannot be used at all.
        ''' </summary>
        Private Shared ReadOnly _toggleContract As Architecture.DRAVOLIOResolvedComponentContract =
            Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToggleSwitch))

#End Region

#Region "Disposal"

        ''' <summary>
        ''' Safe to call more than once, because the flag is set before any painter is released and
        ''' a second call returns at once.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            ' Each painter is disposed in its own Try, so a failure in one still lets the others
            ' be released; the exception goes to Swallow instead of leaving Dispose.
            Try : _surface.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Editor\ColorPicker\DRAVOLIOColorPickerRenderer.vb", 39) : End Try
            Try : _shadow.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Editor\ColorPicker\DRAVOLIOColorPickerRenderer.vb", 44) : End Try
            Try : _toggle.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Editor\ColorPicker\DRAVOLIOColorPickerRenderer.vb", 49) : End Try
        End Sub

#End Region

#Region "Public Render API"

        ''' <summary>
        ''' Draws the whole picker in one pass. Later parts paint over earlier ones, so the surface
        ''' must come first and the slots last.
        ''' </summary>
        Friend Sub Render(
            canvas As SKCanvas,
            ctx As Theming.ThemeContext,
            boundsPx As SKRect,
            layout As DRAVOLIOColorPickerLayoutEngine.Layout,
            state As DRAVOLIOColorPickerState,
            enabled As Boolean,
            contract As Architecture.DRAVOLIOResolvedComponentContract)

            ' A missing canvas, theme context or state, or a disposed renderer, quietly skips the
            ' frame. A missing contract is treated as a caller error and throws instead.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse state Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' An invalid layout draws nothing, not even the surface.
            If Not layout.IsValid Then Return

            ' Builds a render scope for DRAVOLIOColorPicker that declares the surface, shadow,
            ' text and border layers, then calls RequireAnyLayer with those same four layers. Each
            ' Draw method below repeats the same pattern.
            Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
                "DRAVOLIOColorPickerRenderer",
                contract,
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Border).RequireAnyLayer(
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Border)

            Dim cpTheme = ctx.ColorPickerTheme
            ' Without a colour-picker theme, nothing is drawn at all, because this check comes
            ' before the surface.
            If cpTheme Is Nothing Then Return

            ' This single dpi value scales every stroke width, offset and text size in the methods
            ' below.
            Dim dpi = General.PixelSnap.SafeDpi(ctx.Dpi)

            ' The acrylic background goes over the full surface rectangle first, so that every
            ' other part sits on top of it.
            _surface.DrawAcrylicSurface(canvas, ctx, layout.SurfaceRect, dpi, contract)

            DrawPreview(canvas, cpTheme, layout, state, dpi, enabled, contract)
            DrawSVBox(canvas, ctx, layout.SVRect, state, dpi, enabled, cpTheme, contract)
            DrawHueBar(canvas, ctx, layout.HueRect, state, dpi, enabled, cpTheme, contract)

            ' The toggle is drawn only when the state asks for it and the layout has reserved a
            ' non-empty rectangle for it. It uses the shared toggle contract, not the picker's own
            ' contract.
            If state.ShowApplyColorOption AndAlso Not layout.ApplyColorRect.IsEmpty Then
                _toggle.Draw(
                    canvas,
                    ctx,
                    layout.ApplyColorRect,
                    state.ApplyColorText,
                    dpi,
                    False,
                    False,
                    False,
                    enabled,
                    state.ApplyColorChecked,
                    _toggleContract)
            End If

            ' The same picker contract is passed as both the slot contract and the swatch
            ' contract.
            DrawSlots(canvas, ctx, cpTheme, layout, state, dpi, enabled, contract, contract)
        End Sub

#End Region

#Region "Drawing Methods"

        ''' <summary>
        ''' Draws the preview as one rounded box split into a primary half and a secondary half,
        ''' with a sheen and a centre divider. It then adds an outline and, when disabled, a wash.
        ''' </summary>
        Private Shared Sub DrawPreview(canvas As SKCanvas, theme As Theming.IColorPickerTheme, layout As DRAVOLIOColorPickerLayoutEngine.Layout, state As DRAVOLIOColorPickerState, dpi As Single, enabled As Boolean, contract As Architecture.DRAVOLIOResolvedComponentContract)
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
                "DRAVOLIOColorPickerRenderer",
                contract,
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Border).RequireAnyLayer(
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Border)

            ' Snapping puts the edges on half pixels so that the one-pixel strokes drawn later
            ' land crisply on the pixel grid.
            Dim rr = General.PixelSnap.SnapRectHalf(layout.PreviewRect)
            Dim radius = Architecture.DRAVOLIORadiusResolver.ResolveInteractionPx(contract, rr, dpi)

            Using clip As New SKPath()
                clip.AddRoundRect(rr, radius, radius)

                ' The canvas state is saved before clipping, so that RestoreToCount in Finally
                ' removes the clip even if a draw call throws.
                Dim saved = canvas.Save()
                Try
                    canvas.ClipPath(clip, SKClipOperation.Intersect, True)

                    Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                        fill.Color = state.PrimaryColor
                        ' Both colour rectangles come from the layout and are trimmed by the
                        ' rounded clip, so the outer corners follow the preview radius.
                        canvas.DrawRect(layout.PreviewPrimaryRect, fill)

                        fill.Color = state.SecondaryColor
                        canvas.DrawRect(layout.PreviewSecondaryRect, fill)
                    End Using

                    ' The sheen runs top to bottom, from white at alpha 32 down to black at alpha
                    ' 20. It lightens the top edge and darkens the bottom edge over both colours.
                    Using sheen = SKShader.CreateLinearGradient(
                        New SKPoint(rr.Left, rr.Top),
                        New SKPoint(rr.Left, rr.Bottom),
                        New SKColor() {SKColors.White.WithAlpha(32), SKColors.Black.WithAlpha(20)},
                        Nothing,
                        SKShaderTileMode.Clamp)
                        Using p As New SKPaint() With {.IsAntialias = True, .Shader = sheen, .Style = SKPaintStyle.Fill}
                            canvas.DrawRoundRect(rr, radius, radius, p)
                        End Using
                    End Using

                    Using divider As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = theme.Preview.Divider}
                        ' The divider is at least one pixel wide and is centred on MidX. At dpi 2,
                        ' it spans MidX-1 to MidX+1.
                        Dim dw = Math.Max(1.0F, dpi)
                        canvas.DrawRect(New SKRect(rr.MidX - dw * 0.5F, rr.Top, rr.MidX + dw * 0.5F, rr.Bottom), divider)
                    End Using
                Finally
                    ' The clip is removed here so that the outline below is not cut in half by the
                    ' same rounded path.
                    canvas.RestoreToCount(saved)
                End Try
            End Using

            ' The outline and the wash are drawn after the clip is restored, so they cover the
            ' full rounded edge.
            DrawStroke(canvas, rr, radius, theme.Preview.Stroke, dpi)

            If Not enabled Then
                DrawDisabledWash(canvas, theme, rr, radius)
            End If
        End Sub

        ''' <summary>
        ''' Draws the saturation/value square for the active hue. The shadow goes outside the clip;
        ''' the colour layers go inside the rounded clip; the outline, marker and disabled wash go
        ''' on top.
        ''' </summary>
        Private Sub DrawSVBox(canvas As SKCanvas, ctx As Theming.ThemeContext, rInput As SKRect, state As DRAVOLIOColorPickerState, dpi As Single, enabled As Boolean, theme As Theming.IColorPickerTheme, contract As Architecture.DRAVOLIOResolvedComponentContract)
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
                "DRAVOLIOColorPickerRenderer",
                contract,
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Border).RequireAnyLayer(
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Border)

            Dim rr = General.PixelSnap.SnapRectHalf(rInput)
            Dim radius = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(contract, rr, dpi)
            ' The base is the active hue at full saturation and full value. The gradients below
            ' then pull it toward white and black.
            Dim baseColor = Values.ColorMath.FromHsv(state.ActiveHue, 1.0F, 1.0F, 255)
            ' The shadow is drawn before the clip is applied, so that it can spread beyond the box
            ' edges.
            _shadow.DrawLayeredShadow(canvas, rr, contract, dpi, If(ctx Is Nothing, Nothing, ctx.SurfaceTheme))

            Dim saved = canvas.Save()
            Try
                Using clip As New SKPath()
                    clip.AddRoundRect(rr, radius, radius)
                    canvas.ClipPath(clip, SKClipOperation.Intersect, True)
                End Using

                Using fill As New SKPaint() With {.IsAntialias = True, .Color = baseColor, .Style = SKPaintStyle.Fill}
                    canvas.DrawRect(rr, fill)
                End Using

                ' Opaque white at the left edge fades to clear at the right edge. Saturation
                ' therefore rises from 0 on the left to 1 on the right.
                Using wGrad = SKShader.CreateLinearGradient(New SKPoint(rr.Left, rr.Top), New SKPoint(rr.Right, rr.Top),
                        New SKColor() {SKColors.White, SKColors.White.WithAlpha(0)}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)
                    Using p As New SKPaint() With {.IsAntialias = True, .Shader = wGrad}
                        canvas.DrawRect(rr, p)
                    End Using
                End Using

                ' The black overlay goes on after the white one, so the bottom row becomes black
                ' at every saturation. This matches value falling from 1 at the top to 0 at the
                ' bottom.
                Using bGrad = SKShader.CreateLinearGradient(New SKPoint(rr.Left, rr.Top), New SKPoint(rr.Left, rr.Bottom),
                        New SKColor() {SKColors.Transparent, SKColors.Black}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)
                    Using p As New SKPaint() With {.IsAntialias = True, .Shader = bGrad}
                        canvas.DrawRect(rr, p)
                    End Using
                End Using

                ' The top gloss uses two theme colours over the upper quarter and fades to clear
                ' by 52% of the height. It is decoration only and does not change the marker
                ' mapping.
                Using topGloss = SKShader.CreateLinearGradient(New SKPoint(rr.Left, rr.Top), New SKPoint(rr.Left, rr.Bottom),
                        New SKColor() {theme.GradientSurface.TopDepth0, theme.GradientSurface.TopDepth1, SKColors.White.WithAlpha(0)},
                        New Single() {0.0F, 0.24F, 0.52F}, SKShaderTileMode.Clamp)
                    Using p As New SKPaint() With {.IsAntialias = True, .Shader = topGloss, .Style = SKPaintStyle.Fill}
                        canvas.DrawRect(rr, p)
                    End Using
                End Using

                ' The bottom depth stays clear down to 64% of the height, then ramps to the
                ' theme's depth colour at the bottom edge.
                Using bottomDepth = SKShader.CreateLinearGradient(New SKPoint(rr.Left, rr.Top), New SKPoint(rr.Left, rr.Bottom),
                        New SKColor() {SKColors.Transparent, SKColors.Black.WithAlpha(0), theme.GradientSurface.BottomDepth},
                        New Single() {0.0F, 0.64F, 1.0F}, SKShaderTileMode.Clamp)
                    Using p As New SKPaint() With {.IsAntialias = True, .Shader = bottomDepth, .Style = SKPaintStyle.Fill}
                        canvas.DrawRect(rr, p)
                    End Using
                End Using

            Finally
                ' The clip is removed before the strokes and the marker. This lets the marker ring
                ' extend past the box edge when it sits at a corner.
                canvas.RestoreToCount(saved)
            End Try

            DrawStroke(canvas, rr, radius, theme.GradientSurface.WhiteStroke, dpi)
            ' The dark stroke is offset by -0.5*dpi and its radius grows by the same amount, so
            ' its corners stay concentric with the white stroke.
            DrawStroke(canvas, General.PixelSnap.InsetAll(rr, -0.5F * dpi), radius + 0.5F * dpi, theme.GradientSurface.BlackStroke, dpi)

            ' Saturation maps to x and inverted value maps to y. For a box at left 10, top 20,
            ' size 100 by 80, saturation 0.25 and value 0.75 give the point (35, 40).
            Dim sx = rr.Left + state.ActiveSaturation * rr.Width
            Dim sy = rr.Top + (1.0F - state.ActiveValue) * rr.Height
            DrawSVMarker(canvas, theme, New SKPoint(sx, sy), dpi)

            ' The wash is drawn last, so it also dims the marker.
            If Not enabled Then
                DrawDisabledWash(canvas, theme, rr, radius)
            End If
        End Sub

        ''' <summary>
        ''' Draws the horizontal hue strip with its gloss, strokes and a round marker at the active
        ''' hue. No clip is used; each layer is painted as a rounded rectangle.
        ''' </summary>
        Private Sub DrawHueBar(canvas As SKCanvas, ctx As Theming.ThemeContext, rInput As SKRect, state As DRAVOLIOColorPickerState, dpi As Single, enabled As Boolean, theme As Theming.IColorPickerTheme, contract As Architecture.DRAVOLIOResolvedComponentContract)
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
                "DRAVOLIOColorPickerRenderer",
                contract,
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Border).RequireAnyLayer(
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Border)

            Dim rr = General.PixelSnap.SnapRectHalf(rInput)
            Dim radius = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(contract, rr, dpi)
            _shadow.DrawLayeredShadow(canvas, rr, contract, dpi, If(ctx Is Nothing, Nothing, ctx.SurfaceTheme))

            ' There are seven stops from red back to red, about one sixth apart, so the strip
            ' covers 0 to 360 degrees with both ends red.
            Dim colors = New SKColor() {SKColors.Red, SKColors.Yellow, SKColors.Lime, SKColors.Cyan, SKColors.Blue, SKColors.Magenta, SKColors.Red}
            Dim stops = New Single() {0.0F, 0.166F, 0.333F, 0.5F, 0.666F, 0.833F, 1.0F}

            ' The gradient runs from the left edge to the right edge along the top. Clamp mode
            ' holds the end colours beyond those points.
            Using hue = SKShader.CreateLinearGradient(New SKPoint(rr.Left, rr.Top), New SKPoint(rr.Right, rr.Top), colors, stops, SKShaderTileMode.Clamp)
                Using p As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Shader = hue, .Style = SKPaintStyle.Fill}
                    canvas.DrawRoundRect(rr, radius, radius, p)
                End Using
            End Using

            Using gloss = SKShader.CreateLinearGradient(New SKPoint(rr.Left, rr.Top), New SKPoint(rr.Left, rr.Bottom),
                    New SKColor() {theme.GradientSurface.Gloss, SKColors.White.WithAlpha(0)},
                    New Single() {0.0F, 0.56F}, SKShaderTileMode.Clamp)
                Using p As New SKPaint() With {.IsAntialias = True, .Shader = gloss, .Style = SKPaintStyle.Fill}
                    canvas.DrawRoundRect(rr, radius, radius, p)
                End Using
            End Using

            DrawStroke(canvas, rr, radius, theme.GradientSurface.WhiteStroke, dpi)
            DrawStroke(canvas, General.PixelSnap.InsetAll(rr, -0.5F * dpi), radius + 0.5F * dpi, theme.GradientSurface.BlackStroke, dpi)

            ' The marker is filled with the pure hue, computed the same way as the base colour of
            ' the saturation/value box.
            Dim markerColor = Values.ColorMath.FromHsv(state.ActiveHue, 1.0F, 1.0F, 255)
            ' Hue in degrees maps linearly across the width. Hue 180 on a bar with left 0 and
            ' width 200 gives x = 100; hue 360 lands on the right edge.
            Dim markerX = rr.Left + (state.ActiveHue / 360.0F) * rr.Width
            DrawHueMarker(canvas, theme, New SKPoint(markerX, rr.MidY), rr.Height, markerColor, dpi)

            If Not enabled Then
                DrawDisabledWash(canvas, theme, rr, radius)
            End If
        End Sub

        ''' <summary>
        ''' Draws the primary and secondary slot rows. A slot is marked selected when the state's
        ''' ActiveSlot matches it.
        ''' </summary>
        Private Shared Sub DrawSlots(canvas As SKCanvas, ctx As Theming.ThemeContext, theme As Theming.IColorPickerTheme, layout As DRAVOLIOColorPickerLayoutEngine.Layout, state As DRAVOLIOColorPickerState, dpi As Single, enabled As Boolean, slotContract As Architecture.DRAVOLIOResolvedComponentContract, swatchContract As Architecture.DRAVOLIOResolvedComponentContract)
            DrawSlot(canvas, ctx, theme, layout.PrimarySlotRect, "Primary", state.PrimaryColor, state.ActiveSlot = DRAVOLIOColorPickerSlot.Primary, dpi, enabled, slotContract, swatchContract)
            DrawSlot(canvas, ctx, theme, layout.SecondarySlotRect, "Secondary", state.SecondaryColor, state.ActiveSlot = DRAVOLIOColorPickerSlot.Secondary, dpi, enabled, slotContract, swatchContract)
        End Sub

        ''' <summary>
        ''' Draws one slot row: a rounded background, a colour swatch, the label text and the
        ''' outline. Selected slots get different fill and stroke colours and an extra inner ring.
        ''' </summary>
        Private Shared Sub DrawSlot(canvas As SKCanvas, ctx As Theming.ThemeContext, theme As Theming.IColorPickerTheme, rInput As SKRect, text As String, color As SKColor, selected As Boolean, dpi As Single, enabled As Boolean, slotContract As Architecture.DRAVOLIOResolvedComponentContract, swatchContract As Architecture.DRAVOLIOResolvedComponentContract)
            If slotContract Is Nothing Then Throw New ArgumentNullException(NameOf(slotContract))
            If swatchContract Is Nothing Then Throw New ArgumentNullException(NameOf(swatchContract))

            ' Two scopes are built here. The slot contract declares the surface, text and border
            ' layers; the swatch contract declares only the surface and border layers.
            Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
                "DRAVOLIOColorPickerRenderer",
                slotContract,
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Border).RequireAnyLayer(
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Border)

            Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
                "DRAVOLIOColorPickerRenderer",
                swatchContract,
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Border).RequireAnyLayer(
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Border)

            Dim rr = General.PixelSnap.SnapRectHalf(rInput)
            Dim radius = Architecture.DRAVOLIORadiusResolver.ResolveInteractionPx(slotContract, rr, dpi)
            ' The fill colour is the only place the selection changes the background; the strokes
            ' are handled below.
            Dim fillColor = If(selected, theme.Slot.SelectedFill, theme.Slot.NormalFill)

            Using fill As New SKPaint() With {.IsAntialias = True, .Color = fillColor, .Style = SKPaintStyle.Fill}
                canvas.DrawRoundRect(rr, radius, radius, fill)
            End Using

            ' The swatch is 17 px at dpi 1 but shrinks to leave 7 px of room. A 30 px row gives
            ' min(17, 23) = 17, while a 20 px row gives min(17, 13) = 13.
            Dim swatchSize = Math.Min(17.0F * dpi, rr.Height - 7.0F * dpi)
            ' The swatch is a square placed 7.5*dpi from the row's left edge and centred
            ' vertically on the row.
            Dim sw = New SKRect(rr.Left + 7.5F * dpi, rr.MidY - swatchSize * 0.5F, rr.Left + 7.5F * dpi + swatchSize, rr.MidY + swatchSize * 0.5F)
            Dim swatchRadius = Architecture.DRAVOLIORadiusResolver.ResolveInteractionPx(swatchContract, sw, dpi)

            Using swPaint As New SKPaint() With {.IsAntialias = True, .Color = color, .Style = SKPaintStyle.Fill}
                canvas.DrawRoundRect(sw, swatchRadius, swatchRadius, swPaint)
            End Using
            DrawStroke(canvas, sw, swatchRadius, theme.Swatch.BlackStroke, dpi)
            ' The outer white ring is offset by -0.5*dpi, and its radius comes from
            ' ResolveInsetRadiusPx with the same offset.
            DrawStroke(canvas, General.PixelSnap.InsetAll(sw, -0.5F * dpi), General.CornerRadii.ResolveInsetRadiusPx(swatchRadius, -0.5F * dpi), theme.Swatch.WhiteStroke, dpi)

            Dim txtColor = If(enabled, theme.Text.Normal, theme.Text.Disabled)
            Using t As New SKPaint() With {.IsAntialias = True, .Color = txtColor}
                ' Short rows get smaller text. At dpi 1, a 24 px row uses 10.2 and a 30 px row
                ' uses 11.
                t.TextSize = If(rr.Height < 26.0F * dpi, 10.2F * dpi, 11.0F * dpi)
                t.Typeface = SKTypeface.Default
                t.TextAlign = SKTextAlign.Left

                Dim fm As SKFontMetrics
                t.GetFontMetrics(fm)

                ' In Skia, ascent is negative and descent is positive, so subtracting their mean
                ' centres the glyph box on MidY. For ascent -10 and descent 3, the baseline sits
                ' 3.5 px below MidY.
                Dim baseY = rr.MidY - (fm.Ascent + fm.Descent) / 2.0F
                Dim tx = sw.Right + 8.0F * dpi

                canvas.DrawText(text, tx, baseY, t)
            End Using

            Dim strokeColor = If(selected, theme.Slot.SelectedStroke, theme.Slot.NormalStroke)
            ' The outline is drawn after the fill and the text, so it stays on top along the edge.
            DrawStroke(canvas, rr, radius, strokeColor, dpi)

            If selected Then
                ' The inner ring is inset by one dpi unit, and its radius shrinks by the same
                ' amount but never goes below 1.
                DrawStroke(canvas, General.PixelSnap.InsetAll(rr, 1.0F * dpi), Math.Max(1.0F, radius - dpi), theme.Slot.SelectedInnerStroke, dpi)
            End If

            If Not enabled Then
                DrawDisabledWash(canvas, theme, rr, radius)
            End If
        End Sub

        ''' <summary>
        ''' Draws the saturation/value marker as two concentric rings: a wider dark ring with a
        ''' narrower light ring on top. This keeps it visible on both light and dark colours.
        ''' </summary>
        Private Shared Sub DrawSVMarker(canvas As SKCanvas, theme As Theming.IColorPickerTheme, pt As SKPoint, dpi As Single)
            ' The larger of the two values is always 6*dpi for positive dpi, so at dpi 1.5 the
            ' radius is 9.
            Dim radius = Math.Max(5.0F * dpi, 6.0F * dpi)
            Dim strokeW = Math.Max(1.3F, 2.0F * dpi)

            ' The dark ring is 1.3 wider than the light ring drawn after it. At dpi 1, the widths
            ' are 3.3 and 2, which leaves a dark edge showing on both sides.
            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeW + 1.3F,
                .Color = theme.Marker.SVBlackStroke
            }
                canvas.DrawCircle(pt, radius, p)
            End Using

            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeW,
                .Color = theme.Marker.SVWhiteStroke
            }
                canvas.DrawCircle(pt, radius, p)
            End Using
        End Sub

        ''' <summary>
        ''' Draws the hue marker as a soft glow, a filled dot in the hue colour, and two stroke
        ''' rings of theme colours on the same circle.
        ''' </summary>
        Private Shared Sub DrawHueMarker(canvas As SKCanvas, theme As Theming.IColorPickerTheme, pt As SKPoint, barHeight As Single, hueColor As SKColor, dpi As Single)
            ' The radius follows the bar height so the dot overhangs the bar slightly. A 20 px bar
            ' gives 10.4; very thin bars fall back to 5*dpi.
            Dim radius = Math.Max(5.0F * dpi, barHeight * 0.52F)

            Using glow As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = hueColor.WithAlpha(52)
            }
                ' The glow extends 1.7*dpi beyond the ring at alpha 52, making a faint halo in the
                ' hue colour.
                canvas.DrawCircle(pt, radius + 1.7F * dpi, glow)
            End Using

            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = hueColor.WithAlpha(245)
            }
                ' The fill sits 1.4*dpi inside the ring so the strokes do not cover it. It is
                ' clamped to at least 1 px for tiny markers.
                canvas.DrawCircle(pt, Math.Max(1.0F, radius - 1.4F * dpi), fill)
            End Using

            ' The dark ring is drawn first and is wider, at least 1.8. The light ring drawn next
            ' on the same radius is narrower, so dark shows at its edges.
            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.8F, 1.75F * dpi),
                .Color = theme.Marker.HueBlackStroke
            }
                canvas.DrawCircle(pt, radius, p)
            End Using

            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.1F, 1.1F * dpi),
                .Color = theme.Marker.HueWhiteStroke
            }
                canvas.DrawCircle(pt, radius, p)
            End Using
        End Sub

        ''' <summary>
        ''' Shared outline helper. It draws a rounded-rectangle stroke at least one pixel wide,
        ''' scaled with dpi.
        ''' </summary>
        Private Shared Sub DrawStroke(canvas As SKCanvas, r As SKRect, radius As Single, color As SKColor, dpi As Single)
            ' Fully transparent colours are skipped, and so are rectangles one pixel or less in
            ' either dimension, where a stroke would only smear.
            If canvas Is Nothing OrElse color.Alpha = 0 OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = color
            }
                canvas.DrawRoundRect(r, radius, radius, p)
            End Using
        End Sub

        ''' <summary>
        ''' Covers an area with the theme's disabled colour, using the same rounded shape as the
        ''' part underneath.
        ''' </summary>
        Private Shared Sub DrawDisabledWash(canvas As SKCanvas, theme As Theming.IColorPickerTheme, r As SKRect, radius As Single)
            ' A transparent wash colour turns this off, and the disabled state then looks the same
            ' as the enabled one.
            If canvas Is Nothing OrElse theme Is Nothing OrElse theme.Surface.DisabledWash.Alpha = 0 Then Return

            Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = theme.Surface.DisabledWash
            }
                canvas.DrawRoundRect(r, radius, radius, p)
            End Using
        End Sub

#End Region

    End Class
End Namespace
