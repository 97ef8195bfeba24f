' Computes the rectangles and corner radius for one popup list row: the full slot, an inset body,
' and a text area inside the body. Each rectangle is pixel-snapped with interaction-ring metrics,
' and if the content or an intermediate rectangle collapses to 1 px or less, all-empty metrics are
' returned.
Option Explicit On
Option Strict Off

Imports ZenleNor.Architecture
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components.ListPopup

    Friend NotInheritable Class ListRowLayout
        Private Sub New()
        End Sub

        Friend Structure RowMetrics
            Friend SlotRect As SKRect
            Friend BodyRect As SKRect
            Friend TextRect As SKRect
            Friend RadiusPx As Single
        End Structure

        Friend Shared Function BuildRowMetrics(ByVal contract As DRAVOLIOResolvedComponentContract,
                                               ByVal contentRect As SKRect,
                                               ByVal rowTop As Single,
                                               ByVal rowHeight As Single,
                                               ByVal dpi As Single,
                                               ByVal rowIndex As Integer,
                                               ByVal totalItems As Integer) As RowMetrics
            ' A null contract is rejected up front, and the contract is asserted consumable before
            ' its radius is resolved.
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)

            Dim resolved As RowMetrics = Nothing
            resolved.SlotRect = SKRect.Empty
            resolved.BodyRect = SKRect.Empty
            resolved.TextRect = SKRect.Empty
            resolved.RadiusPx = 0.0F
            ' Degenerate content or row height returns empty rectangles and a zero radius, which
            ' callers can detect from the empty BodyRect.
            If contentRect.Width <= 1.0F OrElse rowHeight <= 1.0F Then Return resolved

            Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics =
                DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)

            Dim slotRect As SKRect =
                New SKRect(contentRect.Left, rowTop, contentRect.Right, rowTop + rowHeight)
            slotRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(slotRect, metrics)
            If slotRect.Width <= 1.0F OrElse slotRect.Height <= 1.0F Then Return resolved

            ' The ring inset scales with dpi and falls back to 0 if the result is NaN, infinite or
            ' negative.
            Dim ringInsetPx As Single = 2.0F * dpi
            If Single.IsNaN(ringInsetPx) OrElse Single.IsInfinity(ringInsetPx) Then ringInsetPx = 0.0F
            If ringInsetPx < 0.0F Then ringInsetPx = 0.0F

            Dim bodyInsetPx As Single = ringInsetPx * 0.5F
            ' The body inset is capped so the body keeps at least 12 times dpi of height. Example:
            ' at dpi 1 a 20 px slot allows at most 4 px, so the 1 px inset stands.
            Dim maxInsetPx As Single = Math.Max(0.0F, (slotRect.Height - (12.0F * dpi)) * 0.5F)
            If bodyInsetPx > maxInsetPx Then bodyInsetPx = maxInsetPx

            Dim bodyGuardPx As Single = Math.Max(0.0F, 1.0F * dpi)
            Dim listEdgeGuardPx As Single = Math.Max(0.0F, 1.0F * dpi)
            Dim bodyRect As SKRect =
                New SKRect(contentRect.Left + bodyGuardPx,
                           slotRect.Top + bodyInsetPx,
                           contentRect.Right - listEdgeGuardPx,
                           slotRect.Bottom - bodyInsetPx)
            bodyRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(bodyRect, metrics)
            If bodyRect.Width <= 1.0F OrElse bodyRect.Height <= 1.0F Then Return resolved

            Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, bodyRect, dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)

            Dim textInsetX As Single = Values.CollectionTokens.RowTextPadLeftDip * dpi
            ' The right text inset is never less than 6 times dpi, whatever the token value.
            Dim rightInset As Single = Math.Max(6.0F * dpi, Values.CollectionTokens.RowTextPadRightDip * dpi)
            Dim textRect As SKRect =
                New SKRect(bodyRect.Left + textInsetX,
                           bodyRect.Top,
                           bodyRect.Right - rightInset,
                           bodyRect.Bottom)
            ' Unlike the slot and body, the text rectangle is not rejected when it snaps to a tiny
            ' size.
            textRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(textRect, metrics)

            resolved.SlotRect = slotRect
            resolved.BodyRect = bodyRect
            resolved.TextRect = textRect
            resolved.RadiusPx = radiusPx
            Return resolved
        End Function
    End Class

End Namespace
