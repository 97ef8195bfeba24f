' Static helpers for viewport rectangles in SkiaSharp coordinates: usability checks, scaling
' between logical units and pixels by a DPI factor, building a viewport from a control or a known
' pixel size, and growing a bounding rectangle. Both conversions pass the DPI through
' PixelSnap.SafeDpi first. UnionNonEmpty is built on Include. An Empty input is never turned into
' a non-empty result: it is rejected, returned as Empty, or skipped.
Imports JalriRex.Theming
Imports JalriRex.General
Imports SkiaSharp
Imports System.Windows.Forms

Namespace JalriRex.Host
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Public NotInheritable Class DRAVOLIOSkiaViewportTools

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Bounds must be strictly larger than the minimums. With the defaults, a 1x1 rect is
        ''' rejected and a 1.5x1.5 rect is accepted.
        ''' </summary>
        Public Shared Function IsUsable(bounds As SKRect,
                                        Optional minWidth As Single = 1.0F,
                                        Optional minHeight As Single = 1.0F) As Boolean
            If bounds.IsEmpty Then Return False
            If bounds.Width <= minWidth Then Return False
            If bounds.Height <= minHeight Then Return False
            Return True
        End Function

        ''' <summary>
        ''' A Nothing context yields a factor of 1, so logical units equal pixels. Otherwise the
        ''' context's Dpi goes through PixelSnap.SafeDpi.
        ''' </summary>
        Public Shared Function SafeDpi(context As ThemeContext) As Single
            If context Is Nothing Then Return 1.0F
            Return PixelSnap.SafeDpi(context.Dpi)
        End Function

        Public Shared Function SafeDpi(dpi As Single) As Single
            Return PixelSnap.SafeDpi(dpi)
        End Function

        ''' <summary>
        ''' Each edge is multiplied by the factor, e.g. (10,20,110,70) at 1.5 becomes
        ''' (15,30,165,105). Empty input is returned as Empty rather than being scaled.
        ''' </summary>
        Public Shared Function LogicalToPx(boundsLogical As SKRect, dpi As Single) As SKRect
            If boundsLogical.IsEmpty Then Return SKRect.Empty
            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            Return New SKRect(boundsLogical.Left * safeDpi,
                              boundsLogical.Top * safeDpi,
                              boundsLogical.Right * safeDpi,
                              boundsLogical.Bottom * safeDpi)
        End Function

        ''' <summary>
        ''' Inverse of LogicalToPx: each edge is divided by the same factor, so a round trip at one
        ''' DPI returns the input up to float rounding.
        ''' </summary>
        Public Shared Function PxToLogical(boundsPx As SKRect, dpi As Single) As SKRect
            If boundsPx.IsEmpty Then Return SKRect.Empty
            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            Return New SKRect(boundsPx.Left / safeDpi,
                              boundsPx.Top / safeDpi,
                              boundsPx.Right / safeDpi,
                              boundsPx.Bottom / safeDpi)
        End Function

        ''' <summary>
        ''' A fallback size that is positive in both dimensions takes precedence over the control's
        ''' own size, so callers can pass a surface size measured elsewhere. A Nothing or disposed
        ''' control with no usable fallback gives 0x0 and therefore Empty.
        ''' </summary>
        Public Shared Function SurfaceViewportPx(surface As Control,
                                                 Optional fallbackSizePx As SKSizeI = Nothing,
                                                 Optional topInsetPx As Single = 0.0F) As SKRect
            Dim width As Single = 0.0F
            Dim height As Single = 0.0F

            If fallbackSizePx.Width > 0 AndAlso fallbackSizePx.Height > 0 Then
                width = CSng(fallbackSizePx.Width)
                height = CSng(fallbackSizePx.Height)
            ElseIf surface IsNot Nothing AndAlso Not surface.IsDisposed Then
                width = CSng(Math.Max(0, surface.Width))
                height = CSng(Math.Max(0, surface.Height))
            End If

            ' NaN, infinite or negative insets are treated as no inset.
            Dim topInset As Single = topInsetPx
            If Single.IsNaN(topInset) OrElse Single.IsInfinity(topInset) OrElse topInset < 0.0F Then
                topInset = 0.0F
            End If

            ' Sizes of one pixel or less are rejected, as is an inset that consumes the whole
            ' height, e.g. height 600 with inset 600 returns Empty. Otherwise the rect spans the
            ' full width from the inset down, e.g. 800x600 with inset 40 gives (0,40,800,600).
            If width <= 1.0F OrElse height <= 1.0F OrElse topInset >= height Then
                Return SKRect.Empty
            End If

            Return New SKRect(0.0F, topInset, width, height)
        End Function

        ''' <summary>
        ''' Grows target to the bounding box of target and source and returns True. A source that is
        ''' empty, or not strictly larger than the minimums, leaves target untouched and returns
        ''' False.
        ''' </summary>
        Public Shared Function Include(ByRef target As SKRect,
                                       source As SKRect,
                                       Optional minWidth As Single = 0.0F,
                                       Optional minHeight As Single = 0.0F) As Boolean
            If source.IsEmpty Then Return False
            If source.Width <= minWidth Then Return False
            If source.Height <= minHeight Then Return False

            ' An empty target is replaced outright, so the (0,0,0,0) of SKRect.Empty never pulls
            ' the union toward the origin.
            If target.IsEmpty Then
                target = source
                Return True
            End If

            target = New SKRect(Math.Min(target.Left, source.Left),
                                Math.Min(target.Top, source.Top),
                                Math.Max(target.Right, source.Right),
                                Math.Max(target.Bottom, source.Bottom))
            Return True
        End Function

        ''' <summary>
        ''' Starts from Empty and folds each rect in with minimums of zero, so zero-area rects are
        ''' skipped. With no usable rects, the result stays Empty.
        ''' </summary>
        Public Shared Function UnionNonEmpty(ParamArray rects() As SKRect) As SKRect
            Dim result As SKRect = SKRect.Empty
            If rects Is Nothing OrElse rects.Length = 0 Then
                Return result
            End If

            For Each rect As SKRect In rects
                Include(result, rect)
            Next

            Return result
        End Function

    End Class
End Namespace
