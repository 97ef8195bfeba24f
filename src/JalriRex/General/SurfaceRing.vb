' Draws interaction overlays (a filled surface plus a stroked ring) and idle rims onto a SkiaSharp
' canvas around a base rectangle. GetMetrics turns a scale factor and optional DIP overrides into
' pixel insets and a stroke width. FillRect and RingRect inset the base rectangle by those amounts
' and pass the result through PixelSnap.SnapRect. The Draw methods then build a round rect or, for
' OpenSides, OpenTop and OpenBottom, an SKPath, and paint it. Four shared SKPaint objects serve
' every call, so each draw sets the paint properties it relies on before drawing, and
' DisposeShared releases them permanently.
Imports SkiaSharp
Imports System
Imports System.Runtime.CompilerServices

Namespace JalriRex.General

    ''' <summary>
    ''' Holds only Shared members. Its paints are process-wide, so state set by one draw call stays
    ''' on the paint until the next call overwrites it.
    ''' </summary>
    Friend NotInheritable Class SurfaceRing

        ''' <summary>
        ''' Fill paint for round-rect shapes. DrawOverlay and DrawOverlayRoundRects reset its
        ''' shader, color, style and blend mode before each draw, because a previous caller may have
        ''' changed them.
        ''' </summary>
        Private Shared ReadOnly _fill As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .BlendMode = SKBlendMode.SrcOver
        }

        ''' <summary>
        ''' Stroke paint for round-rect rings. Round join and cap come from this initializer; only
        ''' DrawOverlayRoundRects sets them again, while the other users set stroke width, color,
        ''' style, shader and blend.
        ''' </summary>
        Private Shared ReadOnly _ring As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeJoin = SKStrokeJoin.Round,
            .StrokeCap = SKStrokeCap.Round,
            .BlendMode = SKBlendMode.SrcOver
        }

        ''' <summary>
        ''' Separate fill paint for open-shape paths. It may carry a temporary gradient shader
        ''' during a draw, and that shader is cleared again in a Finally block.
        ''' </summary>
        Private Shared ReadOnly _pathFill As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill,
            .BlendMode = SKBlendMode.SrcOver
        }

        ''' <summary>
        ''' Stroke paint for open-shape ring paths, including the two-line OpenSides ring and the
        ''' U-shaped OpenTop/OpenBottom rings.
        ''' </summary>
        Private Shared ReadOnly _pathRing As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeJoin = SKStrokeJoin.Round,
            .StrokeCap = SKStrokeCap.Round,
            .BlendMode = SKBlendMode.SrcOver
        }

        ''' <summary>
        ''' Private constructor so the class cannot be instantiated; everything is reached through
        ''' Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Pixel measurements produced by GetMetrics and consumed by FillRect, RingRect,
        ''' DrawOverlay and DrawSegmentOverlay. A default-initialised value has all fields at zero,
        ''' including SnapStepPx.
        ''' </summary>
        Friend Structure Metrics
            Public SnapStepPx As Single
            Public RingStrokePx As Single
            Public RingEdgeInsetPx As Single
            Public RingPathInsetPx As Single
            Public FillInsetPx As Single
            ''' <summary>
            ''' Alias that returns RingPathInsetPx, the stroke-adjusted inset, not RingEdgeInsetPx.
            ''' </summary>
            Public ReadOnly Property RingInsetPx As Single
                Get
                    Return RingPathInsetPx
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Disposes the four shared paints, each in its own Try so that a failure on one still lets
        ''' the rest be disposed. Errors go to the exception silencer rather than propagating. The
        ''' fields are ReadOnly and never rebuilt, so this belongs after all drawing is finished.
        ''' </summary>
        Friend Shared Sub DisposeShared()
            Try
                _fill.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DisposeShared", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\ThemeSystem\Interaction\SurfaceRing.vb", 70)
            End Try

            Try
                _ring.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DisposeShared", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\ThemeSystem\Interaction\SurfaceRing.vb", 75)
            End Try

            Try
                _pathFill.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DisposeShared", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\ThemeSystem\Interaction\SurfaceRing.vb", 80)
            End Try

            Try
                _pathRing.Dispose()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "DisposeShared", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\ThemeSystem\Interaction\SurfaceRing.vb", 85)
            End Try
        End Sub

        ''' <summary>
        ''' Builds Metrics from a scale factor (DIP times dpi gives pixels). Any override below zero
        ''' selects the built-in default. A NaN override also selects the default, because NaN &gt;=
        ''' 0 is False. An infinite override passes the &gt;= 0 test and then throws
        ''' InvalidOperationException. Example at a scale of 2: stroke 1.05*2 = 2.1, times 0.94
        ''' gives 1.974; edge inset 0.16; fill inset 0.12.
        ''' </summary>
        Friend Shared Function GetMetrics(ByVal dpi As Single,
                                            Optional ByVal fillInsetDipOverride As Single = -1.0F,
                                            Optional ByVal ringInsetDipOverride As Single = -1.0F,
                                            Optional ByVal ringStrokeDipOverride As Single = -1.0F,
                                            Optional ByVal ringMinStrokePxOverride As Single = -1.0F) As Metrics

            dpi = PixelSnap.SafeDpi(dpi)

            Dim m As Metrics

            ' Fixed snapping step handed to every PixelSnap.SnapRect call made through these
            ' metrics.
            m.SnapStepPx = 0.5F
            If m.SnapStepPx <= 0.0F OrElse Single.IsNaN(m.SnapStepPx) OrElse Single.IsInfinity(m.SnapStepPx) Then
                Throw New InvalidOperationException("Tokens.SurfaceFx.SnapStepPx must be a valid positive value.")
            End If

            ' Ring stroke width in DIPs, 1.05 unless overridden. Zero is accepted here, and the
            ' minimum-pixel rule below then takes over.
            Dim ringStrokeDip As Single = If(ringStrokeDipOverride >= 0.0F, ringStrokeDipOverride, 1.05F)
            If Single.IsNaN(ringStrokeDip) OrElse
               Single.IsInfinity(ringStrokeDip) OrElse
               ringStrokeDip < 0.0F Then
                Throw New InvalidOperationException("Ring stroke DIP is invalid.")
            End If

            Dim ringStrokeDpx As Single = ringStrokeDip * dpi
            ' Minimum ring stroke in pixels, 1.0 by default. Unlike the DIP values, zero is
            ' rejected here.
            Dim ringMinStrokePx As Single = If(ringMinStrokePxOverride >= 0.0F, ringMinStrokePxOverride, 1.0F)
            If Single.IsNaN(ringMinStrokePx) OrElse
               Single.IsInfinity(ringMinStrokePx) OrElse
               ringMinStrokePx <= 0.0F Then
                Throw New InvalidOperationException("Ring minimum stroke PX is invalid.")
            End If

            ' Takes the larger of the minimum and the scaled stroke, then thins it by 6%. At a
            ' scale of 1: Max(1, 1.05) = 1.05, and 1.05 * 0.94 = 0.987.
            m.RingStrokePx = Math.Max(ringMinStrokePx, ringStrokeDpx) * 0.94F
            ' Re-applies the floor that the 0.94 factor can undercut. In the scale-1 example,
            ' 0.987 becomes 1.0.
            If m.RingStrokePx < ringMinStrokePx Then m.RingStrokePx = ringMinStrokePx

            ' Ring edge inset in DIPs, 0.08 unless overridden. It is checked both before and after
            ' scaling because the product can overflow to infinity.
            Dim ringEdgeInsetDip As Single = If(ringInsetDipOverride >= 0.0F, ringInsetDipOverride, 0.08F)
            If Single.IsNaN(ringEdgeInsetDip) OrElse
               Single.IsInfinity(ringEdgeInsetDip) OrElse
               ringEdgeInsetDip < 0.0F Then
                Throw New InvalidOperationException("Ring inset DIP is invalid.")
            End If

            Dim ringEdgeInsetDpx As Single = ringEdgeInsetDip * dpi
            If Single.IsNaN(ringEdgeInsetDpx) OrElse
               Single.IsInfinity(ringEdgeInsetDpx) OrElse
               ringEdgeInsetDpx < 0.0F Then
                Throw New InvalidOperationException("Ring edge inset PX is invalid.")
            End If

            m.RingEdgeInsetPx = ringEdgeInsetDpx
            ' The ring path inset combines the edge inset with the stroke width through
            ' PixelSnap.PathInset. RingRect and the ring corner radius use this value, not the raw
            ' edge inset.
            m.RingPathInsetPx = PixelSnap.PathInset(m.RingEdgeInsetPx, m.RingStrokePx)

            ' Fill inset in DIPs, 0.06 unless overridden. It is converted directly to pixels with
            ' no stroke adjustment, since a fill has no stroke width.
            Dim fillInsetDip As Single = If(fillInsetDipOverride >= 0.0F, fillInsetDipOverride, 0.06F)
            If Single.IsNaN(fillInsetDip) OrElse
               Single.IsInfinity(fillInsetDip) OrElse
               fillInsetDip < 0.0F Then
                Throw New InvalidOperationException("Fill inset DIP is invalid.")
            End If

            m.FillInsetPx = fillInsetDip * dpi
            If Single.IsNaN(m.FillInsetPx) OrElse
               Single.IsInfinity(m.FillInsetPx) OrElse
               m.FillInsetPx < 0.0F Then
                Throw New InvalidOperationException("Fill inset PX is invalid.")
            End If

            Return m
        End Function

        ''' <summary>
        ''' Snaps a base rectangle with the metrics' step. No method in this class calls it.
        ''' </summary>
        Friend Shared Function SnapBaseRect(ByVal rPx As SKRect, ByVal m As Metrics) As SKRect
            Return PixelSnap.SnapRect(rPx, m.SnapStepPx)
        End Function

        ''' <summary>
        ''' Insets the base rectangle on all sides by FillInsetPx, then snaps it. DrawOverlay and
        ''' DrawSegmentOverlay use it for the fill area.
        ''' </summary>
        Friend Shared Function FillRect(ByVal baseRectPx As SKRect, ByVal m As Metrics) As SKRect
            Return PixelSnap.SnapRect(PixelSnap.InsetAll(baseRectPx, m.FillInsetPx), m.SnapStepPx)
        End Function

        ''' <summary>
        ''' Same as FillRect, but uses RingPathInsetPx, so the ring's stroke centreline sits inside
        ''' the base rectangle by the stroke-adjusted amount.
        ''' </summary>
        Friend Shared Function RingRect(ByVal baseRectPx As SKRect, ByVal m As Metrics) As SKRect
            Return PixelSnap.SnapRect(PixelSnap.InsetAll(baseRectPx, m.RingPathInsetPx), m.SnapStepPx)
        End Function

        ''' <summary>
        ''' Builds a horizontal gradient for OpenSides fills. The fill is full strength in the
        ''' middle and fades toward both side edges over a distance of up to 16 DIP. Returns Nothing
        ''' when no gradient applies, and the caller then paints a solid color. The caller owns and
        ''' disposes the returned shader.
        ''' </summary>
        Private Shared Function CreateOpenSidesFillShader(ByVal rPx As SKRect,
                                                            ByVal fillColor As SKColor,
                                                            ByVal dpi As Single) As SKShader
            dpi = PixelSnap.SafeDpi(dpi)
            Dim fullWidth As Single = rPx.Width

            ' A rectangle 1 px wide or narrower, or a fully transparent color, gets no gradient.
            If fullWidth <= 1.0F Then Return Nothing
            If fillColor.Alpha = CByte(0) Then Return Nothing

            ' The fade width is capped at 24% of the width. Width 200 at scale 1 keeps 16. Width
            ' 40 caps it to 9.6. Width 4 caps it to 0.96, which is below 1, so no shader is made.
            Dim radius As Single = 16.0F * dpi
            Dim maxRadius As Single = fullWidth * 0.24F
            If radius > maxRadius Then radius = maxRadius
            If radius < 1.0F Then Return Nothing

            ' Gradient stops as fractions of the width. For width 200 and radius 16: left = 0.08,
            ' x1 = 0.0336, x2 = 0.08, x5 = 0.92, x4 = 0.9664, x3 = 1. The stop array lists them as
            ' x0, x1, x2, x5, x4, x3, which is ascending.
            Dim left As Single = radius / fullWidth
            Dim x0 As Single = 0.0F
            Dim x1 As Single = left * 0.42F
            Dim x2 As Single = left
            Dim x5 As Single = 1.0F - left
            Dim x4 As Single = 1.0F - (left * 0.42F)
            Dim x3 As Single = 1.0F

            ' These guards keep each stop above its predecessor by replacing an out-of-order value
            ' with a fixed fraction.
            If x1 <= x0 Then x1 = 0.04F

            If x2 <= x1 Then
                x2 = 0.10F
            End If

            If x5 >= 1.0F Then
                x5 = 0.9F
            End If

            If x4 <= x5 Then
                x4 = 0.96F
            End If

            ' The edge alphas are 58% and 78% of the fill alpha. For alpha 200: outer = CInt(116)
            ' = 116 and mid = CInt(156) = 156. CInt rounds halves to even. The clamp keeps the
            ' result within the byte range.
            Dim fillAlpha As Integer = fillColor.Alpha
            Dim outerAlpha As Byte = CByte(Math.Max(0,
                                                    Math.Min(255,
                                                             CInt(fillAlpha * 0.58F)))
                                           )
            Dim midAlpha As Byte = CByte(Math.Max(0,
                                                  Math.Min(255,
                                                           CInt(fillAlpha * 0.78F)))
                                         )
            Dim innerAlpha As Byte = fillColor.Alpha

            ' Six colors, one per stop, mirrored: outer, mid, full, full, mid, outer. The middle
            ' band from x2 to x5 is therefore solid.
            Dim colors() As SKColor = New SKColor() {
                fillColor.WithAlpha(outerAlpha),
                fillColor.WithAlpha(midAlpha),
                fillColor.WithAlpha(innerAlpha),
                fillColor.WithAlpha(innerAlpha),
                fillColor.WithAlpha(midAlpha),
                fillColor.WithAlpha(outerAlpha)
            }

            Dim stops() As Single = New Single() {
                x0, x1, x2, x5, x4, x3
            }

            ' The gradient runs along the top edge from left to right and clamps beyond it. Color
            ' therefore varies only with x, across the full height.
            Return SKShader.CreateLinearGradient(
                New SKPoint(rPx.Left, rPx.Top),
                New SKPoint(rPx.Right, rPx.Top),
                colors,
                stops,
                SKShaderTileMode.Clamp
            )
        End Function

        ''' <summary>
        ''' Builds a round rect whose corners follow the shape. SetRectRadii takes corners in the
        ''' order upper-left, upper-right, lower-right, lower-left. The caller must dispose the
        ''' returned SKRoundRect. Unknown shape values throw NotSupportedException.
        ''' </summary>
        Private Shared Function BuildOverlayRoundRect(ByVal rPx As SKRect,
                                                        ByVal radiusPx As Single,
                                                        ByVal shape As InteractionOverlayShape) As SKRoundRect
            Dim rr As New SKRoundRect()
            Dim r As Single = PixelSnap.SafeRadius(radiusPx)

            ' Closed rounds all four corners with the same radius r.
            Select Case shape
                Case InteractionOverlayShape.Closed
                    rr.SetRectRadii(
                        rPx,
                        New SKPoint() {
                            New SKPoint(r, r),
                            New SKPoint(r, r),
                            New SKPoint(r, r),
                            New SKPoint(r, r)
                        }
                    )

                ' OpenSides and SegmentMiddle use square corners, so r is ignored for both.
                Case InteractionOverlayShape.OpenSides
                    rr.SetRectRadii(
                        rPx,
                        New SKPoint() {
                            New SKPoint(0.0F, 0.0F),
                            New SKPoint(0.0F, 0.0F),
                            New SKPoint(0.0F, 0.0F),
                            New SKPoint(0.0F, 0.0F)
                        }
                    )

                ' OpenTop keeps the top corners square and rounds the bottom two. OpenBottom is
                ' the vertical mirror.
                Case InteractionOverlayShape.OpenTop
                    rr.SetRectRadii(
                        rPx,
                        New SKPoint() {
                            New SKPoint(0.0F, 0.0F),
                            New SKPoint(0.0F, 0.0F),
                            New SKPoint(r, r),
                            New SKPoint(r, r)
                        }
                    )

                Case InteractionOverlayShape.OpenBottom
                    rr.SetRectRadii(
                        rPx,
                        New SKPoint() {
                            New SKPoint(r, r),
                            New SKPoint(r, r),
                            New SKPoint(0.0F, 0.0F),
                            New SKPoint(0.0F, 0.0F)
                        }
                    )

                ' SegmentLeft rounds only the two left corners and SegmentRight only the two right
                ' ones, so adjacent segments join with square edges.
                Case InteractionOverlayShape.SegmentLeft
                    rr.SetRectRadii(
                        rPx,
                        New SKPoint() {
                            New SKPoint(r, r),
                            New SKPoint(0.0F, 0.0F),
                            New SKPoint(0.0F, 0.0F),
                            New SKPoint(r, r)
                        }
                    )

                Case InteractionOverlayShape.SegmentMiddle
                    rr.SetRectRadii(
                        rPx,
                        New SKPoint() {
                            New SKPoint(0.0F, 0.0F),
                            New SKPoint(0.0F, 0.0F),
                            New SKPoint(0.0F, 0.0F),
                            New SKPoint(0.0F, 0.0F)
                        }
                    )

                Case InteractionOverlayShape.SegmentRight
                    rr.SetRectRadii(
                        rPx,
                        New SKPoint() {
                            New SKPoint(0.0F, 0.0F),
                            New SKPoint(r, r),
                            New SKPoint(r, r),
                            New SKPoint(0.0F, 0.0F)
                        }
                    )

                Case Else
                    Throw New NotSupportedException(
                    "Unsupported InteractionOverlayShape: " & CInt(shape).ToString()
                )
            End Select

            Return rr
        End Function

        ''' <summary>
        ''' Selects the shapes drawn through SKPath builders: the three Open shapes. Closed and the
        ''' Segment shapes use BuildOverlayRoundRect.
        ''' </summary>
        Private Shared Function IsPathOnlyShape(ByVal shape As InteractionOverlayShape) As Boolean
            Select Case shape
                Case InteractionOverlayShape.OpenSides,
                         InteractionOverlayShape.OpenTop,
                         InteractionOverlayShape.OpenBottom
                    Return True

                Case Else
                    Return False
            End Select
        End Function


        ''' <summary>
        ''' Wraps the matching round rect in a clockwise path for the open shapes. OpenSides always
        ''' passes radius 0, so its fill is a plain rectangle. Any other shape throws, so callers
        ''' must check IsPathOnlyShape first. The caller disposes the path.
        ''' </summary>
        Private Shared Function BuildOpenShapeFillPath(ByVal rPx As SKRect,
                                                        ByVal radiusPx As Single,
                                                        ByVal shape As InteractionOverlayShape) As SKPath

            Dim path As New SKPath()
            Dim r As Single = PixelSnap.SafeRadius(radiusPx)

            Select Case shape
                Case InteractionOverlayShape.OpenSides
                    path.AddRoundRect(
                        BuildOverlayRoundRect(
                            rPx,
                            0.0F,
                            InteractionOverlayShape.OpenSides
                        ),
                        SKPathDirection.Clockwise
                    )

                Case InteractionOverlayShape.OpenTop
                    path.AddRoundRect(
                        BuildOverlayRoundRect(
                            rPx,
                            r,
                            InteractionOverlayShape.OpenTop
                        ),
                        SKPathDirection.Clockwise
                    )

                Case InteractionOverlayShape.OpenBottom
                    path.AddRoundRect(
                        BuildOverlayRoundRect(
                            rPx,
                            r,
                            InteractionOverlayShape.OpenBottom
                        ),
                        SKPathDirection.Clockwise
                    )

                Case Else
                    Throw New NotSupportedException(
                    "BuildOpenShapeFillPath does not support shape: " & CInt(shape).ToString()
                )
            End Select

            Return path
        End Function


        ''' <summary>
        ''' Builds a stroke path that leaves one or more sides of the rectangle undrawn. Any shape
        ''' other than the three Open shapes throws.
        ''' </summary>
        Private Shared Function BuildOpenShapeRingPath(ByVal rPx As SKRect,
                                                        ByVal radiusPx As Single,
                                                        ByVal shape As InteractionOverlayShape) As SKPath

            Dim path As New SKPath()
            Dim r As Single = PixelSnap.SafeRadius(radiusPx)

            Select Case shape
                Case InteractionOverlayShape.OpenSides
                    ' OpenSides draws two separate horizontal lines, one on the top edge and one
                    ' on the bottom, with no vertical sides.
                    path.MoveTo(rPx.Left, rPx.Top)
                    path.LineTo(rPx.Right, rPx.Top)
                    path.MoveTo(rPx.Left, rPx.Bottom)
                    path.LineTo(rPx.Right, rPx.Bottom)

                Case InteractionOverlayShape.OpenTop
                    ' OpenTop runs from the top-left corner down the left side. It arcs
                    ' counter-clockwise into the bottom edge, crosses it, arcs up the right side,
                    ' and ends at the top-right corner, leaving the top edge undrawn.
                    path.MoveTo(rPx.Left, rPx.Top)
                    path.LineTo(rPx.Left, rPx.Bottom - r)
                    path.ArcTo(r, r, 0.0F, SKPathArcSize.Small, SKPathDirection.CounterClockwise, rPx.Left + r, rPx.Bottom)
                    path.LineTo(rPx.Right - r, rPx.Bottom)
                    path.ArcTo(r, r, 0.0F, SKPathArcSize.Small, SKPathDirection.CounterClockwise, rPx.Right, rPx.Bottom - r)
                    path.LineTo(rPx.Right, rPx.Top)

                Case InteractionOverlayShape.OpenBottom
                    ' OpenBottom mirrors OpenTop. It starts at the bottom-left, rises to a
                    ' clockwise arc across the top, and ends at the bottom-right, leaving the
                    ' bottom edge undrawn.
                    path.MoveTo(rPx.Left, rPx.Bottom)
                    path.LineTo(rPx.Left, rPx.Top + r)
                    path.ArcTo(r, r, 0.0F, SKPathArcSize.Small, SKPathDirection.Clockwise, rPx.Left + r, rPx.Top)
                    path.LineTo(rPx.Right - r, rPx.Top)
                    path.ArcTo(r, r, 0.0F, SKPathArcSize.Small, SKPathDirection.Clockwise, rPx.Right, rPx.Top + r)
                    path.LineTo(rPx.Right, rPx.Bottom)

                Case Else
                    Throw New NotSupportedException(
                    "BuildOpenShapeRingPath does not support shape: " & CInt(shape).ToString()
                )
            End Select

            Return path
        End Function

        ''' <summary>
        ''' Resolves the corner radius from the component contract and then delegates to the radius
        ''' overload. A null contract throws before any other check, even when the canvas is
        ''' Nothing.
        ''' </summary>
        Friend Shared Sub DrawOverlay(ByVal canvas As SKCanvas,
                                        ByVal baseRectPx As SKRect,
                                        ByVal contract As Architecture.DRAVOLIOResolvedComponentContract,
                                        ByVal spec As InteractionOverlaySpec,
                                        ByVal dpi As Single,
                                        Optional ByVal fillInsetDipOverride As Single = -1.0F,
                                        Optional ByVal ringInsetDipOverride As Single = -1.0F,
                                        Optional ByVal ringStrokeDipOverride As Single = -1.0F,
                                        Optional ByVal ringMinStrokePxOverride As Single = -1.0F)

            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            ' The radius comes from the resolver, using the unsnapped base rectangle and the raw
            ' dpi.
            Dim baseRadiusPx As Single = Architecture.DRAVOLIORadiusResolver.ResolveInteractionPx(contract, baseRectPx, dpi)

            DrawOverlay(
                canvas,
                baseRectPx,
                baseRadiusPx,
                spec,
                dpi,
                fillInsetDipOverride,
                ringInsetDipOverride,
                ringStrokeDipOverride,
                ringMinStrokePxOverride
            )
        End Sub

        ''' <summary>
        ''' Draws the fill first and then the ring, so the ring paints over the fill. Every early
        ''' return below comes before GetMetrics, so invalid overrides only throw when something
        ''' would actually be drawn.
        ''' </summary>
        Friend Shared Sub DrawOverlay(ByVal canvas As SKCanvas,
                                        ByVal baseRectPx As SKRect,
                                        ByVal baseRadiusPx As Single,
                                        ByVal spec As InteractionOverlaySpec,
                                        ByVal dpi As Single,
                                        Optional ByVal fillInsetDipOverride As Single = -1.0F,
                                        Optional ByVal ringInsetDipOverride As Single = -1.0F,
                                        Optional ByVal ringStrokeDipOverride As Single = -1.0F,
                                        Optional ByVal ringMinStrokePxOverride As Single = -1.0F)

            ' Nothing is drawn for a missing canvas, for a base 1 px or narrower in either
            ' direction, or when both passes are disabled.
            If canvas Is Nothing Then Return
            If baseRectPx.Width <= 1.0F OrElse baseRectPx.Height <= 1.0F Then Return
            If Not (spec.FillEnabled OrElse spec.RingEnabled) Then Return

            dpi = PixelSnap.SafeDpi(dpi)
            If Not PixelSnap.HasArea(baseRectPx, 1.0F) Then Return

            ' GetMetrics calls SafeDpi again on the already-adjusted dpi.
            Dim m As Metrics = GetMetrics(
                dpi,
                fillInsetDipOverride,
                ringInsetDipOverride,
                ringStrokeDipOverride,
                ringMinStrokePxOverride
            )

            Dim snapped As SKRect = baseRectPx
            Dim r As Single = PixelSnap.SafeRadius(baseRadiusPx)
            ' Caps the radius at half the shorter side. A 100 x 30 base allows at most 15.
            Dim maxRad As Single = Math.Max(0.0F, Math.Min(snapped.Width, snapped.Height) / 2.0F)
            If r > maxRad Then r = maxRad

            If spec.FillEnabled Then
                ' The fill rectangle is insets applied to the base, then snapped. Any extra inset
                ' from the spec is applied on top and snapped again. Negative extra insets are
                ' ignored.
                Dim rcFillP As SKRect = FillRect(snapped, m)

                If spec.ExtraFillInsetPx > 0.0F Then
                    rcFillP = PixelSnap.SnapRect(
                    PixelSnap.InsetAll(rcFillP, spec.ExtraFillInsetPx),
                    m.SnapStepPx
                )
                End If

                ' A fill rectangle without enough area skips only the fill. The ring pass still
                ' runs.
                If Not PixelSnap.HasArea(rcFillP, 1.0F) Then GoTo RING_PASS

                ' The corner radius shrinks by the total inset so the inset shape stays concentric
                ' with the base. The total counts a negative extra inset as zero, which matches
                ' the rectangle step above.
                Dim fillTotalInset As Single =
                m.FillInsetPx + Math.Max(0.0F, spec.ExtraFillInsetPx)

                Dim radFillP As Single =
                CornerRadii.ResolveInsetRadiusPx(
                    r,
                    fillTotalInset
                )

                ' Open shapes are filled through an SKPath. Only OpenSides gets the edge-fading
                ' gradient; OpenTop and OpenBottom fill with a solid color.
                If IsPathOnlyShape(spec.Shape) Then
                    Using fillPath As SKPath = BuildOpenShapeFillPath(
                    rcFillP,
                    radFillP,
                    spec.Shape
                )
                        Dim fillShader As SKShader = Nothing

                        Try
                            If spec.Shape = InteractionOverlayShape.OpenSides Then
                                fillShader = CreateOpenSidesFillShader(
                                    rcFillP,
                                    spec.Fill,
                                    dpi
                                )
                            End If

                            ' When a shader is set, the paint color is opaque white so the
                            ' gradient colors come through unmodified. Otherwise the spec's fill
                            ' color is used directly.
                            _pathFill.Shader = fillShader
                            _pathFill.Color = If(fillShader Is Nothing,
                                                 spec.Fill,
                                                 SKColors.White)
                            _pathFill.Style = SKPaintStyle.Fill
                            _pathFill.BlendMode = spec.FillBlendMode
                            canvas.DrawPath(fillPath, _pathFill)
                        Finally
                            ' Clears the shared paint's shader before disposing it, so the paint
                            ' never keeps a disposed shader into the next call.
                            _pathFill.Shader = Nothing
                            fillShader?.Dispose()
                        End Try
                    End Using
                Else
                    ' Round-rect shapes are filled with the shared fill paint using the spec's
                    ' blend mode.
                    _fill.Shader = Nothing
                    _fill.Color = spec.Fill
                    _fill.Style = SKPaintStyle.Fill
                    _fill.BlendMode = spec.FillBlendMode

                    Using rrFill As SKRoundRect = BuildOverlayRoundRect(
                        rcFillP,
                        radFillP,
                        spec.Shape
                    )
                        canvas.DrawRoundRect(rrFill, _fill)
                    End Using
                End If
            End If

