' Computes the rectangles for one row of a list popup — the full slot, a body inset inside it, a
' text area inside the body — and the body's corner radius. Each rect goes through
' SurfaceRing.SnapBaseRect with one shared metrics object. If the slot or body comes out 1 px or
' smaller in either dimension, all-empty metrics are returned. The contract has to be non-null and
' pass AssertConsumable before any geometry is computed.
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.General

Namespace JalriRex.Components.ListPopup

    Friend NotInheritable Class ListRowLayout

        Private Sub New()
        End Sub

        Friend Structure RowMetrics
            Public SlotRect As SKRect
            Public BodyRect As SKRect
            Public TextRect As SKRect
            Public RadiusPx As Single
        End Structure

        Friend Shared Function BuildRowMetrics(
            contract As DRAVOLIOResolvedComponentContract,
            contentRect As SKRect,
            rowTop As Single,
            rowHeight As Single,
            dpi As Single,
            rowIndex As Integer,
            totalItems As Integer
        ) As RowMetrics
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)

            ' Every early return hands back this all-empty value, so callers receive either
            ' complete metrics or none.
            Dim result As New RowMetrics() With {
                .SlotRect = SKRect.Empty,
                .BodyRect = SKRect.Empty,
                .TextRect = SKRect.Empty,
                .RadiusPx = 0F
            }

            If contentRect.Width <= 1.0F OrElse rowHeight <= 1.0F Then Return result

            Dim surfaceRingMetrics As SurfaceRing.Metrics = SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)

            Dim slotRectRaw As New SKRect(contentRect.Left, rowTop, contentRect.Right, rowTop + rowHeight)
            Dim slotRect As SKRect = SurfaceRing.SnapBaseRect(slotRectRaw, surfaceRingMetrics)
            If slotRect.Width <= 1.0F OrElse slotRect.Height <= 1.0F Then Return result

            ' The 2 DIP vertical inset is split evenly between top and bottom and capped so that
            ' the body keeps 12 DIP of height where it can. For example, at dpi 1 a 20 px slot
            ' gets 1 px per side, while a 13 px slot is capped at 0.5 px.
            Dim rowVertInsetPx As Single = 2.0F * dpi
            If Single.IsNaN(rowVertInsetPx) OrElse Single.IsInfinity(rowVertInsetPx) Then rowVertInsetPx = 0F
            If rowVertInsetPx < 0F Then rowVertInsetPx = 0F

            Dim rowInsetYPx As Single = rowVertInsetPx * 0.5F
            Dim maxRowInsetY As Single = Math.Max(0F, (slotRect.Height - (12.0F * dpi)) * 0.5F)
            If rowInsetYPx > maxRowInsetY Then rowInsetYPx = maxRowInsetY

            ' The horizontal insets are measured from contentRect, not from the snapped slot.
            Dim bodyInsetLeftPx As Single = Math.Max(0F, 1.0F * dpi)
            Dim bodyInsetRightPx As Single = Math.Max(0F, 1.0F * dpi)

            Dim bodyRectRaw As New SKRect(
                contentRect.Left + bodyInsetLeftPx,
                slotRect.Top + rowInsetYPx,
                contentRect.Right - bodyInsetRightPx,
                slotRect.Bottom - rowInsetYPx
            )
            Dim bodyRect As SKRect = SurfaceRing.SnapBaseRect(bodyRectRaw, surfaceRingMetrics)
            If bodyRect.Width <= 1.0F OrElse bodyRect.Height <= 1.0F Then Return result

            ' The radius comes from the contract for the snapped body rect and then passes through
            ' SafeRadius.
            Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, bodyRect, dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)

            Dim textInsetPx As Single = 12.0F * dpi
            ' Max(6, 8) DIP always gives 8 DIP, so the text sits 12 DIP from the left edge of the
            ' body and 8 DIP from its right edge.
            Dim textRightInsetPx As Single = Math.Max(6.0F * dpi, 8.0F * dpi)

            Dim textRectRaw As New SKRect(
                bodyRect.Left + textInsetPx,
                bodyRect.Top,
                bodyRect.Right - textRightInsetPx,
                bodyRect.Bottom
            )
            Dim textRect As SKRect = SurfaceRing.SnapBaseRect(textRectRaw, surfaceRingMetrics)

            result.SlotRect = slotRect
            result.BodyRect = bodyRect
            result.TextRect = textRect
            result.RadiusPx = radiusPx
            Return result
        End Function

    End Class

End Namespace
