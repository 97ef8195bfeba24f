' Computes the pixel geometry of the picker for a given size and DPI as one Layout value, which
' the control keeps and shares between the renderer and the pointer controller. The parts are
' stacked top to bottom: a preview bar split into primary and secondary halves, the
' saturation/brightness square, the hue bar, the optional apply-color row, and two slot rows.
' Sizes scale with DPI and are held within fixed ranges, and the stack is centred vertically
' inside the margins. When space is too small the result has IsValid False and empty part
' rectangles, which turns off hit testing.
Imports JalriRex.Controls
Imports SkiaSharp

Namespace JalriRex.Components
    Friend NotInheritable Class DRAVOLIOColorPickerLayoutEngine

        ''' <summary>
        ''' Compute fills every field; apart from the two flags, each is a rectangle in the same
        ''' pixel space as the bounds passed in.
        ''' </summary>
        Friend Structure Layout
            Public Bounds As SKRect
            Public SurfaceRect As SKRect
            Public ContentRect As SKRect
            Public PreviewRect As SKRect
            Public PreviewPrimaryRect As SKRect
            Public PreviewSecondaryRect As SKRect
            Public SVRect As SKRect
            Public HueRect As SKRect
            Public ApplyColorRect As SKRect
            Public SlotsRect As SKRect
            Public PrimarySlotRect As SKRect
            Public SecondarySlotRect As SKRect
            Public IsCompact As Boolean
            Public IsValid As Boolean
        End Structure

        Friend Function Compute(pixelBounds As SKRect,
                                dpi As Single,
                                showApplyColorOption As Boolean) As Layout
            dpi = General.PixelSnap.SafeDpi(dpi)

            ' Starts as an invalid result whose SurfaceRect is the full bounds; each early return
            ' below hands back this value.
            Dim result As New Layout() With {
                .Bounds = pixelBounds,
                .SurfaceRect = pixelBounds,
                .ContentRect = SKRect.Empty,
                .PreviewRect = SKRect.Empty,
                .PreviewPrimaryRect = SKRect.Empty,
                .PreviewSecondaryRect = SKRect.Empty,
                .SVRect = SKRect.Empty,
                .HueRect = SKRect.Empty,
                .ApplyColorRect = SKRect.Empty,
                .SlotsRect = SKRect.Empty,
                .PrimarySlotRect = SKRect.Empty,
                .SecondarySlotRect = SKRect.Empty,
                .IsValid = False,
                .IsCompact = False
            }

            ' Minimum size gate: below 118 by 135 pixels nothing is laid out.
            If pixelBounds.Width < 118.0F OrElse pixelBounds.Height < 135.0F Then
                Return result
            End If

            Dim innerWidth As Single = pixelBounds.Width
            ' Compact mode tightens gaps and lowers the size caps when height is under 300 or
            ' width under 190 pixels.
            Dim isCompact As Boolean = (pixelBounds.Height < 300.0F) OrElse innerWidth < 190.0F
            result.IsCompact = isCompact

            ' Margins scale with DPI but stay within 7 to 11 pixels: 8 at DPI 1, and 11 instead of
            ' 16 at DPI 2.
            Dim horizontalMargin As Single = Clamp(8.0F * dpi, 7.0F, 11.0F)
            Dim verticalMargin As Single = Clamp(8.0F * dpi, 7.0F, 11.0F)
            Dim maxContentWidth As Single = If(isCompact, 166.0F * dpi, 176.0F * dpi)
            ' Content width is capped and centred on the bounds' midpoint; a result under 104
            ' pixels is rejected.
            Dim contentWidth As Single = Math.Min(innerWidth - (horizontalMargin * 2.0F), maxContentWidth)
            If contentWidth < 104.0F Then Return result

            Dim contentLeft As Single = pixelBounds.MidX - (contentWidth / 2.0F)
            Dim contentRight As Single = pixelBounds.MidX + (contentWidth / 2.0F)
            Dim contentTop As Single = pixelBounds.Top + horizontalMargin
            Dim contentBottom As Single = pixelBounds.Bottom - verticalMargin
            Dim contentHeight As Single = contentBottom - contentTop
            If contentHeight < 116.0F Then Return result

            Dim summaryGap As Single = If(isCompact, 5.0F * dpi, 6.0F * dpi)
            Dim blockGap As Single = If(isCompact, 7.0F * dpi, 8.0F * dpi)
            ' Each strip height is a fraction of the content height held between DPI-scaled
            ' limits; the apply row and its gap collapse to zero when the option is hidden, so the
            ' stack closes up.
            Dim previewHeight As Single = Clamp(contentHeight * 0.095F, 22.0F * dpi, 29.0F * dpi)
            Dim hueHeight As Single = Clamp(contentHeight * 0.07F, 16.0F * dpi, 20.0F * dpi)
            Dim applyHeight As Single = If(showApplyColorOption, Clamp(contentHeight * 0.092F, 28.0F * dpi, 34.0F * dpi), 0.0F)
            Dim applyGap As Single = If(showApplyColorOption, summaryGap, 0.0F)
            Dim slotCardHeight As Single = Clamp(contentHeight * 0.078F, 23.0F * dpi, 27.0F * dpi)
            Dim slotGap As Single = If(isCompact, 5.0F * dpi, 6.0F * dpi)
            Dim slotsHeight As Single = slotCardHeight * 2.0F + slotGap
            Dim heightBeforeSquare As Single = previewHeight + hueHeight + applyHeight + slotsHeight + blockGap + blockGap + summaryGap + applyGap

            ' The square takes the height the fixed parts leave, limited by the content width and
            ' a cap. Example at 200 by 400 pixels, DPI 1, no apply row: content is 176 wide and
            ' 384 high, fixed parts are 29 + 20 + 60 + 8 + 8 + 6 = 131, leaving 253, so the square
            ' is capped at 156 and the stack is 287 high.
            Dim availableSquareHeight As Single = contentHeight - heightBeforeSquare
            Dim maxSquareByValue As Single = Math.Min(contentWidth, If(isCompact, 144.0F * dpi, 156.0F * dpi))
            Dim minSquareByValue As Single = If(isCompact, 78.0F * dpi, 94.0F * dpi)
            ' The lower limit wins over the available height, so a short control can produce a
            ' stack taller than the content area.
            Dim squareSize As Single = Clamp(availableSquareHeight, minSquareByValue, maxSquareByValue)

            Dim heightAfterFit As Single = previewHeight + blockGap + squareSize + blockGap + hueHeight + summaryGap + applyHeight + applyGap + slotsHeight
            ' Centres the stack in the spare height: in the example (384 - 287) / 2 = 48.5, so the
            ' preview starts at 56.5. When the stack is taller than the content, Math.Max keeps it
            ' starting at contentTop and it runs past the bottom margin.
            Dim currentY As Single = contentTop + Math.Max(0.0F, (contentHeight - heightAfterFit) / 2.0F)

            result.ContentRect = New SKRect(contentLeft, currentY, contentRight, currentY + heightAfterFit)

            result.PreviewRect = New SKRect(contentLeft, currentY, contentRight, currentY + previewHeight)
            result.PreviewPrimaryRect = New SKRect(result.PreviewRect.Left,
                                                   result.PreviewRect.Top,
                                                   result.PreviewRect.MidX,
                                                   result.PreviewRect.Bottom)
            result.PreviewSecondaryRect = New SKRect(result.PreviewRect.MidX,
                                                     result.PreviewRect.Top,
                                                     result.PreviewRect.Right,
                                                     result.PreviewRect.Bottom)
            currentY = result.PreviewRect.Bottom + blockGap

            ' The square is centred horizontally on the bounds, not aligned to the content edges,
            ' because it can be narrower than the content.
            Dim squareLeft As Single = pixelBounds.MidX - (squareSize / 2.0F)
            result.SVRect = New SKRect(squareLeft, currentY, squareLeft + squareSize, currentY + squareSize)
            currentY = result.SVRect.Bottom + blockGap

            Dim hueInset As Single = 1.0F * dpi
            result.HueRect = New SKRect(contentLeft + hueInset, currentY, contentRight - hueInset, currentY + hueHeight)
            currentY = result.HueRect.Bottom + summaryGap

            If showApplyColorOption Then
                result.ApplyColorRect = New SKRect(contentLeft, currentY, contentRight, currentY + applyHeight)
                currentY = result.ApplyColorRect.Bottom + applyGap
            End If

            result.SlotsRect = New SKRect(contentLeft, currentY, contentRight, currentY + slotsHeight)
            result.PrimarySlotRect = New SKRect(contentLeft, result.SlotsRect.Top, contentRight, result.SlotsRect.Top + slotCardHeight)
            ' The secondary slot sits one slotGap below the primary; together they fill SlotsRect
            ' exactly, since slotsHeight is two cards plus one gap.
            result.SecondarySlotRect = New SKRect(contentLeft, result.PrimarySlotRect.Bottom + slotGap, contentRight, result.PrimarySlotRect.Bottom + slotGap + slotCardHeight)

            ' SurfaceRect becomes the content block grown by a DPI-scaled inset and then snapped,
            ' replacing the full bounds it held in the invalid case.
            Dim surfaceInsetX As Single = If(isCompact, 8.0F * dpi, 9.0F * dpi)
            Dim surfaceInsetY As Single = If(isCompact, 9.0F * dpi, 10.0F * dpi)
            result.SurfaceRect = General.PixelSnap.SnapRectHalf(New SKRect(
                result.ContentRect.Left - surfaceInsetX,
                result.ContentRect.Top - surfaceInsetY,
                result.ContentRect.Right + surfaceInsetX,
                result.ContentRect.Bottom + surfaceInsetY))

            result.IsValid = True
            Return result
        End Function

        Private Shared Function Clamp(v As Single, minValue As Single, maxValue As Single) As Single
            ' NaN or infinite input falls back to the lower limit instead of spreading into the
            ' geometry.
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return minValue
            If v < minValue Then Return minValue
            If v > maxValue Then Return maxValue
            Return v
        End Function

    End Class

End Namespace
