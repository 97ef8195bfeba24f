' Paints one list row in layers: a rounded fill, a thin inner "film" stroke for interactive
' states, a border rim, and then the label text. DrawRow snaps the body rect through SurfaceRing,
' normalizes the state, and builds one InteractionOverlaySpec from the contract and theme. Every
' colour resolver shares that spec. The alpha of its Fill or Ring colour, divided by 255, acts as
' a strength that scales tone mixes and alphas. Instance state is limited to an optional
' Typography, which picks the text path, and a flag that makes DrawRow a no-op after Dispose.
Imports System.Runtime.CompilerServices
Imports SkiaSharp
Imports JalriRex.Values
Imports JalriRex.General
Imports JalriRex.Rendering
Imports JalriRex.Architecture
Imports JalriRex.Theming


Namespace JalriRex.Components.ListPopup



    Friend NotInheritable Class ListRowPainter
        Implements IDisposable

        ''' <summary>
        ''' Only Dispose sets this flag. DrawRow checks it first and returns without drawing.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' When this is Nothing, text is drawn through the ThemeContext in the Body style instead
        ''' of the SelectionText style.
        ''' </summary>
        Private ReadOnly _typography As Typography

        Public Sub New()
            Me.New(Nothing)
        End Sub

        Public Sub New(typography As Typography)
            _typography = typography
        End Sub

        Public Sub DrawRow(canvas As SKCanvas,
                       ctx As ThemeContext,
                       metrics As ListRowLayout.RowMetrics,
                       dpi As Single,
                       text As String,
                       state As MelneZaState,
                       contract As DRAVOLIOResolvedComponentContract)

            ' A disposed painter, a null canvas or a null context skips the row silently. A null
            ' contract throws, the same as in ListRenderEngine.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If Not PixelSnap.HasArea(metrics.BodyRect) Then Return

            dpi = PixelSnap.SafeDpi(dpi)

            Dim theme = ctx.Theme
            If theme Is Nothing Then Return

            Dim listTheme = theme.List
            If listTheme Is Nothing Then Return

            ' The fill, film and rim all use this dpi-snapped rowRect, while the text uses
            ' metrics.TextRect directly.
            Dim ringMetrics = SurfaceRing.GetMetrics(dpi)
            Dim rowRect = SurfaceRing.SnapBaseRect(metrics.BodyRect, ringMetrics)
            If Not PixelSnap.HasArea(rowRect) Then Return

            ' The state is normalized before the spec is built, so the spec and all the resolvers
            ' below see the same state value.
            Dim rowState = MelneZaResolver.NormalizeState(state)
            ' The spec is built once per row and shared by the fill, film, border and text colour
            ' resolvers so that they stay consistent.
            Dim rowSpec = ResolveInteractionSpec(contract, rowState, theme)
            DrawRowBase(canvas,
                        rowRect,
                        metrics.RadiusPx,
                        dpi,
                        theme,
                        listTheme.RowSurface,
                        rowState,
                        rowSpec)
            Dim textColor = ResolveTextColor(listTheme.RowText, theme, rowState, rowSpec)
            ' Both text paths draw left-aligned with the same final flag. Only the text source and
            ' the style differ.
            If _typography IsNot Nothing Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    _typography,
                    If(text, String.Empty),
                    metrics.TextRect,
                    dpi,
                    Typography.TextStyle.SelectionText,
                    textColor,
                    TypographyTextPrimitives.TextAlign.Left,
                    True)
            Else
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    If(text, String.Empty),
                    metrics.TextRect,
                    dpi,
                    Typography.TextStyle.Body,
                    textColor,
                    TypographyTextPrimitives.TextAlign.Left,
                    True)
            End If
        End Sub

        ''' <summary>
        ''' Both checks throw instead of returning. DrawRow has already rejected a null contract and
        ''' a null theme before it calls this.
        ''' </summary>
        Private Shared Function ResolveInteractionSpec(contract As DRAVOLIOResolvedComponentContract,
                                                       state As MelneZaState,
                                                       theme As IAppTheme) As InteractionOverlaySpec
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            If theme Is Nothing Then
                Throw New ArgumentNullException(NameOf(theme))
            End If

            ' Rows always request the Normal interaction intent.
            Return InteractionScenarios.Build(contract, state, theme, InteractionIntent.Normal)
        End Function

        ''' <summary>
        ''' Draws fill, then film, then rim, so each later layer sits on top of the earlier ones.
        ''' </summary>
        Private Shared Sub DrawRowBase(canvas As SKCanvas,
                                       rowRect As SKRect,
                                       radiusPx As Single,
                                       dpi As Single,
                                       appTheme As IAppTheme,
                                       rowSurface As ListRowSurfaceTheme,
                                       rowState As MelneZaState,
                                       interactionSpec As InteractionOverlaySpec)

            If canvas Is Nothing Then Return
            If appTheme Is Nothing Then Return
            If rowSurface Is Nothing Then Return
            If Not PixelSnap.HasArea(rowRect) Then Return

            ' One sanitized radius is shared by the fill, film and rim so that their corners
            ' match.
            Dim radius = PixelSnap.SafeRadius(radiusPx)

            Dim fill = ResolveRowFillColor(rowSurface.Fill, appTheme, rowState, interactionSpec)
            ' A fully transparent resolved fill skips only the fill. The film and rim below are
            ' still drawn.
            If fill.Alpha > 0 Then
                Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = fill,
                .Shader = Nothing,
                .BlendMode = SKBlendMode.SrcOver
            }
                    canvas.DrawRoundRect(rowRect, radius, radius, paint)
                End Using
            End If

            DrawRowInnerFilm(canvas,
                             rowRect,
                             radius,
                             dpi,
                             appTheme,
                             rowState,
                             interactionSpec)

            Dim border = ResolveRowBorderColor(rowSurface.Border, appTheme, rowState, interactionSpec)
            DrawRowRim(canvas,
                       rowRect,
                       radius,
                       dpi,
                       border,
                       rowState,
                       interactionSpec)
        End Sub

        ''' <summary>
        ''' Draws a thin stroke inset inside the row. It is shown only for states other than None
        ''' and Disabled, and only when the spec's fill has strength.
        ''' </summary>
        Private Shared Sub DrawRowInnerFilm(canvas As SKCanvas,
                                            rowRect As SKRect,
                                            radiusPx As Single,
                                            dpi As Single,
                                            appTheme As IAppTheme,
                                            rowState As MelneZaState,
                                            interactionSpec As InteractionOverlaySpec)

            If canvas Is Nothing Then Return
            If appTheme Is Nothing Then Return
            If Not PixelSnap.HasArea(rowRect, 2.0F) Then Return
            If rowState = MelneZaState.Disabled Then Return
            If rowState = MelneZaState.None Then Return

            ' The film is gated by the fill strength, not the ring strength, so a spec with only a
            ' ring draws no film.
            Dim ringStrength = ResolveFillStrength(interactionSpec)
            If ringStrength <= 0.0F Then
                Return
            End If

            ' The inset uses 0.9 dpi-scaled units, with a minimum of 1, while the paint below
            ' strokes at 0.8 units. This keeps the stroke inside the rim drawn later.
            Dim stroke = Math.Max(1.0F, PixelSnap.ToPx(0.9F, dpi))
            Dim strokeRect = PixelSnap.InsetAll(rowRect, stroke)
            If Not PixelSnap.HasArea(strokeRect, 2.0F) Then Return

            Dim strokeRadius = PixelSnap.RadiusMinus(radiusPx, stroke)
            Dim alpha = ResolveRowInteractionFilmAlpha(rowState)
            If alpha <= 0 Then Return

            ' The base alpha for the state is scaled by the fill strength. For example, Selected
            ' gives 96, and a fill alpha of 128 gives a strength of about 0.502, so round(48.19)
            ' is 48.
            alpha = CInt(Math.Round(alpha * ringStrength))
            alpha = Math.Max(0, Math.Min(255, alpha))
            If alpha <= 0 Then Return

            Dim tone As SKColor
            Select Case rowState
                Case MelneZaState.Hovered
                    tone = ColorMath.Mix(appTheme.Brand.BrandPrimarySoft, appTheme.Brand.BrandHighlight, 0.16F)
                Case MelneZaState.Selected
                    tone = ColorMath.Mix(appTheme.Brand.BrandPrimarySoft, appTheme.Brand.BrandHighlight, 0.24F)
                Case MelneZaState.Pressed
                    tone = ColorMath.Mix(appTheme.Brand.BrandPrimarySoft, appTheme.Brand.BrandPrimary, 0.22F)
                ' Any other state that gets this far, such as Focused, uses a neutral surface mix
                ' instead of a brand tone.
                Case Else
                    tone = ColorMath.Mix(appTheme.Surface.SurfaceTop, appTheme.Surface.SurfaceMid, 0.35F)
            End Select

            Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeJoin = SKStrokeJoin.Round,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeWidth = Math.Max(1.0F, PixelSnap.ToPx(0.8F, dpi)),
            .Color = tone.WithAlpha(CByte(alpha)),
            .Shader = Nothing,
            .BlendMode = SKBlendMode.SrcOver
        }
                canvas.DrawRoundRect(strokeRect, strokeRadius, strokeRadius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Strokes the border around the row. For interactive states the border's alpha is scaled
        ''' by the ring strength, while None rows keep the border's own alpha.
        ''' </summary>
        Private Shared Sub DrawRowRim(canvas As SKCanvas,
                                      rowRect As SKRect,
                                      radiusPx As Single,
                                      dpi As Single,
                                      borderColor As SKColor,
                                      rowState As MelneZaState,
                                      interactionSpec As InteractionOverlaySpec)

            If canvas Is Nothing Then Return
            If Not PixelSnap.HasArea(rowRect) Then Return
            If borderColor.Alpha <= 0 Then Return

            Dim ringStrength = ResolveRingStrength(interactionSpec)
            ' An interactive row whose spec has no ring draws no rim at all, but a None row still
            ' gets its plain border.
            If ringStrength <= 0.0F AndAlso rowState <> MelneZaState.None Then
                Return
            End If

            Dim stroke = Math.Max(1.0F, PixelSnap.ToPx(0.9F, dpi))
            Dim info = SurfacePrimitivesPainter.BuildStrokeRoundRectInfo(rowRect,
                                                                         radiusPx,
                                                                         dpi,
                                                                         0.0F,
                                                                         stroke)
            ' The rect, radius and width all come from BuildStrokeRoundRectInfo. When it returns
            ' no value, nothing is drawn.
            If Not info.HasValue Then Return

            Dim alpha As Integer = borderColor.Alpha
            If rowState <> MelneZaState.None Then
                ' For example, a border alpha of 200 with a ring alpha of 51 (strength 0.2)
                ' becomes 40.
                alpha = CInt(Math.Round(alpha * ringStrength))
            End If

            alpha = Math.Max(0, Math.Min(255, alpha))
            If alpha <= 0 Then Return

            Using paint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = False,
            .Style = SKPaintStyle.Stroke,
            .StrokeJoin = SKStrokeJoin.Round,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeWidth = info.StrokeWidth,
            .Color = borderColor.WithAlpha(CByte(alpha)),
            .Shader = Nothing,
            .BlendMode = SKBlendMode.SrcOver
        }
                canvas.DrawRoundRect(info.Rect, info.Radius, info.Radius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Returns baseFill unchanged when the spec's fill is off or transparent, or when the state
        ''' is not Hovered, Selected, Pressed or Disabled. Otherwise it builds a tone base for the
        ''' state from theme surface and brand colours and mixes it toward the spec's Fill colour.
        ''' The alpha comes from Fill's alpha, not from baseFill's alpha.
        ''' </summary>
        Private Shared Function ResolveRowFillColor(baseFill As SKColor,
                                                    appTheme As IAppTheme,
                                                    rowState As MelneZaState,
                                                    interactionSpec As InteractionOverlaySpec) As SKColor
            If appTheme Is Nothing Then Return baseFill
            If Not interactionSpec.FillEnabled OrElse interactionSpec.Fill.Alpha = 0 Then
                Return baseFill
            End If

            Dim ringColor = interactionSpec.Fill
            Dim ringStrength = ResolveFillStrength(interactionSpec)
            If ringStrength <= 0.0F Then
                Return baseFill
            End If

            Dim toneBase As SKColor
            Dim toneAmount As Single
            Dim alphaScale As Single

            Select Case rowState
                Case MelneZaState.Hovered
                    toneBase =
                        ColorMath.Mix(
                            ColorMath.Mix(appTheme.Surface.SurfaceTop, appTheme.Brand.BrandPrimarySoft, 0.32F),
                            appTheme.Brand.BrandHighlight,
                            0.08F)

                Case MelneZaState.Selected
                    toneBase =
                        ColorMath.Mix(
                            ColorMath.Mix(appTheme.Surface.SurfaceMid, appTheme.Brand.BrandPrimarySoft, 0.42F),
                            appTheme.Brand.BrandHighlight,
                            0.14F)

                Case MelneZaState.Pressed
                    toneBase =
                        ColorMath.Mix(
                            ColorMath.Mix(appTheme.Surface.SurfaceMid, appTheme.Brand.BrandPrimarySoft, 0.26F),
                            appTheme.Brand.BrandPrimary,
                            0.12F)

                Case MelneZaState.Disabled
                    toneBase = ColorMath.Mix(appTheme.Neutrals.Surface1, appTheme.Neutrals.Surface2, 0.24F)
                Case Else
                    Return baseFill
            End Select

            ' Stronger fills push the tone closer to the spec colour and make it more opaque. For
            ' example, Hovered with a fill alpha of 255 (strength 1) gives toneAmount 0.86 and
            ' alphaScale 0.80, so the alpha is 204.
            Select Case rowState
                Case MelneZaState.Hovered
                    toneAmount = 0.36F + 0.5F * ringStrength
                    alphaScale = 0.24F + 0.56F * ringStrength

                Case MelneZaState.Selected
                    toneAmount = 0.44F + 0.5F * ringStrength
                    alphaScale = 0.34F + 0.58F * ringStrength

                Case MelneZaState.Pressed
                    toneAmount = 0.42F + 0.46F * ringStrength
                    alphaScale = 0.3F + 0.54F * ringStrength

                Case MelneZaState.Disabled
                    toneAmount = 0.24F + 0.34F * ringStrength
                    alphaScale = 0.2F + 0.34F * ringStrength

                Case Else
                    Return baseFill
            End Select

            toneAmount = PixelSnap.Clamp01(toneAmount)
            alphaScale = PixelSnap.Clamp01(alphaScale)

            Dim tone = ColorMath.Mix(toneBase, ringColor, toneAmount)
            ' For example, Hovered with a fill alpha of 102 (strength 0.4) gives alphaScale 0.464,
            ' so round(47.33) is 47.
            Dim alpha = CInt(Math.Round(ringColor.Alpha * alphaScale))
            alpha = Math.Max(0, Math.Min(255, alpha))
            Return tone.WithAlpha(CByte(alpha))
        End Function

        ''' <summary>
        ''' Works the same way as the fill resolver, but uses the spec's Ring colour and strength.
        ''' One tone base, built from border neutrals and the brand highlight, serves all states.
        ''' For example, Selected with a ring alpha of 255 gets alpha round(255 × 0.82), which is
        ''' 209.
        ''' </summary>
        Private Shared Function ResolveRowBorderColor(baseBorder As SKColor,
                                                      appTheme As IAppTheme,
                                                      rowState As MelneZaState,
                                                      interactionSpec As InteractionOverlaySpec) As SKColor
            If appTheme Is Nothing Then Return baseBorder
            If Not interactionSpec.RingEnabled OrElse interactionSpec.Ring.Alpha = 0 Then
                Return baseBorder
            End If

            Dim ringColor = interactionSpec.Ring
            Dim ringStrength = ResolveRingStrength(interactionSpec)
            If ringStrength <= 0.0F Then
                Return baseBorder
            End If

            Dim toneBase =
            ColorMath.Mix(
                ColorMath.Mix(appTheme.Neutrals.BorderDefault, appTheme.Surface.BorderOuter, 0.42F),
                appTheme.Brand.BrandHighlight,
                0.12F)

            Dim toneAmount As Single
            Dim alphaScale As Single

            Select Case rowState
                Case MelneZaState.Hovered
                    toneAmount = 0.26F + 0.44F * ringStrength
                    alphaScale = 0.18F + 0.5F * ringStrength

                Case MelneZaState.Selected
                    toneAmount = 0.34F + 0.48F * ringStrength
                    alphaScale = 0.26F + 0.56F * ringStrength

                Case MelneZaState.Pressed
                    toneAmount = 0.28F + 0.42F * ringStrength
                    alphaScale = 0.22F + 0.46F * ringStrength

                Case MelneZaState.Disabled
                    toneAmount = 0.18F + 0.28F * ringStrength
                    alphaScale = 0.16F + 0.24F * ringStrength

                Case Else
                    Return baseBorder
            End Select

            toneAmount = PixelSnap.Clamp01(toneAmount)
            alphaScale = PixelSnap.Clamp01(alphaScale)

            Dim tone = ColorMath.Mix(toneBase, ringColor, toneAmount)
            Dim alpha = CInt(Math.Round(ringColor.Alpha * alphaScale))
            alpha = Math.Max(0, Math.Min(255, alpha))
            Return tone.WithAlpha(CByte(alpha))
        End Function

        ''' <summary>
        ''' Disabled is checked before the ring, so disabled rows always use rowText.Disabled.
        ''' Hovered, Selected and Pressed tint the normal colour toward the ring colour by at most
        ''' 0.18, 0.28 and 0.14. The tint is not applied to alpha. A missing rowText makes the text
        ''' transparent.
        ''' </summary>
        Private Shared Function ResolveTextColor(rowText As ListRowTextTheme,
                                                 appTheme As IAppTheme,
                                                 rowState As MelneZaState,
                                                 interactionSpec As InteractionOverlaySpec) As SKColor
            If rowText Is Nothing Then Return SKColors.Transparent
            If appTheme Is Nothing Then Return rowText.Normal

            If rowState = MelneZaState.Disabled Then
                Return rowText.Disabled
            End If

            If Not interactionSpec.RingEnabled OrElse interactionSpec.Ring.Alpha = 0 Then
                Return rowText.Normal
            End If

            Dim ringColor = interactionSpec.Ring
            Dim ringStrength = ResolveRingStrength(interactionSpec)
            If ringStrength <= 0.0F Then
                Return rowText.Normal
            End If

            Dim amount As Single
            Select Case rowState
                Case MelneZaState.Hovered
                    ' For example, Selected with a ring alpha of 128 (strength about 0.502) mixes
                    ' about 0.141 of the ring colour into the text.
                    amount = 0.18F * ringStrength
                Case MelneZaState.Selected
                    amount = 0.28F * ringStrength
                Case MelneZaState.Pressed
                    amount = 0.14F * ringStrength
                Case Else
                    amount = 0.0F
            End Select

            amount = PixelSnap.Clamp01(amount)

            If amount <= 0.0F Then
                Return rowText.Normal
            End If

            Return ColorMath.Mix(rowText.Normal, ringColor, amount)
        End Function

        ''' <summary>
        ''' Returns 0 when the fill is off or transparent, and otherwise the fill alpha divided by
        ''' 255. For example, 255 gives 1.0 and 51 gives 0.2.
        ''' </summary>
        Private Shared Function ResolveFillStrength(interactionSpec As InteractionOverlaySpec) As Single
            If Not interactionSpec.FillEnabled OrElse interactionSpec.Fill.Alpha = 0 Then
                Return 0.0F
            End If

            Return PixelSnap.Clamp01(interactionSpec.Fill.Alpha / 255.0F)
        End Function

        ''' <summary>
        ''' Works like ResolveFillStrength, but uses the ring flag and colour.
        ''' </summary>
        Private Shared Function ResolveRingStrength(interactionSpec As InteractionOverlaySpec) As Single
            If Not interactionSpec.RingEnabled OrElse interactionSpec.Ring.Alpha = 0 Then
                Return 0.0F
            End If

            Return PixelSnap.Clamp01(interactionSpec.Ring.Alpha / 255.0F)
        End Function

        ''' <summary>
        ''' These are the film's base alphas, from 0 to 255, before scaling by fill strength. Any
        ''' state not listed gets 0, so it draws no film.
        ''' </summary>
        Private Shared Function ResolveRowInteractionFilmAlpha(state As MelneZaState) As Integer
            Select Case state
                Case MelneZaState.Hovered
                    Return 72
                Case MelneZaState.Selected
                    Return 96
                Case MelneZaState.Pressed
                    Return 82
                Case MelneZaState.Focused
                    Return 70
                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' Dispose only sets the flag that silences DrawRow. The Typography passed to the
        ''' constructor is not disposed here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub

    End Class

End Namespace
