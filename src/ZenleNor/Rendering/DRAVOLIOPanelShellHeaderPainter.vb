' Paints the header strip of a panel shell onto a Skia canvas from a shell result whose layout is
' already done. Draw checks its inputs, opens a render scope for the component contract, and asks
' DRAVOLIOSurfaceHeaderChromePlanner for a chrome plan that holds the colors, which it then hands
' to each private step. The steps run in a fixed back-to-front order: background, accents, icon,
' title and subtitle, close button, then separator, so each later layer paints over the earlier
' ones. Optional parts are drawn only when the header spec asks for them and the matching
' rectangle in the result is not empty.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Theming
Imports ZenleNor.Icons
Imports ZenleNor.Values
Imports ZenleNor.General

Imports ZenleNor.Values.DRAVOLIOTypography

Namespace ZenleNor.Rendering

Friend NotInheritable Class DRAVOLIOPanelShellHeaderPainter

    ''' <summary>
    ''' Private constructor, because the class exposes only shared methods.
    ''' </summary>
    Private Sub New()
    End Sub


    Friend Shared Sub Draw(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            dpi As Single,
            style As DRAVOLIOPanelShellResolvedStyle,
            spec As DRAVOLIOPanelShellSpec,
            result As DRAVOLIOPanelShellResult,
            contract As DRAVOLIOResolvedComponentContract)

        ' Missing drawing inputs make the call return without drawing, and so does an empty header
        ' rectangle below.
        If canvas Is Nothing OrElse
        ctx Is Nothing OrElse
        style Is Nothing OrElse style.SurfaceTheme Is Nothing OrElse
        spec Is Nothing OrElse
        spec.Header Is Nothing OrElse
        result Is Nothing Then

            Return
        End If

        If result.HeaderRectPx.IsEmpty Then
            Return
        End If

        ' A missing contract throws, but only after the silent checks above pass, so a call with
        ' an empty header rectangle never reaches this check.
        If contract Is Nothing Then

            Throw New ArgumentNullException(NameOf(contract))
        End If

        ' Registers this painter for the Surface and Text layers and requires at least one of them
        ' before anything is drawn.
        DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOPanelShellContract)(
            NameOf(DRAVOLIOPanelShellHeaderPainter),
            contract,
            DRAVOLIORenderLayer.Surface,
            DRAVOLIORenderLayer.Text).RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Text)

        ' The sanitized dpi is the value passed into the plan and into every step, so all sizes
        ' scale from the same number.
        dpi = PixelSnap.SafeDpi(dpi)

        ' The plan supplies every color used below (title, subtitle, icon, dividers, glow),
        ' resolved once from the theme, material key, strengths and visual style in the normal
        ' state.
        Dim plan As DRAVOLIOSurfaceHeaderChromePlan =
            DRAVOLIOSurfaceHeaderChromePlanner.Resolve(
                DRAVOLIOSurfaceMaterialComponentGateway.CreatePanelShellHeaderChromeContext(
                    ctx,
                    style.SurfaceTheme,
                    style.ResolvedMaterialKey,
                    result.HeaderRectPx,
                    result.BaseRectPx,
                    result.RadiusPx,
                    style.BorderStrengthLevel,
                    style.SurfaceStrengthLevel,
                    dpi,
                    style.VisualStyle,
                    DRAVOLIOSurfaceVisualState.Normal))


        ' The background must come first and the separator last; in any other order, later fills
        ' would cover the accents or the dividing line.
        DrawBackground(canvas, plan, spec, result)
        DrawHeaderAccents(canvas, dpi, plan, spec, result)

        If spec.Header.ShowIcon Then
            DrawIcon(canvas, dpi, plan, spec, result)
        End If

        DrawText(canvas, ctx, dpi, plan, spec, result)

        If spec.Header.ShowCloseButton Then
            DrawCloseButton(canvas, ctx, dpi, plan, spec, result, contract)
        End If

        If spec.Header.DrawSeparator Then
            DrawSeparator(canvas, dpi, plan, result)
        End If

    End Sub

    Private Shared Sub DrawBackground(
        canvas As SKCanvas,
        plan As DRAVOLIOSurfaceHeaderChromePlan,
        spec As DRAVOLIOPanelShellSpec,
        result As DRAVOLIOPanelShellResult)

        DRAVOLIOSurfaceHeaderChromePainter.DrawBackground(
            canvas,
            result.HeaderRectPx,
            result.BaseRectPx,
            result.RadiusPx,
            plan,
            spec.Header.DrawGloss)
    End Sub

    Private Shared Sub DrawSeparator(
        canvas As SKCanvas,
        dpi As Single,
        plan As DRAVOLIOSurfaceHeaderChromePlan,
        result As DRAVOLIOPanelShellResult)

        DRAVOLIOSurfaceHeaderChromePainter.DrawSeparator(
            canvas,
            result.HeaderRectPx,
            result.BaseRectPx,
            result.RadiusPx,
            dpi,
            plan)
    End Sub


    Private Shared Sub DrawHeaderAccents(
            canvas As SKCanvas,
            dpi As Single,
            plan As DRAVOLIOSurfaceHeaderChromePlan,
            spec As DRAVOLIOPanelShellSpec,
            result As DRAVOLIOPanelShellResult)

        If canvas Is Nothing OrElse
       spec Is Nothing OrElse
       result Is Nothing OrElse
       spec.Header Is Nothing Then
            Return
        End If

        If result.HeaderRectPx.IsEmpty Then
            Return
        End If

        ' Returns before pushing a clip when none of the three accents is requested.
        If Not spec.Header.DrawCrown AndAlso
           Not spec.Header.DrawSeam AndAlso
           Not spec.Header.DrawInnerRim Then
            Return
        End If

        dpi = PixelSnap.SafeDpi(dpi)

        Dim borderBounds As SKRect = result.HeaderRectPx
        Dim headerBaseRect As SKRect = result.BaseRectPx
        Dim headerRadius As Single =
        Math.Max(0.0F, result.RadiusPx)

        ' All three accents are clipped to the rounded base rectangle, so strokes near the corners
        ' stay inside the panel outline.
        DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(
            canvas,
            headerBaseRect,
            headerRadius,
            Sub()

                If spec.Header.DrawCrown Then

                    ' A plan color with zero alpha turns its accent off entirely; any other alpha
                    ' is clamped into a fixed band below.
                    If plan.DividerLight.Alpha > 0 Then
                        ' The crown line sits max(0.75, 0.65·dpi) below the header top, passed to
                        ' PixelSnap.Snap with a 0.5 step; at dpi 1 the offset is 0.75.
                        Dim topLineY As Single = PixelSnap.Snap(
                            borderBounds.Top +
                            Math.Max(0.75F, dpi * 0.65F),
                            0.5F)
                        ' Side inset is max(4·dpi, min(0.42·radius, 0.18·width)); with dpi 1,
                        ' radius 12 and width 300 that is max(4, 5.04) = 5.04.
                        Dim inset As Single = Math.Max(
                            4.0F * dpi,
                            Math.Min(headerRadius * 0.42F,
                                      borderBounds.Width * 0.18F))

                        Using paint As New SKPaint() With {
                            .IsAntialias = True,
                            .IsDither = True,
                            .Style = SKPaintStyle.Stroke,
                            .StrokeWidth = Math.Max(0.75F, dpi * 0.75F),
                            .StrokeCap = SKStrokeCap.Round
                        }
                            ' The alpha is forced into the range 18..86, so a divider alpha of 200
                            ' draws at 86 and an alpha of 10 draws at 18.
                            paint.Color = ColorMath.WithAlpha(
                            plan.DividerLight,
                            CByte(Math.Min(86,
                                  Math.Max(18,
                                           CInt(plan.DividerLight.Alpha)))))

                            canvas.DrawLine(
                            borderBounds.Left + inset,
                            topLineY,
                            borderBounds.Right - inset,
                            topLineY,
                            paint)
                        End Using
                    End If

                End If

                If spec.Header.DrawSeam Then

                    If plan.DividerDark.Alpha > 0 Then

                        ' The seam sits max(1.25, 1.1·dpi) above the header bottom and spans the
                        ' full width with square caps, unlike the inset, round-capped crown.
                        Dim seamY As Single = PixelSnap.Snap(
                        borderBounds.Bottom -
                        Math.Max(1.25F, dpi * 1.1F),
                        0.5F)

                        Using paint As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(0.65F, dpi * 0.65F),
                        .StrokeCap = SKStrokeCap.Square
                    }

                            ' The seam alpha is held in the range 16..64.
                            paint.Color = ColorMath.WithAlpha(
                            plan.DividerDark,
                            CByte(Math.Min(64,
                                  Math.Max(16,
                                           CInt(plan.DividerDark.Alpha)))))

                            canvas.DrawLine(
                            borderBounds.Left,
                            seamY,
                            borderBounds.Right,
                            seamY,
                            paint)

                        End Using

                    End If

                End If

                If spec.Header.DrawInnerRim Then

                    If plan.Glow.Alpha > 0 Then

                        ' The rim rectangle is inset by max(0.75, 0.75·dpi) on every side, and its
                        ' corner radius shrinks by the same amount, never below zero, so it
                        ' follows the outer curve.
                        Dim innerRect As SKRect = borderBounds
                        Dim inset As Single =
                        Math.Max(0.75F, dpi * 0.75F)

                        innerRect.Inflate(-inset, -inset)

                        ' The rim is skipped when the inset leaves no area, as on a header only a
                        ' pixel or two tall.
                        If PixelSnap.HasArea(innerRect) Then

                            Using paint As New SKPaint() With {
                            .IsAntialias = True,
                            .IsDither = True,
                            .Style = SKPaintStyle.Stroke,
                            .StrokeWidth = Math.Max(0.55F, dpi * 0.55F),
                            .StrokeJoin = SKStrokeJoin.Round
                        }

                                ' The glow alpha is held in the range 12..48.
                                paint.Color = ColorMath.WithAlpha(
                                plan.Glow,
                                CByte(Math.Min(48,
                                      Math.Max(12,
                                               CInt(plan.Glow.Alpha)))))

                                canvas.DrawRoundRect(
                                DRAVOLIOSurfaceMaterialPaintUtils.RoundRect(
                                    innerRect,
                                    Math.Max(
                                        0.0F,
                                        headerRadius - inset)),
                                paint)

                            End Using

                        End If

                    End If

                End If

            End Sub)


    End Sub


    Private Shared Sub DrawIcon(
        canvas As SKCanvas,
        dpi As Single,
        plan As DRAVOLIOSurfaceHeaderChromePlan,
        spec As DRAVOLIOPanelShellSpec,
        result As DRAVOLIOPanelShellResult)

        ' Without an icon rectangle from layout, nothing is drawn even when ShowIcon is set.
        If result.HeaderIconRectPx.IsEmpty Then
            Return
        End If

        ' An explicit override in the header spec wins over the plan's icon color.
        Dim iconColor As SKColor =
            If(spec.Header.IconColorOverride.HasValue, spec.Header.IconColorOverride.Value, plan.TextIcon)

        DRAVOLIOIconPainter.Draw(
            canvas,
            PixelSnap.SnapRectHalf(result.HeaderIconRectPx),
            dpi,
            spec.Header.IconKind,
            iconColor,
            spec.Header.IconStyle)
    End Sub

    Private Shared Sub DrawText(
        canvas As SKCanvas,
        ctx As JalriRexContext,
        dpi As Single,
        plan As DRAVOLIOSurfaceHeaderChromePlan,
        spec As DRAVOLIOPanelShellSpec,
        result As DRAVOLIOPanelShellResult)

        ' The subtitle is only reached after the title, so a header with a blank title shows no
        ' subtitle even when one is set.
        If ctx.Typography Is Nothing OrElse String.IsNullOrWhiteSpace(spec.Header.Title) Then
            Return
        End If

        If result.HeaderTitleRectPx.IsEmpty Then
            Return
        End If

        TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                    ctx.Typography,
                                                    spec.Header.Title,
                                                    result.HeaderTitleRectPx,
                                                    dpi,
                                                    DRAVOLIOTextStyle.Title,
                                                    plan.TextTitle)

        If String.IsNullOrWhiteSpace(spec.Header.Subtitle) OrElse result.HeaderSubtitleRectPx.IsEmpty Then
            Return
        End If

        TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                            ctx.Typography,
                                                            spec.Header.Subtitle,
                                                            result.HeaderSubtitleRectPx,
                                                            dpi,
                                                            DRAVOLIOTextStyle.Small,
                                                            plan.TextSubtitle)
    End Sub

    Private Shared Sub DrawCloseButton(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            dpi As Single,
            plan As DRAVOLIOSurfaceHeaderChromePlan,
            spec As DRAVOLIOPanelShellSpec,
            result As DRAVOLIOPanelShellResult,
            contract As DRAVOLIOResolvedComponentContract)

        If canvas Is Nothing OrElse ctx Is Nothing OrElse spec Is Nothing OrElse result Is Nothing Then Return

        ' The rectangle is snapped before the emptiness check, so the overlay and the glyph share
        ' the same snapped bounds.
        Dim closeRect As SKRect = PixelSnap.SnapRectHalf(result.HeaderCloseRectPx)
        If closeRect.IsEmpty Then Return

        ' Pressed takes priority over hover; when neither is set the state is Enabled and no
        ' overlay is drawn.
        Dim state As MelneZaState =
            ResolveCloseButtonMelneZaState(spec.Header.ClosePressed, spec.Header.CloseHover)

        ' Hover and pressed feedback needs a theme; without ctx.Theme the cross is still drawn,
        ' but with no overlay.
        If state <> MelneZaState.Enabled AndAlso ctx.Theme IsNot Nothing Then

            Dim overlay As DRAVOLIOVisualInteractionOverlaySpec = MelneZaResolver.Build(contract, state, ctx.Theme)

            ' The overlay is skipped when the resolver turns off both its fill and its ring.
            If overlay.FillEnabled OrElse overlay.RingEnabled Then

                DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas,
                                                       closeRect,
                                                       contract,
                                                       overlay,
                                                       dpi)

            End If
        End If


        ' The stroke width is max(1.4, 1.6·dpi), in the title color at alpha 210, so the cross is
        ' partly transparent.
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.4F, 1.6F * dpi),
            .StrokeCap = SKStrokeCap.Round,
            .Color = ColorMath.WithAlpha(plan.TextTitle, 210.0F)
        }
            ' The cross is inset by max(6·dpi, 0.32·width): a 28-pixel button at dpi 1 gets 8.96
            ' on each side, leaving an X about 10 pixels across.
            Dim inset As Single = Math.Max(6.0F * dpi, closeRect.Width * 0.32F)
            canvas.DrawLine(closeRect.Left + inset, closeRect.Top + inset,
                          closeRect.Right - inset, closeRect.Bottom - inset, paint)
            canvas.DrawLine(closeRect.Right - inset, closeRect.Top + inset,
                          closeRect.Left + inset, closeRect.Bottom - inset, paint)
        End Using
    End Sub

    Private Shared Function ResolveCloseButtonMelneZaState(
            isPressed As Boolean,
            isHover As Boolean) As MelneZaState
        If isPressed Then Return MelneZaState.Pressed
        If isHover Then Return MelneZaState.Hovered
        Return MelneZaState.Enabled
    End Function


End Class

End Namespace
