' Paints a card's shadow and surface, and computes the geometry of an equal-spacing icon grid.
' CardPainter holds the shared contract and render scope and two owned painters, and draws the
' shadow before the surface so that the surface lands on top. DRAVOLIOCardSurfacePainter repeats
' the input guards, forwards each Draw to one CardPainter and passes Dispose through.
' IconGridLayout_Size80_EqualSpace.Compute turns a host rect, DPI and item count into a Metrics
' value. It fills that value step by step: inset, tile size, columns, rows, gaps, then content
' height.
Option Strict On
Option Explicit On
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Architecture
Imports ZenleNor.Rendering
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components

    ' Inner implementation — internal use only.
    Friend NotInheritable Class CardPainter
        Implements IDisposable

        ''' <summary>
        ''' Resolved once for the type and shared by every instance; Draw uses it for the shadow,
        ''' the surface radius and the fallback surface.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCard))
        ''' <summary>
        ''' Declares the three layers this painter works on; Draw checks against them through
        ''' RequireAnyLayer before painting anything.
        ''' </summary>
        Private Shared ReadOnly _scope As DRAVOLIOContractRenderScope =
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOCard)("CardPainter", _contract,
                DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text)

        ''' <summary>
        ''' Owned by this instance and released in Dispose, together with _prims.
        ''' </summary>
        Private ReadOnly _shadow As New DRAVOLIOShadowPainter()

        Private ReadOnly _prims As New DRAVOLIOVisualPrimitivesPainter()
        Private _disposed As Boolean

        Friend Sub New()
        End Sub

        ' ── Draw ─────────────────────────────────────────────────────────────
        Friend Sub Draw(
            canvas As SkiaSharp.SKCanvas,
            ctx As JalriRexContext,
            rPx As SKRect,
            dpi As Single,
            Optional visualStyle As DRAVOLIOCardVisualStyle = DRAVOLIOCardVisualStyle.Default,
            Optional surfaceMaterialKey As String = Nothing)

            ' After Dispose, calls do nothing, so a disposed painter is never used to draw.
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If ctx Is Nothing Then Return
            ' Rects one pixel or smaller are skipped, and so are inverted rects, because their
            ' width or height is negative.
            If rPx.Width <= 1.0F OrElse rPx.Height <= 1.0F Then Return

            _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text)
            dpi = PixelSnap.SafeDpi(dpi)

            ' ── Shadow layer — resolved through the shared surface-family recipe. ──
            Dim shadowTheme As IMASFoundationSurfaceTheme = Nothing
            ' With no theme, or no Surface theme in the foundation, the shadow is left out, but
            ' the surface below is still drawn.
            If ctx.Theme IsNot Nothing Then shadowTheme = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface
            If shadowTheme IsNot Nothing Then
                ' Secondary cards carry the same “lighter panel” identity as side panels.
                _shadow.DrawCardShadow(canvas, rPx, _contract, dpi, shadowTheme, visualStyle = DRAVOLIOCardVisualStyle.Secondary)
            End If

            ' ── Surface layer — lit surface frame with material as texture. ──
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawCardRootSurface(
                canvas,
                ctx,
                rPx,
                surfaceMaterialKey,
                dpi,
                DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, rPx, dpi),
                1.0F,
                4,
                3,
                DRAVOLIOSurfaceFrameStrength.Level3) Then
                ' Used only when the material gateway reports it did not draw; the primitives
                ' painter then draws the card surface from the contract and visual style.
                _prims.DrawCardSurface(canvas, ctx, rPx, dpi, _contract, visualStyle)
            End If
        End Sub

        ' ── Dispose ───────────────────────────────────────────────────────────
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Set before the painters are disposed, so Draw returns at once even if one of the
            ' Dispose calls below throws.
            _disposed = True
            ' Each Dispose runs in its own Try, so a failure in the shadow painter still lets the
            ' primitives painter be released.
            Try : _shadow.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, context:="Dispose") : End Try
            Try : _prims.Dispose() : Catch ex2 As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex2, context:="Dispose") : End Try
        End Sub

    End Class

    ''' <summary>
    ''' Color-theme painter for a single <see cref="DRAVOLIOCard"/>.
    ''' Orchestrates two painters per frame:
    '''   DRAVOLIOShadowPainter        — depth-scaled drop shadow
    '''   DRAVOLIOVisualPrimitivesPainter — rounded surface + content area fill
    '''
    ''' Does NOT become the component role object — see DRAVOLIOCard.
    ''' Do NOT instantiate directly. Managed exclusively by <see cref="DRAVOLIOCard"/>.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCardSurfacePainter
        Implements IDisposable

        Private ReadOnly _inner As New CardPainter()

        Friend Sub New()
        End Sub

        Friend Sub Draw(canvas As SkiaSharp.SKCanvas,
                        ctx As JalriRexContext,
                        rPx As SkiaSharp.SKRect,
                        dpi As Single,
                        Optional visualStyle As DRAVOLIOCardVisualStyle = DRAVOLIOCardVisualStyle.Default,
                        Optional surfaceMaterialKey As String = Nothing)
            ' Repeats CardPainter's guards and adds an IsEmpty check; either check alone would
            ' stop a degenerate rect.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse rPx.IsEmpty OrElse
               rPx.Width <= 1.0F OrElse rPx.Height <= 1.0F Then Return
            _inner.Draw(canvas, ctx, rPx, dpi, visualStyle, surfaceMaterialKey)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The inner painter keeps its own disposed flag, so calling this more than once is
            ' harmless.
            CType(_inner, IDisposable)?.Dispose()
        End Sub

    End Class

    ''' <summary>
    ''' Size_Layout_auto profile for <see cref="DRAVOLIOIconGridPanel"/>.
    ''' Tile size comes from the layout plan (or a DPI-scaled default); the inset uses
    ''' "size tension" smoothing: small hosts stay tight, large hosts expand smoothly.
    ''' The original EqualSpace spacing/wrap algorithm is preserved.
    ''' </summary>
    Friend NotInheritable Class IconGridLayout_Size80_EqualSpace

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Precomputed geometry metrics shared between layout owner and host.
        ''' </summary>
        Friend Structure Metrics
            Friend HostRect As SKRect
            Friend BaseRect As SKRect
            ''' <summary>
            ''' Left empty when the inset or fit area is smaller than the minimum work size; callers
            ''' can take an empty WorkRect to mean nothing fits.
            ''' </summary>
            Friend WorkRect As SKRect
            Friend Cols As Integer
            Friend Rows As Integer
            Friend TileSize As Single
            Friend ShadowPad As Single
            ''' <summary>
            ''' Equals TileSize plus twice ShadowPad; this is the width each column and the height
            ''' each row takes up.
            ''' </summary>
            Friend Footprint As Single
            Friend GapX As Single
            Friend GapY As Single
            ''' <summary>
            ''' Total grid height: the rows plus a vertical gap above, between and below them.
            ''' </summary>
            Friend ContentH As Single
        End Structure

        Private Shared Function Clamp(v As Single, a As Single, b As Single) As Single
            If v < a Then Return a
            If v > b Then Return b
            Return v
        End Function

        Private Shared Function ClampInt(v As Integer, a As Integer, b As Integer) As Integer
            If v < a Then Return a
            If v > b Then Return b
            Return v
        End Function

        ''' <summary>
        ''' The result is not clamped; t = 0 gives a and t = 1 gives b.
        ''' </summary>
        Private Shared Function Lerp(a As Single, b As Single, t As Single) As Single
            Return a + (b - a) * t
        End Function

        ' Smooth quintic step (Perlin smootherstep)
        Private Shared Function SmootherStep(x As Single) As Single
            Dim t As Single = Clamp(x, 0.0F, 1.0F)
            ' Computes 6t^5 − 15t^4 + 10t^3 on the clamped input; it maps 0 to 0, 0.5 to 0.5 and 1
            ' to 1, with a flat slope at both ends.
            Return t * t * t * (t * (t * 6.0F - 15.0F) + 10.0F)
        End Function

        ' Generic tension controller (smoothly scales layout by size)
        Private Shared Function ComputeSizeTension(r As SKRect) As Single
            ' For a 600×400 host the metric is 1000/3000 ≈ 0.333, which smootherstep turns into
            ' about 0.21; hosts whose width plus height reaches 3000 saturate at 1.
            Dim metric As Single = (r.Width + r.Height) / 3000.0F
            Return SmootherStep(metric)
        End Function

        Friend Shared Function Compute(hostRect As SKRect,
                                       dpi As Single,
                                       total As Integer,
                                       Optional layoutPlan As DRAVOLIOTileBoxLayoutPlan = Nothing) As Metrics
            Dim m As New Metrics()
            m.HostRect = hostRect
            m.BaseRect = hostRect
            m.WorkRect = SKRect.Empty
            m.Cols = 1
            m.Rows = 0
            m.TileSize = 0.0F
            m.ShadowPad = 0.0F
            m.Footprint = 0.0F
            m.GapX = 0.0F
            m.GapY = 0.0F
            m.ContentH = 0.0F
            ' The early returns below give these defaults: one column, zero rows, zero sizes and
            ' an empty WorkRect.
            If total <= 0 Then Return m
            If hostRect.Width < 10.0F OrElse hostRect.Height < 10.0F Then Return m

            dpi = PixelSnap.SafeDpi(dpi)

            Dim baseRect As SKRect = hostRect
            m.BaseRect = baseRect
            Dim tension As Single = ComputeSizeTension(baseRect)

            ' Without a plan, a tension of 0.21 at dpi 1 gives an inset of 4 + 8 × 0.21 ≈ 5.68 px.
            Dim inset As Single = If(layoutPlan IsNot Nothing,
                                     layoutPlan.SafeInsetPx,
                                     Lerp(4.0F * dpi, 12.0F * dpi, tension))

            Dim work As SKRect = baseRect
            work.Inflate(-inset, -inset)

            ' The default of 40 is not scaled by dpi, unlike the other defaults here.
            Dim minWorkSize As Single = If(layoutPlan IsNot Nothing, layoutPlan.MinWorkSizePx, 40.0F)
            If work.Width < minWorkSize OrElse work.Height < minWorkSize Then
                m.WorkRect = SKRect.Empty
                Return m
            End If

            Dim tileSize As Single = If(layoutPlan IsNot Nothing,
                                        layoutPlan.TileSizePx,
                                        92.0F * dpi)
            Dim tileSizeMin As Single = If(layoutPlan IsNot Nothing,
                                           Math.Min(layoutPlan.TileSizePx,
                                                    72.0F * dpi * layoutPlan.MetricScale),
                                           72.0F * dpi)
            ' Keeps room for 24·dpi of side gaps, but the cap never falls below the minimum tile;
            ' so on a very narrow work area the tile stays at its minimum size.
            Dim maxTile As Single = Math.Max(tileSizeMin, work.Width - 24.0F * dpi)
            If tileSize > maxTile Then tileSize = maxTile
            If tileSize < tileSizeMin Then tileSize = tileSizeMin

            ' Fixed at zero, so Footprint equals TileSize and fitWork equals work.
            Dim shadowPad As Single = 0.0F

            Dim footprint As Single = tileSize + shadowPad * 2.0F
            If footprint <= 2.0F Then Return m
            m.TileSize = tileSize
            m.ShadowPad = shadowPad
            m.Footprint = footprint

            Dim fitWork As SKRect = work
            fitWork.Inflate(-shadowPad, -shadowPad)
            If fitWork.Width < minWorkSize OrElse fitWork.Height < minWorkSize Then
                m.WorkRect = SKRect.Empty
                Return m
            End If
            m.WorkRect = fitWork

            ' Columns are capped at ten.
            Dim maxCols As Integer = Math.Max(1, 10)
            Dim gapXMin As Single = If(layoutPlan IsNot Nothing, layoutPlan.MinGapXPx, 10.0F * dpi)
            Dim gapXMax As Single = If(layoutPlan IsNot Nothing, layoutPlan.MaxGapXPx, 28.0F * dpi)

            ' The estimate counts only the gaps between tiles. With a width of 588.64, a footprint
            ' of 92 and a gap of 10, it gives floor(598.64/102) = 5.
            Dim columns As Integer = CInt(Math.Floor((fitWork.Width + gapXMin) / (footprint + gapXMin)))
            columns = ClampInt(columns, 1, maxCols)

            ' Also requires the outer gaps. At a width of 510 the estimate is 5, but 5×92 + 6×10 =
            ' 520 > 510, so it drops to 4.
            Do While columns > 1 AndAlso (columns * footprint + (columns + 1) * gapXMin) > fitWork.Width
                columns -= 1
            Loop

            If columns < 1 Then columns = 1
            m.Cols = columns

            ' For example, 12 items in 5 columns take ceil(2.4) = 3 rows; an item count that is
            ' already positive means at least one row.
            Dim rows As Integer = CInt(Math.Ceiling(CSng(total) / CSng(columns)))
            rows = Math.Max(1, rows)
            m.Rows = rows

            Dim surplusW As Single = fitWork.Width - (columns * footprint)
            ' Spreads the leftover width over columns + 1 slots. Using the example above, (588.64
            ' − 460)/6 ≈ 21.44, which lies within the 10–28 px range and is kept.
            Dim gapCandidate As Single = If(surplusW > 0,
                                            surplusW / (columns + 1),
                                            0.0F)

            Dim gapX As Single = gapCandidate
            If gapX > gapXMax Then gapX = gapXMax
            If gapX < gapXMin Then gapX = gapXMin
            ' A positive candidate below the minimum wins over gapXMin. When the surplus is zero
            ' or negative the candidate is 0, so gapXMin is used instead.
            If gapX > gapCandidate AndAlso gapCandidate > 0.0F Then gapX = gapCandidate
            If gapX < 0.0F Then gapX = 0.0F
            m.GapX = gapX

            ' The default vertical gap is 14·dpi; negative values from a plan are raised to zero.
            Dim gapY As Single = If(layoutPlan IsNot Nothing,
                                    layoutPlan.GapYPx,
                                    14.0F * dpi)
            If gapY < 0.0F Then gapY = 0.0F
            m.GapY = gapY

            ' For 3 rows with a footprint of 92 and a gap of 14: 3×92 + 4×14 = 332.
            Dim ch As Single = rows * footprint + (rows + 1) * gapY
            ' Non-finite or negative heights are reported as zero, so the value stays usable as a
            ' scroll or layout extent.
            If Single.IsNaN(ch) OrElse Single.IsInfinity(ch) OrElse ch < 0.0F Then ch = 0.0F
            m.ContentH = ch
            Return m
        End Function

    End Class

End Namespace
