' Works out where a drop-down popup of a given pixel size should sit next to an anchor rectangle.
' Calculate cleans up its inputs and builds the host area the popup must stay inside. It uses the
' surface size from the supplied delegate, rescaled or dropped as needed. CalculatePopupBounds
' then picks above or below and clamps the popup, and the result is snapped through
' PixelSnap.SnapRectHalf.
Imports SkiaSharp
Imports JalriRex.General

Namespace JalriRex.Components.ListPopup
    Friend NotInheritable Class DropDownPositionPolicy
        Private Sub New()
        End Sub

        Public Shared Function Calculate(anchor As SKRect, overlaySize As SKSize, dpi As Single, gapPx As Single, surfaceSizeProvider As Func(Of SKSizeI)) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            ' NaN, infinite or sub-pixel sizes become 1 px, and a bad or negative gap becomes 0,
            ' so the arithmetic below stays finite.
            If Single.IsNaN(overlaySize.Width) OrElse Single.IsInfinity(overlaySize.Width) OrElse overlaySize.Width < 1.0F Then overlaySize.Width = 1.0F
            If Single.IsNaN(overlaySize.Height) OrElse Single.IsInfinity(overlaySize.Height) OrElse overlaySize.Height < 1.0F Then overlaySize.Height = 1.0F
            If Single.IsNaN(gapPx) OrElse Single.IsInfinity(gapPx) OrElse gapPx < 0.0F Then gapPx = 0.0F

            Dim hostBounds As SKRect
            Dim surfaceW As Integer = 0
            Dim surfaceH As Integer = 0
            If surfaceSizeProvider IsNot Nothing Then
                Dim surfaceSize = surfaceSizeProvider()
                surfaceW = surfaceSize.Width
                surfaceH = surfaceSize.Height
                If surfaceW > 0 AndAlso surfaceH > 0 Then
                    ' A surface smaller than the anchor's far edge is taken to be in
                    ' device-independent units and scaled by dpi; 800x600 at dpi 1.5 with an
                    ' anchor bottom of 700 becomes 1200x900.
                    If surfaceW < CInt(Math.Ceiling(anchor.Right)) OrElse surfaceH < CInt(Math.Ceiling(anchor.Bottom)) Then
                        surfaceW = CInt(surfaceW * dpi)
                        surfaceH = CInt(surfaceH * dpi)
                    End If
                    ' Surfaces under 64 px on either side are discarded, which sends the code to
                    ' the fallback bounds.
                    If surfaceW < 64 OrElse surfaceH < 64 Then
                        surfaceW = 0
                        surfaceH = 0
                    End If
                End If
            End If

            If surfaceW > 0 AndAlso surfaceH > 0 Then
                hostBounds = New SKRect(0.0F, 0.0F, CSng(surfaceW), CSng(surfaceH))
            Else
                ' The fallback host is the anchor plus the popup plus two gaps, so the popup
                ' always fits below the anchor.
                hostBounds = New SKRect(0.0F, 0.0F,
                    anchor.Right + overlaySize.Width + gapPx * 2.0F,
                    anchor.Bottom + overlaySize.Height + gapPx * 2.0F)
            End If
            Return PixelSnap.SnapRectHalf(CalculatePopupBounds(anchor, overlaySize, hostBounds, gapPx))
        End Function

        Private Shared Function CalculatePopupBounds(anchor As SKRect, popupSize As SKSize, hostBounds As SKRect, gapPx As Single) As SKRect
            Dim popupW = Math.Max(1.0F, popupSize.Width)
            Dim popupH = Math.Max(1.0F, popupSize.Height)

            Dim popupLeft = anchor.Left
            If popupLeft < hostBounds.Left Then popupLeft = hostBounds.Left
            ' This clamp runs after the left clamp, so a popup wider than the host ends up
            ' right-aligned and can start left of the host.
            If popupLeft + popupW > hostBounds.Right Then popupLeft = hostBounds.Right - popupW

            Dim belowTop = anchor.Bottom + gapPx
            Dim aboveTop = anchor.Top - gapPx - popupH
            Dim belowSpace = hostBounds.Bottom - (belowTop + popupH)
            Dim aboveSpace = aboveTop - hostBounds.Top

            Dim popupTop As Single
            ' Below wins if it fits or has at least as much room as above. With host bottom 600,
            ' anchor 500 to 520, height 200 and gap 4, below leaves -124 and above leaves 296, so
            ' the popup opens upward at 296.
            If belowSpace >= 0.0F OrElse belowSpace >= aboveSpace Then
                popupTop = belowTop
            Else
                popupTop = aboveTop
            End If

            If popupTop < hostBounds.Top Then popupTop = hostBounds.Top
            ' The bottom clamp runs last, so a popup taller than the host is bottom-aligned.
            If popupTop + popupH > hostBounds.Bottom Then popupTop = hostBounds.Bottom - popupH

            Return New SKRect(popupLeft, popupTop, popupLeft + popupW, popupTop + popupH)
        End Function
    End Class
End Namespace
