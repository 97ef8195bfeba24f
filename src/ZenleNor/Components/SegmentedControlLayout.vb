' Turns a host rectangle, item count, selection and dpi into the geometry of a segmented control:
' an inset pill, equal-width segment slots and the selected slot's indicator rect.
' PreferredHeightPx sizes the host, then Compute fills a new Metrics from it. The style properties
' are read on each call, so changes apply on the next Compute.
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' Pure geometry helper for SegmentedControl.
    ''' Owns ALL size/layout decisions so that View only does drawing + input.
    ''' </summary>
    Friend NotInheritable Class SegmentedControlLayout
        ''' <summary>
        ''' Result of Compute; fields an early exit never reaches keep their defaults, so Segments
        ''' stays an empty array.
        ''' </summary>
        Friend NotInheritable Class Metrics
            Friend HostR As SKRect = SKRect.Empty
            Friend PillR As SKRect = SKRect.Empty
            Friend Segments As SKRect() = System.Array.Empty(Of SKRect)()
            Friend IndicatorR As SKRect = SKRect.Empty
            Friend Radius As Single
            Friend InnerRadius As Single
            Friend HeightPx As Single
            Friend HairW As Single
        End Class

        ' --- Style knobs ---
        Friend Property InsetXRatio As Single = Values.SegmentedControlTokens.InsetXRatio
        Friend Property InsetYRatio As Single = Values.SegmentedControlTokens.InsetYRatio
        Friend Property HeightRatioToRow As Single = Values.SegmentedControlTokens.HeightRatioToRow
        Friend Property MinHeightDp As Single = Values.SegmentedControlTokens.MinHeight
        Friend Property InnerCornerDp As Single = Values.SegmentedControlTokens.InnerCornerRadius

        ''' <summary>
        ''' With a 40px row, a ratio of 0.8 and a minimum of 28 at dpi 1.5, the row gives 32 and the
        ''' floor gives 42, so 42 is returned.
        ''' </summary>
        Friend Function PreferredHeightPx(baseRowHeightPx As Single, dpi As Single) As Single
            dpi = ZenleNor.General.PixelSnap.SafeDpi(dpi)

            Dim hByRow = baseRowHeightPx * HeightRatioToRow
            Dim hMin = MinHeightDp * dpi

            Dim h = hByRow
            If h < hMin Then h = hMin
            Return h
        End Function

        Friend Function Compute(hostRect As SKRect, itemsCount As Integer, selectedIndex As Integer, dpi As Single) As Metrics
            Dim m As New Metrics()
            m.HostR = hostRect

            dpi = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            ' Set before the early returns so callers always get a hairline of at least one pixel.
            m.HairW = Math.Max(1.0F, 1.0F * dpi)

            If hostRect.IsEmpty OrElse hostRect.Width <= 1.0F OrElse hostRect.Height <= 1.0F Then Return m
            If itemsCount < 2 Then Return m

            ' Snap steps
            Dim metrics = ZenleNor.General.DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            Dim snapStep = metrics.SnapStepPx

            ' HostR is expected to be already snapped by callers.
            Dim height = Math.Max(1.0F, hostRect.Height)
            m.HeightPx = height

            ' Insets scale from the shorter host side, so a wide control keeps insets sized to its
            ' height.
            Dim w = Math.Max(1.0F, Math.Min(hostRect.Width, hostRect.Height))
            Dim insetX = w * InsetXRatio
            Dim insetY = w * InsetYRatio

            ' clamp extremely narrow hosts
            Dim innerW = (hostRect.Width - (2.0F)) * 0.45F
            Dim innerH = (hostRect.Height - (2.0F)) * 0.45F
            If insetX > innerW Then insetX = innerW
            If insetY > innerH Then insetY = innerH
            If insetX < 0 Then insetX = 0
            If insetY < 0 Then insetY = 0

            Dim rawPill = SKRect.Create(hostRect.Left + insetX,
                                        hostRect.Top + insetY,
                                        Math.Max(1.0F, hostRect.Width - insetX * 2.0F),
                                        Math.Max(1.0F, hostRect.Height - insetY * 2.0F))

            m.PillR = ZenleNor.General.PixelSnap.SnapRect(rawPill, snapStep)

            Dim th = m.PillR.Height
            m.Radius = th * 0.5F

            Dim innerCornerPx = InnerCornerDp
            If innerCornerPx < 0 Then innerCornerPx = 0
            m.InnerRadius = Math.Max(0.0F, innerCornerPx * dpi)

            Dim n = itemsCount
            ReDim m.Segments(n - 1)
            Dim segW = m.PillR.Width / CSng(n)
            ' Below half a pixel the array holds n empty rects and IndicatorR stays empty.
            If segW <= 0.5F Then Return m

            Dim j As Integer
            For j = 0 To n - 1
                Dim left = m.PillR.Left + segW * j
                ' The last slot ends exactly at the pill's right edge, so float rounding can't
                ' leave a gap.
                Dim right = If(j = n - 1, m.PillR.Right, left + segW)
                Dim sr = New SKRect(left, m.PillR.Top, right, m.PillR.Bottom)
                m.Segments(j) = ZenleNor.General.PixelSnap.SnapRect(sr, snapStep)
            Next

            ' Clamping makes -1 select the first slot and a too-large index select the last.
            Dim si = Math.Max(0, Math.Min(selectedIndex, n - 1))
            m.IndicatorR = m.Segments(si)

            Return m
        End Function
    End Class

End Namespace