RING_PASS:

            ' The ring pass has the same structure as the fill. It always uses SrcOver, whatever
            ' FillBlendMode is, and its stroke width comes from the metrics.
            If spec.RingEnabled Then
                Dim rcRingP As SKRect = RingRect(snapped, m)

                If spec.ExtraRingInsetPx > 0.0F Then
                    rcRingP = PixelSnap.SnapRect(
                    PixelSnap.InsetAll(rcRingP, spec.ExtraRingInsetPx),
                    m.SnapStepPx
                )
                End If

                ' An empty ring rectangle ends the method, since the ring is the last pass.
                If Not PixelSnap.HasArea(rcRingP, 1.0F) Then Return

                Dim ringTotalInset As Single =
                m.RingPathInsetPx + Math.Max(0.0F, spec.ExtraRingInsetPx)

                Dim radRingP As Single =
                CornerRadii.ResolveInsetRadiusPx(
                    r,
                    ringTotalInset
                )

                ' Open shapes stroke a path that omits the open sides. Closed shapes stroke the
                ' full round rect.
                If IsPathOnlyShape(spec.Shape) Then
                    Using ringPath As SKPath = BuildOpenShapeRingPath(
                    rcRingP,
                    radRingP,
                    spec.Shape
                )
                        _pathRing.Shader = Nothing
                        _pathRing.Style = SKPaintStyle.Stroke
                        _pathRing.StrokeWidth = m.RingStrokePx
                        _pathRing.Color = spec.Ring
                        _pathRing.BlendMode = SKBlendMode.SrcOver
                        canvas.DrawPath(ringPath, _pathRing)
                    End Using
                Else
                    _ring.Shader = Nothing
                    _ring.Style = SKPaintStyle.Stroke
                    _ring.StrokeWidth = m.RingStrokePx
                    _ring.Color = spec.Ring
                    _ring.BlendMode = SKBlendMode.SrcOver

                    Using rrRing As SKRoundRect = BuildOverlayRoundRect(
                        rcRingP,
                        radRingP,
                        spec.Shape
                    )
                        canvas.DrawRoundRect(rrRing, _ring)
                    End Using
                End If
            End If
        End Sub

        ''' <summary>
        ''' Resolves the corner radius from the contract and then delegates to the radius overload.
        ''' A null contract throws even when nothing would be drawn.
        ''' </summary>
        Friend Shared Sub DrawIdleRim(ByVal canvas As SKCanvas,
                                        ByVal baseR As SKRect,
                                        ByVal contract As Architecture.DRAVOLIOResolvedComponentContract,
                                        ByVal rimColor As SKColor,
                                        ByVal rimAlpha As Byte,
                                        ByVal strokePx As Single,
                                        ByVal dpi As Single,
                                        Optional ByVal edgeInsetPx As Single = 0.0F,
                                        Optional ByVal shape As InteractionOverlayShape = InteractionOverlayShape.Closed)

            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Dim baseRadiusPx As Single = Architecture.DRAVOLIORadiusResolver.ResolveInteractionPx(contract, baseR, dpi)

            DrawIdleRim(
                canvas,
                baseR,
                baseRadiusPx,
                rimColor,
                rimAlpha,
                strokePx,
                dpi,
                edgeInsetPx,
                shape
            )
        End Sub

        ''' <summary>
        ''' Strokes a single rim at a caller-supplied pixel width with no snapping. The rim is inset
        ''' so the stroke stays inside the base rectangle by the amount PixelSnap.PathInset gives.
        ''' </summary>
        Friend Shared Sub DrawIdleRim(ByVal canvas As SKCanvas,
                                        ByVal baseR As SKRect,
                                        ByVal baseRadiusPx As Single,
                                        ByVal rimColor As SKColor,
                                        ByVal rimAlpha As Byte,
                                        ByVal strokePx As Single,
                                        ByVal dpi As Single,
                                        Optional ByVal edgeInsetPx As Single = 0.0F,
                                        Optional ByVal shape As InteractionOverlayShape = InteractionOverlayShape.Closed)

            If canvas Is Nothing Then Return
            ' The transparency checks run before stroke validation, so a zero alpha with an
            ' invalid stroke returns quietly instead of throwing.
            If rimAlpha = CByte(0) OrElse rimColor.Alpha = CByte(0) Then Return
            If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return

            dpi = PixelSnap.SafeDpi(dpi)

            Dim s As Single = strokePx

            If Single.IsNaN(s) OrElse Single.IsInfinity(s) OrElse s <= 0.0F Then
                Throw New InvalidOperationException("Idle rim stroke must be a valid positive value.")
            End If

            ' Positive strokes below one pixel are raised to 1: 0.5 becomes 1.0, and 2.5 stays
            ' 2.5.
            s = Math.Max(1.0F, s)

            If Single.IsNaN(edgeInsetPx) OrElse
               Single.IsInfinity(edgeInsetPx) OrElse
               edgeInsetPx < 0.0F Then
                Throw New InvalidOperationException("Idle rim edge inset is invalid.")
            End If

            Dim inset As Single = PixelSnap.PathInset(edgeInsetPx, s)

            Dim rc As SKRect = baseR
            ' A negative Inflate shrinks every side by inset, so the width and height each lose
            ' twice the inset.
            rc.Inflate(-inset, -inset)
            If Not PixelSnap.HasArea(rc, 1.0F) Then Return

            ' The base radius is passed through SafeRadius and then reduced by the same inset used
            ' for the rectangle.
            Dim r As Single = CornerRadii.ResolveInsetRadiusPx(
                PixelSnap.SafeRadius(baseRadiusPx),
                inset
            )

            If IsPathOnlyShape(shape) Then
                Using path As SKPath = BuildOpenShapeRingPath(
                    rc,
                    r,
                    shape
                )
                    _pathRing.Shader = Nothing
                    _pathRing.Style = SKPaintStyle.Stroke
                    _pathRing.StrokeWidth = s
                    _pathRing.Color = Values.ColorMath.WithAlpha(rimColor, rimAlpha)
                    _pathRing.BlendMode = SKBlendMode.SrcOver
                    canvas.DrawPath(path, _pathRing)
                End Using
            Else
                _ring.Shader = Nothing
                _ring.Style = SKPaintStyle.Stroke
                _ring.StrokeWidth = s
                _ring.Color = Values.ColorMath.WithAlpha(rimColor, rimAlpha)
                _ring.BlendMode = SKBlendMode.SrcOver

                Using rr As SKRoundRect = BuildOverlayRoundRect(
                    rc,
                    r,
                    shape
                )
                    canvas.DrawRoundRect(rr, _ring)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Draws round rects that the caller has already built, with no insetting or snapping here.
        ''' A round rect with an empty Rect, such as a newly constructed SKRoundRect, is skipped for
        ''' its pass.
        ''' </summary>
        Friend Shared Sub DrawOverlayRoundRects(ByVal canvas As SKCanvas,
                                                ByVal rrFill As SKRoundRect,
                                                ByVal rrRing As SKRoundRect,
                                                ByVal spec As InteractionOverlaySpec,
                                                ByVal ringStrokePx As Single)
            If canvas Is Nothing Then Return
            If Not (spec.FillEnabled OrElse spec.RingEnabled) Then Return

            If spec.FillEnabled Then
                ' An empty fill skips straight to the ring. An empty ring returns, since nothing
                ' follows it.
                If rrFill.Rect.IsEmpty Then GoTo RING_BRANCH

                _fill.Shader = Nothing
                _fill.BlendMode = spec.FillBlendMode
                _fill.Style = SKPaintStyle.Fill
                _fill.Color = spec.Fill
                canvas.DrawRoundRect(rrFill, _fill)
            End If

RING_BRANCH:
            If spec.RingEnabled Then
                If rrRing.Rect.IsEmpty Then Return

                Dim s As Single = ringStrokePx
                If Single.IsNaN(s) OrElse Single.IsInfinity(s) OrElse s <= 0.0F Then
                    Throw New InvalidOperationException("Round-rect ring stroke must be a valid positive value.")
                End If

                ' The ring stroke must be positive and is then floored at 1 px. The join and cap
                ' are reset here as well as in the initializer.
                s = Math.Max(1.0F, s)
                _ring.Shader = Nothing
                _ring.BlendMode = SKBlendMode.SrcOver
                _ring.Style = SKPaintStyle.Stroke
                _ring.StrokeJoin = SKStrokeJoin.Round
                _ring.StrokeCap = SKStrokeCap.Round
                _ring.StrokeWidth = s
                _ring.Color = spec.Ring

                canvas.DrawRoundRect(rrRing, _ring)
            End If
        End Sub

        ''' <summary>
        ''' Draws the overlay for one segment of a horizontal row. The caller supplies ready-made
        ''' Metrics and radius. Unlike DrawOverlay, this method does not clamp the radius to half
        ''' the rectangle and does not apply the spec's extra insets.
        ''' </summary>
        Friend Shared Sub DrawSegmentOverlay(ByVal canvas As SKCanvas,
                                             ByVal baseRectPx As SKRect,
                                             ByVal baseRadiusPx As Single,
                                             ByVal m As Metrics,
                                             ByVal spec As InteractionOverlaySpec,
                                             ByVal segmentIndex As Integer,
                                             ByVal segmentCount As Integer)
            If canvas Is Nothing Then Return
            If Not (spec.FillEnabled OrElse spec.RingEnabled) Then Return
            If baseRectPx.Width <= 1.0F OrElse baseRectPx.Height <= 1.0F Then Return
            ' A segment count of zero or less draws nothing.
            If segmentCount <= 0 Then Return

            Dim seg As InteractionOverlayShape

            ' One segment is fully rounded. For three segments, index 0 is SegmentLeft, 1 is
            ' SegmentMiddle and 2 is SegmentRight. An index outside 0 to count-1, including a
            ' negative one, falls through to SegmentMiddle.
            If segmentCount = 1 Then
                seg = InteractionOverlayShape.Closed
            ElseIf segmentIndex = 0 Then
                seg = InteractionOverlayShape.SegmentLeft
            ElseIf segmentIndex = segmentCount - 1 Then
                seg = InteractionOverlayShape.SegmentRight
            Else
                seg = InteractionOverlayShape.SegmentMiddle
            End If

            Dim segSpec As InteractionOverlaySpec = spec
            segSpec.Shape = seg

            ' Starts with an empty round rect, which DrawOverlayRoundRects skips, and replaces it
            ' only when the fill is enabled and has area. The placeholder is disposed before it is
            ' replaced.
            Dim rrFill As SKRoundRect = New SKRoundRect()

            If segSpec.FillEnabled Then
                Dim rcFillP As SKRect = FillRect(baseRectPx, m)
                If PixelSnap.HasArea(rcFillP, 1.0F) Then
                    Dim radFillP As Single =
                        CornerRadii.ResolveInsetRadiusPx(
                            baseRadiusPx,
                            m.FillInsetPx
                        )
                    rrFill.Dispose()
                    rrFill = BuildOverlayRoundRect(rcFillP, radFillP, seg)
                End If
            End If

            Dim rrRing As SKRoundRect = New SKRoundRect()

            If segSpec.RingEnabled Then
                Dim rcRingP As SKRect = RingRect(baseRectPx, m)
                If PixelSnap.HasArea(rcRingP, 1.0F) Then
                    Dim radRingP As Single =
                        CornerRadii.ResolveInsetRadiusPx(
                            baseRadiusPx,
                            m.RingPathInsetPx
                        )
                    rrRing.Dispose()
                    rrRing = BuildOverlayRoundRect(rcRingP, radRingP, seg)
                End If
            End If

            ' The Finally disposes whichever round rects ended up in the variables, either the
            ' placeholders or the built ones, even if the draw throws.
            Try
                DrawOverlayRoundRects(canvas, rrFill, rrRing, segSpec, m.RingStrokePx)
            Finally
                rrFill.Dispose()
                rrRing.Dispose()
            End Try
        End Sub

    End Class

End Namespace
