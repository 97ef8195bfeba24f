' Turns a tile's enabled, hover, pressed and selected flags into one TileStateRenderSpec that
' DrawTile draws from. ResolveRenderSpec folds the flags into a MelneZaState, normalizes it, and
' passes that single value to every other resolver. Surface colors come from the tile theme's base
' surface, mixed toward the app theme's interaction colors by per-state strengths. The overlay
' comes from MelneZaResolver.Build, while shadow offset, icon offset and icon scale are per-state
' constants scaled by dpi. Every method is Shared, no state is kept between calls, and the result
' is rebuilt from the inputs each time.
Imports JalriRex.Architecture
Imports JalriRex.General
Imports JalriRex.Theming
Imports JalriRex.Values
Imports SkiaSharp

Namespace JalriRex.Components


    ''' <summary>
    ''' --___________________________________________________________________________________________________________
    ''' 🧩 Class: DRAVOLIOTileStateResolver
    '''
    ''' 🎯 Purpose:
    '''     ZenleNor’un tile yüzey akışındaki durum çözümleyicisidir.
    '''     DRAVOLIO-0 state sözleşmesi değiştirilmeden (None/Disabled/Pressed/Selected/Focused/Hovered) tile
    '''     bir durumu, yalnızca render katmanı için "adıma uyarlı görünüme” dönüştürür:
    '''     - yüzey derinliği / renk tonu / halo yoğunluğu / içten dolgu
    '''     - kenar çizgisi ve iç rim hissiyatı
    '''     - küçük transform (shadow) kırma stratejisi
    '''
    ''' 🧠 Design:
    '''     • `MelneZaState` sözleşmesine sadık kalır — hiç yeni variant üretmez.
    '''     • Çözümleme hiyerarşisi:
    '''         1) InteractionResolver → canonical `InteractionOverlaySpec`
    '''         2) Tile-spesifik yüzey kimliği (giriş için BaseTop/BaseMid/BaseBottom/BorderHairline/BorderInner)
    '''         3) Theme'deki `interaction.hover/pressed/selected/focused/disabled` renkleri tuningine göre
    '''            interpolasyon ve kontrastlı mix uygulanır.
    '''     • DRAVOLIO-0 `DRAVOLIORadiusResolver.ResolveSurfacePx` değeri korunur (yüzey yarıçapı drift yapmaz).
    '''
    ''' ⚙️ Behavior:
    '''     • None    : tüm shift/drift sıfır, yüzey ve overlay temel halinde
    '''     • Hovered : yumuşak yükselme, hover alanındaki adımlı derinlik ve border’un açılması
    '''     • Pressed : içe yaslanma, alt yüzey derinliği ve skaleyy daha belirginleşir
    '''     • Selected: merkez/aktif hissiyat, accent sarmalayıcısı + border sertliği
    '''     • Focused : aksesuar halkası ve iç halkanın odaklı hissiyatı (ikincil ring)
    '''     • Disabled: doesn't drift/shift, yüzey ve ring state semantics üzerinden flatten edilir
    '''
    ''' 💡 Usage Example:
    '''     ' Renderer tarafından:
    '''     Dim spec = DRAVOLIOTileStateResolver.ResolveRenderSpec(ctx, tileTheme, contracts, baseRect, dpi, enabled, hover, pressed, selected)
    '''     ' Sonrasında shadow/base/overlay/icon + text pipeline dokunmadan aynı şekilde çizer.
    '''
    ''' ⚠️ Rules:
    '''     • Tuning, sadece state yüzeyinin okunabilirliğini ve izlenebilirliğini artırmak içindir.
    '''     • Contract ve radius/state semantiğine dokunulmaz.
    '''     • Disabled her zaman pasif ve contrast-safe görünür; focused hiç küçültülmez.
    ''' --___________________________________________________________________________________________________________
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTileStateResolver

        ' ─────────────────────────────────────────────────────────────────────────────
        '  Render payload
        '
        '  Tek render için bir tabanı bağlamak üzere gerekli state ve yardımcı sonuçları
        '  taşır. Bu yapı, sembolik bir bileşimleyen nesne değildir; sadece paylaşım ve
        '  ölçülebilirlik için bir arada düşünülür.
        ' ─────────────────────────────────────────────────────────────────────────────

        Friend Structure TileStateRenderSpec
            ''' <summary>
            ''' The normalized state from which every other field of this spec was derived.
            ''' </summary>
            Public InteractionState As MelneZaState
            ''' <summary>
            ''' The base rect moved vertically by ApplyShadowStateOffset. DrawTile passes it only to
            ''' the layered shadow painter, and draws the base surface itself at the unshifted rect.
            ''' </summary>
            Public ShadowRect As SKRect
            Public Overlay As InteractionOverlaySpec
            Public Surface As ResolvedTileSurface
            ''' <summary>
            ''' Pixels added to both the top and bottom of the icon after aspect fitting and
            ''' scaling; a negative value moves the icon up.
            ''' </summary>
            Public IconOffsetY As Single
            ''' <summary>
            ''' Factor applied to the fitted icon size around its center. DrawBitmapContent skips
            ''' scaling when the value is within 0.0001 of 1.
            ''' </summary>
            Public IconScaleMul As Single
        End Structure

        ''' <summary>
        ''' A fully transparent color here means the theme supplied nothing for the state;
        ''' ApplyInteractionSurface relies on alpha 0 to detect that.
        ''' </summary>
        Private Structure TileInteractionColors
            Public Fill As SKColor
            Public Ring As SKColor
        End Structure

        ''' <summary>
        ''' Per-state weights in 0..1. ApplyInteractionSurface multiplies them by per-channel
        ''' factors to get the actual mix amounts.
        ''' </summary>
        Private Structure TileSurfaceAdaptTuning
            Public FillStrength As Single
            Public RingStrength As Single
        End Structure

        ''' <summary>
        ''' In DrawTile, BaseTop and BaseBottom supply the RGB of the base gradient and all three
        ''' Base colors supply its alphas, with zero alpha falling back to 236, 248 and 242.
        ''' InnerHighlight, BorderHairline and BorderInner drive the inner lift, idle rim and inner
        ''' rim strokes, and each stroke is skipped at alpha 0.
        ''' </summary>
        Friend Structure ResolvedTileSurface
            Public BaseTop As SKColor
            Public BaseMid As SKColor
            Public BaseBottom As SKColor
            Public InnerHighlight As SKColor
            Public BorderHairline As SKColor
            Public BorderInner As SKColor
        End Structure

        ''' <summary>
        ''' Private constructor: the class exposes only Shared members and cannot be created outside
        ''' itself.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The contract may be Nothing. In that case the overlay is empty, but surface, shadow and
        ''' icon values are still computed.
        ''' </summary>
        Friend Shared Function ResolveRenderSpec(ctx As ThemeContext,
                                              tileTheme As ITileTheme,
                                              contract As DRAVOLIOResolvedComponentContract,
                                              baseRect As SKRect,
                                              dpi As Single,
                                              enabled As Boolean,
                                              isHover As Boolean,
                                              isPressed As Boolean,
                                              isSelected As Boolean) As TileStateRenderSpec
            ' Flags combine only when the tile is enabled; for example, isHover plus isPressed
            ' gives Pressed Or Hovered before normalization. A disabled tile becomes Disabled
            ' alone, so hover, press and selection are ignored.
            Dim state As MelneZaState = MelneZaState.None
            If enabled Then
                If isSelected Then state = state Or MelneZaState.Selected
                If isPressed Then state = state Or MelneZaState.Pressed
                If isHover Then state = state Or MelneZaState.Hovered
            Else
                state = MelneZaState.Disabled
            End If

            ' The resolvers below match exact single states in Select Case. A flag combination
            ' that NormalizeState leaves combined falls to their default branches: no color
            ' adaptation, no drift and scale 1.
            Dim normalized As MelneZaState = MelneZaResolver.NormalizeState(state)

            If contract IsNot Nothing Then
                ' Checking here as well as inside ResolveOverlaySpec means a non-consumable
                ' contract fails even when the state is None and the overlay step would return
                ' early.
                contract.AssertConsumable()
            End If

            Dim resolvedSurface As ResolvedTileSurface = ResolveSurface(ctx, tileTheme, normalized)
            Dim overlay As InteractionOverlaySpec = ResolveOverlaySpec(ctx, contract, normalized)
            Return New TileStateRenderSpec With {
                .InteractionState = normalized,
                .ShadowRect = ApplyShadowStateOffset(baseRect, normalized, dpi),
                .Overlay = overlay,
                .Surface = resolvedSurface,
                .IconOffsetY = ResolveIconOffsetY(normalized, dpi),
                .IconScaleMul = ResolveIconScaleMul(normalized)
            }
        End Function


        ''' <summary>
        ''' Has three fallback levels. A missing ctx, tile theme or tile surface gives an
        ''' all-transparent surface, and a missing app theme gives the unadapted theme surface.
        ''' Otherwise the state adaptation is applied.
        ''' </summary>
        Private Shared Function ResolveSurface(ctx As ThemeContext,
                                            tileTheme As ITileTheme,
                                            state As MelneZaState) As ResolvedTileSurface
            Dim empty As New ResolvedTileSurface With {
                .BaseTop = SKColors.Transparent,
                .BaseMid = SKColors.Transparent,
                .BaseBottom = SKColors.Transparent,
                .InnerHighlight = SKColors.Transparent,
                .BorderHairline = SKColors.Transparent,
                .BorderInner = SKColors.Transparent
            }

            If ctx Is Nothing OrElse tileTheme Is Nothing OrElse tileTheme.Surface Is Nothing Then
                Return empty
            End If

            Dim baseSurface As TileSurfaceTheme = tileTheme.Surface
            Dim app As IAppTheme = ctx.Theme
            Dim resolved As New ResolvedTileSurface With {
                .BaseTop = baseSurface.BaseTop,
                .BaseMid = baseSurface.BaseMid,
                .BaseBottom = baseSurface.BaseBottom,
                .InnerHighlight = baseSurface.InnerHighlight,
                .BorderHairline = baseSurface.BorderHairline,
                .BorderInner = baseSurface.BorderInner
            }

            If app Is Nothing Then
                Return resolved
            End If

            Dim stateColors As TileInteractionColors = ResolveTileInteractionColors(app, state)
            Dim tuning As TileSurfaceAdaptTuning = ResolveTileSurfaceAdaptTuning(state)
            ' app.Semantics.Disabled is passed so that a Disabled tile still gets a tint when the
            ' interaction theme gives it no fill.
            Return ApplyInteractionSurface(resolved, stateColors, tuning, state, app.Semantics.Disabled)
        End Function

        Private Shared Function ResolveTileInteractionColors(app As IAppTheme,
                                                          state As MelneZaState) As TileInteractionColors
            ' Starts transparent so that a disabled theme entry, a missing Interaction block or an
            ' unmatched state all read as no color.
            Dim result As New TileInteractionColors With {
                .Fill = SKColors.Transparent,
                .Ring = SKColors.Transparent
            }

            If app Is Nothing OrElse app.Interaction Is Nothing Then
                Return result
            End If

            Select Case state
                Case MelneZaState.Hovered
                    If app.Interaction.Hover.Fill.Enabled Then result.Fill = app.Interaction.Hover.Fill.Color
                    If app.Interaction.Hover.Ring.Enabled Then result.Ring = app.Interaction.Hover.Ring.Color
                Case MelneZaState.Pressed
                    If app.Interaction.Pressed.Fill.Enabled Then result.Fill = app.Interaction.Pressed.Fill.Color
                    If app.Interaction.Pressed.Ring.Enabled Then result.Ring = app.Interaction.Pressed.Ring.Color
                Case MelneZaState.Selected
                    If app.Interaction.Selected.Fill.Enabled Then result.Fill = app.Interaction.Selected.Fill.Color
                    If app.Interaction.Selected.Ring.Enabled Then result.Ring = app.Interaction.Selected.Ring.Color
                Case MelneZaState.Focused
                    If app.Interaction.Focused.Fill.Enabled Then result.Fill = app.Interaction.Focused.Fill.Color
                    If app.Interaction.Focused.Ring.Enabled Then result.Ring = app.Interaction.Focused.Ring.Color
                Case MelneZaState.Disabled
                    If app.Interaction.DisabledFill.Enabled Then result.Fill = app.Interaction.DisabledFill.Color
                    ' The disabled ring ignores any enable flag and takes the semantic disabled
                    ' color, unlike the four other states.
                    result.Ring = app.Semantics.Disabled
            End Select

            Return result
        End Function

        ''' <summary>
        ''' Ring strength exceeds fill strength for Hovered, Selected and Focused, so those states
        ''' show mostly on the borders. Pressed and Disabled lean on the fill instead.
        ''' </summary>
        Private Shared Function ResolveTileSurfaceAdaptTuning(state As MelneZaState) As TileSurfaceAdaptTuning
            Dim out As New TileSurfaceAdaptTuning With {
                .FillStrength = 0.0F,
                .RingStrength = 0.0F
            }

            Select Case state
                Case MelneZaState.Hovered
                    out.FillStrength = 0.16F
                    out.RingStrength = 0.2F
                Case MelneZaState.Pressed
                    out.FillStrength = 0.22F
                    out.RingStrength = 0.18F
                Case MelneZaState.Selected
                    out.FillStrength = 0.18F
                    out.RingStrength = 0.3F
                Case MelneZaState.Focused
                    out.FillStrength = 0.14F
                    out.RingStrength = 0.24F
                Case MelneZaState.Disabled
                    out.FillStrength = 0.2F
                    out.RingStrength = 0.16F
            End Select

            ' All the values listed above already lie inside 0..1. The clamp keeps that range if
            ' they are retuned, and ApplyInteractionSurface clamps again.
            out.FillStrength = Clamp01(out.FillStrength)
            out.RingStrength = Clamp01(out.RingStrength)
            Return out
        End Function

        ''' <summary>
        ''' Each channel's mix amount is the state strength times a channel factor. For Hovered, top
        ''' uses 0.16 × 0.14 = 0.0224, mid uses 0.16 × 0.18 = 0.0288 and the hairline uses 0.2 ×
        ''' 0.42 = 0.084, so borders move about three times as far as the fill.
        ''' </summary>
        Private Shared Function ApplyInteractionSurface(baseSurface As ResolvedTileSurface,
                                                     colors As TileInteractionColors,
                                                     tuning As TileSurfaceAdaptTuning,
                                                     state As MelneZaState,
                                                     disabledColor As SKColor) As ResolvedTileSurface
            If state = MelneZaState.None Then Return baseSurface

            Dim fillStrength As Single = Clamp01(tuning.FillStrength)
            Dim ringStrength As Single = Clamp01(tuning.RingStrength)
            Dim fillColor As SKColor = colors.Fill
            Dim ringColor As SKColor = colors.Ring

            ' For Disabled, a transparent fill or ring is replaced by the semantic disabled color.
            ' A disabled tile is therefore tinted unless that color is itself transparent.
            If state = MelneZaState.Disabled AndAlso fillColor.Alpha = 0 Then
                fillColor = disabledColor
            End If
            If state = MelneZaState.Disabled AndAlso ringColor.Alpha = 0 Then ringColor = disabledColor
            ' When there is nothing to blend toward, the base surface is returned unchanged,
            ' alphas included. An example is Hovered when the theme disables both the hover fill
            ' and the hover ring.
            If fillColor.Alpha = 0 AndAlso ringColor.Alpha = 0 Then Return baseSurface

            Dim top As SKColor = baseSurface.BaseTop
            Dim mid As SKColor = baseSurface.BaseMid
            Dim bot As SKColor = baseSurface.BaseBottom
            Dim inner As SKColor = baseSurface.InnerHighlight
            Dim hair As SKColor = baseSurface.BorderHairline
            Dim edge As SKColor = baseSurface.BorderInner

            Select Case state
                Case MelneZaState.Hovered
                    top = ColorMath.Mix(top, fillColor, fillStrength * 0.14F)
                    mid = ColorMath.Mix(mid, fillColor, fillStrength * 0.18F)
                    bot = ColorMath.Mix(bot, fillColor, fillStrength * 0.14F)
                    ' Hover brightens the inner highlight toward white by a fixed 0.08, whatever
                    ' the theme colors, and raises border alphas. ClampByte caps the result, so
                    ' alpha 250 + 12 = 262 becomes 255.
                    inner = ColorMath.WithAlpha(ColorMath.Mix(inner, SKColors.White, 0.08F), ClampByte(inner.Alpha + 10))
                    hair = ColorMath.WithAlpha(ColorMath.Mix(hair, ringColor, ringStrength * 0.42F), ClampByte(hair.Alpha + 12))
                    edge = ColorMath.WithAlpha(ColorMath.Mix(edge, ringColor, ringStrength * 0.26F), ClampByte(edge.Alpha + 10))

                Case MelneZaState.Pressed
                    top = ColorMath.Mix(top, fillColor, fillStrength * 0.14F)
                    mid = ColorMath.Mix(mid, fillColor, fillStrength * 0.2F)
                    bot = ColorMath.Mix(bot, fillColor, fillStrength * 0.24F)
                    ' Order matters here: inner mixes toward top after top was already tinted, so
                    ' the pressed highlight follows the pressed fill. Its alpha shrinks, so 200 ×
                    ' 0.72 becomes 144.
                    inner = ColorMath.WithAlpha(ColorMath.Mix(inner, top, 0.18F), ClampByte(CInt(inner.Alpha * 0.72F)))
                    hair = ColorMath.WithAlpha(ColorMath.Mix(hair, ringColor, ringStrength * 0.34F), ClampByte(hair.Alpha + 8))
                    edge = ColorMath.WithAlpha(ColorMath.Mix(edge, ringColor, ringStrength * 0.2F), ClampByte(CInt(edge.Alpha * 0.84F)))

                Case MelneZaState.Selected
                    top = ColorMath.Mix(top, fillColor, fillStrength * 0.12F)
                    mid = ColorMath.Mix(mid, fillColor, fillStrength * 0.22F)
                    bot = ColorMath.Mix(bot, fillColor, fillStrength * 0.2F)
                    inner = ColorMath.WithAlpha(ColorMath.Mix(inner, fillColor, fillStrength * 0.12F), ClampByte(inner.Alpha + 6))
                    ' Selected has the heaviest border mix of all states, 0.3 × 0.56 = 0.168 on
                    ' the hairline and 0.3 × 0.4 = 0.12 on the inner border, plus the largest
                    ' alpha gains.
                    hair = ColorMath.WithAlpha(ColorMath.Mix(hair, ringColor, ringStrength * 0.56F), ClampByte(hair.Alpha + 20))
                    edge = ColorMath.WithAlpha(ColorMath.Mix(edge, ringColor, ringStrength * 0.4F), ClampByte(edge.Alpha + 22))

                Case MelneZaState.Focused
                    top = ColorMath.Mix(top, fillColor, fillStrength * 0.12F)
                    mid = ColorMath.Mix(mid, fillColor, fillStrength * 0.16F)
                    bot = ColorMath.Mix(bot, fillColor, fillStrength * 0.14F)
                    inner = ColorMath.WithAlpha(ColorMath.Mix(inner, SKColors.White, 0.06F), ClampByte(inner.Alpha + 8))
                    hair = ColorMath.WithAlpha(ColorMath.Mix(hair, ringColor, ringStrength * 0.48F), ClampByte(hair.Alpha + 14))
                    edge = ColorMath.WithAlpha(ColorMath.Mix(edge, ringColor, ringStrength * 0.3F), ClampByte(edge.Alpha + 12))

                Case MelneZaState.Disabled
                    top = ColorMath.Mix(top, fillColor, fillStrength * 0.18F)
                    mid = ColorMath.Mix(mid, fillColor, fillStrength * 0.22F)
                    bot = ColorMath.Mix(bot, fillColor, fillStrength * 0.24F)
                    ' Disabled only fades the inner highlight and keeps its color, so alpha 200
                    ' becomes 84. The hairline and inner border keep 65% and 58% of their alpha.
                    inner = ColorMath.WithAlpha(inner, ClampByte(CInt(inner.Alpha * 0.42F)))
                    hair = ColorMath.WithAlpha(ColorMath.Mix(hair, ringColor, ringStrength * 0.3F), ClampByte(CInt(hair.Alpha * 0.65F)))
                    edge = ColorMath.WithAlpha(ColorMath.Mix(edge, ringColor, ringStrength * 0.34F), ClampByte(CInt(edge.Alpha * 0.58F)))
            End Select

            Return New ResolvedTileSurface With {
                .BaseTop = top,
                .BaseMid = mid,
                .BaseBottom = bot,
                .InnerHighlight = inner,
                .BorderHairline = hair,
                .BorderInner = edge
            }
        End Function

        ''' <summary>
        ''' Returns an empty spec for None, or when ctx, its theme or the contract is missing. Both
        ''' of its enable flags are false, so DrawTile skips the overlay. Otherwise the work is
        ''' deferred to MelneZaResolver.Build with the Normal intent.
        ''' </summary>
        Private Shared Function ResolveOverlaySpec(ctx As ThemeContext,
                                                contract As DRAVOLIOResolvedComponentContract,
                                                state As MelneZaState) As InteractionOverlaySpec
            If state = MelneZaState.None Then
                Return EmptyOverlaySpec()
            End If

            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse contract Is Nothing Then
                Return EmptyOverlaySpec()
            End If

            contract.AssertConsumable()
            Return MelneZaResolver.Build(contract, state, ctx.Theme, InteractionIntent.Normal)
        End Function

        Private Shared Function EmptyOverlaySpec() As InteractionOverlaySpec
            Return New InteractionOverlaySpec With {
                .FillEnabled = False,
                .RingEnabled = False,
                .Fill = SKColors.Transparent,
                .Ring = SKColors.Transparent,
                .FillBlendMode = SKBlendMode.SrcOver,
                .ExtraFillInsetPx = 0.0F,
                .ExtraRingInsetPx = 0.0F,
                .Shape = InteractionOverlayShape.Closed,
                .State = MelneZaState.None
            }
        End Function

        ''' <summary>
        ''' Skia's y axis points down, so a negative dy lifts the shadow and a positive dy sinks it.
        ''' At dpi 1.5, Hovered gives -0.825 px and Pressed gives +1.125 px; width and height stay
        ''' unchanged.
        ''' </summary>
        Private Shared Function ApplyShadowStateOffset(baseRect As SKRect, state As MelneZaState, dpi As Single) As SKRect
            ' State'e göre ufak dikey kaydırma.
            Dim dy As Single = 0.0F

            Select Case state
                Case MelneZaState.Hovered
                    dy = -0.55F * dpi
                Case MelneZaState.Pressed
                    dy = 0.75F * dpi
                Case MelneZaState.Selected
                    dy = -0.15F * dpi
                Case Else
                    dy = 0.0F
            End Select

            Return New SKRect(
                baseRect.Left,
                baseRect.Top + dy,
                baseRect.Right,
                baseRect.Bottom + dy
            )
        End Function

        ''' <summary>
        ''' Uses the same direction convention as the shadow but smaller steps: at dpi 2, Hovered
        ''' gives -0.4 px and Pressed gives +0.9 px. DrawBitmapContent applies it after scaling.
        ''' </summary>
        Private Shared Function ResolveIconOffsetY(state As MelneZaState, dpi As Single) As Single
            ' Icon drift küçük bir derinlik hareketidir.
            Dim dy As Single
            Select Case state
                Case MelneZaState.Hovered
                    dy = -0.2F * dpi
                Case MelneZaState.Pressed
                    dy = 0.45F * dpi
                Case MelneZaState.Selected
                    dy = -0.1F * dpi
                Case Else
                    dy = 0.0F
            End Select
            Return dy
        End Function

        ''' <summary>
        ''' Hovered grows the fitted icon by 2% and Pressed shrinks it by 1.5%, so a 40 px icon
        ''' becomes 40.8 px or 39.4 px.
        ''' </summary>
        Private Shared Function ResolveIconScaleMul(state As MelneZaState) As Single
            Dim scale As Single
            Select Case state
                Case MelneZaState.Hovered
                    scale = 1.02F
                Case MelneZaState.Pressed
                    scale = 0.985F
                Case MelneZaState.Selected
                    scale = 1.01F
                Case Else
                    scale = 1.0F
            End Select
            Return scale
        End Function

        ''' <summary>
        ''' Non-finite input, including positive infinity, maps to 0 rather than 1.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' Alpha arithmetic is done in Integer, so sums above 255 and negative results saturate
        ''' instead of overflowing the Byte conversion.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v < 0 Then Return CType(0, Byte)
            If v > 255 Then Return CType(255, Byte)
            Return CType(v, Byte)
        End Function

    End Class

End Namespace
