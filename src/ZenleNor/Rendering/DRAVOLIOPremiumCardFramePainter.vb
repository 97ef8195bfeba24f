' Draws the border of a card frame in one of two ways, chosen by visual style. The Secondary style
' resolves a frame-border spec at strength Level6, scales it by dpi and hands drawing to a
' DRAVOLIOSurfaceFrameBorderPainter. Every other style resolves a card palette and draws two
' round-rect strokes itself: an outer tinted line, and an inner line with a top-to-bottom
' gradient, both with strengths from the card acrylic intensity profile. The two paints and the
' border painter are created once per instance and reused on each Draw, so their settings are
' rewritten on every call; Dispose releases them.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports ZenleNor.General
Imports ZenleNor.Values.DRAVOLIOTypography

Namespace ZenleNor.Rendering

''' <summary>
''' Օղակաձև կարտի միջուկի շրջանակը։
''' Default ոճի դեպքում այն սահմանափակվում է սահմանի կառուցվածքային շերտերի փոխարինման
''' միջոցով՝ առանց կեղծ ներքին svար ստեղծելու։ Secondary ոճն այս painter-ի կողմից չի
''' նկարագրվում. այն ուղղակիորեն է հասնում DRAVOLIOSurfaceFrameBorderPainter.
''' </summary>
Friend NotInheritable Class DRAVOLIOPremiumCardFramePainter
    Implements IDisposable

    ''' <summary>
    ''' Once set, Draw returns without drawing, and Dispose runs its cleanup only once.
    ''' </summary>
    Private _disposed As Boolean
    ''' <summary>
    ''' These paints are reused across calls, so every property a stroke needs is set again before
    ''' each draw instead of relying on the constructor values.
    ''' </summary>
    Private ReadOnly _strokeOuter As SKPaint
    Private ReadOnly _strokeInner As SKPaint
    Private ReadOnly _frameBorder As DRAVOLIOSurfaceFrameBorderPainter

    Public Sub New()
        _strokeOuter = New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke
        }
        _strokeInner = New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke
        }
        _frameBorder = New DRAVOLIOSurfaceFrameBorderPainter()
    End Sub

    Friend Sub Draw(canvas As SKCanvas,
                    ctx As JalriRexContext,
                    baseRect As SKRect,
                    radius As Single,
                    dpi As Single,
                    visualStyle As DRAVOLIOCardVisualStyle)

        If _disposed OrElse canvas Is Nothing Then Return
        ' A base rectangle of one pixel or less on either side draws nothing.
        If baseRect.Width <= 1F OrElse baseRect.Height <= 1F Then Return

        dpi = PixelSnap.SafeDpi(dpi)
        radius = PixelSnap.SafeRadius(radius)

        ' Secondary returns right after the delegated border, so it never uses the palette or the
        ' intensity profile.
        If visualStyle = DRAVOLIOCardVisualStyle.Secondary Then

            ' Secondary-ն օգտագործում է կանոնական DRAVOLIOSurfaceFrameBorderPainter կառուցվածքը.
            ' այն չի կարող պահպանել կարտի առանցքի նշագծաինդեքսը, սակայն կանոնական աեզը և
            ' հերթականությունը սահմանափակում են ինժեներային արտանկարի վարքը։
            Dim frameSpec As DRAVOLIOSurfaceFrameBorderSpec =
                DRAVOLIOCardSecondaryFrameBorderResolver.Resolve(
                    ctx,
                    DRAVOLIOSurfaceFrameStrength.Level6)

            frameSpec = DRAVOLIOSurfaceFramePainter.ScaleBorderSpec(frameSpec, dpi)
            _frameBorder.Draw(canvas, baseRect, radius, dpi, frameSpec)
            Return

        End If

        Dim pal As DRAVOLIOCardSurfaceVisualPalette =
            DRAVOLIOCardSurfaceVisualPaletteResolver.Resolve(ctx, visualStyle)

        DrawDefaultBorderHierarchy(canvas, baseRect, radius, dpi, pal)
    End Sub

    ''' <summary>
    ''' Կանոնական default սահմանի կառուցվածքը՝ արտաքին գունային շերտ և ներքին
    ''' բարձրացված գույք։
    ''' Կանոնական աեզը կախված չէ սահմանի strengтheն, սակայն intensity profile-ը կարող է
    ''' կարգավորել ինժեներային տեսությունը՝ առանց բազային առանցքի փոփոխման։
    ''' </summary>
    Private Sub DrawDefaultBorderHierarchy(
        canvas As SKCanvas,
        baseRect As SKRect,
        radius As Single,
        dpi As Single,
        pal As DRAVOLIOCardSurfaceVisualPalette)

        If canvas Is Nothing Then Return
        If baseRect.Width <= 1F OrElse baseRect.Height <= 1F Then Return

        ' The card-family profile supplies the outer and inner border strengths that scale the
        ' alphas below.
        Dim profile As DRAVOLIOVisualEffectIntensityProfiles.AcrylicSurfaceIntensityProfile =
            DRAVOLIOVisualEffectIntensityProfiles.ResolveAcrylic(CommonEnums.SurfaceFamily.Card)

        ' 1. Արտաքին սահման. գորիզոնական աեզի ծայրից գունային միջանցք
        Dim outer As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo =
            DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(
                baseRect,
                radius,
                dpi,
                0.0F,
                Math.Max(1.05F * dpi, 1.0F))

        If outer.HasValue Then

            Dim outerStrength As Single =
                Math.Max(0.0F, Math.Min(1.0F, profile.OuterBorderStrength))

            ' The outer border color is mixed with the palette's cold tint at a factor of 0.16.
            Dim outerTint As SKColor =
                ColorMath.Mix(pal.BorderOuter, pal.ColdTint, 0.16F)

            ' With the strength clamped to 0..1, the alpha runs from 22 to 48; a strength of 0.5
            ' gives 22 + 13 = 35.
            Dim outerStrengthAlpha As Integer =
                CInt(22.0F + (outerStrength * 26.0F))

            If outerStrengthAlpha < 0 Then outerStrengthAlpha = 0
            If outerStrengthAlpha > 255 Then outerStrengthAlpha = 255

            With _strokeOuter
                .IsAntialias = True
                .IsDither = False
                .Style = SKPaintStyle.Stroke
                .StrokeJoin = SKStrokeJoin.Round
                .StrokeCap = SKStrokeCap.Round
                .StrokeWidth = outer.StrokeWidth
                .Color = ColorMath.WithAlpha(outerTint, CByte(outerStrengthAlpha))
            End With

            canvas.DrawRoundRect(outer.Rect, outer.Radius, outer.Radius, _strokeOuter)

        End If

        ' 2. Ներքին շրջանակ. ցայտուն գծի կառուցվածք՝ շրջանակի վերևի որոշված
        '    գույքի նկարչությամբ՝ առանց ներքևի բարձր կողմի գծանշումի
        Dim inner As DRAVOLIOVisualPrimitivesPainter.StrokeRoundRectInfo =
            DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(
                baseRect,
                radius,
                dpi,
                1.0F * dpi,
                Math.Max(0.8F, 0.72F * dpi))

        If inner.HasValue Then

            Dim innerSheen As SKColor =
                ColorMath.Mix(pal.SurfaceTop, pal.Sheen, 0.24F)

            Dim innerShadow As SKColor =
                ColorMath.Mix(pal.SurfaceMid, pal.BorderInner, 0.18F)

            ' The inner strength is not clamped here. A strength of 0.5 gives a boost of 1.0, so
            ' the sheen alpha is 28 and the shadow alpha 10; the byte conversions below still
            ' clamp to 0..255.
            Dim innerStrengthBoost As Single =
                0.72F + (profile.InnerBorderStrength * 0.56F)

            Dim sheenAlphaF As Single = 28.0F * innerStrengthBoost
            Dim shadowAlphaF As Single = 10.0F * innerStrengthBoost

            Dim sheenAlpha As Byte =
                CByte(Math.Max(0, Math.Min(255, CInt(sheenAlphaF))))

            Dim shadowAlpha As Byte =
                CByte(Math.Max(0, Math.Min(255, CInt(shadowAlphaF))))

            ' The gradient runs down the stroke: sheen color at the top, shadow color at 38
            ' percent of the height, fully transparent at the bottom, so the lower part of the
            ' inner line fades out.
            Using shader As SKShader =
                    SKShader.CreateLinearGradient(
                        New SKPoint(inner.Rect.Left, inner.Rect.Top),
                        New SKPoint(inner.Rect.Left, inner.Rect.Bottom),
                        New SKColor() {
                            ColorMath.WithAlpha(innerSheen, sheenAlpha),
                            ColorMath.WithAlpha(innerShadow, shadowAlpha),
                            SKColors.Transparent
                        },
                        New Single() {0.0F, 0.38F, 1.0F},
                        SKShaderTileMode.Clamp)

                With _strokeInner
                    .IsAntialias = True
                    .IsDither = False
                    .Style = SKPaintStyle.Stroke
                    .StrokeJoin = SKStrokeJoin.Round
                    .StrokeCap = SKStrokeCap.Round
                    .StrokeWidth = inner.StrokeWidth
                    .Shader = shader
                End With

                canvas.DrawRoundRect(inner.Rect, inner.Radius, inner.Radius, _strokeInner)
                ' The shader is detached before the Using block disposes it, so the reused paint
                ' never holds a disposed shader on the next call.
                _strokeInner.Shader = Nothing

            End Using

        End If

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        SafeDispose(_strokeOuter)
        SafeDispose(_strokeInner)

        ' A failure while disposing the paints or the border painter is passed to
        ' DRAVOLIOExceptionSilencer instead of propagating, so one failure does not stop the rest
        ' of the cleanup.
        Try
            _frameBorder.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                ex,
                Nothing)
        End Try

    End Sub

    Private Shared Sub SafeDispose(p As SKPaint)
        If p IsNot Nothing Then
            Try
                p.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                    ex,
                    Nothing)
            End Try
        End If
    End Sub

End Class

End Namespace
