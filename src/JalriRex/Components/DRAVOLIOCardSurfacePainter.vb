' Two independent helpers for card drawing and icon-grid layout. DRAVOLIOCardSurfacePainter owns
' one CardPainter, drops calls whose canvas, context or rectangle cannot be drawn, and passes the
' rest through unchanged. IconGridLayout_Size80_EqualSpace is a shared-only calculator that turns
' a host rectangle, DPI and item count into a Metrics value. It insets the host by a
' size-dependent margin, sizes each tile, fits as many columns as the minimum gaps allow, spreads
' the leftover width into equal gaps, then derives rows and total content height.
Imports SkiaSharp
Imports JalriRex
Imports JalriRex.General
Imports JalriRex.Theming

Namespace JalriRex.Components

    ' ============================================================
    '  DRAVOLIOCardSurfacePainter
    '  Wrapper quanh CardPainter de ve be mat card.
    ' ============================================================
    Friend NotInheritable Class DRAVOLIOCardSurfacePainter
        Implements IDisposable

        ' ============================================================
        '  PRIVATE FIELDS
        ' ============================================================
        Private ReadOnly _inner As CardPainter

        ' ============================================================
        '  CONSTRUCTOR
        ' ============================================================
        Public Sub New()
            _inner = New CardPainter()
        End Sub

        ' ============================================================
        '  DRAW CARD SURFACE
        ' ============================================================
        Public Sub Draw(canvas As SKCanvas,
                        ctx As ThemeContext,
                        rPx As SKRect,
                        dpi As Single,
                        Optional visualStyle As CardVisualStyle = CardVisualStyle.Default)
            '   canvas     : SKCanvas - Canvas vẽ
            '   ctx        : ThemeContext - Theme context (màu sắc, metrics)
            '   rPx        : SKRect  - Vùng vẽ (pixel)
            '   dpi        : Single  - Hệ số scale DPI
            '   visualStyle: CardVisualStyle - Kiểu viền của card
            ' ============================================================

            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Rectangles one pixel wide or tall, or smaller, are skipped along with empty ones.
            If rPx.IsEmpty OrElse rPx.Width <= 1 OrElse rPx.Height <= 1 Then Return

            _inner.Draw(canvas, ctx, rPx, dpi, visualStyle)
        End Sub

        ' ============================================================
        '  IDisposable
        ' ============================================================
        Public Sub Dispose() Implements IDisposable.Dispose
            ' The painter created in the constructor is disposed with this wrapper, so it must not
            ' be used after Dispose.
            _inner?.Dispose()
        End Sub
    End Class

    ' =======================================================================================================
    '   IconGridLayout_Size80_EqualSpace — FULL GRID CONTENT + FIXED TILE + EQUAL GAP
    ' =======================================================================================================
    Friend NotInheritable Class IconGridLayout_Size80_EqualSpace

        ''' <summary>
        ''' On early exit Cols is 1 and Rows, sizes and gaps are 0, so callers can treat Rows = 0 as
        ''' nothing to lay out.
        ''' </summary>
        Friend Structure Metrics
            Public HostRect As SKRect
            Public BaseRect As SKRect
            Public WorkRect As SKRect

            Public Cols As Integer
            Public Rows As Integer

            Public TileSize As Single
            Public ShadowPad As Single
            Public Footprint As Single

            Public GapX As Single
            Public GapY As Single

            Public ContentH As Single
        End Structure

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Assumes a &lt;= b; otherwise a wins for low values.
        ''' </summary>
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

        Private Shared Function Lerp(a As Single, b As Single, t As Single) As Single
            Return a + (b - a) * t
        End Function

        ''' <summary>
        ''' Ken Perlin's smootherstep curve: flat at 0 and 1 with zero first and second derivatives,
        ''' after clamping the input.
        ''' </summary>
        Private Shared Function SmootherStep(x As Single) As Single
            Dim t = Clamp(x, 0.0F, 1.0F)
            Return t * t * t * (t * (t * 6.0! - 15.0!) + 10.0!)
        End Function

        Private Shared Function ComputeSizeTension(r As SKRect) As Single
            ' Width plus height of 3000 px or more gives full tension. For 800x600, v = 0.467 and
            ' the result is about 0.438.
            Dim v = (r.Width + r.Height) / 3000.0!
            Return SmootherStep(v)
        End Function

        Friend Shared Function Compute(hostRect As SKRect, dpi As Single, total As Integer) As Metrics

            Dim m As New Metrics()

            m.HostRect = hostRect
            m.BaseRect = hostRect
            m.WorkRect = SKRect.Empty
            m.Cols = 1
            m.Rows = 0
            m.TileSize = 0
            m.ShadowPad = 0
            m.Footprint = 0
            m.GapX = 0
            m.GapY = 0
            m.ContentH = 0

            If total <= 0 Then Return m

            If hostRect.Width < 10 OrElse hostRect.Height < 10 Then Return m

            dpi = PixelSnap.SafeDpi(dpi)

            Dim baseR = hostRect
            m.BaseRect = baseR

            Dim tension = ComputeSizeTension(baseR)
            ' Outer margin grows from 4 to 12 DPI units with host size; 800x600 at dpi 1 gives
            ' about 7.5 px.
            Dim padOuter = Lerp(4 * dpi, 12 * dpi, tension)

            Dim workR = baseR
            workR.Inflate(-padOuter, -padOuter)

            If workR.Width < 40 OrElse workR.Height < 40 Then
                m.WorkRect = SKRect.Empty
                Return m
            End If

            Dim tileSize = 92.0F * dpi
            Dim minTile = 72.0F * dpi

            ' Tile starts at 92 units and is capped so at least 24 units of width remain, but is
            ' never below 72. For a narrow area the tile can therefore be wider than the work
            ' rect.
            Dim hardMaxTile = Math.Max(minTile, workR.Width - 24.0F * dpi)
            If tileSize > hardMaxTile Then tileSize = hardMaxTile
            If tileSize < minTile Then tileSize = minTile
            ' Shadow padding is zero here, so footprint equals tile size and the second inset
            ' leaves the rectangle unchanged.
            Dim shadowPad = 0.0F

            Dim footprint = tileSize + shadowPad * 2.0F
            If footprint <= 2 Then Return m

            m.TileSize = tileSize
            m.ShadowPad = shadowPad
            m.Footprint = footprint

            Dim work = workR
            work.Inflate(-shadowPad, -shadowPad)

            If work.Width < 40 OrElse work.Height < 40 Then
                m.WorkRect = SKRect.Empty
                Return m
            End If

            m.WorkRect = work

            ' Evaluates to a cap of 10 columns.
            Dim maxColsCap = Math.Max(1, 10)

            Dim minGapX = 10.0F * dpi
            Dim maxGapX = 28.0F * dpi

            ' First estimate fits n tiles with n-1 inner gaps; the loop below tightens it to
            ' require outer gaps on both sides too.
            Dim cols = CInt(Math.Floor((work.Width + minGapX) / (footprint + minGapX)))
            cols = ClampInt(cols, 1, maxColsCap)

            While cols > 1 AndAlso (cols * footprint + (cols + 1) * minGapX) > work.Width
                cols -= 1
            End While
            If cols < 1 Then cols = 1

            m.Cols = cols

            ' Rows round up, so a partly filled last row counts. 20 items in 7 columns gives 3
            ' rows.
            Dim rows = CInt(Math.Ceiling(total / CSng(cols)))
            rows = Math.Max(1, rows)
            m.Rows = rows

            Dim usedW = cols * footprint
            Dim remainW = work.Width - usedW
            ' With 785 px wide work and 7 tiles of 92, remaining 141 px split over 8 gaps gives
            ' 17.6 px.
            Dim idealGapX = If(remainW > 0, remainW / (cols + 1), 0.0F)

            Dim gapX = idealGapX
            If gapX > maxGapX Then gapX = maxGapX
            If gapX < minGapX Then gapX = minGapX
            ' If the ideal gap is below the minimum but positive, the smaller ideal gap is kept so
            ' tiles still fit; only when no width remains does the minimum gap apply.
            If gapX > idealGapX AndAlso idealGapX > 0 Then gapX = idealGapX
            If gapX < 0 Then gapX = 0

            m.GapX = gapX

            Dim gapY = 14.0F * dpi
            If gapY < 0 Then gapY = 0
            m.GapY = gapY

            ' Counts gaps above, between and below rows, for example 3 rows of 92 with 14 gaps
            ' gives 332. The height is not limited to the work rect and may exceed it.
            Dim contentH = rows * footprint + (rows + 1) * gapY
            If Single.IsNaN(contentH) OrElse Single.IsInfinity(contentH) OrElse contentH < 0 Then
                contentH = 0
            End If
            m.ContentH = contentH

            Return m
        End Function

    End Class

End Namespace
