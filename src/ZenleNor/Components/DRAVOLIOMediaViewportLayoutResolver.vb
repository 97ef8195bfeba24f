' Derives the inner media rectangles from the stage. The viewport is the stage inset by one token,
' and the content rectangle is the viewport inset per side plus a frame-safe margin of at least 1
' px. These functions scale tokens by the sanitized dpi alone, with no chrome scale. Each returns
' Empty when its input or its result is 1 px or less in either dimension.
Imports ZenleNor.General
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Resolves the media-viewer stage, viewport, and content window.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMediaViewportLayoutResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Unlike the content rectangle, the viewport is returned unsnapped.
        ''' </summary>
        Friend Shared Function ResolveViewportRect(stage As SKRect, dpi As Single) As SKRect
            If stage.Width <= 1.0F OrElse stage.Height <= 1.0F Then Return SKRect.Empty

            dpi = PixelSnap.SafeDpi(dpi)
            Dim inset As Single = Math.Max(0.0F, ZenleNor.Values.MediaViewportTokens.StageInsetDip * dpi)
            Dim viewport As New SKRect(stage.Left + inset, stage.Top + inset,
                                       stage.Right - inset, stage.Bottom - inset)
            If viewport.Width <= 1.0F OrElse viewport.Height <= 1.0F Then Return SKRect.Empty
            Return viewport
        End Function

        Friend Shared Function ResolveContentRect(viewport As SKRect, dpi As Single) As SKRect
            If viewport.Width <= 1.0F OrElse viewport.Height <= 1.0F Then Return SKRect.Empty

            dpi = PixelSnap.SafeDpi(dpi)
            Dim insetX As Single = ZenleNor.Values.MediaViewportTokens.ContentInsetSideDip * dpi
            Dim insetTop As Single = ZenleNor.Values.MediaViewportTokens.ContentInsetTopDip * dpi
            Dim insetBottom As Single = ZenleNor.Values.MediaViewportTokens.ContentInsetBottomDip * dpi
            ' The frame-safe margin is added to every side on top of the side, top and bottom
            ' insets.
            Dim frameSafeInset As Single = ResolveFrameSafeInsetPx(dpi)
            Dim contentRect As New SKRect(viewport.Left + insetX + frameSafeInset,
                                           viewport.Top + insetTop + frameSafeInset,
                                           viewport.Right - insetX - frameSafeInset,
                                           viewport.Bottom - insetBottom - frameSafeInset)
            If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then Return SKRect.Empty
            Return PixelSnap.SnapRect(contentRect, dpi)
        End Function

        Friend Shared Function ResolveFrameSafeInsetPx(dpi As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)
            Dim safeGap As Single = ZenleNor.Values.MediaViewportTokens.FrameSafeInsetDip * dpi
            If Single.IsNaN(safeGap) OrElse Single.IsInfinity(safeGap) OrElse safeGap < 0.0F Then safeGap = 0.0F
            ' The margin is never below 1 px, even when the token scales to 0 or to an invalid
            ' value.
            Return Math.Max(1.0F, safeGap)
        End Function

        ''' <summary>
        ''' Returns the content unchanged; only a rectangle of 1 px or less in either dimension
        ''' becomes Empty.
        ''' </summary>
        Friend Shared Function ResolveFixedContentWindow(content As SKRect) As SKRect
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return SKRect.Empty

            Return content
        End Function
    End Class
End Namespace
