' Computes segmented-control geometry: a preferred height from a base row height and, for a host
' rectangle, an inset pill split into equal-width segments with the indicator on the selected one.
' Compute leaves the rectangles empty when the host is too small, when fewer than two items exist,
' or when segments would be too narrow, so callers must accept empty metrics. Insets scale with
' the shorter host side, and rectangles are snapped to the step reported by SurfaceRing.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex
Imports JalriRex.General

Namespace JalriRex.Components
    Friend NotInheritable Class SegmentedControlLayout

        Public Property InsetXRatio As Single = 0.11F
        Public Property InsetYRatio As Single = 0.06F
        Public Property HeightRatioToRow As Single = 1.0526316F
        Public Property MinHeightDp As Single = 30.0F
        Public Property InnerCornerDp As Single = 5.0F

        ''' <summary>
        ''' Example: a 28 px row at dpi 1 gives 29.47 px, which is below the 30 px floor, so the
        ''' result is 30; at dpi 2 the floor is 60.
        ''' </summary>
        Public Function PreferredHeightPx(baseRowHeightPx As Single, dpi As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)

            Dim hpx = baseRowHeightPx * HeightRatioToRow
            Dim hmin = MinHeightDp * dpi
            If hpx < hmin Then hpx = hmin
            Return hpx
        End Function

        Friend NotInheritable Class Metrics
            Public HostR As SKRect = SKRect.Empty
            Public PillR As SKRect = SKRect.Empty
            Public Segments As SKRect() = Array.Empty(Of SKRect)()
            Public IndicatorR As SKRect = SKRect.Empty

            Public Radius As Single
            Public InnerRadius As Single
            Public HeightPx As Single
            Public HairW As Single
        End Class

        Public Function Compute(hostRect As SKRect, itemsCount As Integer, selectedIndex As Integer, dpi As Single) As Metrics
            Dim m As New Metrics()
            m.HostR = hostRect

            dpi = PixelSnap.SafeDpi(dpi)
            ' Set before the early returns, so even empty metrics carry a hairline width of at
            ' least 1.
            m.HairW = Math.Max(1.0F, 1.0F * dpi)

            If hostRect.IsEmpty OrElse hostRect.Width <= 1.0F OrElse hostRect.Height <= 1.0F Then Return m
            If itemsCount < 2 Then Return m

            Dim [step] = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F).SnapStepPx

            Dim hPx = Math.Max(1.0F, hostRect.Height)
            m.HeightPx = hPx

            ' Example: for a 300x40 host, w = 40, so padX = 4.4 and padY = 2.4, well under the
            ' caps of 133.2 and 17.1.
            Dim w = Math.Max(1.0F, Math.Min(hostRect.Width, hostRect.Height))

            Dim padX = w * Me.InsetXRatio
            Dim padY = w * Me.InsetYRatio

            ' The 45% cap comes first and the zero clamp after it, because a host 2 px or smaller
            ' in a dimension makes the cap negative.
            Dim maxX = (hostRect.Width - 2.0F) * 0.45F
            Dim maxY = (hostRect.Height - 2.0F) * 0.45F
            If padX > maxX Then padX = maxX
            If padY > maxY Then padY = maxY
            If padX < 0.0F Then padX = 0.0F
            If padY < 0.0F Then padY = 0.0F

            Dim pill = SKRect.Create(hostRect.Left + padX, hostRect.Top + padY,
                                     Math.Max(1.0F, hostRect.Width - padX * 2.0F),
                                     Math.Max(1.0F, hostRect.Height - padY * 2.0F))

            pill = PixelSnap.SnapRect(pill, [step])
            m.PillR = pill

            Dim rr = m.PillR.Height
            ' A radius of half the pill height gives fully rounded ends.
            m.Radius = rr * 0.5F

            Dim innerDp As Single = Me.InnerCornerDp
            If innerDp < 0.0F Then innerDp = 0.0F
            m.InnerRadius = Math.Max(0.0F, innerDp * dpi)

            Dim n = itemsCount
            ' All n entries exist from here on, so an early return below leaves them as default
            ' rects and IndicatorR empty.
            ReDim m.Segments(n - 1)

            Dim segW = m.PillR.Width / n
            If segW <= 0.5F Then Return m

            For i As Integer = 0 To n - 1
                Dim x0 = m.PillR.Left + i * segW
                ' The last segment ends exactly at the pill's right edge, so floating-point
                ' accumulation leaves no gap.
                Dim x1 = If(i = n - 1, m.PillR.Right, x0 + segW)

                Dim seg = New SKRect(x0, m.PillR.Top, x1, m.PillR.Bottom)
                seg = PixelSnap.SnapRect(seg, [step])
                m.Segments(i) = seg
            Next

            ' An out-of-range selection is clamped; with 3 items, -1 picks segment 0 and 7 picks
            ' segment 2.
            Dim idx = Math.Max(0, Math.Min(selectedIndex, n - 1))
            m.IndicatorR = m.Segments(idx)

            Return m
        End Function

    End Class
End Namespace
