' Stateless shared helpers for SkiaSharp rectangles used by the render host. They test whether a
' rectangle is large enough to use, sanitize DPI through PixelSnap.SafeDpi, and convert between
' logical and pixel space by multiplying or dividing by that sanitized value. They also build a
' surface viewport from an explicit size or a control size minus a top inset, and grow a bounding
' rectangle that skips empty or undersized inputs. The conversions and union helpers return
' SKRect.Empty for unusable input instead of throwing.
Imports System
Imports System.ComponentModel
Imports ZenleNor.Host
Imports SkiaSharp

Namespace ZenleNor.Host
    ''' <summary>
    ''' Internal stateless math helper specialized for the SkiaSharp render host.  It
    ''' operates on <see cref="SkiaSharp.SKRect"/> / <see cref="SkiaSharp.SKSizeI"/> /
    ''' <see cref="SkiaSharp.SKPoint"/> values that <c>DRAVOLIORect</c> deliberately does not
    ''' reference.  Keeping it off <see cref="ZenleNor.General.DRAVOLIORect"/> avoids an
    ''' architecture direction violation in the General reference map.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOSkiaViewportTools
        ''' <summary>
        ''' The private constructor prevents instantiation, since every member is shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The comparisons are strict, so a rectangle exactly at the minimum is rejected. With the
        ''' defaults, a 1x5 rectangle returns False and a 1.5x5 rectangle returns True.
        ''' </summary>
        Friend Shared Function IsUsable(bounds As SKRect,
                               Optional minWidth As Single = 1.0!,
                               Optional minHeight As Single = 1.0!) As Boolean

            If bounds.IsEmpty Then Return False
            If bounds.Width <= minWidth Then Return False
            If bounds.Height <= minHeight Then Return False
            Return True
        End Function

        Friend Shared Function SafeDpi(context As ZenleNor.Theming.JalriRexContext) As Single
            ' A missing context yields a neutral scale of 1.
            If context Is Nothing Then Return 1.0!
            Return ZenleNor.General.PixelSnap.SafeDpi(context.Dpi)
        End Function

        Friend Shared Function SafeDpi(dpi As Single) As Single
            Return ZenleNor.General.PixelSnap.SafeDpi(dpi)
        End Function

        ''' <summary>
        ''' The DPI value is applied directly as a scale factor. If SafeDpi keeps 1.5, the rectangle
        ''' (10,20,30,40) becomes (15,30,45,60).
        ''' </summary>
        Friend Shared Function LogicalToPx(boundsLogical As SKRect, dpi As Single) As SKRect
            If boundsLogical.IsEmpty Then Return SKRect.Empty

            Dim dpiScale As Single = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            Return New SKRect(
                boundsLogical.Left * dpiScale,
                boundsLogical.Top * dpiScale,
                boundsLogical.Right * dpiScale,
                boundsLogical.Bottom * dpiScale)
        End Function

        ''' <summary>
        ''' This is the inverse of LogicalToPx. A round trip with the same DPI gives back the
        ''' original rectangle, up to float rounding.
        ''' </summary>
        Friend Shared Function PxToLogical(boundsPx As SKRect, dpi As Single) As SKRect
            If boundsPx.IsEmpty Then Return SKRect.Empty

            Dim dpiScale As Single = ZenleNor.General.PixelSnap.SafeDpi(dpi)
            Return New SKRect(
                boundsPx.Left / dpiScale,
                boundsPx.Top / dpiScale,
                boundsPx.Right / dpiScale,
                boundsPx.Bottom / dpiScale)
        End Function

        Friend Shared Function SurfaceViewportPx(surface As Control,
                                        Optional fallbackSizePx As SKSizeI = Nothing,
                                        Optional topInsetPx As Single = 0.0!) As SKRect

            Dim w As Single = 0.0!
            Dim h As Single = 0.0!

            ' An explicit fallback size wins when both of its dimensions are positive. Otherwise
            ' the control's size is used if the control exists and is not disposed; with neither,
            ' both stay 0 and the result is Empty.
            If fallbackSizePx.Width > 0 AndAlso fallbackSizePx.Height > 0 Then
                w = fallbackSizePx.Width
                h = fallbackSizePx.Height
            ElseIf surface IsNot Nothing AndAlso Not surface.IsDisposed Then
                w = Math.Max(0, surface.Width)
                h = Math.Max(0, surface.Height)
            End If

            Dim inset As Single = topInsetPx
            ' A NaN, infinite or negative inset is treated as no inset.
            If Single.IsNaN(inset) OrElse Single.IsInfinity(inset) OrElse inset < 0.0! Then inset = 0.0!

            ' For example, with h=600, an inset of 40 gives (0,40,w,600), while an inset of 600 or
            ' more, or a size of 1 pixel or less, gives Empty.
            If w <= 1.0! OrElse h <= 1.0! OrElse inset >= h Then
                Return SKRect.Empty
            End If

            Return New SKRect(0.0!, inset, w, h)
        End Function

        ''' <summary>
        ''' Grows target in place and returns whether source was accepted. With the zero defaults,
        ''' any rectangle of zero or negative width or height is rejected.
        ''' </summary>
        Friend Shared Function Include(ByRef target As SKRect,
                              source As SKRect,
                              Optional minWidth As Single = 0.0!,
                              Optional minHeight As Single = 0.0!) As Boolean

            If source.IsEmpty Then Return False
            If source.Width <= minWidth Then Return False
            If source.Height <= minHeight Then Return False

            ' An empty target adopts source directly. Taking Min/Max against the all-zero Empty
            ' rectangle would otherwise pull the union out to the origin.
            If target.IsEmpty Then
                target = source
                Return True
            End If

            target = New SKRect(
                Math.Min(target.Left, source.Left),
                Math.Min(target.Top, source.Top),
                Math.Max(target.Right, source.Right),
                Math.Max(target.Bottom, source.Bottom))
            Return True
        End Function

        ''' <summary>
        ''' For example, (0,0,10,10), Empty and (5,5,20,8) give (0,0,20,10). A null or empty
        ''' argument list gives Empty.
        ''' </summary>
        Friend Shared Function UnionNonEmpty(ParamArray rects() As SKRect) As SKRect
            Dim result As SKRect = SKRect.Empty
            If rects Is Nothing OrElse rects.Length = 0 Then Return result
            For Each rect In rects
                Call Include(result, rect)
            Next
            Return result
        End Function

    End Class

End Namespace
