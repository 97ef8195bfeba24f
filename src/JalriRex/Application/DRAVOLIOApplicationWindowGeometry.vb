' Exposes the pixel and logical geometry of an application window's Skia surface over a root host.
' Most members forward to the host. SurfaceSizePx first uses the host's reported size and
' otherwise falls back to the current viewport rounded up to whole pixels. The viewport helpers
' share the usability check from DRAVOLIOSkiaViewportTools.
Imports System.Windows.Forms
Imports JalriRex.Host
Imports SkiaSharp

Namespace JalriRex.Application

    ''' <summary>
    ''' Public typed geometry surface for application windows.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowGeometry

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        ''' <summary>
        ''' Returns the host surface size; when it is not yet known, falls back to the
        ''' live canvas viewport from <see cref="DRAVOLIOSkiaRootHost.GetSurfaceViewportPx"/>.
        ''' </summary>
        Public ReadOnly Property SurfaceSizePx As SKSizeI
            Get
                Dim coreSurfaceSize As SKSizeI = _rootHost.SurfaceSizePx
                ' Both dimensions must be positive. A size such as 800 by 0 falls through to the
                ' viewport fallback.
                If coreSurfaceSize.Width > 0 AndAlso coreSurfaceSize.Height > 0 Then
                    Return coreSurfaceSize
                End If

                ' Zero top inset, so the whole viewport is measured.
                Dim viewportPx As SKRect = _rootHost.GetSurfaceViewportPx(0.0F)
                If Not viewportPx.IsEmpty AndAlso viewportPx.Width > 0 AndAlso viewportPx.Height > 0 Then
                    ' Rounds up so that a fractional viewport is fully covered; for example, 800.4
                    ' by 600 becomes 801 by 600.
                    Return New SKSizeI(CInt(Math.Ceiling(viewportPx.Width)),
                                       CInt(Math.Ceiling(viewportPx.Height)))
                End If

                ' Returned when neither the host size nor the viewport has a positive area.
                Return SKSizeI.Empty
            End Get
        End Property

        Public ReadOnly Property Dpi As Single
            Get
                Return _rootHost.GetDpi()
            End Get
        End Property

        Public Function SurfaceViewportPx(Optional topInsetLogical As Single = 0.0F) As SKRect
            Return _rootHost.GetSurfaceViewportPx(topInsetLogical)
        End Function

        Public Function LogicalToPx(boundsLogical As SKRect) As SKRect
            Return _rootHost.LogicalToPx(boundsLogical)
        End Function

        Public Function PxToLogical(boundsPx As SKRect) As SKRect
            Return _rootHost.PxToLogical(boundsPx)
        End Function

        ''' <summary>
        ''' Performs the same conversion as LogicalToPx.
        ''' </summary>
        Public Function AnchorLogicalToPx(anchorRectLogical As SKRect) As SKRect
            Return LogicalToPx(anchorRectLogical)
        End Function

        ''' <summary>
        ''' Always writes the viewport to the ByRef argument, even when it returns False. The return
        ''' value is the IsUsable check with a minimum of 1 by 1.
        ''' </summary>
        Public Function TryGetSurfaceViewportPx(ByRef viewportPx As SKRect,
                                                Optional topInsetLogical As Single = 0.0F) As Boolean
            viewportPx = SurfaceViewportPx(topInsetLogical)
            Return IsUsable(viewportPx, 1.0F, 1.0F)
        End Function

        Public Function IsUsable(bounds As SKRect,
                                 Optional minWidth As Single = 1.0F,
                                 Optional minHeight As Single = 1.0F) As Boolean
            Return DRAVOLIOSkiaViewportTools.IsUsable(bounds, minWidth, minHeight)
        End Function

    End Class

End Namespace
