' Static helpers for converting DIPs to pixels, snapping values and rectangles to a grid, and
' sanitizing geometry inputs for drawing. Instead of throwing, each helper replaces NaN, infinite
' or out-of-range input with a fixed fallback. SafeDpi backs the DPI helpers, Snap backs every
' snapping variant, and HasArea gates SquareInside.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.General
    Friend NotInheritable Class PixelSnap
        ''' <summary>
        ''' The private constructor keeps this shared-only class from being instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Any value below 1, including NaN, infinity and non-positive values, becomes 1, so a
        ''' scale of 0.75 is treated as 1.
        ''' </summary>
        Friend Shared Function SafeDpi(dpi As Single) As Single
            If Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) OrElse dpi <= 0.0F Then Return 1.0F

            If dpi < 1.0F Then Return 1.0F

            Return dpi
        End Function

        Friend Shared Function NormalizeDpiScale(dpi As Single) As Single
            ' Rounds the sanitized scale to two decimals, for example 1.256 to 1.26.
            Return CSng(Math.Round(CDbl(SafeDpi(dpi)), 2))
        End Function

        Friend Shared Function ToPx(dip As Single, dpi As Single) As Single
            ' A non-finite dip yields 0; the DPI is floored at 1, so 10 at 0.5 stays 10.
            If Single.IsNaN(dip) OrElse Single.IsInfinity(dip) Then Return 0.0F

            Return dip * SafeDpi(dpi)
        End Function

        Friend Shared Function Clamp01(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            If value < 0.0F Then Return 0.0F
            If value > 1.0F Then Return 1.0F

            Return value
        End Function

        Friend Shared Function ClampByte(value As Integer) As Byte
            ' Saturates to the 0..255 range instead of overflowing in CByte.
            If value <= 0 Then Return 0
            If value >= 255 Then Return 255

            Return CByte(value)
        End Function

        ''' <summary>
        ''' Rounds to the nearest multiple of the grid, with an invalid grid becoming 0.5. For
        ''' example, 3.3 becomes 3.5. Math.Round's default rounds midpoints to even, so 1.25 on a
        ''' 0.5 grid gives 1.0, not 1.5.
        ''' </summary>
        Friend Shared Function Snap(v As Single, grid As Single) As Single
            Dim safeGrid As Single = grid

            If safeGrid <= 0.0F OrElse Single.IsNaN(safeGrid) OrElse Single.IsInfinity(safeGrid) Then safeGrid = 0.5F
            Return CSng(Math.Round(CDbl(v / safeGrid)) * safeGrid)
        End Function

        Friend Shared Function SnapHalf(v As Single) As Single
            Return Snap(v, 0.5F)
        End Function

        Friend Shared Function Snap1(v As Single) As Single
            Return Snap(v, 1.0F)
        End Function

        Friend Shared Function SnapRect(r As SKRect, grid As Single) As SKRect
            Dim safeGrid As Single = grid

            ' Each edge is snapped independently, so the width and height can change by up to one
            ' grid step.
            If safeGrid <= 0.0F OrElse Single.IsNaN(safeGrid) OrElse Single.IsInfinity(safeGrid) Then safeGrid = 0.5F

            Return New SKRect(Snap(r.Left, safeGrid),
                              Snap(r.Top, safeGrid),
                              Snap(r.Right, safeGrid),
                              Snap(r.Bottom, safeGrid))
        End Function

        Friend Shared Function SnapRectHalf(r As SKRect) As SKRect
            Return SnapRect(r, 0.5F)
        End Function

        Friend Shared Function SnapRect1(r As SKRect) As SKRect
            Return SnapRect(r, 1.0F)
        End Function

        Friend Shared Function InsetAll(r As SKRect, inset As Single) As SKRect
            ' A non-positive or invalid inset returns r unchanged; an inset larger than half the
            ' size leaves the rect inverted.
            If inset <= 0.0F OrElse Single.IsNaN(inset) OrElse Single.IsInfinity(inset) Then Return r

            Dim res As SKRect = r
            res.Inflate(-inset, -inset)
            Return res
        End Function

        ''' <summary>
        ''' Returns a square centred in bounds with a side of min(sizePx, width, height). For
        ''' example, bounds (0,0,40,20) with size 30 give (10,0,30,20); it is empty whenever the
        ''' side would be 1 or less.
        ''' </summary>
        Friend Shared Function SquareInside(bounds As SKRect, sizePx As Single) As SKRect
            If Not HasArea(bounds) Then Return SKRect.Empty
            If Single.IsNaN(sizePx) OrElse Single.IsInfinity(sizePx) OrElse sizePx <= 1.0F Then Return SKRect.Empty

            Dim s As Single = Math.Min(sizePx, Math.Min(bounds.Width, bounds.Height))
            If s <= 1.0F Then Return SKRect.Empty

            Return New SKRect(bounds.MidX - (s * 0.5F),
                              bounds.MidY - (s * 0.5F),
                              bounds.MidX + (s * 0.5F),
                              bounds.MidY + (s * 0.5F))
        End Function

        Friend Shared Function PathInset(edgeInset As Single,
                                         strokeW As Single) As Single
            ' The result is the edge inset plus half the stroke, placing a stroke fully inside the
            ' edge; for example, an edge of 1 and a stroke of 2 give 2. Invalid or negative inputs
            ' count as 0.
            Dim safeStrokeW As Single = strokeW
            If Single.IsNaN(safeStrokeW) OrElse Single.IsInfinity(safeStrokeW) OrElse safeStrokeW < 0.0F Then safeStrokeW = 0.0F

            Dim safeEdgeInset As Single = edgeInset
            If Single.IsNaN(safeEdgeInset) OrElse Single.IsInfinity(safeEdgeInset) OrElse safeEdgeInset < 0.0F Then safeEdgeInset = 0.0F

            Return safeEdgeInset + (safeStrokeW / 2.0F)
        End Function

        Friend Shared Function SafeRadius(r As Single) As Single
            If Single.IsNaN(r) OrElse Single.IsInfinity(r) OrElse r < 0.0F Then Return 0.0F

            Return r
        End Function

        ''' <summary>
        ''' Shrinks a corner radius by the inset, floored at 0, so 8 minus 3 gives 5 and 2 minus 3
        ''' gives 0.
        ''' </summary>
        Friend Shared Function RadiusMinus(rad As Single,
                                           inset As Single) As Single
            Dim safeRad As Single = SafeRadius(rad)
            Dim safeInset As Single = inset

            If Single.IsNaN(safeInset) OrElse Single.IsInfinity(safeInset) OrElse safeInset < 0.0F Then safeInset = 0.0F

            Return Math.Max(0.0F, safeRad - safeInset)
        End Function

        ''' <summary>
        ''' Both sides must exceed eps strictly, so with the default of 1 a rect one pixel wide has
        ''' no area.
        ''' </summary>
        Friend Shared Function HasArea(r As SKRect, Optional eps As Single = 1.0F) As Boolean
            Return (r.Width > eps) AndAlso (r.Height > eps)
        End Function

    End Class
End Namespace
