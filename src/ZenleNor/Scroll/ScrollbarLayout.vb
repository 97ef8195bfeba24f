' Computes the scrollbar rectangles: a fixed-thickness column on the host's right edge with a
' square up arrow at the top, a square down arrow at the bottom, the track between them and a
' thumb inside the track. When the host is empty, the content fits the viewport or no model is
' given, every rectangle is empty, so hit tests against them find nothing. Thumb length follows
' the viewport-to-content ratio, bounded by the metrics' minimum size and the track height. Its
' top moves across the remaining travel in proportion to position over MaxPosition.
Imports ZenleNor.General
Imports SkiaSharp

Namespace ZenleNor.Scroll

    Friend NotInheritable Class ScrollbarLayout

        Private ReadOnly _metrics As ScrollMetrics

        Friend Sub New(metrics As ScrollMetrics)
            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            _metrics = metrics
        End Sub

        Friend Structure Geometry
            Friend Thickness As Single
            Friend UpRect As SKRect
            Friend DownRect As SKRect
            Friend TrackRect As SKRect
            Friend ThumbRect As SKRect
        End Structure

        Friend Function Compute(hostRect As SKRect, contentHeight As Single, viewportHeight As Single, model As ScrollModel) As Geometry
            hostRect = PixelSnap.SnapRectHalf(hostRect)

            Dim g As New Geometry

            If hostRect.IsEmpty OrElse viewportHeight <= 0.0F OrElse contentHeight <= viewportHeight OrElse model Is Nothing Then
                g.Thickness = 0.0F
                g.UpRect = SKRect.Empty
                g.DownRect = SKRect.Empty
                g.TrackRect = SKRect.Empty
                g.ThumbRect = SKRect.Empty
                Return g
            End If

            ' Thickness is at least 1 px, then snapped.
            Dim thickness As Single = Math.Max(1.0F, CSng(_metrics.TrackThickness))
            thickness = PixelSnap.SnapHalf(thickness)
            g.Thickness = thickness

            g.UpRect = PixelSnap.SnapRectHalf(New SKRect(hostRect.Right - thickness, hostRect.Top, hostRect.Right, hostRect.Top + thickness))
            g.DownRect = PixelSnap.SnapRectHalf(New SKRect(hostRect.Right - thickness, hostRect.Bottom - thickness, hostRect.Right, hostRect.Bottom))
            g.TrackRect = PixelSnap.SnapRectHalf(New SKRect(hostRect.Right - thickness, hostRect.Top + thickness, hostRect.Right, hostRect.Bottom - thickness))

            g.ThumbRect = ComputeThumbRect(
                g.TrackRect,
                contentHeight,
                viewportHeight,
                model.Position,
                model.MaxPosition
            )

            Return g
        End Function

        ''' <summary>
        ''' Example: a track 200 high with viewport 300 and content 1200 gives a 50 px thumb; travel
        ''' is 150, so position 100 of 300 puts the top 50 px below the track top.
        ''' </summary>
        Friend Function ComputeThumbRect(
            track As SKRect,
            contentHeight As Single,
            viewportHeight As Single,
            position As Integer,
            maxPosition As Integer) As SKRect

            If track.Height <= 0.0F OrElse contentHeight <= 0.0F OrElse viewportHeight <= 0.0F Then
                Return SKRect.Empty
            End If

            Dim thumbLen = (viewportHeight / contentHeight)
            thumbLen = Clamp01(thumbLen)
            thumbLen = track.Height * thumbLen

            Dim minLen = _metrics.ThumbMinSize
            If thumbLen < minLen Then thumbLen = minLen
            ' The minimum size never makes the thumb longer than the track.
            If thumbLen > track.Height Then thumbLen = track.Height

            Dim travel = track.Height - thumbLen

            Dim t = 0.0F
            ' With MaxPosition 0 the thumb stays at the top of the track.
            If maxPosition > 0 Then t = CSng(position) / CSng(maxPosition)
            t = Clamp01(t)

            thumbLen = PixelSnap.SnapHalf(thumbLen)

            Dim top = PixelSnap.SnapHalf(track.Top + (travel * t))
            Dim r As New SKRect(track.Left, top, track.Right, top + thumbLen)
            Return PixelSnap.SnapRectHalf(r)
        End Function

        Private Shared Function Clamp01(v As Single) As Single
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

    End Class

End Namespace
