' Paints a segmented control onto a SkiaSharp canvas from layout metrics computed elsewhere. It
' draws a shadowed, gradient-filled track with a two-stroke rim, then, clipped to the track's
' rounded shape, a selected indicator, a hover overlay and one centered label per segment. Draw is
' the only entry point. The shared helpers turn theme colours into fill specs, choose per-corner
' radii so that only the outer ends of the control are fully rounded, and stack the indicator's
' fill, wash, gloss, shadow, dome and strokes. The instance keeps only the two painters given to
' its constructor plus a disposed flag, and Draw does nothing once Dispose has run.
Imports JalriRex.General
Imports JalriRex.Values
Imports JalriRex.Theming
Imports JalriRex.Architecture
Imports JalriRex.Rendering
Imports SkiaSharp

Namespace JalriRex.Components
    ''' <summary>
    ''' Keeps the primitives and shadow painters it receives and never disposes them; Dispose only
    ''' marks the instance so that later Draw calls return at once.
    ''' </summary>
    Friend NotInheritable Class SegmentedControlPainter
        Implements IDisposable

        ''' <summary>
        ''' Per-call text options for the labels. Draw uses TextStyleSelected for the selected
        ''' segment and TextStyleIdle for every other segment.
        ''' </summary>
        Friend NotInheritable Class Style
            Public TextStyleIdle As Values.Typography.TextStyle = Values.Typography.TextStyle.Body
            Public TextStyleSelected As Values.Typography.TextStyle = Values.Typography.TextStyle.Body
            Public LabelScale As Single = 1.0F
            ''' <summary>
            ''' Vertical label shift in device-independent units. Draw multiplies it by the snapped
            ''' dpi, so 0.5 at dpi 1.5 moves each label rect 0.75 px down, and a negative value
            ''' moves it up.
            ''' </summary>
            Public LabelBaselineNudgeDip As Single = 0.0F
        End Class

        Private ReadOnly _p As SurfacePrimitivesPainter
        Private ReadOnly _shadow As SurfaceShadowPainter
        Private _disposed As Boolean

        ' Perfil MD3 unificado:
        ' - Track mantiene su volumen.
        ' - Indicator conserva lectura premium pero visualmente no desaparece como badge translúcido.
        Private Const PillMidT As Single = 0.5F
        ''' <summary>
        ''' Stop positions for the middle colour of the chip base gradient. The track uses PillMidT,
        ''' and IndicatorMidT is passed only by BuildSegmentedControlIndicatorSpec.
        ''' </summary>
        Private Const IndicatorMidT As Single = 0.52F

        ''' <summary>
        ''' Both painters are required; a null one throws ArgumentNullException here instead of
        ''' failing later inside Draw.
        ''' </summary>
        Public Sub New(primitives As SurfacePrimitivesPainter, shadow As SurfaceShadowPainter)
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            If shadow Is Nothing Then Throw New ArgumentNullException(NameOf(shadow))
            _p = primitives
            _shadow = shadow
        End Sub

        ''' <summary>
        ''' Safe to call repeatedly: calls after the first return early.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
        End Sub

        ''' <summary>
        ''' Expects layout to be done already: the metrics give the track rect, the segment rects
        ''' and the hairline width, indicatorR gives the indicator position as is, and shapeIndex
        ''' picks which indicator corners are fully rounded. selectedIndex only decides whether the
        ''' indicator is drawn and which label gets the selected style. Negative or out-of-range
        ''' indices skip their part instead of throwing.
        ''' </summary>
        Friend Sub Draw(canvas As SKCanvas,
                        ctx As ThemeContext,
                        contract As DRAVOLIOResolvedComponentContract,
                        m As SegmentedControlLayout.Metrics,
                        indicatorR As SKRect,
                        labels As IReadOnlyList(Of String),
                        selectedIndex As Integer,
                        shapeIndex As Integer,
                        hoverIndex As Integer,
                        dpi As Single,
                        st As Style)

            ' A disposed painter or any null required input produces no output rather than an
            ' exception.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing OrElse m Is Nothing OrElse st Is Nothing Then
                Return
            End If

            ' The render scope is built and its layer check runs before any geometry test, so both
            ' happen even when the control turns out too small to paint.
            Dim runtime = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of SegmentedControl)(
                "SegmentedControlPainter",
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed)

            runtime.RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed)

            ' An empty track or fewer than two segments draws nothing, so from this path the
            ' helpers below only ever see segment counts of two or more.
            If m.PillR.IsEmpty OrElse m.Segments Is Nothing OrElse m.Segments.Length < 2 Then Return

            ' dpi is normalized once here, and the normalized value is used for every size below,
            ' including the label nudge.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim t = ctx.Theme
            If t Is Nothing Then Return

            Dim sw = t.SegmentedControl
            If sw Is Nothing Then Return

            Dim app = t.Surface
            If app Is Nothing Then Return

            ' The same ring metrics snap every rect in this method, so the track, indicator, hover
            ' and label rects all share one pixel grid.
            Dim rm = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim pillR = SurfaceRing.SnapBaseRect(m.PillR, rm)
            ' A snapped track of 1 px or less in either dimension is skipped entirely, shadow
            ' included.
            If pillR.Width <= 1.0F OrElse pillR.Height <= 1.0F Then Return

            Dim pillRad = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, pillR, dpi)
            pillRad = PixelSnap.SafeRadius(pillRad)

            ' The outer shadow is painted first so that the track base painted next sits on top of
            ' it.
            _shadow.DrawLayeredShadow(canvas, pillR, contract, dpi, app)

            ' The track fill comes from the theme's track colours, and the wash and gloss settings
            ' are copied straight from the track theme.
            Dim pillSpec = BuildSegmentedControlPillSpec(sw)
            Dim pillFxSpec = BuildSegmentedControlPillFxSpec(sw.Track)

            _p.DrawChipBaseNoShadow(canvas, pillR, pillRad, dpi, pillSpec)
            _p.DrawChipFx(canvas, pillR, pillRad, dpi, pillSpec, pillFxSpec)

            ' The rim is stroked after the fill and fx so that both rim strokes stay visible above
            ' them.
            DrawSegmentedControlPillRim(canvas, pillR, pillRad, dpi, m.HairW, sw)

            ' Indicador y segmentos solo dentro del track para evitar solapes visuales.
            SurfacePrimitivesPainter.WithClipRoundRect(canvas, pillR, pillRad,
                Sub()
                    ' The selected index only gates the indicator; its rectangle comes from
                    ' indicatorR and its corner shape from shapeIndex.
                    If selectedIndex >= 0 AndAlso selectedIndex < m.Segments.Length Then
                        Dim segR = SurfaceRing.SnapBaseRect(indicatorR, rm)
                        If segR.Width > 1.0F AndAlso segR.Height > 1.0F Then
                            ' shapeIndex is clamped into 0..count-1, so -2 becomes 0 and 7 with
                            ' four segments becomes 3. Corner rounding therefore always matches a
                            ' real end or middle segment.
                            Dim safeShape As Integer = Math.Max(0, Math.Min(shapeIndex, m.Segments.Length - 1))
                            ' Insets shrink the indicator inside the snapped rect. If they leave 1
                            ' px or less, no part of the indicator is drawn, including its overlay
                            ' and halo.
                            Dim visualR = BuildIndicatorVisualRect(segR, safeShape, m.Segments.Length, dpi, m.HairW, rm)
                            If visualR.Width > 1.0F AndAlso visualR.Height > 1.0F Then
                                Dim radVis = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, visualR, dpi)
                                radVis = PixelSnap.SafeRadius(radVis)

                                ' The indicator's wash and gloss come from the app theme's brand
                                ' colours, not from the segmented control theme.
                                Dim indicatorFxSpec = BuildSegmentedControlIndicatorFxSpec(t)
                                DrawIndicatorMaterialPerCorner(canvas, visualR, dpi, radVis, safeShape, m.Segments.Length,
                                                               sw.Indicator.FillTop, sw.Indicator.FillBottom, indicatorFxSpec, m.HairW, t)

                                ' Leve halo interior para dar presencia sin hacer bloqueantes los segmentos.
                                _shadow.DrawInnerHalo(canvas, visualR, contract, dpi, app, 20, 2.0F, 0.86F, 0.8F)

                                ' The selected-state overlay is drawn over the indicator only when
                                ' the resolver enables a fill or a ring. It uses the indicator's
                                ' own radius and the clamped shape index so that its corners match
                                ' the indicator.
                                Dim selectedInteraction = MelneZaResolver.Build(contract,
                                                                                      MelneZaState.Selected,
                                                                                      t,
                                                                                      InteractionIntent.Normal)

                                If selectedInteraction.FillEnabled OrElse selectedInteraction.RingEnabled Then
                                    SurfaceRing.DrawSegmentOverlay(canvas, visualR, radVis, rm, selectedInteraction, safeShape, m.Segments.Length)
                                End If
                            End If
                        End If
                    End If

                    ' The hover overlay is skipped on the selected segment so the two states never
                    ' stack. It uses the segment's snapped rect with the track radius, and it
                    ' passes the hovered index as its shape.
                    If hoverIndex >= 0 AndAlso hoverIndex < m.Segments.Length AndAlso hoverIndex <> selectedIndex Then
                        Dim hoverR = SurfaceRing.SnapBaseRect(m.Segments(hoverIndex), rm)
                        Dim hoverInteraction = MelneZaResolver.Build(contract,
                                                                           MelneZaState.Hovered,
                                                                           t,
                                                                           InteractionIntent.Normal)

                        If hoverInteraction.FillEnabled OrElse hoverInteraction.RingEnabled Then
                            SurfaceRing.DrawSegmentOverlay(canvas, hoverR, pillRad, rm, hoverInteraction, hoverIndex, m.Segments.Length)
                        End If
                    End If

                    ' Labels are drawn last and still inside the clip, so text sits above the
                    ' indicator and both overlays.
                    Dim nudge = st.LabelBaselineNudgeDip * dpi

                    For i = 0 To m.Segments.Length - 1
                        ' A labels list shorter than the segment array is allowed; missing entries
                        ' and empty strings leave a segment unlabeled.
                        Dim lbl = If(labels IsNot Nothing AndAlso i < labels.Count, labels(i), String.Empty)
                        If String.IsNullOrEmpty(lbl) Then Continue For

                        Dim segR = SurfaceRing.SnapBaseRect(m.Segments(i), rm)
                        Dim isSelected = (i = selectedIndex)
                        ' When the hover and selected indices coincide, selection wins for both
                        ' colour and text style.
                        Dim isHover = (i = hoverIndex AndAlso i <> selectedIndex)

                        Dim col = ResolveLabelColor(isSelected, isHover, sw, t)
                        Dim ts = If(isSelected, st.TextStyleSelected, st.TextStyleIdle)

                        ' SKRect is a structure, so offsetting textRect leaves the snapped segment
                        ' rect untouched.
                        Dim textRect = segR
                        textRect.Offset(0.0F, nudge)

                        TypographyTextPrimitives.DrawSingleLineText(
                            canvas,
                            ctx,
                            lbl,
                            textRect,
                            dpi,
                            ts,
                            col,
                            TypographyTextPrimitives.TextAlign.Center,
                            False,
                            Nothing,
                            0.6F,
                            18,
                            0,
                            0.75F,
                            Nothing,
                            Nothing)
                    Next
                End Sub)

        End Sub

        ''' <summary>
        ''' Shrinks the indicator rect by outerInset at top and bottom. Each side is then inset by
        ''' the small vInset where it meets the track's outer end, or by the larger edgeJoinInset
        ''' where it meets a neighbour. For example, at dpi 1 and hairW 1, outerInset is 1, vInset
        ''' is 0.6 and edgeJoinInset is max(0.85, 1.25) = 1.25. The first of three segments
        ''' therefore loses 0.6 on the left and 1.25 on the right before snapping.
        ''' </summary>
        Private Shared Function BuildIndicatorVisualRect(r As SKRect,
                                                         segmentIndex As Integer,
                                                         segmentCount As Integer,
                                                         dpi As Single,
                                                         hairW As Single,
                                                         rm As SurfaceRing.Metrics) As SKRect
            ' Returning an empty rect lets the caller's size test skip all indicator drawing.
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Dim visual = r

            ' Indicador más ceñido al tubo de borde para alinearlo con la lectura
            ' agrupada de la pill. La inset queda limitada para no crear un botón
            ' flotante dentro del track.
            Dim outerInset As Single = Math.Max(0.75F * dpi, Math.Max(0.6F, hairW))
            Dim vInset As Single = Math.Max(0.55F * dpi, 0.6F)
            ' edgeJoinInset is always at least hairW + 0.25, so inner joins leave more room than
            ' the outer ends do.
            Dim edgeJoinInset As Single = Math.Max(0.85F * dpi, Math.Max(0.8F, hairW + 0.25F))

            visual.Top += outerInset
            visual.Bottom -= outerInset

            ' A single segment is inset by vInset on both sides; the index tests follow the same
            ' end/middle split as ResolveIndicatorCornerRadii.
            If segmentCount <= 1 Then
                visual.Left += vInset
                visual.Right -= vInset
            ElseIf segmentIndex <= 0 Then
                visual.Left += vInset
                visual.Right -= edgeJoinInset
            ElseIf segmentIndex >= segmentCount - 1 Then
                visual.Left += edgeJoinInset
                visual.Right -= vInset
            Else
                visual.Left += edgeJoinInset
                visual.Right -= edgeJoinInset
            End If

            ' Snapping again after the fractional insets keeps the indicator on the same grid as
            ' the track; a result of 1 px or less becomes empty.
            visual = SurfaceRing.SnapBaseRect(visual, rm)
            If visual.Width <= 1.0F OrElse visual.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Return visual
        End Function

        ''' <summary>
        ''' The colours are passed opaque and their alpha travels separately. ResolveBaseAlpha reads
        ''' a zero alpha as 255, and the middle stop at PillMidT takes the average of the two
        ''' alphas.
        ''' </summary>
        Private Shared Function BuildSegmentedControlPillSpec(sw As ISegmentedControlTheme) As SurfacePrimitivesPainter.ChipBaseSpec
            Return SurfacePrimitivesPainter.BuildChipBaseSpec(
                ForceOpaque(sw.Track.FillTop),
                ForceOpaque(sw.Track.FillBottom),
                PillMidT,
                ResolveBaseAlpha(sw.Track.FillTop),
                ResolveMidAlpha(sw.Track.FillTop, sw.Track.FillBottom),
                ResolveBaseAlpha(sw.Track.FillBottom))
        End Function

        Private Shared Function BuildSegmentedControlIndicatorSpec(sw As ISegmentedControlTheme) As SurfacePrimitivesPainter.ChipBaseSpec
            Return SurfacePrimitivesPainter.BuildChipBaseSpec(
                ForceOpaque(sw.Indicator.FillTop),
                ForceOpaque(sw.Indicator.FillBottom),
                IndicatorMidT,
                ResolveBaseAlpha(sw.Indicator.FillTop),
                ResolveMidAlpha(sw.Indicator.FillTop, sw.Indicator.FillBottom),
                ResolveBaseAlpha(sw.Indicator.FillBottom))
        End Function

        ''' <summary>
        ''' Copies each wash and gloss value from the track theme unchanged.
        ''' </summary>
        Private Shared Function BuildSegmentedControlPillFxSpec(track As SegmentedControlTrackTheme) As SurfacePrimitivesPainter.ChipFxSpec
            Return New SurfacePrimitivesPainter.ChipFxSpec() With {
                .WashColor = track.WashColor,
                .WashAlpha = track.WashAlpha,
                .InnerGlossColor = track.InnerGlossColor,
                .InnerGlossAlpha = track.InnerGlossAlpha,
                .InnerGlossFadeT = track.InnerGlossFadeT,
                .InnerInsetMul = track.InnerInsetMul,
                .InnerRadMul = track.InnerRadMul
            }
        End Function

        ''' <summary>
        ''' Fixed alphas (wash 30, gloss 26, out of 255) keep the indicator effects faint.
        ''' DrawIndicatorMaterialPerCorner reads these fields to paint its own wash and gloss
        ''' layers.
        ''' </summary>
        Private Shared Function BuildSegmentedControlIndicatorFxSpec(app As IAppTheme) As SurfacePrimitivesPainter.ChipFxSpec
            Dim washColor = ColorMath.Mix(app.Brand.BrandHighlight, app.Brand.BrandPrimary, 0.18F)
            Dim glossColor = ColorMath.Mix(SKColors.White, app.Brand.BrandHighlight, 0.08F)

            Return New SurfacePrimitivesPainter.ChipFxSpec() With {
                .WashColor = washColor,
                .WashAlpha = 30,
                .InnerGlossColor = glossColor,
                .InnerGlossAlpha = 26,
                .InnerGlossFadeT = 0.24F,
                .InnerInsetMul = 0.06F,
                .InnerRadMul = 0.86F
            }
        End Function

        ''' <summary>
        ''' Strokes two closed rims on the track, each at least 1 px wide. The outer rim uses the
        ''' rim colour with its alpha raised by 8 percent. The softer inner rim is mixed toward
        ''' white, uses 36 percent of the alpha and is inset by one dip-scaled pixel. For example,
        ''' rim alpha 200 gives 216 for the outer stroke and 72 for the inner one.
        ''' </summary>
        Private Shared Sub DrawSegmentedControlPillRim(canvas As SKCanvas,
                                                       pillR As SKRect,
                                                       radBase As Single,
                                                       dpi As Single,
                                                       hairW As Single,
                                                       sw As ISegmentedControlTheme)
            If canvas Is Nothing Then Return
            If pillR.Width <= 1.0F OrElse pillR.Height <= 1.0F Then Return

            Dim trackBorder As SKColor = sw.Track.RimColor
            ' A fully transparent rim colour disables both strokes, not just the outer one.
            If trackBorder.Alpha = 0 Then Return

            ' Clamping to 255 before CByte is required: from alpha 237 upward the product rounds
            ' to 256 or more, and that would overflow the byte conversion.
            Dim pillBorderAlpha As Byte = CByte(Math.Round(Math.Min(255.0F, CSng(trackBorder.Alpha) * 1.08F)))
            Dim pillBorderW = Math.Max(hairW * 1.06F, 1.0F)

            SurfaceRing.DrawIdleRim(canvas, pillR, radBase, trackBorder, pillBorderAlpha, pillBorderW, dpi, 0.0F, InteractionOverlayShape.Closed)

            Dim innerSoft = ColorMath.Mix(trackBorder, SKColors.White, 0.18F)
            Dim innerSoftAlpha As Byte = CByte(Math.Round(Math.Min(255.0F, CSng(trackBorder.Alpha) * 0.36F)))
            Dim innerSoftW = Math.Max(hairW * 0.72F, 1.0F)
            Dim innerSoftInset = Math.Max(1.0F * dpi, 1.0F)

            SurfaceRing.DrawIdleRim(canvas, pillR, radBase, innerSoft, innerSoftAlpha, innerSoftW, dpi, innerSoftInset, InteractionOverlayShape.Closed)
        End Sub

        ''' <summary>
        ''' Paints the indicator as stacked layers on one per-corner round rect. The order is a
        ''' vertical base gradient, a flat wash, a top gloss on an inset rect, a multiply shadow on
        ''' the lower part, a radial dome highlight, and then two strokes. Later layers depend on
        ''' being above the base, so reordering changes the result. Each SKRoundRect built here is
        ''' disposed after its last use.
        ''' </summary>
        Private Shared Sub DrawIndicatorMaterialPerCorner(canvas As SKCanvas,
                                                          r As SKRect,
                                                          dpi As Single,
                                                          radiusPx As Single,
                                                          segmentIndex As Integer,
                                                          segmentCount As Integer,
                                                          fillTop As SKColor,
                                                          fillBottom As SKColor,
                                                          fxSpec As SurfacePrimitivesPainter.ChipFxSpec,
                                                          hairW As Single,
                                                          app As IAppTheme)
            If canvas Is Nothing OrElse app Is Nothing Then Return
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            Dim tl As Single, tr As Single, br As Single, bl As Single
            ' The corner radii are resolved once and reused, reduced, for the inset gloss shape.
            ResolveIndicatorCornerRadii(segmentIndex, segmentCount, radiusPx, tl, tr, br, bl)

            Dim rr = BuildPerCornerRoundRect(r, tl, tr, br, bl)

            ' The base gradient runs from the top edge straight to the bottom edge. It follows the
            ' same opaque-plus-separate-alpha rule as the chip specs, so a zero-alpha theme colour
            ' paints fully opaque.
            Using fillShader = SKShader.CreateLinearGradient(
                    New SKPoint(r.Left, r.Top),
                    New SKPoint(r.Left, r.Bottom),
                    New SKColor() {
                        ForceOpaque(fillTop).WithAlpha(ResolveBaseAlpha(fillTop)),
                        ForceOpaque(fillBottom).WithAlpha(ResolveBaseAlpha(fillBottom))
                    },
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp),
                  fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = fillShader
            }
                canvas.DrawRoundRect(rr, fillPaint)
            End Using

            ' The wash layer is skipped at zero alpha.
            If fxSpec.WashAlpha > 0 Then
                Using washPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = fxSpec.WashColor.WithAlpha(fxSpec.WashAlpha),
                    .BlendMode = SKBlendMode.SrcOver
                }
                    canvas.DrawRoundRect(rr, washPaint)
                End Using
            End If

            If fxSpec.InnerGlossAlpha > 0 Then
                ' The gloss inset scales with height but never drops below 1 px; height 30 with
                ' multiplier 0.06 gives 1.8. The inner corner radii are reduced to match through
                ' ResolveInsetRadiusPx.
                Dim inset = Math.Max(1.0F, r.Height * Math.Max(0.0F, fxSpec.InnerInsetMul))
                Dim ir = r
                ir.Inflate(-inset, -inset)

                If ir.Width > 2.0F AndAlso ir.Height > 2.0F Then
                    Dim itl = CornerRadii.ResolveInsetRadiusPx(tl, inset)
                    Dim itr = CornerRadii.ResolveInsetRadiusPx(tr, inset)
                    Dim ibr = CornerRadii.ResolveInsetRadiusPx(br, inset)
                    Dim ibl = CornerRadii.ResolveInsetRadiusPx(bl, inset)
                    Dim irr = BuildPerCornerRoundRect(ir, itl, itr, ibr, ibl)

                    ' The fade is clamped to 0.05..0.95, so the gloss gradient keeps a nonzero
                    ' length and stops short of the bottom; 0.24 ends the gloss about a quarter of
                    ' the way down the inner rect.
                    Dim fade = Math.Max(0.05F, Math.Min(0.95F, fxSpec.InnerGlossFadeT))
                    Dim fadeY = ir.Top + (ir.Height * fade)

                    Using glossShader = SKShader.CreateLinearGradient(
                            New SKPoint(ir.Left, ir.Top),
                            New SKPoint(ir.Left, fadeY),
                            New SKColor() {
                                fxSpec.InnerGlossColor.WithAlpha(fxSpec.InnerGlossAlpha),
                                fxSpec.InnerGlossColor.WithAlpha(0)
                            },
                            New Single() {0.0F, 1.0F},
                            SKShaderTileMode.Clamp),
                          glossPaint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Shader = glossShader
                    }
                        canvas.DrawRoundRect(irr, glossPaint)
                    End Using
                    irr.Dispose()
                End If
            End If

            ' Cierre inferior suave para densidad premium sin tocar la compacidad base.
            Dim shadowTopY = r.Top + (r.Height * 0.46F)
            ' Multiply-blended shading starts at 46 percent of the height. Clamp mode keeps
            ' everything above shadowTopY at alpha 0, and the shading reaches alpha 34 at the
            ' bottom edge.
            Using bottomShadowShader = SKShader.CreateLinearGradient(
                    New SKPoint(r.Left, shadowTopY),
                    New SKPoint(r.Left, r.Bottom),
                    New SKColor() {
                        app.Surface.ShadowBase.WithAlpha(0),
                        app.Surface.ShadowBase.WithAlpha(18),
                        app.Surface.ShadowBase.WithAlpha(34)
                    },
                    New Single() {0.0F, 0.58F, 1.0F},
                    SKShaderTileMode.Clamp),
                  bottomShadowPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = bottomShadowShader,
                .BlendMode = SKBlendMode.Multiply
            }
                canvas.DrawRoundRect(rr, bottomShadowPaint)
            End Using

            ' Dome superior atmosférico para dar densidad sin crear una pill
            ' independiente ni bloquear la lectura de la agrupación.
            Dim domeCx = r.MidX
            ' The dome centre sits at 38 percent of the height. Its radius is the larger of 55
            ' percent of the width and 82 percent of the height, so a 100 by 30 rect gives max(55,
            ' 24.6) = 55. Painting through the round rect keeps the dome inside the indicator.
            Dim domeCy = r.Top + (r.Height * 0.38F)
            Dim domeRadius = Math.Max(r.Width * 0.55F, r.Height * 0.82F)
            Using domeShader = SKShader.CreateRadialGradient(
                    New SKPoint(domeCx, domeCy),
                    domeRadius,
                    New SKColor() {
                        ColorMath.Mix(app.Brand.BrandSilverSoft, SKColors.White, 0.18F).WithAlpha(18),
                        ColorMath.Mix(app.Brand.BrandHighlight, app.Surface.MaterialWash, 0.32F).WithAlpha(6),
                        SKColors.Transparent
                    },
                    New Single() {0.0F, 0.58F, 1.0F},
                    SKShaderTileMode.Clamp),
                  domePaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Shader = domeShader,
                .BlendMode = SKBlendMode.SrcOver
            }
                canvas.DrawRoundRect(rr, domePaint)
            End Using

            ' Focus ring + rim más argénteo para el seleccionado.
            Dim focusBorder = ColorMath.Mix(app.Brand.BrandHighlight, SKColors.White, 0.14F)

            ' Two strokes share the same outline: an accent at alpha 92 and hairline width, then a
            ' lighter, thinner one at alpha 72. Each is at least 1 px wide.
            Using ringAccent As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeWidth = Math.Max(hairW, 1.0F),
                .Color = focusBorder.WithAlpha(92),
                .Shader = Nothing
            }
                canvas.DrawRoundRect(rr, ringAccent)
            End Using

            Dim footprintTotal = ColorMath.Mix(focusBorder, SKColors.White, 0.22F)
            Dim aTotal As Byte = 72
            Dim wTotal = Math.Max(hairW * 0.75F, 1.0F)

            Using footprintPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = wTotal,
                .Color = footprintTotal.WithAlpha(aTotal)
            }
                canvas.DrawRoundRect(rr, footprintPaint)
            End Using
            ' The outer round rect is disposed after its last draw call; the inset one was
            ' disposed inside the gloss branch.
            rr.Dispose()
        End Sub

        ''' <summary>
        ''' Returns a new SKRoundRect that the caller must dispose. Each corner gets equal x and y
        ''' radii after SafeRadius, in Skia's upper-left, upper-right, lower-right, lower-left
        ''' order.
        ''' </summary>
        Private Shared Function BuildPerCornerRoundRect(r As SKRect, tl As Single, tr As Single, br As Single, bl As Single) As SKRoundRect
            Dim rr As New SKRoundRect()
            rr.SetRectRadii(r, New SKPoint() {
                New SKPoint(PixelSnap.SafeRadius(tl), PixelSnap.SafeRadius(tl)),
                New SKPoint(PixelSnap.SafeRadius(tr), PixelSnap.SafeRadius(tr)),
                New SKPoint(PixelSnap.SafeRadius(br), PixelSnap.SafeRadius(br)),
                New SKPoint(PixelSnap.SafeRadius(bl), PixelSnap.SafeRadius(bl))
            })
            Return rr
        End Function

        ''' <summary>
        ''' Sets every corner to the minor radius, which is 22 percent of the full radius but at
        ''' least 1.25. It then fully rounds the left corners for the first segment and the right
        ''' corners for the last, and a lone segment gets all four. For example, radius 10 at index
        ''' 0 of 3 gives tl and bl the full radius and tr and br max(2.2, 1.25) = 2.2 before
        ''' SafeRadius.
        ''' </summary>
        Private Shared Sub ResolveIndicatorCornerRadii(segmentIndex As Integer,
                                                       segmentCount As Integer,
                                                       radiusPx As Single,
                                                       ByRef tl As Single,
                                                       ByRef tr As Single,
                                                       ByRef br As Single,
                                                       ByRef bl As Single)
            Dim full = PixelSnap.SafeRadius(radiusPx)
            Dim minor = PixelSnap.SafeRadius(Math.Max(full * 0.22F, 1.25F))

            tl = minor
            tr = minor
            br = minor
            bl = minor

            If segmentCount <= 1 Then
                tl = full
                tr = full
                br = full
                bl = full
                Return
            End If

            If segmentIndex <= 0 Then
                tl = full
                bl = full
            End If

            If segmentIndex >= segmentCount - 1 Then
                tr = full
                br = full
            End If
        End Sub

        ''' <summary>
        ''' Selected labels use the theme's selected text colour, hovered labels mix the idle colour
        ''' with the brand primary at factor 0.16, and all others use the idle colour.
        ''' </summary>
        Private Shared Function ResolveLabelColor(isSelected As Boolean,
                                                  isHover As Boolean,
                                                  sw As ISegmentedControlTheme,
                                                  app As IAppTheme) As SKColor
            If isSelected Then Return sw.Text.Selected
            If isHover Then Return ColorMath.Mix(sw.Text.Idle, app.Brand.BrandPrimary, 0.16F)
            Return sw.Text.Idle
        End Function

        ''' <summary>
        ''' Keeps RGB and drops alpha, which the callers pass separately.
        ''' </summary>
        Private Shared Function ForceOpaque(c As SKColor) As SKColor
            Return New SKColor(c.Red, c.Green, c.Blue, 255)
        End Function

        ''' <summary>
        ''' A zero alpha is read as fully opaque, so a transparent theme colour still paints solid.
        ''' </summary>
        Private Shared Function ResolveBaseAlpha(c As SKColor) As Byte
            If c.Alpha = 0 Then Return 255
            Return c.Alpha
        End Function

        ''' <summary>
        ''' Averages the two resolved alphas using integer division. For example, top alpha 0 (read
        ''' as 255) and bottom alpha 128 give (255 + 128) \ 2 = 191.
        ''' </summary>
        Private Shared Function ResolveMidAlpha(top As SKColor, bot As SKColor) As Byte
            Dim v = (CInt(ResolveBaseAlpha(top)) + CInt(ResolveBaseAlpha(bot))) \ 2
            v = Math.Max(0, Math.Min(255, v))
            Return CByte(v)
        End Function
    End Class
End Namespace
