' Holds the view-state commands (zoom, fit, rotation, flips, pan, reset) and the image ownership
' lifecycle. Commands change fields, then call InvalidateVisual and usually raise ViewChanged.
' Zoom changes go through SetZoomInternal or SetZoomAroundPoint. Both clamp the value between the
' fit zoom and MaxZoom and drop back into fit mode when the result reaches the fit zoom. Fit zoom
' comes from _lastContentRect, which the last render recorded; before the first usable render the
' cached _lastFitZoom stands in. SetImage and ClearImage dispose the previous bitmap only when the
' viewer owns it.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Diagnostics
Imports SkiaSharp

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOImageViewer

    ''' <summary>
    ''' Fit mode is cleared first, and SetZoomInternal sets it again if the clamped result lands at
    ''' or below the fit zoom.
    ''' </summary>
    Public Function ZoomIn() As DRAVOLIOImageViewer
        _fitMode = False
        SetZoomInternal(_zoom * ZenleNor.Values.ImageViewerTokens.ZoomStep, raiseEvents:=True)
        Return Me
    End Function

    Public Function ZoomOut() As DRAVOLIOImageViewer
        _fitMode = False
        SetZoomInternal(_zoom / ZenleNor.Values.ImageViewerTokens.ZoomStep, raiseEvents:=True)
        Return Me
    End Function

    Public Function FitToView() As DRAVOLIOImageViewer
        _fitMode = True
        ' Fit always recentres the view, and ViewChanged is raised even when zoom was already at
        ' fit.
        _zoom = ResolveFitZoom()
        _panX = 0.0F
        _panY = 0.0F
        RaiseViewChangedSafe()
        InvalidateVisual()
        Return Me
    End Function

    Public Function ActualSize() As DRAVOLIOImageViewer
        _fitMode = False
        ' The floor is 0.02 rather than the fit zoom, so 1.0 is allowed below fit. It stays until
        ' a resize raises the fit zoom to or above it, which snaps back to fit.
        _zoom = DRAVOLIOImageViewerVisualPolicy.NormalizeZoom(1.0F, ZenleNor.Values.ImageViewerTokens.MinUsefulScale, ZenleNor.Values.ImageViewerTokens.MaxZoom)
        _panX = 0.0F
        _panY = 0.0F
        ' Pan is zeroed and then clamped against the recorded content rect. With no image or no
        ' usable rect, it is simply kept at zero.
        ClampPanToViewport()
        RaiseViewChangedSafe()
        InvalidateVisual()
        Return Me
    End Function

    Public Function RotateLeft() As DRAVOLIOImageViewer
        ' Rotation goes through the RotationDegrees setter, so normalization, refit or pan
        ' clamping, and ViewChanged all happen in one place.
        RotationDegrees = _rotationDegrees - 90
        Return Me
    End Function

    Public Function RotateRight() As DRAVOLIOImageViewer
        RotationDegrees = _rotationDegrees + 90
        Return Me
    End Function

    Public Function FlipHorizontal() As DRAVOLIOImageViewer
        FlippedHorizontal = Not _flippedHorizontal
        Return Me
    End Function

    Public Function FlipVertical() As DRAVOLIOImageViewer
        FlippedVertical = Not _flippedVertical
        Return Me
    End Function

    Public Function ResetView() As DRAVOLIOImageViewer
        ResetViewCore(raiseEvents:=True)
        Return Me
    End Function

    Private Sub SetZoomInternal(value As Single, raiseEvents As Boolean)
        ' The lower bound is the current fit zoom, so zooming out never shrinks the image below
        ' fit. A change smaller than 0.0001 is ignored, which also suppresses a redundant
        ' ViewChanged.
        Dim normalized As Single = DRAVOLIOImageViewerVisualPolicy.NormalizeZoom(value, ResolveFitZoom(), ZenleNor.Values.ImageViewerTokens.MaxZoom)
        If Math.Abs(_zoom - normalized) < 0.0001F Then Return

        _zoom = normalized
        ' Reaching the fit zoom (within 0.0001) re-enters fit mode and recentres. For example, if
        ' 0.6 divided by ZoomStep falls below a fit zoom of 0.5, it is clamped to 0.5 and the view
        ' snaps back to fit with pan cleared.
        If _zoom <= ResolveFitZoom() + 0.0001F Then
            _fitMode = True
            _panX = 0.0F
            _panY = 0.0F
        Else
            ClampPanToViewport()
        End If
        If raiseEvents Then RaiseViewChangedSafe()
        InvalidateVisual()
    End Sub

    Private Sub SetZoomAroundPoint(value As Single, anchorPx As SKPoint, raiseEvents As Boolean)
        ' The old zoom is kept so ApplyCursorAnchoredZoom receives both scales along with the
        ' current pan and can shift pan around the pointer.
        Dim previousZoom As Single = _zoom
        Dim normalized As Single = DRAVOLIOImageViewerVisualPolicy.NormalizeZoom(value, ResolveFitZoom(), ZenleNor.Values.ImageViewerTokens.MaxZoom)
        If Math.Abs(_zoom - normalized) < 0.0001F Then Return

        _fitMode = False
        ' Anchoring is skipped until a render has recorded a content rect larger than one pixel.
        ' In that case only zoom changes.
        If _lastContentRect.Width > 1.0F AndAlso _lastContentRect.Height > 1.0F Then
            DRAVOLIOImageViewerViewportGeometry.ApplyCursorAnchoredZoom(_lastContentRect, anchorPx, previousZoom, normalized, _panX, _panY)
        End If
        _zoom = normalized
        If _zoom <= ResolveFitZoom() + 0.0001F Then
            _fitMode = True
            _panX = 0.0F
            _panY = 0.0F
        Else
            ClampPanToViewport()
        End If
        If raiseEvents Then RaiseViewChangedSafe()
        InvalidateVisual()
    End Sub

    Private Function ResolveFitZoom() As Single
        ' Before the first render, or after one with a degenerate rect, this reuses the fit zoom
        ' last computed while drawing.
        If _lastContentRect.Width > 1.0F AndAlso _lastContentRect.Height > 1.0F Then
            Return ResolveFitZoomForRect(_lastContentRect)
        End If
        Return _lastFitZoom
    End Function

    Private Function ResolveFitZoomForRect(rect As SKRect) As Single
        ' With no image or a rect of one pixel or less, the fit zoom defaults to 1.0.
        If Not HasImage OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return 1.0F
        Return DRAVOLIOImageViewerViewportGeometry.ResolveFitZoom(rect, _bitmap.Width, _bitmap.Height, _rotationDegrees, _imageFitMode)
    End Function

    Private Function CanPanCurrentView() As Boolean
        If Not HasImage Then Return False
        ' Fit mode never pans. Otherwise the geometry helper decides, using the rotated image size
        ' at the current zoom.
        If _fitMode Then Return False
        Return DRAVOLIOImageViewerViewportGeometry.CanPan(_lastContentRect, _bitmap.Width, _bitmap.Height, _rotationDegrees, _zoom)
    End Function

    Private Sub PanBy(dx As Single, dy As Single)
        If Not CanPanCurrentView() Then Return

        _fitMode = False
        _panX += dx
        _panY += dy
        ' Clamping after every step means a step past the edge leaves pan at the limit instead of
        ' accumulating beyond it.
        ClampPanToViewport()
        RaiseViewChangedSafe()
        InvalidateVisual()
    End Sub

    Private Sub ClampPanToViewport()
        ' Without an image or a recorded content rect, pan has no meaning, so it is forced to
        ' zero.
        If Not HasImage OrElse _lastContentRect.Width <= 1.0F OrElse _lastContentRect.Height <= 1.0F Then
            _panX = 0.0F
            _panY = 0.0F
            Return
        End If

        DRAVOLIOImageViewerViewportGeometry.ClampPan(_lastContentRect, _bitmap.Width, _bitmap.Height, _rotationDegrees, _zoom, _panX, _panY)
    End Sub

    ''' <summary>
    ''' Restores an unrotated, unflipped, centred, fitted view and cancels hover, press and drag
    ''' state. Rotation is reset before ResolveFitZoom, so the fit zoom is computed for the
    ''' unrotated image.
    ''' </summary>
    Private Sub ResetViewCore(raiseEvents As Boolean)
        _rotationDegrees = 0
        _flippedHorizontal = False
        _flippedVertical = False
        _panX = 0.0F
        _panY = 0.0F
        _fitMode = True
        _zoom = ResolveFitZoom()
        ClearInteractionState()
        If raiseEvents Then RaiseViewChangedSafe()
        InvalidateVisual()
    End Sub

    Private Sub ClearInteractionState()
        _hoverAction = ImageViewerAction.None
        _pressedAction = ImageViewerAction.None
        _draggingPan = False
        ' In AutoHide mode the toolbar hides again. In other modes _chromeHot is left as the
        ' ChromeMode setter put it.
        If _chromeMode = DRAVOLIOImageViewerChromeMode.AutoHide Then
            _chromeHot = False
        End If
    End Sub

    ''' <summary>
    ''' takeOwnership decides whether the viewer will later dispose the bitmap. Passing the bitmap
    ''' already shown updates only ownership, text and view, and never disposes it. A different
    ''' bitmap first disposes the current one if it is owned. A null title or subtitle keeps the
    ''' existing text. ImageChanged is raised either way, but the view reset here does not raise
    ''' ViewChanged.
    ''' </summary>
    Public Sub SetImage(bitmap As SKBitmap, Optional title As String = Nothing, Optional subtitle As String = Nothing, Optional resetView As Boolean = True, Optional takeOwnership As Boolean = False)
        If ReferenceEquals(_bitmap, bitmap) Then
            _ownsBitmap = takeOwnership
            If title IsNot Nothing Then _title = DRAVOLIOImageViewerVisualPolicy.NormalizeText(title, "Image viewer")
            If subtitle IsNot Nothing Then _subtitle = DRAVOLIOImageViewerVisualPolicy.NormalizeText(subtitle, String.Empty)
            If resetView Then ResetViewCore(raiseEvents:=False)
            RaiseImageChangedSafe()
            InvalidateVisual()
            Return
        End If

        DisposeCurrentBitmap()
        _bitmap = bitmap
        _ownsBitmap = takeOwnership
        If title IsNot Nothing Then _title = DRAVOLIOImageViewerVisualPolicy.NormalizeText(title, "Image viewer")
        If subtitle IsNot Nothing Then _subtitle = DRAVOLIOImageViewerVisualPolicy.NormalizeText(subtitle, String.Empty)
        If resetView Then ResetViewCore(raiseEvents:=False)
        RaiseImageChangedSafe()
        InvalidateVisual()
    End Sub

    Public Function WithImage(bitmap As SKBitmap, Optional title As String = Nothing, Optional subtitle As String = Nothing, Optional takeOwnership As Boolean = False) As DRAVOLIOImageViewer
        SetImage(bitmap, title, subtitle, resetView:=True, takeOwnership:=takeOwnership)
        Return Me
    End Function

    Public Function ClearImage() As DRAVOLIOImageViewer
        ' Returns early when the viewer is already empty with the default title and no subtitle,
        ' so repeated calls raise no ImageChanged.
        If Not HasImage AndAlso _title = "Image viewer" AndAlso _subtitle.Length = 0 Then Return Me
        DisposeCurrentBitmap()
        _title = "Image viewer"
        _subtitle = String.Empty
        ResetViewCore(raiseEvents:=False)
        RaiseImageChangedSafe()
        InvalidateVisual()
        Return Me
    End Function

    Private Sub DisposeCurrentBitmap()
        ' A borrowed bitmap is only dropped, never disposed. Ownership is cleared with the
        ' reference, so the next image starts unowned unless it says otherwise.
        If _bitmap IsNot Nothing AndAlso _ownsBitmap Then _bitmap.Dispose()
        _bitmap = Nothing
        _ownsBitmap = False
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls release the bitmap and painter only once. Managed
        ' resources are released only on the disposing path.
        If _disposedLocal Then Return
        _disposedLocal = True

        If disposing Then
            DisposeCurrentBitmap()
            Try
                _primitives.Dispose()
            Catch ex As Exception
                ' A failure while disposing the painter is reported, and the base Dispose still
                ' runs afterwards.
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class

End Namespace
