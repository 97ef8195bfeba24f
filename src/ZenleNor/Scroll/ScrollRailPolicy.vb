' Splits a host rectangle in pixels into a content area on the left and a fixed-width rail band on
' the right, with a gap between them. Both widths scale with DPI and both rectangles are
' half-pixel snapped. If the host is too small, the result keeps the whole host as content and
' leaves the rail empty.
Imports SkiaSharp

Namespace ZenleNor.Scroll

    Friend NotInheritable Class ScrollRailPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Result of Build: the content and rail rectangles plus the unsnapped band and gap widths;
        ''' RailWidth and ThicknessPx always hold the same value.
        ''' </summary>
        Friend Structure Metrics
            Friend HostRect As SKRect
            Friend ContentRect As SKRect
            Friend RailRect As SKRect
            Friend RailWidth As Single
            Friend GapPx As Single
            Friend ThicknessPx As Single
        End Structure

        Friend Shared Function Build(hostRectPx As SKRect, dpi As Single) As Metrics
            Dim m As New Metrics() With {
                .HostRect = hostRectPx,
                .ContentRect = hostRectPx,
                .RailRect = SKRect.Empty,
                .RailWidth = 0.0F,
                .GapPx = 0.0F,
                .ThicknessPx = 0.0F
            }
            ' Hosts under 10 px on either side get the default metrics: ContentRect equals the
            ' host and RailRect is empty.
            If hostRectPx.IsEmpty OrElse hostRectPx.Width < 10.0F OrElse hostRectPx.Height < 10.0F Then
                Return m
            End If
            dpi = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            ' Example at DPI 1.5: band 15 px, gap 4.5 px. The 4x floor only matters if SafeDpi can
            ' return zero or less.
            Dim bandPx As Single = 10.0F * dpi
            Dim gapPx As Single = 3.0F * dpi
            bandPx = Math.Max(4.0F * dpi, bandPx)
            gapPx = Math.Max(0.0F, gapPx)
            ' Example: a host from 0 to 100 at DPI 1.5 puts the rail at 85 to 100 and the content
            ' at 0 to 80.5.
            Dim railRight As Single = hostRectPx.Right - bandPx
            Dim contentRight As Single = railRight - gapPx
            ' When band plus gap exceed the host width, the host is returned unsplit rather than
            ' with a negative-width content area.
            If contentRight < hostRectPx.Left Then Return m
            Dim railRect As SKRect = ZenleNor.General.PixelSnap.SnapRectHalf(New SKRect(railRight, hostRectPx.Top, hostRectPx.Right, hostRectPx.Bottom))
            Dim contentRect As SKRect = ZenleNor.General.PixelSnap.SnapRectHalf(New SKRect(hostRectPx.Left, hostRectPx.Top, contentRight, hostRectPx.Bottom))
            m.RailRect = railRect
            m.ContentRect = contentRect
            m.RailWidth = bandPx
            m.GapPx = gapPx
            m.ThicknessPx = bandPx
            Return m
        End Function

    End Class

End Namespace
