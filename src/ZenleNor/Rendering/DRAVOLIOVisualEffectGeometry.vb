' Prepares the base rect for visual effects: makes the dpi usable, fetches interaction-ring
' metrics for it and snaps the input rect with them.
Namespace ZenleNor.Rendering
Friend NotInheritable Class DRAVOLIOVisualEffectGeometry
    Private Sub New()
    End Sub

    Friend Shared Function TryResolveBaseRect(r As SkiaSharp.SKRect,
                                              ByRef dpi As Single,
                                              ByRef m As ZenleNor.General.DRAVOLIOSurfaceInteractionRing.Metrics,
                                              ByRef baseRect As SkiaSharp.SKRect) As Boolean
        dpi = General.PixelSnap.SafeDpi(dpi)
        m = General.DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
        baseRect = General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, m)
        ' Returns False when the snapped rect is one pixel or less in either dimension; dpi and
        ' metrics are still written back through ByRef.
        If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then
            Return False
        End If
        Return True
    End Function
End Class
End Namespace
