Imports SkiaSharp

Namespace ZenleNor.Components

''' <summary>
''' Viewport math of <see cref="DRAVOLIOImageViewer"/>. The image is drawn centred on the window
''' centre plus the pan, turned by a quarter-turn rotation and scaled by the zoom, so a 90 or 270
''' degree rotation swaps the displayed width and height.
''' </summary>
Friend NotInheritable Class DRAVOLIOImageViewerViewportGeometry

    Private Sub New()
    End Sub

    Friend Shared Function ResolveDisplayedRect(window As SKRect, imageWidth As Integer, imageHeight As Integer, rotationDegrees As Integer, zoom As Single, panX As Single, panY As Single) As SKRect
        Dim size As SKSize = ResolveRotatedSize(imageWidth, imageHeight, rotationDegrees)
        Dim halfW As Single = size.Width * zoom * 0.5F
        Dim halfH As Single = size.Height * zoom * 0.5F
        Dim cx As Single = window.MidX + panX
        Dim cy As Single = window.MidY + panY
        Return New SKRect(cx - halfW, cy - halfH, cx + halfW, cy + halfH)
    End Function

    ''' <summary>
    ''' Cover fills the window (the larger ratio), Contain shows the whole image (the smaller one).
    ''' An empty image or window gives 1.
    ''' </summary>
    Friend Shared Function ResolveFitZoom(window As SKRect, imageWidth As Integer, imageHeight As Integer, rotationDegrees As Integer, fitMode As DRAVOLIOImageViewerImageFitMode) As Single
        Dim size As SKSize = ResolveRotatedSize(imageWidth, imageHeight, rotationDegrees)
        If size.Width <= 0.0F OrElse size.Height <= 0.0F OrElse window.Width <= 0.0F OrElse window.Height <= 0.0F Then Return 1.0F
        Dim scaleX As Single = window.Width / size.Width
        Dim scaleY As Single = window.Height / size.Height
        Return If(fitMode = DRAVOLIOImageViewerImageFitMode.Contain, Math.Min(scaleX, scaleY), Math.Max(scaleX, scaleY))
    End Function

    ''' <summary>
    ''' Panning is possible only while the zoomed image overflows the window on some axis.
    ''' </summary>
    Friend Shared Function CanPan(window As SKRect, imageWidth As Integer, imageHeight As Integer, rotationDegrees As Integer, zoom As Single) As Boolean
        Dim limits As SKPoint = ResolvePanLimits(window, imageWidth, imageHeight, rotationDegrees, zoom)
        Return limits.X > 0.5F OrElse limits.Y > 0.5F
    End Function

    ''' <summary>
    ''' The pan may move the image by half its overflow past the window each way, and not at all
    ''' on an axis where it fits.
    ''' </summary>
    Friend Shared Sub ClampPan(window As SKRect, imageWidth As Integer, imageHeight As Integer, rotationDegrees As Integer, zoom As Single, ByRef panX As Single, ByRef panY As Single)
        Dim limits As SKPoint = ResolvePanLimits(window, imageWidth, imageHeight, rotationDegrees, zoom)
        panX = Math.Max(-limits.X, Math.Min(limits.X, If(Single.IsNaN(panX), 0.0F, panX)))
        panY = Math.Max(-limits.Y, Math.Min(limits.Y, If(Single.IsNaN(panY), 0.0F, panY)))
    End Sub

    ''' <summary>
    ''' Moves the pan so the image point under the anchor stays under it when the zoom changes.
    ''' </summary>
    Friend Shared Sub ApplyCursorAnchoredZoom(window As SKRect, anchorPx As SKPoint, previousZoom As Single, nextZoom As Single, ByRef panX As Single, ByRef panY As Single)
        If previousZoom <= 0.0F OrElse Single.IsNaN(previousZoom) OrElse Single.IsNaN(nextZoom) Then Return
        Dim ratio As Single = nextZoom / previousZoom
        Dim offsetX As Single = anchorPx.X - window.MidX
        Dim offsetY As Single = anchorPx.Y - window.MidY
        panX = offsetX - (offsetX - panX) * ratio
        panY = offsetY - (offsetY - panY) * ratio
    End Sub

    Private Shared Function ResolvePanLimits(window As SKRect, imageWidth As Integer, imageHeight As Integer, rotationDegrees As Integer, zoom As Single) As SKPoint
        Dim size As SKSize = ResolveRotatedSize(imageWidth, imageHeight, rotationDegrees)
        Return New SKPoint(Math.Max(0.0F, (size.Width * zoom - window.Width) * 0.5F),
                           Math.Max(0.0F, (size.Height * zoom - window.Height) * 0.5F))
    End Function

    Private Shared Function ResolveRotatedSize(imageWidth As Integer, imageHeight As Integer, rotationDegrees As Integer) As SKSize
        Dim w As Single = Math.Max(0, imageWidth)
        Dim h As Single = Math.Max(0, imageHeight)
        Return If(rotationDegrees Mod 180 <> 0, New SKSize(h, w), New SKSize(w, h))
    End Function

End Class

End Namespace
