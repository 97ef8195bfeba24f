' Lays out a top bar from a host rectangle and a DPI scale, and stores the results as pixel
' rectangles on a TopBarItem. The rectangles are the bar strip, a centered logo box, a centered
' title box and a drag zone between the side paddings. UpdateLayout writes every rectangle on each
' call and clears them to empty when the host or bar is too small, so callers must run it before
' painting or hit testing. UpdateHover then tests a point against the item's drag zone and records
' the result on the item.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports JalriRex.General

Namespace JalriRex.Components
    Friend NotInheritable Class TopBarController

        ''' <summary>
        ''' leftReservedPx keeps space on the left out of the title and drag areas but does not
        ''' shift the logo. Example at dpi 1, host 0,0-800,100, 45 reserved: bar 0,0-800,56, logo
        ''' about 366-434 by 7.8-48.2, title 152-648 by 10-46, drag 59-786 by 10-46.
        ''' </summary>
        Public Sub UpdateLayout(item As TopBarItem, hostRectPx As SKRect, dpi As Single, Optional leftReservedPx As Single = 0.0F)
            If item Is Nothing Then Return

            ' An invalid scale falls back to 1 so every padding below stays finite and positive.
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = 1.0F
            End If

            ' A bad or negative reservation counts as none, so leftLimit never moves left of the
            ' bar's own padding.
            If Single.IsNaN(leftReservedPx) OrElse Single.IsInfinity(leftReservedPx) OrElse leftReservedPx < 0.0F Then
                leftReservedPx = 0.0F
            End If

            ' For a degenerate host all four rectangles are cleared, so painters and hit tests see
            ' nothing stale from an earlier layout.
            If hostRectPx.Width <= 1.0F OrElse hostRectPx.Height <= 1.0F Then
                item.BarRectPx = SKRect.Empty
                item.DragRectPx = SKRect.Empty
                item.TitleRectPx = SKRect.Empty
                item.LogoRectPx = SKRect.Empty
                Return
            End If

            ' The bar is 56 units tall scaled by dpi, but never taller than the host, and always
            ' spans the host's full width.
            Dim desiredHeightPx As Single = 56.0F * dpi
            Dim barRectPx As New SKRect(
                hostRectPx.Left,
                hostRectPx.Top,
                hostRectPx.Right,
                Math.Min(hostRectPx.Bottom, hostRectPx.Top + desiredHeightPx))

            item.BarRectPx = barRectPx

            ' With a tiny dpi the bar can still come out 1 pixel high or less; the bar rectangle
            ' is kept but its children are cleared.
            If barRectPx.Width <= 1.0F OrElse barRectPx.Height <= 1.0F Then
                item.DragRectPx = SKRect.Empty
                item.TitleRectPx = SKRect.Empty
                item.LogoRectPx = SKRect.Empty
                Return
            End If

            Dim sidePadPx As Single = 14.0F * dpi
            Dim vertPadPx As Single = 10.0F * dpi

            ' The title and drag areas live between these limits; a large reservation can push
            ' leftLimit past rightLimit.
            Dim leftLimit As Single = barRectPx.Left + sidePadPx + leftReservedPx
            Dim rightLimit As Single = barRectPx.Right - sidePadPx

            ' This is the width-to-height ratio of the logo box; its height is 72% of the bar.
            Dim desiredLogoW As Single = 1.6801504F
            Dim desiredLogoH As Single = barRectPx.Height * 0.72F
            Dim desiredLogoWidth As Single = desiredLogoH * desiredLogoW
            Dim maxLogoWidth As Single = barRectPx.Width * 0.7F

            ' The logo is capped at 70% of the bar width, and its height shrinks by the same ratio
            ' so the aspect is kept.
            If desiredLogoWidth > maxLogoWidth Then
                desiredLogoWidth = maxLogoWidth
                desiredLogoH = desiredLogoWidth / desiredLogoW
            End If

            Dim logoLeft As Single = barRectPx.MidX - (desiredLogoWidth / 2.0F)
            Dim logoTop As Single = barRectPx.MidY - (desiredLogoH / 2.0F)

            ' The logo rectangle is computed even when the title is the one shown.
            item.LogoRectPx = New SKRect(logoLeft, logoTop, logoLeft + desiredLogoWidth, logoTop + desiredLogoH)

            ' Logo and title are exclusive: showing the logo clears the title rectangle.
            If item.ShowLogo Then
                item.TitleRectPx = SKRect.Empty
            Else
                ' The title is at most 62% of the bar and never wider than the free span. It is
                ' centered on the bar, then pushed right or left to stay inside the limits.
                Dim titleMaxW As Single = Math.Min(barRectPx.Width * 0.62F, rightLimit - leftLimit)
                Dim titleLeft As Single = barRectPx.MidX - (titleMaxW / 2.0F)
                Dim titleRight As Single = titleLeft + titleMaxW

                If titleLeft < leftLimit Then
                    titleLeft = leftLimit
                    titleRight = titleLeft + titleMaxW
                End If

                If titleRight > rightLimit Then
                    titleRight = rightLimit
                    titleLeft = titleRight - titleMaxW
                End If

                ' The title fills the bar height minus the vertical padding on each side.
                Dim titleTop As Single = barRectPx.Top + vertPadPx
                Dim titleBottom As Single = barRectPx.Bottom - vertPadPx

                item.TitleRectPx = New SKRect(titleLeft, titleTop, titleRight, titleBottom)
            End If

            If rightLimit - leftLimit < 10.0F Then
                item.DragRectPx = BuildDragRect(barRectPx, leftLimit, rightLimit, vertPadPx)
                Return
            End If

            item.DragRectPx = BuildDragRect(barRectPx, leftLimit, rightLimit, vertPadPx)
        End Sub

        ''' <summary>
        ''' The drag zone covers the span between the limits, inset vertically by padY. It is empty
        ''' when that span is under 10 pixels or its height under 6.
        ''' </summary>
        Private Shared Function BuildDragRect(barRect As SKRect, leftLimit As Single, rightLimit As Single, padY As Single) As SKRect
            Dim top As Single = barRect.Top + padY
            Dim bottom As Single = barRect.Bottom - padY

            If (rightLimit - leftLimit) < 10.0F OrElse (bottom - top) < 6.0F Then
                Return SKRect.Empty
            End If

            Return New SKRect(leftLimit, top, rightLimit, bottom)
        End Function

        ''' <summary>
        ''' Only the hover flag changes; the engine compares it before and after to decide whether
        ''' to repaint.
        ''' </summary>
        Public Sub UpdateHover(item As TopBarItem, ptPx As SKPoint)
            If item Is Nothing Then Return
            item.IsHoveringDragZone = item.HitTestDragZone(ptPx)
        End Sub

    End Class
End Namespace
