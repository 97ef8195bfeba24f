' Paints a pixel-snapped interaction overlay (a fill plus a stroked ring) and a separate idle rim
' onto a SkiaSharp canvas. GetMetrics turns DIP token values and the dpi scale into pixel stroke
' width and insets; FillRect and RingRect apply those insets to the base rectangle; the draw
' methods then pick closed round-rect geometry or open path geometry from the overlay shape.
' Overloads that take a contract resolve a corner radius through DRAVOLIORadiusResolver and
' forward to the overloads that take a radius. Every draw call writes onto the same four shared
' SKPaint objects, so each call first resets the paint properties it relies on, and DisposeShared
' must run only after the last draw.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.Values

Namespace ZenleNor.General

''' <summary>
''' Device-pixel metrics used by the tokenized interaction overlay.
'''
''' This layer does not invent motion. It only consumes:
'''   - interaction state input
'''   - token-defined pixel targets
'''   - token-defined metrics
'''
''' Animation cadence, damping, smoothing, and state alignment live elsewhere.
''' This file only resolves stable overlay geometry and paints the tokenized overlay.
''' </summary>
Friend NotInheritable Class DRAVOLIOSurfaceInteractionRing

    ' Single overlay paint pair for fill and ring.
    ' Kept at DIP-scale widths:
    '   - outer edge stays mathematically flat
    '   - stroke width scales with the surface DPI
    Private Shared ReadOnly _fill As New SKPaint With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Fill,
        .BlendMode = SKBlendMode.SrcOver
    }

    ''' <summary>
    ''' Stroke paint for closed round-rect rings and idle rims; StrokeWidth and Color are assigned
    ''' on each draw, so the values here only set antialiasing, dithering, join and cap.
    ''' </summary>
    Private Shared ReadOnly _ring As New SKPaint With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeJoin = SKStrokeJoin.Round,
        .StrokeCap = SKStrokeCap.Round,
        .BlendMode = SKBlendMode.SrcOver
    }
    ''' <summary>
    ''' Fill paint for open shapes. It is the only paint that ever carries a shader (the OpenSides
    ''' fade), and DrawOverlay clears that shader in a Finally block so a disposed shader never
    ''' stays attached between calls.
    ''' </summary>
    Private Shared ReadOnly _pathFill As New SKPaint With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Fill,
        .BlendMode = SKBlendMode.SrcOver
    }

    ''' <summary>
    ''' Stroke paint for open-shape ring paths. Round caps matter here because OpenSides and the
    ''' open shapes produce path ends, unlike closed round rects.
    ''' </summary>
    Private Shared ReadOnly _pathRing As New SKPaint With {
        .IsAntialias = True,
        .IsDither = True,
        .Style = SKPaintStyle.Stroke,
        .StrokeJoin = SKStrokeJoin.Round,
        .StrokeCap = SKStrokeCap.Round,
        .BlendMode = SKBlendMode.SrcOver
    }

    ''' <summary>
    ''' All members are Shared, and a private constructor means no instance can be created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Releases the four shared paints. Every draw method writes to these objects, so this must be
    ''' the last call in the overlay lifetime.
    ''' </summary>
    Friend Shared Sub DisposeShared()
        ' Each paint is disposed in its own Try block, so one failing Dispose still lets the
        ' remaining paints be released; failures go to the render-fallback silencer instead of
        ' propagating.
        Try
            _fill.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        End Try

        Try
            _ring.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        End Try

        Try
            _pathFill.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        End Try

        Try
            _pathRing.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Resolved device-pixel metrics for the current DPI.
    '''
    ''' Core distinctions:
    '''   RingStrokePx
    '''     - paint width for the ring stroke
    '''   RingEdgeInsetPx
    '''     - flat outer edge moved inward from the original surface boundary
    '''   RingPathInsetPx
    '''     - stroke-adjusted path inset so the stroke stays centered on the metric edge
    '''   FillInsetPx
    '''     - flat inset applied to the fill shell
    ''' </summary>
    Friend Structure Metrics
        ''' <summary>
        ''' Grid step in pixels that every rectangle from SnapBaseRect, FillRect and RingRect is
        ''' snapped to; GetMetrics sets it to 0.5.
        ''' </summary>
        Friend SnapStepPx As Single
        ''' <summary>
        ''' Final ring paint width after the min-stroke clamp and the 0.94 shrink in GetMetrics;
        ''' this value is also the stroke half used to compute RingPathInsetPx.
        ''' </summary>
        Friend RingStrokePx As Single
        Friend RingEdgeInsetPx As Single
        ''' <summary>
        ''' Inset applied to the base rectangle before stroking, so the stroke centre sits inside
        ''' the rectangle and its outer edge lands RingEdgeInsetPx from the boundary.
        ''' </summary>
        Friend RingPathInsetPx As Single
        Friend FillInsetPx As Single

        ' Compatibility alias for older call sites.
        ' Do not treat this as a separate token-level metric.
        ' It resolves to the stroke-adjusted ring path inset.
        Friend ReadOnly Property RingInsetPx As Single
            Get
                ' Reading RingInsetPx yields the same number as RingPathInsetPx; it never holds a
                ' value of its own.
                Return RingPathInsetPx
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Resolves the device-pixel metrics used by the tokenized interaction system.
    '''
    ''' This method does not transform tokens into a second overlay grammar.
    ''' It only applies runtime device constraints:
    '''   - never sub-pixel
    '''   - minimum visible stroke width
    ''' </summary>
    Friend Shared Function GetMetrics(dpi As Single,
                                      Optional fillInsetDipOverride As Single = -1,
                                      Optional ringInsetDipOverride As Single = -1,
                                      Optional ringStrokeDipOverride As Single = -1,
                                      Optional ringMinStrokePxOverride As Single = -1) As Metrics

        ' Every pixel quantity below is a DIP token multiplied by this dpi, so it must be a scale
        ' factor such as 1.0 or 1.5 and not a dots-per-inch count.
        dpi = PixelSnap.SafeDpi(dpi)

        Dim m As New Metrics()

        ' Snap first.
        ' No odd-pixel guard here: flat geometry should stay token-true.
        m.SnapStepPx = 0.5F

        If m.SnapStepPx <= 0 OrElse
           Single.IsNaN(m.SnapStepPx) OrElse
           Single.IsInfinity(m.SnapStepPx) Then
            Throw New InvalidOperationException("Tokens.SurfaceFx.SnapStepPx must be a valid positive value.")
        End If

        ' Ring stroke:
        ' token value is in DIP and must scale with monitor DPI.
        Dim ringStrokeDip As Single =
            If(ringStrokeDipOverride >= 0, ringStrokeDipOverride, 1.05F)

        If Single.IsNaN(ringStrokeDip) OrElse
           Single.IsInfinity(ringStrokeDip) OrElse
           ringStrokeDip < 0.0F Then
            Throw New InvalidOperationException("Ring stroke DIP is invalid.")
        End If

        ' Example: at dpi 1.5 the default 1.05 DIP gives a 1.575 px target.
        Dim ringStrokeTargetPx As Single = ringStrokeDip * dpi

        Dim ringStrokeMinPx As Single =
            If(ringMinStrokePxOverride >= 0, ringMinStrokePxOverride, 1.0F)

        If Single.IsNaN(ringStrokeMinPx) OrElse
           Single.IsInfinity(ringStrokeMinPx) OrElse
           ringStrokeMinPx <= 0.0F Then
            Throw New InvalidOperationException("Ring minimum stroke PX is invalid.")
        End If

        ' Keep the outer edge slightly inset so antialias does not clip under parent shape.
        m.RingStrokePx = Math.Max(ringStrokeMinPx, ringStrokeTargetPx) * 0.94F

        ' The 0.94 factor can push the width under the minimum whenever the target is close to it,
        ' so the minimum is enforced a second time after the shrink; the final width is never
        ' below ringStrokeMinPx.
        If m.RingStrokePx < ringStrokeMinPx Then
            m.RingStrokePx = ringStrokeMinPx
        End If

        ' Flat outer edge inset:
        ' token value becomes an inward shrink of the original surface boundary.
        Dim ringEdgeInsetDip As Single =
            If(ringInsetDipOverride >= 0, ringInsetDipOverride, 0.08F)

        If Single.IsNaN(ringEdgeInsetDip) OrElse
           Single.IsInfinity(ringEdgeInsetDip) OrElse
           ringEdgeInsetDip < 0.0F Then
            Throw New InvalidOperationException("Ring inset DIP is invalid.")
        End If

        ' 0.08 DIP inset means the outer edge moves inward by 0.08 DIP,
        ' then scales by monitor DPI.
        m.RingEdgeInsetPx = ringEdgeInsetDip * dpi

        If Single.IsNaN(m.RingEdgeInsetPx) OrElse
           Single.IsInfinity(m.RingEdgeInsetPx) OrElse
           m.RingEdgeInsetPx < 0.0F Then
            Throw New InvalidOperationException("Ring edge inset PX is invalid.")
        End If

        ' Stroke is centered on the path.
        ' So a requested outer-edge inset produces path inset = outerInset + strokeWidth / 2.
        m.RingPathInsetPx = PixelSnap.PathInset(m.RingEdgeInsetPx, m.RingStrokePx)

        ' Fill shell shrink:
        ' token value is in DIP and must scale with monitor DPI.
        Dim fillInsetDip As Single =
            If(fillInsetDipOverride >= 0, fillInsetDipOverride, 0.06F)

        If Single.IsNaN(fillInsetDip) OrElse
           Single.IsInfinity(fillInsetDip) OrElse
           fillInsetDip < 0.0F Then
            Throw New InvalidOperationException("Fill inset DIP is invalid.")
        End If

        ' Example: the default 0.06 DIP at dpi 1.5 gives 0.09 px. Unlike the ring, the fill has no
        ' stroke, so no half-width term is added here.
        m.FillInsetPx = fillInsetDip * dpi

        If Single.IsNaN(m.FillInsetPx) OrElse
           Single.IsInfinity(m.FillInsetPx) OrElse
           m.FillInsetPx < 0.0F Then
            Throw New InvalidOperationException("Fill inset PX is invalid.")
        End If

        Return m
    End Function

    ''' <summary>
    ''' Produces the surface rectangle for overlay rendering after snap.
    ''' This function does not inset.
    ''' </summary>
    Friend Shared Function SnapBaseRect(rPx As SKRect, m As Metrics) As SKRect
        ' Only snaps to the SnapStepPx grid; DrawOverlay and DrawSegmentOverlay inset the base
        ' rectangle themselves rather than calling this.
        Return PixelSnap.SnapRect(rPx, m.SnapStepPx)
    End Function

    ''' <summary>
    ''' Inset fill rectangle relative to the snapped base rectangle.
    ''' </summary>
    Friend Shared Function FillRect(baseRectPx As SKRect, m As Metrics) As SKRect
        ' The inset is applied first and the result is snapped, so the final fill edge always lies
        ' on the snap grid even when FillInsetPx is fractional.
        Return PixelSnap.SnapRect(PixelSnap.InsetAll(baseRectPx, m.FillInsetPx), m.SnapStepPx)
    End Function

    ''' <summary>
    ''' RingRect returns a stroke-stable path rectangle.
    ''' </summary>
    Friend Shared Function RingRect(baseRectPx As SKRect, m As Metrics) As SKRect
        ' Same inset-then-snap order as FillRect, but with RingPathInsetPx, which already includes
        ' half the stroke width so the stroke centre runs on this rectangle.
        Return PixelSnap.SnapRect(PixelSnap.InsetAll(baseRectPx, m.RingPathInsetPx), m.SnapStepPx)
    End Function

    ''' <summary>
    ''' Horizontal fade shader for the open-sides fill: alpha ramps in from the left
    ''' and right edges and stays at full fill alpha in the middle.
    ''' </summary>
    Private Shared Function CreateOpenSidesFillShader(rPx As SKRect, fillColor As SKColor, dpi As Single) As SKShader
        ' The gradient runs horizontally from the left edge to the right edge at the top of the
        ' rectangle, with Clamp tiling, so every row of the fill gets the same horizontal alpha
        ' ramp.
        dpi = PixelSnap.SafeDpi(dpi)

        Dim shader As SKShader
        Dim widthPx As Single = rPx.Width

        ' Returns Nothing (meaning "fill with the plain colour") when the rectangle is 1 px wide
        ' or narrower, when the colour is fully transparent, or when the fade would be narrower
        ' than 1 px.
        If widthPx <= 1.0F Then
            shader = Nothing
        ElseIf fillColor.Alpha = 0 Then
            shader = Nothing
        Else
            ' The fade is 16 DIP on each side but never more than 24% of the width. Example: 200
            ' px wide at dpi 1 keeps 16 px; 40 px wide limits it to 9.6 px.
            Dim fadePx As Single = 16.0F * dpi
            Dim maxFadePx As Single = widthPx * 0.24F
            If fadePx > maxFadePx Then
                fadePx = maxFadePx
            End If

            If fadePx < 1.0F Then
                shader = Nothing
            Else
                ' Gradient stops are fractions of the width. For 200 px and 16 px fade, fadeT =
                ' 0.08, giving stops 0, 0.0336, 0.08, 0.92, 0.9664, 1. For the 40 px case, fadeT =
                ' 0.24, giving 0, 0.1008, 0.24, 0.76, 0.8992, 1.
                Dim fadeT As Single = fadePx / widthPx

                Dim stop0 As Single = 0.0F
                Dim stop1 As Single = fadeT * 0.42F
                Dim stop2 As Single = fadeT
                Dim stop3 As Single = 1.0F - fadeT
                Dim stop4 As Single = 1.0F - fadeT * 0.42F
                Dim stop5 As Single = 1.0F

                ' These fallbacks keep the six stops strictly increasing if the computed values
                ' ever collapse onto each other, so the gradient keeps its
                ' edge–mid–full–full–mid–edge order.
                If stop1 <= stop0 Then
                    stop1 = 0.04F
                End If
                If stop2 <= stop1 Then
                    stop2 = 0.1F
                End If
                If stop3 >= 1.0F Then
                    stop3 = 0.9F
                End If
                If stop4 <= stop3 Then
                    stop4 = 0.96F
                End If

                Dim baseAlpha As Integer = fillColor.Alpha
                ' Edge and mid alphas are 58% and 78% of the fill alpha, clamped to 0..255.
                ' Example: alpha 200 gives 116 at the edges and 156 at the inner stops, with 200
                ' across the middle.
                Dim edgeAlpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(baseAlpha * 0.58F))))
                Dim midAlpha As Byte = CByte(Math.Max(0, Math.Min(255, CInt(baseAlpha * 0.78F))))
                Dim fullAlpha As Byte = fillColor.Alpha

                ' The caller owns the returned shader and must dispose it; DrawOverlay does so in
                ' its Finally block after detaching it from the paint.
                shader = SKShader.CreateLinearGradient(
                    New SKPoint(rPx.Left, rPx.Top),
                    New SKPoint(rPx.Right, rPx.Top),
                    New SKColor() {
                        fillColor.WithAlpha(edgeAlpha),
                        fillColor.WithAlpha(midAlpha),
                        fillColor.WithAlpha(fullAlpha),
                        fillColor.WithAlpha(fullAlpha),
                        fillColor.WithAlpha(midAlpha),
                        fillColor.WithAlpha(edgeAlpha)
                    },
                    New Single() {stop0, stop1, stop2, stop3, stop4, stop5},
                    SKShaderTileMode.Clamp)
            End If
        End If

        Return shader
    End Function

    ''' <summary>
    ''' Builds the round-rect outline for the requested overlay shape.
    ''' Corner order: top-left, top-right, bottom-right, bottom-left.
    ''' </summary>
    Private Shared Function BuildOverlayRoundRect(rPx As SKRect, radiusPx As Single, shape As DRAVOLIOVisualInteractionOverlayShape) As SKRoundRect
        ' The radius goes through PixelSnap.SafeRadius before use. Each shape only decides which
        ' corners get that radius and which stay square, in the corner order given above.
        Dim rr As New SKRoundRect()
        Dim radius As Single = PixelSnap.SafeRadius(radiusPx)

        Select Case shape
            Case DRAVOLIOVisualInteractionOverlayShape.Closed
                rr.SetRectRadii(rPx, New SKPoint() {New SKPoint(radius, radius), New SKPoint(radius, radius), New SKPoint(radius, radius), New SKPoint(radius, radius)})
            Case DRAVOLIOVisualInteractionOverlayShape.OpenSides
                ' OpenSides and SegmentMiddle give four square corners, so for those shapes the
                ' radius argument has no effect.
                rr.SetRectRadii(rPx, New SKPoint() {New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, 0.0F)})
            Case DRAVOLIOVisualInteractionOverlayShape.OpenTop
                rr.SetRectRadii(rPx, New SKPoint() {New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, 0.0F), New SKPoint(radius, radius), New SKPoint(radius, radius)})
            Case DRAVOLIOVisualInteractionOverlayShape.OpenBottom
                rr.SetRectRadii(rPx, New SKPoint() {New SKPoint(radius, radius), New SKPoint(radius, radius), New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, 0.0F)})
            Case DRAVOLIOVisualInteractionOverlayShape.SegmentLeft
                rr.SetRectRadii(rPx, New SKPoint() {New SKPoint(radius, radius), New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, 0.0F), New SKPoint(radius, radius)})
            Case DRAVOLIOVisualInteractionOverlayShape.SegmentMiddle
                rr.SetRectRadii(rPx, New SKPoint() {New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, 0.0F), New SKPoint(0.0F, 0.0F)})
            Case DRAVOLIOVisualInteractionOverlayShape.SegmentRight
                rr.SetRectRadii(rPx, New SKPoint() {New SKPoint(0.0F, 0.0F), New SKPoint(radius, radius), New SKPoint(radius, radius), New SKPoint(0.0F, 0.0F)})
            Case Else
                ' Throwing here means a new shape value has to be added to this Select before any
                ' draw method can use it.
                Throw New NotSupportedException("Unsupported DRAVOLIOVisualInteractionOverlayShape: " & CInt(shape).ToString())
        End Select

        Return rr
    End Function

    ''' <summary>
    ''' Open shapes are drawn as paths instead of round rects.
    ''' </summary>
    Private Shared Function IsPathOnlyShape(shape As DRAVOLIOVisualInteractionOverlayShape) As Boolean
        ' Only OpenSides, OpenTop and OpenBottom return True. The segment shapes and Closed still
        ' draw as round rects, because their outlines are closed on every side.
        Select Case shape
            Case DRAVOLIOVisualInteractionOverlayShape.OpenSides,
                 DRAVOLIOVisualInteractionOverlayShape.OpenTop,
                 DRAVOLIOVisualInteractionOverlayShape.OpenBottom
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' For open shapes the fill stays a closed area; only the ring path leaves sides open. The fill
    ''' is built from the same round rect as the closed case, added clockwise.
    ''' </summary>
    Private Shared Function BuildOpenShapeFillPath(rPx As SKRect, radiusPx As Single, shape As DRAVOLIOVisualInteractionOverlayShape) As SKPath
        Dim path As New SKPath()
        Dim radius As Single = PixelSnap.SafeRadius(radiusPx)

        Select Case shape
            Case DRAVOLIOVisualInteractionOverlayShape.OpenSides
                ' OpenSides passes radius 0 explicitly, so its fill always has square corners
                ' whatever radius is supplied.
                path.AddRoundRect(BuildOverlayRoundRect(rPx, 0.0F, DRAVOLIOVisualInteractionOverlayShape.OpenSides), SKPathDirection.Clockwise)
            Case DRAVOLIOVisualInteractionOverlayShape.OpenTop
                path.AddRoundRect(BuildOverlayRoundRect(rPx, radius, DRAVOLIOVisualInteractionOverlayShape.OpenTop), SKPathDirection.Clockwise)
            Case DRAVOLIOVisualInteractionOverlayShape.OpenBottom
                path.AddRoundRect(BuildOverlayRoundRect(rPx, radius, DRAVOLIOVisualInteractionOverlayShape.OpenBottom), SKPathDirection.Clockwise)
            Case Else
                Throw New NotSupportedException("BuildOpenShapeFillPath does not support shape: " & CInt(shape).ToString())
        End Select

        Return path
    End Function

    ''' <summary>
    ''' Builds unclosed strokes: no Close call is made, so the missing side has no line and the
    ''' round caps finish each open end.
    ''' </summary>
    Private Shared Function BuildOpenShapeRingPath(rPx As SKRect, radiusPx As Single, shape As DRAVOLIOVisualInteractionOverlayShape) As SKPath
        Dim path As New SKPath()
        Dim radius As Single = PixelSnap.SafeRadius(radiusPx)

        Select Case shape
            Case DRAVOLIOVisualInteractionOverlayShape.OpenSides
                ' Two separate subpaths draw only the top and bottom edges; the left and right
                ' sides are left unstroked so the fade fill reads as open on both sides.
                path.MoveTo(rPx.Left, rPx.Top)
                path.LineTo(rPx.Right, rPx.Top)
                path.MoveTo(rPx.Left, rPx.Bottom)
                path.LineTo(rPx.Right, rPx.Bottom)

            Case DRAVOLIOVisualInteractionOverlayShape.OpenTop
                ' Starts at the top-left, runs down the left side, turns both bottom corners with
                ' arcs of the given radius, and ends at the top-right, leaving the top edge open.
                path.MoveTo(rPx.Left, rPx.Top)
                path.LineTo(rPx.Left, rPx.Bottom - radius)
                path.ArcTo(radius, radius, 0.0F, SKPathArcSize.Small, SKPathDirection.CounterClockwise, rPx.Left + radius, rPx.Bottom)
                path.LineTo(rPx.Right - radius, rPx.Bottom)
                path.ArcTo(radius, radius, 0.0F, SKPathArcSize.Small, SKPathDirection.CounterClockwise, rPx.Right, rPx.Bottom - radius)
                path.LineTo(rPx.Right, rPx.Top)

            Case DRAVOLIOVisualInteractionOverlayShape.OpenBottom
                ' Mirror of OpenTop: starts at the bottom-left, runs up, arcs over both top
                ' corners, and ends at the bottom-right, leaving the bottom edge open.
                path.MoveTo(rPx.Left, rPx.Bottom)
                path.LineTo(rPx.Left, rPx.Top + radius)
                path.ArcTo(radius, radius, 0.0F, SKPathArcSize.Small, SKPathDirection.Clockwise, rPx.Left + radius, rPx.Top)
                path.LineTo(rPx.Right - radius, rPx.Top)
                path.ArcTo(radius, radius, 0.0F, SKPathArcSize.Small, SKPathDirection.Clockwise, rPx.Right, rPx.Top + radius)
                path.LineTo(rPx.Right, rPx.Bottom)

            Case Else
                Throw New NotSupportedException("BuildOpenShapeRingPath does not support shape: " & CInt(shape).ToString())
        End Select

        Return path
    End Function

    ''' <summary>
    ''' Draws the tokenized rest-state rim.
    '''
    ''' The contract remains the single source of truth.
    ''' </summary>
    Friend Shared Sub DrawOverlay(canvas As SKCanvas,
                                  baseRectPx As SKRect,
                                  contract As DRAVOLIOResolvedComponentContract,
                                  spec As DRAVOLIOVisualInteractionOverlaySpec,
                                  dpi As Single,
                                  Optional fillInsetDipOverride As Single = -1,
                                  Optional ringInsetDipOverride As Single = -1,
                                  Optional ringStrokeDipOverride As Single = -1,
                                  Optional ringMinStrokePxOverride As Single = -1)

        ' A contract is required here, unlike the radius overload, which silently returns on a
        ' null canvas; a missing contract throws.
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

        ' The contract is checked before its radius is resolved, so a contract that fails
        ' AssertConsumable never reaches the radius resolver or the canvas.
        contract.AssertConsumable()

        ' The corner radius comes from the contract for this rectangle and dpi; all painting then
        ' happens in the radius overload below.
        Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveInteractionPx(contract, baseRectPx, dpi)
        DrawOverlay(canvas, baseRectPx, radiusPx, spec, dpi,
                    fillInsetDipOverride, ringInsetDipOverride,
                    ringStrokeDipOverride, ringMinStrokePxOverride)
    End Sub

    Friend Shared Sub DrawOverlay(canvas As SKCanvas,
                                  baseRectPx As SKRect,
                                  baseRadiusPx As Single,
                                  spec As DRAVOLIOVisualInteractionOverlaySpec,
                                  dpi As Single,
                                  Optional fillInsetDipOverride As Single = -1,
                                  Optional ringInsetDipOverride As Single = -1,
                                  Optional ringStrokeDipOverride As Single = -1,
                                  Optional ringMinStrokePxOverride As Single = -1)

        ' Null canvas, a rectangle 1 px or narrower in either dimension, or a spec with both fill
        ' and ring disabled are all treated as nothing to draw rather than as errors.
        If canvas Is Nothing Then Exit Sub
        If baseRectPx.Width <= 1.0F OrElse baseRectPx.Height <= 1.0F Then Exit Sub
        If Not spec.FillEnabled AndAlso Not spec.RingEnabled Then Exit Sub

        dpi = PixelSnap.SafeDpi(dpi)
        If Not PixelSnap.HasArea(baseRectPx, 1.0F) Then Exit Sub

        ' Resolve metrics from canonical overlay tokens; shape is the only legal variation.
        Dim metrics As Metrics = GetMetrics(dpi,
                                            fillInsetDipOverride,
                                            ringInsetDipOverride,
                                            ringStrokeDipOverride,
                                            ringMinStrokePxOverride)

        ' The radius is clamped to half the shorter side. Example: a 40×24 px rectangle with
        ' radius 20 is limited to 12, so the later inset radii start from a radius that fits.
        Dim r As Single = PixelSnap.SafeRadius(baseRadiusPx)

        Dim baseMinSidePx As Single = Math.Max(0.0F, Math.Min(baseRectPx.Width, baseRectPx.Height) / 2.0F)
        If r > baseMinSidePx Then r = baseMinSidePx

        ' ------------------------------------------------------------
        ' Fill
        ' ------------------------------------------------------------
        If spec.FillEnabled Then
            Dim rFill As SKRect = FillRect(baseRectPx, metrics)

            ' The extra inset is added only when positive, and it is re-snapped after the metric
            ' inset. A negative ExtraFillInsetPx is ignored here and counted as zero in fillPadPx
            ' below.
            If spec.ExtraFillInsetPx > 0.0F Then
                rFill = PixelSnap.SnapRect(PixelSnap.InsetAll(rFill, spec.ExtraFillInsetPx), metrics.SnapStepPx)
            End If

            If PixelSnap.HasArea(rFill, 1.0F) Then
                ' The fill radius is reduced by the total distance the fill moved inward (metric
                ' inset plus extra inset), so fill corners follow the same inset as the rectangle.
                Dim fillPadPx As Single = metrics.FillInsetPx + Math.Max(0.0F, spec.ExtraFillInsetPx)
                Dim rFillRadius As Single = CornerRadii.ResolveInsetRadiusPx(r, fillPadPx)

                If IsPathOnlyShape(spec.Shape) Then
                    Using fillPath As SKPath = BuildOpenShapeFillPath(rFill, rFillRadius, spec.Shape)
                        Dim fillShader As SKShader = Nothing
                        Try
                            If spec.Shape = DRAVOLIOVisualInteractionOverlayShape.OpenSides Then
                                ' Only OpenSides gets the horizontal fade; OpenTop and OpenBottom
                                ' fill with the plain colour because fillShader stays Nothing.
                                fillShader = CreateOpenSidesFillShader(rFill, spec.Fill, dpi)
                            End If

                            _pathFill.Shader = fillShader
                            ' When a shader is set, the shader supplies the colour and an opaque
                            ' white paint colour leaves it unchanged; without a shader, the spec
                            ' colour is used directly.
                            _pathFill.Color = If(fillShader Is Nothing, spec.Fill, SKColors.White)
                            _pathFill.Style = SKPaintStyle.Fill
                            ' The fill uses the spec's blend mode, while rings always use SrcOver.
                            ' Because the paint is shared, this value stays on _pathFill until the
                            ' next call sets it again.
                            _pathFill.BlendMode = spec.FillBlendMode
                            canvas.DrawPath(fillPath, _pathFill)
                        Finally
                            ' Detaching the shader before disposing it ensures the shared paint
                            ' never points at a disposed shader on a later call.
                            _pathFill.Shader = Nothing
                            If fillShader IsNot Nothing Then
                                fillShader.Dispose()
                            End If
                        End Try
                    End Using
                Else
                    ' Shader is cleared explicitly because _fill is shared and a prior caller may
                    ' have set one; the same reset pattern appears before every draw on a shared
                    ' paint.
                    _fill.Shader = Nothing
                    _fill.Color = spec.Fill
                    _fill.Style = SKPaintStyle.Fill
                    _fill.BlendMode = spec.FillBlendMode

                    Using rrFillLocal As SKRoundRect = BuildOverlayRoundRect(rFill, rFillRadius, spec.Shape)
                        canvas.DrawRoundRect(rrFillLocal, _fill)
                    End Using
                End If
            End If
        End If

        ' ------------------------------------------------------------
        ' Ring
        ' ------------------------------------------------------------
        If spec.RingEnabled Then
            ' The ring is computed from the base rectangle and not from the fill rectangle, so
            ' fill and ring insets stay independent of each other.
            Dim rRing As SKRect = RingRect(baseRectPx, metrics)

            ' As with the fill, only a positive extra inset moves the ring, and the result is
            ' snapped again to the metrics grid.
            If spec.ExtraRingInsetPx > 0.0F Then
                rRing = PixelSnap.SnapRect(PixelSnap.InsetAll(rRing, spec.ExtraRingInsetPx), metrics.SnapStepPx)
            End If

            If PixelSnap.HasArea(rRing, 1.0F) Then
                ' The ring radius is reduced by the path inset (edge inset plus half the stroke)
                ' plus any extra inset, which matches how far the stroke centre moved from the
                ' base edge.
                Dim ringPadPx As Single = metrics.RingPathInsetPx + Math.Max(0.0F, spec.ExtraRingInsetPx)
                Dim rRingRadius As Single = CornerRadii.ResolveInsetRadiusPx(r, ringPadPx)

                If IsPathOnlyShape(spec.Shape) Then
                    ' The ring is drawn after the fill, so it always sits on top of the fill.
                    Using ringPath As SKPath = BuildOpenShapeRingPath(rRing, rRingRadius, spec.Shape)
                        _pathRing.Shader = Nothing
                        _pathRing.Style = SKPaintStyle.Stroke
                        _pathRing.StrokeWidth = metrics.RingStrokePx
                        _pathRing.Color = spec.Ring
                        _pathRing.BlendMode = SKBlendMode.SrcOver
                        canvas.DrawPath(ringPath, _pathRing)
                    End Using
                Else
                    _ring.Shader = Nothing
                    _ring.Style = SKPaintStyle.Stroke
                    _ring.StrokeWidth = metrics.RingStrokePx
                    _ring.Color = spec.Ring
                    _ring.BlendMode = SKBlendMode.SrcOver

                    Using rrRingLocal As SKRoundRect = BuildOverlayRoundRect(rRing, rRingRadius, spec.Shape)
                        canvas.DrawRoundRect(rrRingLocal, _ring)
                    End Using
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws only the resolved idle RIM outline.
    ''' Unlike the hover stroke, this path does not apply the extra *2 width multiplier.
    ''' </summary>
    Friend Shared Sub DrawIdleRim(canvas As SKCanvas,
                              baseR As SKRect,
                              contract As DRAVOLIOResolvedComponentContract,
                              rimColor As SKColor,
                              rimAlpha As Byte,
                              strokePx As Single,
                              dpi As Single,
                              Optional edgeInsetPx As Single = 0.0F,
                              Optional shape As DRAVOLIOVisualInteractionOverlayShape = DRAVOLIOVisualInteractionOverlayShape.Closed)

        ' The contract overload validates the contract and resolves the radius the same way as
        ' DrawOverlay, then forwards.
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

        contract.AssertConsumable()

        Dim radiusPx As Single = DRAVOLIORadiusResolver.ResolveInteractionPx(contract, baseR, dpi)
        DrawIdleRim(canvas, baseR, radiusPx, rimColor, rimAlpha, strokePx, dpi, edgeInsetPx, shape)
    End Sub

    Friend Shared Sub DrawIdleRim(canvas As SKCanvas,
                              baseR As SKRect,
                              baseRadiusPx As Single,
                              rimColor As SKColor,
                              rimAlpha As Byte,
                              strokePx As Single,
                              dpi As Single,
                              Optional edgeInsetPx As Single = 0.0F,
                              Optional shape As DRAVOLIOVisualInteractionOverlayShape = DRAVOLIOVisualInteractionOverlayShape.Closed)

        If canvas Is Nothing Then Exit Sub
        ' Either a zero rimAlpha or a fully transparent rimColor means nothing is drawn. When
        ' something is drawn, rimAlpha replaces the colour's own alpha through
        ' ColorMath.WithAlpha.
        If rimAlpha = 0 OrElse rimColor.Alpha = 0 Then Exit Sub
        If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Exit Sub

        dpi = PixelSnap.SafeDpi(dpi)

        ' Raw stroke path: do not inject the *2 hover amplification.
        Dim rimStrokePx As Single = strokePx

        ' Invalid stroke or inset values throw instead of being skipped, unlike the size checks
        ' above, which return silently.
        If Single.IsNaN(rimStrokePx) OrElse
       Single.IsInfinity(rimStrokePx) OrElse
       rimStrokePx <= 0.0F Then
            Throw New InvalidOperationException("Idle rim stroke must be a valid positive value.")
        End If

        ' Any positive stroke under 1 px is widened to 1 px, so the rim is always at least one
        ' pixel wide.
        rimStrokePx = Math.Max(1.0F, rimStrokePx)

        If Single.IsNaN(edgeInsetPx) OrElse
       Single.IsInfinity(edgeInsetPx) OrElse
       edgeInsetPx < 0.0F Then
            Throw New InvalidOperationException("Idle rim edge inset is invalid.")
        End If

        ' Uses the same outer-inset plus half-stroke rule as GetMetrics. Example: edgeInsetPx 0
        ' and a 1 px stroke gives a 0.5 px path inset.
        Dim ringPathInsetPx As Single = PixelSnap.PathInset(edgeInsetPx, rimStrokePx)

        Dim rIdle As SKRect = baseR
        ' Unlike FillRect and RingRect, this inset is not snapped to a grid; the rim follows the
        ' caller's rectangle and stroke exactly.
        rIdle.Inflate(-ringPathInsetPx, -ringPathInsetPx)

        If Not PixelSnap.HasArea(rIdle, 1.0F) Then Exit Sub

        Dim r As Single = PixelSnap.SafeRadius(baseRadiusPx)

        ' The rim radius is reduced by the path inset, so the stroke centre follows a corner
        ' concentric with the base corner.
        Dim rIdleRadius As Single = CornerRadii.ResolveInsetRadiusPx(r, ringPathInsetPx)

        If IsPathOnlyShape(shape) Then
            Using idlePath As SKPath = BuildOpenShapeRingPath(rIdle, rIdleRadius, shape)
                _pathRing.Shader = Nothing
                _pathRing.Style = SKPaintStyle.Stroke
                _pathRing.StrokeWidth = rimStrokePx
                ' Open shapes use the path paint and closed shapes use the round-rect paint,
                ' matching the split in DrawOverlay. The rim always blends with SrcOver.
                _pathRing.Color = ColorMath.WithAlpha(rimColor, rimAlpha)
                _pathRing.BlendMode = SKBlendMode.SrcOver
                canvas.DrawPath(idlePath, _pathRing)
            End Using
        Else
            _ring.Shader = Nothing
            _ring.Style = SKPaintStyle.Stroke
            _ring.StrokeWidth = rimStrokePx
            _ring.Color = ColorMath.WithAlpha(rimColor, rimAlpha)
            _ring.BlendMode = SKBlendMode.SrcOver

            Using rrIdleLocal As SKRoundRect = BuildOverlayRoundRect(rIdle, rIdleRadius, shape)
                canvas.DrawRoundRect(rrIdleLocal, _ring)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Draws the interaction ring on the supplied round-rect outlines.
    ''' Controls build the widest and inset round-rect pair and own radius policy.
    ''' </summary>
    Friend Shared Sub DrawOverlayRoundRects(canvas As SKCanvas,
                                            rrFill As SKRoundRect,
                                            rrRing As SKRoundRect,
                                            spec As DRAVOLIOVisualInteractionOverlaySpec,
                                            ringStrokePx As Single)

        ' Geometry and radii come entirely from the caller; this method only validates the stroke
        ' and paints. An empty Rect on either round rect skips that part.
        If canvas Is Nothing Then Exit Sub
        If Not spec.FillEnabled AndAlso Not spec.RingEnabled Then Exit Sub

        If spec.FillEnabled Then
            If Not rrFill.Rect.IsEmpty Then
                _fill.Shader = Nothing
                _fill.BlendMode = spec.FillBlendMode
                _fill.Style = SKPaintStyle.Fill
                _fill.Color = spec.Fill
                canvas.DrawRoundRect(rrFill, _fill)
            End If
        End If


        If spec.RingEnabled Then
            If Not rrRing.Rect.IsEmpty Then
                Dim strokePx As Single = ringStrokePx

                If Single.IsNaN(strokePx) OrElse
               Single.IsInfinity(strokePx) OrElse
               strokePx <= 0.0F Then
                    ' An invalid stroke throws only when a ring would actually be drawn; a
                    ' disabled ring or an empty ring rect never checks it.
                    Throw New InvalidOperationException("Round-rect ring stroke must be a valid positive value.")
                End If

                strokePx = Math.Max(1.0F, strokePx)

                _ring.Shader = Nothing
                _ring.BlendMode = SKBlendMode.SrcOver
                _ring.Style = SKPaintStyle.Stroke
                ' Join and cap are set again here even though the paint was created with them, so
                ' the round ends hold on every ring drawn through this method.
                _ring.StrokeJoin = SKStrokeJoin.Round
                _ring.StrokeCap = SKStrokeCap.Round
                _ring.StrokeWidth = strokePx
                _ring.Color = spec.Ring
                canvas.DrawRoundRect(rrRing, _ring)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Apply segment geometry patch [0-7]. Each cell becomes Closed, SegmentLeft, SegmentMiddle, or SegmentRight.
    ''' Outer/ring geometry targets remain tokenized; customization changes closure shape only.
    ''' </summary>
    Friend Shared Sub DrawSegmentOverlay(canvas As SKCanvas,
                                         baseRectPx As SKRect,
                                         baseRadiusPx As Single,
                                         m As Metrics,
                                         spec As DRAVOLIOVisualInteractionOverlaySpec,
                                         segmentIndex As Integer,
                                         segmentCount As Integer)

        ' Returns without drawing when the canvas is missing, when nothing is enabled, when the
        ' rectangle is 1 px or narrower, or when there are no segments.
        If canvas Is Nothing Then Exit Sub
        If Not spec.FillEnabled AndAlso Not spec.RingEnabled Then Exit Sub
        If baseRectPx.Width <= 1.0F OrElse baseRectPx.Height <= 1.0F Then Exit Sub
        If segmentCount <= 0 Then Exit Sub

        Dim shape As DRAVOLIOVisualInteractionOverlayShape
        ' Shape is chosen by position. Example: with 3 segments, index 0 becomes SegmentLeft, 1
        ' SegmentMiddle and 2 SegmentRight; a single segment is Closed. Any index that is neither
        ' first nor last, including one outside 0..count-1, becomes SegmentMiddle.
        If segmentCount = 1 Then
            shape = DRAVOLIOVisualInteractionOverlayShape.Closed
        ElseIf segmentIndex = 0 Then
            shape = DRAVOLIOVisualInteractionOverlayShape.SegmentLeft
        ElseIf segmentIndex = segmentCount - 1 Then
            shape = DRAVOLIOVisualInteractionOverlayShape.SegmentRight
        Else
            shape = DRAVOLIOVisualInteractionOverlayShape.SegmentMiddle
        End If

        Dim patchedSpec As DRAVOLIOVisualInteractionOverlaySpec = spec
        ' Only the shape is changed; the colours, enable flags and blend mode from the incoming
        ' spec reach DrawOverlayRoundRects unchanged.
        patchedSpec.Shape = shape

        ' The placeholder round rect has an empty Rect, so DrawOverlayRoundRects skips the fill if
        ' it is disabled or too small. The placeholder is disposed before it is replaced, so no
        ' round rect is left undisposed.
        Dim rrFill As New SKRoundRect()
        If patchedSpec.FillEnabled Then
            ' The caller supplies the metrics, so they are not recomputed here; they must come
            ' from GetMetrics for the same dpi. Extra fill and ring insets from the spec are not
            ' applied on this path.
            Dim fillRectPx As SKRect = FillRect(baseRectPx, m)
            If PixelSnap.HasArea(fillRectPx, 1.0F) Then
                Dim fillRadiusPx As Single = CornerRadii.ResolveInsetRadiusPx(baseRadiusPx, m.FillInsetPx)
                rrFill.Dispose()
                rrFill = DRAVOLIOSurfaceInteractionRing.BuildOverlayRoundRect(fillRectPx, fillRadiusPx, shape)
            End If
        End If

        ' Same placeholder pattern as the fill: the ring stays empty unless it is enabled and its
        ' inset rectangle still has area.
        Dim rrRing As New SKRoundRect()
        If patchedSpec.RingEnabled Then
            Dim ringRectPx As SKRect = RingRect(baseRectPx, m)
            If PixelSnap.HasArea(ringRectPx, 1.0F) Then
                Dim ringRadiusPx As Single = CornerRadii.ResolveInsetRadiusPx(baseRadiusPx, m.RingPathInsetPx)
                rrRing.Dispose()
                rrRing = DRAVOLIOSurfaceInteractionRing.BuildOverlayRoundRect(ringRectPx, ringRadiusPx, shape)
            End If
        End If

        ' Both round rects are disposed in Finally, so they are released even if
        ' DrawOverlayRoundRects throws on an invalid stroke width.
        Try
            DrawOverlayRoundRects(canvas, rrFill, rrRing, patchedSpec, m.RingStrokePx)
        Finally
            rrFill.Dispose()
            rrRing.Dispose()
        End Try
    End Sub

End Class

End Namespace
