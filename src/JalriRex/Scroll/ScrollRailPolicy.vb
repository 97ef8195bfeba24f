Imports Skia = SkiaSharp
Imports JalriRex.General

Namespace JalriRex.Scroll
    ''' <summary>
    ''' Rail placeholder policy:
    ''' - Reserves a fixed rail on the RIGHT side of the host rect.
    ''' - Returns a reduced ContentRect so whatever the tree draws stays to the left.
    ''' - Leaves the area behind the rail completely free: nothing is cleared or forced.
    ''' - Tree remains the visual owner of background, surface and edge.
    ''' </summary>
    Friend NotInheritable Class ScrollRailPolicy

        ''' <summary>
        ''' Holds the resolved geometry for the rail.
        ''' </summary>
        Friend Structure Metrics
            Public HostRect As Skia.SKRect ' Original host rect
            Public ContentRect As Skia.SKRect ' Rect for the tree content 
            Public RailRect As Skia.SKRect ' Rect reserved for the placeholder rail (may be empty)
            Public RailWidth As Single ' Effective width of the rail in pixels
            Public GapPx As Single ' Gap between the main content and the rail
            Public ThicknessPx As Single  ' De facto thickness of the rail (same as RailWidth)
        End Structure

        Private Sub New()
        End Sub

        Public Shared Function Build(hostRectPx As Skia.SKRect, dpi As Single) As Metrics
            Dim m As New Metrics()
            m.HostRect = hostRectPx
            m.ContentRect = hostRectPx
            m.RailRect = Skia.SKRect.Empty
            m.RailWidth = 0
            m.GapPx = 0
            m.ThicknessPx = 0

            ' Hosts smaller than 10 px in either direction get no rail. ContentRect then stays
            ' equal to the full host.
            If hostRectPx.IsEmpty OrElse hostRectPx.Width < 10.0F OrElse hostRectPx.Height < 10.0F Then _
                Return m

            dpi = PixelSnap.SafeDpi(dpi)

            ' Width for the placeholder rail (10 DIP scaled by DPI).
            Dim railWidth = 10.0F * dpi
            Dim gapPx = 3.0F * dpi ' Empty gap between content and rail
            railWidth = Math.Max(4.0F * dpi, railWidth)
            gapPx = Math.Max(0.0F, gapPx)

            ' Origin X of the rail (adjacent to the right edge of the host).
            Dim railX As Single = hostRectPx.Right - railWidth

            ' Content rectangle (to the left of the rail).
            Dim contentRight As Single = railX - gapPx
            If contentRight < hostRectPx.Left Then Return m

            ' Rail and content are snapped separately. RailWidth and ThicknessPx keep the
            ' unsnapped width.
            Dim railRect = PixelSnap.SnapRectHalf(New Skia.SKRect(railX, hostRectPx.Top, hostRectPx.Right, hostRectPx.Bottom))
            Dim contentRect = PixelSnap.SnapRectHalf(New Skia.SKRect(hostRectPx.Left, hostRectPx.Top, contentRight, hostRectPx.Bottom))
            m.RailRect = railRect
            m.ContentRect = contentRect
            m.RailWidth = railWidth
            m.GapPx = gapPx
            m.ThicknessPx = railWidth

            Return m
        End Function

    End Class

End Namespace
