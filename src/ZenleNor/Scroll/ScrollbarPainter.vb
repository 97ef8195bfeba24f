' Paints a vertical scrollbar onto a Skia canvas from a precomputed geometry and the controller's
' interaction state. Colors come from the scroll family of the current theme, and the thumb
' overlay comes from the resolved contract. Paint draws in a fixed order: a gradient channel
' spanning the up arrow, track and down arrow; a feathered inner rim; end caps and arrow glyphs
' clipped to the channel; then the thumb fill, its interaction overlay and its outline.
' UpdateThemeContext can swap the context between paints, and after Dispose every call returns
' without drawing.
Imports SkiaSharp

Imports ZenleNor.Architecture
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Scroll
    Friend NotInheritable Class ScrollbarPainter
        Implements IDisposable

        ''' <summary>
        ''' Used both to build the thumb overlay and to resolve the channel and thumb corner radii.
        ''' </summary>
        Private ReadOnly _contract As DRAVOLIOResolvedComponentContract
        ''' <summary>
        ''' Registered under the name ScrollbarPainter for the Surface, Hover and Pressed layers;
        ''' Paint checks it for any of those layers on every call before drawing.
        ''' </summary>
        Private ReadOnly _scope As DRAVOLIOContractRenderScope
        Private ReadOnly _metrics As ScrollMetrics
        ''' <summary>
        ''' Mutable so UpdateThemeContext can replace it; the theme is read from it on each Paint,
        ''' so a new context takes effect on the next paint.
        ''' </summary>
        Private _ctx As JalriRexContext
        ''' <summary>
        ''' Set once by Dispose and checked first by Paint and UpdateThemeContext.
        ''' </summary>
        Private _disposed As Boolean
        ''' <summary>
        ''' All three arguments are required; a null throws ArgumentNullException before any field
        ''' is set.
        ''' </summary>
        Friend Sub New(metrics As ScrollMetrics, ctx As JalriRexContext, contract As DRAVOLIOResolvedComponentContract)
            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            _metrics = metrics
            _ctx = ctx
            _contract = contract
            _scope = DRAVOLIOArchitectureRuntime.CreateRenderScope(
            "ScrollbarPainter",
            _contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Hover,
            DRAVOLIORenderLayer.Pressed)
        End Sub
        ''' <summary>
        ''' Ignores null and the context already held. It does not request a repaint itself, so the
        ''' new theme only shows on the next Paint.
        ''' </summary>
        Friend Sub UpdateThemeContext(ctx As JalriRexContext)
            If _disposed Then Return
            If ctx Is Nothing Then Return
            If ReferenceEquals(_ctx, ctx) Then Return
            _ctx = ctx
        End Sub
        ''' <summary>
        ''' Returns without drawing when disposed, when the canvas is null, when the track or thumb
        ''' rect is empty, when the theme or its scroll family is missing, when the thickness is
        ''' zero or less, or when the channel union is empty.
        ''' </summary>
        Friend Sub Paint(canvas As SKCanvas, dpi As Single, geo As ScrollbarLayout.Geometry, state As ScrollbarController.State, isHover As Boolean)
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If geo.TrackRect.IsEmpty OrElse geo.ThumbRect.IsEmpty Then Return
            _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed)
            ' Sanitized once here; every size below that scales by DPI uses this value.
            dpi = PixelSnap.SafeDpi(dpi)
            Dim theme = _ctx.Theme
            If theme Is Nothing Then Return
            Dim families = DRAVOLIOAppThemeContracts.Families(theme)
            Dim scrollTheme = families.Scroll
            If scrollTheme Is Nothing Then Return
            Dim thickness As Single = geo.Thickness
            If thickness <= 0.0F Then Return
            Dim channelTopColor As SKColor = scrollTheme.Channel.Top
            Dim channelBottomColor As SKColor = scrollTheme.Channel.Bottom
            ' Both rim colors share the theme's RGB and differ only in alpha, so the rim gradients
            ' fade to transparent instead of toward another hue.
            Dim channelRimEdgeColor As SKColor = scrollTheme.Channel.RimEdgeRgb.WithAlpha(scrollTheme.Metrics.ChannelRimAlpha)
            Dim channelRimZeroColor As SKColor = scrollTheme.Channel.RimEdgeRgb.WithAlpha(0)
            Dim capTopColor As SKColor = scrollTheme.Cap.Top
            Dim capBottomColor As SKColor = scrollTheme.Cap.Bottom
            Dim thumbTopColor As SKColor = scrollTheme.Thumb.Top
            Dim thumbBottomColor As SKColor = scrollTheme.Thumb.Bottom
            Dim thumbRimColor As SKColor = scrollTheme.Thumb.RimRgb.WithAlpha(scrollTheme.Metrics.ThumbRimAlpha)
            ' Pressed wins over hovered; the overlay from the contract then has its colors
            ' replaced by the theme's interaction colors for that state, keeping the overlay's own
            ' alphas.
            Dim thumbState = ResolveThumbState(state, isHover)
            Dim thumbOverlay = MelneZaResolver.Build(_contract, thumbState, theme, DRAVOLIOVisualInteractionIntent.Normal)
            ApplyThumbInteractionColors(thumbOverlay, DRAVOLIOAppThemeContracts.Foundation(theme).Interaction, thumbState)
            ' The arrows get separate states so only the arrow under the pointer or being pressed
            ' changes its glyph.
            Dim upState = PartState(ScrollbarController.Part.UpArrow, state, isHover)
            Dim downState = PartState(ScrollbarController.Part.DownArrow, state, isHover)
            Dim upRect As SKRect = PixelSnap.SnapRectHalf(geo.UpRect)
            Dim trackRect As SKRect = PixelSnap.SnapRectHalf(geo.TrackRect)
            Dim downRect As SKRect = PixelSnap.SnapRectHalf(geo.DownRect)
            Dim thumbRect As SKRect = PixelSnap.SnapRectHalf(geo.ThumbRect)
            ' The channel is the bounding box of the up arrow, track and down arrow, so a single
            ' rounded outline covers all three.
            Dim channel As SKRect = Union3(upRect, trackRect, downRect)
            If channel.IsEmpty Then Return
            Dim chRadiusVal = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, channel, dpi)
            Dim chRadius As Single = PixelSnap.SafeRadius(chRadiusVal)
            Dim thRadius = DRAVOLIORadiusResolver.ResolveInteractionPx(_contract, thumbRect, dpi)
            Dim thRadiusFinal As Single = PixelSnap.SafeRadius(thRadius)
            ' Example: thickness 10 gives max(1, 0.6) = 1 px; thickness 30 gives 1.8 px.
            Dim thumbOutlineWidth As Single = Math.Max(1.0F, thickness * 0.06F)
            ' Example at DPI 1 with thickness 10: pinch = max(2, 2.6) = 2.6, so the up cap reaches
            ' 2.6 px below the up arrow and the down cap 2.6 px above the down arrow, overlapping
            ' the track ends.
            Dim pinch As Single = System.Math.Max(2.0F * dpi, thickness * 0.26F)
            Dim upBelow As New SKRect(upRect.Left, upRect.Top, upRect.Right, upRect.Bottom + pinch)
            Dim downAbove As New SKRect(downRect.Left, downRect.Top - pinch, downRect.Right, downRect.Bottom)
            upBelow = PixelSnap.SnapRectHalf(upBelow)
            downAbove = PixelSnap.SnapRectHalf(downAbove)
            ' The cap edges set the join heights, but zero depth and span make each join curve
            ' collapse onto the side edge, so the outline is a plain rounded rectangle.
            Using chPath As SKPath = BuildChannelPathWithConcaveJoins(channel, chRadius, upBelow.Bottom, downAbove.Top, 0.0F, 0.0F)

                Using gr As SKShader = SKShader.CreateLinearGradient(New SKPoint(channel.Left, channel.Top), New SKPoint(channel.Left, channel.Bottom), New SKColor() {channelTopColor, channelBottomColor}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)

                    Using p As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Shader = gr}

                        canvas.DrawPath(chPath, p)

                    End Using

                End Using

                ' The rim is drawn after the fill so it darkens the fill's edges; it sets and
                ' restores its own clip.
                DrawFeatheredRim(canvas, channel, chPath, dpi, thickness, channelRimEdgeColor, channelRimZeroColor)

                ' Clipping to the channel path keeps the cap rectangles and arrow glyphs inside
                ' the rounded corners; the restore must come before the thumb is drawn, or the
                ' thumb would be clipped too.
                Dim channelSaveCount As Integer = canvas.Save()

                canvas.ClipPath(chPath, SKClipOperation.Intersect, True)

                DrawArcCapConcave(canvas, upBelow, True, dpi, thickness, capTopColor, capBottomColor)

                DrawArcCapConcave(canvas, downAbove, False, dpi, thickness, capTopColor, capBottomColor)

                ' The arrow ink reuses the thumb rim RGB, but the fixed alpha 185 replaces the
                ' theme's ThumbRimAlpha.
                Dim baseInk As SKColor = thumbRimColor.WithAlpha(185)

                DrawArrowGlyph(canvas, upRect, True, dpi, upState, baseInk)

                DrawArrowGlyph(canvas, downRect, False, dpi, downState, baseInk)

                canvas.RestoreToCount(channelSaveCount)

            End Using

            ' Drawn after the channel clip is restored, so the thumb sits on top of the caps and
            ' is not cut by the channel outline.
            Using tGr As SKShader = SKShader.CreateLinearGradient(New SKPoint(thumbRect.Left, thumbRect.Top), New SKPoint(thumbRect.Left, thumbRect.Bottom), New SKColor() {thumbTopColor, thumbBottomColor}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)

                Using p As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = tGr
                }

                    canvas.DrawRoundRect(thumbRect, thRadiusFinal, thRadiusFinal, p)

                End Using

            End Using

            ' The overlay is skipped when neither fill nor ring is enabled. It receives the
            ' outline width twice, divided by DPI and in pixels.
            If thumbOverlay.FillEnabled OrElse thumbOverlay.RingEnabled Then
                DRAVOLIOSurfaceInteractionRing.DrawOverlay(
                    canvas,
                    thumbRect,
                    thRadiusFinal,
                    thumbOverlay,
                    dpi,
                    -1.0F,
                    -1.0F,
                    thumbOutlineWidth / dpi,
                    thumbOutlineWidth
                )
            End If

            ' The outline is drawn last so it stays visible over the overlay fill.
            Using pTh As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .Color = thumbRimColor, .StrokeWidth = thumbOutlineWidth}

                canvas.DrawRoundRect(thumbRect, thRadiusFinal, thRadiusFinal, pTh)

            End Using

        End Sub
        ''' <summary>
        ''' Dragging or a press on the thumb yields Pressed even without hover; Hovered needs both
        ''' the control-level hover flag and the thumb as the hover part.
        ''' </summary>
        Private Shared Function ResolveThumbState(s As ScrollbarController.State, isHover As Boolean) As MelneZaState
            If s.Dragging OrElse s.DownPart = ScrollbarController.Part.Thumb Then Return MelneZaState.Pressed
            If isHover AndAlso s.HoverPart = ScrollbarController.Part.Thumb Then Return MelneZaState.Hovered
            Return MelneZaState.None
        End Function
        ''' <summary>
        ''' The press check comes before the hover flag, so an arrow held down stays Pressed after
        ''' the pointer leaves the control.
        ''' </summary>
        Private Shared Function PartState(
            part As ScrollbarController.Part,
            s As ScrollbarController.State,
            isHover As Boolean
        ) As MelneZaState
            If s.DownPart = part Then Return MelneZaState.Pressed
            If Not isHover Then Return MelneZaState.None
            If s.HoverPart = part Then Return MelneZaState.Hovered
            Return MelneZaState.None
        End Function
        ''' <summary>
        ''' Draws a filled triangle centered in the arrow rect, inset by a padding. Example for a 16
        ''' px square at DPI 1: pad = max(2.4, 4.16) = 4.16, leaving 7.68 px; the half-width 0.58 ×
        ''' 7.68 ≈ 4.45 makes the base slightly wider than the inset box.
        ''' </summary>
        Private Shared Sub DrawArrowGlyph(
            canvas As SKCanvas,
            r As SKRect,
            isUp As Boolean,
            dpi As Single,
            st As MelneZaState,
            baseInk As SKColor)
            If canvas Is Nothing OrElse r.IsEmpty Then Return
            Dim pad As Single = Math.Max(2.4F * dpi, r.Width * 0.26F)
            Dim rr As SKRect = r
            rr.Inflate(-pad, -pad)
            If rr.IsEmpty Then Return
            Dim cx As Single = PixelSnap.SnapHalf(rr.MidX)
            Dim cy As Single = PixelSnap.SnapHalf(rr.MidY)
            Dim hw As Single = rr.Width * 0.58F
            Dim hh As Single = rr.Height * 0.42F
            Dim ink As SKColor = baseInk
            ' Hover lightens the ink 18% toward white; pressed darkens it 8% and moves the glyph
            ' down at least 0.8 px, whichever arrow it is.
            If st = MelneZaState.Hovered Then
                ink = ColorMath.Mix(ink, SKColors.White, 0.18F).WithAlpha(235)
            ElseIf st = MelneZaState.Pressed Then
                ink = ColorMath.Mix(ink, SKColors.Black, 0.08F).WithAlpha(245)
                cy += Math.Max(0.6F * dpi, 0.8F)
            End If
            ' The translucent dark stroke is drawn first and the fill second, so the fill covers
            ' the inner half of the stroke and only a soft outer edge remains.
            Dim soft As SKColor = ColorMath.Mix(ink, SKColors.Black, 0.35F).WithAlpha(50)
            Dim strokeW As Single = Math.Max(1.0F, 1.25F * dpi)
            Using path As New SKPath()
                If isUp Then
                    path.MoveTo(cx, cy - hh)
                    path.LineTo(cx - hw, cy + hh)
                    path.LineTo(cx + hw, cy + hh)
                Else
                    path.MoveTo(cx, cy + hh)
                    path.LineTo(cx - hw, cy - hh)
                    path.LineTo(cx + hw, cy - hh)
                End If
                path.Close()
                Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeW,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round,
                .Color = soft
            }

                    canvas.DrawPath(path, p)

                End Using

                Using p As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ink
            }

                    canvas.DrawPath(path, p)

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Paints four inset bands, one along each channel side, each fading from the edge color at
        ''' the outside to transparent toward the middle. The channel path clips them so they follow
        ''' the rounded corners. Example at DPI 1, thickness 10: rim = max(1.5, 1.2) = 1.5 px, inset
        ''' = max(0.75, 0.5) = 0.75 px.
        ''' </summary>
        Private Shared Sub DrawFeatheredRim(canvas As SKCanvas, channel As SKRect, chPath As SKPath, dpi As Single, thickness As Single, edge As SKColor, zero As SKColor)
            Dim rim As Single = Math.Max(1.5F * dpi, thickness * 0.12F)
            Dim inset As Single = Math.Max(0.75F * dpi, thickness * 0.05F)
            Dim s As Integer = canvas.Save()
            canvas.ClipPath(chPath, SKClipOperation.Intersect, True)

            Dim lBand As New SKRect(channel.Left + inset, channel.Top + inset, channel.Left + inset + rim, channel.Bottom - inset)

            Using p As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}

                Using gr As SKShader = SKShader.CreateLinearGradient(New SKPoint(lBand.Left, lBand.Top), New SKPoint(lBand.Right, lBand.Top), New SKColor() {edge, zero}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)

                    p.Shader = gr
                    canvas.DrawRect(lBand, p)

                End Using

            End Using

            Dim rBand As New SKRect(channel.Right - inset - rim, channel.Top + inset, channel.Right - inset, channel.Bottom - inset)

            Using p As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}

                Using gr As SKShader = SKShader.CreateLinearGradient(New SKPoint(rBand.Left, rBand.Top), New SKPoint(rBand.Right, rBand.Top), New SKColor() {zero, edge}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)

                    p.Shader = gr
                    canvas.DrawRect(rBand, p)

                End Using

            End Using

            Dim tBand As New SKRect(channel.Left + inset, channel.Top + inset, channel.Right - inset, channel.Top + inset + rim)

            Using p As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}

                Using gr As SKShader = SKShader.CreateLinearGradient(New SKPoint(tBand.Left, tBand.Top), New SKPoint(tBand.Left, tBand.Bottom), New SKColor() {edge, zero}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)

                    p.Shader = gr
                    canvas.DrawRect(tBand, p)

                End Using

            End Using

            Dim bBand As New SKRect(channel.Left + inset, channel.Bottom - inset - rim, channel.Right - inset, channel.Bottom - inset)

            Using p As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}

                Using gr As SKShader = SKShader.CreateLinearGradient(New SKPoint(bBand.Left, bBand.Top), New SKPoint(bBand.Left, bBand.Bottom), New SKColor() {zero, edge}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)

                    p.Shader = gr
                    canvas.DrawRect(bBand, p)

                End Using

            End Using

            canvas.RestoreToCount(s)

        End Sub

        ''' <summary>
        ''' Fills the cap rect except for a concave curve on its inner edge: the top cap's bottom
        ''' edge and the bottom cap's top edge bow toward the cap by half the drop at the center.
        ''' Example: a cap 12.6 px tall with thickness 10 gives drop = min(7.3, 5) = 5, so the curve
        ''' reaches 2.5 px in.
        ''' </summary>
        Private Shared Sub DrawArcCapConcave(canvas As SKCanvas, capRect As SKRect, isTop As Boolean, dpi As Single, thickness As Single, topColor As SKColor, bottomColor As SKColor)
            If capRect.IsEmpty Then Return
            Dim drop As Single = Math.Min(capRect.Height * 0.58F, thickness * 0.5F)
            ' The 2 × DPI floor keeps the curve visible on very thin scrollbars.
            drop = Math.Max(drop, 2.0F * dpi)
            Dim cx As Single = (capRect.Left + capRect.Right) * 0.5F
            Using p As New SKPath()
                If isTop Then
                    p.MoveTo(capRect.Left, capRect.Top)
                    p.LineTo(capRect.Right, capRect.Top)

                    p.LineTo(capRect.Right, capRect.Bottom)

                    p.QuadTo(cx, capRect.Bottom - drop, capRect.Left, capRect.Bottom)

                Else
                    p.MoveTo(capRect.Left, capRect.Bottom)
                    p.LineTo(capRect.Right, capRect.Bottom)

                    p.LineTo(capRect.Right, capRect.Top)

                    p.QuadTo(cx, capRect.Top + drop, capRect.Left, capRect.Top)

                End If
                p.Close()

                Using pp As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}

                    Using gr As SKShader = SKShader.CreateLinearGradient(New SKPoint(capRect.Left, capRect.Top), New SKPoint(capRect.Left, capRect.Bottom), New SKColor() {topColor, bottomColor}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)

                        pp.Shader = gr
                        canvas.DrawPath(p, pp)

                    End Using

                End Using

            End Using

        End Sub
        ''' <summary>
        ''' Builds a clockwise rounded rectangle whose corners are quadratic curves with the control
        ''' point at the corner. Each side gets an optional inward notch at the two join heights,
        ''' pinchDepth deep and 2 × pinchSpan tall.
        ''' </summary>
        Private Shared Function BuildChannelPathWithConcaveJoins(channel As SKRect, radius As Single, yJoinTop As Single, yJoinBot As Single, pinchDepth As Single, pinchSpan As Single) As SKPath
            Dim l As Single = channel.Left
            Dim r As Single = channel.Right
            Dim t As Single = channel.Top
            Dim b As Single = channel.Bottom
            ' The radius is at least 1, and both join heights are clamped into the straight part
            ' of the sides; if the channel is shorter than two radii, Max wins and both joins land
            ' at t + rad.
            Dim rad As Single = Math.Max(1.0F, radius)
            yJoinTop = Math.Max(t + rad, Math.Min(b - rad, yJoinTop))
            yJoinBot = Math.Max(t + rad, Math.Min(b - rad, yJoinBot))
            Dim p As New SKPath()
            p.MoveTo(l + rad, t)
            p.LineTo(r - rad, t)
            p.QuadTo(r, t, r, t + rad)
            p.LineTo(r, yJoinTop - pinchSpan)
            p.QuadTo(r, yJoinTop, r - pinchDepth, yJoinTop)
            p.QuadTo(r, yJoinTop, r, yJoinTop + pinchSpan)

            p.LineTo(r, yJoinBot - pinchSpan)
            p.QuadTo(r, yJoinBot, r - pinchDepth, yJoinBot)
            p.QuadTo(r, yJoinBot, r, yJoinBot + pinchSpan)

            p.LineTo(r, b - rad)
            p.QuadTo(r, b, r - rad, b)

            p.LineTo(l + rad, b)

            p.QuadTo(l, b, l, b - rad)

            p.LineTo(l, yJoinBot + pinchSpan)
            p.QuadTo(l, yJoinBot, l + pinchDepth, yJoinBot)
            p.QuadTo(l, yJoinBot, l, yJoinBot - pinchSpan)

            p.LineTo(l, yJoinTop + pinchSpan)
            p.QuadTo(l, yJoinTop, l + pinchDepth, yJoinTop)
            p.QuadTo(l, yJoinTop, l, yJoinTop - pinchSpan)

            p.LineTo(l, t + rad)
            p.QuadTo(l, t, l + rad, t)

            p.Close()
            Return p

        End Function

        ''' <summary>
        ''' Returns the bounding box of the three rects, or an empty rect when it has no width or
        ''' height; the caller's IsEmpty check depends on this.
        ''' </summary>
        Private Shared Function Union3(a As SKRect, b As SKRect, c As SKRect) As SKRect
            Dim l As Single = Math.Min(a.Left, Math.Min(b.Left, c.Left))
            Dim t As Single = Math.Min(a.Top, Math.Min(b.Top, c.Top))
            Dim r As Single = Math.Max(a.Right, Math.Max(b.Right, c.Right))
            Dim bt As Single = Math.Max(a.Bottom, Math.Max(b.Bottom, c.Bottom))
            If r <= l OrElse bt <= t Then
                Return SKRect.Empty
            End If
            Return PixelSnap.SnapRectHalf(New SKRect(l, t, r, bt))
        End Function

        ''' <summary>
        ''' Only sets the flag, which makes Paint and UpdateThemeContext return immediately from
        ''' then on.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub

        ''' <summary>
        ''' Passed ByRef so the caller's overlay variable gets the new colors. A channel is
        ''' recolored only when both the overlay and the theme state enable it, and the theme
        ''' supplies the RGB while the overlay keeps its alpha.
        ''' </summary>
        Private Shared Sub ApplyThumbInteractionColors(
    ByRef overlay As DRAVOLIOVisualInteractionOverlaySpec,
    interactionTheme As IMelneZaTheme,
    state As MelneZaState)

            If interactionTheme Is Nothing Then
                Return
            End If

            Dim ix = ResolveScrollMelneZaThemeState(interactionTheme, state)

            If overlay.FillEnabled Then
                If ix.Fill.Enabled Then
                    overlay.Fill = ix.Fill.Color.WithAlpha(overlay.Fill.Alpha)
                End If
            End If

            If overlay.RingEnabled Then
                If ix.Ring.Enabled Then
                    overlay.Ring = ix.Ring.Color.WithAlpha(overlay.Ring.Alpha)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Maps an interaction state to the theme's matching entry; a null theme or any other state
        ''' gives MelneZaThemeState.None.
        ''' </summary>
        Private Shared Function ResolveScrollMelneZaThemeState(
    interactionTheme As IMelneZaTheme,
    state As MelneZaState) As MelneZaThemeState

            If interactionTheme Is Nothing Then
                Return MelneZaThemeState.None
            End If

            Select Case state

                Case MelneZaState.Hovered
                    Return interactionTheme.Hover

                Case MelneZaState.Pressed
                    Return interactionTheme.Pressed

                Case MelneZaState.Selected
                    Return interactionTheme.Selected

                Case MelneZaState.Focused
                    Return interactionTheme.Focused

                Case Else
                    Return MelneZaThemeState.None

            End Select

        End Function

    End Class

End Namespace
