' Computes the pixel geometry of a circular color picker. It places a hue ring, a
' saturation/brightness square inset inside it, and two slot arcs on a larger concentric oval
' below the centre. An optional apply control straddles that oval's lowest point. The themed
' overload folds a responsive profile into one effective dpi and delegates to the geometric
' overload, which scales sizes by that dpi and centres the block. A failed size check returns
' IsValid False with Bounds and SurfaceRect set to the input and the other rects empty, and the
' controller ignores input for such a layout.
Imports SkiaSharp
Imports ZenleNor.Layout

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOColorPickerLayoutEngine

    ''' <summary>
    ''' Maneja canónico de Layout de picker continuo para no depender de nombres literales dispersos.
    ''' </summary>
    Friend Structure Layout
        Friend Bounds As SKRect
        Friend SurfaceRect As SKRect
        Friend ContentRect As SKRect
        Friend PreviewRect As SKRect
        Friend PreviewPrimaryRect As SKRect
        Friend PreviewSecondaryRect As SKRect
        Friend SVRect As SKRect
        Friend HueRect As SKRect
        Friend AlphaRect As SKRect
        Friend ApplyColorRect As SKRect
        Friend ApplyLabelRect As SKRect
        Friend SlotsRect As SKRect
        Friend PrimarySlotRect As SKRect
        Friend SecondarySlotRect As SKRect
        Friend PrimaryArcOvalRect As SKRect
        Friend SecondaryArcOvalRect As SKRect
        ''' <summary>
        ''' IsCompact follows the dpi-scaled size test in Compute. IsValid becomes True only after
        ''' every size check has passed.
        ''' </summary>
        Friend IsCompact As Boolean
        Friend IsValid As Boolean
    End Structure

    ''' <summary>
    ''' Eight size values handed to the responsive resolver by the themed Compute overload.
    ''' </summary>
    Friend Shared ReadOnly ResponsiveThresholds As New DRAVOLIOResponsiveLayoutThresholds(
        300F,
        334F,
        280F,
        300F,
        230F,
        230F,
        170F,
        170F)

    Friend Function Compute(ctx As ZenleNor.Theming.JalriRexContext, pixelBounds As SKRect, sizeIntent As DRAVOLIOSize, showApplyColorOption As Boolean) As Layout
        Dim responsive As DRAVOLIOResponsiveLayoutProfile =
            DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, pixelBounds, sizeIntent, ResponsiveThresholds)
        ' The content scale is clamped to 0.62-1.24 and capped at 0.7 when Collapsed, then
        ' multiplied into the device scale. For example, DpiScale 1.5 with a Collapsed scale of
        ' 0.9 gives 1.5 x 0.7 = 1.05 before SafeDpi.
        Dim contentScale As Single = Clamp(responsive.ContentScale, 0.62F, 1.24F)
        If responsive.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
            contentScale = Math.Min(contentScale, 0.7F)
        End If

        Dim dpi As Single = General.PixelSnap.SafeDpi(responsive.DpiScale * contentScale)
        Return Compute(pixelBounds, dpi, showApplyColorOption)
    End Function

    Friend Function Compute(pixelBounds As SKRect, dpi As Single, showApplyColorOption As Boolean) As Layout
        dpi = General.PixelSnap.SafeDpi(dpi)
        Dim l As New Layout With {
            .Bounds = pixelBounds,
            .SurfaceRect = pixelBounds,
            .ContentRect = SKRect.Empty,
            .PreviewRect = SKRect.Empty,
            .PreviewPrimaryRect = SKRect.Empty,
            .PreviewSecondaryRect = SKRect.Empty,
            .SVRect = SKRect.Empty,
            .HueRect = SKRect.Empty,
            .AlphaRect = SKRect.Empty,
            .ApplyColorRect = SKRect.Empty,
            .ApplyLabelRect = SKRect.Empty,
            .SlotsRect = SKRect.Empty,
            .PrimarySlotRect = SKRect.Empty,
            .SecondarySlotRect = SKRect.Empty,
            .PrimaryArcOvalRect = SKRect.Empty,
            .SecondaryArcOvalRect = SKRect.Empty,
            .IsValid = False,
            .IsCompact = False
        }

        ' These early limits (150 x 196 bounds, 136 content width, 174 available height) are raw
        ' pixels, not scaled by dpi like the sizes below.
        If pixelBounds.Width < 150F OrElse pixelBounds.Height < 196F Then Return l

        Dim totalWidth As Single = pixelBounds.Width
        Dim totalHeight As Single = pixelBounds.Height
        ' Compact mode lowers the content width cap from 304 to 268, shrinks the allowed hue range
        ' and reduces the hub offset.
        Dim compact As Boolean = (totalHeight < 350F * dpi OrElse totalWidth < 250F * dpi)
        l.IsCompact = compact
        Dim outerPad As Single = Clamp(12F * dpi, 9F, 15F)
        Dim maxContentWidth As Single = If(compact, 268F * dpi, 304F * dpi)
        Dim cw As Single = Math.Min(totalWidth - outerPad * 2F, maxContentWidth)
        If cw < 136F Then Return l

        Dim cx As Single = pixelBounds.MidX
        Dim left As Single = cx - cw / 2F
        Dim right As Single = cx + cw / 2F
        Dim ty As Single = pixelBounds.Top + outerPad
        Dim avH As Single = pixelBounds.Bottom - outerPad - ty
        If avH < 174F Then Return l

        ' Room reserved below the ring for slots and the apply control, and beside it
        ' horizontally. The hue diameter is bounded by what remains.
        Dim hubBottomSafe As Single = 108F * dpi
        Dim miscHubHueSafe As Single = 18F * dpi

        Dim miscMaxHueVisualRect As Single = cw - miscHubHueSafe
        Dim miscMaxHueDecorativeHeight As Single = avH - hubBottomSafe

        Dim minHueDimension As Single = If(compact, 176F * dpi, 208F * dpi)
        Dim maxHueDimension As Single = If(compact, 228F * dpi, 258F * dpi)
        ' The measured space is capped at the maximum hue size. Example at dpi 1 with a 300 x
        ' 324 compact control: cw = 268, avH = 300, so min(250, 192) = 192, which lies within
        ' 176-228.
        Dim hueDiameter As Single = Math.Min(Math.Min(miscMaxHueVisualRect, miscMaxHueDecorativeHeight), maxHueDimension)
        If hueDiameter < minHueDimension Then Return l

        Dim slotMinSpace As Single = 10F * dpi
        Dim hubCenterY As Single = If(compact, 30F * dpi, 33F * dpi)

        ' 1. Disponemos el centro matemático del Arco de Rue
        Dim hueR As Single = hueDiameter / 2F
        ' Continuing the example below (hue 192, compact hubCenterY 30), the slot oval has radius
        ' 96 + 30 = 126.
        Dim slotOvalRadius As Single = hueR + hubCenterY

        ' 2. Cálculo Analítico de Contención Geométrica
        Dim applyThickness As Single = If(showApplyColorOption, 26F * dpi, 0F)
        ' Estimated depth of what hangs below the ring. With apply shown in that example it is 30
        ' + 3.5 + max(26, 33.12) = 66.62, so the block is 258.62 tall. contentTop then sits (300 -
        ' 258.62) / 2 = 20.69 below ty, centring it vertically.
        Dim visualSSvHalf As Single = hubCenterY + slotMinSpace * 0.35F + Math.Max(applyThickness, (46F * dpi * 0.72F))
        Dim visualSSvRadius As Single = hueDiameter + visualSSvHalf

        Dim contentTop As Single = ty + Math.Max(0F, avH - visualSSvRadius) / 2F
        Dim hubCx As Single = pixelBounds.MidX
        Dim hubCy As Single = contentTop + hueR

        l.HueRect = General.PixelSnap.SnapRectHalf(New SKRect(hubCx - hueR, contentTop, hubCx + hueR, contentTop + hueDiameter))

        Dim swR As Single = 24F * dpi
        Dim swH As Single = 4F * dpi
        Dim totalClear As Single = swR + swH
        ' SVRect is HueRect inset by 28 dpi on every side, so both share a centre. With a 192 ring
        ' it is 136 across, and the controller measures both its ring and disc hit tests from
        ' here.
        l.SVRect = General.PixelSnap.SnapRectHalf(New SKRect(l.HueRect.Left + totalClear, l.HueRect.Top + totalClear, l.HueRect.Right - totalClear, l.HueRect.Bottom - totalClear))

        l.PrimaryArcOvalRect = General.PixelSnap.SnapRectHalf(New SKRect(hubCx - slotOvalRadius, hubCy - slotOvalRadius, hubCx + slotOvalRadius, hubCy + slotOvalRadius))
        l.SecondaryArcOvalRect = l.PrimaryArcOvalRect ' Coincidentes mecánicamente mediante Routing Absoluto

        Dim slotHitStrokeWidth As Single = Math.Max(6F * dpi, slotMinSpace * 0.7F)
        ' Angles are degrees in screen space (Y down), so 104-147 lies at the lower left of the
        ' hub and 33-76 at the lower right. slotMinSpace fills the stroke parameter and
        ' slotHitStrokeWidth the pad, so at dpi 1 each rect reaches 10 x 0.5 + 7 = 12 px beyond
        ' the arc.
        l.PrimarySlotRect = ComputeArcHitRect(hubCx, hubCy, slotOvalRadius, 104F, 43F, slotMinSpace, slotHitStrokeWidth)
        l.SecondarySlotRect = ComputeArcHitRect(hubCx, hubCy, slotOvalRadius, 33F, 43F, slotMinSpace, slotHitStrokeWidth)

        Dim applyWidth As Single = 56F * dpi
        Dim applyTextH As Single

        ' 3. Posicionamiento ApplyControl adosado al arco
        If showApplyColorOption Then
            ' Centres the control vertically on a point just above the slot oval's lowest point
            ' (hubCy + slotOvalRadius).
            Dim applyY As Single = hubCy + slotOvalRadius - slotMinSpace * 0.18F - applyThickness / 2F
            l.ApplyColorRect = General.PixelSnap.SnapRectHalf(New SKRect(hubCx - applyWidth / 2F, applyY, hubCx + applyWidth / 2F, applyY + applyThickness))

            applyTextH = 18F * dpi
            l.ApplyLabelRect = General.PixelSnap.SnapRectHalf(New SKRect(left, l.ApplyColorRect.Bottom + 5F * dpi, right, l.ApplyColorRect.Bottom + 5F * dpi + applyTextH))
        End If

        ' Calculamos bound Bottom integral
        Dim slotsBottom As Single = Math.Max(Math.Max(l.PrimarySlotRect.Bottom, l.SecondarySlotRect.Bottom), If(l.ApplyLabelRect.IsEmpty, 0F, l.ApplyLabelRect.Bottom))

        ' ContentRect runs from contentTop to the lowest of the slot rects and the apply label.
        ' SlotsRect covers the same span below the ring.
        l.ContentRect = General.PixelSnap.SnapRectHalf(New SKRect(left, contentTop, right, slotsBottom))
        l.SlotsRect = General.PixelSnap.SnapRectHalf(New SKRect(left, l.HueRect.Bottom, right, slotsBottom))

        ' Ajustamos surface
        Dim surfaceDx As Single = If(compact, 8F, 9F) * dpi
        Dim surfaceDy As Single = If(compact, 9F, 10F) * dpi
        ' Grows ContentRect by a small dpi margin, clipped to pixelBounds on every side.
        l.SurfaceRect = General.PixelSnap.SnapRectHalf(New SKRect(Math.Max(pixelBounds.Left, l.ContentRect.Left - surfaceDx), Math.Max(pixelBounds.Top, l.ContentRect.Top - surfaceDy), Math.Min(pixelBounds.Right, l.ContentRect.Right + surfaceDx), Math.Min(pixelBounds.Bottom, l.ContentRect.Bottom + surfaceDy)))

        l.IsValid = True
        Return l
    End Function

    ''' <summary>
    ''' Takes the bounding box of nine points sampled along the arc. Neither sweep used here
    ''' contains 0, 90, 180 or 270 degrees, so the extremes fall at the endpoints and the box is
    ''' exact.
    ''' </summary>
    Private Shared Function ComputeArcHitRect(centerX As Single, centerY As Single, radius As Single, startAngle As Single, sweepAngle As Single, stroke As Single, pad As Single) As SKRect
        Dim minX As Single = Single.PositiveInfinity
        Dim minY As Single = Single.PositiveInfinity
        Dim maxX As Single = Single.NegativeInfinity
        Dim maxY As Single = Single.NegativeInfinity
        For i As Integer = 0 To 8
            Dim t As Single = i / 8.0F
            ' 0.017453292 is pi / 180, converting degrees to radians.
            Dim a As Single = (startAngle + sweepAngle * t) * 0.017453292F
            Dim px As Single = centerX + CSng(Math.Cos(a)) * radius
            Dim py As Single = centerY + CSng(Math.Sin(a)) * radius
            minX = Math.Min(minX, px)
            minY = Math.Min(minY, py)
            maxX = Math.Max(maxX, px)
            maxY = Math.Max(maxY, py)
        Next

        Dim extra As Single = stroke * 0.5F + pad
        Return General.PixelSnap.SnapRectHalf(New SKRect(minX - extra, minY - extra, maxX + extra, maxY + extra))
    End Function

    Private Shared Function Clamp(v As Single, minValue As Single, maxValue As Single) As Single
        If v < minValue Then Return minValue
        If v > maxValue Then Return maxValue
        Return v
    End Function
End Class
End Namespace
