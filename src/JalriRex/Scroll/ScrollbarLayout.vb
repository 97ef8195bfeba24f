' Computes vertical scrollbar rectangles in pixel space: an up button, a track and a down button
' stacked flush against the host's right edge, all one thickness wide, plus a thumb inside the
' track. Compute is the entry point. It snaps the host, returns an all-empty Geometry when there
' is nothing to scroll, builds the three rail parts, and then hands the snapped track to
' ComputeThumbRect. Thickness and minimum thumb size are read from the ScrollMetrics reference on
' each call rather than cached.
Imports SkiaSharp
Imports JalriRex.General

Namespace JalriRex.Scroll

    Friend NotInheritable Class ScrollbarLayout

        ''' <summary>
        ''' A Thickness of 0 with all rectangles empty means no scrollbar; ScrollbarPainter draws
        ''' nothing when TrackRect or ThumbRect is empty.
        ''' </summary>
        Friend Structure Geometry
            Public Thickness As Single
            Public UpRect As SKRect
            Public DownRect As SKRect
            Public TrackRect As SKRect
            Public ThumbRect As SKRect
        End Structure

        ' REFERENCE ONLY (object identity) – IMMUTABLE AFTER CONSTRUCTION
        Private ReadOnly _metrics As ScrollMetrics

        Public Sub New(metrics As ScrollMetrics)
            If metrics Is Nothing Then Throw New ArgumentNullException(NameOf(metrics))
            _metrics = metrics
        End Sub

        ''' <summary>
        ''' Computes the scrollbar geometry relative to the provided host rectangle.
        ''' Returns an empty geometry when the scrollbar should not be visible.
        ''' </summary>
        Public Function Compute(
            hostRect As SKRect,
            contentHeight As Single,
            viewportHeight As Single,
            model As ScrollModel) As Geometry

            Dim snappedHost = PixelSnap.SnapRectHalf(hostRect)
            ' Invalid / empty host -> empty geometry
            Dim geo As New Geometry()
            geo.Thickness = 0
            geo.UpRect = SKRect.Empty
            geo.DownRect = SKRect.Empty
            geo.TrackRect = SKRect.Empty
            geo.ThumbRect = SKRect.Empty
            ' The bar is hidden when the content fits the viewport: contentHeight 400 with
            ' viewportHeight 400 returns the empty geometry. A missing model also returns it.
            If snappedHost.IsEmpty OrElse viewportHeight <= 0 OrElse contentHeight <= viewportHeight OrElse model Is Nothing Then _
                Return geo

            ' Keep composition as up + track + down, while resolving concrete geometry
            ' through the standard component-anatomy Up/Down composition.
            Dim thickness As Single = Math.Max(1.0F, CSng(_metrics.TrackThickness))
            ' Thickness is forced to at least 1 pixel before half-snapping.
            thickness = PixelSnap.SnapHalf(thickness)
            geo.Thickness = thickness

            Dim upRectRaw = New SKRect(
                    snappedHost.Right - thickness,
                    snappedHost.Top,
                    snappedHost.Right,
                    snappedHost.Top + thickness)

            ' The track takes the host height minus one thickness at the top and one at the bottom
            ' for the buttons.
            Dim trackRectRaw = New SKRect(
                    snappedHost.Right - thickness,
                    snappedHost.Top + thickness,
                    snappedHost.Right,
                    snappedHost.Bottom - thickness)

            Dim downRectRaw = New SKRect(
                    snappedHost.Right - thickness,
                    snappedHost.Bottom - thickness,
                    snappedHost.Right,
                    snappedHost.Bottom)

            geo.UpRect = PixelSnap.SnapRectHalf(upRectRaw)
            geo.DownRect = PixelSnap.SnapRectHalf(downRectRaw)
            geo.TrackRect = PixelSnap.SnapRectHalf(trackRectRaw)
            ' The thumb is computed from the snapped track, so it shares the track's left and
            ' right edges.
            geo.ThumbRect = ComputeThumbRect(geo.TrackRect, contentHeight, viewportHeight, model.Position, model.MaxPosition)

            Return geo
        End Function

        ''' <summary>
        ''' Computes the thumb rectangle for the specified track.
        ''' The thumb fills the track proportionally to the visible portion of content
        ''' and respects the configured minimum size.
        ''' </summary>
        Public Function ComputeThumbRect(
        track As SKRect,
        contentHeight As Single,
        viewportHeight As Single,
        position As Integer,
        maxPosition As Integer) As SKRect

            ' A degenerate track or zero sizes give an empty thumb, which stops the painter.
            If track.Height <= 0 OrElse contentHeight <= 0 OrElse viewportHeight <= 0 _
            Then Return SKRect.Empty

            Dim ratio As Single = viewportHeight / contentHeight
            ratio = Clamp01(ratio)

            ' Track 200, viewport 100, content 400 gives ratio 0.25 and a 50px thumb. Content 4000
            ' gives 5, which is raised to the minimum of 36. The track-height cap applies last, so
            ' the minimum never pushes the thumb past a short track.
            Dim thumbHeight As Single = track.Height * ratio
            Dim minThumb As Single = _metrics.ThumbMinSize
            If thumbHeight < minThumb Then thumbHeight = minThumb
            If thumbHeight > track.Height Then thumbHeight = track.Height

            ' With the 50px thumb, 150px is free. Position 30 of max 60 gives ratio 0.5, so the
            ' thumb top is track.Top + 75. A maxPosition of 0 or less pins the thumb at the top.
            ' The free space uses the unsnapped thumb height.
            Dim available As Single = track.Height - thumbHeight
            Dim positionRatio As Single = 0
            If maxPosition > 0 Then positionRatio = CSng(position) / CSng(maxPosition)
            positionRatio = Clamp01(positionRatio)

            thumbHeight = PixelSnap.SnapHalf(thumbHeight)
            Dim thumbTop As Single = PixelSnap.SnapHalf(track.Top + (available * positionRatio))

            Return PixelSnap.SnapRectHalf(New SKRect(
            track.Left,
            thumbTop,
            track.Right,
            thumbTop + thumbHeight))
        End Function

        ''' <summary>
        ''' NaN passes through unchanged, because both comparisons are false.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

    End Class

End Namespace
