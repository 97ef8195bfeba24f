Imports JalriRex.Architecture
Imports JalriRex.General
Imports JalriRex.Diagnostics
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Components
    ''' <summary>
    ''' --___________________________________________________________________________________________________________
    ''' 🧩 Class: DRAVOLIOTileVisualPainter
    '''
    ''' 🎯 Purpose:
    '''     DRAVOLIOTilePainter tarafından çağrılan ikincil ressam; tile yüzeyi, repeatable
    '''     yüzey resolver çağrılarını, state-specific transform hesaplarını ve içerik
    '''     çiziminin kendi katmanlarını yürütür.
    '''
    '''     Kart çizimi yalnızca:
    '''     shadow -> base -> interaction overlay -> bitmap/icon
    '''
    '''     sırasıyla uygulanır.
    '''     Head sorumlulukları helper katmanlara ayrılmıştır:
    '''     - DRAVOLIOTileStateResolver → tile yüzeyini ve overlay'i state uyarlamasıyla çözer
    '''     - surface ring aracı → overlay sır katmanı, idle rim ve iç rim çizimleri
    '''
    ''' 🧠 Design:
    '''     • DRAVOLIO-0 state -> evaluated contract -> overlay -> draw bir düz orkestrasyon.
    '''       Override, hover branch, pressed branch, selected branch, focused branch gibi
    '''       sembolik bir davranış sistemi yoktur.
    '''     • Tile state drift değerleri DRAVOLIOTileStateResolver ile tek yerde toplanır.
    '''     • Overlay ring, parent tile yarıçapını değil, inset yüzey yarıçapını kullanır.
    '''     • İç bitmap/icon yolu yalnızca crop ve çizim sorumluluğunu üstlenir;
    '''       content tokens sahipliği burada yoktur.
    '''
    ''' 📞 Called by:
    '''     • DRAVOLIOTilePainter.DrawTile -> DrawTile(...)
    '''
    ''' ⚙️ Behavior:
    '''     • Disabled: tüm etkileşimsiz yörüngeyi koru, overlay pasif
    '''     • Hovered : daha yumuşak yükselme, alt yüzey derinliği zayıflatılmış adım
    '''     • Pressed : içe yaslanma ve iç halkı mikro katılma (press blend, ring görünür)
    '''     • Selected: emphasis + burgacı hissiyat (aktif yüzey kenarlığı ve accent halkası)
    '''     • Focused : yeni state branch oluşturulmayan aksesuar halkası ile odak hissiyatı
    '''
    ''' 💡 Usage Example:
    '''     Dim visual As New DRAVOLIOTileVisualPainter(surfacePrimitives, surfaceShadow)
    '''     ' Assembler (ör. DRAVOLIOTilePainter) loop’unda
    '''     visual.DrawTile(canvas, ctx, contracts(DRAVOLIOTileItemContract), rect, dpi, radius, hover, pressed, sel, bmp, enabled)
    '''
    ''' ⚠️ Rules:
    '''     • Tuning, DRAVOLIO-0 state ve contract rules'u bozmaz; yalnızca görsel hiyerarşi içindir.
    '''     • Dikey drift tuning değerleri DRAVOLIO-0 davranışını bozacak kadar taşıyamaz.
    '''     • DrawTile bir scope kapsamında içerik çizimini siler; transform değişiklikleri save/restore ile haphazardlaşmaz.
    ''' --___________________________________________________________________________________________________________
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTileVisualPainter
        Implements IDisposable

        ''' <summary>
        ''' Dispose releases only _pIcon and leaves these two painters untouched.
        ''' </summary>
        Private ReadOnly _p As SurfacePrimitivesPainter
        Private ReadOnly _shadow As SurfaceShadowPainter

        Private ReadOnly _pIcon As New SKPaint() With {.IsAntialias = True, .IsDither = True, .FilterQuality = SKFilterQuality.High}

        Private _disposed As Boolean

        ''' <summary>
        ''' Nothing throws here at construction instead of failing later during a draw.
        ''' </summary>
        Public Sub New(primitives As SurfacePrimitivesPainter, shadow As SurfaceShadowPainter)
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            If shadow Is Nothing Then Throw New ArgumentNullException(NameOf(shadow))

            _p = primitives
            _shadow = shadow
        End Sub

        ''' <summary>
        ''' Layers go shadow, base gradient, inner lift, idle rim, inner rim, overlay, icon; later
        ''' layers cover earlier ones. Returns silently after Dispose, on missing inputs, or for a
        ''' rect of 1 px or less in either direction.
        ''' </summary>
        Friend Sub DrawTile(canvas As SKCanvas,
                            ctx As ThemeContext,
                            contract As DRAVOLIOResolvedComponentContract,
                            r As SKRect,
                            dpi As Single,
                            radiusPx As Single,
                            isHover As Boolean,
                            isPressed As Boolean,
                            isSel As Boolean,
                            bmp As SKBitmap,
                            enabled As Boolean)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing Then Return
            contract.AssertConsumable()

            Dim app As IAppTheme = ctx.Theme
            If app Is Nothing Then Return
            Dim tileTheme As ITileTheme = ctx.TileTheme
            If tileTheme Is Nothing OrElse tileTheme.Surface Is Nothing Then Return

            ' dpi is sanitised before any size step, so every later multiplication uses the same
            ' value.
            dpi = PixelSnap.SafeDpi(dpi)

            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return

            ' DRAVOLIO-0 base inset semantiği korunur.
            ' Tile yalnızca robust snap sağlar, aggressive inset uygulamaz.
            Dim metrics = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim baseR As SKRect = SurfaceRing.SnapBaseRect(r, metrics)
            ' Checked again on the snapped rect, which is the geometry every layer draws into.
            If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return

            ' DRAVOLIO-0 radius semantiğini koru: base yüzey radius'u yalnızca mevcut çözümleyici üzerinden gelir.
            radiusPx = PixelSnap.SafeRadius(radiusPx)
            ' A positive caller radius wins; only a zero or negative one after SafeRadius is
            ' resolved from the contract.
            If radiusPx <= 0.0F Then
                radiusPx = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseR, dpi)
                radiusPx = PixelSnap.SafeRadius(radiusPx)
            End If

            ' Resolved against the snapped rect, so the shadow offset starts from the base's
            ' geometry.
            Dim stateSpec = DRAVOLIOTileStateResolver.ResolveRenderSpec(ctx, tileTheme, contract, baseR, dpi, enabled, isHover, isPressed, isSel)

            ' Without an app surface no shadow is drawn; the tile itself still is.
            Dim acrylic = app.Surface
            If acrylic IsNot Nothing Then
                ' Drawn before Save, so it lies under the base and outside the restore scope.
                _shadow.DrawLayeredShadow(canvas, stateSpec.ShadowRect, contract, dpi, acrylic)
            End If

            ' RestoreToCount in Finally unwinds this save and any left by the helpers, even when
            ' one of them throws.
            Dim s As Integer = canvas.Save()
            Try
                ' Base fill + state shading — tek çağrıda.
                Dim baseSpec = BuildTileBaseSpec(stateSpec.Surface)
                _p.DrawChipBaseNoShadow(canvas, baseR, radiusPx, dpi, baseSpec)

                ' İçeri lift katmanı (highlight, idle rim, inner rim).
                DrawTileInnerLift(canvas, baseR, radiusPx, dpi, stateSpec.Surface.InnerHighlight)
                DrawTileIdleRim(canvas, baseR, radiusPx, dpi, stateSpec.Surface.BorderHairline)
                DrawTileInnerRim(canvas, baseR, radiusPx, dpi, stateSpec.Surface.BorderInner)

                ' Overlay sır katmanı yalnızca inset yüzeyi takip eder.
                If stateSpec.Overlay.FillEnabled OrElse stateSpec.Overlay.RingEnabled Then
                    ' Drawn after the rims so the state tint covers them.
                    SurfaceRing.DrawOverlay(canvas, baseR, radiusPx, stateSpec.Overlay, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
                End If

                ' Drawn last so no surface layer covers the icon.
                DrawBitmapContent(canvas, baseR, bmp, dpi, stateSpec.IconOffsetY, stateSpec.IconScaleMul)
            Finally
                canvas.RestoreToCount(s)
            End Try
        End Sub

        ''' <summary>
        ''' The gradient gets opaque top and bottom colours with alpha passed separately. A zero
        ''' alpha falls back to 236, 248 or 242, so a fully transparent theme stop still draws. Only
        ''' BaseMid's alpha is passed on, not its colour channels.
        ''' </summary>
        Private Shared Function BuildTileBaseSpec(surface As DRAVOLIOTileStateResolver.ResolvedTileSurface) As SurfacePrimitivesPainter.ChipBaseSpec
            Dim topCol As SKColor = surface.BaseTop
            Dim topAlpha As Byte = If(topCol.Alpha = 0, CType(236, Byte), topCol.Alpha)
            Dim midAlpha As Byte = If(surface.BaseMid.Alpha = 0, CType(248, Byte), surface.BaseMid.Alpha)
            Dim botAlpha As Byte = If(surface.BaseBottom.Alpha = 0, CType(242, Byte), surface.BaseBottom.Alpha)

            Return SurfacePrimitivesPainter.BuildChipBaseSpec(New SKColor(topCol.Red, topCol.Green, topCol.Blue, 255),
                                                   New SKColor(surface.BaseBottom.Red, surface.BaseBottom.Green, surface.BaseBottom.Blue, 255),
                                                   0.55F, topAlpha, midAlpha, botAlpha)
        End Function

        ''' <summary>
        ''' The highlight stroke is inset by max(1, dpi) px: 1 px at dpi 1, 2 px at dpi 2. Its
        ''' radius is recomputed for the inset rect instead of reusing radiusPx.
        ''' </summary>
        Private Shared Sub DrawTileInnerLift(canvas As SKCanvas,
                                             baseR As SKRect,
                                             radiusPx As Single,
                                             dpi As Single,
                                             innerHighlight As SKColor)
            If canvas Is Nothing OrElse baseR.Width <= 2.0F OrElse baseR.Height <= 2.0F OrElse innerHighlight.Alpha <= 0 Then Return

            Dim insetPx As Single = Math.Max(1.0F, 1.0F * dpi)

            Dim r As SKRect = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(baseR, insetPx))
            If r.Width <= 2.0F OrElse r.Height <= 2.0F Then Return

            Dim rr As Single = CornerRadii.ResolveInsetRadiusPx(radiusPx, insetPx)

            Using pInner As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeWidth = Math.Max(1.0F, 0.9F * dpi),
                .Color = innerHighlight,
                .Shader = Nothing
            }
                canvas.DrawRoundRect(r, rr, rr, pInner)
            End Using
        End Sub

        ''' <summary>
        ''' Outer rim; its opacity is the colour's own alpha, so the state alpha changes reach it
        ''' directly.
        ''' </summary>
        Private Shared Sub DrawTileIdleRim(canvas As SKCanvas,
                                           baseR As SKRect,
                                           radiusPx As Single,
                                           dpi As Single,
                                           borderHairline As SKColor)
            If canvas Is Nothing OrElse baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F OrElse borderHairline.Alpha <= 0 Then Return
            SurfaceRing.DrawIdleRim(canvas, baseR, radiusPx, borderHairline, borderHairline.Alpha, Math.Max(1.05F * dpi, 1.0F), dpi, 0.0F, InteractionOverlayShape.Closed)
        End Sub

        Private Shared Sub DrawTileInnerRim(canvas As SKCanvas,
                                            baseR As SKRect,
                                            radiusPx As Single,
                                            dpi As Single,
                                            borderInner As SKColor)
            If canvas Is Nothing OrElse baseR.Width <= 2.0F OrElse baseR.Height <= 2.0F OrElse borderInner.Alpha <= 0 Then Return
            ' Evaluates to 1 px for any finite dpi, so this rim stays 1 px inside the base while
            ' the inner lift moves further in at higher dpi.
            Dim insetPx As Single = Math.Max(0.0F * dpi, 1.0F)
            Dim strokeW As Single = Math.Max(1.05F * dpi, 1.0F)
            Dim r As SKRect = baseR
            r.Inflate(-insetPx, -insetPx)
            r = PixelSnap.SnapRectHalf(r)

            If r.Width <= 2.0F OrElse r.Height <= 2.0F Then Return

            ' Inset katmandaki rim iç yüzeyle aynı frame'i kullanır; böylece mixed-scale fraction
            ' kayması doğrudan corner arc'ta görünmez.
            Dim rr As Single = CornerRadii.ResolveInsetRadiusPx(radiusPx, insetPx)

            Using pInner As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeWidth = strokeW,
                .Color = borderInner,
                .Shader = Nothing
            }
                canvas.DrawRoundRect(r, rr, rr, pInner)
            End Using
        End Sub

        ''' <summary>
        ''' Fits the bitmap in baseR shrunk by 9 × dpi per side (6 inset plus 3 padding). At dpi 1,
        ''' a 64 px tile leaves a 46 px box, and a 32×16 bitmap fits as 46×23 with 11.5 px above and
        ''' below.
        ''' </summary>
        Private Sub DrawBitmapContent(canvas As SKCanvas,
                            baseR As SKRect,
                            bmp As SKBitmap,
                            dpi As Single,
                            offsetY As Single,
                            scaleMul As Single)
            If canvas Is Nothing OrElse bmp Is Nothing OrElse bmp.Width <= 0 OrElse bmp.Height <= 0 Then Return

            Dim iconInset As Single = 6.0F * dpi
            Dim slotMin As Single = 10.0F * dpi
            If Single.IsNaN(iconInset) OrElse Single.IsInfinity(iconInset) OrElse iconInset < 0 Then iconInset = 0.0F
            If Single.IsNaN(slotMin) OrElse Single.IsInfinity(slotMin) OrElse slotMin < 0 Then slotMin = 0.0F
            If iconInset > slotMin Then iconInset = slotMin

            Dim rIcon As SKRect = baseR
            rIcon.Inflate(-iconInset, -iconInset)
            ' Biraz daha rahat hizalama, hover/press state sapmalarını hissettirmez.
            Dim padX As Single = 3.0F * dpi
            ' No clip is set, so this padding is what keeps the hover scale and drift inside the
            ' tile: 46 × 1.02 adds only 0.46 px per side.
            If Single.IsNaN(padX) OrElse Single.IsInfinity(padX) OrElse padX < 0 Then padX = 0.0F
            rIcon.Inflate(-padX, -padX)
            Dim dst As SKRect = AspectFitRect(rIcon, bmp.Width, bmp.Height)
            ' Scaling is about the fitted centre and happens before the offset, so drift never
            ' moves the scale origin.
            If Math.Abs(scaleMul - 1.0F) > 0.0001F Then
                Dim cx As Single = dst.MidX
                Dim cy As Single = dst.MidY
                Dim w As Single = dst.Width * scaleMul
                Dim h As Single = dst.Height * scaleMul
                dst = New SKRect(cx - w / 2.0F, cy - h / 2.0F, cx + w / 2.0F, cy + h / 2.0F)
            End If
            If offsetY <> 0.0F Then
                dst = New SKRect(dst.Left, dst.Top + offsetY, dst.Right, dst.Bottom + offsetY)
            End If

            ' DRAVOLIO bitmap yolunda yarım/yarımenin dışına çıkma yerine
            ' kaynak içeriği baypas etmeden crop etmiyoruz.
            dst = PixelSnap.SnapRectHalf(dst)

            canvas.DrawBitmap(bmp, dst, _pIcon)
        End Sub

        Private Shared Function AspectFitRect(container As SKRect, srcW As Integer, srcH As Integer) As SKRect
            ' Scales up as well as down, so small bitmaps are enlarged to fill the box. Invalid
            ' sizes or a container of 1 px or less return the container unchanged.
            If srcW <= 0 OrElse srcH <= 0 Then Return container

            Dim w As Single = container.Width
            Dim h As Single = container.Height
            If w <= 1.0F OrElse h <= 1.0F Then Return container

            Dim sw As Single = srcW
            Dim sh As Single = srcH
            Dim scale As Single = Math.Min(w / sw, h / sh)
            If Single.IsNaN(scale) OrElse Single.IsInfinity(scale) OrElse scale <= 0.0F Then scale = 1.0F

            Dim targetW As Single = sw * scale
            Dim targetH As Single = sh * scale
            Dim x As Single = container.Left + (w - targetW) * 0.5F
            Dim y As Single = container.Top + (h - targetH) * 0.5F
            Return New SKRect(x, y, x + targetW, y + targetH)
        End Function

        ''' <summary>
        ''' A second call does nothing; afterwards DrawTile returns without drawing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            Try
                _pIcon.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub
    End Class
End Namespace
