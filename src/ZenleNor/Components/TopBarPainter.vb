' Paints a top bar onto a SkiaSharp canvas, drawing it once into an offscreen image padded around
' the bar and reusing that image while its key stays the same. The key is the theme stamp, DPI,
' bar, title and logo rectangles, title, logo flag, resolved material key and the contract
' reference. Render checks its input and tries the cached path first. On a miss,
' RebuildStaticTopBarCache renders through RenderStaticTopBarUncached onto a surface, with the
' item shifted so the padded area starts at the origin, and keeps the snapshot. If no image can be
' built, the bar is painted straight onto the canvas. Each paint lays the shadow, the material or
' chrome surface, the overlays and then the logo or the title. The cached image and the painters
' created here are released in Dispose.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Branding
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.TopBar.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components

''' <summary>
''' Internal painter for <see cref="DRAVOLIOSubmissionTopBar"/>.
''' Composition split only:
''' chrome/material through <see cref="DRAVOLIOVisualPrimitivesPainter.DrawBarChromeFx"/>,
''' logo through existing <see cref="DravolioFalconLogoPainter"/>,
''' shadow through <see cref="DRAVOLIOShadowPainter"/>.
''' </summary>
Friend NotInheritable Class TopBarPainter
    Implements IDisposable

    ''' <summary>
    ''' Required by the constructor and never null afterwards; draws the chrome effect whenever the
    ''' material gateway declines to draw the surface.
    ''' </summary>
    Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter
    ''' <summary>
    ''' Created and owned here, so Dispose releases it; the caller-supplied primitives painter is
    ''' not disposed.
    ''' </summary>
    Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
    Private ReadOnly _logo As New DravolioFalconLogoPainter()

    ''' <summary>
    ''' One stroke paint is shared by the inner-edge and separator lines; each of them sets width
    ''' and color right before drawing, so only the style set here carries over between lines.
    ''' </summary>
    Private ReadOnly _strokePaint As New SKPaint() With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeCap = SKStrokeCap.Round
    }

    ''' <summary>
    ''' Snapshot of the last static render. The fields below record the inputs it was built from and
    ''' the canvas position to draw it at.
    ''' </summary>
    Private _cachedStaticTopBarImage As SKImage
    ''' <summary>
    ''' Starts at Integer.MinValue, but validity is first decided by the image being Nothing, so
    ''' this start value never has to differ from a real stamp.
    ''' </summary>
    Private _cachedStaticTopBarThemeStamp As Integer = Integer.MinValue
    Private _cachedStaticTopBarDpi As Single = 0.0F
    Private _cachedStaticTopBarRectPx As SKRect = SKRect.Empty
    Private _cachedStaticTopBarTitleRectPx As SKRect = SKRect.Empty
    Private _cachedStaticTopBarLogoRectPx As SKRect = SKRect.Empty
    Private _cachedStaticTopBarContract As DRAVOLIOResolvedComponentContract = Nothing
    Private _cachedStaticTopBarTitle As String = Nothing
    Private _cachedStaticTopBarShowLogo As Boolean
    Private _cachedStaticTopBarSurfaceMaterialKey As String = Nothing
    ''' <summary>
    ''' Canvas position of the padded image's top-left corner. It is whole pixels because the
    ''' rebuild floors it.
    ''' </summary>
    Private _cachedStaticTopBarLeftPx As Single
    Private _cachedStaticTopBarTopPx As Single
    ''' <summary>
    ''' Reset to zero when the cache is cleared; the validity check refuses sizes that are zero or
    ''' below.
    ''' </summary>
    Private _cachedStaticTopBarWidthPx As Integer
    Private _cachedStaticTopBarHeightPx As Integer

    ''' <summary>
    ''' Once set, Render and the uncached painter return without drawing.
    ''' </summary>
    Private _disposed As Boolean

    Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter)
        If primitives Is Nothing Then
            Throw New ArgumentNullException(NameOf(primitives))
        End If

        _primitives = primitives
    End Sub

    ''' <summary>
    ''' Draws nothing and raises no error when the painter is disposed, an argument is null, the
    ''' item is disabled, or the bar is 1 px or less in either dimension.
    ''' </summary>
    Friend Sub Render(
        canvas As SKCanvas,
        ctx As JalriRexContext,
        contract As DRAVOLIOResolvedComponentContract,
        item As TopBarItem,
        dpi As Single,
        Optional timeSeconds As Single = 0
    )

        If _disposed Then Return
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return
        If contract Is Nothing Then Return
        If item Is Nothing Then Return
        If item.Enabled = False Then Return
        If item.BarRectPx.Width <= 1.0F Then Return
        If item.BarRectPx.Height <= 1.0F Then Return

        ' DPI is normalized before it reaches the cache key, so the stored key and the rendering
        ' use the same value.
        dpi = PixelSnap.SafeDpi(dpi)

        ' Falls back to painting directly when no cached image can be made, for example when
        ' surface creation or the snapshot fails.
        If TryDrawCachedStaticTopBar(canvas, ctx, contract, item, dpi, timeSeconds) = False Then
            RenderStaticTopBarUncached(canvas, ctx, contract, item, dpi, timeSeconds)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only after the cached image has actually been drawn onto the canvas.
    ''' </summary>
    Private Function TryDrawCachedStaticTopBar(
        canvas As SKCanvas,
        ctx As JalriRexContext,
        contract As DRAVOLIOResolvedComponentContract,
        item As TopBarItem,
        dpi As Single,
        timeSeconds As Single
    ) As Boolean

        If canvas Is Nothing Then Return False
        If ctx Is Nothing Then Return False
        If contract Is Nothing Then Return False
        If item Is Nothing Then Return False

        If item.BarRectPx.Width <= 1.0F Then Return False
        If item.BarRectPx.Height <= 1.0F Then Return False

        ' The contract is compared by reference, so a distinct but equal contract object still
        ' forces a rebuild. The diagnostics counters record every hit and miss.
        If IsStaticTopBarCacheValid(ctx, item, dpi) = False OrElse Not ReferenceEquals(_cachedStaticTopBarContract, contract) Then
            DRAVOLIOFrameDiagnostics.RecordTopBarStaticCacheMiss()
            ' A failed rebuild has already cleared the cache, so the next call misses again rather
            ' than reusing an old image.
            If RebuildStaticTopBarCache(ctx, contract, item, dpi, timeSeconds) = False Then Return False
        Else
            DRAVOLIOFrameDiagnostics.RecordTopBarStaticCacheHit()
        End If

        If _cachedStaticTopBarImage Is Nothing Then Return False
        ' Drawing at the padded origin undoes the negative offset applied to the cloned item, so
        ' the bar lands where item.BarRectPx says.
        canvas.DrawImage(_cachedStaticTopBarImage, _cachedStaticTopBarLeftPx, _cachedStaticTopBarTopPx)
        Return True
    End Function

    Private Function RebuildStaticTopBarCache(
        ctx As JalriRexContext,
        contract As DRAVOLIOResolvedComponentContract,
        item As TopBarItem,
        dpi As Single,
        timeSeconds As Single
    ) As Boolean

        ' Clearing first means every early return below leaves no image behind.
        ClearStaticTopBarCache()

        If ctx Is Nothing Then Return False
        If contract Is Nothing Then Return False
        If item Is Nothing Then Return False
        If item.BarRectPx.Width <= 1.0F Then Return False
        If item.BarRectPx.Height <= 1.0F Then Return False

        ' The pad is in pixels: the dip token times the safe DPI, but never below the minimum
        ' pixel token.
        Dim cachePadDip As Single = Math.Max(TopBarTokens.StaticCachePadMinPx, TopBarTokens.StaticCachePadDip * ZenleNor.General.PixelSnap.SafeDpi(dpi))
        ' Left and top are floored and right and bottom are ceiled, so the surface covers whole
        ' pixels around the padded bar. Example: bar 10.4..210.6 with pad 8 gives 2..219, a width
        ' of 217.
        Dim cacheLeftPx As Single = CSng(Math.Floor(CDbl(item.BarRectPx.Left - cachePadDip)))
        Dim cacheTopPx As Single = CSng(Math.Floor(CDbl(item.BarRectPx.Top - cachePadDip)))
        Dim cacheRightPx As Single = CSng(Math.Ceiling(CDbl(item.BarRectPx.Right + cachePadDip)))
        Dim cacheBottomPx As Single = CSng(Math.Ceiling(CDbl(item.BarRectPx.Bottom + cachePadDip)))
        ' At least 1×1, so SKImageInfo never gets a zero size.
        Dim cacheWidthPx As Integer = Math.Max(1, CInt(Math.Ceiling(CDbl(cacheRightPx - cacheLeftPx))))
        Dim cacheHeightPx As Integer = Math.Max(1, CInt(Math.Ceiling(CDbl(cacheBottomPx - cacheTopPx))))

        ' Shifting by the negated origin moves the bar into surface space. With cacheLeft 2, a bar
        ' left of 10.4 becomes 8.4.
        Dim cacheItem As TopBarItem = CloneTopBarItemWithOffset(item, -cacheLeftPx, -cacheTopPx)

        ' If the premultiplied BGRA surface cannot be created, False sends the caller to direct
        ' painting.
        Using skSurface As SKSurface = SKSurface.Create(New SKImageInfo(cacheWidthPx, cacheHeightPx, SKColorType.Bgra8888, SKAlphaType.Premul))
            If skSurface Is Nothing OrElse skSurface.Canvas Is Nothing Then Return False

            ' Transparent padding composites as nothing when the image is drawn back.
            skSurface.Canvas.Clear(SKColors.Transparent)
            RenderStaticTopBarUncached(skSurface.Canvas, ctx, contract, cacheItem, dpi, timeSeconds)
            skSurface.Canvas.Flush()

            ' The snapshot is taken before End Using disposes the surface. The image then belongs
            ' to this painter until ClearStaticTopBarCache disposes it.
            Dim snapshot As SKImage = skSurface.Snapshot()
            If snapshot Is Nothing Then Return False

            _cachedStaticTopBarImage = snapshot
        End Using

        ' The key fields are written only after a snapshot succeeded. A null title is stored as
        ' empty, so null and "" count as the same title.
        _cachedStaticTopBarLeftPx = cacheLeftPx
        _cachedStaticTopBarTopPx = cacheTopPx
        _cachedStaticTopBarThemeStamp = ctx.ThemeStamp
        _cachedStaticTopBarDpi = dpi
        _cachedStaticTopBarRectPx = item.BarRectPx
        _cachedStaticTopBarTitleRectPx = item.TitleRectPx
        _cachedStaticTopBarLogoRectPx = item.LogoRectPx
        _cachedStaticTopBarContract = contract
        _cachedStaticTopBarTitle = If(item.Title, String.Empty)
        _cachedStaticTopBarShowLogo = item.ShowLogo
        ' The resolved key is stored rather than the item's raw key, so a change in what the
        ' runtime switch resolves invalidates the image even when the item is unchanged.
        _cachedStaticTopBarSurfaceMaterialKey = ResolveSurfaceMaterialKey(item)
        _cachedStaticTopBarWidthPx = cacheWidthPx
        _cachedStaticTopBarHeightPx = cacheHeightPx

        Return True
    End Function

    ''' <summary>
    ''' Checks every key part except the contract, which the caller compares. DragRectPx,
    ''' IsHoveringDragZone and Enabled are not part of the key, and the static paint path does not
    ''' read the first two.
    ''' </summary>
    Private Function IsStaticTopBarCacheValid(
        ctx As JalriRexContext,
        item As TopBarItem,
        dpi As Single
    ) As Boolean

        If _cachedStaticTopBarImage Is Nothing Then Return False
        If ctx Is Nothing OrElse item Is Nothing Then Return False
        If _cachedStaticTopBarThemeStamp <> ctx.ThemeStamp Then Return False
        If NearlyEqual(_cachedStaticTopBarDpi, dpi) = False Then Return False
        If RectsEqual(_cachedStaticTopBarRectPx, item.BarRectPx) = False Then Return False
        If RectsEqual(_cachedStaticTopBarTitleRectPx, item.TitleRectPx) = False Then Return False
        If RectsEqual(_cachedStaticTopBarLogoRectPx, item.LogoRectPx) = False Then Return False
        ' The title is compared case-sensitively, while the material key below is compared
        ' ignoring case.
        If String.Equals(_cachedStaticTopBarTitle, If(item.Title, String.Empty), StringComparison.Ordinal) = False Then Return False
        If _cachedStaticTopBarShowLogo <> item.ShowLogo Then Return False
        If String.Equals(_cachedStaticTopBarSurfaceMaterialKey, ResolveSurfaceMaterialKey(item), StringComparison.OrdinalIgnoreCase) = False Then Return False
        If _cachedStaticTopBarWidthPx <= 0 OrElse _cachedStaticTopBarHeightPx <= 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' The material the bar is drawn with: its own key, or for "auto" the material that the
    ''' window's runtime scope selects.
    ''' </summary>
    Private Shared Function ResolveSurfaceMaterialKey(item As TopBarItem) As String
        ' The runtime switch is asked for the key as a top-bar surface in the header slot, and the
        ' answer is normalized to storage form. The result feeds both the cache key and the glaze
        ' decision.
        Return DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(DRAVOLIOSurfaceMaterialRuntimeSwitch.ResolveRuntimeMaterialKey(
            DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface, item.SurfaceMaterialKey, True, DRAVOLIOSurfaceSlot.Header))
    End Function

    ''' <summary>
    ''' A null source yields a default item. Otherwise every field is copied, and only the four
    ''' rectangles are shifted.
    ''' </summary>
    Private Shared Function CloneTopBarItemWithOffset(source As TopBarItem, offsetX As Single, offsetY As Single) As TopBarItem
        Dim cloned As New TopBarItem()
        If source Is Nothing Then Return cloned

        cloned.Title = source.Title
        cloned.Enabled = source.Enabled
        cloned.IsHoveringDragZone = source.IsHoveringDragZone
        cloned.ShowLogo = source.ShowLogo
        cloned.SurfaceMaterialKey = source.SurfaceMaterialKey
        cloned.BarRectPx = OffsetRect(source.BarRectPx, offsetX, offsetY)
        cloned.DragRectPx = OffsetRect(source.DragRectPx, offsetX, offsetY)
        cloned.TitleRectPx = OffsetRect(source.TitleRectPx, offsetX, offsetY)
        cloned.LogoRectPx = OffsetRect(source.LogoRectPx, offsetX, offsetY)
        Return cloned
    End Function

    Private Shared Function OffsetRect(rect As SKRect, offsetX As Single, offsetY As Single) As SKRect
        ' Rects equal to SKRect.Empty are returned unshifted, so an unset title or logo rect stays
        ' unset in the clone.
        If rect.IsEmpty Then Return rect
        Return New SKRect(rect.Left + offsetX, rect.Top + offsetY, rect.Right + offsetX, rect.Bottom + offsetY)
    End Function

    Private Shared Function RectsEqual(a As SKRect, b As SKRect) As Boolean
        Return NearlyEqual(a.Left, b.Left) AndAlso
               NearlyEqual(a.Top, b.Top) AndAlso
               NearlyEqual(a.Right, b.Right) AndAlso
               NearlyEqual(a.Bottom, b.Bottom)
    End Function

    Private Shared Function NearlyEqual(a As Single, b As Single) As Boolean
        ' Tolerance is 0.001 px: 10.0004 and 10.0 are treated as equal, while 10.002 and 10.0 are
        ' not.
        Return Math.Abs(a - b) < 0.001F
    End Function

    ''' <summary>
    ''' Disposal errors are swallowed so that the fields are still reset. The zero size and the null
    ''' image make the next validity check fail; the other key fields are left as they were.
    ''' </summary>
    Private Sub ClearStaticTopBarCache()
        If _cachedStaticTopBarImage Is Nothing = False Then
            Try
                _cachedStaticTopBarImage.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try

            _cachedStaticTopBarImage = Nothing
            _cachedStaticTopBarSurfaceMaterialKey = Nothing
            _cachedStaticTopBarWidthPx = 0
            _cachedStaticTopBarHeightPx = 0
        End If
    End Sub

    ''' <summary>
    ''' Also used by the cache builder with shifted coordinates. Here, early returns after the cache
    ''' builder cleared its surface still produce a transparent image that gets cached.
    ''' </summary>
    Private Sub RenderStaticTopBarUncached(
        canvas As SKCanvas,
        ctx As JalriRexContext,
        contract As DRAVOLIOResolvedComponentContract,
        item As TopBarItem,
        dpi As Single,
        timeSeconds As Single
    )

        If _disposed Then Return
        If canvas Is Nothing Then Return
        If ctx Is Nothing Then Return
        If contract Is Nothing Then Return
        If item Is Nothing Then Return

        ' A render scope is registered for the top-bar component with its contract and three
        ' layers, and at least one of those layers is required. The disabled and size guards come
        ' after this call, so the scope is created even when nothing is drawn.
        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(
            Of DRAVOLIOTopBarComponent)(
            "TopBarPainter",
            contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text
        ).RequireAnyLayer(
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Shadow,
            DRAVOLIORenderLayer.Text
        )

        If item.Enabled = False Then Return
        If item.BarRectPx.Width <= 1.0F Then Return
        If item.BarRectPx.Height <= 1.0F Then Return

        dpi = PixelSnap.SafeDpi(dpi)

        ' With no theme or no top-bar theme family, nothing is drawn.
        Dim theme As IMASAppTheme = ctx.Theme
        If theme Is Nothing Then Return

        Dim tbTheme As IMASTopBarTheme = DRAVOLIOAppThemeContracts.Families(theme).TopBar
        If tbTheme Is Nothing Then Return

        ' The profile for the contract's surface family scales the alphas, mixes and sizes
        ' computed below.
        Dim intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile =
            DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(contract.SurfaceFamily)

        ' The ring metrics provide the snap step shared by the rectangle and line snapping in this
        ' class.
        Dim ringM As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)

        ' INVARIANT:
        ' The BASE BAR stays at constant size.
        ' Therefore bar rect must NOT be insetted.
        Dim barRect As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(item.BarRectPx, ringM)
        ' Snapping can shrink the rect, so the size guard is repeated.
        If barRect.Width <= 1.0F Then Return
        If barRect.Height <= 1.0F Then Return

        ' The phase is fixed at zero, so the chrome output does not depend on time, which fits
        ' reusing one static image.
        Dim timePhase As Single = 0.0F

        ' --- SHADOW EMISSION --- 
        Dim shadowSpec As DRAVOLIOLayeredShadowSpec = DRAVOLIOShadowResolver.ResolveLayered(contract)

        ' The shadow comes first so that the surface paints over it; the corner radius is zero to
        ' match the square bar.
        _shadow.DrawLayeredShadow(
            canvas,
            barRect,
            0.0F,
            dpi,
            tbTheme.ShadowBase,
            shadowSpec
        )

        ' Each color mixes a theme color by a fraction that grows with intensity. Example:
        ' TopBandEmphasis 0.5 mixes the top lift 0.028 + 0.019 = 4.7 % toward white.
        Dim chromeFx As New DRAVOLIOVisualPrimitivesPainter.BarChromeFxSpec()
        With chromeFx
            .TopLift = ColorMath.Mix(
                tbTheme.BarTopLift,
                SKColors.White,
                0.028F + intensity.TopBandEmphasis * 0.038F
            )

            .Sheen = ColorMath.Mix(
                tbTheme.BarSheen,
                tbTheme.InnerHighlightBase,
                0.06F + intensity.SheenStrength * 0.06F
            )

            .Base = tbTheme.BarBase

            ' The bottom shade is blended toward a copy of itself darkened by 12 %, by 6 % to 20 %
            ' depending on BottomAnchorStrength.
            .BottomShade = ColorMath.Mix(
                tbTheme.BarBottomShade,
                ColorMath.TowardBlack(tbTheme.BarBottomShade, 0.12F),
                0.06F + intensity.BottomAnchorStrength * 0.14F
            )

            .InnerHighlightBase = tbTheme.InnerHighlightBase
            .InnerShadowBase = tbTheme.InnerShadowBase
            .ShadowBase = tbTheme.ShadowBase

            .BulgeAlpha = ResolveBulgeAlpha(intensity)
            .SpecularAlpha = ResolveSpecularAlpha(intensity)
            .ShadowAlpha = ResolveShadowAlpha(intensity)

            .SpecularBandHDip = ResolveSpecularBandDip(intensity)
            .SpecularTopPadDip = ResolveSpecularTopPadDip(intensity)

            ' These shadow offsets and sizes are fixed dip values and do not scale with intensity.
            .ShadowDyDip = 2.6F
            .ShadowSigmaDip = 4.4F
            .ShadowCasterHDip = 1.7F
        End With

        ' The material gateway gets the first chance to draw the surface. The chrome effect is
        ' drawn only when the gateway returns False, although its spec is always built. The glaze
        ' covers the chrome effect and the platform default material, never a chosen material.
        If DRAVOLIOSurfaceMaterialComponentGateway.TryDrawTopBarSurface(
            canvas,
            ctx,
            barRect,
            item.SurfaceMaterialKey,
            dpi,
            cornerRadiusPx:=0.0F,
            opacity:=1.0F) = False Then
            _primitives.DrawBarChromeFx(
                canvas,
                barRect,
                dpi,
                contract,
                chromeFx,
                timePhase
            )
            DrawVerticalGlaze(canvas, barRect, tbTheme)
        ElseIf DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(ResolveSurfaceMaterialKey(item)) Then
            DrawVerticalGlaze(canvas, barRect, tbTheme)
        End If

        ' The overlays are drawn over whichever surface was chosen, in this order, so later
        ' strokes cover earlier ones where they overlap.
        DrawTopAccentStrip(canvas, barRect, ringM, dpi, tbTheme, intensity)
        DrawSheenVeil(canvas, barRect, tbTheme, intensity)
        DrawArchitecturalInnerEdge(canvas, barRect, ringM, dpi, tbTheme, intensity)
        DrawBottomSeparator(canvas, barRect, ringM, dpi, tbTheme, intensity)
        ' Logo and title are exclusive: with ShowLogo set, the title is never drawn, even when it
        ' is non-empty.
        If item.ShowLogo Then
            DrawCenteredLogo(canvas, item, ringM)
            Return
        End If

        DrawTitle(canvas, ctx, item, ringM, dpi, tbTheme, intensity)
    End Sub

    Private Sub DrawCenteredLogo(canvas As SKCanvas, item As TopBarItem, ringM As DRAVOLIOSurfaceInteractionRing.Metrics)
        If canvas Is Nothing Then Return
        If item Is Nothing Then Return

        ' LogoRectPx is used exactly as supplied; this method computes no centering of its own.
        Dim logoRect As SKRect = item.LogoRectPx
        If logoRect.Width <= 1.0F Then Return
        If logoRect.Height <= 1.0F Then Return

        Dim snapped As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(logoRect, ringM)
        If snapped.Width <= 1.0F Then Return
        If snapped.Height <= 1.0F Then Return

        _logo.Draw(canvas, snapped)
    End Sub

    ' Surface PRIMITIVES ----------------------------------------------------------------------

    Private Sub DrawVerticalGlaze(canvas As SKCanvas, barRect As SKRect, tbTheme As IMASTopBarTheme)
        If canvas Is Nothing Then Return
        If barRect.Width <= 1.0F Then Return
        If barRect.Height <= 1.0F Then Return

        Using pGlaze As New SKPaint()
            pGlaze.IsAntialias = True
            pGlaze.IsDither = True

            ' Three stops run from the bar's top to its bottom: the top lift mixed 6 % toward
            ' white, the base at the middle, and the bottom shade mixed 8 % toward the shadow
            ' base. The gradient fills the whole bar.
            Dim cTop As SKColor = ColorMath.Mix(tbTheme.BarTopLift, SKColors.White, 0.06F)
            Dim cMid As SKColor = tbTheme.BarBase
            Dim cBot As SKColor = ColorMath.Mix(tbTheme.BarBottomShade, tbTheme.ShadowBase, 0.08F)

            Using glazeShader As SKShader = SKShader.CreateLinearGradient(
            New SKPoint(0.0F, barRect.Top),
            New SKPoint(0.0F, barRect.Bottom),
            New SKColor() {cTop, cMid, cBot},
            New Single() {0.0F, 0.5F, 1.0F},
            SKShaderTileMode.Clamp
        )
            pGlaze.Shader = glazeShader

            canvas.DrawRect(barRect, pGlaze)
            End Using
        End Using
    End Sub

    Private Sub DrawTopAccentStrip(
        canvas As SKCanvas,
        barRect As SKRect,
        ringM As DRAVOLIOSurfaceInteractionRing.Metrics,
        dpi As Single,
        tbTheme As IMASTopBarTheme,
        intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile
    )

        If canvas Is Nothing Then Return
        If barRect.Width <= 1.0F Then Return
        If barRect.Height <= 1.0F Then Return

        ' Band height is (1.1 + 0.9 × TopBandEmphasis) × DPI, but at least 1 px. Emphasis 0 at DPI
        ' 1.5 gives 1.65 px, and the bottom edge is then snapped to the ring step.
        Dim bandH As Single = Math.Max(1.0F, (1.1F + intensity.TopBandEmphasis * 0.9F) * dpi)
        Dim bandR As Single = barRect.Top
        Dim bandB As Single = PixelSnap.Snap(barRect.Top + bandH, ringM.SnapStepPx)
        ' The strip keeps a fixed alpha of 150 whatever the theme color's own alpha is.
        Dim topColor As SKColor = ColorMath.Mix(tbTheme.BarSheen, SKColors.White, 0.22F).WithAlpha(150)

        Using p1 As New SKPaint()
            p1.IsAntialias = True
            p1.Color = topColor
            canvas.DrawRect(New SKRect(barRect.Left, bandR, barRect.Right, bandB), p1)
        End Using
    End Sub

    Private Sub DrawSheenVeil(
        canvas As SKCanvas,
        barRect As SKRect,
        tbTheme As IMASTopBarTheme,
        intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile
    )

        If canvas Is Nothing Then Return
        If barRect.Width <= 1.0F Then Return
        If barRect.Height <= 1.0F Then Return

        ' Sheen veil highlights the upper band only. The top color stays translucent
        ' and uses only a small white mix.
        Dim veilH As Single = Math.Max(6.0F, barRect.Height * (0.34F + intensity.SheenStrength * 0.06F))
        Dim veilTop As Single = barRect.Top
        ' Veil height is not scaled by DPI. A 40 px bar with SheenStrength 0.5 gives 40 × 0.37 =
        ' 14.8 px, while a 12 px bar gives 4.08, which is raised to 6.
        Dim veilBot As Single = barRect.Top + veilH
        Dim veilTopColor As SKColor = ColorMath.Mix(tbTheme.BarSheen, SKColors.White, 0.08F).WithAlpha(102)

        Using p2 As New SKPaint()
            p2.IsAntialias = True
            p2.IsDither = True
            Using veilShader As SKShader = SKShader.CreateLinearGradient(
            New SKPoint(0.0F, veilTop),
            New SKPoint(0.0F, veilBot),
            New SKColor() {veilTopColor, SKColors.Transparent},
            New Single() {0.0F, 1.0F},
            SKShaderTileMode.Clamp
        )
            p2.Shader = veilShader

            canvas.DrawRect(New SKRect(barRect.Left, barRect.Top, barRect.Right, veilBot), p2)
            End Using
        End Using
    End Sub

    Private Sub DrawArchitecturalInnerEdge(
        canvas As SKCanvas,
        barRect As SKRect,
        ringM As DRAVOLIOSurfaceInteractionRing.Metrics,
        dpi As Single,
        tbTheme As IMASTopBarTheme,
        intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile
    )

        If canvas Is Nothing Then Return
        If barRect.Width <= 1.0F Then Return
        If barRect.Height <= 1.0F Then Return

        ' The inset comes back in dips and is turned into pixels here. Emphasis 1 at DPI 2 puts
        ' the highlight 3.1 px below the top before snapping.
        Dim highlightInsetDip As Single = ResolveInnerEdgeInsetDip(intensity)
        Dim highlightInset As Single = highlightInsetDip * dpi
        Dim highlightY As Single = PixelSnap.Snap(barRect.Top + highlightInset, ringM.SnapStepPx)
        ' Alpha is 14 + 8 × TopBandEmphasis + 6 × SheenStrength, for example 28 when both are 1.
        ' The clamp and the > 0 test only matter for profile values outside that range.
        Dim highlightA As Integer = CInt(14 _
                                         + intensity.TopBandEmphasis * 8.0F _
                                         + intensity.SheenStrength * 6.0F)

        highlightA = Math.Max(0, Math.Min(255, highlightA))
        If highlightA > 0 Then
            ' The shared paint's width and color are set again before each line because the other
            ' line-drawing methods change them.
            _strokePaint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)

            _strokePaint.Color =
                ColorMath.Mix(
                    tbTheme.InnerHighlightBase,
                    SKColors.White,
                    0.12F
                ).WithAlpha(CByte(highlightA))

            canvas.DrawLine(
                barRect.Left,
                highlightY,
                barRect.Right,
                highlightY,
                _strokePaint
            )
        End If

        Dim shadowInsetDip As Single = 1.2F
        ' The bottom shadow line sits at least 1 px above the bar's bottom, whatever the DPI.
        Dim shadowInset As Single = Math.Max(shadowInsetDip * dpi, 1.0F)
        Dim shadowY As Single = PixelSnap.Snap(barRect.Bottom - shadowInset, ringM.SnapStepPx)
        ' BottomAnchorStrength 0.5 gives 13 + 4 = 17.
        Dim shadowA As Integer = CInt(13 + intensity.BottomAnchorStrength * 8.0F)
        shadowA = Math.Max(0, Math.Min(255, shadowA))
        If shadowA > 0 Then
            _strokePaint.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)

            _strokePaint.Color =
                ColorMath.Mix(
                    tbTheme.InnerShadowBase,
                    tbTheme.ShadowBase,
                    0.18F
                ).WithAlpha(CByte(shadowA))

            canvas.DrawLine(
                barRect.Left,
                shadowY,
                barRect.Right,
                shadowY,
                _strokePaint
            )
        End If
    End Sub

    Private Sub DrawBottomSeparator(
        canvas As SKCanvas,
        barRect As SKRect,
        ringM As DRAVOLIOSurfaceInteractionRing.Metrics,
        dpi As Single,
        tbTheme As IMASTopBarTheme,
        intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile
    )

        If canvas Is Nothing Then Return
        If barRect.Width <= 1.0F Then Return
        If barRect.Height <= 1.0F Then Return

        Dim bottomSeparatorAlpha As Integer = TopBarTokens.BottomSeparatorAlpha
        ' The token alpha is scaled by 0.9 + 0.22 × InnerBorderStrength + 0.08 ×
        ' BottomAnchorStrength and clamped. A result of zero skips the separator entirely.
        bottomSeparatorAlpha = CInt(bottomSeparatorAlpha *
                                (0.9F + intensity.InnerBorderStrength * 0.22F +
                                        intensity.BottomAnchorStrength * 0.08F))
        bottomSeparatorAlpha = Math.Max(0, Math.Min(255, bottomSeparatorAlpha))

        If bottomSeparatorAlpha = 0 Then Return

        Dim sw As Single =
            Math.Max(1.0F, TopBarTokens.BottomSeparatorH * dpi)

        ' This scaling comes after the 1 px floor, so a weak InnerBorderStrength can make the
        ' stroke slightly thinner than 1 px: 0.98 px at DPI 1 with a 1-dip token.
        sw *= 0.98F + intensity.InnerBorderStrength * 0.08F

        ' Lifting the line by half its width keeps the whole stroke inside the bar's bottom edge
        ' before snapping.
        Dim y As Single =
            barRect.Bottom - (sw * 0.5F)

        y = PixelSnap.Snap(y, ringM.SnapStepPx)

        _strokePaint.StrokeWidth = sw
        _strokePaint.Color =
            ColorMath.Mix(
                tbTheme.BottomSeparator,
                tbTheme.ShadowBase,
                0.05F
            ).WithAlpha(CByte(bottomSeparatorAlpha))

        Dim sepInsetDip As Single = TopBarTokens.BottomSeparatorInsetX
        ' The inset is applied at both ends, and a negative token is treated as zero.
        Dim sepInset As Single =
            Math.Max(0.0F, sepInsetDip * dpi)

        canvas.DrawLine(
            barRect.Left + sepInset,
            y,
            barRect.Right - sepInset,
            y,
            _strokePaint
        )
    End Sub

    Private Sub DrawTitle(
        canvas As SKCanvas,
        ctx As JalriRexContext,
        item As TopBarItem,
        ringM As DRAVOLIOSurfaceInteractionRing.Metrics,
        dpi As Single,
        tbTheme As IMASTopBarTheme,
        intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile
    )

        Dim titleR As SKRect = item.TitleRectPx
        If titleR.Width <= 1.0F Then Return
        If titleR.Height <= 1.0F Then Return

        ' Whitespace is trimmed, so a blank or null title draws nothing.
        Dim ttl As String =
            If(item.Title, String.Empty).Trim()

        If ttl.Length = 0 Then Return

        dpi = PixelSnap.SafeDpi(dpi)

        Dim textRect As SKRect =
            DRAVOLIOSurfaceInteractionRing.SnapBaseRect(
                titleR,
                ringM
            )
        ' The snapped text rect must be wider and taller than 2 px, a stricter threshold than the
        ' 1 px used elsewhere.
        If textRect.Width <= 2.0F Then Return
        If textRect.Height <= 2.0F Then Return

        ' TitleAlpha is raised by at most 2 %. Example: 230 with emphasis 1 gives 234.6, which
        ' rounds to 235.
        Dim a As Integer = CInt(TopBarTokens.TitleAlpha * (1.0F + intensity.TopBandEmphasis * 0.02F))
        a = Math.Max(0, Math.Min(255, a))

        Dim fg As SKColor =
            ColorMath.Mix(
                tbTheme.TitleText,
                tbTheme.InnerHighlightBase,
                0.03F
            ).WithAlpha(CByte(a))

        ' Emboss alpha is the token scaled by 0.8 + 0.16 × TopBandEmphasis + 0.04 ×
        ' BottomAnchorStrength, then clamped to a byte.
        Dim shA As Integer = TopBarTokens.TitleEmbossAlpha
        shA = CInt(shA *
                   (0.8F + intensity.TopBandEmphasis * 0.16F +
                           intensity.BottomAnchorStrength * 0.04F))
        shA = Math.Max(0, Math.Min(255, shA))

        ' The emboss color leans toward the highlight and the bevel color toward the shadow, each
        ' by a little over half, so the two sides of the text contrast.
        Dim emboss As SKColor =
            ColorMath.Mix(
                tbTheme.TitleText,
                tbTheme.InnerHighlightBase,
                0.52F + intensity.TopBandEmphasis * 0.06F
            )

        Dim bevel As SKColor =
            ColorMath.Mix(
                tbTheme.TitleText,
                tbTheme.ShadowBase,
                0.54F + intensity.BottomAnchorStrength * 0.06F
            )

        ZenleNor.Values.TypographyTextPrimitives.DrawSingleLineText(
            canvas,
            ctx,
            ttl,
            textRect,
            dpi,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
            fg,
            ZenleNor.Values.TypographyTextPrimitives.TextAlign.Center,
            False,
            Nothing,
            0.6F,
            CByte(18),
            CByte(shA),
            TopBarTokens.TitleEmbossOffsetY,
            emboss,
            bevel
        )
    End Sub

    Private Shared Function ResolveBulgeAlpha(
        intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile
    ) As Byte

        ' Linear in BodyGlowStrength and clamped to a byte: 0.5 gives 54 + 15 = 69.
        Dim value As Integer =
            CInt(54.0F + intensity.BodyGlowStrength * 30.0F)

        Return CByte(Math.Max(0, Math.Min(255, value)))
    End Function

    Private Shared Function ResolveSpecularAlpha(
        intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile
    ) As Byte

        ' SheenStrength 1 gives 44 + 34 = 78.
        Dim value As Integer =
            CInt(44.0F + intensity.SheenStrength * 34.0F)

        Return CByte(Math.Max(0, Math.Min(255, value)))
    End Function

    Private Shared Function ResolveShadowAlpha(
        intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile
    ) As Byte

        ' BottomAnchorStrength 1 gives 24 + 14 = 38.
        Dim value As Integer =
            CInt(24.0F + intensity.BottomAnchorStrength * 14.0F)

        Return CByte(Math.Max(0, Math.Min(255, value)))
    End Function

    Private Shared Function ResolveSpecularBandDip(
        intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile
    ) As Single
        ' The result is in dips: a SheenHeightMul of 1 gives a 15 dip band.
        Return 12.2F + intensity.SheenHeightMul * 2.8F
    End Function

    Private Shared Function ResolveSpecularTopPadDip(
        intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile
    ) As Single
        Return 1.0F + intensity.TopBandEmphasis * 0.65F
    End Function

    Private Shared Function ResolveInnerEdgeInsetDip(
        intensity As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile
    ) As Single

        ' The result is in dips and is multiplied by DPI where it is used.
        Return 1.0F + intensity.TopBandEmphasis * 0.55F
    End Function

    ''' <summary>
    ''' Calling this more than once does nothing. The flag is set first so that render calls stop at
    ''' once. Each release is wrapped on its own, so one failure does not stop the others.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        ClearStaticTopBarCache()

        Try : _strokePaint.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        Try : _shadow.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        Try : _logo.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
    End Sub
End Class

End Namespace
