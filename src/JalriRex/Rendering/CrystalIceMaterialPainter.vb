' Paints a rounded "crystal ice" surface onto a SkiaSharp canvas in layers: a vertical three-stop
' gradient body, a very faint tinted wash, and a top highlight band that fades to transparent,
' with the wash and highlight clipped to the rounded rectangle. The full material method draws
' that body first and then strokes an outer border and, when there is room, an inner border inset
' by about one dpi-scaled unit. Both draw methods normalise dpi and radius, and they return early
' for a disposed painter, a null canvas or a rect no more than one unit wide or tall. Dispose only
' sets a flag that turns later draws into no-ops.
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports JalriRex.Values.CommonEnums
Imports JalriRex.Architecture
Imports JalriRex.Values
Imports JalriRex.General

Namespace JalriRex.Rendering

    ''' <summary>Internal Crystal Ice material painter shared by higher-level surfaces.</summary>
    Friend NotInheritable Class CrystalIceMaterialPainter
        Implements IDisposable

        ''' <summary>
        ''' Set by Dispose and checked at the top of each draw method. Every SkiaSharp shader and
        ''' paint is created and disposed inside a single call, so this flag is the only state the
        ''' painter keeps.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' A repeated call returns at once, and the flag never goes back to False.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
        End Sub

        ' ──────────────────────────────────────────────────────────────────────────
        ' Crystal Ice body/material family.
        ' ──────────────────────────────────────────────────────────────────────────

        ''' <summary>Draws the CrystalIce body with a glassy gradient, a tinted wash and a soft top highlight.</summary>
        Public Sub DrawCrystalIceBody_NoShadow(ByVal canvas As SKCanvas, ByVal baseRect As SKRect, ByVal radius As Single, ByVal dpi As Single, ByVal fam As SurfaceFamily, ByVal topCol As SKColor, ByVal midCol As SKColor, ByVal botCol As SKColor, ByVal wash As SKColor)
            ' Rects of one unit or less on either axis are skipped, as are calls on a null canvas
            ' or a disposed painter.
            If _disposed OrElse canvas Is Nothing OrElse baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then
                Return
            End If

            ' The normalised dpi later scales the minimum highlight height, and the normalised
            ' radius shapes the corners and both clips.
            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(radius)

            ' Each gradient stop is pulled toward its neighbour. The top stop is blended with
            ' midCol at 0.55, and the middle and bottom stops move only slightly (0.1 and 0.12),
            ' so most of the contrast sits between the top and the middle.
            Dim topTint As SKColor = ColorMath.MixLinear(topCol, midCol, 0.55F)
            Dim midTint As SKColor = ColorMath.MixLinear(midCol, botCol, 0.1F)
            Dim bottomTint As SKColor = ColorMath.MixLinear(botCol, midCol, 0.12F)
            ' The gradient runs along the vertical centre line from Top to Bottom. Putting the
            ' middle stop at 0.46 places the mid tint slightly above centre, and Clamp holds the
            ' end colours at the edges.
            Using iceBodyShader As SKShader = SKShader.CreateLinearGradient(New SKPoint(baseRect.MidX, baseRect.Top), New SKPoint(baseRect.MidX, baseRect.Bottom), New SKColor() {topTint, midTint, bottomTint}, New Single() {0.0F, 0.46F, 1.0F}, SKShaderTileMode.Clamp)
                Using iceBodyPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Shader = iceBodyShader, .Style = SKPaintStyle.Fill}
                    canvas.DrawRoundRect(baseRect, radius, radius, iceBodyPaint)
                End Using
            End Using

            ' An alpha of 5 keeps the wash very faint over the body.
            Dim iceWashColor As SKColor = ColorMath.MixLinear(wash, midCol, 0.34F).WithAlpha(5)
            ' The wash fills the whole bounding rect, so the clip is what stops it from spilling
            ' past the rounded corners.
            SurfacePrimitivesPainter.WithClipRoundRect(canvas, baseRect, radius, Sub()
                                                                             Using washPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Color = iceWashColor, .Style = SKPaintStyle.Fill, .BlendMode = SKBlendMode.SrcOver}
                                                                                 canvas.DrawRect(baseRect, washPaint)
                                                                             End Using
                                                                         End Sub)

            ' The highlight is as tall as the larger of 3 dpi-scaled units and 22% of the height.
            ' A 100-tall rect at dpi 1 gives max(3, 22) = 22, and a 10-tall rect at dpi 2 gives
            ' max(6, 2.2) = 6. The next line caps the band at baseRect.Bottom.
            Dim topHighlightH As Single = Math.Max(3.0F * dpi, baseRect.Height * 0.22F)
            Dim topHighlightRect As New SKRect(baseRect.Left, baseRect.Top, baseRect.Right, Math.Min(baseRect.Bottom, baseRect.Top + topHighlightH))
            ' The body and wash are already drawn, so returning here only leaves out the
            ' highlight.
            If topHighlightRect.Height <= 1.0F Then
                Return
            End If

            ' The highlight starts at alpha 5 and fades to fully transparent at the bottom of the
            ' band.
            Dim topHighlightColor As SKColor = ColorMath.MixLinear(topCol, midCol, 0.42F).WithAlpha(5)
            Dim topHighlightEndColor As SKColor = ColorMath.WithAlpha(topHighlightColor, 0.0F)
            SurfacePrimitivesPainter.WithClipRoundRect(canvas, baseRect, radius, Sub()
                                                                             Using topHighlightShader As SKShader = SKShader.CreateLinearGradient(New SKPoint(topHighlightRect.Left, topHighlightRect.Top), New SKPoint(topHighlightRect.Left, topHighlightRect.Bottom), New SKColor() {topHighlightColor, topHighlightEndColor}, New Single() {0.0F, 1.0F}, SKShaderTileMode.Clamp)
                                                                                 Using topHighlightPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Shader = topHighlightShader, .Style = SKPaintStyle.Fill, .BlendMode = SKBlendMode.SrcOver}
                                                                                     canvas.DrawRect(topHighlightRect, topHighlightPaint)
                                                                                 End Using
                                                                             End Using
                                                                         End Sub)
        End Sub

        ''' <summary>Completes Crystal Ice by painting the body plus outer and inner ice-like highlight strokes.</summary>
        Public Sub DrawCrystalIceMaterial_NoShadow(ByVal canvas As SKCanvas, ByVal baseRect As SKRect, ByVal radius As Single, ByVal dpi As Single, ByVal fam As SurfaceFamily, ByVal topCol As SKColor, ByVal midCol As SKColor, ByVal botCol As SKColor, ByVal wash As SKColor, ByVal borderOuter As SKColor, ByVal borderInner As SKColor)
            ' Applies the same guard as the body method, so nothing is drawn at all, strokes
            ' included, when this returns.
            If _disposed OrElse canvas Is Nothing OrElse baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then
                Return
            End If

            dpi = PixelSnap.SafeDpi(dpi)
            radius = PixelSnap.SafeRadius(radius)

            ' The body is drawn first so that both strokes sit on top of it. The values passed
            ' here are already normalised, and the body method normalises them again.
            DrawCrystalIceBody_NoShadow(canvas, baseRect, radius, dpi, fam, topCol, midCol, botCol, wash)

            ' The outer stroke gets alpha 52 and the inner one alpha 12, so the inner line is much
            ' fainter. Each colour is blended only slightly toward midCol (0.04 and 0.08).
            Dim outerStroke As SKColor = ColorMath.WithAlpha(ColorMath.MixLinear(borderOuter, midCol, 0.04F), 52.0F)
            Dim innerStroke As SKColor = ColorMath.WithAlpha(ColorMath.MixLinear(borderInner, midCol, 0.08F), 12.0F)

            ' The width is at least 1 and otherwise 0.9 per dpi unit, so at dpi 2 it is 1.8. Skia
            ' centres strokes on the geometry, so half of this line falls outside baseRect.
            Using iceBorderPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round, .StrokeWidth = Math.Max(1.0F, 0.9F * dpi), .Color = outerStroke}
                canvas.DrawRoundRect(baseRect, radius, radius, iceBorderPaint)
            End Using

            ' The inset is the larger of 1 and dpi, so at dpi 2 the inner border sits 2 units in.
            Dim innerIceRect As SKRect = PixelSnap.InsetAll(baseRect, Math.Max(1.0F, 1.0F * dpi))
            ' Returning here after the outer stroke is drawn means a very small surface gets only
            ' the outer border.
            If innerIceRect.Width <= 2.0F OrElse innerIceRect.Height <= 2.0F Then
                Return
            End If

            ' The corner radius is adjusted for the same inset amount, so the inner border follows
            ' the shape of the outer one.
            Dim innerIceRadius As Single = CornerRadii.ResolveInsetRadiusPx(radius, Math.Max(1.0F, 1.0F * dpi))
            Using innerIceBorderPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round, .StrokeWidth = Math.Max(1.0F, 0.72F * dpi), .Color = innerStroke}
                canvas.DrawRoundRect(innerIceRect, innerIceRadius, innerIceRadius, innerIceBorderPaint)
            End Using
        End Sub

    End Class

End Namespace
