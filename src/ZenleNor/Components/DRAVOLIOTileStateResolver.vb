' Computes everything a tile needs to paint one interaction state: the normalized state, a shifted
' shadow rectangle, the contract's overlay, surface gradient and border colors, and a small icon
' nudge. ResolveRenderSpec folds the enabled, hover, pressed and selected flags into a state mask
' and normalizes it through MelneZaResolver. It then passes that single normalized state to every
' helper, so all parts of the spec agree. Surface colors start from the tile theme, take the app
' theme's interaction fill and ring for the state, and mix them into each layer with per-state
' strengths. A missing context, theme or contract degrades to transparent surface colors or an
' empty overlay.
Imports ZenleNor.Architecture
Imports ZenleNor.General
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' One source of truth for tile interaction color strategy.
    ''' Delegates state normalization and overlays to MelneZaResolver.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTileStateResolver

        ''' <summary>
        ''' Private constructor: the class is used only through its shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Paint-ready surface colors: a three-stop base gradient, an inner highlight and two
        ''' border strokes. All of them are transparent when no tile theme surface is available.
        ''' </summary>
        Friend Structure ResolvedTileSurface
            Friend BaseTop As SKColor
            Friend BaseMid As SKColor
            Friend BaseBottom As SKColor
            Friend InnerHighlight As SKColor
            Friend BorderHairline As SKColor
            Friend BorderInner As SKColor
        End Structure

        ''' <summary>
        ''' Fill and ring colors taken from the app theme's interaction settings for one state. A
        ''' color stays transparent when its setting is not enabled.
        ''' </summary>
        Private Structure TileInteractionColors
            Friend Fill As SKColor
            Friend Ring As SKColor
        End Structure

        ''' <summary>
        ''' DRAVOLIOVisualInteractionState holds the normalized state that every other field was resolved
        ''' from.
        ''' </summary>
        Friend Structure TileStateRenderSpec
            Friend DRAVOLIOVisualInteractionState As MelneZaState
            Friend ShadowRect As SKRect
            Friend Overlay As DRAVOLIOVisualInteractionOverlaySpec
            Friend Surface As ResolvedTileSurface
            Friend IconOffsetY As Single
            Friend IconScaleMul As Single
        End Structure

        ''' <summary>Single entry: state + tile theme surface + contract overlay + icon nudge.</summary>
        Friend Shared Function ResolveRenderSpec(
                ctx As JalriRexContext,
                tileTheme As IMASTileTheme,
                contract As DRAVOLIOResolvedComponentContract,
                baseRect As SKRect,
                dpi As Single,
                enabled As Boolean,
                isHover As Boolean,
                isPressed As Boolean,
                isSelected As Boolean) As TileStateRenderSpec

            ' Disabled replaces every other flag, so a disabled tile that is also hovered or
            ' selected resolves as Disabled alone. Otherwise the flags are combined into one mask.
            Dim visualState As MelneZaState = MelneZaState.None
            If Not enabled Then
                visualState = MelneZaState.Disabled
            Else
                If isSelected Then visualState = visualState Or MelneZaState.Selected
                If isPressed Then visualState = visualState Or MelneZaState.Pressed
                If isHover Then visualState = visualState Or MelneZaState.Hovered
            End If

            ' Normalization runs before anything else reads the state. Every helper below switches
            ' on this one value, and those helpers match single state values.
            Dim normalizedState As MelneZaState = MelneZaResolver.NormalizeState(visualState)
            ' A null contract is accepted here: the surface still resolves, and ResolveOverlaySpec
            ' returns an empty overlay.
            If contract IsNot Nothing Then contract.AssertConsumable()

            Dim surface As ResolvedTileSurface = ResolveSurface(ctx, tileTheme, normalizedState)
            Dim overlay As DRAVOLIOVisualInteractionOverlaySpec = ResolveOverlaySpec(ctx, contract, normalizedState)

            Return New TileStateRenderSpec() With {
                .DRAVOLIOVisualInteractionState = normalizedState,
                .ShadowRect = ApplyShadowStateOffset(baseRect, normalizedState, dpi),
                .Overlay = overlay,
                .Surface = surface,
                .IconOffsetY = ResolveIconOffsetY(normalizedState, dpi),
                .IconScaleMul = ResolveIconScaleMul(normalizedState)
                }
        End Function

        Private Shared Function ResolveSurface(
                ctx As JalriRexContext,
                tileTheme As IMASTileTheme,
                state As MelneZaState) As ResolvedTileSurface

            ' Fully transparent default, returned when the context, the tile theme or its surface
            ' is missing.
            Dim resolved As New ResolvedTileSurface() With {
                .BaseTop = SKColors.Transparent,
                .BaseMid = SKColors.Transparent,
                .BaseBottom = SKColors.Transparent,
                .InnerHighlight = SKColors.Transparent,
                .BorderHairline = SKColors.Transparent,
                .BorderInner = SKColors.Transparent
                }

            If ctx Is Nothing OrElse tileTheme Is Nothing OrElse tileTheme.Surface Is Nothing Then
                Return resolved
            End If

            Dim surface As DRAVOLIOTileSurfaceTheme = tileTheme.Surface
            Dim app As IMASAppTheme = ctx.Theme

            Dim base As New ResolvedTileSurface() With {
            .BaseTop = surface.BaseTop,
            .BaseMid = surface.BaseMid,
            .BaseBottom = surface.BaseBottom,
            .InnerHighlight = surface.InnerHighlight,
            .BorderHairline = surface.BorderHairline,
            .BorderInner = surface.BorderInner
            }

            ' Without an app theme there are no interaction colors, so the raw theme surface is
            ' used for every state.
            If app Is Nothing Then Return base

            Dim stateColors As TileInteractionColors =
                ResolveTileInteractionColors(app, state)

            Dim tuning As TileSurfaceAdaptTuning = ResolveTileSurfaceAdaptTuning(state)

            ' The semantic disabled color is passed separately so that the mixing step can use it
            ' when the disabled interaction colors are transparent.
            Return ApplyInteractionSurface(
            base, stateColors, tuning, state, DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Disabled)
        End Function

        Private Shared Function ResolveTileInteractionColors(
                app As IMASAppTheme,
                state As MelneZaState) As TileInteractionColors

            Dim result As New TileInteractionColors() With {
                .Fill = SKColors.Transparent,
                .Ring = SKColors.Transparent
            }

            ' Without interaction settings both colors stay transparent. ApplyInteractionSurface
            ' then keeps the base surface for every state except Disabled.
            If app Is Nothing OrElse DRAVOLIOAppThemeContracts.Foundation(app).Interaction Is Nothing Then Return result

            ' Matches exact state values only. None, or any value not listed here, leaves both
            ' colors transparent.
            Select Case state
                Case MelneZaState.Hovered
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Hover.Fill.Enabled Then result.Fill = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Hover.Fill.Color
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Hover.Ring.Enabled Then result.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Hover.Ring.Color

                Case MelneZaState.Pressed
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Pressed.Fill.Enabled Then result.Fill = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Pressed.Fill.Color
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Pressed.Ring.Enabled Then result.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Pressed.Ring.Color

                Case MelneZaState.Selected
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Selected.Fill.Enabled Then result.Fill = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Selected.Fill.Color
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Selected.Ring.Enabled Then result.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Selected.Ring.Color

                Case MelneZaState.Focused
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Focused.Fill.Enabled Then result.Fill = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Focused.Fill.Color
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Focused.Ring.Enabled Then result.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.Focused.Ring.Color

                ' Disabled has a fill toggle but no ring toggle, so its ring is always the
                ' semantic disabled color.
                Case MelneZaState.Disabled
                    If DRAVOLIOAppThemeContracts.Foundation(app).Interaction.DisabledFill.Enabled Then result.Fill = DRAVOLIOAppThemeContracts.Foundation(app).Interaction.DisabledFill.Color
                    result.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Disabled
            End Select

            Return result
        End Function

        Private Structure TileSurfaceAdaptTuning
            Friend FillStrength As Single
            Friend RingStrength As Single
        End Structure

        ''' <summary>
        ''' Fixed strengths per state. ApplyInteractionSurface multiplies them again by per-layer
        ''' factors, so a hover fill mixes in only 0.16 × 0.18 ≈ 0.029 on the middle stop.
        ''' </summary>
        Private Shared Function ResolveTileSurfaceAdaptTuning(state As MelneZaState) As TileSurfaceAdaptTuning
            Dim t As New TileSurfaceAdaptTuning() With {.FillStrength = 0.0F, .RingStrength = 0.0F}
            Select Case state
                Case MelneZaState.Hovered
                    t.FillStrength = 0.16F
                    t.RingStrength = 0.2F

                Case MelneZaState.Pressed
                    t.FillStrength = 0.22F
                    t.RingStrength = 0.18F

                Case MelneZaState.Selected
                    t.FillStrength = 0.18F
                    t.RingStrength = 0.3F

                Case MelneZaState.Focused
                    t.FillStrength = 0.14F
                    t.RingStrength = 0.24F

                Case MelneZaState.Disabled
                    t.FillStrength = 0.2F
                    t.RingStrength = 0.16F
            End Select

            ' Clamping keeps both strengths within 0 to 1 before they reach the mixing step,
            ' whatever values the table holds.
            t.FillStrength = Clamp01(t.FillStrength)
            t.RingStrength = Clamp01(t.RingStrength)
            Return t
        End Function

        Private Shared Function ApplyInteractionSurface(
                baseSurface As ResolvedTileSurface,
                colors As TileInteractionColors,
                tuning As TileSurfaceAdaptTuning,
                state As MelneZaState,
                disabledColor As SKColor) As ResolvedTileSurface

            ' None returns the theme surface untouched, with no alpha changes.
            If state = MelneZaState.None Then Return baseSurface

            Dim fillStrength As Single = Clamp01(tuning.FillStrength)
            Dim ringStrength As Single = Clamp01(tuning.RingStrength)

            Dim fillC As SKColor = colors.Fill
            Dim ringC As SKColor = colors.Ring

            ' When the theme leaves the disabled fill or ring transparent, a disabled tile falls
            ' back to the semantic disabled color, so disabled tiles are still tinted.
            If state = MelneZaState.Disabled AndAlso fillC.Alpha = 0 Then fillC = disabledColor
            If state = MelneZaState.Disabled AndAlso ringC.Alpha = 0 Then ringC = disabledColor
            ' If both colors are still transparent, nothing is mixed and no alpha is adjusted, so
            ' a state without theme colors looks exactly like the base surface.
            If fillC.Alpha = 0 AndAlso ringC.Alpha = 0 Then Return baseSurface

            Dim top As SKColor = baseSurface.BaseTop
            Dim mid As SKColor = baseSurface.BaseMid
            Dim btm As SKColor = baseSurface.BaseBottom
            Dim innerHi As SKColor = baseSurface.InnerHighlight
            Dim hair As SKColor = baseSurface.BorderHairline
            Dim borderIn As SKColor = baseSurface.BorderInner

            ' Each state mixes the three gradient stops toward the fill and the two borders toward
            ' the ring. Hover, focus and selection add fixed amounts to the border alphas, while
            ' press and disable scale some alphas down by a factor.
            Select Case state
                Case MelneZaState.Hovered
                    top = ColorMath.Mix(top, fillC, fillStrength * 0.14F)
                    mid = ColorMath.Mix(mid, fillC, fillStrength * 0.18F)
                    btm = ColorMath.Mix(btm, fillC, fillStrength * 0.14F)
                    ' The highlight is brightened toward white by a fixed 8% that ignores the
                    ' strengths, then gains 10 alpha, capped at 255.
                    innerHi = ColorMath.WithAlpha(ColorMath.Mix(innerHi, SKColors.White, 0.08F), ClampByte(innerHi.Alpha + 10))
                    hair = ColorMath.WithAlpha(ColorMath.Mix(hair, ringC, ringStrength * 0.42F), ClampByte(hair.Alpha + 12))
                    borderIn = ColorMath.WithAlpha(ColorMath.Mix(borderIn, ringC, ringStrength * 0.26F), ClampByte(borderIn.Alpha + 10))

                Case MelneZaState.Pressed
                    top = ColorMath.Mix(top, fillC, fillStrength * 0.14F)
                    mid = ColorMath.Mix(mid, fillC, fillStrength * 0.2F)
                    btm = ColorMath.Mix(btm, fillC, fillStrength * 0.24F)
                    ' Press pulls the highlight toward the top stop, which is already tinted, and
                    ' scales its alpha: an alpha of 200 becomes CInt(144.0) = 144.
                    innerHi = ColorMath.WithAlpha(ColorMath.Mix(innerHi, top, 0.18F), ClampByte(CInt(innerHi.Alpha * 0.72F)))
                    hair = ColorMath.WithAlpha(ColorMath.Mix(hair, ringC, ringStrength * 0.34F), ClampByte(hair.Alpha + 8))
                    borderIn = ColorMath.WithAlpha(ColorMath.Mix(borderIn, ringC, ringStrength * 0.2F), ClampByte(CInt(borderIn.Alpha * 0.84F)))

                Case MelneZaState.Selected
                    top = ColorMath.Mix(top, fillC, fillStrength * 0.12F)
                    mid = ColorMath.Mix(mid, fillC, fillStrength * 0.22F)
                    btm = ColorMath.Mix(btm, fillC, fillStrength * 0.2F)
                    innerHi = ColorMath.WithAlpha(ColorMath.Mix(innerHi, fillC, fillStrength * 0.12F), ClampByte(innerHi.Alpha + 6))
                    ' Selection applies the strongest ring pull: 0.3 × 0.56 ≈ 0.168 on the
                    ' hairline, plus 20 alpha.
                    hair = ColorMath.WithAlpha(ColorMath.Mix(hair, ringC, ringStrength * 0.56F), ClampByte(hair.Alpha + 20))
                    borderIn = ColorMath.WithAlpha(ColorMath.Mix(borderIn, ringC, ringStrength * 0.4F), ClampByte(borderIn.Alpha + 22))

                Case MelneZaState.Focused
                    top = ColorMath.Mix(top, fillC, fillStrength * 0.12F)
                    mid = ColorMath.Mix(mid, fillC, fillStrength * 0.16F)
                    btm = ColorMath.Mix(btm, fillC, fillStrength * 0.14F)
                    innerHi = ColorMath.WithAlpha(ColorMath.Mix(innerHi, SKColors.White, 0.06F), ClampByte(innerHi.Alpha + 8))
                    hair = ColorMath.WithAlpha(ColorMath.Mix(hair, ringC, ringStrength * 0.48F), ClampByte(hair.Alpha + 14))
                    borderIn = ColorMath.WithAlpha(ColorMath.Mix(borderIn, ringC, ringStrength * 0.3F), ClampByte(borderIn.Alpha + 12))

                Case MelneZaState.Disabled
                    top = ColorMath.Mix(top, fillC, fillStrength * 0.18F)
                    mid = ColorMath.Mix(mid, fillC, fillStrength * 0.22F)
                    btm = ColorMath.Mix(btm, fillC, fillStrength * 0.24F)
                    ' The disabled highlight keeps its color and only fades: an alpha of 100
                    ' becomes CInt(42.0) = 42.
                    innerHi = ColorMath.WithAlpha(innerHi, ClampByte(CInt(innerHi.Alpha * 0.42F)))
                    hair = ColorMath.WithAlpha(ColorMath.Mix(hair, ringC, ringStrength * 0.3F), ClampByte(CInt(hair.Alpha * 0.65F)))
                    borderIn = ColorMath.WithAlpha(ColorMath.Mix(borderIn, ringC, ringStrength * 0.34F), ClampByte(CInt(borderIn.Alpha * 0.58F)))
            End Select

            Return New ResolvedTileSurface() With {
            .BaseTop = top,
            .BaseMid = mid,
            .BaseBottom = btm,
            .InnerHighlight = innerHi,
            .BorderHairline = hair,
            .BorderInner = borderIn
            }
        End Function

        Private Shared Function ResolveOverlaySpec(
                ctx As JalriRexContext,
                contract As DRAVOLIOResolvedComponentContract,
                state As MelneZaState) As DRAVOLIOVisualInteractionOverlaySpec

            ' An idle tile gets an overlay with both fill and ring switched off instead of one
            ' built by MelneZaResolver.
            If state = MelneZaState.None Then Return EmptyOverlaySpec()
            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse contract Is Nothing Then Return EmptyOverlaySpec()

            ' The contract is checked again here, just before it is handed to the builder, because
            ' this method can be reached with a contract that ResolveRenderSpec did not check.
            contract.AssertConsumable()

            ' The intent is always Normal, and the normalized state is passed through unchanged.
            Return MelneZaResolver.Build(
                    contract,
                    state,
                    ctx.Theme,
                    DRAVOLIOVisualInteractionIntent.Normal)
        End Function

        ''' <summary>
        ''' Overlay with fill and ring switched off, transparent colors, no extra insets, SrcOver
        ''' blending and state None.
        ''' </summary>
        Private Shared Function EmptyOverlaySpec() As DRAVOLIOVisualInteractionOverlaySpec
            Return New DRAVOLIOVisualInteractionOverlaySpec() With {
                .FillEnabled = False,
                .RingEnabled = False,
                .Fill = SKColors.Transparent,
                .Ring = SKColors.Transparent,
                .FillBlendMode = SKBlendMode.SrcOver,
                .ExtraFillInsetPx = 0.0F,
                .ExtraRingInsetPx = 0.0F,
                .Shape = DRAVOLIOVisualInteractionOverlayShape.Closed,
                .State = MelneZaState.None
                }
        End Function

        ''' <summary>
        ''' Moves the shadow vertically only, so its width and height stay the same. At dpi 2, hover
        ''' raises it by 1.1 px and press lowers it by 1.5 px, since negative Y points up in Skia.
        ''' </summary>
        Private Shared Function ApplyShadowStateOffset(
                baseRect As SKRect,
                state As MelneZaState,
                dpi As Single) As SKRect

            Dim offsetY As Single = 0.0F
            Select Case state
                Case MelneZaState.Hovered
                    offsetY = -0.55F * dpi
                Case MelneZaState.Pressed
                    offsetY = 0.75F * dpi
                Case MelneZaState.Selected
                    offsetY = -0.15F * dpi
                Case Else
                    offsetY = 0.0F
            End Select

            Return New SKRect(
                baseRect.Left,
                baseRect.Top + offsetY,
                baseRect.Right,
                baseRect.Bottom + offsetY)
        End Function

        ''' <summary>
        ''' Moves in the same direction as the shadow but by less: at dpi 2, hover raises the icon
        ''' 0.4 px and press lowers it 0.9 px. Focused and Disabled leave it in place.
        ''' </summary>
        Private Shared Function ResolveIconOffsetY(state As MelneZaState, dpi As Single) As Single
            Select Case state
                Case MelneZaState.Hovered
                    Return -0.2F * dpi
                Case MelneZaState.Pressed
                    Return 0.45F * dpi
                Case MelneZaState.Selected
                    Return -0.1F * dpi
                Case Else
                    Return 0.0F
            End Select
        End Function

        ''' <summary>
        ''' Hover grows the icon by 2% and selection by 1%, while press shrinks it by 1.5%. Every
        ''' other state keeps a scale of 1.
        ''' </summary>
        Private Shared Function ResolveIconScaleMul(state As MelneZaState) As Single
            Select Case state
                Case MelneZaState.Hovered
                    Return 1.02F
                Case MelneZaState.Pressed
                    Return 0.985F
                Case MelneZaState.Selected
                    Return 1.01F
                Case Else
                    Return 1.0F
            End Select
        End Function

        ''' <summary>
        ''' NaN and infinity map to 0 rather than to either bound.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

        ''' <summary>
        ''' Keeps alpha arithmetic in byte range: 250 + 20 gives 255, and any negative result gives
        ''' 0.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)
        End Function

    End Class

End Namespace
