' Paints a segmented control with SkiaSharp. The track gets an outer shadow, a gradient base, chip
' effects and a two-stroke rim. Then, clipped to the track's rounded shape, come the selected
' indicator, overlays for the selected and hovered segments, and one centred label per segment.
' Draw is the entry point: it resolves theme families, radii and snapped rects, and hands track
' base, effects and shadows to the injected primitives and shadow painters. The indicator's
' layered material is painted here with three reused SKPaint fields. Each layer calls a Prepare
' helper first, so a shader or blend mode left by one layer cannot carry into the next.
Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

''' <summary>
''' Draw mutates the shared indicator paints in place, so one instance must not run two Draw calls
''' at the same time.
''' </summary>
Friend NotInheritable Class SegmentedControlPainter
    Implements IDisposable

    ''' <summary>
    ''' Per-call text settings; Draw's label loop picks TextStyleSelected for the selected segment
    ''' and TextStyleIdle for the rest.
    ''' </summary>
    Friend NotInheritable Class Style
        Friend TextStyleIdle As DRAVOLIOTypography.DRAVOLIOTextStyle = DRAVOLIOTypography.DRAVOLIOTextStyle.Body
        Friend TextStyleSelected As DRAVOLIOTypography.DRAVOLIOTextStyle = DRAVOLIOTypography.DRAVOLIOTextStyle.Body
        ' ✅ 字体倍率（参考 Button，只作用于 Label）
        Friend LabelScale As Single = 1.0F
        ''' <summary>
        ''' Multiplied by dpi and added to each label rect's vertical offset, so a positive value
        ''' moves labels down; for example 0.4 at dpi 1.5 shifts them 0.6px.
        ''' </summary>
        Friend LabelBaselineNudgeDip As Single = 0.0F ' 允许 0.2~0.6dip
    End Class

    ''' <summary>
    ''' Injected by the constructor and required non-null; Dispose does not dispose it, so the
    ''' caller keeps ownership.
    ''' </summary>
    Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter
    Private ReadOnly _shadow As DRAVOLIOShadowPainter
    Private _disposed As Boolean
    ''' <summary>
    ''' Used only for the indicator's base gradient fill.
    ''' </summary>
    Private ReadOnly _indicatorFillPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
    ''' <summary>
    ''' Shared by the indicator's wash, gloss, multiply shadow and radial glow layers; each layer
    ''' resets it through PrepareIndicatorFxPaint before use.
    ''' </summary>
    Private ReadOnly _indicatorFxPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
    ''' <summary>
    ''' Used for both indicator rim strokes; PrepareIndicatorStrokePaint sets width and colour
    ''' before each stroke.
    ''' </summary>
    Private ReadOnly _indicatorStrokePaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round}
    ''' <summary>
    ''' Stop position of the track gradient's middle alpha, passed to BuildChipBaseSpec together
    ''' with ResolveMidAlpha's result.
    ''' </summary>
    Private Const PillMidT As Single = 0.5F
    Private Const IndicatorMidT As Single = 0.52F

    ''' <summary>
    ''' Both painters are mandatory: a null argument throws ArgumentNullException rather than
    ''' failing later inside Draw.
    ''' </summary>
    Friend Sub New(ByVal primitives As DRAVOLIOVisualPrimitivesPainter, ByVal shadow As DRAVOLIOShadowPainter)
        If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
        If shadow Is Nothing Then Throw New ArgumentNullException(NameOf(shadow))
        _primitives = primitives
        _shadow = shadow
    End Sub

    ''' <summary>
    ''' Idempotent through _disposed; once set, Draw returns at its first check without drawing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        SafeDispose(_indicatorFillPaint)
        SafeDispose(_indicatorFxPaint)
        SafeDispose(_indicatorStrokePaint)
    End Sub

    ''' <summary>
    ''' SetRectRadii takes corners in upper-left, upper-right, lower-right, lower-left order, and
    ''' each corner is circular because x and y get the same SafeRadius value. The caller owns the
    ''' returned SKRoundRect and disposes it with Using.
    ''' </summary>
    Private Shared Function BuildPerCornerRoundRect(ByVal r As SKRect, ByVal tl As Single, ByVal tr As Single, ByVal br As Single, ByVal bl As Single) As SKRoundRect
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
    ''' Outer ends of the control get the full radius and edges that face a neighbouring segment get
    ''' a small one. With radius 10 and three segments: index 0 gives tl=bl=10 and tr=br=2.2, index
    ''' 1 gives 2.2 on every corner, and index 2 gives tr=br=10. Indices at or below 0 count as
    ''' first and at or above count-1 as last.
    ''' </summary>
    Private Shared Sub ResolveIndicatorCornerRadii(ByVal segmentIndex As Integer,
                                                   ByVal segmentCount As Integer,
                                                   ByVal radiusPx As Single,
                                                   ByRef tl As Single,
                                                   ByRef tr As Single,
                                                   ByRef br As Single,
                                                   ByRef bl As Single)
        Dim fullRad = PixelSnap.SafeRadius(radiusPx)
        ' Inner corners keep 22% of the full radius with a 1.25px floor; a radius of 4 gives 0.88,
        ' which is raised to 1.25.
        Dim innerRad = PixelSnap.SafeRadius(Math.Max(fullRad * 0.22F, 1.25F))

        tl = innerRad
        tr = innerRad
        br = innerRad
        bl = innerRad

        ' A lone segment is rounded like the whole pill.
        If segmentCount <= 1 Then
            tl = fullRad
            tr = fullRad
            br = fullRad
            bl = fullRad
            Return
        End If

        If segmentIndex <= 0 Then
            tl = fullRad
            bl = fullRad
        End If

        If segmentIndex >= segmentCount - 1 Then
            tr = fullRad
            br = fullRad
        End If
    End Sub

    ''' <summary>
    ''' Selected wins over hover, so a segment that is both gets the selected colour.
    ''' </summary>
    Private Shared Function ResolveLabelColor(ByVal isSelected As Boolean,
                                              ByVal isHover As Boolean,
                                              ByVal sw As IMASSegmentedControlTheme,
                                              ByVal app As IMASAppTheme) As SKColor
        If isSelected Then
            Return sw.Text.Selected
        ElseIf isHover Then
            ' Hover keeps the idle colour but blends it with the brand primary by a factor of 0.16
            ' instead of switching to a separate theme colour.
            Return ColorMath.Mix(sw.Text.Idle, DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandPrimary, 0.16F)
        Else
            Return sw.Text.Idle
        End If
    End Function

    ''' <summary>
    ''' Drops the alpha so colour and opacity can be passed separately to gradient specs.
    ''' </summary>
    Private Shared Function ForceOpaque(ByVal c As SKColor) As SKColor
        Return New SKColor(c.Red, c.Green, c.Blue, CByte(255))
    End Function

    ''' <summary>
    ''' A zero alpha is mapped to 255, so a fully transparent theme colour still paints opaque; any
    ''' other alpha is kept as is.
    ''' </summary>
    Private Shared Function ResolveBaseAlpha(ByVal c As SKColor) As Byte
        If c.Alpha = 0 Then
            Return CByte(255)
        End If
        Return c.Alpha
    End Function

    ''' <summary>
    ''' Integer average of the two resolved alphas; top alpha 0 (read as 255) and bottom 100 give
    ''' (255+100)\2 = 177.
    ''' </summary>
    Private Shared Function ResolveMidAlpha(ByVal top As SKColor, ByVal bot As SKColor) As Byte
        Dim mid As Integer = (CInt(ResolveBaseAlpha(top)) + CInt(ResolveBaseAlpha(bot))) \ 2
        mid = Math.Max(0, Math.Min(255, mid))
        Return CByte(mid)
    End Function

    ''' <summary>
    ''' Draw order is: outer shadow, track base, track effects and rim, then a clip to the track's
    ''' rounded rect for the indicator, overlays and labels. Each later layer paints over the
    ''' earlier ones.
    ''' </summary>
    Friend Sub Draw(
            ByVal canvas As SKCanvas,
            ByVal ctx As JalriRexContext,
            ByVal contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract,
            ByVal m As SegmentedControlLayout.Metrics,
            ByVal indicatorR As SKRect,
            ByVal labels As IReadOnlyList(Of String),
            ByVal selectedIndex As Integer,
            ByVal shapeIndex As Integer,
            ByVal hoverIndex As Integer,
            ByVal dpi As Single,
            ByVal st As Style)

        ' A disposed painter or any missing required argument makes the call a silent no-op
        ' instead of throwing.
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing OrElse m Is Nothing OrElse st Is Nothing Then
            Return
        End If

        Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of SegmentedControl)(
            NameOf(SegmentedControlPainter),
            contract,
            Architecture.DRAVOLIORenderLayer.Surface,
            Architecture.DRAVOLIORenderLayer.Shadow,
            Architecture.DRAVOLIORenderLayer.Text,
            Architecture.DRAVOLIORenderLayer.Hover,
            Architecture.DRAVOLIORenderLayer.Pressed).RequireAnyLayer(
            Architecture.DRAVOLIORenderLayer.Surface,
            Architecture.DRAVOLIORenderLayer.Shadow,
            Architecture.DRAVOLIORenderLayer.Text,
            Architecture.DRAVOLIORenderLayer.Hover,
            Architecture.DRAVOLIORenderLayer.Pressed)

        ' Fewer than two segments draws nothing at all, so the code below always sees at least two
        ' entries in m.Segments.
        If m.PillR.IsEmpty OrElse m.Segments Is Nothing OrElse m.Segments.Length < 2 Then Return

        ' dpi is normalised once here, and every later dip-to-pixel step uses this value.
        dpi = PixelSnap.SafeDpi(dpi)
        Dim app = ctx.Theme
        If app Is Nothing Then Return
        Dim sw = DRAVOLIOAppThemeContracts.Families(app).SegmentedControl
        If sw Is Nothing Then Return
        Dim surface = DRAVOLIOAppThemeContracts.Foundation(app).Surface
        If surface Is Nothing Then Return
        ' One metrics value is used to snap the track, indicator, hover and label rects, so all of
        ' them land on the same pixel grid.
        Dim rm = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
        Dim pillRS = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(m.PillR, rm)
        ' A track that snaps to 1px or less on either side is not drawn.
        If pillRS.Width <= 1.0F OrElse pillRS.Height <= 1.0F Then Return

        ' ✅ 圆角只由 Architecture 统一解释，避免分段控件外轮廓和指示器各自漂移。
        Dim radBase = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(contract, pillRS, dpi)
        ' This one radius shapes the track base, effects, rim and clip, and also the hover overlay
        ' below.
        radBase = PixelSnap.SafeRadius(radBase)

        ' ===== 外阴影（Track 阴影版） =====
        _shadow.DrawLayeredShadow(canvas, pillRS, contract, dpi, surface)

        ' ===== 轨道底材（顶部 -> 底部） =====
        Dim pillSpec = BuildSegmentedControlPillSpec(sw)
        Dim pillFxSpec = BuildSegmentedControlPillFxSpec(sw.Track)

        _primitives.DrawChipBaseNoShadow(
            canvas,
            ctx,
            pillRS,
            radBase,
            dpi,
            pillSpec)

        _primitives.DrawChipFx(
            canvas,
            pillRS,
            radBase,
            dpi,
            pillSpec,
            pillFxSpec)

        ' The rim is stroked before the clip is set, so it is not cut to the track's interior.
        DrawSegmentedControlPillRim(
            canvas,
            pillRS,
            radBase,
            dpi,
            m.HairW,
            sw)

        ' ===== Label =====
        DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas, pillRS, radBase,
            Sub()
                ' selectedIndex only decides whether an indicator appears; its position comes from
                ' the caller's indicatorR, not from m.Segments(selectedIndex).
                If selectedIndex >= 0 AndAlso selectedIndex < m.Segments.Length Then
                    Dim selectedR = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(indicatorR, rm)
                    If selectedR.Width > 1.0F AndAlso selectedR.Height > 1.0F Then
                        ' shapeIndex picks the indicator's corner shape and is clamped into range;
                        ' for example 7 with three segments becomes 2, which gives the right-hand
                        ' corners full rounding.
                        Dim safeShape = Math.Max(0, Math.Min(shapeIndex, m.Segments.Length - 1))
                        ' Insets the indicator inside the snapped rect; an Empty result fails the
                        ' size check below and skips the indicator.
                        Dim displayIndicatorR = BuildIndicatorVisualRect(selectedR, safeShape, m.Segments.Length, dpi, m.HairW, rm)

                        If displayIndicatorR.Width > 1.0F AndAlso displayIndicatorR.Height > 1.0F Then
                            ' The radius is resolved again for the smaller inset rect, not copied
                            ' from the track.
                            Dim indicatorRad = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(contract, displayIndicatorR, dpi)
                            indicatorRad = PixelSnap.SafeRadius(indicatorRad)
                            ' Indicator wash and gloss come from the app's brand colours, not from
                            ' the segmented-control theme.
                            Dim fxSpec = BuildSegmentedControlIndicatorFxSpec(app)

                            DrawIndicatorMaterialPerCorner(
                                canvas,
                                displayIndicatorR,
                                dpi,
                                indicatorRad,
                                safeShape,
                                m.Segments.Length,
                                sw.Indicator.FillTop,
                                sw.Indicator.FillBottom,
                                fxSpec,
                                m.HairW,
                                app)

                            ' ✅ 指示器上的内缘高光需要走同一套圆角解析，避免外层是圆的、内层是 RRECT 直角的错位感。
                            _shadow.DrawInnerHalo(canvas, displayIndicatorR, contract, dpi, surface,
                                                  CByte(20), 2.0F, 0.86F, 0.8F)

                            ' Both overlays are drawn only when the resolved interaction enables a
                            ' fill or a ring.
                            Dim selectedInteraction = Architecture.MelneZaResolver.Build(
                                contract,
                                Architecture.MelneZaState.Selected,
                                app,
                                DRAVOLIOVisualInteractionIntent.Normal)
                            If selectedInteraction.FillEnabled OrElse selectedInteraction.RingEnabled Then
                                DRAVOLIOSurfaceInteractionRing.DrawSegmentOverlay(
                                    canvas,
                                    displayIndicatorR,
                                    indicatorRad,
                                    rm,
                                    selectedInteraction,
                                    safeShape,
                                    m.Segments.Length)
                            End If

                        End If
                    End If
                End If

                ' Hover on the selected segment is ignored, so that segment shows only the
                ' selected overlay.
                If hoverIndex >= 0 AndAlso hoverIndex < m.Segments.Length AndAlso hoverIndex <> selectedIndex Then
                    ' Unlike the indicator, the hover overlay uses the segment rect itself, the
                    ' track radius, and hoverIndex as its shape index.
                    Dim hoverRing = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(m.Segments(hoverIndex), rm)
                    Dim hoverInteraction = Architecture.MelneZaResolver.Build(
                        contract,
                        Architecture.MelneZaState.Hovered,
                        app,
                        DRAVOLIOVisualInteractionIntent.Normal)
                    If hoverInteraction.FillEnabled OrElse hoverInteraction.RingEnabled Then
                        DRAVOLIOSurfaceInteractionRing.DrawSegmentOverlay(
                            canvas,
                            hoverRing,
                            radBase,
                            rm,
                            hoverInteraction,
                            hoverIndex,
                            m.Segments.Length)
                    End If
                End If

                Dim labelNudgePx = st.LabelBaselineNudgeDip * dpi

                For i = 0 To m.Segments.Length - 1
                    ' A labels list shorter than the segment array, or a null one, leaves the
                    ' extra segments unlabeled instead of throwing.
                    Dim text = If(labels IsNot Nothing AndAlso i < labels.Count, labels(i), String.Empty)
                    If String.IsNullOrEmpty(text) Then Continue For

                    Dim segRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(m.Segments(i), rm)
                    Dim isSel = (i = selectedIndex)
                    ' Same rule as the overlay: hover colour applies only to a non-selected
                    ' segment.
                    Dim isHover = (i = hoverIndex AndAlso i <> selectedIndex)
                    Dim textColor = ResolveLabelColor(isSel, isHover, sw, app)

                    Dim styleX = If(isSel, st.TextStyleSelected, st.TextStyleIdle)

                    Dim textR = segRect
                    ' SKRect is a value type, so the offset moves only this label copy and not
                    ' segRect.
                    textR.Offset(0, labelNudgePx)

                    TypographyTextPrimitives.DrawSingleLineText(
                        canvas, ctx, text, textR, dpi,
                        styleX, textColor,
                        TypographyTextPrimitives.TextAlign.Center,
                        False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

                Next

            End Sub)

    End Sub

    ''' <summary>
    ''' Insets the indicator from the segment rect: the same amount top and bottom, a smaller outer
    ''' inset on the control's ends and a larger inner inset toward neighbours. With dpi 1 and hairW
    ''' 1, top = 1, outer = 0.6 and inner = 1.25. The first segment therefore moves its left edge
    ''' 0.6 and its right edge 1.25. The result is snapped again and comes back Empty if it
    ''' collapses to 1px or less.
    ''' </summary>
    Private Shared Function BuildIndicatorVisualRect(r As SKRect,
                                                        segmentIndex As Integer, segmentCount As Integer,
                                                        dpi As Single, hairW As Single,
                                                        ByVal rm As ZenleNor.General.DRAVOLIOSurfaceInteractionRing.Metrics) As SKRect
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return SKRect.Empty

        Dim ir = r
        ' Scales with dpi but never drops below 0.6px or the hairline width, so the indicator
        ' stays clear of the track rim.
        Dim topInset = Math.Max(0.75F * dpi, Math.Max(0.6F, hairW))
        Dim outerInset = Math.Max(0.55F * dpi, 0.6F)
        ' Kept at least a quarter pixel wider than the hairline, so adjacent indicator positions
        ' leave a visible gap.
        Dim innerInset = Math.Max(0.85F * dpi, Math.Max(0.8F, hairW + 0.25F))

        ir.Top += topInset
        ir.Bottom -= topInset

        If segmentCount <= 1 Then
            ir.Left += outerInset
            ir.Right -= outerInset
        ElseIf segmentIndex <= 0 Then
            ir.Left += outerInset
            ir.Right -= innerInset
        ElseIf segmentIndex >= segmentCount - 1 Then
            ir.Left += innerInset
            ir.Right -= outerInset
        Else
            ir.Left += innerInset
            ir.Right -= innerInset
        End If

        ir = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(ir, rm)
        If ir.Width <= 1.0F OrElse ir.Height <= 1.0F Then Return SKRect.Empty
        Return ir
    End Function

    ''' <summary>
    ''' Colours are made opaque and their alphas travel as separate top, middle and bottom values. A
    ''' zero-alpha theme colour therefore becomes fully opaque (see ResolveBaseAlpha).
    ''' </summary>
    Private Shared Function BuildSegmentedControlPillSpec(
            ByVal sw As IMASSegmentedControlTheme) As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec

        Dim top = ForceOpaque(sw.Track.FillTop)
        Dim bot = ForceOpaque(sw.Track.FillBottom)

        Dim aTop = ResolveBaseAlpha(sw.Track.FillTop)
        Dim aBot = ResolveBaseAlpha(sw.Track.FillBottom)
        Dim aMid = ResolveMidAlpha(sw.Track.FillTop, sw.Track.FillBottom)

        Return DRAVOLIOVisualPrimitivesPainter.BuildChipBaseSpec(
            top, bot, PillMidT,
            aTop, aMid, aBot)
    End Function

    Private Shared Function BuildSegmentedControlIndicatorSpec(
            ByVal sw As IMASSegmentedControlTheme) As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec

        Dim top = ForceOpaque(sw.Indicator.FillTop)
        Dim bot = ForceOpaque(sw.Indicator.FillBottom)

        Dim aTop = ResolveBaseAlpha(sw.Indicator.FillTop)
        Dim aBot = ResolveBaseAlpha(sw.Indicator.FillBottom)
        Dim aMid = ResolveMidAlpha(sw.Indicator.FillTop, sw.Indicator.FillBottom)

        Return DRAVOLIOVisualPrimitivesPainter.BuildChipBaseSpec(
            top, bot, IndicatorMidT,
            aTop, aMid, aBot)
    End Function

    ''' <summary>
    ''' Copies the track theme's effect fields one to one, so track effects are tuned only through
    ''' the theme.
    ''' </summary>
    Private Shared Function BuildSegmentedControlPillFxSpec(
            ByVal track As DRAVOLIOSegmentedControlTrackTheme) As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec

        Return New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec With {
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
    ''' Unlike the track, the indicator's effect values are fixed here (wash alpha 30, gloss alpha
    ''' 26, fade 0.24). Only the colours follow the brand palette.
    ''' </summary>
    Private Shared Function BuildSegmentedControlIndicatorFxSpec(
            ByVal app As IMASAppTheme) As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec

        Dim wash = ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandHighlight, DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandPrimary, 0.18F)
        Dim gloss = ColorMath.Mix(SKColors.White, DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandHighlight, 0.08F)

        Return New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec With {
            .WashColor = wash,
            .WashAlpha = 30,
            .InnerGlossColor = gloss,
            .InnerGlossAlpha = 26,
            .InnerGlossFadeT = 0.24F,
            .InnerInsetMul = 0.06F,
            .InnerRadMul = 0.86F
        }
    End Function

    ''' <summary>
    ''' Strokes the rim twice with the same radius: a primary stroke at 1.08 times the rim alpha,
    ''' then a lighter, thinner highlight inset by one dip. A rim alpha of 200 gives 216 and 72.
    ''' </summary>
    Private Shared Sub DrawSegmentedControlPillRim(ByVal canvas As SKCanvas,
                                                   ByVal pillR As SKRect,
                                                   ByVal radBase As Single,
                                                   ByVal dpi As Single,
                                                   ByVal hairW As Single,
                                                   ByVal sw As IMASSegmentedControlTheme)
        If canvas Is Nothing OrElse pillR.Width <= 1.0F OrElse pillR.Height <= 1.0F Then Return

        Dim rimColor = sw.Track.RimColor
        ' A fully transparent rim colour skips both strokes.
        If rimColor.Alpha = 0 Then Return

        ' Capped at 255 so the 1.08 boost cannot overflow the byte conversion.
        Dim primaryAlpha As Byte = CByte(Math.Min(255.0F, rimColor.Alpha * 1.08F))
        Dim primaryW = Math.Max(hairW * 1.06F, 1.0F)
        General.DRAVOLIOSurfaceInteractionRing.DrawIdleRim(canvas, pillR, radBase, rimColor, primaryAlpha, primaryW, dpi, 0.0F, DRAVOLIOVisualInteractionOverlayShape.Closed)

        Dim highlightColor = ColorMath.Mix(rimColor, SKColors.White, 0.18F)
        Dim highlightAlpha As Byte = CByte(Math.Min(255.0F, rimColor.Alpha * 0.36F))
        Dim highlightW = Math.Max(hairW * 0.72F, 1.0F)
        ' At least 1px, so the highlight sits inside the primary stroke even at low dpi.
        Dim highlightInset = Math.Max(1.0F * dpi, 1.0F)
        General.DRAVOLIOSurfaceInteractionRing.DrawIdleRim(canvas, pillR, radBase, highlightColor, highlightAlpha, highlightW, dpi, highlightInset, DRAVOLIOVisualInteractionOverlayShape.Closed)
    End Sub

    ''' <summary>
    ''' Builds the indicator in layers on one per-corner round rect. The order is base gradient,
    ''' wash, top gloss, a multiply shadow on the lower half, a radial glow, then two rim strokes,
    ''' each painted over the last.
    ''' </summary>
    Private Sub DrawIndicatorMaterialPerCorner(
            ByVal canvas As SKCanvas,
            ByVal r As SKRect,
            ByVal dpi As Single,
            ByVal radiusPx As Single,
            ByVal segmentIndex As Integer,
            ByVal segmentCount As Integer,
            ByVal fillTop As SKColor,
            ByVal fillBottom As SKColor,
            ByVal fxSpec As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec,
            ByVal hairW As Single,
            ByVal app As IMASAppTheme)

        If canvas Is Nothing OrElse app Is Nothing OrElse r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

        Dim tl As Single, tr As Single, br As Single, bl As Single
        ResolveIndicatorCornerRadii(segmentIndex, segmentCount, radiusPx, tl, tr, br, bl)

        Using rr As SKRoundRect = BuildPerCornerRoundRect(r, tl, tr, br, bl)
            ' === fill base gradient ===
            Using fillShader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, r.Top),
                New SKPoint(r.Left, r.Bottom),
                New SKColor() {ForceOpaque(fillTop).WithAlpha(ResolveBaseAlpha(fillTop)), ForceOpaque(fillBottom).WithAlpha(ResolveBaseAlpha(fillBottom))},
                {0.0F, 1.0F}, SKShaderTileMode.Clamp)

                PrepareIndicatorFillPaint(SKBlendMode.SrcOver)
                _indicatorFillPaint.Shader = fillShader
                canvas.DrawRoundRect(rr, _indicatorFillPaint)
                ' The shader is detached before Using disposes it, so the shared paint is not left
                ' holding a disposed shader.
                _indicatorFillPaint.Shader = Nothing
            End Using

            ' === Wash overlay ===
            If fxSpec.WashAlpha > 0 Then
                PrepareIndicatorFxPaint(SKBlendMode.SrcOver)
                _indicatorFxPaint.Color = fxSpec.WashColor.WithAlpha(fxSpec.WashAlpha)
                canvas.DrawRoundRect(rr, _indicatorFxPaint)
            End If

            ' === inner gloss ===
            If fxSpec.InnerGlossAlpha > 0 Then
                ' Inset is a fraction of height with a 1px floor; height 30 with InnerInsetMul
                ' 0.06 gives 1.8px on every side.
                Dim insetPx = Math.Max(1.0F, r.Height * Math.Max(0.0F, fxSpec.InnerInsetMul))
                Dim innerR = r
                innerR.Inflate(-insetPx, -insetPx)

                If innerR.Width > 2.0F AndAlso innerR.Height > 2.0F Then
                    ' Each inner radius is derived from its own outer corner and the inset, so the
                    ' gloss keeps the indicator's per-corner shape.
                    Dim innerTl = CornerRadii.ResolveInsetRadiusPx(tl, insetPx)
                    Dim innerTr = CornerRadii.ResolveInsetRadiusPx(tr, insetPx)
                    Dim innerBr = CornerRadii.ResolveInsetRadiusPx(br, insetPx)
                    Dim innerBl = CornerRadii.ResolveInsetRadiusPx(bl, insetPx)

                    Using innerRR As SKRoundRect = BuildPerCornerRoundRect(innerR, innerTl, innerTr, innerBr, innerBl)
                        ' The gloss fades from its alpha to fully transparent over this fraction
                        ' of the inner height. The fraction is clamped to 0.05..0.95, so with
                        ' height 28 and 0.24 it fades out 6.72px below the inner top.
                        Dim fadeT = Math.Max(0.05F, Math.Min(0.95F, fxSpec.InnerGlossFadeT))
                        Dim glossBottom = innerR.Top + innerR.Height * fadeT

                        Using glossShader As SKShader = SKShader.CreateLinearGradient(
                            New SKPoint(innerR.Left, innerR.Top),
                            New SKPoint(innerR.Left, glossBottom),
                            New SKColor() {fxSpec.InnerGlossColor.WithAlpha(fxSpec.InnerGlossAlpha), fxSpec.InnerGlossColor.WithAlpha(CByte(0))},
                            {0.0F, 1.0F}, SKShaderTileMode.Clamp)

                            PrepareIndicatorFxPaint(SKBlendMode.SrcOver)
                            _indicatorFxPaint.Shader = glossShader
                            canvas.DrawRoundRect(innerRR, _indicatorFxPaint)
                            _indicatorFxPaint.Shader = Nothing
                        End Using
                    End Using
                End If
            End If

            ' The shadow starts 46% down the rect and darkens toward the bottom through Multiply.
            ' With top 0 and height 40 it starts at 18.4, reaches alpha 18 near 30.9 and alpha 34
            ' at the bottom.
            Dim topShadowStart = r.Top + r.Height * 0.46F
            Using topShadowShader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(r.Left, topShadowStart),
                New SKPoint(r.Left, r.Bottom),
                New SKColor() {
                    DRAVOLIOAppThemeContracts.Foundation(app).Surface.ShadowBase.WithAlpha(CByte(0)),
                    DRAVOLIOAppThemeContracts.Foundation(app).Surface.ShadowBase.WithAlpha(CByte(18)),
                    DRAVOLIOAppThemeContracts.Foundation(app).Surface.ShadowBase.WithAlpha(CByte(34))
                },
                {0.0F, 0.58F, 1.0F},
                SKShaderTileMode.Clamp)

                PrepareIndicatorFxPaint(SKBlendMode.Multiply)
                _indicatorFxPaint.Shader = topShadowShader
                canvas.DrawRoundRect(rr, _indicatorFxPaint)
                _indicatorFxPaint.Shader = Nothing
                ' Restores SrcOver after the multiply layer so the paint is not left in Multiply.
                _indicatorFxPaint.BlendMode = SKBlendMode.SrcOver
            End Using

            ' The glow centre sits at 38% of the height, and its radius is the larger of 55% width
            ' or 82% height; an 80x30 indicator gets max(44, 24.6) = 44.
            Dim midX = r.MidX
            Dim midY = r.Top + r.Height * 0.38F
            Dim midRadius = Math.Max(r.Width * 0.55F, r.Height * 0.82F)
            Using rimGlowShader As SKShader = SKShader.CreateRadialGradient(
                New SKPoint(midX, midY),
                midRadius,
                New SKColor() {
                    ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandSilverSoft, SKColors.White, 0.18F).WithAlpha(CByte(18)),
                    ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandHighlight, DRAVOLIOAppThemeContracts.Foundation(app).Surface.MaterialWash, 0.32F).WithAlpha(CByte(6)),
                    SKColors.Transparent
                },
                {0.0F, 0.58F, 1.0F},
                SKShaderTileMode.Clamp)

                PrepareIndicatorFxPaint(SKBlendMode.SrcOver)
                _indicatorFxPaint.Shader = rimGlowShader
                canvas.DrawRoundRect(rr, _indicatorFxPaint)
                _indicatorFxPaint.Shader = Nothing
            End Using

            ' Two strokes share one round rect: a hairline-width brand rim at alpha 92, then a
            ' thinner, whiter highlight at alpha 72 on top.
            Dim rimColor = ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandHighlight, SKColors.White, 0.14F)
            PrepareIndicatorStrokePaint(Math.Max(hairW, 1.0F), rimColor.WithAlpha(CByte(92)))
            canvas.DrawRoundRect(rr, _indicatorStrokePaint)

            Dim highlightRim = ColorMath.Mix(rimColor, SKColors.White, 0.22F)
            Dim highlightAlphaSeg As Byte = CByte(72)
            Dim highlightWidthSeg = Math.Max(hairW * 0.75F, 1.0F)
            PrepareIndicatorStrokePaint(highlightWidthSeg, highlightRim.WithAlpha(highlightAlphaSeg))
            canvas.DrawRoundRect(rr, _indicatorStrokePaint)
        End Using
    End Sub

    ''' <summary>
    ''' Resets every property an earlier layer could have changed, so layer order cannot leak state.
    ''' </summary>
    Private Sub PrepareIndicatorFillPaint(Optional ByVal blendMode As SKBlendMode = SKBlendMode.SrcOver)
        _indicatorFillPaint.IsAntialias = True
        _indicatorFillPaint.IsDither = True
        _indicatorFillPaint.Style = SKPaintStyle.Fill
        _indicatorFillPaint.Color = SKColors.White
        _indicatorFillPaint.Shader = Nothing
        _indicatorFillPaint.ImageFilter = Nothing
        _indicatorFillPaint.BlendMode = blendMode
    End Sub

    ''' <summary>
    ''' Same reset for the effect paint; callers then set either Color or Shader before drawing.
    ''' </summary>
    Private Sub PrepareIndicatorFxPaint(Optional ByVal blendMode As SKBlendMode = SKBlendMode.SrcOver)
        _indicatorFxPaint.IsAntialias = True
        _indicatorFxPaint.IsDither = True
        _indicatorFxPaint.Style = SKPaintStyle.Fill
        _indicatorFxPaint.Color = SKColors.White
        _indicatorFxPaint.Shader = Nothing
        _indicatorFxPaint.ImageFilter = Nothing
        _indicatorFxPaint.BlendMode = blendMode
    End Sub

    Private Sub PrepareIndicatorStrokePaint(ByVal strokeWidth As Single, ByVal color As SKColor)
        _indicatorStrokePaint.IsAntialias = True
        _indicatorStrokePaint.IsDither = True
        _indicatorStrokePaint.Style = SKPaintStyle.Stroke
        _indicatorStrokePaint.StrokeJoin = SKStrokeJoin.Round
        _indicatorStrokePaint.StrokeCap = SKStrokeCap.Round
        ' Width is floored at 0.1 because a zero stroke width in SkiaSharp means a hairline
        ' instead of a scaled stroke.
        _indicatorStrokePaint.StrokeWidth = Math.Max(0.1F, strokeWidth)
        _indicatorStrokePaint.Color = color
        _indicatorStrokePaint.Shader = Nothing
        _indicatorStrokePaint.ImageFilter = Nothing
        _indicatorStrokePaint.BlendMode = SKBlendMode.SrcOver
    End Sub

    ''' <summary>
    ''' Exceptions thrown while disposing are handed to the exception silencer and not rethrown, so
    ''' one failing paint does not stop the others from being released.
    ''' </summary>
    Private Shared Sub SafeDispose(ByVal resource As IDisposable)
        If resource Is Nothing Then Return
        Try
            resource.Dispose()
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(SafeDispose), "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Selectors\SegmentedControl\SegmentedControlPainter.Helpers.vb", 58)
        End Try
    End Sub

End Class

End Namespace
