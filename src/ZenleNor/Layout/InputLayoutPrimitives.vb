' Derives pixel sub-rectangles inside an input control's bounds: a text area left of a right-side
' icon, a left icon slot, a right accessory area, and a content area. Each helper first passes dpi
' through PixelSnap.SafeDpi and then multiplies DIP measures by it. Horizontal padding and icon
' size come from Values.InputTokens. The accessory and content rectangles are also pulled in on
' every affected side by the interaction ring's RingPathInsetPx.
Imports SkiaSharp
Imports ZenleNor.General

Namespace ZenleNor.Layout
    ''' <summary>
    ''' Input Layout Primitives
    ''' * * *
    ''' المسئولة عن توفير دوال مساعدة لحل مشاكل تكون الـ Layout الخاصة بالمكونات المدخلة (Input Components).
    ''' </summary>
    Friend NotInheritable Class InputLayoutPrimitives
        Private Sub New()
        End Sub
        Friend Shared Function ComputeTextBoundsForRightIcon(rBase As SKRect, dpi As Single, iconBlockWidthDip As Single, Optional leftPadDip As Single = -1.0F, Optional rightPadDip As Single = 0.0F) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            ' A negative leftPadDip, the default -1, selects the token PaddingX, while passing 0
            ' means no left padding. The right edge loses the icon width and right pad; e.g. dpi 2
            ' with a 24 DIP icon gives right = rBase.Right - 48.
            If leftPadDip < 0.0F Then leftPadDip = Values.InputTokens.PaddingX
            Dim lp As Single = leftPadDip * dpi
            Dim rp As Single = rightPadDip * dpi
            Dim iw = iconBlockWidthDip * dpi
            Return New SKRect(rBase.Left + lp, rBase.Top, rBase.Right - iw - rp, rBase.Bottom)
        End Function
        Friend Shared Function ComputeInputIconSlotRect(r As SKRect, dpi As Single) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            Dim leftPad As Single = Values.InputTokens.PaddingX * dpi
            Dim idealSize = Values.InputTokens.IconSize * dpi
            ' The side is the smaller of token IconSize in pixels and the larger of 8 DIP and 55%
            ' of the height. Example: a 20 px height at dpi 1 gives max(8, 11) = 11, so a larger
            ' token size is capped at 11 px. The square is centred on MidY.
            Dim minSize = Math.Max(8.0F * dpi, r.Height * 0.55F)
            Dim s = Math.Min(idealSize, minSize)
            Return New SKRect(r.Left + leftPad, r.MidY - s / 2, r.Left + leftPad + s, r.MidY + s / 2)
        End Function
        Friend Shared Function ComputeInputRightAccessoryRect(r As SKRect, dpi As Single, reservedWidthDip As Single) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            ' A zero or negative reservation yields SKRect.Empty.
            If reservedWidthDip <= 0.0F Then Return SKRect.Empty
            Dim inset = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F).RingPathInsetPx
            Dim width = reservedWidthDip * dpi
            ' A scaled width of 1 px or less also yields Empty; e.g. 0.4 DIP at dpi 2 is 0.8 px.
            If width <= 1.0F Then Return SKRect.Empty
            Return New SKRect(r.Right - inset - width, r.Top + inset, r.Right - inset, r.Bottom - inset)
        End Function
        Friend Shared Function ComputeInputContentRect(r As SKRect, dpi As Single, hasIcon As Boolean, Optional rightReservedWidthDip As Single = 0.0F) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            Dim padL As Single = Values.InputTokens.PaddingX * dpi
            Dim inset = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F).RingPathInsetPx
            Dim left = r.Left + padL + inset
            Dim right = r.Right - padL - inset
            If hasIcon Then
                ' A fixed 28 DIP is reserved for the icon, independent of the IconSize token.
                left += 28.0F * dpi
            End If
            If rightReservedWidthDip > 0.0F Then
                right -= rightReservedWidthDip * dpi
            End If
            Dim top = r.Top + inset
            Dim bottom = r.Bottom - inset
            ' When the padding, inset and reservation exceed the width, right is clamped to left,
            ' so the content rectangle collapses to zero width rather than becoming negative.
            If right < left Then right = left
            Return New SKRect(left, top, right, bottom)
        End Function
    End Class
End Namespace
