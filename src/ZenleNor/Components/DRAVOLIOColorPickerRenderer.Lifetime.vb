' Draws a colour picker onto a SkiaSharp canvas. The parts are an acrylic surface, a hue ring with
' a marker at the active hue, and a circular saturation/value disc with its own marker. Two role
' arcs with curved labels show the primary and secondary colours, and an apply-preview toggle with
' a centred label can be added. Render is the entry point: it checks its inputs, takes the theme
' and dpi from the context, and calls the sub-painters in a fixed order so later layers draw over
' earlier ones. Every sub-painter shares the same reusable paints and clip path, so each draw
' first resets a paint through a Prepare helper. Dispose releases all of these once, and Render
' does nothing after that.
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Components
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

    ' -- Color wheel, SV disc, hue ring and primary/secondary role arcs.

    Friend NotInheritable Class DRAVOLIOColorPickerRenderer
        Implements IDisposable

        ''' <summary>
        ''' Sub-painters owned by this renderer and released in Dispose. The surface painter draws
        ''' the background first in Render, and the toggle painter draws the apply switch last.
        ''' </summary>
        Private ReadOnly _surface As New DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
        Private ReadOnly _toggle As New ToggleSwitchPainter()
        ''' <summary>
        ''' Resolved once for the toggle type and shared by every instance. It is passed to each
        ''' toggle draw instead of the colour picker's own contract.
        ''' </summary>
        Private Shared ReadOnly _toggleContract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToggleSwitch))

        ''' <summary>
        ''' Reusable clip path for the SV disc. DrawSVDisc resets it before building the circle and
        ''' again in its Finally block, so no geometry carries over between frames.
        ''' </summary>
        Private ReadOnly _clipPath As New SKPath()
        ''' <summary>
        ''' These paints are shared, mutable state across all sub-painters. Any property a caller
        ''' sets directly, such as StrokeCap, Shader or TextAlign, stays on the paint until a
        ''' Prepare helper or the caller resets it.
        ''' </summary>
        Private ReadOnly _fillPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        ''' <summary>
        ''' Holds the gradient shaders for the SV disc washes, so shader state never leaks into the
        ''' plain fill paint.
        ''' </summary>
        Private ReadOnly _fxPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        Private ReadOnly _strokePaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke}
        ''' <summary>
        ''' Text paint for curved role labels and the apply label. Both users set Center alignment
        ''' and put it back to Left when done, which matches this initial value.
        ''' </summary>
        Private ReadOnly _textPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Typeface = SKTypeface.Default, .TextAlign = SKTextAlign.Left}
        Private ReadOnly _markerPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True}

        ''' <summary>
        ''' Set at the start of Dispose, so a second Dispose call and any later Render call both
        ''' return at once.
        ''' </summary>
        Private _disposed As Boolean

        ' ---------- Palettes ----------

        Private Shared ReadOnly HueGradientColors As SKColor() = {
            SKColors.Red,
            SKColors.Yellow,
            SKColors.Lime,
            SKColors.Cyan,
            SKColors.Blue,
            SKColors.Magenta,
            SKColors.Red
        }
        ''' <summary>
        ''' Seven stops in roughly equal sixths, one per colour above. Red appears at 0 and 1 so the
        ''' sweep closes on the same hue with no visible seam.
        ''' </summary>
        Private Shared ReadOnly HueGradientPositions As Single() = {0.0F, 0.166F, 0.333F, 0.5F, 0.666F, 0.833F, 1.0F}

#Region "Sub-painters"

        ''' <summary>
        ''' Draws a rounded-rect outline. It skips fully transparent colours and rects 1 px or less
        ''' on a side, and never strokes thinner than 1 px.
        ''' </summary>
        Private Sub DrawStroke(canvas As SKCanvas, r As SKRect, radius As Single, color As SKColor, dpi As Single)
            If canvas Is Nothing OrElse color.Alpha = 0 OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return
            PrepareStrokePaint(color, Math.Max(1.0F, dpi))
            canvas.DrawRoundRect(r, radius, radius, _strokePaint)
        End Sub

        ''' <summary>
        ''' Lays the theme's disabled wash over a rounded rect. It does nothing when that wash
        ''' colour is fully transparent.
        ''' </summary>
        Private Sub DrawDisabledWash(canvas As SKCanvas, theme As IMASColorPickerTheme, r As SKRect, radius As Single)
            If canvas Is Nothing OrElse theme Is Nothing Then Return
            If theme.Surface.DisabledWash.Alpha = 0 Then Return

            PrepareFillPaint(theme.Surface.DisabledWash)
            canvas.DrawRoundRect(r, radius, radius, _fillPaint)
        End Sub

        ''' <summary>
        ''' Circular form of the disabled wash. Callers draw it last so it also dims the markers. A
        ''' zero or negative radius, or a transparent wash, draws nothing.
        ''' </summary>
        Private Sub DrawCircularDisabledWash(canvas As SKCanvas, theme As IMASColorPickerTheme, center As SKPoint, radius As Single)
            If canvas Is Nothing OrElse theme Is Nothing OrElse radius <= 0.0F Then Return
            If theme.Surface.DisabledWash.Alpha = 0 Then Return

            PrepareFillPaint(theme.Surface.DisabledWash)
            canvas.DrawCircle(center, radius, _fillPaint)
        End Sub

        ''' <summary>
        ''' Pulls a point outside the circle back onto its edge along the line from the centre.
        ''' Example: centre (0,0), radius 10, point (30,40) gives dist 50 and scale 0.2, so the
        ''' result is (6,8). Points inside the circle, or within 0.001 of the centre, come back
        ''' unchanged, which keeps a near-zero distance out of the division. A non-positive radius
        ''' returns the centre.
        ''' </summary>
        Private Shared Function ClampPointToCircle(pt As SKPoint, center As SKPoint, radius As Single) As SKPoint
            If radius <= 0.0F Then Return center

            Dim dx As Single = pt.X - center.X
            Dim dy As Single = pt.Y - center.Y
            Dim dist As Single = CSng(Math.Sqrt(CDbl(dx * dx + dy * dy)))
            If dist <= radius OrElse dist <= 0.001F Then Return pt

            Dim scale As Single = radius / dist
            Return New SKPoint(center.X + dx * scale, center.Y + dy * scale)
        End Function

        Private Sub DrawHueWheel(canvas As SKCanvas, ctx As JalriRexContext, layout As DRAVOLIOColorPickerLayoutEngine.Layout, state As DRAVOLIOColorPickerState, dpi As Single, enabled As Boolean, theme As IMASColorPickerTheme, contract As DRAVOLIOResolvedComponentContract)
            ' A missing contract throws, while a missing canvas, state or theme only skips
            ' drawing.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If canvas Is Nothing OrElse state Is Nothing OrElse theme Is Nothing Then Return
            If layout.HueRect.Width <= 2.0F OrElse layout.HueRect.Height <= 2.0F Then Return

            ' The layers listed for the scope and for RequireAnyLayer are the same set; keep both
            ' lists in step when this method starts touching another layer.
            Dim scope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
                NameOf(DRAVOLIOColorPickerRenderer),
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Border)
            scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Border)

            ' All geometry comes from the snapped rect. Using the shorter side fits the ring
            ' inside a non-square rect and centres it on the rect's midpoint.
            Dim bounds As SKRect = PixelSnap.SnapRectHalf(layout.HueRect)
            Dim center As New SKPoint(bounds.MidX, bounds.MidY)
            Dim outerRadius As Single = Math.Min(bounds.Width, bounds.Height) * 0.5F
            Dim wheelWidth As Single = Math.Max(10.0F * dpi, ColorPickerTokens.WheelHueThickness * dpi)
            Dim centerRadius As Single = outerRadius - wheelWidth * 0.5F

            ' Clean ring without glass effect.
            PrepareStrokePaint(SKColors.White.WithAlpha(98I), wheelWidth + 4.0F * dpi)
            ' This white underlay is 4*dpi wider than the hue band, so a 2*dpi halo shows past
            ' each edge of the coloured ring drawn next.
            _strokePaint.StrokeCap = SKStrokeCap.Butt
            canvas.DrawCircle(center, centerRadius, _strokePaint)

            ' The sweep gradient starts on the positive x axis and runs clockwise in Skia's y-down
            ' space. The marker below uses the same angle convention, so it sits over its own hue.
            ' The paint colour is opaque white so the shader colours are not modulated.
            Using hueShader = SKShader.CreateSweepGradient(center, HueGradientColors, HueGradientPositions)
                _strokePaint.Shader = hueShader
                _strokePaint.ImageFilter = Nothing
                _strokePaint.BlendMode = SKBlendMode.SrcOver
                _strokePaint.Style = SKPaintStyle.Stroke
                _strokePaint.StrokeCap = SKStrokeCap.Butt
                _strokePaint.StrokeJoin = SKStrokeJoin.Round
                _strokePaint.StrokeWidth = wheelWidth
                _strokePaint.Color = SKColors.White
                _strokePaint.IsDither = True
                canvas.DrawCircle(center, centerRadius, _strokePaint)
                ' The shader is cleared before the Using block disposes it, so the shared paint
                ' never keeps a disposed shader.
                _strokePaint.Shader = Nothing
            End Using

            ' A thin highlight just inside the outer edge. The half-dpi inset keeps the 1-px
            ' stroke inside the band.
            PrepareStrokePaint(theme.GradientSurface.WhiteStroke.WithAlpha(ColorPickerTokens.HueWhiteStrokeAlpha), Math.Max(1.0F, dpi))
            canvas.DrawCircle(center, outerRadius - 0.5F * dpi, _strokePaint)

            ' A dark line just inside the band's inner edge. It is floored at radius 1 so a very
            ' thick band cannot produce a negative radius.
            PrepareStrokePaint(SKColors.Black.WithAlpha(ColorPickerTokens.HueBlackStrokeAlpha), Math.Max(1.0F, dpi))
            canvas.DrawCircle(center, Math.Max(1.0F, outerRadius - wheelWidth - 1.0F * dpi), _strokePaint)

            ' Hue in degrees becomes a point on the band's centre line. Because y grows downward,
            ' hue 90 lands directly below the centre, at (center.X, center.Y + centerRadius).
            Dim hueAngleRad As Single = state.ActiveHue * (CSng(Math.PI) / 180.0F)
            Dim huePt As New SKPoint(center.X + CSng(Math.Cos(CDbl(hueAngleRad))) * centerRadius, center.Y + CSng(Math.Sin(CDbl(hueAngleRad))) * centerRadius)

            ' The marker shows the pure hue at full saturation and value, whatever the current
            ' saturation and value are.
            Dim hueColor As SKColor = ColorMath.FromHsv(state.ActiveHue, 1.0F, 1.0F, 255)
            DrawHueMarker(canvas, theme, huePt, wheelWidth, hueColor, dpi)

            ' The wash is drawn after the marker so the whole ring, marker included, looks dimmed.
            If Not enabled Then
                DrawCircularDisabledWash(canvas, theme, center, outerRadius)
            End If
        End Sub

        ''' <summary>
        ''' Each resource is released in its own Try so one failure cannot skip the rest. Exceptions
        ''' go to the silencer and are not rethrown here. The flag is set before any cleanup, so a
        ''' re-entrant call returns at once.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                _surface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                _shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                _toggle.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                _clipPath.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                _fillPaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                _fxPaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                _strokePaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                _textPaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                _markerPaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
        End Sub

        ''' <summary>
        ''' The black ring is 1.3 px wider than the white ring drawn over it at the same radius,
        ''' leaving a dark 0.65 px edge on each side. This keeps the marker visible on both light
        ''' and dark parts of the disc.
        ''' </summary>
        Private Sub DrawSVMarker(canvas As SKCanvas, theme As IMASColorPickerTheme, pt As SKPoint, dpi As Single)
            Dim radius As Single = Math.Max(4.3F * dpi, ColorPickerTokens.MarkerRadius * dpi)
            Dim strokeWidth As Single = Math.Max(1.3F, ColorPickerTokens.MarkerStroke * dpi)
            PrepareStrokePaint(theme.Marker.SVBlackStroke, strokeWidth + 1.3F)
            canvas.DrawCircle(pt, radius, _strokePaint)

            PrepareStrokePaint(theme.Marker.SVWhiteStroke, strokeWidth)
            canvas.DrawCircle(pt, radius, _strokePaint)
        End Sub

        ''' <summary>
        ''' The marker radius grows with band thickness through a ratio, with a dpi-scaled floor.
        ''' Layers go glow (larger radius), then inset fill, then a black outer stroke and a white
        ''' inner stroke at the same radius.
        ''' </summary>
        Private Sub DrawHueMarker(canvas As SKCanvas, theme As IMASColorPickerTheme, pt As SKPoint, barHeight As Single, hueColor As SKColor, dpi As Single)
            Dim radius As Single = Math.Max(ColorPickerTokens.HueMarkerRadiusMin * dpi, barHeight * ColorPickerTokens.HueMarkerRadiusHeightRatio)
            PrepareFillPaint(hueColor.WithAlpha(ColorPickerTokens.HueMarkerGlowAlpha))
            canvas.DrawCircle(pt, radius + ColorPickerTokens.HueMarkerGlowExtra * dpi, _fillPaint)

            PrepareFillPaint(hueColor.WithAlpha(ColorPickerTokens.HueMarkerFillAlpha))
            canvas.DrawCircle(pt, Math.Max(1.0F, radius - ColorPickerTokens.HueMarkerInnerInset * dpi), _fillPaint)

            PrepareStrokePaint(theme.Marker.HueBlackStroke, Math.Max(1.8F, ColorPickerTokens.HueMarkerOuterStroke * dpi))
            canvas.DrawCircle(pt, radius, _strokePaint)

            PrepareStrokePaint(theme.Marker.HueWhiteStroke, Math.Max(1.1F, ColorPickerTokens.HueMarkerInnerStroke * dpi))
            canvas.DrawCircle(pt, radius, _strokePaint)
        End Sub

        ''' <summary>
        ''' Resets every property another caller might have changed on the shared fill paint, so a
        ''' fill never picks up a stale shader, filter or blend mode.
        ''' </summary>
        Private Sub PrepareFillPaint(color As SKColor)
            _fillPaint.Shader = Nothing
            _fillPaint.ImageFilter = Nothing
            _fillPaint.BlendMode = SKBlendMode.SrcOver
            _fillPaint.Style = SKPaintStyle.Fill
            _fillPaint.StrokeWidth = 0.0F
            _fillPaint.Color = color
            _fillPaint.Typeface = Nothing
        End Sub

        ''' <summary>
        ''' Opaque white paint colour lets the shader's own colours and alphas draw unchanged.
        ''' </summary>
        Private Sub PrepareShaderPaint(shader As SKShader)
            _fxPaint.Shader = shader
            _fxPaint.ImageFilter = Nothing
            _fxPaint.BlendMode = SKBlendMode.SrcOver
            _fxPaint.Style = SKPaintStyle.Fill
            _fxPaint.StrokeWidth = 0.0F
            _fxPaint.Color = SKColors.White
            _fxPaint.Typeface = Nothing
        End Sub

        ''' <summary>
        ''' Callers run this inside their Using block, so the paint drops the shader before it is
        ''' disposed.
        ''' </summary>
        Private Sub ClearShaderPaint()
            _fxPaint.Shader = Nothing
            _fxPaint.ImageFilter = Nothing
        End Sub

        ''' <summary>
        ''' Always resets cap to Butt and join to Miter. Callers that want rounded ends must set
        ''' StrokeCap or StrokeJoin after calling this.
        ''' </summary>
        Private Sub PrepareStrokePaint(color As SKColor, strokeWidth As Single)
            _strokePaint.Shader = Nothing
            _strokePaint.ImageFilter = Nothing
            _strokePaint.BlendMode = SKBlendMode.SrcOver
            _strokePaint.Style = SKPaintStyle.Stroke
            _strokePaint.StrokeWidth = strokeWidth
            _strokePaint.StrokeCap = SKStrokeCap.Butt
            _strokePaint.StrokeJoin = SKStrokeJoin.Miter
            _strokePaint.Color = color
            _strokePaint.Typeface = Nothing
        End Sub

        ''' <summary>
        ''' Draw order is surface, hue ring, SV disc, role arcs and labels, then the optional
        ''' toggle. Each step paints over the ones before it.
        ''' </summary>
        Friend Sub Render(canvas As SKCanvas, ctx As JalriRexContext, boundsPx As SKRect,
                          layout As DRAVOLIOColorPickerLayoutEngine.Layout, state As DRAVOLIOColorPickerState, enabled As Boolean,
                          contract As DRAVOLIOResolvedComponentContract)
            ' A disposed renderer, a missing canvas, context or state, or an invalid layout
            ' returns without drawing. Only a missing contract throws.
            If _disposed Then Return
            If canvas Is Nothing OrElse ctx Is Nothing OrElse state Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If Not layout.IsValid Then Return

            Dim renderScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
                NameOf(DRAVOLIOColorPickerRenderer),
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed)
            renderScope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Border, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed)

            ' With no colour picker theme in the context nothing is drawn, not even the surface.
            Dim theme As IMASColorPickerTheme = ctx.ColorPickerTheme
            If theme Is Nothing Then Return
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            ' The acrylic background comes first so every later layer sits on top of it.
            _surface.DrawAcrylicSurface(canvas, ctx, layout.SurfaceRect, dpi, contract)

            DrawHueWheel(canvas, ctx, layout, state, dpi, enabled, theme, contract)
            DrawSVDisc(canvas, ctx, layout, state, dpi, enabled, theme, contract)
            DrawRoleArcsAndLabels(canvas, ctx, theme, layout, state, dpi, enabled, contract)
            ' Requires both the option flag and a non-empty toggle rect. DrawApplyPreviewToggle
            ' checks the rect again itself.
            If state.ShowApplyColorOption AndAlso Not layout.ApplyColorRect.IsEmpty Then
                DrawApplyPreviewToggle(canvas, ctx, theme, layout, state, dpi, enabled)
            End If
        End Sub

        ' -- SV disc (saturation/value gradient) ---------------------------------

        Private Sub DrawSVDisc(canvas As SKCanvas, ctx As JalriRexContext, layout As DRAVOLIOColorPickerLayoutEngine.Layout, state As DRAVOLIOColorPickerState, dpi As Single, enabled As Boolean, theme As IMASColorPickerTheme, contract As DRAVOLIOResolvedComponentContract)
            ' The disc is built in layers clipped to a circle: a pure-hue base, a white-to-clear
            ' gradient left to right for saturation, a clear-to-black gradient top to bottom for
            ' value, then two theme depth washes. At the top-right corner the colour is the pure
            ' hue, at the left it is white, and at the bottom it is black.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If canvas Is Nothing OrElse state Is Nothing OrElse theme Is Nothing Then Return
            If layout.SVRect.Width <= 2.0F OrElse layout.SVRect.Height <= 2.0F Then Return

            Dim scope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
                NameOf(DRAVOLIOColorPickerRenderer),
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Border)
            scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Border)

            ' As with the hue ring, the disc is fitted to the shorter side of the snapped rect.
            Dim bounds As SKRect = PixelSnap.SnapRectHalf(layout.SVRect)
            Dim center As New SKPoint(bounds.MidX, bounds.MidY)
            Dim outerRadius As Single = Math.Min(bounds.Width, bounds.Height) * 0.5F
            Dim hueColor As SKColor = ColorMath.FromHsv(state.ActiveHue, 1.0F, 1.0F, 255)

            ' RestoreToCount in the Finally block removes the circular clip even if a draw throws.
            ' Without it, the clip would limit everything drawn afterwards, including the role
            ' arcs.
            Dim clipScope As Integer = canvas.Save()
            Try
                _clipPath.Reset()
                _clipPath.AddCircle(center.X, center.Y, outerRadius, SKPathDirection.Clockwise)
                ' Antialiased clipping keeps the disc edge smooth rather than stair-stepped.
                canvas.ClipPath(_clipPath, SKClipOperation.Intersect, True)

                PrepareFillPaint(hueColor)
                canvas.DrawCircle(center, outerRadius, _fillPaint)

                ' Fills the whole square, but the clip trims it to the circle. Full white on the
                ' left means saturation 0 and full transparency on the right means saturation 1.
                Using satShader = SKShader.CreateLinearGradient(
                        New SKPoint(bounds.Left, bounds.Top),
                        New SKPoint(bounds.Right, bounds.Top),
                        {SKColors.White, SKColors.White.WithAlpha(0I)},
                        {0.0F, 1.0F},
                        SKShaderTileMode.Clamp)
                    PrepareShaderPaint(satShader)
                    canvas.DrawRect(bounds, _fxPaint)
                    ClearShaderPaint()
                End Using

                ' Transparent at the top and black at the bottom, so the bottom edge reads as
                ' value 0 whatever the hue.
                Using blackShader = SKShader.CreateLinearGradient(
                        New SKPoint(bounds.Left, bounds.Top),
                        New SKPoint(bounds.Left, bounds.Bottom),
                        {SKColors.Transparent, SKColors.Black},
                        {0.0F, 1.0F},
                        SKShaderTileMode.Clamp)
                    PrepareShaderPaint(blackShader)
                    canvas.DrawRect(bounds, _fxPaint)
                    ClearShaderPaint()
                End Using

                ' A theme-tinted band over the upper part of the disc. It is strongest from 0 to
                ' 0.24 and fully faded by 0.52 of the height.
                Using opticalShader = SKShader.CreateLinearGradient(
                        New SKPoint(bounds.Left, bounds.Top),
                        New SKPoint(bounds.Left, bounds.Bottom),
                        {theme.GradientSurface.TopDepth0, theme.GradientSurface.TopDepth1, SKColors.White.WithAlpha(0I)},
                        {0.0F, 0.24F, 0.52F},
                        SKShaderTileMode.Clamp)
                    PrepareShaderPaint(opticalShader)
                    canvas.DrawRect(bounds, _fxPaint)
                    ClearShaderPaint()
                End Using

                ' Nothing is drawn until 0.64 of the height. From there it ramps to the theme's
                ' bottom depth colour at the lower edge.
                Using bottomShader = SKShader.CreateLinearGradient(
                        New SKPoint(bounds.Left, bounds.Top),
                        New SKPoint(bounds.Left, bounds.Bottom),
                        {SKColors.Transparent, SKColors.Black.WithAlpha(0I), theme.GradientSurface.BottomDepth},
                        {0.0F, 0.64F, 1.0F},
                        SKShaderTileMode.Clamp)
                    PrepareShaderPaint(bottomShader)
                    canvas.DrawRect(bounds, _fxPaint)
                    ClearShaderPaint()
                End Using
            Finally
                canvas.RestoreToCount(clipScope)
                _clipPath.Reset()
            End Try

            ' The edge rings are drawn after the clip is restored, so the outer halo at +0.75*dpi
            ' is not cut off. The dark line sits at -0.75*dpi and a faint white line at -2.25*dpi.
            PrepareStrokePaint(theme.GradientSurface.WhiteStroke.WithAlpha(168I), Math.Max(1.25F * dpi, 1.0F))
            canvas.DrawCircle(center, outerRadius + 0.75F * dpi, _strokePaint)

            PrepareStrokePaint(theme.GradientSurface.BlackStroke.WithAlpha(ColorPickerTokens.SVBlackStrokeAlpha), Math.Max(1.0F, dpi))
            canvas.DrawCircle(center, Math.Max(1.0F, outerRadius - 0.75F * dpi), _strokePaint)

            PrepareStrokePaint(SKColors.White.WithAlpha(54I), Math.Max(1.0F, dpi))
            canvas.DrawCircle(center, Math.Max(1.0F, outerRadius - 2.25F * dpi), _strokePaint)

            ' Saturation maps along x and value maps inverted along y, matching the gradients.
            ' Example: bounds 100..200 on both axes, S 0.25 and V 0.8 give (125,120).
            Dim normalizedX As Single = bounds.Left + state.ActiveSaturation * bounds.Width
            Dim normalizedY As Single = bounds.Top + (1.0F - state.ActiveValue) * bounds.Height
            ' The square's corners lie outside the disc, so the point is pulled in to radius -
            ' 5*dpi. Example: S=1, V=1 gives (200,100). With centre (150,150) and a limit of 45,
            ' dist is about 70.7, which scales the point to about (181.8,118.2).
            Dim svPt As SKPoint = ClampPointToCircle(New SKPoint(normalizedX, normalizedY), center, Math.Max(1.0F, outerRadius - 5.0F * dpi))

            DrawSVMarker(canvas, theme, svPt, dpi)

            If Not enabled Then
                DrawCircularDisabledWash(canvas, theme, center, outerRadius)
            End If
        End Sub

        ' -- Role arcs (primary / secondary) ------------------------------------

        Private Sub DrawRoleArcsAndLabels(canvas As SKCanvas, ctx As JalriRexContext, theme As IMASColorPickerTheme,
                              layout As DRAVOLIOColorPickerLayoutEngine.Layout, state As DRAVOLIOColorPickerState,
                              dpi As Single, enabled As Boolean,
                                          contract As DRAVOLIOResolvedComponentContract)
            ' Both role arcs are skipped unless both oval rects are non-empty.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If canvas Is Nothing OrElse theme Is Nothing OrElse state Is Nothing Then Return
            If layout.PrimaryArcOvalRect.IsEmpty OrElse layout.SecondaryArcOvalRect.IsEmpty Then Return

            Dim scope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOColorPicker)(
                NameOf(DRAVOLIOColorPickerRenderer),
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed)
            scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Border, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed)

            ' Selected, hover and pressed each come from comparing the state with this slot. The
            ' secondary call below mirrors this one with the secondary slot and hit area.
            DrawRoleArc(canvas, layout.PrimaryArcOvalRect, ColorPickerTokens.PrimaryArcStartAngle, ColorPickerTokens.RoleArcSweepAngle, state.PrimaryColor,
                        state.ActiveSlot = DRAVOLIOColorPickerSlot.Primary,
                        state.HoverArea = DRAVOLIOColorPickerState.HitArea.PrimarySlot,
                        state.PressedArea = DRAVOLIOColorPickerState.HitArea.PrimarySlot, dpi, enabled)

            DrawRoleArc(canvas, layout.SecondaryArcOvalRect, ColorPickerTokens.SecondaryArcStartAngle, ColorPickerTokens.RoleArcSweepAngle, state.SecondaryColor,
                        state.ActiveSlot = DRAVOLIOColorPickerSlot.Secondary,
                        state.HoverArea = DRAVOLIOColorPickerState.HitArea.SecondarySlot,
                        state.PressedArea = DRAVOLIOColorPickerState.HitArea.SecondarySlot, dpi, enabled)

            ' The theme text colour's alpha is replaced: 225 when enabled and 110 when disabled.
            Dim labelColor As SKColor = If(enabled, theme.Text.Normal, theme.Text.Disabled)
            Dim subtleLabelColor As SKColor = labelColor.WithAlpha(CByte(If(enabled, 225, 110)))
            ' Labels follow a circle just outside the hue ring, based on the unsnapped hue rect
            ' plus a dpi-scaled offset.
            Dim labelRadius As Single = Math.Min(layout.HueRect.Width, layout.HueRect.Height) * 0.5F + ColorPickerTokens.RoleArcLabelRadiusOffset * dpi
            Dim labelCenter As New SKPoint(layout.HueRect.MidX, layout.HueRect.MidY)
            DrawCurvedRoleLabel(canvas, DRAVOLIOColorPickerPremiumVisualPolicy.ResolveSlotLabel(DRAVOLIOColorPickerSlot.Primary), labelCenter, labelRadius, ColorPickerTokens.PrimaryLabelCenterAngle, subtleLabelColor, dpi)
            DrawCurvedRoleLabel(canvas, DRAVOLIOColorPickerPremiumVisualPolicy.ResolveSlotLabel(DRAVOLIOColorPickerSlot.Secondary), labelCenter, labelRadius, ColorPickerTokens.SecondaryLabelCenterAngle, subtleLabelColor, dpi)
        End Sub

        Private Sub DrawApplyPreviewToggle(canvas As SKCanvas, ctx As JalriRexContext, theme As IMASColorPickerTheme,
                                           layout As DRAVOLIOColorPickerLayoutEngine.Layout, state As DRAVOLIOColorPickerState,
                                           dpi As Single, enabled As Boolean)
            ' The toggle is drawn with empty text. Its label is painted separately below, centred
            ' in its own rect.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse theme Is Nothing OrElse state Is Nothing Then Return
            If layout.ApplyColorRect.IsEmpty Then Return

            _toggle.Draw(canvas, ctx, layout.ApplyColorRect, String.Empty, dpi,
                         state.HoverArea = DRAVOLIOColorPickerState.HitArea.ApplyToggle,
                         state.PressedArea = DRAVOLIOColorPickerState.HitArea.ApplyToggle,
                         False, enabled, state.ApplyColorChecked, _toggleContract)

            If Not layout.ApplyLabelRect.IsEmpty Then
                _textPaint.Shader = Nothing
                _textPaint.ImageFilter = Nothing
                _textPaint.BlendMode = SKBlendMode.SrcOver
                _textPaint.Style = SKPaintStyle.Fill
                _textPaint.Typeface = SKTypeface.Default
                _textPaint.TextAlign = SKTextAlign.Center
                ' For any positive dpi this works out to 11.4*dpi.
                _textPaint.TextSize = Math.Max(10.0F * dpi, 11.4F * dpi)
                _textPaint.Color = If(enabled, theme.Text.Normal.WithAlpha(205I), theme.Text.Disabled.WithAlpha(120I))
                Dim metrics As SKFontMetrics
                _textPaint.GetFontMetrics(metrics)
                ' Ascent is negative and descent positive, so this puts the glyphs' vertical
                ' middle on the rect's middle. Example: ascent -10 and descent 3 give a baseline
                ' at MidY + 3.5.
                Dim textY As Single = layout.ApplyLabelRect.MidY - (metrics.Ascent + metrics.Descent) / 2.0F
                ' A null or whitespace label falls back to the built-in text.
                Dim applyText As String = If(String.IsNullOrWhiteSpace(state.ApplyColorText), "Apply preview color", state.ApplyColorText)
                canvas.DrawText(applyText, layout.ApplyLabelRect.MidX, textY, _textPaint)
                ' Restores the shared paint's Left alignment so the next text user starts from a
                ' known state.
                _textPaint.TextAlign = SKTextAlign.Left
            End If
        End Sub

        ' -- Role arc (rounded ends, selection tint) ----------------------------

        Private Sub DrawRoleArc(canvas As SKCanvas, oval As SKRect, startAngle As Single, sweepAngle As Single,
                                color As SKColor, selected As Boolean, hover As Boolean, pressed As Boolean,
                                dpi As Single, enabled As Boolean)
            ' The stroke is never thinner than 7*dpi. A selected arc uses the active alpha token,
            ' and disabled overrides either alpha with 88.
            If canvas Is Nothing OrElse oval.Width <= 2.0F OrElse oval.Height <= 2.0F Then Return

            Dim strokeWidth As Single = Math.Max(7.0F * dpi, ColorPickerTokens.RoleArcStroke * dpi)
            Dim colorAlpha As Byte = If(selected, ColorPickerTokens.RoleArcActiveAlpha, ColorPickerTokens.RoleArcInactiveAlpha)
            If Not enabled Then colorAlpha = 88
            Dim displayColor As SKColor = color.WithAlpha(colorAlpha)

            ' Pressed takes priority over hover. With neither, the overlay alpha stays 0 and no
            ' lift stroke is drawn.
            Dim stateOverlayAlpha As Byte = 0
            If pressed Then
                stateOverlayAlpha = ColorPickerTokens.RoleArcPressedLiftAlpha
            ElseIf hover Then
                stateOverlayAlpha = ColorPickerTokens.RoleArcHoverLiftAlpha
            End If

            ' A white halo 5*dpi wider than the colour stroke, with round caps and joins, so a
            ' 2.5*dpi rim shows around the arc and its rounded ends.
            PrepareStrokePaint(SKColors.White.WithAlpha(120I), strokeWidth + 5.0F * dpi)
            _strokePaint.StrokeCap = SKStrokeCap.Round
            _strokePaint.StrokeJoin = SKStrokeJoin.Round
            canvas.DrawArc(oval, startAngle, sweepAngle, False, _strokePaint)

            ' The lift overlay is 2*dpi wider than the colour stroke. It sits inside the halo but
            ' still shows past the colour edge.
            If stateOverlayAlpha > 0 Then
                PrepareStrokePaint(SKColors.White.WithAlpha(stateOverlayAlpha), strokeWidth + 2.0F * dpi)
                _strokePaint.StrokeCap = SKStrokeCap.Round
                canvas.DrawArc(oval, startAngle, sweepAngle, False, _strokePaint)
            End If

            ' Gradient stroke with rounded ends.
            Using arcGradient = SKShader.CreateLinearGradient(
                    New SKPoint(oval.Left, oval.Top),
                    New SKPoint(oval.Right, oval.Bottom),
                    {displayColor.WithAlpha(CByte(Math.Min(255, displayColor.Alpha + If(selected, 10, 0)))),
                     displayColor.WithAlpha(CByte(Math.Max(0, displayColor.Alpha - 28)))},
                    {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                ' The gradient runs diagonally across the oval's bounding box. The start alpha is
                ' raised by 10 when selected (capped at 255) and the end alpha lowered by 28
                ' (floored at 0). Example: selected with alpha 200 fades from 210 to 172. Pressed
                ' arcs are 1*dpi thinner.
                _strokePaint.Shader = arcGradient
                _strokePaint.ImageFilter = Nothing
                _strokePaint.BlendMode = SKBlendMode.SrcOver
                _strokePaint.Style = SKPaintStyle.Stroke
                _strokePaint.StrokeWidth = If(pressed, strokeWidth - 1.0F * dpi, strokeWidth)
                _strokePaint.StrokeCap = SKStrokeCap.Round
                _strokePaint.StrokeJoin = SKStrokeJoin.Round
                _strokePaint.Color = displayColor
                canvas.DrawArc(oval, startAngle, sweepAngle, False, _strokePaint)
                _strokePaint.Shader = Nothing
            End Using

            ' Selected arcs get a thin white line along their centre, on top of the colour stroke.
            If selected Then
                PrepareStrokePaint(SKColors.White.WithAlpha(90I), Math.Max(1.0F, dpi))
                _strokePaint.StrokeCap = SKStrokeCap.Round
                canvas.DrawArc(oval, startAngle, sweepAngle, False, _strokePaint)
            End If

        End Sub

        Private Sub DrawCurvedRoleLabel(canvas As SKCanvas, text As String, center As SKPoint, radius As Single,
                                        centerAngle As Single, color As SKColor, dpi As Single)
            ' Empty or whitespace text, or a non-positive radius, draws nothing.
            If canvas Is Nothing OrElse String.IsNullOrWhiteSpace(text) OrElse radius <= 0.0F Then Return

            _textPaint.Shader = Nothing
            _textPaint.ImageFilter = Nothing
            _textPaint.BlendMode = SKBlendMode.SrcOver
            _textPaint.Style = SKPaintStyle.Fill
            _textPaint.Typeface = SKTypeface.Default
            _textPaint.TextAlign = SKTextAlign.Center
            _textPaint.TextSize = Math.Max(10.0F * dpi, ColorPickerTokens.RoleArcLabelTextSize * dpi)
            _textPaint.Color = color

            ' Arc length becomes degrees: (text width + 4*dpi) / radius is the angle in radians.
            ' Example: width 56, dpi 1 and radius 120 give 0.5 rad, about 28.65°.
            Dim textWidth As Single = Math.Max(1.0F, _textPaint.MeasureText(text))
            Dim sweepDegrees As Single = CSng((textWidth + 4.0F * dpi) / radius * 180.0R / Math.PI)
            ' The arc starts half a sweep past centerAngle and is added with a negative sweep, so
            ' it runs toward smaller angles and spans centerAngle evenly on both sides.
            Dim startDegrees As Single = centerAngle + sweepDegrees * 0.5F
            Dim bounds As New SKRect(center.X - radius, center.Y - radius, center.X + radius, center.Y + radius)

            Using textPath As New SKPath()
                textPath.AddArc(bounds, startDegrees, -sweepDegrees)
                ' The vertical offset moves the glyphs off the circle by a dpi-scaled token
                ' distance.
                canvas.DrawTextOnPath(text, textPath, 0.0F, ColorPickerTokens.RoleArcLabelPathOffset * dpi, _textPaint)
            End Using

            ' Puts back the Left alignment the shared text paint was created with.
            _textPaint.TextAlign = SKTextAlign.Left
        End Sub

        ''' <summary>
        ''' All paints, the path and the sub-painters come from field initialisers, so the
        ''' constructor has nothing more to set up.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

    End Class

End Namespace
