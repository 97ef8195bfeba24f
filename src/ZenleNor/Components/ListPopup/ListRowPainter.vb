' Paints one list popup row onto a SkiaSharp canvas in layers: a rounded fill, an inset stroke
' "film" for interactive states, an outline rim, and then left-aligned single-line text. DrawRow
' is the entry point. It snaps the body rect, normalizes the row state once and builds an
' interaction overlay spec from the contract and theme, then passes that state and spec to
' DrawRowBase and ResolveTextColor. Every surface and text color is derived from the spec's Fill
' or Ring alpha, turned into a 0–1 strength and combined with per-state mix factors. The only
' instance state is an optional typography object fixed at construction and a disposed flag that
' makes later DrawRow calls return without painting.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace ZenleNor.Components.ListPopup
    ''' <summary>
    ''' Paints a single list row with text.
    ''' The row chrome is inherited from the outer ListPopup surface rather than
    ''' drawn as an independent pill shell.
    ''' </summary>
    Friend NotInheritable Class ListRowPainter
        Implements IDisposable

        ''' <summary>
        ''' Set by Dispose. Once it is true, DrawRow returns before touching the canvas; nothing
        ''' else is released.
        ''' </summary>
        Private _disposed As Boolean
        ''' <summary>
        ''' Optional typography fixed by the constructor. When present, text draws through it with
        ''' the SelectionText style; otherwise text draws through the theme context with the Body
        ''' style.
        ''' </summary>
        Private ReadOnly _typography As Values.DRAVOLIOTypography

        ''' <summary>
        ''' Passes Nothing, so rows built this way always take the context-based text path in
        ''' DrawRow.
        ''' </summary>
        Friend Sub New()
            Me.New(Nothing)
        End Sub

        Friend Sub New(ByVal typography As Values.DRAVOLIOTypography)
            _typography = typography
        End Sub

        ''' <summary>
        ''' Layer order is fill, film, rim, then text, so text always lands on top of the surface.
        ''' The method returns silently when disposed, when canvas or context is missing, when the
        ''' theme or List family is missing, or when a rect fails the area check.
        ''' </summary>
        Friend Sub DrawRow(ByVal canvas As SKCanvas,
                           ByVal ctx As Theming.JalriRexContext,
                           ByVal metrics As ListRowLayout.RowMetrics,
                           ByVal dpi As Single,
                           ByVal text As String,
                           ByVal state As Architecture.MelneZaState,
                           ByVal contract As Architecture.DRAVOLIOResolvedComponentContract)
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Only the contract throws on null, and only after the disposed, canvas and context
            ' checks pass. A null contract with a null canvas therefore returns quietly.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            ' A body rect that fails the area check at threshold 1 draws nothing, and no theme
            ' lookups happen.
            If Not General.PixelSnap.HasArea(metrics.BodyRect, 1.0F) Then Return
            ' dpi is replaced by SafeDpi's result, so every later pixel conversion for this row
            ' uses the same sanitized scale.
            dpi = General.PixelSnap.SafeDpi(dpi)

            Dim theme = ctx.Theme
            If theme Is Nothing Then Return

            ' -- Palette carriers --
            Dim listTheme = Theming.DRAVOLIOAppThemeContracts.Families(theme).List
            ' Without the List family there are no RowSurface or RowText carriers, so the whole
            ' row, text included, is skipped.
            If listTheme Is Nothing Then Return

            ' -- Surface metrics --
            Dim ringMetrics =
                General.DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            ' Only the surface uses this snapped rect; text still uses metrics.TextRect unchanged,
            ' so snapping never moves the text. The four optional ring arguments are all passed as
            ' -1.
            Dim snappedBaseRect As SKRect =
                General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(metrics.BodyRect, ringMetrics)

            ' Snapping can shrink the rect, so the area is checked again before anything is drawn.
            If Not General.PixelSnap.HasArea(snappedBaseRect, 1.0F) Then Return

            ' The state is normalized once, so the spec lookup, the surface colors and the text
            ' color all work from the same state value.
            Dim normalizedState = Architecture.MelneZaResolver.NormalizeState(state)
            Dim interactionSpec = ResolveInteractionSpec(contract, normalizedState, theme)

            ' -- Draw the row surface inside the owner shell --
            DrawRowBase(canvas,
                        snappedBaseRect,
                        metrics.RadiusPx,
                        dpi,
                        theme,
                        listTheme.RowSurface,
                        normalizedState,
                        interactionSpec)

            ' Text color is resolved after the surface is drawn, but from the same normalized
            ' state and spec, so text emphasis follows the ring that tints the rim.
            Dim txtColor = ResolveTextColor(listTheme.RowText, theme, normalizedState, interactionSpec)

            ' Both text paths replace a null text with an empty string and align left. The Return
            ' keeps the context path below from drawing the text a second time.
            If _typography IsNot Nothing Then
                Values.TypographyTextPrimitives.DrawSingleLineText(
            canvas, _typography, If(text, String.Empty),
            metrics.TextRect, dpi,
            Values.DRAVOLIOTypography.DRAVOLIOTextStyle.SelectionText, txtColor,
            Values.TypographyTextPrimitives.TextAlign.Left)
                Return
            End If

            Values.TypographyTextPrimitives.DrawSingleLineText(
                canvas, ctx, If(text, String.Empty),
                metrics.TextRect, dpi,
                Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body, txtColor,
                Values.TypographyTextPrimitives.TextAlign.Left)
        End Sub

        ''' <summary>
        ''' Builds the spec with Normal intent. Its Fill and Ring colors, together with their
        ''' enabled flags, are the only interaction inputs that every resolver below reads.
        ''' </summary>
        Private Shared Function ResolveInteractionSpec(
                                                           ByVal contract As Architecture.DRAVOLIOResolvedComponentContract,
                                                           ByVal state As Architecture.MelneZaState,
                                                           ByVal theme As Theming.IMASAppTheme) As General.DRAVOLIOVisualInteractionOverlaySpec
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))

            Return General.DRAVOLIOVisualInteractionScenarios.Build(contract,
                                                                state,
                                                                theme,
                                                                General.DRAVOLIOVisualInteractionIntent.Normal)
        End Function

        ' -----------------------------------------------------------------------
        ' Base surface: inherit the popup material and keep the row quiet.
        ' -----------------------------------------------------------------------

        Private Shared Sub DrawRowBase(ByVal canvas As SKCanvas,
                                        ByVal rowRect As SKRect,
                                        ByVal radiusPx As Single,
                                        ByVal dpi As Single,
                                        ByVal appTheme As Theming.IMASAppTheme,
                                        ByVal rowSurface As Theming.DRAVOLIOListRowSurfaceTheme,
                                        ByVal rowState As Architecture.MelneZaState,
                                        ByVal interactionSpec As General.DRAVOLIOVisualInteractionOverlaySpec)
            ' A missing canvas, theme or row surface, or a rect that fails the area check, skips
            ' fill, film and rim together.
            If canvas Is Nothing OrElse appTheme Is Nothing OrElse rowSurface Is Nothing Then Return
            If Not General.PixelSnap.HasArea(rowRect, 1.0F) Then Return

            ' The radius is sanitized once here and shared by the fill, the film (reduced by its
            ' inset) and the rim.
            Dim radius As Single = General.PixelSnap.SafeRadius(radiusPx)
            Dim fillColor = ResolveRowFillColor(rowSurface.Fill, appTheme, rowState, interactionSpec)

            ' A fully transparent resolved fill only skips the fill; the film and rim below still
            ' draw.
            If fillColor.Alpha > 0 Then
                Using fillPaint As New SKPaint With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = fillColor,
                    .Shader = Nothing,
                    .BlendMode = SKBlendMode.SrcOver
                }
                    canvas.DrawRoundRect(rowRect, radius, radius, fillPaint)
                End Using
            End If

            ' Keep row feedback anchored to the same controller-authored ring envelope
            ' used by button and selection sectors. The film lives inside the row,
            ' while the rim sits on the row outline.
            DrawRowInnerFilm(canvas,
                             rowRect, radius, dpi, appTheme,
                             rowState, interactionSpec)
            ' The border is resolved after the film is drawn, so the rim stroke paints over both
            ' the fill and the film.
            Dim strokeColor = ResolveRowBorderColor(rowSurface.Border, appTheme, rowState, interactionSpec)
            DrawRowRim(canvas,
                       rowRect, radius, dpi, strokeColor,
                       rowState, interactionSpec)
        End Sub

        ''' <summary>
        ''' Draws a thin inset stroke rather than a fill. Disabled and Normal rows get no film.
        ''' Focused passes the state check and takes the Case Else surface-tone color.
        ''' </summary>
        Private Shared Sub DrawRowInnerFilm(ByVal canvas As SKCanvas,
                                            ByVal rowRect As SKRect,
                                            ByVal radiusPx As Single,
                                            ByVal dpi As Single,
                                            ByVal appTheme As Theming.IMASAppTheme,
                                            ByVal rowState As Architecture.MelneZaState,
                                            ByVal interactionSpec As General.DRAVOLIOVisualInteractionOverlaySpec)
            If canvas Is Nothing OrElse appTheme Is Nothing Then Return
            ' The threshold here is 2, stricter than the fill's, because the rect is inset again
            ' below and checked once more.
            If Not General.PixelSnap.HasArea(rowRect, 2.0F) Then Return

            ' Sector interaction is filmed, not repainted in a separate accent language.
            ' The active row keeps the base list material and receives a soft inner sheen
            ' derived from the same theme interaction intent used by the shared field/button family.
            If rowState = Architecture.MelneZaState.Disabled OrElse
                                                                                     rowState = Architecture.MelneZaState.Normal Then Return

            ' Film strength comes from the Fill channel, not the Ring. A spec without an enabled,
            ' visible fill draws no film even when its ring is set.
            Dim filmStrength = ResolveFillStrength(interactionSpec)
            If filmStrength <= 0.0F Then Return

            ' The inset is at least 1 px even when the token converts to less, so the film always
            ' sits inside the fill edge.
            Dim inset As Single = Math.Max(1.0F, General.PixelSnap.ToPx(Values.CollectionTokens.RowInnerFilmInsetDip, dpi))
            Dim filmRect As SKRect = General.PixelSnap.InsetAll(rowRect, inset)
            If Not General.PixelSnap.HasArea(filmRect, 2.0F) Then Return

            ' The radius is reduced by the inset so the film stays concentric with the row
            ' outline.
            Dim innerRadius As Single = General.PixelSnap.RadiusMinus(radiusPx, inset)
            Dim baseFilmAlpha = ResolveRowInteractionFilmAlpha(rowState)
            If baseFilmAlpha <= 0 Then Return

            ' Example: a Selected row starts at 96; with Fill alpha 128 the strength is 128/255 ≈
            ' 0.502, so the alpha is CInt(48.19) = 48. The clamp keeps CByte below in range.
            Dim filmAlpha = CInt(baseFilmAlpha * filmStrength)
            filmAlpha = Math.Max(0, Math.Min(255, filmAlpha))
            If filmAlpha <= 0 Then Return

            Dim filmColor As SKColor
            ' Hovered and Selected blend soft brand toward the highlight, at 16% and 24%. Pressed
            ' blends toward brand primary at 22%. Only Focused reaches the surface blend.
            Select Case rowState
                Case Architecture.MelneZaState.Hovered
                    filmColor = Values.ColorMath.Mix(
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft,
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight,
                        0.16F)
                Case Architecture.MelneZaState.Selected
                    filmColor = Values.ColorMath.Mix(
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft,
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight,
                        0.24F)
                Case Architecture.MelneZaState.Pressed
                    filmColor = Values.ColorMath.Mix(
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft,
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimary,
                        0.22F)
                Case Else
                    filmColor = Values.ColorMath.Mix(
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceTop,
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceMid,
                        0.35F)
            End Select

            Using paint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeWidth = Math.Max(1.0F, General.PixelSnap.ToPx(Values.CollectionTokens.RowInnerFilmStrokeDip, dpi)),
                .Color = filmColor.WithAlpha(CByte(filmAlpha)),
                .Shader = Nothing,
                .BlendMode = SKBlendMode.SrcOver
            }
                canvas.DrawRoundRect(filmRect, innerRadius, innerRadius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' In the Normal state the border alpha is used as given. In any other state it is scaled
        ''' by ring strength, and the rim is dropped entirely when the ring is off.
        ''' </summary>
        Private Shared Sub DrawRowRim(ByVal canvas As SKCanvas,
                                      ByVal rowRect As SKRect,
                                      ByVal radiusPx As Single,
                                      ByVal dpi As Single,
                                      ByVal borderColor As SKColor,
                                      ByVal rowState As Architecture.MelneZaState,
                                      ByVal interactionSpec As General.DRAVOLIOVisualInteractionOverlaySpec)
            If canvas Is Nothing OrElse Not General.PixelSnap.HasArea(rowRect, 1.0F) Then Return
            If borderColor.Alpha <= 0 Then Return

            Dim ringStrength = ResolveRingStrength(interactionSpec)
            ' A Normal row keeps its rim even without a ring, because its color is then the
            ' theme's plain border.
            If rowState <> Architecture.MelneZaState.Normal AndAlso ringStrength <= 0.0F Then Return

            Dim strokeWidth As Single = Math.Max(1.0F, General.PixelSnap.ToPx(Values.CollectionTokens.RowBorderStrokeDip, dpi))
            ' Geometry comes from BuildStrokeRoundRectInfo with offset 0. A result without a value
            ' means there is no drawable stroke, and the rim is skipped.
            Dim strokeInfo = Rendering.DRAVOLIOVisualPrimitivesPainter.BuildStrokeRoundRectInfo(
                rowRect, radiusPx, dpi, 0.0F, strokeWidth)
            If Not strokeInfo.HasValue Then Return

            ' For non-Normal states the resolved alpha is scaled a second time. Example: a
            ' Selected row with Ring alpha 200 has strength ≈ 0.784. ResolveRowBorderColor yields
            ' CInt(200 × (0.26 + 0.56 × 0.784)) = 140, and this step makes it CInt(140 × 0.784) =
            ' 110.
            Dim borderAlpha As Integer = borderColor.Alpha
            If rowState <> Architecture.MelneZaState.Normal Then
                borderAlpha = CInt(borderAlpha * ringStrength)
            End If
            borderAlpha = Math.Max(0, Math.Min(255, borderAlpha))
            If borderAlpha <= 0 Then Return

            Using paint As New SKPaint With {
                .IsAntialias = True,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeJoin = SKStrokeJoin.Round,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeWidth = strokeInfo.StrokeWidth,
                .Color = borderColor.WithAlpha(CByte(borderAlpha)),
                .Shader = Nothing,
                .BlendMode = SKBlendMode.SrcOver
            }
                canvas.DrawRoundRect(strokeInfo.Rect, strokeInfo.Radius, strokeInfo.Radius, paint)
            End Using
        End Sub

        ' ══ fill color resolution ═════════════════════════════════════════════
        ''' <summary>
        ''' Resolves the final hit fill color by blending the accent tint into the
        ''' base fill with an interaction-local alpha multiplier.
        ''' Uses base fill at 0 hit, accent-tinted base at 1 hit.
        ''' </summary>
        Private Shared Function ResolveRowFillColor(ByVal baseFill As SKColor,
                                                 ByVal appTheme As Theming.IMASAppTheme,
                                                 ByVal rowState As Architecture.MelneZaState,
                                                 ByVal interactionSpec As General.DRAVOLIOVisualInteractionOverlaySpec) As SKColor
            ' The theme fill comes back unchanged when the theme is missing, when the spec fill is
            ' disabled or transparent, or for Normal and Focused rows, which fall to Case Else.
            If appTheme Is Nothing Then Return baseFill
            If Not interactionSpec.FillEnabled OrElse interactionSpec.Fill.Alpha = 0 Then Return baseFill

            Dim targetFill = interactionSpec.Fill
            Dim strength = ResolveFillStrength(interactionSpec)
            If strength <= 0.0F Then Return baseFill

            ' Once a state case matches, baseFill is no longer used. The color runs from a
            ' state-specific filmBase toward the spec Fill by colorMix, and the alpha is the spec
            ' Fill alpha times alphaMix.
            Dim filmBase As SKColor
            Dim colorMix As Single
            Dim alphaMix As Single
            Select Case rowState
                Case Architecture.MelneZaState.Hovered
                    filmBase = Values.ColorMath.Mix(
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceTop,
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft,
                        0.32F)
                    filmBase = Values.ColorMath.Mix(filmBase,
                                                    Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight,
                                                    0.08F)
                    ' Example: a Hovered row with Fill alpha 128 has strength ≈ 0.502. That gives
                    ' colorMix ≈ 0.611 and alphaMix ≈ 0.521, so the alpha is CInt(128 × 0.521) =
                    ' 67.
                    colorMix = 0.36F + (0.5F * strength)
                    alphaMix = 0.24F + (0.56F * strength)
                Case Architecture.MelneZaState.Selected
                    filmBase = Values.ColorMath.Mix(
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceMid,
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft,
                        0.42F)
                    filmBase = Values.ColorMath.Mix(filmBase,
                                                    Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight,
                                                    0.14F)
                    colorMix = 0.44F + (0.5F * strength)
                    alphaMix = 0.34F + (0.58F * strength)
                Case Architecture.MelneZaState.Pressed
                    filmBase = Values.ColorMath.Mix(
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceMid,
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft,
                        0.26F)
                    filmBase = Values.ColorMath.Mix(filmBase,
                                                    Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimary,
                                                    0.12F)
                    colorMix = 0.42F + (0.46F * strength)
                    alphaMix = 0.3F + (0.54F * strength)
                ' Disabled blends two neutral surfaces with no brand tint and uses the smallest
                ' factors of any state.
                Case Architecture.MelneZaState.Disabled
                    filmBase = Values.ColorMath.Mix(
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Neutrals.Surface1,
                        Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Neutrals.Surface2,
                        0.24F)
                    colorMix = 0.24F + (0.34F * strength)
                    alphaMix = 0.2F + (0.34F * strength)
                Case Else
                    Return baseFill
            End Select

            ' With strength at most 1, the largest sum is 0.94, so these clamps only guard the
            ' range.
            colorMix = General.PixelSnap.Clamp01(colorMix)
            alphaMix = General.PixelSnap.Clamp01(alphaMix)
            Dim mixedColor = Values.ColorMath.Mix(filmBase, targetFill, colorMix)
            Dim targetAlpha = CInt(targetFill.Alpha * alphaMix)
            targetAlpha = Math.Max(0, Math.Min(255, targetAlpha))
            Return mixedColor.WithAlpha(CByte(targetAlpha))
        End Function

        ''' <summary>
        ''' Resolves the final hit border color by blending the accent border into
        ''' the base hairline with an interaction-local alpha multiplier.
        ''' </summary>
        Private Shared Function ResolveRowBorderColor(ByVal baseBorder As SKColor,
                                                   ByVal appTheme As Theming.IMASAppTheme,
                                                   ByVal rowState As Architecture.MelneZaState,
                                                   ByVal interactionSpec As General.DRAVOLIOVisualInteractionOverlaySpec) As SKColor
            ' Mirrors ResolveRowFillColor on the Ring channel: the border comes back unchanged
            ' when the theme is missing, when the ring is off or transparent, or for Normal and
            ' Focused rows.
            If appTheme Is Nothing Then Return baseBorder
            If Not interactionSpec.RingEnabled OrElse interactionSpec.Ring.Alpha = 0 Then Return baseBorder

            Dim targetBorder = interactionSpec.Ring
            Dim strength = ResolveRingStrength(interactionSpec)
            If strength <= 0.0F Then Return baseBorder

            ' borderBase is the same for every state: the default border mixed 42% toward the
            ' outer border, then 12% toward the brand highlight.
            Dim borderBase = Values.ColorMath.Mix(
                Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Neutrals.BorderDefault,
                Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.BorderOuter,
                0.42F)
            borderBase = Values.ColorMath.Mix(borderBase,
                                              Theming.DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight,
                                              0.12F)

            Dim colorMix As Single
            Dim alphaMix As Single
            ' Selected gets the strongest factors and Disabled the weakest. Each factor rises
            ' linearly with ring strength.
            Select Case rowState
                Case Architecture.MelneZaState.Hovered
                    colorMix = 0.26F + (0.44F * strength)
                    alphaMix = 0.18F + (0.5F * strength)
                Case Architecture.MelneZaState.Selected
                    colorMix = 0.34F + (0.48F * strength)
                    alphaMix = 0.26F + (0.56F * strength)
                Case Architecture.MelneZaState.Pressed
                    colorMix = 0.28F + (0.42F * strength)
                    alphaMix = 0.22F + (0.46F * strength)
                Case Architecture.MelneZaState.Disabled
                    colorMix = 0.18F + (0.28F * strength)
                    alphaMix = 0.16F + (0.24F * strength)
                Case Else
                    Return baseBorder
            End Select

            colorMix = General.PixelSnap.Clamp01(colorMix)
            alphaMix = General.PixelSnap.Clamp01(alphaMix)
            Dim mixedColor = Values.ColorMath.Mix(borderBase, targetBorder, colorMix)
            ' The alpha comes from the spec Ring scaled by alphaMix, not from baseBorder, so a
            ' matched state replaces the theme border's alpha.
            Dim targetAlpha = CInt(targetBorder.Alpha * alphaMix)
            targetAlpha = Math.Max(0, Math.Min(255, targetAlpha))
            Return mixedColor.WithAlpha(CByte(targetAlpha))
        End Function

        ''' <summary>Resolves the final text color by blending a weak emphasis color
        ''' over the base text color. This keeps sector interaction light instead of
        ''' turning the whole row content into a button-like filled block.</summary>
        Private Shared Function ResolveTextColor(ByVal rowText As Theming.DRAVOLIOListRowTextTheme,
                                                   ByVal appTheme As Theming.IMASAppTheme,
                                                   ByVal rowState As Architecture.MelneZaState,
                                                   ByVal interactionSpec As General.DRAVOLIOVisualInteractionOverlaySpec) As SKColor
            ' With no text carrier the text is transparent. With no theme it is Normal. Disabled
            ' rows always use the Disabled color, whatever the spec says.
            If rowText Is Nothing Then Return SKColors.Transparent
            If appTheme Is Nothing Then Return rowText.Normal
            If rowState = Architecture.MelneZaState.Disabled Then Return rowText.Disabled

            ' Text emphasis is gated on the Ring channel only, so the fill alone never tints text.
            If Not interactionSpec.RingEnabled OrElse interactionSpec.Ring.Alpha = 0 Then Return rowText.Normal

            Dim emphasisColor = interactionSpec.Ring
            Dim emphasisMix = ResolveRingStrength(interactionSpec)
            If emphasisMix <= 0.0F Then Return rowText.Normal

            Dim localMix As Single
            Select Case rowState
                Case Architecture.MelneZaState.Hovered
                    ' Example: a Hovered row with Ring alpha 128 mixes 0.18 × 0.502 ≈ 0.09 toward
                    ' the ring color. A Selected row at full ring mixes 0.28. Focused gets 0 and
                    ' keeps the Normal color.
                    localMix = 0.18F * emphasisMix
                Case Architecture.MelneZaState.Selected
                    localMix = 0.28F * emphasisMix
                Case Architecture.MelneZaState.Pressed
                    localMix = 0.14F * emphasisMix
                Case Else
                    localMix = 0.0F
            End Select
            localMix = General.PixelSnap.Clamp01(localMix)
            If localMix <= 0.0F Then Return rowText.Normal
            Return Values.ColorMath.Mix(rowText.Normal, emphasisColor, localMix)
        End Function

        ''' <summary>
        ''' Strength is Fill alpha / 255, for example 255 → 1.0 and 51 → 0.2. It is 0 when the fill
        ''' is disabled.
        ''' </summary>
        Private Shared Function ResolveFillStrength(ByVal interactionSpec As General.DRAVOLIOVisualInteractionOverlaySpec) As Single
            If Not interactionSpec.FillEnabled OrElse interactionSpec.Fill.Alpha = 0 Then Return 0.0F
            Return General.PixelSnap.Clamp01(interactionSpec.Fill.Alpha / 255.0F)
        End Function

        ''' <summary>
        ''' The same mapping on the Ring channel. It feeds the rim, the border color and the text
        ''' emphasis.
        ''' </summary>
        Private Shared Function ResolveRingStrength(ByVal interactionSpec As General.DRAVOLIOVisualInteractionOverlaySpec) As Single
            If Not interactionSpec.RingEnabled OrElse interactionSpec.Ring.Alpha = 0 Then Return 0.0F
            Return General.PixelSnap.Clamp01(interactionSpec.Ring.Alpha / 255.0F)
        End Function

        ''' <summary>
        ''' Base film alphas before strength scaling. Normal and Disabled never get here, because
        ''' DrawRowInnerFilm returns earlier; any other value maps to 0.
        ''' </summary>
        Private Shared Function ResolveRowInteractionFilmAlpha(ByVal state As Architecture.MelneZaState) As Integer
            Select Case state
                Case Architecture.MelneZaState.Hovered
                    Return 72
                Case Architecture.MelneZaState.Selected
                    Return 96
                Case Architecture.MelneZaState.Pressed
                    Return 82
                Case Architecture.MelneZaState.Focused
                    Return 70
                Case Else
                    Return 0
            End Select
        End Function

        ''' <summary>
        ''' Only sets the flag, so repeated calls are harmless.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub
    End Class

End Namespace
