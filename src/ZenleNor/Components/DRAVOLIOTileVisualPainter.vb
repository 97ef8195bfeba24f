' Paints one tile onto a Skia canvas in back-to-front layers: shadow, gradient chip base, inner
' highlight stroke, hairline idle rim, inner rim, an optional interaction overlay and finally a
' centered, aspect-fitted bitmap. DrawTile is the only entry point. It checks its inputs, snaps
' the rectangle and radius, and asks DRAVOLIOTileStateResolver for a render spec from the enabled,
' hover, pressed and selected flags. It then passes the spec's colors to the private helpers. The
' three SKPaint fields are reused and overwritten on every call, so calls sharing one instance
' share that state. After Dispose, DrawTile draws nothing.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Theming

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOTileVisualPainter
    Implements IDisposable

    ''' <summary>
    ''' Injected collaborators; Dispose does not release them, so whoever supplied them keeps
    ''' ownership.
    ''' </summary>
    Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter
    Private ReadOnly _shadow As DRAVOLIOShadowPainter

    ''' <summary>
    ''' High filter quality makes the bitmap resample smoothly when DrawBitmap scales it into a rect
    ''' of a different size.
    ''' </summary>
    Private ReadOnly _pIcon As New SKPaint() With {.IsAntialias = True, .IsDither = True, .FilterQuality = SKFilterQuality.High}
    ''' <summary>
    ''' The stroke paints get their width, color and shader set on every draw; clearing Shader each
    ''' time makes the solid color the one that is painted.
    ''' </summary>
    Private ReadOnly _pInnerLift As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round, .Shader = Nothing}
    Private ReadOnly _pInnerRim As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round, .Shader = Nothing}

    ''' <summary>
    ''' Set once by Dispose; it makes Dispose idempotent and turns DrawTile into a no-op.
    ''' </summary>
    Private _disposed As Boolean

    Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter, shadow As DRAVOLIOShadowPainter)
        If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
        If shadow Is Nothing Then Throw New ArgumentNullException(NameOf(shadow))
        _primitives = primitives
        _shadow = shadow
    End Sub

    ''' <summary>
    ''' A null canvas, context, contract, theme or tile surface, or a rect that snaps to 1px or
    ''' less, makes the call return silently without drawing. A radiusPx that is zero or negative
    ''' after sanitizing falls back to the contract's resolved surface radius.
    ''' </summary>
    Friend Sub DrawTile(canvas As SKCanvas,
                        ctx As JalriRexContext,
                        contract As DRAVOLIOResolvedComponentContract,
                        r As SKRect,
                        dpi As Single,
                        radiusPx As Single,
                        isHover As Boolean,
                        isPressed As Boolean,
                        isSel As Boolean,
                        bmp As SKBitmap,
                        enabled As Boolean)

        If _disposed Then Return
        If canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing Then Return
        ' Runs before any pixels are drawn, so a contract that is not usable stops the paint
        ' before it starts.
        contract.AssertConsumable()

        Dim app = ctx.Theme
        If app Is Nothing Then Return
        Dim tileTheme = ctx.TileTheme
        If tileTheme Is Nothing OrElse tileTheme.Surface Is Nothing Then Return

        dpi = PixelSnap.SafeDpi(dpi)
        If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

        Dim met = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
        ' The same snapped base rect feeds the chip, both rims, the overlay and the bitmap, so
        ' every layer shares one geometry.
        Dim baseR = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, met)
        If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return

        radiusPx = PixelSnap.SafeRadius(radiusPx)
        If radiusPx <= 0.0F Then
            radiusPx = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseR, dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)
        End If

        Dim spec = DRAVOLIOTileStateResolver.ResolveRenderSpec(
            ctx,
            tileTheme,
            contract,
            baseR,
            dpi,
            enabled,
            isHover,
            isPressed,
            isSel)

        ' The shadow uses the spec's ShadowRect rather than baseR and is drawn before Save, and
        ' only when the app theme's foundation defines a surface.
        Dim foundation = DRAVOLIOAppThemeContracts.Foundation(app).Surface
        If foundation IsNot Nothing Then
            _shadow.DrawLayeredShadow(canvas, spec.ShadowRect, contract, dpi, foundation)
        End If

        ' RestoreToCount in Finally puts the canvas back to its earlier save depth even if a layer
        ' throws, so no clip or transform set by a layer reaches the caller.
        Dim save = canvas.Save()
        Try
            Dim baseStyle = BuildTileBaseSpec(spec.Surface)
            _primitives.DrawChipBaseNoShadow(canvas, baseR, radiusPx, dpi, baseStyle)

            ' Order matters: each stroke paints over the previous one, so the inner rim sits above
            ' the hairline, which sits above the highlight.
            DrawTileInnerLift(canvas, baseR, radiusPx, dpi, spec.Surface.InnerHighlight)
            DrawTileIdleRim(canvas, baseR, radiusPx, dpi, spec.Surface.BorderHairline)
            DrawTileInnerRim(canvas, baseR, radiusPx, dpi, spec.Surface.BorderInner)

            If spec.Overlay.FillEnabled OrElse spec.Overlay.RingEnabled Then
                DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, baseR, radiusPx, spec.Overlay, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            End If

            ' The bitmap is drawn last so the overlay fill never covers the icon.
            DrawBitmapContent(canvas, baseR, bmp, dpi, spec.IconOffsetY, spec.IconScaleMul)

        Finally
            canvas.RestoreToCount(save)
        End Try
    End Sub

    ''' <summary>
    ''' Colors are rebuilt as fully opaque and their alphas are passed separately. A zero alpha
    ''' counts as unset and becomes 236, 248 or 242, so a fully transparent theme stop still gives a
    ''' visible base.
    ''' </summary>
    Private Shared Function BuildTileBaseSpec(surface As DRAVOLIOTileStateResolver.ResolvedTileSurface) As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec
        Dim topA = If(surface.BaseTop.Alpha = 0, CByte(236), surface.BaseTop.Alpha)
        Dim midA = If(surface.BaseMid.Alpha = 0, CByte(248), surface.BaseMid.Alpha)
        Dim botA = If(surface.BaseBottom.Alpha = 0, CByte(242), surface.BaseBottom.Alpha)

        Return DRAVOLIOVisualPrimitivesPainter.BuildChipBaseSpec(
            New SKColor(surface.BaseTop.Red, surface.BaseTop.Green, surface.BaseTop.Blue, 255),
            New SKColor(surface.BaseBottom.Red, surface.BaseBottom.Green, surface.BaseBottom.Blue, 255),
            0.55F,
            topA,
            midA,
            botA)
    End Function

    ''' <summary>
    ''' Strokes a rounded rect inset by w = max(1, dpi) with the radius reduced to match. At dpi
    ''' 1.5, the inset is 1.5 and the stroke is 1.35 wide. A fully transparent highlight, or an
    ''' inset rect of 2px or less, draws nothing.
    ''' </summary>
    Private Sub DrawTileInnerLift(canvas As SKCanvas, baseR As SKRect, radiusPx As Single, dpi As Single, innerHighlight As SKColor)
        If canvas Is Nothing Then Return
        If baseR.Width <= 2.0F OrElse baseR.Height <= 2.0F OrElse innerHighlight.Alpha <= 0 Then Return

        Dim w As Single = Math.Max(1.0F, 1.0F * dpi)
        Dim insetR = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(baseR, w))
        If insetR.Width <= 2.0F OrElse insetR.Height <= 2.0F Then Return
        Dim rr As Single = CornerRadii.ResolveInsetRadiusPx(radiusPx, w)

        _pInnerLift.StrokeWidth = Math.Max(1.0F, 0.9F * dpi)
        _pInnerLift.Color = innerHighlight
        _pInnerLift.Shader = Nothing
        canvas.DrawRoundRect(insetR, rr, rr, _pInnerLift)
    End Sub

    ''' <summary>
    ''' Draws a closed hairline around the full base rect using the color's own alpha. The width is
    ''' max(1.05·dpi, 1), so it is 1.05 at dpi 1 and 2.1 at dpi 2.
    ''' </summary>
    Private Shared Sub DrawTileIdleRim(canvas As SKCanvas, baseR As SKRect, radiusPx As Single, dpi As Single, borderHairline As SKColor)
        If canvas Is Nothing Then Return
        If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F OrElse borderHairline.Alpha <= 0 Then Return

        DRAVOLIOSurfaceInteractionRing.DrawIdleRim(
            canvas,
            baseR,
            radiusPx,
            borderHairline,
            borderHairline.Alpha,
            Math.Max(1.05F * dpi, 1.0F),
            dpi,
            0.0F,
            DRAVOLIOVisualInteractionOverlayShape.Closed)
    End Sub

    Private Sub DrawTileInnerRim(canvas As SKCanvas, baseR As SKRect, radiusPx As Single, dpi As Single, borderInner As SKColor)
        If canvas Is Nothing Then Return
        If baseR.Width <= 2.0F OrElse baseR.Height <= 2.0F OrElse borderInner.Alpha <= 0 Then Return

        ' The first Max argument is always zero, so the inset is always 1px whatever the dpi; only
        ' the stroke width grows with dpi.
        Dim inset As Single = Math.Max(0.0F * dpi, 1.0F)
        Dim width As Single = Math.Max(1.05F * dpi, 1.0F)
        Dim rr = baseR
        rr.Inflate(-inset, -inset)
        rr = PixelSnap.SnapRectHalf(rr)
        If rr.Width <= 2.0F OrElse rr.Height <= 2.0F Then Return

        Dim cr = CornerRadii.ResolveInsetRadiusPx(radiusPx, inset)

        _pInnerRim.StrokeWidth = width
        _pInnerRim.Color = borderInner
        _pInnerRim.Shader = Nothing
        canvas.DrawRoundRect(rr, cr, cr, _pInnerRim)
    End Sub

    ''' <summary>
    ''' Shrinks baseR by 6·dpi and then by another 3·dpi per side, fits the bitmap inside, scales it
    ''' about its center by scaleMul and shifts it down by offsetY. At dpi 1, a 64×64 tile leaves a
    ''' 46×46 box, and a 100×50 bitmap lands as 46×23, centered vertically.
    ''' </summary>
    Private Sub DrawBitmapContent(canvas As SKCanvas, baseR As SKRect, bmp As SKBitmap, dpi As Single, offsetY As Single, scaleMul As Single)
        If canvas Is Nothing OrElse bmp Is Nothing Then Return

        Dim info = bmp.Info
        Dim srcW = info.Width
        Dim srcH = info.Height
        If srcW <= 0 OrElse srcH <= 0 Then Return

        Dim padOuter As Single = 6.0F * dpi
        Dim padInner As Single = 10.0F * dpi
        ' Avoid NaN / infinity propagation in padding calculations.
        If Single.IsNaN(padOuter) OrElse Single.IsInfinity(padOuter) OrElse padOuter < 0.0F Then padOuter = 0.0F
        If Single.IsNaN(padInner) OrElse Single.IsInfinity(padInner) OrElse padInner < 0.0F Then padInner = 0.0F
        If padOuter > padInner Then padOuter = padInner
        Dim content = baseR
        content.Inflate(-padOuter, -padOuter)
        Dim innerPad As Single = 3.0F * dpi
        ' Avoid NaN / infinity propagation in padding calculations.
        If Single.IsNaN(innerPad) OrElse Single.IsInfinity(innerPad) OrElse innerPad < 0.0F Then innerPad = 0.0F
        content.Inflate(-innerPad, -innerPad)

        Dim drawRect = AspectFitRect(content, srcW, srcH)
        ' Scale factors within 0.0001 of 1 skip the rebuild and leave the fitted rect unchanged.
        If Math.Abs(scaleMul - 1.0F) > 0.0001F Then
            Dim cx As Single = drawRect.MidX
            Dim cy As Single = drawRect.MidY
            Dim nw As Single = drawRect.Width * scaleMul
            Dim nh As Single = drawRect.Height * scaleMul
            drawRect = New SKRect(cx - nw / 2.0F, cy - nh / 2.0F, cx + nw / 2.0F, cy + nh / 2.0F)
        End If
        If offsetY <> 0.0F Then
            drawRect = New SKRect(drawRect.Left, drawRect.Top + offsetY, drawRect.Right, drawRect.Bottom + offsetY)
        End If
        drawRect = PixelSnap.SnapRectHalf(drawRect)

        canvas.DrawBitmap(bmp, drawRect, _pIcon)
        ' Keeps the bitmap reachable until the draw call has returned.
        GC.KeepAlive(bmp)
    End Sub

    ''' <summary>
    ''' Uses one uniform scale, min(cw/fw, ch/fh), and centers the result, so the bitmap can grow as
    ''' well as shrink. A 46×46 box and a 100×50 source give s = 0.46, a 46×23 rect and an 11.5 top
    ''' offset. A container of 1px or less is returned unchanged.
    ''' </summary>
    Private Shared Function AspectFitRect(container As SKRect, srcW As Integer, srcH As Integer) As SKRect
        If srcW <= 0 OrElse srcH <= 0 Then Return container

        Dim cw As Single = container.Width
        Dim ch As Single = container.Height
        If cw <= 1.0F OrElse ch <= 1.0F Then Return container

        Dim fw As Single = CSng(srcW)
        Dim fh As Single = CSng(srcH)
        Dim s As Single = Math.Min(cw / fw, ch / fh)
        ' Falls back to the bitmap's native size if the ratio comes out non-finite or
        ' non-positive.
        If Single.IsNaN(s) OrElse Single.IsInfinity(s) OrElse s <= 0.0F Then s = 1.0F

        Dim dw As Single = fw * s
        Dim dh As Single = fh * s
        Dim l As Single = container.Left + (cw - dw) * 0.5F
        Dim t As Single = container.Top + (ch - dh) * 0.5F
        Return New SKRect(l, t, l + dw, t + dh)
    End Function

    ''' <summary>
    ''' Each paint is disposed in its own Try, so a failure in one still lets the others be
    ''' released. Failures go to the exception silencer instead of propagating.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        Try : _pIcon.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing) : End Try
        Try : _pInnerLift.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing) : End Try
        Try : _pInnerRim.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing) : End Try
    End Sub
End Class
End Namespace
