' Paints the header band of a panel shell onto a Skia canvas from an already computed layout
' result. The parts are a vertical gradient fill with optional gloss, an optional icon, title and
' subtitle text, an optional close button with a hover or pressed overlay, and an optional bottom
' separator. Draw is the only entry point: it checks its inputs, opens a render scope for the
' component contract, normalises dpi, and then calls the private painters in a fixed order so that
' later layers sit on top of earlier ones. Colours come from the shell theme unless the resolved
' style carries a material other than "theme.frame", in which case the fill and separator colours
' come from that material's palette. All positions come from the result rectangles.
Option Strict On
Option Explicit On


Imports JalriRex.Icons
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Values

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Holds only shared members; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellHeaderPainter

        Private Sub New()
        End Sub

        Public Shared Sub Draw(
            canvas As SkiaSharp.SKCanvas,
            ctx As ThemeContext,
            dpi As Single,
            style As DRAVOLIOPanelShellResolvedStyle,
            spec As DRAVOLIOPanelShellSpec,
            result As DRAVOLIOPanelShellResult,
            contract As Architecture.DRAVOLIOResolvedComponentContract
        )
            ' Missing drawing inputs make the call return silently. A missing contract throws
            ' below, but only once every input checked here is present.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse style Is Nothing OrElse style.ShellTheme Is Nothing OrElse spec Is Nothing OrElse result Is Nothing Then
                Return
            End If

            ' An empty header rect in the result means there is no header; the spec's IsEnabled is
            ' not consulted here.
            If spec.Header Is Nothing OrElse result.HeaderRectPx.IsEmpty Then
                Return
            End If

            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            ' The scope is created before any drawing, so it runs even when every optional header
            ' part is switched off.
            Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOPanelShellContract)(
                "DRAVOLIOPanelShellHeaderPainter",
                contract,
                {Architecture.DRAVOLIORenderLayer.Surface, Architecture.DRAVOLIORenderLayer.Text}
            ).RequireAnyLayer(
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Text
            )

            ' Every helper below receives this normalised dpi instead of the caller's value.
            dpi = PixelSnap.SafeDpi(dpi)

            ' Drawing order matters. The background (with its gloss) comes first, then the icon
            ' and text over it, then the close button, and the separator last so that nothing
            ' covers it.
            DrawBackground(canvas, ctx, dpi, style, spec, result)

            If spec.Header.ShowIcon Then
                DrawIcon(canvas, dpi, style.ShellTheme, spec, result)
            End If

            DrawText(canvas, ctx, dpi, style.ShellTheme, spec, result)

            If spec.Header.ShowCloseButton Then
                DrawCloseButton(canvas, ctx, dpi, style.ShellTheme, spec, result, contract)
            End If

            If spec.Header.DrawSeparator Then
                DrawSeparator(canvas, dpi, style, spec, result)
            End If
        End Sub

        Private Shared Sub DrawBackground(
        canvas As SkiaSharp.SKCanvas,
        ctx As ThemeContext,
        dpi As Single,
        style As DRAVOLIOPanelShellResolvedStyle,
        spec As DRAVOLIOPanelShellSpec,
        result As DRAVOLIOPanelShellResult
    )
            Dim rect = result.HeaderRectPx
            Dim theme = style.ShellTheme

            Dim topTone As SkiaSharp.SKColor = theme.Header.FillTop
            Dim midTone As SkiaSharp.SKColor = theme.Header.FillMid
            Dim bottomTone As SkiaSharp.SKColor = theme.Header.FillBottom
            Dim sheenTone As SkiaSharp.SKColor = theme.Header.Sheen

            ' Any material except the id "theme.frame" (compared case-insensitively) replaces the
            ' theme's header tones with tones derived from the material palette.
            If style.Material IsNot Nothing AndAlso
                Not String.Equals(style.Material.Id, "theme.frame", StringComparison.OrdinalIgnoreCase) Then
                Dim materialCtx As New PanelShellMaterialContext(
                ctx,
                style.ShellTheme,
                spec.Density,
                style.BorderStrengthLevel,
                style.SurfaceStrengthLevel,
                dpi
            )

                Dim palette = PanelShellMaterialThemeResolver.Resolve(style.Material.Id, materialCtx)

                ' The top tone is mixed toward white by 0.16, the mid tone toward the palette
                ' accent by 0.045 and the bottom tone toward black by 0.035, each with the palette
                ' colour's own alpha. The palette glow replaces the sheen.
                topTone = PanelShellMaterialPaintUtils.Mix(palette.Top, SkiaSharp.SKColors.White, 0.16F, palette.Top.Alpha)
                midTone = PanelShellMaterialPaintUtils.Mix(palette.Mid, palette.Accent, 0.045F, palette.Mid.Alpha)
                bottomTone = PanelShellMaterialPaintUtils.Mix(palette.Bottom, SkiaSharp.SKColors.Black, 0.035F, palette.Bottom.Alpha)
                sheenTone = palette.Glow
            End If

            ' The gradient runs straight down the header: the top tone at the top edge, the mid
            ' tone at half height and the bottom tone at the bottom edge, clamped beyond those
            ' edges.
            Using shader = SkiaSharp.SKShader.CreateLinearGradient(
            New SkiaSharp.SKPoint(rect.Left, rect.Top),
            New SkiaSharp.SKPoint(rect.Left, rect.Bottom),
            New SkiaSharp.SKColor() {
                topTone,
                midTone,
                bottomTone
            },
            New Single() {
                0.0F,
                0.5F,
                1.0F
            },
            SkiaSharp.SKShaderTileMode.Clamp
        )
                Using paint As New SkiaSharp.SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SkiaSharp.SKPaintStyle.Fill,
                .Shader = shader
            }
                    ' Clipping to the whole panel's rounded base rect gives the square header rect
                    ' the panel's rounded corners.
                    SurfacePrimitivesPainter.WithClipRoundRect(
                    canvas,
                    result.BaseRectPx,
                    result.RadiusPx,
                    Sub() canvas.DrawRect(rect, paint)
                )
                End Using
            End Using

            ' The gloss uses sheenTone, so it follows the material palette whenever one applies.
            If spec.Header.DrawGloss Then
                DrawGloss(canvas, sheenTone, result)
            End If
        End Sub

        Private Shared Sub DrawGloss(
        canvas As SkiaSharp.SKCanvas,
        sheenColor As SkiaSharp.SKColor,
        result As DRAVOLIOPanelShellResult
    )
            Dim rect = result.HeaderRectPx
            ' The gloss covers the top 42% of the header and is never less than 1 px high; a 40 px
            ' header gets a 16.8 px band before snapping.
            Dim glossHeight = Math.Max(1.0F, rect.Height * 0.42F)
            Dim glossRect = PixelSnap.SnapRectHalf(
            New SkiaSharp.SKRect(rect.Left, rect.Top, rect.Right, rect.Top + glossHeight)
        )

            ' The middle stop keeps 35% of the sheen alpha, so alpha 200 gives Round(70) = 70, and
            ' the band fades to fully transparent at its bottom.
            Using shader = SkiaSharp.SKShader.CreateLinearGradient(
            New SkiaSharp.SKPoint(glossRect.Left, glossRect.Top),
            New SkiaSharp.SKPoint(glossRect.Left, glossRect.Bottom),
            New SkiaSharp.SKColor() {
                sheenColor,
                sheenColor.WithAlpha(CByte(Math.Max(0, CInt(Math.Round(sheenColor.Alpha * 0.35F))))),
                SkiaSharp.SKColors.Transparent
            },
            New Single() {
                0.0F,
                0.55F,
                1.0F
            },
            SkiaSharp.SKShaderTileMode.Clamp
        )
                ' SoftLight blend mode combines the sheen with the fill already drawn instead of
                ' painting over it.
                Using paint As New SkiaSharp.SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SkiaSharp.SKPaintStyle.Fill,
                .Shader = shader,
                .BlendMode = SkiaSharp.SKBlendMode.SoftLight
            }
                    SurfacePrimitivesPainter.WithClipRoundRect(
                    canvas,
                    result.BaseRectPx,
                    result.RadiusPx,
                    Sub() canvas.DrawRect(glossRect, paint)
                )
                End Using
            End Using
        End Sub

        Private Shared Sub DrawSeparator(
        canvas As SkiaSharp.SKCanvas,
        dpi As Single,
        style As DRAVOLIOPanelShellResolvedStyle,
        spec As DRAVOLIOPanelShellSpec,
        result As DRAVOLIOPanelShellResult
    )
            Dim rect = result.HeaderRectPx
            ' The line sits half a pixel above the header bottom before snapping, so a 1 px stroke
            ' covers the header's last pixel row.
            Dim separatorY = PixelSnap.Snap(rect.Bottom - 0.5F, 0.5F)
            Dim separatorColor As SkiaSharp.SKColor = style.ShellTheme.Header.Separator

            If style.Material IsNot Nothing AndAlso
                Not String.Equals(style.Material.Id, "theme.frame", StringComparison.OrdinalIgnoreCase) Then
                ' This is the same material test as in the background, but the context here is
                ' built without a ThemeContext and only the palette's Line colour is used.
                Dim materialCtx As New PanelShellMaterialContext(
                Nothing,
                style.ShellTheme,
                spec.Density,
                style.BorderStrengthLevel,
                style.SurfaceStrengthLevel,
                dpi
            )

                separatorColor = PanelShellMaterialThemeResolver.Resolve(style.Material.Id, materialCtx).Line
            End If

            ' The stroke width is at least 1 and follows dpi above that.
            Using paint As New SkiaSharp.SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SkiaSharp.SKPaintStyle.Stroke,
            .StrokeWidth = Math.Max(1.0F, dpi),
            .StrokeCap = SkiaSharp.SKStrokeCap.Square,
            .Color = separatorColor
        }
                SurfacePrimitivesPainter.WithClipRoundRect(
                canvas,
                result.BaseRectPx,
                result.RadiusPx,
                Sub() canvas.DrawLine(rect.Left, separatorY, rect.Right, separatorY, paint)
            )
            End Using
        End Sub

        Private Shared Sub DrawIcon(
        canvas As SkiaSharp.SKCanvas,
        dpi As Single,
        theme As IPanelShellTheme,
        spec As DRAVOLIOPanelShellSpec,
        result As DRAVOLIOPanelShellResult
    )
            ' An empty icon rect skips the icon even when ShowIcon is set.
            If result.HeaderIconRectPx.IsEmpty Then
                Return
            End If

            ' A per-header colour override takes precedence over the theme icon colour.
            Dim iconColor As SkiaSharp.SKColor = If(
            spec.Header.IconColorOverride.HasValue,
            spec.Header.IconColorOverride.Value,
            theme.Text.Icon
        )

            DRAVOLIOIconPainter.Draw(
            canvas,
            PixelSnap.SnapRectHalf(result.HeaderIconRectPx),
            dpi,
            spec.Header.IconKind,
            iconColor,
            spec.Header.IconStyle,
            Nothing
        )
        End Sub

        Private Shared Sub DrawText(
        canvas As SkiaSharp.SKCanvas,
        ctx As ThemeContext,
        dpi As Single,
        theme As IPanelShellTheme,
        spec As DRAVOLIOPanelShellSpec,
        result As DRAVOLIOPanelShellResult
    )
            ' Without typography no text is drawn, and the method still returns normally.
            If ctx.Typography Is Nothing Then
                Return
            End If

            If String.IsNullOrWhiteSpace(spec.Header.Title) Then
                Return
            End If

            ' The subtitle is nested under this check, so it is drawn only when the title is
            ' non-blank and has a rect; a header with only a subtitle shows no text.
            If Not result.HeaderTitleRectPx.IsEmpty Then
                ' The title uses the Title text style and the theme title colour, left-aligned.
                ' The subtitle below uses Small and the theme subtitle colour, with the same
                ' remaining arguments.
                TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx.Typography,
                spec.Header.Title,
                result.HeaderTitleRectPx,
                dpi,
                JalriRex.Values.Typography.TextStyle.Title,
                theme.Text.Title,
                TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing
            )

                If Not String.IsNullOrWhiteSpace(spec.Header.Subtitle) AndAlso
                Not result.HeaderSubtitleRectPx.IsEmpty Then
                    TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx.Typography,
                    spec.Header.Subtitle,
                    result.HeaderSubtitleRectPx,
                    dpi,
                    JalriRex.Values.Typography.TextStyle.Small,
                    theme.Text.Subtitle,
                    TypographyTextPrimitives.TextAlign.Left,
                    False,
                    Nothing,
                    0.6F,
                    CByte(18),
                    CByte(0),
                    0.75F,
                    Nothing,
                    Nothing
                )
                End If
            End If
        End Sub

        Private Shared Sub DrawCloseButton(
        canvas As SkiaSharp.SKCanvas,
        ctx As ThemeContext,
        dpi As Single,
        theme As IPanelShellTheme,
        spec As DRAVOLIOPanelShellSpec,
        result As DRAVOLIOPanelShellResult,
        contract As Architecture.DRAVOLIOResolvedComponentContract
    )
            ' These are the same guards as in Draw, so the method also does nothing when called
            ' with missing inputs.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse theme Is Nothing OrElse
                    spec Is Nothing OrElse result Is Nothing Then
                Return
            End If

            Dim closeRect As SkiaSharp.SKRect = PixelSnap.SnapRectHalf(result.HeaderCloseRectPx)
            If closeRect.IsEmpty Then
                Return
            End If

            ' Pressed takes precedence over hover. When neither is set the state is Enabled, and
            ' no overlay is drawn.
            Dim interactionState As Architecture.MelneZaState =
            ResolveCloseButtonMelneZaState(
                spec.Header.ClosePressed,
                spec.Header.CloseHover
            )

            ' The overlay also needs ctx.Theme; without it, hover and pressed look the same as the
            ' resting state.
            If interactionState <> Architecture.MelneZaState.Enabled AndAlso ctx.Theme IsNot Nothing Then
                Dim overlay As InteractionOverlaySpec =
                Architecture.MelneZaResolver.Build(
                    contract,
                    interactionState,
                    ctx.Theme,
                    InteractionIntent.Normal
                )

                ' An overlay with neither fill nor ring enabled is skipped.
                If overlay.FillEnabled OrElse overlay.RingEnabled Then
                    SurfaceRing.DrawOverlay(
                        canvas,
                        closeRect,
                        contract,
                        overlay,
                        dpi,
                        -1.0F,
                        -1.0F,
                        -1.0F,
                        -1.0F
                    )
                End If
            End If

            ' The glyph uses the title colour with its alpha set through ColorMath.WithAlpha. The
            ' stroke is at least 1.4 wide and grows as 1.6 × dpi.
            Using paint = New SkiaSharp.SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SkiaSharp.SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.4F, 1.6F * dpi),
                .StrokeCap = SkiaSharp.SKStrokeCap.Round,
                .Color = ColorMath.WithAlpha(theme.Text.Title, 210.0F)
            }
                ' The inset is the larger of 6 × dpi and 32% of the rect width. For a 24 px rect
                ' at dpi 1 it is 7.68, which leaves an X about 8.6 px across.
                Dim inset = Math.Max(6.0F * dpi, closeRect.Width * 0.32F)
                ' The two diagonals run between opposite corners of the inset box and form the X.
                canvas.DrawLine(closeRect.Left + inset, closeRect.Top + inset, closeRect.Right - inset, closeRect.Bottom - inset, paint)
                canvas.DrawLine(closeRect.Right - inset, closeRect.Top + inset, closeRect.Left + inset, closeRect.Bottom - inset, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Maps the spec's two close flags to one interaction state; when both are true the result
        ''' is Pressed.
        ''' </summary>
        Private Shared Function ResolveCloseButtonMelneZaState(
            isPressed As Boolean,
            isHover As Boolean
        ) As Architecture.MelneZaState
            If isPressed Then
                Return Architecture.MelneZaState.Pressed
            End If

            If isHover Then
                Return Architecture.MelneZaState.Hovered
            End If

            Return Architecture.MelneZaState.Enabled
        End Function

    End Class


End Namespace
