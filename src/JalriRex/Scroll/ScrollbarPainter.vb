Imports SkiaSharp
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Values
Imports JalriRex.Architecture
Namespace JalriRex.Scroll

    ''' <summary>
    ''' Draw order matters. The channel fill comes first, then the rim, then caps and arrows clipped
    ''' to the channel, then the thumb fill, overlay and border on top.
    ''' </summary>
    Friend NotInheritable Class ScrollbarPainter
        Implements IDisposable

        Private ReadOnly _contract As DRAVOLIOResolvedComponentContract
        Private ReadOnly _scope As DRAVOLIOContractRenderScope

        ''' <summary>
        ''' Reference to the scroll metrics. The painter does not keep its own thickness.
        ''' </summary>
        Private ReadOnly _metrics As ScrollMetrics

        ''' <summary>
        ''' Theme context used to resolve colors.
        ''' Note: the painter only reads it and does not modify it after construction.
        ''' </summary>
        Private _ctx As ThemeContext
        ''' <summary>
        ''' Dispose only sets this flag. After that, Paint and UpdateThemeContext return without
        ''' doing anything.
        ''' </summary>
        Private _disposed As Boolean

        Public Sub New(metrics As ScrollMetrics, ctx As ThemeContext, contract As DRAVOLIOResolvedComponentContract)
            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            If ctx Is Nothing Then Throw New ArgumentNullException(NameOf(ctx))
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            _metrics = metrics
            _ctx = ctx
            _contract = contract
            ' Declares the Surface, Hover and Pressed layers. Paint checks that at least one of
            ' them is present before drawing.
            _scope = DRAVOLIOArchitectureRuntime.CreateRenderScope(
                NameOf(ScrollbarPainter),
                _contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed)
        End Sub

        ''' <summary>
        ''' Updates the internal theme reference (optional).
        ''' </summary>
        Friend Sub UpdateThemeContext(ctx As ThemeContext)
            If _disposed Then Return
            If ctx Is Nothing Then Return
            ' Passing the same instance again is ignored.
            If Object.ReferenceEquals(_ctx, ctx) Then Return
            _ctx = ctx
        End Sub

        ''' <summary>
        ''' Renders the scrollbar geometry on the provided canvas using the active theme.
        ''' </summary>
        Public Sub Paint(
        canvas As SKCanvas,
        dpi As Single,
        geo As ScrollbarLayout.Geometry,
        state As ScrollbarController.State,
        isHover As Boolean)

            If _disposed Then Return
            If canvas Is Nothing Then Return
            ' An empty track or thumb is how ScrollbarLayout signals a hidden bar.
            If geo.TrackRect.IsEmpty OrElse geo.ThumbRect.IsEmpty Then Return
            _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed)

            dpi = PixelSnap.SafeDpi(dpi)

            ' Resolve the active theme.
            Dim theme As IAppTheme = _ctx.Theme
            ' A theme with no scroll section draws nothing instead of failing.
            If theme Is Nothing Then Return
            Dim sc As JalriRex.Scroll.Theming.IScrollTheme = theme.Scroll
            If sc Is Nothing Then Return

            ' Final thickness comes from the geometry layer.
            Dim thickness As Single = geo.Thickness
            If thickness <= 0 Then Return

            ' ===========================================================
            ' Unified theme colors (ScrollTheme)
            Dim railTop = sc.Channel.Top
            Dim railBot = sc.Channel.Bottom
            Dim rim = sc.Channel.RimEdgeRgb.WithAlpha(sc.Metrics.ChannelRimAlpha)
            ' Same RGB as the rim with zero alpha, so the rim gradient only changes opacity across
            ' its band.
            Dim rimHide = sc.Channel.RimEdgeRgb.WithAlpha(0)

            Dim capTop = sc.Cap.Top
            Dim capBot = sc.Cap.Bottom

            Dim thumbTop = sc.Thumb.Top
            Dim thumbBot = sc.Thumb.Bottom
            Dim thumbBorder = sc.Thumb.RimRgb.WithAlpha(sc.Metrics.ThumbRimAlpha)

            Dim thumbInteractionState As MelneZaState = ResolveThumbState(state, isHover)
            Dim thumbInteractionOverlay = MelneZaResolver.Build(
                _contract,
                thumbInteractionState,
                theme,
                InteractionIntent.Normal)
            ' Takes the overlay by reference. Theme colours replace its RGB, but the alpha chosen
            ' by the resolver is kept.
            ApplyThumbInteractionColors(thumbInteractionOverlay, theme.Interaction, thumbInteractionState)

            Dim upInteractionState As MelneZaState = PartState(ScrollbarController.Part.UpArrow, state, isHover)
            Dim downInteractionState As MelneZaState = PartState(ScrollbarController.Part.DownArrow, state, isHover)

            Dim snappedUp = PixelSnap.SnapRectHalf(geo.UpRect)
            Dim snappedTrack = PixelSnap.SnapRectHalf(geo.TrackRect)
            Dim snappedDown = PixelSnap.SnapRectHalf(geo.DownRect)
            Dim snappedThumb = PixelSnap.SnapRectHalf(geo.ThumbRect)
            ' The channel silhouette covers up, track and down together. If the union is empty,
            ' painting stops before anything is drawn.
            Dim railUnion = Union3(snappedUp, snappedTrack, snappedDown)
            If railUnion.IsEmpty Then Return

            Dim railR = PixelSnap.SafeRadius(
                JalriRex.Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, railUnion, dpi))
            Dim thumbR = PixelSnap.SafeRadius(
                JalriRex.Architecture.DRAVOLIORadiusResolver.ResolveInteractionPx(_contract, snappedThumb, dpi))


            ' Tunable pinch geometry (scales with thickness and DPI)
            Dim pinchDepth = Math.Max(1.0F, thickness * 0.06F)   ' inward depth at join
            ' Example: at dpi 1 with thickness 10, pinchDepth is 1 and pinchSpan is 2.6. At dpi 2
            ' with thickness 20, they are 1.2 and 5.2.
            Dim pinchSpan = Math.Max(2 * dpi, thickness * 0.26F) ' how far the join point moves along each end

            ' Each cap reaches pinchSpan into the track, so the cap fill overlaps the join with
            ' the channel.
            Dim capRectTop = New SKRect(snappedUp.Left, snappedUp.Top, snappedUp.Right, snappedUp.Bottom + pinchSpan)
            Dim capRectBot = New SKRect(snappedDown.Left, snappedDown.Top - pinchSpan, snappedDown.Right, snappedDown.Bottom)
            capRectTop = PixelSnap.SnapRectHalf(capRectTop)
            capRectBot = PixelSnap.SnapRectHalf(capRectBot)

            ' (2) Build the channel path (joins at the caps, drawn without pinch)
            Using chPath As SKPath = BuildChannelPathWithConcaveJoins(
                    railUnion, railR,
                    capRectTop.Bottom,
                    capRectBot.Top,
                    0.0F, 0.0F)

                ' Channel fill (vertical gradient)
                Using chShader As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(railUnion.Left, railUnion.Top),
                        New SKPoint(railUnion.Left, railUnion.Bottom),
                        New SKColor() {railTop, railBot},
                        New Single() {0.0F, 1.0F},
                        SKShaderTileMode.Clamp)

                    Using chFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Shader = chShader}
                        ' Draw the channel body
                        canvas.DrawPath(chPath, chFill)
                    End Using

                End Using

                ' (3) Feathered rim (edge color fading to zero alpha), clipped to channel
                DrawFeatheredRim(canvas, railUnion, chPath, dpi, thickness, rim, rimHide)

                ' Merge caps into channel silhouette and keep caps clipped to the channel.
                Dim stateSnap = canvas.Save()
                ' Caps and arrows are clipped with antialiasing to the channel. RestoreToCount
                ' must run before the thumb is drawn, or the thumb would be clipped too.
                canvas.ClipPath(chPath, SKClipOperation.Intersect, True)

                DrawArcCapConcave(canvas, capRectTop, True, dpi, thickness, capTop, capBot)
                DrawArcCapConcave(canvas, capRectBot, False, dpi, thickness, capTop, capBot)

                ' Arrow colour comes from the thumb border RGB with a fixed alpha of 185,
                ' replacing the theme's thumb rim alpha.
                Dim arrowInk As SKColor = thumbBorder.WithAlpha(185)
                DrawArrowGlyph(canvas, snappedUp, True, dpi, upInteractionState, arrowInk)
                DrawArrowGlyph(canvas, snappedDown, False, dpi, downInteractionState, arrowInk)
                canvas.RestoreToCount(stateSnap)

            End Using
            ' ===========================================================

            ' ===== Thumb (vertical gradient + theme border) =====
            Using thumbShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(snappedThumb.Left, snappedThumb.Top),
                    New SKPoint(snappedThumb.Left, snappedThumb.Bottom),
                    New SKColor() {thumbTop, thumbBot},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)

                Using thumbFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Shader = thumbShader}
                    canvas.DrawRoundRect(snappedThumb, thumbR, thumbR, thumbFill)
                End Using
            End Using

            ' The overlay is drawn only when the resolver enabled its fill or its ring.
            If thumbInteractionOverlay.FillEnabled OrElse thumbInteractionOverlay.RingEnabled Then
                SurfaceRing.DrawOverlay(canvas, snappedThumb, thumbR, thumbInteractionOverlay, dpi, -1.0F, -1.0F, pinchDepth / dpi, pinchDepth)
            End If

            ' The border width reuses pinchDepth, which is at least 1 px. Skia centres strokes on
            ' the shape, so half the width falls outside snappedThumb.
            Using thumbStroke As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .Color = thumbBorder,
                .StrokeWidth = pinchDepth
            }
                canvas.DrawRoundRect(snappedThumb, thumbR, thumbR, thumbStroke)
            End Using
            ' ===========================================================

        End Sub

        Private Shared Function ResolveThumbState(
            s As ScrollbarController.State,
            isHover As Boolean) As MelneZaState

            ' Pressed wins over hover. Dragging keeps the thumb pressed even when the pointer has
            ' left it.
            If s.Dragging OrElse s.DownPart = ScrollbarController.Part.Thumb Then Return MelneZaState.Pressed
            If isHover AndAlso s.HoverPart = ScrollbarController.Part.Thumb Then Return MelneZaState.Hovered
            Return MelneZaState.None
        End Function

        Private Shared Function PartState(
            part As ScrollbarController.Part,
            s As ScrollbarController.State,
            isHover As Boolean) As MelneZaState

            ' An arrow shows as pressed whatever isHover says. Hover only shows while isHover is
            ' true.
            If s.DownPart = part Then Return MelneZaState.Pressed
            If Not isHover Then Return MelneZaState.None
            If s.HoverPart = part Then Return MelneZaState.Hovered
            Return MelneZaState.None
        End Function

        Private Shared Sub DrawArrowGlyph(
            canvas As SKCanvas,
            r As SKRect,
            isUp As Boolean,
            dpi As Single,
            st As MelneZaState,
            baseInk As SKColor)

            If canvas Is Nothing OrElse r.IsEmpty Then Return

            ' Example: a 10 px wide arrow at dpi 1 has an inset of 2.6, leaving rr 4.8 wide. The
            ' triangle base is 1.16 times rr's width, so it spreads past rr sideways.
            Dim inset = Math.Max(2.4F * dpi, r.Width * 0.26F)
            Dim rr = r
            rr.Inflate(-inset, -inset)
            ' Rects too small to survive the inset draw no glyph.
            If rr.IsEmpty Then Return

            Dim cx = PixelSnap.SnapHalf(rr.MidX)
            Dim cy = PixelSnap.SnapHalf(rr.MidY)
            Dim hw = rr.Width * 0.58F
            Dim hh = rr.Height * 0.42F

            Dim col = baseInk
            If st = MelneZaState.Hovered Then
                col = ColorMath.Mix(col, SKColors.White, 0.18F).WithAlpha(235)
            ElseIf st = MelneZaState.Pressed Then
                col = ColorMath.Mix(col, SKColors.Black, 0.08F).WithAlpha(245)
                ' While pressed, the glyph shifts down by at least 0.8 px.
                cy += Math.Max(0.6F * dpi, 0.8F)
            End If

            Dim halo = ColorMath.Mix(col, SKColors.Black, 0.35F).WithAlpha(50)
            Dim strokeW = Math.Max(1.0F, 1.25F * dpi)

            Using p As New SKPath()
                If isUp Then
                    p.MoveTo(cx, cy - hh)
                    p.LineTo(cx - hw, cy + hh)
                    p.LineTo(cx + hw, cy + hh)
                Else
                    p.MoveTo(cx, cy + hh)
                    p.LineTo(cx - hw, cy - hh)
                    p.LineTo(cx + hw, cy - hh)
                End If
                p.Close()

                Using halo0 As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = strokeW,
                    .StrokeJoin = SKStrokeJoin.Round,
                    .StrokeCap = SKStrokeCap.Round,
                    .Color = halo
                }
                    ' The halo is stroked before the fill. The fill then covers the inner half of
                    ' the stroke, leaving only the outer half as a soft outline.
                    canvas.DrawPath(p, halo0)
                End Using

                Using fill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = col
                }
                    canvas.DrawPath(p, fill)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Draws a subtle inner feather on the channel rim inside the channel silhouette.
        ''' </summary>
        Private Shared Sub DrawFeatheredRim(
            canvas As SKCanvas,
            channel As SKRect,
            chPath As SKPath,
            dpi As Single,
            thickness As Single,
            edge As SKColor,
            zero As SKColor)

            ' Example: thickness 10 at dpi 1 gives a band of 1.5 and an inset of 0.75.
            Dim band = Math.Max(1.5F * dpi, thickness * 0.12F) ' ~1.5px at 100% zoom, DPI-safe
            Dim inset = Math.Max(0.75F * dpi, thickness * 0.05F) ' inset from the channel edge
            ' Save and RestoreToCount must stay paired so the rim clip does not leak into the
            ' drawing that follows.
            Dim ss = canvas.Save()

            ' Clip so we never bleed outside the channel silhouette
            canvas.ClipPath(chPath, SKClipOperation.Intersect, True)

            ' Left → to right (rim along the left edge)
            Dim rLeft As New SKRect(channel.Left + inset, channel.Top + inset, channel.Left + inset + band, channel.Bottom - inset)
            Using pL As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}

                Using sL As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(rLeft.Left, rLeft.Top), New SKPoint(rLeft.Right, rLeft.Top),
                        New SKColor() {edge, zero}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)
                    pL.Shader = sL
                    canvas.DrawRect(rLeft, pL)
                End Using
            End Using

            ' Right → to left (rim along the right edge)
            Dim rRight As New SKRect(channel.Right - inset - band, channel.Top + inset, channel.Right - inset, channel.Bottom - inset)
            Using pR As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}

                Using sR As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(rRight.Left, rRight.Top), New SKPoint(rRight.Right, rRight.Top),
                        New SKColor() {zero, edge}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)
                    pR.Shader = sR
                    canvas.DrawRect(rRight, pR)
                End Using
            End Using

            ' Top ↓ (rim along the top edge)
            Dim rTop As New SKRect(channel.Left + inset, channel.Top + inset, channel.Right - inset, channel.Top + inset + band)
            Using pT As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}

                Using sT As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(rTop.Left, rTop.Top), New SKPoint(rTop.Left, rTop.Bottom),
                        New SKColor() {edge, zero}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)
                    pT.Shader = sT
                    canvas.DrawRect(rTop, pT)
                End Using
            End Using

            ' Bottom ↑ (rim along the bottom edge)
            Dim rBottom As New SKRect(channel.Left + inset, channel.Bottom - inset - band, channel.Right - inset, channel.Bottom - inset)
            Using pB As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}

                Using sB As SKShader = SKShader.CreateLinearGradient(
                        New SKPoint(rBottom.Left, rBottom.Top), New SKPoint(rBottom.Left, rBottom.Bottom),
                        New SKColor() {zero, edge}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)
                    pB.Shader = sB
                    canvas.DrawRect(rBottom, pB)
                End Using
            End Using

            canvas.RestoreToCount(ss)

        End Sub

        ''' <summary>
        ''' Draws a cap that starts FLAT at the rail’s outer edge and “dips” concave toward the opposite side,
        ''' so the combined up/track/down silhouette reads as a continuous channel.
        ''' All colors are provided by the theme and passed in.
        ''' </summary>
        Private Shared Sub DrawArcCapConcave(
            canvas As SKCanvas,
            capRect As SKRect,
            isTop As Boolean,
            dpi As Single,
            thickness As Single,
            topA As SKColor,
            botB As SKColor)

            If capRect.IsEmpty Then Return

            ' How deep the concave “dip” is toward the track
            Dim dip = Math.Min(capRect.Height * 0.58F, thickness * 0.5F)
            ' The 2*dpi floor can exceed 58% of a very short cap.
            dip = Math.Max(dip, 2.0F * dpi)

            Dim midX = (capRect.Left + capRect.Right) * 0.5F

            Using p As New SKPath()
                If isTop Then
                    ' Path: top edge left to right, down the right side,
                    '       then curve as QuadTo(control=(midX, Bottom - dip), end=(Left, Bottom)) and close.
                    p.MoveTo(capRect.Left, capRect.Top) ' Top Left
                    p.LineTo(capRect.Right, capRect.Top) ' -> Top right
                    p.LineTo(capRect.Right, capRect.Bottom) ' -> down along the right (flat side)

                    ' Add a slight curve dip into the track
                    p.QuadTo(midX, capRect.Bottom - dip, capRect.Left, capRect.Bottom)
                Else
                    ' Mirror for bottom cap: flat along the bottom, arc back to LEFT TOP to close
                    p.MoveTo(capRect.Left, capRect.Bottom) ' start left bottom
                    p.LineTo(capRect.Right, capRect.Bottom) ' over to RIGHT BOTTOM (flat contact)
                    p.LineTo(capRect.Right, capRect.Top)    ' up along RIGHT (flat side)
                    p.QuadTo(midX, capRect.Top + dip, capRect.Left, capRect.Top) ' arc back to LEFT TOP
                End If
                p.Close()

                ' Vertical gradient matching the channel’s body gradient
                Using f As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}

                    ' The gradient runs across each cap's own rect, so both caps go from topA to
                    ' botB independently of the channel gradient.
                    Using s As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(capRect.Left, capRect.Top),
                            New SKPoint(capRect.Left, capRect.Bottom),
                            New SKColor() {topA, botB},
                            New Single() {0.0F, 1.0F},
                            SKShaderTileMode.Clamp)
                        f.Shader = s
                        canvas.DrawPath(p, f)
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Builds a ribbon path for the channel where the LEFT/RIGHT sides step IN and apex at the cap joins
        ''' </summary>
        Private Shared Function BuildChannelPathWithConcaveJoins(
            channel As SKRect,
            radius As Single,
            yJoinTop As Single,
            yJoinBot As Single,
            pinchDepth As Single,
            pinchSpan As Single) As SKPath

            Dim left = channel.Left,
                right = channel.Right,
                top = channel.Top,
                bottom = channel.Bottom

            ' The radius is at least 1. The corners are quadratic curves with the control point at
            ' the corner, not circular arcs.
            Dim r As Single = Math.Max(1.0F, radius)
            ' Joins are clamped to lie between top+r and bottom-r, so they never fall inside a
            ' rounded corner.
            yJoinTop = Math.Max(top + r, Math.Min(bottom - r, yJoinTop))
            yJoinBot = Math.Max(top + r, Math.Min(bottom - r, yJoinBot))

            Dim xp As Single = pinchDepth
            Dim ys As Single = pinchSpan

            ' The outline runs clockwise: top edge left to right, down the right side, bottom edge
            ' right to left, then up the left side.
            Dim p As New SKPath()
            p.MoveTo(left + r, top)
            p.LineTo(right - r, top)
            p.QuadTo(right, top, right, top + r)

            ' RIGHT inward pinch at top join
            p.LineTo(right, yJoinTop - ys)            ' ease into the join
            ' When xp and ys are 0, each pinch collapses to the join point on a straight side.
            p.QuadTo(right, yJoinTop, right - xp, yJoinTop)
            p.QuadTo(right, yJoinTop, right, yJoinTop + ys)     ' ease out

            ' RIGHT through middle to bottom join
            p.LineTo(right, yJoinBot - ys)            ' ease into the join
            p.QuadTo(right, yJoinBot, right - xp, yJoinBot)
            p.QuadTo(right, yJoinBot, right, yJoinBot + ys)     ' ease out

            ' bottom-right corner
            p.LineTo(right, bottom - r)
            p.QuadTo(right, bottom, right - r, bottom)

            ' bottom edge to bottom-left
            p.LineTo(left + r, bottom)
            p.QuadTo(left, bottom, left, bottom - r)

            ' LEFT inward pinch at bottom join
            p.LineTo(left, yJoinBot + ys)            ' ease into the join
            p.QuadTo(left, yJoinBot, left + xp, yJoinBot)
            p.QuadTo(left, yJoinBot, left, yJoinBot - ys)       ' ease out

            ' LEFT through middle to top join
            p.LineTo(left, yJoinTop + ys)            ' ease into the join
            p.QuadTo(left, yJoinTop, left + xp, yJoinTop)
            p.QuadTo(left, yJoinTop, left, yJoinTop - ys)       ' ease out

            ' up left edge and close top-left corner
            p.LineTo(left, top + r)
            p.QuadTo(left, top, left + r, top)
            p.Close()

            Return p
        End Function

        Private Shared Function Union3(a As SKRect, b As SKRect, c As SKRect) As SKRect
            ' Inputs are not checked for emptiness. An empty rect still contributes its
            ' coordinates to the union.
            Dim l As Single = Math.Min(a.Left, Math.Min(b.Left, c.Left))
            Dim t As Single = Math.Min(a.Top, Math.Min(b.Top, c.Top))
            Dim r As Single = Math.Max(a.Right, Math.Max(b.Right, c.Right))
            Dim btm As Single = Math.Max(a.Bottom, Math.Max(b.Bottom, c.Bottom))
            ' A degenerate union returns Empty and is not snapped.
            If r <= l OrElse btm <= t Then Return SKRect.Empty
            Return PixelSnap.SnapRectHalf(New SKRect(l, t, r, btm))
        End Function

        Private Shared Sub ApplyThumbInteractionColors(
            ByRef overlay As InteractionOverlaySpec,
            interactionTheme As IInteractionTheme,
            state As MelneZaState)

            If interactionTheme Is Nothing Then Return

            Dim paint = ResolveScrollMelneZaThemeState(interactionTheme, state)
            ' Theme colour applies only where both the overlay and the theme state enable that
            ' part.
            If overlay.FillEnabled AndAlso paint.Fill.Enabled Then
                overlay.Fill = paint.Fill.Color.WithAlpha(overlay.Fill.Alpha)
            End If
            If overlay.RingEnabled AndAlso paint.Ring.Enabled Then
                overlay.Ring = paint.Ring.Color.WithAlpha(overlay.Ring.Alpha)
            End If
        End Sub

        Private Shared Function ResolveScrollMelneZaThemeState(
            interactionTheme As IInteractionTheme,
            state As MelneZaState) As MelneZaThemeState

            If interactionTheme Is Nothing Then Return MelneZaThemeState.None
            ' Only Hovered, Pressed, Selected and Focused have theme entries. ResolveThumbState
            ' produces only Hovered, Pressed or None.
            Select Case state
                Case MelneZaState.Hovered : Return interactionTheme.Hover
                Case MelneZaState.Pressed : Return interactionTheme.Pressed
                Case MelneZaState.Selected : Return interactionTheme.Selected
                Case MelneZaState.Focused : Return interactionTheme.Focused
                Case Else : Return MelneZaThemeState.None
            End Select
        End Function

        ''' <summary>
        ''' Nothing is released here. The flag alone stops later painting.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub

    End Class

End Namespace
