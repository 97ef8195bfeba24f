Option Strict On
Option Explicit On
Imports JalriRex
Imports JalriRex.General
Imports SkiaSharp

Namespace JalriRex.Layout
    ''' <summary>
    ''' Layout primitives for DRAVOLIO input-like surfaces.
    ''' Location is intentionally JalriRex.Layout so the API stays interface-light and does not
    ''' depend on control internals.
    ''' </summary>
    Friend NotInheritable Class InputLayoutPrimitives

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Computes the text layout rectangle for an input-like surface when a right-side icon/button
        ''' reserves space from the right edge.
        ''' </summary>
        ''' <remarks>
        ''' This is shared geometry, so TextBox and NumericUpDown do not have to guess their text rect.
        ''' The caller still owns drawing.
        ''' </remarks>
        Public Shared Function ComputeTextBoundsForRightIcon(
            rBase As SKRect,
            dpi As Single,
            iconBlockWidthDip As Single,
            Optional leftPadDip As Single = -1.0F,
            Optional rightPadDip As Single = 0.0F
        ) As SKRect
            ' dpi acts as a scale factor, and every dip value below is multiplied by it.
            dpi = General.PixelSnap.SafeDpi(dpi)

            ' A negative left pad means use the default of 16 dip. At dpi 1.5 that is 24 px.
            If leftPadDip < 0.0F Then leftPadDip = 16.0F

            Dim leftPx As Single = leftPadDip * dpi
            Dim rightPx As Single = rightPadDip * dpi
            Dim iconBlockPx As Single = iconBlockWidthDip * dpi

            ' Not clamped. If the icon block and pads exceed the width, Right ends up left of
            ' Left.
            Return New SKRect(
                rBase.Left + leftPx,
                rBase.Top,
                rBase.Right - iconBlockPx - rightPx,
                rBase.Bottom)
        End Function

        ''' <summary>
        ''' Returns the visual slot rect used by input-like surface icons.
        ''' The icon asset itself is scaled from AssetSize inside the drawing primitives.
        ''' </summary>
        Public Shared Function ComputeInputIconSlotRect(r As SKRect, dpi As Single) As SKRect
            dpi = General.PixelSnap.SafeDpi(dpi)
            Dim leftInset As Single = 16.0F * dpi
            Dim iconSizeDip As Single = 18.0F * dpi
            ' The 18 dip icon is capped at 55% of the height, but never below 8 dip. At dpi 1 and
            ' height 24, min(18, max(8, 13.2)) gives 13.2.
            Dim maxIconSize As Single = Math.Max(8.0F * dpi, r.Height * 0.55F)
            Dim iconSize As Single = Math.Min(iconSizeDip, maxIconSize)
            ' The slot is centred vertically and sits 16 dip in from the left.
            Return New SKRect(
                r.Left + leftInset,
                r.MidY - iconSize / 2.0F,
                r.Left + leftInset + iconSize,
                r.MidY + iconSize / 2.0F)
        End Function

        ''' <summary>
        ''' Right-side accessory rectangle shared by input-like surfaces.
        ''' Returned in the same pixel space as <paramref name="r"/>.
        ''' The caller still draws the actual accessory/arrow/button.
        ''' </summary>
        Public Shared Function ComputeInputRightAccessoryRect(
            r As SKRect,
            dpi As Single,
            reservedWidthDip As Single) As SKRect

            dpi = General.PixelSnap.SafeDpi(dpi)

            ' Returns an empty rect when nothing is reserved, or when the reservation scales to 1
            ' px or less.
            If reservedWidthDip <= 0.0F Then
                Return SKRect.Empty
            End If

            Dim rc As SKRect = r
            Dim pathInsetPx As Single =
                General.SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F).RingPathInsetPx
            Dim rightReservedPx As Single = reservedWidthDip * dpi

            If rightReservedPx <= 1.0F Then
                Return SKRect.Empty
            End If

            ' Inset by the ring path inset on the top, bottom and right. The reserved width is
            ' measured in from the inset right edge.
            Return New SKRect(
                rc.Right - pathInsetPx - rightReservedPx,
                rc.Top + pathInsetPx,
                rc.Right - pathInsetPx,
                rc.Bottom - pathInsetPx)
        End Function

        ''' <summary>
        ''' Content rectangle for an input-like surface.
        ''' This keeps TextBox, NumericUpDown and future input hosts aligned on the same geometry rule.
        ''' </summary>
        Public Shared Function ComputeInputContentRect(
            r As SKRect,
            dpi As Single,
            hasIcon As Boolean,
            Optional rightReservedWidthDip As Single = 0.0F) As SKRect

            dpi = General.PixelSnap.SafeDpi(dpi)

            ' Each side gets 16 dip of padding plus the ring inset. At dpi 1, width 200, inset 1
            ' and an icon: L = 16+1+28 = 45 and R = 200-16-1 = 183.
            Dim leftPad As Single = 16.0F * dpi
            Dim stroke As Single = General.SurfaceRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F).RingPathInsetPx

            Dim contentL As Single = r.Left + leftPad + stroke
            Dim contentR As Single = r.Right - leftPad - stroke

            If hasIcon Then contentL += 28.0F * dpi
            If rightReservedWidthDip > 0.0F Then contentR -= (rightReservedWidthDip * dpi)

            Dim contentT As Single = r.Top + stroke
            Dim contentB As Single = r.Bottom - stroke

            ' Collapses to zero width at contentL rather than inverting.
            If contentR < contentL Then contentR = contentL
            Return New SKRect(contentL, contentT, contentR, contentB)
        End Function

    End Class
End Namespace
