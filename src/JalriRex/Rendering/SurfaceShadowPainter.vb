' Paints blurred rounded-rectangle shadows behind surfaces with SkiaSharp in three kinds (a single
' outer shadow, a two-layer layered shadow and a two-layer card shadow), plus an inner halo stroke
' that is not cached. Each kind goes through a chain of overloads. The theme overload resolves a
' shadow color and a spec from the contract. The contract overload maps the bounds to the base
' rectangle and corner radius. The pixel overload cleans the color, checks that kind's
' single-entry cache and draws the cached bitmap offset by its pad. On a cache miss the blurred
' shape is rendered once into an offscreen surface sized to the shape plus a blur margin, so later
' frames at the same size reuse that one image. The Shared Compute…PadPx functions repeat the pad
' formula so callers can reserve room outside the surface, and colors pass through HSL helpers
' that pin them to dark, low-saturation tones.
Option Strict On
Option Explicit On
Option Infer Off

Imports JalriRex.Architecture
Imports JalriRex.Diagnostics
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Values
Imports Color = JalriRex.Values.Color
Imports SkiaSharp

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Theme-aware renderer for SurfaceLayer container shadows.
    ''' Emits only blur drop shadows to match DRAVOLIOButton: outer contact/soft shadows plus inset halo.
    ''' </summary>
    Friend NotInheritable Class SurfaceShadowPainter
        Implements IDisposable

        ''' <summary>
        ''' Set once by Dispose. Every draw method checks it first and returns without drawing. The
        ''' Shared pad helpers cannot see it and keep working after disposal.
        ''' </summary>
        Private _disposed As Boolean
        ''' <summary>
        ''' Takes the field by reference, so the caller's cache slot is cleared to Nothing even if
        ''' Dispose throws. The cache checks then find no image and rebuild on the next draw.
        ''' </summary>
        Private Shared Sub SafeDisposeImage(ByRef img As SKImage)
            If img Is Nothing Then Exit Sub
            Try
                img.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            Finally
                img = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Fill paint used only by RebuildOuter. Its blur mask filter is attached for one draw and
        ''' reset afterwards, so the paint never carries a blur from one rebuild into the next.
        ''' </summary>
        Private ReadOnly _buildFill As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }
        ''' <summary>
        ''' Stroke paint for the inner halo. StrokeWidth, color and blur are all set on every
        ''' DrawInnerHalo call, so nothing from an earlier call carries into the next.
        ''' </summary>
        Private ReadOnly _haloPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeJoin = SKStrokeJoin.Round,
            .StrokeCap = SKStrokeCap.Round
        }
        ''' <summary>
        ''' Fill paint shared by RebuildLayered and RebuildCard. Both set color, blend mode and mask
        ''' filter before each layer, so neither rebuild depends on what the other left on it.
        ''' </summary>
        Private ReadOnly _tmpFill As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }

        ' ------- Outer shadow cache -------
        Private _img As SKImage = Nothing
        ''' <summary>
        ''' In the outer cache, _img is the pre-blurred shadow bitmap and _pad is how far that
        ''' bitmap extends beyond the surface on the left and top. _offsetY is an extra draw shift
        ''' that stays 0 because the Y offset is baked into the bitmap.
        ''' </summary>
        Private _pad As Integer = 0
        Private _offsetY As Integer = 0
        ''' <summary>
        ''' Key of the last outer build. Floating values are stored as CInt(value*100), so dpi 1.25
        ''' becomes 125 and changes smaller than about 0.01 do not trigger a rebuild. The Nothing
        ''' image forces the first build regardless of these -1 starting values.
        ''' </summary>
        Private _lastW As Integer = -1
        Private _lastH As Integer = -1
        Private _lastDpi100 As Integer = -1
        Private _lastRadius100 As Integer = -1
        Private _lastBase As SKColor = Nothing
        Private _lastSigma100 As Integer = -1
        Private _lastOffY100 As Integer = -1
        Private _lastAlpha As Integer = -1

        ' ------- Outer layered shadow cache -------
        Private _layerImg As SKImage = Nothing
        ''' <summary>
        ''' Same layout as the outer cache, but keyed on the sigma, offset and alpha of both layers.
        ''' It holds only one entry, so alternating two different sizes through one instance
        ''' rebuilds on every call.
        ''' </summary>
        Private _layerPad As Integer = 0
        Private _layerOffsetY As Integer = 0
        Private _layerLastW As Integer = -1
        Private _layerLastH As Integer = -1
        Private _layerLastDpi100 As Integer = -1
        Private _layerLastRadius100 As Integer = -1
        Private _layerLastBase As SKColor = Nothing
        Private _layerLastSigA100 As Integer = -1
        Private _layerLastOffA100 As Integer = -1
        Private _layerLastAlA As Integer = -1
        Private _layerLastSigB100 As Integer = -1
        Private _layerLastOffB100 As Integer = -1
        Private _layerLastAlB As Integer = -1

        ' ------- Card shadow cache -------
        Private _cardImg As SKImage = Nothing
        ''' <summary>
        ''' Card cache with the same single-entry layout and key as the layered cache. Because it is
        ''' separate, a card shadow and a layered shadow drawn for the same surface do not evict
        ''' each other.
        ''' </summary>
        Private _cardPad As Integer = 0
        Private _cardOffsetY As Integer = 0
        Private _cardLastW As Integer = -1
        Private _cardLastH As Integer = -1
        Private _cardLastDpi100 As Integer = -1
        Private _cardLastRadius100 As Integer = -1
        Private _cardLastBase As SKColor = Nothing
        Private _cardLastSigA100 As Integer = -1
        Private _cardLastOffA100 As Integer = -1
        Private _cardLastAlA As Integer = -1
        Private _cardLastSigB100 As Integer = -1
        Private _cardLastOffB100 As Integer = -1
        Private _cardLastAlB As Integer = -1

        ''' <summary>
        ''' Repeat calls return at once because the flag is set before anything is released. Each
        ''' paint is disposed in its own Try, so a failure in one does not skip the rest. Exceptions
        ''' are passed to DRAVOLIOExceptionSilencer.Swallow and not rethrown.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            SafeDisposeImage(_img)
            SafeDisposeImage(_layerImg)
            SafeDisposeImage(_cardImg)

            Try
                _buildFill.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _haloPaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

            Try
                _tmpFill.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Emits one or two layered blur-only soft shadows behind a container surface.
        ''' </summary>
        Public Sub DrawShadow(canvas As SKCanvas,
                              r As SKRect,
                              contract As DRAVOLIOResolvedComponentContract,
                              dpi As Single,
                              surfaceTheme As IAcrylicSurfaceTheme)
            ' The contract checks run here, before the _disposed test in the next overload, so a
            ' null contract throws even on a disposed painter. The color from ResolveShadowBase is
            ' cleaned again further down the chain.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            Dim shadowBase As SKColor = ResolveShadowBase(surfaceTheme)
            Dim spec As ShadowSpec = DRAVOLIOShadowResolver.ResolveOuter(contract)
            DrawShadow(canvas, r, contract, dpi, shadowBase, spec)
        End Sub

        ''' <summary>
        ''' Maps the caller's rectangle to the base rectangle through
        ''' SurfacePrimitivesPainter.TryResolveBaseRect and takes the corner radius from the
        ''' contract, so the shadow follows the base shape rather than the raw bounds. If no base
        ''' rectangle can be resolved, nothing is drawn.
        ''' </summary>
        Public Sub DrawShadow(canvas As SKCanvas,
                                             r As SKRect,
                                             contract As DRAVOLIOResolvedComponentContract,
                                             dpi As Single,
                                             shadowBase As SKColor,
                                             spec As ShadowSpec)
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' Rectangles 1 px or thinner in either direction are skipped before any contract work.
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub
            contract.AssertConsumable()

            dpi = PixelSnap.SafeDpi(dpi)

            Dim metrics As SurfaceRing.Metrics
            Dim baseR As SKRect

            If Not SurfacePrimitivesPainter.TryResolveBaseRect(r, dpi, metrics, baseR) Then Exit Sub
            Dim rPx As Single = DRAVOLIORadiusResolver.ResolveShadowPx(contract, baseR, dpi)
            DrawShadow(canvas, baseR, rPx, dpi, shadowBase, spec)
        End Sub

        ''' <summary>
        ''' Draws the layered shadow stack: deep contact plus soft ambient layer.
        ''' </summary>
        Public Sub DrawLayeredShadow(canvas As SKCanvas,
                                                     r As SKRect,
                                                     contract As DRAVOLIOResolvedComponentContract,
                                                     dpi As Single,
                                                     surfaceTheme As IAcrylicSurfaceTheme)
            ' Same resolve-then-delegate order as the single-shadow theme overload, using the
            ' layered spec from DRAVOLIOShadowResolver.ResolveLayered.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            Dim shadowBase As SKColor = ResolveShadowBase(surfaceTheme)
            Dim spec As LayeredShadowSpec = DRAVOLIOShadowResolver.ResolveLayered(contract)
            DrawLayeredShadow(canvas, r, contract, dpi, shadowBase, spec)
        End Sub

        ''' <summary>
        ''' Shares the guards and base-rectangle steps of the contract DrawShadow overload, then
        ''' hands the resolved rectangle and contract radius to the pixel-level layered drawer.
        ''' </summary>
        Public Sub DrawLayeredShadow(canvas As SKCanvas,
                                   r As SKRect,
                                   contract As DRAVOLIOResolvedComponentContract,
                                   dpi As Single,
                                   shadowBase As SKColor,
                                   spec As LayeredShadowSpec)
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub
            contract.AssertConsumable()

            dpi = PixelSnap.SafeDpi(dpi)

            Dim metrics As SurfaceRing.Metrics
            Dim baseR As SKRect

            If Not SurfacePrimitivesPainter.TryResolveBaseRect(r, dpi, metrics, baseR) Then Exit Sub
            Dim rPx As Single = DRAVOLIORadiusResolver.ResolveShadowPx(contract, baseR, dpi)

            DrawLayeredShadow(canvas, baseR, rPx, dpi, shadowBase, spec)
        End Sub

        ''' <summary>
        ''' secondary only reaches DRAVOLIOShadowResolver.ResolveCard; nothing else in this path
        ''' depends on it. Otherwise this mirrors the other theme overloads.
        ''' </summary>
        Public Sub DrawCardShadow(canvas As SKCanvas,
                                                  r As SKRect,
                                                  contract As DRAVOLIOResolvedComponentContract,
                                                  dpi As Single,
                                                  surfaceTheme As IAcrylicSurfaceTheme,
                                                  Optional secondary As Boolean = False)
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            Dim shadowBase As SKColor = ResolveShadowBase(surfaceTheme)
            Dim spec As CardShadowSpec = DRAVOLIOShadowResolver.ResolveCard(contract, secondary)
            DrawCardShadow(canvas, r, contract, dpi, shadowBase, spec)
        End Sub


        ''' <summary>
        ''' Same guard and base-rectangle resolution as the other contract overloads, ending in the
        ''' pixel-level card drawer.
        ''' </summary>
        Public Sub DrawCardShadow(canvas As SKCanvas,
                         r As SKRect,
                         contract As DRAVOLIOResolvedComponentContract,
                         dpi As Single,
                         shadowBase As SKColor,
                         spec As CardShadowSpec)
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub
            contract.AssertConsumable()

            dpi = PixelSnap.SafeDpi(dpi)

            Dim metrics As SurfaceRing.Metrics
            Dim baseR As SKRect

            If Not SurfacePrimitivesPainter.TryResolveBaseRect(r, dpi, metrics, baseR) Then Exit Sub
            Dim rPx As Single = DRAVOLIORadiusResolver.ResolveShadowPx(contract, baseR, dpi)
            DrawCardShadow(canvas, baseR, rPx, dpi, shadowBase, spec)
        End Sub
        ''' <summary>
        ''' Draws a blur-only drop shadow using resolved shadow metrics.
        ''' </summary>
        Public Sub DrawShadow(canvas As SKCanvas,
                                                     r As SKRect,
                                                     radiusPx As Single,
                                                     dpi As Single,
                                                     shadowBase As SKColor,
                                                     spec As ShadowSpec)
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub
            dpi = PixelSnap.SafeDpi(dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)
            ' A zero alpha, or a sigma at or below 0.001 dip, draws nothing and leaves the cache
            ' untouched. This matches the 0 that ComputeOuterShadowPadPx returns for the same
            ' spec.
            If spec.Alpha = 0 OrElse spec.SigmaDip <= 0.001F Then Exit Sub

            ' The bitmap size comes from the truncated rectangle size, so a 120.7 x 40.2 rectangle
            ' builds a 120 x 40 shape. Position is not part of the key, so a moved surface reuses
            ' the same image.
            Dim bw As Integer = Math.Max(1, CInt(r.Width))
            Dim bh As Integer = Math.Max(1, CInt(r.Height))
            Dim dpi100 As Integer = CInt(dpi * 100.0F)
            Dim rad100 As Integer = CInt(radiusPx * 100.0F)
            Dim sigPx As Single = spec.SigmaDip * dpi
            Dim offY As Single = spec.OffsetYDip * dpi
            Dim sig100 As Integer = CInt(sigPx * 100.0F)
            Dim off100 As Integer = CInt(offY * 100.0F)
            Dim alpha As Integer = spec.Alpha
            ' The color is cleaned to saturation at most 0.14 and lightness 0.06–0.18 before the
            ' key check. Different inputs that clean to the same color therefore share one cached
            ' image.
            Dim baseClean As SKColor = CleanShadowColor(shadowBase, 0.14F)
            ' Any difference in size, dpi, radius, cleaned color, sigma, offset or alpha rebuilds
            ' the image. The key fields are written only after RebuildOuter returns.
            If _img Is Nothing OrElse
               bw <> _lastW OrElse bh <> _lastH OrElse
               dpi100 <> _lastDpi100 OrElse rad100 <> _lastRadius100 OrElse
               _lastBase <> baseClean OrElse sig100 <> _lastSigma100 OrElse
               off100 <> _lastOffY100 OrElse Not (_lastAlpha = alpha) Then
                RebuildOuter(bw, bh, radiusPx, dpi, baseClean, spec)
                _lastW = bw
                _lastH = bh
                _lastDpi100 = dpi100
                _lastRadius100 = rad100
                _lastBase = baseClean
                _lastSigma100 = sig100
                _lastOffY100 = off100
                _lastAlpha = alpha
            End If

            If _img Is Nothing Then Exit Sub

            ' The bitmap's origin sits pad pixels left of and above the surface, and the Y offset
            ' is already inside the bitmap. For example, a surface at (100, 50) with pad 21 draws
            ' the image at (79, 29).
            canvas.DrawImage(_img, r.Left - _pad, r.Top - _pad + _offsetY)
        End Sub

        ''' <summary>
        ''' Releases the old bitmap and sizes a transparent surface to the shape plus pad on every
        ''' side, plus room below for the offset. It then draws one blurred rounded rectangle
        ''' shifted down by the offset and keeps a snapshot.
        ''' </summary>
        Private Sub RebuildOuter(w As Integer, h As Integer, radiusPx As Single, dpi As Single, shadowBase As SKColor, s As ShadowSpec)
            SafeDisposeImage(_img)

            Dim sig As Single = s.SigmaDip * dpi
            Dim offY As Single = s.OffsetYDip * dpi
            Dim a As Byte = s.Alpha

            ' The pad covers the blur spread: ceil(sigma*PadSigmaMul)+3, but at least PadMinPx.
            ' For example, sigma 4 dip at dpi 1.5 is 6 px; with PadSigmaMul 3 that gives 18+3 =
            ' 21, and a PadMinPx of 10 leaves 21.
            Dim pad As Integer = CInt(Math.Ceiling(sig * s.PadSigmaMul)) + 3
            pad = Math.Max(s.PadMinPx, pad)

            Dim sw As Integer = w + pad * 2
            ' Height also grows by the positive offset rounded up, plus 3, so the space below the
            ' shifted shape stays at least pad+3. A negative offset adds nothing here and moves
            ' the shape up into the top pad.
            Dim sh As Integer = h + pad * 2 + CInt(Math.Ceiling(Math.Max(0.0F, offY))) + 3

            Using surf As SKSurface = SKSurface.Create(New SKImageInfo(sw, sh))
                Dim c As SKCanvas = surf.Canvas
                c.Clear(Color.Core.Transparent)


                ' --- OUTER soft shadow (window maker shadow) ---


                _buildFill.BlendMode = SKBlendMode.SrcOver
                ' RGB comes from the cleaned base and alpha from the spec, so spec.Alpha alone
                ' sets how strong the shadow is.
                _buildFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, a)
                ' The blur sigma is in pixels: the dip sigma multiplied by dpi.
                _buildFill.MaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sig)

                ' The shape sits at (pad, pad+offY) inside the bitmap and is snapped by
                ' PixelSnap.SnapRectHalf before filling.
                Dim sr As SKRect = PixelSnap.SnapRectHalf(New SKRect(pad, pad + offY, pad + w, pad + offY + h))
                c.DrawRoundRect(sr, radiusPx, radiusPx, _buildFill)

                ' The blur is detached so the paint carries no mask filter into the next rebuild.
                _buildFill.MaskFilter = Nothing
                _buildFill.BlendMode = SKBlendMode.SrcOver

                ' The snapshot is taken inside the Using, so the image is captured before the
                ' surface is disposed.
                _img = surf.Snapshot()
            End Using

            _pad = pad
            ' Stays 0 because the offset is already baked into the bitmap.
            _offsetY = 0
        End Sub

        ''' <summary>
        ''' Returns how far the outer shadow can reach beyond the surface, so callers can reserve
        ''' room. The value is the RebuildOuter pad plus the rounded-up positive offset plus 1, or 0
        ''' when nothing would be drawn. With pad 21 and an offset of 2 dip at dpi 1.5 (3 px), it
        ''' returns 21 + 3 + 1 = 25.
        ''' </summary>
        Public Shared Function ComputeOuterShadowPadPx(dpi As Single, spec As ShadowSpec) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            If spec.SigmaDip <= 0.001F OrElse spec.Alpha = 0 Then Return 0.0F

            Dim sigPx As Single = spec.SigmaDip * dpi
            Dim offY As Single = spec.OffsetYDip * dpi

            Return Math.Max(spec.PadMinPx, CSng(Math.Ceiling(sigPx * spec.PadSigmaMul)) + 3.0F) +
                   (CSng(Math.Ceiling(Math.Max(0.0F, offY))) + 1.0F)
        End Function

        ''' <summary>
        ''' Resolves the outer spec the same way the theme DrawShadow overload does, so the reserved
        ''' room matches what that overload paints.
        ''' </summary>
        Public Shared Function ComputeOuterShadowPadPx(contract As DRAVOLIOResolvedComponentContract, dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            Dim spec As ShadowSpec = DRAVOLIOShadowResolver.ResolveOuter(contract)
            Return ComputeOuterShadowPadPx(dpi, spec)
        End Function

        ' --- Inner halo ---
        Public Sub DrawInnerHalo(canvas As SKCanvas,
                                 r As SKRect,
                                 radiusPx As Single,
                                 dpi As Single,
                                 shadowBase As SKColor,
                                 Optional alpha As Byte = 12,
                                 Optional sigmaDip As Single = 3.0F,
                                 Optional strokeDip As Single = 0.95F,
                                 Optional insetDip As Single = 1.15F)
            ' Draws a blurred stroke just inside the surface edge on every call, without a cache.
            ' The stroke is centered on the inset rectangle, so half of it lies toward the edge
            ' before the blur spreads it. With the defaults at dpi 2, the inset is 2.3 px, the
            ' stroke 1.9 px and the blur sigma 6 px.
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            ' The 2 px limit is checked again after insetting, because a small surface can shrink
            ' below it.
            If r.Width <= 2.0F OrElse r.Height <= 2.0F Then Exit Sub
            dpi = PixelSnap.SafeDpi(dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)
            ' The halo color is cleaned to saturation at most 0.12. Its alpha comes only from the
            ' alpha argument, which defaults to 12.
            Dim halo As SKColor = CleanShadowColor(shadowBase, 0.12F)
            ' Floors of 1 px for the stroke and 0.5 px for the inset keep both present at low dpi.
            Dim sw As Single = Math.Max(1.0F, strokeDip * dpi)
            Dim inset As Single = Math.Max(0.5F, insetDip * dpi)
            Dim ir As SKRect = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(r, inset))
            If ir.Width <= 2.0F OrElse ir.Height <= 2.0F Then Exit Sub
            ' The corner radius of the inset rectangle is derived from the surface radius and the
            ' inset by CornerRadii.ResolveInsetRadiusPx.
            Dim rr As Single = CornerRadii.ResolveInsetRadiusPx(radiusPx, inset)
            _haloPaint.StrokeWidth = sw
            _haloPaint.BlendMode = SKBlendMode.SrcOver
            _haloPaint.Color = New SKColor(halo.Red, halo.Green, halo.Blue, alpha)
            ' The blur filter lives only for this draw. It is detached from the paint before the
            ' Using disposes it, so _haloPaint never keeps a disposed filter.
            Using haloBlur As SKMaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigmaDip * dpi)
                _haloPaint.MaskFilter = haloBlur
                canvas.DrawRoundRect(ir, rr, rr, _haloPaint)
                _haloPaint.MaskFilter = Nothing
            End Using
            _haloPaint.BlendMode = SKBlendMode.SrcOver
        End Sub

        Public Sub DrawInnerHalo(canvas As SKCanvas,
                                 r As SKRect,
                                 contract As DRAVOLIOResolvedComponentContract,
                                 dpi As Single,
                                 surfaceTheme As IAcrylicSurfaceTheme,
                                 Optional alpha As Byte = 12,
                                 Optional sigmaDip As Single = 3.0F,
                                 Optional strokeDip As Single = 0.95F,
                                 Optional insetDip As Single = 1.15F)
            ' Resolves the base rectangle, contract radius and theme shadow color like the other
            ' contract overloads. The pixel overload cleans the color again, and the halo
            ' parameters pass through unchanged.
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If r.Width <= 2.0F OrElse r.Height <= 2.0F Then Exit Sub
            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)

            Dim metrics As SurfaceRing.Metrics
            Dim baseR As SKRect

            If Not SurfacePrimitivesPainter.TryResolveBaseRect(r, dpi, metrics, baseR) Then Exit Sub
            Dim rPx As Single = DRAVOLIORadiusResolver.ResolveShadowPx(contract, baseR, dpi)

            Dim shadowBase As SKColor = ResolveShadowBase(surfaceTheme)

            DrawInnerHalo(canvas, baseR, rPx,
              dpi, shadowBase,
              alpha, sigmaDip, strokeDip, insetDip)
        End Sub


        ''' <summary>
        ''' Spec for soft layered shadows around surfaces.
        ''' Two layers: a tighter contact shadow and a softer ambient shadow.
        ''' </summary>
        Friend Structure LayeredShadowSpec
            ''' <summary>
            ''' Sigma and offset values are in dip and are multiplied by dpi where used, while
            ''' PadMinPx is already in pixels.
            ''' </summary>
            Public SigmaA_Dip As Single   ' contact shadow (bottom)
            Public AlphaA As Byte
            Public OffY_A_Dip As Single   ' ink drop upward

            Public SigmaB_Dip As Single   ' soft shadow (sides)
            Public AlphaB As Byte
            Public OffY_B_Dip As Single

            ''' <summary>
            ''' These two fields feed the pad formula shared by RebuildLayered and
            ''' ComputeLayeredShadowPadPx.
            ''' </summary>
            Public PadMinPx As Integer                ' needs a bit more due to two layers
            Public PadSigmaMul As Single
        End Structure

        ''' <summary>
        ''' Minimal interface so LayeredSpec_FromThemeIdle can work across themes
        ''' that already expose these properties (VB is static-typed).
        ''' </summary>
        Friend Interface ILayeredShadowTheme
            ''' <summary>
            ''' LayeredSpec_FromThemeIdle reads each of these three idle values once and copies them
            ''' unchanged into layer A.
            ''' </summary>
            ReadOnly Property SigmaDipIdle As Single
            ReadOnly Property OffsetDipIdle As Single
            ReadOnly Property AlphaIdle As Byte
        End Interface

        ''' <summary>
        ''' Theme-aware helper: derive a soft layered shadow from a theme's idle shadow params.
        ''' Safe & unobtrusive: if theme is Nothing or returns empties -> empty spec (no draw).
        ''' </summary>
        Public Shared Function LayeredSpec_FromThemeIdle(t As ILayeredShadowTheme, Optional padMinPx As Integer = 10, Optional padSigmaMul As Single = 3.1F) As LayeredShadowSpec
            ' Nothing yields zero alphas and sigmas. Both DrawLayeredShadow and
            ' ComputeLayeredShadowPadPx then return without drawing or reserving space.
            If t Is Nothing Then
                Return New LayeredShadowSpec() With {
                    .SigmaA_Dip = 0.0F, .AlphaA = 0, .OffY_A_Dip = 0.0F,
                    .SigmaB_Dip = 0.0F, .AlphaB = 0, .OffY_B_Dip = 0.0F,
                    .PadMinPx = padMinPx, .PadSigmaMul = padSigmaMul
                }
            End If

            ' Layer A copies these idle values directly; layer B is derived from them below.
            Dim sigIdle As Single = t.SigmaDipIdle
            Dim offIdle As Single = t.OffsetDipIdle
            Dim aIdle As Byte = t.AlphaIdle

            ' Two-layer gradient from the theme's single idle values:
            ' A: topmost, tighter/lower (contact)
            ' B: softer/wider, a bit higher to keep the top edge quiet
            Dim sigB As Single = Math.Max(1.0F, sigIdle * 0.42F)
            ' For example, idle sigma 10, offset 4 and alpha 40 give layer B a sigma of max(1,
            ' 4.2) = 4.2, an offset of 1.52 and an alpha of CInt(31.2) = 31. A negative idle
            ' offset gives B an offset of 0. Because sigma B never drops below 1, an idle sigma of
            ' 0 still passes the sigma gate, and only the alphas can turn the shadow off.
            Dim offB As Single = Math.Max(0.0F, offIdle * 0.38F)
            ' CInt rounds to the nearest integer, so an idle alpha of 255 gives 198.9, which
            ' becomes 199.
            Dim alphaB As Integer = CInt(aIdle * 0.78F)
            If alphaB > 255 Then alphaB = 255

            Return New LayeredShadowSpec() With {
                .SigmaA_Dip = sigIdle,
                .AlphaA = aIdle,
                .OffY_A_Dip = offIdle,
                .SigmaB_Dip = sigB,
                .AlphaB = CByte(alphaB),
                .OffY_B_Dip = offB,
                .PadMinPx = padMinPx,
                .PadSigmaMul = padSigmaMul
            }
        End Function

        ''' <summary>
        ''' Draws a rounded "window-maker" soft shadow as two stacked blurs:
        ''' near contact layer + far soft layer. This makes edges/corners look smooth at the same time.
        ''' </summary>
        Public Sub DrawLayeredShadow(canvas As SKCanvas,
                                     r As SKRect,
                                     radiusPx As Single,
                                     dpi As Single,
                                     shadowBase As SKColor,
                                     spec As LayeredShadowSpec)
            ' Drawing stops only when both alphas are 0 or both sigmas are about 0. One live layer
            ' is enough, and RebuildLayered skips whichever layer is dead.
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub
            dpi = PixelSnap.SafeDpi(dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)
            If spec.AlphaA = 0 AndAlso spec.AlphaB = 0 Then Exit Sub
            If spec.SigmaA_Dip <= 0.001F AndAlso spec.SigmaB_Dip <= 0.001F Then Exit Sub
            ' The color is cleaned with a saturation cap of 0.13 before the cache check, so the
            ' key stores the cleaned color.
            shadowBase = CleanShadowColor(shadowBase, 0.13F)
            EnsureLayeredCache(r, radiusPx, dpi, shadowBase, spec)
            If _layerImg Is Nothing Then Exit Sub
            ' Uses the same pad-origin rule as the outer shadow. Both layer offsets are baked into
            ' the bitmap.
            canvas.DrawImage(_layerImg, r.Left - _layerPad, r.Top - _layerPad + _layerOffsetY)
        End Sub

        ''' <summary>
        ''' Rebuilds only when a key value differs from the last build, comparing floats as
        ''' CInt(value*100) like the outer cache. Alpha bytes are compared directly against the
        ''' stored Integers, and the key is written only after RebuildLayered returns.
        ''' </summary>
        Private Sub EnsureLayeredCache(r As SKRect, radiusPx As Single, dpi As Single, shadowBase As SKColor, spec As LayeredShadowSpec)
            Dim bw As Integer = Math.Max(1, CInt(r.Width))
            Dim bh As Integer = Math.Max(1, CInt(r.Height))
            Dim dpi100 As Integer = CInt(dpi * 100.0F)
            Dim rad100 As Integer = CInt(radiusPx * 100.0F)
            Dim sigAPx As Single = spec.SigmaA_Dip * dpi
            Dim offAPx As Single = spec.OffY_A_Dip * dpi
            Dim sigBPx As Single = spec.SigmaB_Dip * dpi
            Dim offBPx As Single = spec.OffY_B_Dip * dpi
            Dim sigA100 As Integer = CInt(sigAPx * 100.0F)
            Dim offA100 As Integer = CInt(offAPx * 100.0F)
            Dim sigB100 As Integer = CInt(sigBPx * 100.0F)
            Dim offB100 As Integer = CInt(offBPx * 100.0F)
            If _layerImg Is Nothing OrElse
               bw <> _layerLastW OrElse bh <> _layerLastH OrElse
               dpi100 <> _layerLastDpi100 OrElse rad100 <> _layerLastRadius100 OrElse
               _layerLastBase <> shadowBase OrElse
               sigA100 <> _layerLastSigA100 OrElse offA100 <> _layerLastOffA100 OrElse spec.AlphaA <> _layerLastAlA OrElse
               sigB100 <> _layerLastSigB100 OrElse offB100 <> _layerLastOffB100 OrElse spec.AlphaB <> _layerLastAlB Then
                RebuildLayered(bw, bh, radiusPx, dpi, shadowBase, spec)
                _layerLastW = bw
                _layerLastH = bh
                _layerLastDpi100 = dpi100
                _layerLastRadius100 = rad100
                _layerLastBase = shadowBase
                _layerLastSigA100 = sigA100
                _layerLastOffA100 = offA100
                _layerLastAlA = spec.AlphaA
                _layerLastSigB100 = sigB100
                _layerLastOffB100 = offB100
                _layerLastAlB = spec.AlphaB
            End If
        End Sub

        ''' <summary>
        ''' One bitmap holds both layers. The pad and extra height use the larger sigma and the
        ''' larger offset of the two, so the wider layer sets the margin.
        ''' </summary>
        Private Sub RebuildLayered(w As Integer, h As Integer, radiusPx As Single, dpi As Single,
                           shadowBase As SKColor, s As LayeredShadowSpec)
            SafeDisposeImage(_layerImg)
            Dim sigA As Single = s.SigmaA_Dip * dpi
            Dim offA As Single = s.OffY_A_Dip * dpi
            Dim sigB As Single = s.SigmaB_Dip * dpi
            Dim offB As Single = s.OffY_B_Dip * dpi
            Dim sigMax As Single = Math.Max(sigA, sigB)
            Dim offMax As Single = Math.Max(offA, offB)
            ' For example, sigma A of 6 px and sigma B of 2.5 px with PadSigmaMul 3.1 give
            ' ceil(18.6)+3 = 22, unless PadMinPx is larger.
            Dim pad As Integer = CInt(Math.Ceiling(sigMax * s.PadSigmaMul)) + 3
            pad = Math.Max(s.PadMinPx, pad)
            Dim sw As Integer = w + pad * 2
            Dim sh As Integer = h + pad * 2 + CInt(Math.Ceiling(offMax)) + 3
            Using surf As SKSurface = SKSurface.Create(New SKImageInfo(sw, sh))
                Dim c As SKCanvas = surf.Canvas
                c.Clear(Color.Core.Transparent)

                ' Layer A (contact)
                If s.AlphaA <> 0 AndAlso sigA > 0.001F Then
                    ' Layer A is painted first and B is composited over it with SrcOver, so
                    ' darkness adds up where the two overlap. Alphas of 40 and 31 reach about 40 +
                    ' 31*(215/255) ≈ 66 in the fully covered interior.
                    _tmpFill.BlendMode = SKBlendMode.SrcOver
                    _tmpFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, s.AlphaA)
                    _tmpFill.MaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigA)

                    Dim ra As SKRect = PixelSnap.SnapRectHalf(New SKRect(pad, pad + offA, pad + w, pad + offA + h))
                    c.DrawRoundRect(ra, radiusPx, radiusPx, _tmpFill)
                    ' Resetting the filter means the next layer, or the next card rebuild, starts
                    ' without a blur.
                    _tmpFill.MaskFilter = Nothing
                End If

                ' Layer B (soft)
                If s.AlphaB <> 0 AndAlso sigB > 0.001F Then
                    _tmpFill.BlendMode = SKBlendMode.SrcOver
                    _tmpFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, s.AlphaB)
                    _tmpFill.MaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigB)

                    Dim rb As SKRect = PixelSnap.SnapRectHalf(New SKRect(pad, pad + offB, pad + w, pad + offB + h))
                    c.DrawRoundRect(rb, radiusPx, radiusPx, _tmpFill)
                    _tmpFill.MaskFilter = Nothing
                End If
                _tmpFill.BlendMode = SKBlendMode.SrcOver
                _layerImg = surf.Snapshot()
            End Using

            ' Stays 0 because both layer offsets are already baked into the bitmap.
            _layerPad = pad
            _layerOffsetY = 0
        End Sub

        Public Shared Function ComputeLayeredShadowPadPx(dpi As Single, spec As LayeredShadowSpec) As Single
            dpi = PixelSnap.SafeDpi(dpi)

            ' Match the same "nothing to draw" gate used by DrawLayeredShadow.
            ' If both alphas are zero, OR BOTH sigmas are ~0, the draw path returns and no shadow is emitted.
            If spec.AlphaA = 0 AndAlso spec.AlphaB = 0 Then Return 0.0F
            If spec.SigmaA_Dip <= 0.001F AndAlso spec.SigmaB_Dip <= 0.001F Then Return 0.0F

            ' Convert the layer params the same way RebuildLayered() does
            Dim sigA As Single = spec.SigmaA_Dip * dpi
            ' Per-layer offsets are not floored; only their maximum is clamped to 0 in the return.
            ' A negative offset on one layer therefore does not reduce the room reserved for the
            ' other.
            Dim sigB As Single = spec.SigmaB_Dip * dpi
            Dim offA As Single = spec.OffY_A_Dip * dpi
            Dim offB As Single = spec.OffY_B_Dip * dpi

            Dim sigMax As Single = Math.Max(sigA, sigB)
            ' The result is the pad plus the rounded-up positive larger offset plus 1. With sigmas
            ' 6 and 2.5 px, PadSigmaMul 3.1, PadMinPx 10 and offsets 3 and 1 px, it returns 22 + 3
            ' + 1 = 26.
            Dim offMax As Single = Math.Max(offA, offB)

            ' Same pad formula as RebuildLayered()
            Return Math.Max(spec.PadMinPx, CSng(Math.Ceiling(sigMax * spec.PadSigmaMul)) + 3.0F) +
                   (CSng(Math.Ceiling(Math.Max(0.0F, offMax))) + 1.0F)
        End Function

        ''' <summary>
        ''' Resolves the layered spec the same way the theme DrawLayeredShadow overload does, so the
        ''' reserved room matches that drawing.
        ''' </summary>
        Public Shared Function ComputeLayeredShadowPadPx(contract As DRAVOLIOResolvedComponentContract, dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            Dim spec As LayeredShadowSpec = DRAVOLIOShadowResolver.ResolveLayered(contract)
            Return ComputeLayeredShadowPadPx(dpi, spec)
        End Function

        ''' <summary>
        ''' Draws a rounded "window-maker" soft shadow as two stacked blurs:
        ''' near contact layer + far soft layer. This makes edges/corners look smooth at the same time.
        ''' </summary>
        Public Sub DrawCardShadow(canvas As SKCanvas,
                                  r As SKRect,
                                  radiusPx As Single,
                                  dpi As Single,
                                  shadowBase As SKColor,
                                  spec As CardShadowSpec)
            ' Follows the same two-layer path as DrawLayeredShadow, but with its own cache and a
            ' saturation cap of 0.12 instead of 0.13.
            If _disposed OrElse canvas Is Nothing Then Exit Sub
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub
            dpi = PixelSnap.SafeDpi(dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)
            If spec.AlphaA = 0 AndAlso spec.AlphaB = 0 Then Exit Sub
            If spec.SigmaA_Dip <= 0.001F AndAlso spec.SigmaB_Dip <= 0.001F Then Exit Sub
            shadowBase = CleanShadowColor(shadowBase, 0.12F)
            EnsureCardCache(r, radiusPx, dpi, shadowBase, spec)
            If _cardImg Is Nothing Then Exit Sub
            canvas.DrawImage(_cardImg, r.Left - _cardPad, r.Top - _cardPad + _cardOffsetY)
        End Sub

        ''' <summary>
        ''' Same key layout and CInt(value*100) comparison as EnsureLayeredCache, applied to the
        ''' card fields.
        ''' </summary>
        Private Sub EnsureCardCache(r As SKRect, radiusPx As Single, dpi As Single, shadowBase As SKColor, spec As CardShadowSpec)
            Dim bw As Integer = Math.Max(1, CInt(r.Width))
            Dim bh As Integer = Math.Max(1, CInt(r.Height))
            Dim dpi100 As Integer = CInt(dpi * 100.0F)
            Dim rad100 As Integer = CInt(radiusPx * 100.0F)
            Dim sigAPx As Single = spec.SigmaA_Dip * dpi
            Dim offAPx As Single = spec.OffY_A_Dip * dpi
            Dim sigBPx As Single = spec.SigmaB_Dip * dpi
            Dim offBPx As Single = spec.OffY_B_Dip * dpi
            Dim sigA100 As Integer = CInt(sigAPx * 100.0F)
            Dim offA100 As Integer = CInt(offAPx * 100.0F)
            Dim sigB100 As Integer = CInt(sigBPx * 100.0F)
            Dim offB100 As Integer = CInt(offBPx * 100.0F)
            If _cardImg Is Nothing OrElse
               bw <> _cardLastW OrElse bh <> _cardLastH OrElse
               dpi100 <> _cardLastDpi100 OrElse rad100 <> _cardLastRadius100 OrElse
               _cardLastBase <> shadowBase OrElse
               sigA100 <> _cardLastSigA100 OrElse offA100 <> _cardLastOffA100 OrElse spec.AlphaA <> _cardLastAlA OrElse
               sigB100 <> _cardLastSigB100 OrElse offB100 <> _cardLastOffB100 OrElse spec.AlphaB <> _cardLastAlB Then
                RebuildCard(bw, bh, radiusPx, dpi, shadowBase, spec)
                _cardLastW = bw
                _cardLastH = bh
                _cardLastDpi100 = dpi100
                _cardLastRadius100 = rad100
                _cardLastBase = shadowBase
                _cardLastSigA100 = sigA100
                _cardLastOffA100 = offA100
                _cardLastAlA = spec.AlphaA
                _cardLastSigB100 = sigB100
                _cardLastOffB100 = offB100
                _cardLastAlB = spec.AlphaB
            End If
        End Sub

        ''' <summary>
        ''' Same geometry and layer order as RebuildLayered: A is drawn first, then B over it with
        ''' SrcOver. Only the cache fields it writes differ.
        ''' </summary>
        Private Sub RebuildCard(w As Integer, h As Integer, radiusPx As Single, dpi As Single,
                        shadowBase As SKColor, spec As CardShadowSpec)
            SafeDisposeImage(_cardImg)
            Dim sigA As Single = spec.SigmaA_Dip * dpi
            Dim offA As Single = spec.OffY_A_Dip * dpi
            Dim sigB As Single = spec.SigmaB_Dip * dpi
            Dim offB As Single = spec.OffY_B_Dip * dpi
            Dim sigMax As Single = Math.Max(sigA, sigB)
            Dim offMax As Single = Math.Max(offA, offB)
            Dim pad As Integer = CInt(Math.Ceiling(sigMax * spec.PadSigmaMul)) + 3
            pad = Math.Max(spec.PadMinPx, pad)
            Dim sw As Integer = w + pad * 2
            Dim sh As Integer = h + pad * 2 + CInt(Math.Ceiling(offMax)) + 3
            Using surf As SKSurface = SKSurface.Create(New SKImageInfo(sw, sh))
                Dim c As SKCanvas = surf.Canvas
                c.Clear(Color.Core.Transparent)

                ' Layer A (contact)
                If spec.AlphaA <> 0 AndAlso sigA > 0.001F Then
                    _tmpFill.BlendMode = SKBlendMode.SrcOver
                    _tmpFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, spec.AlphaA)
                    _tmpFill.MaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigA)

                    Dim ra As SKRect = PixelSnap.SnapRectHalf(New SKRect(pad, pad + offA, pad + w, pad + offA + h))
                    c.DrawRoundRect(ra, radiusPx, radiusPx, _tmpFill)
                    _tmpFill.MaskFilter = Nothing
                End If

                ' Layer B (soft)
                If spec.AlphaB <> 0 AndAlso sigB > 0.001F Then
                    _tmpFill.BlendMode = SKBlendMode.SrcOver
                    _tmpFill.Color = New SKColor(shadowBase.Red, shadowBase.Green, shadowBase.Blue, spec.AlphaB)
                    _tmpFill.MaskFilter = SKMaskFilter.CreateBlur(SKBlurStyle.Normal, sigB)

                    Dim rb As SKRect = PixelSnap.SnapRectHalf(New SKRect(pad, pad + offB, pad + w, pad + offB + h))
                    c.DrawRoundRect(rb, radiusPx, radiusPx, _tmpFill)
                    _tmpFill.MaskFilter = Nothing
                End If

                _tmpFill.BlendMode = SKBlendMode.SrcOver

                _cardImg = surf.Snapshot()
            End Using

            _cardPad = pad
            _cardOffsetY = 0
        End Sub

        ''' <summary>
        ''' The same gate and pad formula as ComputeLayeredShadowPadPx, applied to a card spec.
        ''' </summary>
        Public Shared Function ComputeCardShadowPadPx(dpi As Single, spec As CardShadowSpec) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            If spec.AlphaA = 0 AndAlso spec.AlphaB = 0 Then Return 0.0F
            If spec.SigmaA_Dip <= 0.001F AndAlso spec.SigmaB_Dip <= 0.001F Then Return 0.0F
            Dim sigA As Single = spec.SigmaA_Dip * dpi
            Dim sigB As Single = spec.SigmaB_Dip * dpi
            Dim offA As Single = spec.OffY_A_Dip * dpi
            Dim offB As Single = spec.OffY_B_Dip * dpi
            Dim sigMax As Single = Math.Max(sigA, sigB)
            Dim offMax As Single = Math.Max(offA, offB)
            Return Math.Max(spec.PadMinPx, CSng(Math.Ceiling(sigMax * spec.PadSigmaMul)) + 3.0F) +
                   (CSng(Math.Ceiling(Math.Max(0.0F, offMax))) + 1.0F)
        End Function

        ''' <summary>
        ''' secondary goes to ResolveCard exactly as in the theme DrawCardShadow overload, so the
        ''' reserved room matches the spec that overload would draw.
        ''' </summary>
        Public Shared Function ComputeCardShadowPadPx(contract As DRAVOLIOResolvedComponentContract, dpi As Single, Optional secondary As Boolean = False) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            Dim spec As CardShadowSpec = DRAVOLIOShadowResolver.ResolveCard(contract, secondary)
            Return ComputeCardShadowPadPx(dpi, spec)
        End Function

        ''' <summary>
        ''' Spec for card shadows with proper layering aligned to Surface Theme depth tokens.
        ''' </summary>
        Friend Structure CardShadowSpec
            ''' <summary>
            ''' Uses the same units as LayeredShadowSpec: dip for sigmas and offsets, pixels for
            ''' PadMinPx.
            ''' </summary>
            Public SigmaA_Dip As Single   ' contact shadow base
            Public AlphaA As Byte
            Public OffY_A_Dip As Single   ' contact offset

            Public SigmaB_Dip As Single   ' ambient shadow (wider)
            Public AlphaB As Byte
            Public OffY_B_Dip As Single   ' ambient drift

            Public PadMinPx As Integer
            Public PadSigmaMul As Single
        End Structure

        ''' <summary>
        ''' Friend shadow spec used by the canonical theme-owned shadow pipeline.
        ''' The painter only consumes already-resolved geometry and colors.
        ''' </summary>
        Friend Structure ShadowSpec
            ''' <summary>
            ''' SigmaDip and OffsetYDip are multiplied by dpi where used. Alpha is the fill alpha of
            ''' the single layer.
            ''' </summary>
            Public SigmaDip As Single
            Public Alpha As Byte
            Public OffsetYDip As Single
            Public PadMinPx As Integer
            Public PadSigmaMul As Single

            ''' <summary>
            ''' SigmaPxDip and OffsetYPxDip read and write the same fields as SigmaDip and
            ''' OffsetYDip, so either name changes the same value.
            ''' </summary>
            Public Property SigmaPxDip As Single
                Get
                    Return SigmaDip
                End Get
                Set(value As Single)
                    SigmaDip = value
                End Set
            End Property

            Public Property OffsetYPxDip As Single
                Get
                    Return OffsetYDip
                End Get
                Set(value As Single)
                    OffsetYDip = value
                End Set
            End Property
        End Structure

        ''' <summary>
        ''' RGB↔HSL helpers that use degrees in [0, 360) for hue and [0, 1] for saturation and
        ''' lightness.
        ''' </summary>
        Private NotInheritable Class HslMath
            Private Sub New()
            End Sub

            Friend Shared Function Clamp01(v As Single) As Single
                If v < 0.0F Then Return 0.0F
                If v > 1.0F Then Return 1.0F
                Return v
            End Function

            ''' <summary>
            ''' Adds or subtracts 360 until the hue lies in [0, 360); -30 becomes 330 and 725
            ''' becomes 5.
            ''' </summary>
            Friend Shared Function WrapHue(h As Single) As Single
                While h < 0.0F
                    h += 360.0F
                End While
                While h >= 360.0F
                    h -= 360.0F
                End While
                Return h
            End Function

            ''' <summary>
            ''' Returns the signed step of at most 180 degrees from one hue to the other; from 350
            ''' to 10 it gives +20 rather than -340. It expects both inputs within one turn.
            ''' </summary>
            Friend Shared Function HueShortestDelta(fromHue As Single, toHue As Single) As Single
                Dim d As Single = toHue - fromHue
                If d > 180.0F Then d -= 360.0F
                If d < -180.0F Then d += 360.0F
                Return d
            End Function

            ''' <summary>
            ''' Ignores alpha. A gray input (max equal to min) returns hue 0 and saturation 0, with
            ''' only lightness set. The denominator floor of 0.00001 prevents division by zero at
            ''' lightness 0 or 1.
            ''' </summary>
            Friend Shared Sub RgbToHsl(c As SKColor, ByRef h As Single, ByRef s As Single, ByRef l As Single)
                Dim r As Single = c.Red / 255.0F
                Dim g As Single = c.Green / 255.0F
                Dim b As Single = c.Blue / 255.0F

                Dim mx As Single = Math.Max(r, Math.Max(g, b))
                Dim mn As Single = Math.Min(r, Math.Min(g, b))
                Dim d As Single = mx - mn

                l = (mx + mn) * 0.5F

                If d <= 0.00001F Then
                    h = 0.0F
                    s = 0.0F
                    Return
                End If

                Dim denom As Single = 1.0F - Math.Abs((2.0F * l) - 1.0F)
                s = d / Math.Max(0.00001F, denom)

                If mx = r Then
                    ' VB Mod keeps the sign of the dividend, so this can be negative, and the +360
                    ' below folds it back. RGB (1, 0, 0.5) gives -0.5 sextants, which is -30
                    ' degrees and then 330.
                    h = ((g - b) / d) Mod 6.0F
                ElseIf mx = g Then
                    h = ((b - r) / d) + 2.0F
                Else
                    h = ((r - g) / d) + 4.0F
                End If

                h *= 60.0F
                If h < 0.0F Then h += 360.0F
            End Sub

            ''' <summary>
            ''' Hue is wrapped and saturation and lightness clamped before computing chroma c, the
            ''' secondary component x and the offset m. For example, h 240, s 0.14, l 0.18 gives c
            ''' 0.0896, x 0, m 0.1352 and RGB (34, 34, 57).
            ''' </summary>
            Friend Shared Function HslToRgb(h As Single, s As Single, l As Single, a As Byte) As SKColor
                h = WrapHue(h)
                s = Clamp01(s)
                l = Clamp01(l)

                Dim c As Single = (1.0F - Math.Abs((2.0F * l) - 1.0F)) * s
                Dim hp As Single = h / 60.0F
                Dim x As Single = c * (1.0F - Math.Abs((hp Mod 2.0F) - 1.0F))
                Dim m As Single = l - (c * 0.5F)

                Dim rp As Single
                Dim gp As Single
                Dim bp As Single

                ' Select Case True takes the first sextant whose upper bound is above h. Since h
                ' is already wrapped, Case Else covers 300 up to 360.
                Select Case True
                    Case h < 60.0F
                        rp = c : gp = x : bp = 0.0F
                    Case h < 120.0F
                        rp = x : gp = c : bp = 0.0F
                    Case h < 180.0F
                        rp = 0.0F : gp = c : bp = x
                    Case h < 240.0F
                        rp = 0.0F : gp = x : bp = c
                    Case h < 300.0F
                        rp = x : gp = 0.0F : bp = c
                    Case Else
                        rp = c : gp = 0.0F : bp = x
                End Select

                ' CInt rounds half to even, so 127.5 becomes 128. The clamp keeps any float
                ' overshoot within a byte.
                Dim r As Integer = Clamp255(CInt((rp + m) * 255.0F))
                Dim g As Integer = Clamp255(CInt((gp + m) * 255.0F))
                Dim b As Integer = Clamp255(CInt((bp + m) * 255.0F))

                Return New SKColor(CByte(r), CByte(g), CByte(b), a)
            End Function

            Private Shared Function Clamp255(v As Integer) As Integer
                If v < 0 Then Return 0
                If v > 255 Then Return 255
                Return v
            End Function
        End Class

        ''' <summary>
        ''' Uses the theme's ShadowBase, or Color.Core.ShadowBase when the theme is Nothing or its
        ''' shadow base is fully transparent. Without a visible cold tint the color is only cleaned;
        ''' with one, its hue is nudged toward the tint. The null-theme path returns the fallback
        ''' uncleaned, but every draw path cleans it again before use.
        ''' </summary>
        Private Shared Function ResolveShadowBase(surfaceTheme As IAcrylicSurfaceTheme) As SKColor
            Dim baseFallback As SKColor = Color.Core.ShadowBase
            If surfaceTheme Is Nothing Then Return baseFallback

            Dim shadowBase As SKColor = surfaceTheme.ShadowBase
            If shadowBase.Alpha = 0 Then shadowBase = baseFallback

            Dim coldTint As SKColor = surfaceTheme.BackgroundColdTint
            If coldTint.Alpha = 0 Then
                Return CleanShadowColor(shadowBase, 0.12F)
            End If

            ' The tint's alpha only decides whether mixing happens; its RGB alone drives the mix.
            Return MixShadowHueHsl(shadowBase, coldTint, 0.12F, 0.1F, 0.04F)
        End Function

        ''' <summary>
        ''' Returns a dark, muted, opaque color with the same hue as c. Saturation becomes 42% of
        ''' the original, at least 0.02 and at most satMax, and lightness is clamped to 0.06–0.18.
        ''' The input alpha is dropped and callers apply their own. For example, pure blue with
        ''' satMax 0.14 becomes RGB (34, 34, 57).
        ''' </summary>
        Private Shared Function CleanShadowColor(c As SKColor, satMax As Single) As SKColor
            Dim h As Single
            Dim s As Single
            Dim l As Single
            HslMath.RgbToHsl(c, h, s, l)

            satMax = HslMath.Clamp01(satMax)
            s = Math.Min(Math.Max(0.02F, s * 0.42F), satMax)
            l = Math.Max(0.06F, Math.Min(l, 0.18F))

            Return HslMath.HslToRgb(h, s, l, 255)
        End Function

        ''' <summary>
        ''' Moves the hue by huePull of the shortest distance toward the tint and sets saturation to
        ''' 38% of the base, capped at satTarget. Lightness moves lightPull of the way toward the
        ''' tint's lightness, capped at 0.22. With weights 0.12/0.1/0.04, a base of hue 220 and
        ''' lightness 0.10 and a tint of hue 200 and lightness 0.90 give hue 217.6 and lightness
        ''' 0.132.
        ''' </summary>
        Private Shared Function MixShadowHueHsl(shadowBase As SKColor,
                                                                           coldTint As SKColor,
                                                                           huePull As Single,
                                                                           satTarget As Single,
                                                                           lightPull As Single) As SKColor
            huePull = HslMath.Clamp01(huePull)
            satTarget = HslMath.Clamp01(satTarget)
            lightPull = HslMath.Clamp01(lightPull)

            Dim bh As Single
            Dim bs As Single
            Dim bl As Single
            HslMath.RgbToHsl(shadowBase, bh, bs, bl)

            Dim th As Single
            Dim ts As Single
            Dim tl As Single
            HslMath.RgbToHsl(coldTint, th, ts, tl)

            ' A gray tint reports hue 0 from RgbToHsl, so even a gray tint pulls the hue toward 0.
            Dim dh As Single = HslMath.HueShortestDelta(bh, th)
            Dim outHue As Single = HslMath.WrapHue(bh + (dh * huePull))
            Dim outSat As Single = Math.Min(satTarget, Math.Max(0.0F, bs * 0.38F))
            Dim outLight As Single = bl + ((tl - bl) * lightPull)
            outLight = Math.Min(HslMath.Clamp01(outLight), 0.22F)

            Return HslMath.HslToRgb(outHue, outSat, outLight, 255)
        End Function

        ''' <summary>
        ''' Derives a shadow color from the theme's SurfaceMid instead of its ShadowBase, keeping
        ''' the surface hue. Lightness becomes 16% of the surface's, clamped to 0.05–0.2, and
        ''' saturation 28%, clamped to 0.03–0.12; a surface lightness of 0.9 gives 0.144. It falls
        ''' back to Color.Core.ShadowBase when the theme is Nothing or SurfaceMid is transparent.
        ''' </summary>
        Friend Shared Function ShadowBase_FromSurface(surfaceTheme As IAcrylicSurfaceTheme) As SKColor
            If surfaceTheme Is Nothing OrElse surfaceTheme.SurfaceMid.Alpha = 0 Then
                Return Color.Core.ShadowBase
            End If

            Dim h As Single
            Dim s As Single
            Dim l As Single
            HslMath.RgbToHsl(surfaceTheme.SurfaceMid, h, s, l)

            l = Math.Max(0.05F, Math.Min(0.2F, l * 0.16F))
            s = Math.Max(0.03F, Math.Min(0.12F, s * 0.28F))
            Return HslMath.HslToRgb(h, s, l, 255)
        End Function

    End Class

End Namespace
