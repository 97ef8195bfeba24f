' Computes how a button body looks in one interaction state: layered surface colours, an
' interaction overlay and a shadow rectangle moved vertically. Resolve collapses the button state
' into one state and builds a base surface. Danger buttons take theirs from semantic colours;
' others take it from the button theme or foundation surface colours, plus an optional default
' accent. A danger or per-personality state rule then adjusts that surface. The overlay follows
' its own path: the resolver builds it, interaction theme colours recolour it, then danger or
' personality rules set alphas and blend modes. A missing context, contract or theme yields a
' transparent, stateless result.
Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.Architecture
Imports ZenleNor.General
Imports ZenleNor.Values

Namespace ZenleNor.Components

    ''' <summary>
    ''' Holds only Shared members, and the private constructor below prevents instances, so every
    ''' call goes through the class name.
    ''' </summary>
    Friend NotInheritable Class ButtonSurfacePolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Bundles everything Resolve produces for one draw; the state field is the collapsed state
        ''' the other three were derived from, so a painter can branch on it without recomputing it.
        ''' </summary>
        Friend Structure ButtonSurfaceVisualResult
            Friend DRAVOLIOVisualInteractionState As MelneZaState
            ''' <summary>
            ''' The surface after the base, default accent and state rules have all been applied.
            ''' </summary>
            Friend Surface As DRAVOLIOButtonSurfaceTheme
            ''' <summary>
            ''' The overlay after the resolver, theme recolouring and the danger or personality
            ''' overrides.
            ''' </summary>
            Friend Overlay As DRAVOLIOVisualInteractionOverlaySpec
            ''' <summary>
            ''' Always the same size as the caller's baseRect, only moved up or down by
            ''' ResolveShadowRect.
            ''' </summary>
            Friend ShadowRect As SKRect
        End Structure

        ''' <summary>
        ''' isSelected is folded into the state before anything else, so a selected button is
        ''' handled through the Selected branches of each rule rather than through a separate flag.
        ''' The state surface step reads the base surface, so it must run after it; the overlay and
        ''' shadow read only the collapsed state and the inputs.
        ''' </summary>
        Friend Shared Function Resolve(ctx As JalriRexContext,
                                       personality As DRAVOLIOButtonPersonality,
                                       intent As DRAVOLIOButtonIntent,
                                       isDefault As Boolean,
                                       state As DRAVOLIOButtonState,
                                       contract As DRAVOLIOResolvedComponentContract,
                                       isSelected As Boolean,
                                       baseRect As SKRect,
                                       dpi As Single) As ButtonSurfaceVisualResult

            ' Built before any checks so that each early return hands back the same value: state
            ' None, a transparent surface, an empty overlay and an unmoved shadow.
            Dim fallback = CreateFallback(baseRect)

            If ctx Is Nothing OrElse contract Is Nothing Then
                Return fallback
            End If

            ' Runs only after the Nothing check because the contract is dereferenced here; nothing
            ' in Resolve catches an exception it raises, so any exception propagates to the
            ' caller.
            contract.AssertConsumable()

            Dim app = ctx.Theme
            If app Is Nothing Then
                Return fallback
            End If

            ' Reduces the button state plus selection to one MelneZaState. Every later Select Case
            ' compares single values, so a value matching no Case leaves that rule's defaults in
            ' place.
            Dim visualState = ButtonPolicyDefaults.DominantState(
            MelneZaResolver.NormalizeState(state.ToMelneZaState(isSelected)))

            ' The base surface comes first and the state step reads its colours, so swapping these
            ' two lines would discard the state changes.
            Dim surface = ResolveBaseSurface(ctx, app, personality, intent, visualState, isDefault)
            surface = ApplyStateSurface(surface, app, personality, intent, visualState)
            ' Neither the overlay nor the shadow reads the surface computed above.
            Dim overlay = ResolveOverlay(ctx, app, contract, personality, intent, visualState)
            Dim shadowRect = ResolveShadowRect(baseRect, personality, visualState, dpi)

            Return New ButtonSurfaceVisualResult With {
                .DRAVOLIOVisualInteractionState = visualState,
                .Surface = surface,
                .Overlay = overlay,
                .ShadowRect = shadowRect
            }
        End Function

        ''' <summary>
        ''' Danger intent short-circuits: its surface comes only from semantic colours, ignores
        ''' ctx.ButtonTheme, and never receives the default accent, because the return happens
        ''' before the isDefault check.
        ''' </summary>
        Private Shared Function ResolveBaseSurface(ctx As JalriRexContext,
                                               app As IMASAppTheme,
                                               personality As DRAVOLIOButtonPersonality,
                                               intent As DRAVOLIOButtonIntent,
                                               state As MelneZaState,
                                               isDefault As Boolean) As DRAVOLIOButtonSurfaceTheme
            If intent = DRAVOLIOButtonIntent.Danger Then
                Return ResolveDangerBaseSurface(app, personality, state)
            End If

            Dim surface As DRAVOLIOButtonSurfaceTheme = Nothing
            Dim btnTheme = ctx.ButtonTheme
            If btnTheme IsNot Nothing Then
                surface = btnTheme.Surface(personality, intent)
            Else
                ' Without a button theme, a surface is assembled from foundation colours in the
                ' constructor's order. The fills come from SurfaceTop and SurfaceMid, followed by
                ' both borders. InverseText at alpha 40 serves as the inner highlight and
                ' PrimaryText at 26 as the inner shade. The material wash follows, then
                ' InverseText at 12 and 14 for the body glow and top sheen.
                surface = New DRAVOLIOButtonSurfaceTheme(
                DRAVOLIOAppThemeContracts.Foundation(app).Surface.SurfaceTop,
                DRAVOLIOAppThemeContracts.Foundation(app).Surface.SurfaceMid,
                DRAVOLIOAppThemeContracts.Foundation(app).Surface.BorderOuter,
                DRAVOLIOAppThemeContracts.Foundation(app).Surface.BorderInner,
                DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText.WithAlpha(40),
                DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText.WithAlpha(26),
                DRAVOLIOAppThemeContracts.Foundation(app).Surface.MaterialWash,
                DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText.WithAlpha(12),
                DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText.WithAlpha(14))
            End If

            ' The accent is applied before any state rule, so a hovered default DRAVOLIO button
            ' gets the hover floors on top of borders that are already tinted.
            If isDefault Then surface = ApplyDefaultAccent(surface, app, personality)
            Return surface
        End Function

        ''' <summary>
        ''' Danger is checked before personality, so every personality shares one danger state
        ''' table. Only DRAVOLIO and Tal have non-danger state rules.
        ''' </summary>
        Private Shared Function ApplyStateSurface(surface As DRAVOLIOButtonSurfaceTheme,
                                              app As IMASAppTheme,
                                              personality As DRAVOLIOButtonPersonality,
                                              intent As DRAVOLIOButtonIntent,
                                              state As MelneZaState) As DRAVOLIOButtonSurfaceTheme
            If app Is Nothing Then Return surface
            ' An idle button keeps the base or accented colours with no state mix at all.
            If state = MelneZaState.None Then Return surface

            If intent = DRAVOLIOButtonIntent.Danger Then
                Return ApplyDangerStateSurface(surface, app, personality, state)
            End If

            Select Case personality
                Case DRAVOLIOButtonPersonality.DRAVOLIO
                    Return ApplyDravolioStateSurface(surface, app, state)

                Case DRAVOLIOButtonPersonality.Tal
                    Return ApplyTalStateSurface(surface, app, state)

                ' Personalities other than DRAVOLIO and Tal receive no state-specific surface. Their
                ' interaction feedback comes only from the overlay.
                Case Else
                    Return surface
            End Select
        End Function

        Private Shared Function ApplyDravolioStateSurface(surface As DRAVOLIOButtonSurfaceTheme,
                                                 app As IMASAppTheme,
                                                 state As MelneZaState) As DRAVOLIOButtonSurfaceTheme
            ' DRAVOLIO state rules are nudges: small mixes plus MaxAlpha floors on most layers, so
            ' hover, select and focus never reduce a strong theme alpha. Pressed instead scales
            ' the highlight, glow and sheen down. If any of the three foundation groups is
            ' missing, the surface comes back unchanged, even for states that do not use that
            ' group.
            If DRAVOLIOAppThemeContracts.Foundation(app).TextColors Is Nothing OrElse
           DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing OrElse
           DRAVOLIOAppThemeContracts.Foundation(app).Neutrals Is Nothing Then
                Return surface
            End If

            Dim inverse = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText
            Dim primary = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText
            Dim info = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Info

            ' Each layer is copied into a local so a branch can change some layers and leave the
            ' rest as the theme gave them; a state without a branch rebuilds the surface with the
            ' same colours.
            Dim fillTop = surface.FillTop
            Dim fillBottom = surface.FillBottom
            Dim borderOuter = surface.BorderOuter
            Dim borderInner = surface.BorderInner
            Dim innerHighlight = surface.InnerHighlight
            Dim innerShade = surface.InnerShade
            Dim materialWash = surface.MaterialWash
            Dim bodyGlow = surface.BodyGlow
            Dim topSheen = surface.TopSheen

            Select Case state
                Case MelneZaState.Hovered
                    ' Hover shifts the top fill slightly more than the bottom. The other layers
                    ' apply WithAlpha after Mix, so the mixed alpha is replaced by the floor: an
                    ' outer border at alpha 100 ends at 150, while one at 200 stays at 200.
                    fillTop = ColorMath.Mix(fillTop, inverse, 0.035F)
                    fillBottom = ColorMath.Mix(fillBottom, inverse, 0.018F)

                    borderOuter = ColorMath.Mix(borderOuter, inverse, 0.055F).WithAlpha(MaxAlpha(borderOuter.Alpha, 150))
                    borderInner = ColorMath.Mix(borderInner, inverse, 0.04F).WithAlpha(MaxAlpha(borderInner.Alpha, 120))
                    innerHighlight = ColorMath.Mix(innerHighlight, inverse, 0.1F).WithAlpha(MaxAlpha(innerHighlight.Alpha, 82))
                    ' Inner shade is the only layer hover weakens: alpha 100 becomes
                    ' ScaleAlpha(100, 0.88) = 88.
                    innerShade = innerShade.WithAlpha(ScaleAlpha(innerShade.Alpha, 0.88F))
                    materialWash = ColorMath.Mix(materialWash, inverse, 0.16F).WithAlpha(MaxAlpha(materialWash.Alpha, 44))
                    bodyGlow = ColorMath.Mix(bodyGlow, inverse, 0.28F).WithAlpha(MaxAlpha(bodyGlow.Alpha, 46))
                    topSheen = ColorMath.Mix(topSheen, inverse, 0.18F).WithAlpha(MaxAlpha(topSheen.Alpha, 52))

                Case MelneZaState.Pressed
                    ' Pressed mixes with PrimaryText, the bottom fill more strongly (0.14) than
                    ' the top (0.08). The highlight, glow and sheen are scaled, so a highlight at
                    ' 150 becomes 108 with 0.72; the inner shade is instead floored at 82 and
                    ' mixed with PrimaryText.
                    fillTop = ColorMath.Mix(fillTop, primary, 0.08F)
                    fillBottom = ColorMath.Mix(fillBottom, primary, 0.14F)

                    borderOuter = ColorMath.Mix(borderOuter, primary, 0.11F).WithAlpha(MaxAlpha(borderOuter.Alpha, 170))
                    borderInner = ColorMath.Mix(borderInner, primary, 0.06F).WithAlpha(MaxAlpha(borderInner.Alpha, 118))
                    innerHighlight = innerHighlight.WithAlpha(ScaleAlpha(innerHighlight.Alpha, 0.72F))
                    innerShade = ColorMath.Mix(innerShade, primary, 0.2F).WithAlpha(MaxAlpha(innerShade.Alpha, 82))
                    materialWash = ColorMath.Mix(materialWash, primary, 0.12F).WithAlpha(MaxAlpha(materialWash.Alpha, 36))
                    bodyGlow = bodyGlow.WithAlpha(ScaleAlpha(bodyGlow.Alpha, 0.7F))
                    topSheen = topSheen.WithAlpha(ScaleAlpha(topSheen.Alpha, 0.62F))

                Case MelneZaState.Selected
                    ' Selected uses the Info semantic colour for the fills, outer border and wash,
                    ' and InverseText for the inner border and glow; the inner shade keeps its
                    ' theme value.
                    fillTop = ColorMath.Mix(fillTop, info, 0.055F)
                    fillBottom = ColorMath.Mix(fillBottom, info, 0.08F)

                    borderOuter = ColorMath.Mix(borderOuter, info, 0.16F).WithAlpha(MaxAlpha(borderOuter.Alpha, 176))
                    borderInner = ColorMath.Mix(borderInner, inverse, 0.07F).WithAlpha(MaxAlpha(borderInner.Alpha, 128))
                    innerHighlight = innerHighlight.WithAlpha(MaxAlpha(innerHighlight.Alpha, 86))
                    materialWash = ColorMath.Mix(materialWash, info, 0.18F).WithAlpha(MaxAlpha(materialWash.Alpha, 52))
                    bodyGlow = ColorMath.Mix(bodyGlow, inverse, 0.16F).WithAlpha(MaxAlpha(bodyGlow.Alpha, 42))
                    topSheen = topSheen.WithAlpha(MaxAlpha(topSheen.Alpha, 48))

                Case MelneZaState.Focused
                    ' Focused leaves both fills, the inner highlight, shade and wash alone and
                    ' reworks only the borders, glow and sheen, mixing the outer border and glow
                    ' with FocusStrong.
                    borderOuter = ColorMath.Mix(
                    borderOuter,
                    DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong,
                    0.18F).WithAlpha(MaxAlpha(borderOuter.Alpha, 174))
                    borderInner = ColorMath.Mix(borderInner, inverse, 0.045F).WithAlpha(MaxAlpha(borderInner.Alpha, 118))
                    bodyGlow = ColorMath.Mix(
                    bodyGlow,
                    DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong,
                    0.12F).WithAlpha(MaxAlpha(bodyGlow.Alpha, 34))
                    topSheen = topSheen.WithAlpha(MaxAlpha(topSheen.Alpha, 34))

                Case MelneZaState.Disabled
                    ' Disabled is the only DRAVOLIO branch that sets alphas outright, so it can
                    ' lower them: an outer border at 200 drops to 118. The fills are mixed with
                    ' Neutrals.Surface2, and this branch matches the Tal Disabled branch value for
                    ' value.
                    fillTop = ColorMath.Mix(fillTop, DRAVOLIOAppThemeContracts.Foundation(app).Neutrals.Surface2, 0.28F)
                    fillBottom = ColorMath.Mix(fillBottom, DRAVOLIOAppThemeContracts.Foundation(app).Neutrals.Surface2, 0.34F)
                    borderOuter = ColorMath.Mix(borderOuter, DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Disabled, 0.32F).WithAlpha(118)
                    borderInner = borderInner.WithAlpha(105)
                    innerHighlight = innerHighlight.WithAlpha(52)
                    innerShade = innerShade.WithAlpha(34)
                    materialWash = materialWash.WithAlpha(28)
                    bodyGlow = bodyGlow.WithAlpha(18)
                    topSheen = topSheen.WithAlpha(24)
            End Select

            ' The input surface is only read, never written; the result is a new theme built from
            ' the locals in constructor order.
            Return New DRAVOLIOButtonSurfaceTheme(
        fillTop,
        fillBottom,
        borderOuter,
        borderInner,
        innerHighlight,
        innerShade,
        materialWash,
        bodyGlow,
        topSheen)
        End Function

        Private Shared Function ApplyTalStateSurface(surface As DRAVOLIOButtonSurfaceTheme,
                                                 app As IMASAppTheme,
                                                 state As MelneZaState) As DRAVOLIOButtonSurfaceTheme
            ' Unlike DRAVOLIO, Tal assigns fixed alphas in every state, so the theme's alphas for these
            ' layers are replaced rather than floored. Pressed drops body glow to 12 and top sheen
            ' to 18 whatever they were before.
            If DRAVOLIOAppThemeContracts.Foundation(app).TextColors Is Nothing OrElse
           DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing OrElse
           DRAVOLIOAppThemeContracts.Foundation(app).Neutrals Is Nothing Then
                Return surface
            End If

            Dim inverse = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText
            Dim primary = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText
            Dim info = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Info

            Dim fillTop = surface.FillTop
            Dim fillBottom = surface.FillBottom
            Dim borderOuter = surface.BorderOuter
            Dim borderInner = surface.BorderInner
            Dim innerHighlight = surface.InnerHighlight
            Dim innerShade = surface.InnerShade
            Dim materialWash = surface.MaterialWash
            Dim bodyGlow = surface.BodyGlow
            Dim topSheen = surface.TopSheen

            Select Case state
                Case MelneZaState.Hovered
                    ' Tal hover lifts the top fill far more than DRAVOLIO does (0.16 against
                    ' 0.035) and changes only the outer border's alpha, keeping its colour.
                    fillTop = ColorMath.Mix(fillTop, inverse, 0.16F)
                    fillBottom = ColorMath.Mix(fillBottom, inverse, 0.05F)
                    borderOuter = borderOuter.WithAlpha(212)
                    borderInner = ColorMath.Mix(borderInner, inverse, 0.16F).WithAlpha(218)
                    innerHighlight = ColorMath.Mix(innerHighlight, inverse, 0.18F).WithAlpha(150)
                    ' The inner shade gets a tiny PrimaryText mix and alpha 54, and the wash is
                    ' mixed with Info, which DRAVOLIO hover does not use.
                    innerShade = ColorMath.Mix(innerShade, primary, 0.02F).WithAlpha(54)
                    materialWash = ColorMath.Mix(materialWash, info, 0.18F).WithAlpha(42)
                    bodyGlow = ColorMath.Mix(bodyGlow, inverse, 0.24F).WithAlpha(52)
                    topSheen = ColorMath.Mix(topSheen, inverse, 0.2F).WithAlpha(72)

                Case MelneZaState.Pressed
                    ' Pressed mixes with PrimaryText at roughly double the DRAVOLIO weights and
                    ' sets a near-opaque outer border (245) and a strong inner shade (128).
                    fillTop = ColorMath.Mix(fillTop, primary, 0.16F)
                    fillBottom = ColorMath.Mix(fillBottom, primary, 0.28F)
                    borderOuter = ColorMath.Mix(borderOuter, primary, 0.26F).WithAlpha(245)
                    borderInner = ColorMath.Mix(borderInner, primary, 0.1F).WithAlpha(145)
                    innerHighlight = innerHighlight.WithAlpha(64)
                    innerShade = ColorMath.Mix(innerShade, primary, 0.32F).WithAlpha(128)
                    materialWash = ColorMath.Mix(materialWash, primary, 0.18F).WithAlpha(34)
                    bodyGlow = bodyGlow.WithAlpha(12)
                    topSheen = topSheen.WithAlpha(18)

                Case MelneZaState.Selected
                    ' Selected mixes with Info at 0.16 to 0.34 across the fills, outer border and
                    ' wash; the inner shade keeps its theme value.
                    fillTop = ColorMath.Mix(fillTop, info, 0.16F)
                    fillBottom = ColorMath.Mix(fillBottom, info, 0.22F)
                    borderOuter = ColorMath.Mix(borderOuter, info, 0.34F).WithAlpha(242)
                    borderInner = ColorMath.Mix(borderInner, inverse, 0.2F).WithAlpha(215)
                    innerHighlight = innerHighlight.WithAlpha(142)
                    materialWash = ColorMath.Mix(materialWash, info, 0.32F).WithAlpha(68)
                    bodyGlow = ColorMath.Mix(bodyGlow, inverse, 0.26F).WithAlpha(60)
                    topSheen = topSheen.WithAlpha(74)

                Case MelneZaState.Focused
                    ' Unlike DRAVOLIO, Tal focus also nudges both fills slightly toward
                    ' InverseText and sets the inner highlight to 92, while the shade and wash
                    ' stay as given.
                    fillTop = ColorMath.Mix(fillTop, inverse, 0.025F)
                    fillBottom = ColorMath.Mix(fillBottom, inverse, 0.01F)
                    borderOuter = ColorMath.Mix(
                    borderOuter,
                    DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong,
                    0.14F).WithAlpha(190)
                    borderInner = ColorMath.Mix(borderInner, inverse, 0.06F).WithAlpha(155)
                    innerHighlight = innerHighlight.WithAlpha(92)
                    bodyGlow = ColorMath.Mix(
                    bodyGlow,
                    DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong,
                    0.06F).WithAlpha(28)
                    topSheen = topSheen.WithAlpha(30)

                Case MelneZaState.Disabled
                    ' Identical to the DRAVOLIO Disabled branch, so both personalities dim a
                    ' disabled button in the same way.
                    fillTop = ColorMath.Mix(fillTop, DRAVOLIOAppThemeContracts.Foundation(app).Neutrals.Surface2, 0.28F)
                    fillBottom = ColorMath.Mix(fillBottom, DRAVOLIOAppThemeContracts.Foundation(app).Neutrals.Surface2, 0.34F)
                    borderOuter = ColorMath.Mix(borderOuter, DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Disabled, 0.32F).WithAlpha(118)
                    borderInner = borderInner.WithAlpha(105)
                    innerHighlight = innerHighlight.WithAlpha(52)
                    innerShade = innerShade.WithAlpha(34)
                    materialWash = materialWash.WithAlpha(28)
                    bodyGlow = bodyGlow.WithAlpha(18)
                    topSheen = topSheen.WithAlpha(24)
            End Select

            Return New DRAVOLIOButtonSurfaceTheme(
        fillTop,
        fillBottom,
        borderOuter,
        borderInner,
        innerHighlight,
        innerShade,
        materialWash,
        bodyGlow,
        topSheen)
        End Function

        Private Shared Function ApplyDefaultAccent(surface As DRAVOLIOButtonSurfaceTheme,
                                               app As IMASAppTheme,
                                               personality As DRAVOLIOButtonPersonality) As DRAVOLIOButtonSurfaceTheme
            ' A missing Semantics group or an Info colour with zero alpha leaves the surface
            ' unchanged. Personalities other than Tal take the DRAVOLIO-strength mixes.
            If DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing Then Return surface
            Dim info = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Info
            If info.Alpha = 0 Then Return surface

            ' Tal gets a weaker tint than DRAVOLIO, for example 0.08 against 0.12 on the outer border.
            ' Only the two borders and the material wash are tinted; fills, highlights, shade,
            ' glow and sheen pass through unchanged.
            Dim borderMix As Single = If(personality = DRAVOLIOButtonPersonality.Tal, 0.08F, 0.12F)
            Dim innerBorderMix As Single = If(personality = DRAVOLIOButtonPersonality.Tal, 0.05F, 0.08F)
            Dim acrylicMix As Single = If(personality = DRAVOLIOButtonPersonality.Tal, 0.015F, 0.02F)

            ' Alphas are not reset after mixing, unlike in the state rules, so the tinted borders
            ' and wash keep whatever alpha ColorMath.Mix yields from the surface and Info colours.
            Return New DRAVOLIOButtonSurfaceTheme(
         surface.FillTop,
         surface.FillBottom,
         ColorMath.Mix(surface.BorderOuter, info, borderMix),
         ColorMath.Mix(surface.BorderInner, info, innerBorderMix),
         surface.InnerHighlight,
         surface.InnerShade,
         ColorMath.Mix(surface.MaterialWash, info, acrylicMix),
         surface.BodyGlow,
         surface.TopSheen)
        End Function

        ''' <summary>
        ''' A None state, missing app or missing contract yields the empty overlay spec, so an idle
        ''' button draws no overlay even when every other input is valid.
        ''' </summary>
        Private Shared Function ResolveOverlay(ctx As JalriRexContext,
                                           app As IMASAppTheme,
                                           contract As DRAVOLIOResolvedComponentContract,
                                           personality As DRAVOLIOButtonPersonality,
                                           intent As DRAVOLIOButtonIntent,
                                           state As MelneZaState) As DRAVOLIOVisualInteractionOverlaySpec
            If state = MelneZaState.None Then
                Return ButtonPolicyDefaults.EmptyOverlaySpec()
            End If

            If app Is Nothing Then
                Return ButtonPolicyDefaults.EmptyOverlaySpec()
            End If

            If contract Is Nothing Then
                Return ButtonPolicyDefaults.EmptyOverlaySpec()
            End If

            contract.AssertConsumable()

            ' The resolver receives only a two-way intent: Danger maps to Danger, and every other
            ' button intent maps to Neutral.
            Dim overlay = MelneZaResolver.Build(
            contract,
            state,
            app,
            If(intent = DRAVOLIOButtonIntent.Danger, DRAVOLIOVisualInteractionIntent.Danger, DRAVOLIOVisualInteractionIntent.Neutral))

            ' Nothing when there is no context or button theme, in which case
            ' ApplyThemeOverlayColors returns the resolver's colours untouched.
            Dim interactionTheme = ResolveInteractionTheme(ctx, personality, intent)
            ' Theme recolouring runs before the danger and personality overrides. DRAVOLIO overrides
            ' only reset alpha and blend mode, so the theme RGB survives. Tal and danger overrides
            ' assign whole colours for the states they handle, which replaces the theme colour in
            ' those states.
            overlay = ApplyThemeOverlayColors(overlay, interactionTheme, intent, state)

            ' Danger overrides win over personality, so a danger Tal button uses
            ' ApplyDangerOverlay and never ApplyTalOverlay. Personalities other than DRAVOLIO and
            ' Tal keep the resolver spec with the theme colours.
            If intent = DRAVOLIOButtonIntent.Danger Then
                Return ApplyDangerOverlay(overlay, app, state)
            End If

            Select Case personality
                Case DRAVOLIOButtonPersonality.DRAVOLIO
                    Return ApplyDravolioOverlay(overlay, app, state)

                Case DRAVOLIOButtonPersonality.Tal
                    Return ApplyTalOverlay(overlay, app, state)

                Case Else
                    Return overlay
            End Select
        End Function

        ''' <summary>
        ''' Recolours the fill and ring per state, picking the Danger variant of each theme colour
        ''' for danger buttons. Disabled has no danger variant: both intents use DisabledFill, and
        ''' the ring is cleared to transparent, which drops the resolver's ring alpha as well. A
        ''' state without a branch returns the spec unchanged.
        ''' </summary>
        Private Shared Function ApplyThemeOverlayColors(spec As DRAVOLIOVisualInteractionOverlaySpec,
                                                    interactionTheme As DRAVOLIOButtonInteractionTheme,
                                                    intent As DRAVOLIOButtonIntent,
                                                    state As MelneZaState) As DRAVOLIOVisualInteractionOverlaySpec
            If interactionTheme Is Nothing Then Return spec

            Select Case state
                Case MelneZaState.Hovered
                    If intent = DRAVOLIOButtonIntent.Danger Then
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DangerHoverFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.DangerHoverRing)
                    Else
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.HoverFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.HoverRing)
                    End If

                Case MelneZaState.Pressed
                    If intent = DRAVOLIOButtonIntent.Danger Then
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DangerPressedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.DangerPressedRing)
                    Else
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.PressedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.PressedRing)
                    End If

                Case MelneZaState.Selected
                    If intent = DRAVOLIOButtonIntent.Danger Then
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DangerSelectedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.DangerSelectedRing)
                    Else
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.SelectedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.SelectedRing)
                    End If

                Case MelneZaState.Focused
                    If intent = DRAVOLIOButtonIntent.Danger Then
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DangerFocusedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.DangerFocusedRing)
                    Else
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.FocusedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.FocusedRing)
                    End If

                Case MelneZaState.Disabled
                    spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DisabledFill)
                    spec.Ring = SKColors.Transparent
            End Select

            Return spec
        End Function

        ''' <summary>
        ''' Keeps the theme-recoloured RGB and replaces the alpha, enable flags and blend mode per
        ''' state. Hover and press share a fill alpha of 42 but differ in blend: SrcOver paints the
        ''' fill over the surface, Multiply under press can only darken, and Screen under selection
        ''' can only lighten.
        ''' </summary>
        Private Shared Function ApplyDravolioOverlay(spec As DRAVOLIOVisualInteractionOverlaySpec,
                                            app As IMASAppTheme,
                                            state As MelneZaState) As DRAVOLIOVisualInteractionOverlaySpec
            Select Case state
                Case MelneZaState.Hovered
                    spec.FillEnabled = True
                    spec.Fill = spec.Fill.WithAlpha(42)
                    spec.RingEnabled = True
                    spec.Ring = spec.Ring.WithAlpha(54)
                    spec.FillBlendMode = SKBlendMode.SrcOver

                Case MelneZaState.Pressed
                    spec.FillEnabled = True
                    spec.Fill = spec.Fill.WithAlpha(42)
                    spec.RingEnabled = True
                    spec.Ring = spec.Ring.WithAlpha(46)
                    spec.FillBlendMode = SKBlendMode.Multiply

                Case MelneZaState.Selected
                    spec.FillEnabled = True
                    spec.Fill = spec.Fill.WithAlpha(38)
                    spec.RingEnabled = True
                    spec.Ring = spec.Ring.WithAlpha(52)
                    spec.FillBlendMode = SKBlendMode.Screen

                Case MelneZaState.Focused
                    ' Focus is shown by the ring alone, at the strongest DRAVOLIO ring alpha of
                    ' 72; the fill is switched off and cleared.
                    spec.FillEnabled = False
                    spec.Fill = SKColors.Transparent
                    spec.RingEnabled = True
                    spec.Ring = spec.Ring.WithAlpha(72)
                    spec.FillBlendMode = SKBlendMode.SrcOver

                Case MelneZaState.Disabled
                    ' Disabled keeps a faint fill at alpha 14 and switches the ring off,
                    ' consistent with the transparent ring ApplyThemeOverlayColors already set.
                    spec.FillEnabled = True
                    spec.Fill = spec.Fill.WithAlpha(14)
                    spec.RingEnabled = False
                    spec.Ring = SKColors.Transparent
                    spec.FillBlendMode = SKBlendMode.SrcOver
            End Select

            Return spec
        End Function

        ''' <summary>
        ''' Overrides only Hovered and Focused; Pressed, Selected and Disabled keep the resolver
        ''' spec with the theme colours. Unlike the DRAVOLIO rule, these branches assign whole
        ''' foundation colours, discarding the theme RGB. Missing TextColors or Semantics leaves the
        ''' spec unchanged.
        ''' </summary>
        Private Shared Function ApplyTalOverlay(spec As DRAVOLIOVisualInteractionOverlaySpec,
                                            app As IMASAppTheme,
                                            state As MelneZaState) As DRAVOLIOVisualInteractionOverlaySpec
            If DRAVOLIOAppThemeContracts.Foundation(app).TextColors Is Nothing OrElse
           DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing Then
                Return spec
            End If

            Select Case state
                Case MelneZaState.Hovered
                    ' Hover is a barely visible InverseText fill at alpha 10, screened over the
                    ' surface, with no ring.
                    spec.FillEnabled = True
                    spec.Fill = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText.WithAlpha(10)
                    spec.RingEnabled = False
                    spec.Ring = SKColors.Transparent
                    spec.FillBlendMode = SKBlendMode.Screen

                Case MelneZaState.Focused
                    spec.FillEnabled = False
                    spec.Fill = SKColors.Transparent
                    spec.RingEnabled = True
                    spec.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong.WithAlpha(62)
                    spec.FillBlendMode = SKBlendMode.SrcOver
            End Select

            Return spec
        End Function

        ''' <summary>
        ''' Applies to every danger button whatever its personality. Disabled has no branch, so a
        ''' disabled danger overlay keeps DisabledFill with the transparent ring set earlier. Rings
        ''' use the Danger colour for hover (86) and for the stronger selected state (104),
        ''' PrimaryText for press and FocusStrong for focus.
        ''' </summary>
        Private Shared Function ApplyDangerOverlay(spec As DRAVOLIOVisualInteractionOverlaySpec,
                                               app As IMASAppTheme,
                                               state As MelneZaState) As DRAVOLIOVisualInteractionOverlaySpec
            If DRAVOLIOAppThemeContracts.Foundation(app).TextColors Is Nothing OrElse
           DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing Then
                Return spec
            End If

            Select Case state
                Case MelneZaState.Hovered
                    spec.FillEnabled = True
                    spec.Fill = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText.WithAlpha(18)
                    spec.RingEnabled = True
                    spec.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Danger.WithAlpha(86)
                    spec.FillBlendMode = SKBlendMode.Screen

                Case MelneZaState.Pressed
                    ' Press uses a PrimaryText fill under Multiply blending and a PrimaryText ring
                    ' rather than a Danger one.
                    spec.FillEnabled = True
                    spec.Fill = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText.WithAlpha(34)
                    spec.RingEnabled = True
                    spec.Ring = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText.WithAlpha(72)
                    spec.FillBlendMode = SKBlendMode.Multiply

                Case MelneZaState.Selected
                    spec.FillEnabled = True
                    spec.Fill = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText.WithAlpha(18)
                    spec.RingEnabled = True
                    spec.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Danger.WithAlpha(104)
                    spec.FillBlendMode = SKBlendMode.Screen

                Case MelneZaState.Focused
                    ' Danger focus has the strongest ring of the three rules: FocusStrong at 98,
                    ' against 72 for DRAVOLIO (with theme RGB) and 62 for Tal.
                    spec.FillEnabled = False
                    spec.Fill = SKColors.Transparent
                    spec.RingEnabled = True
                    spec.Ring = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong.WithAlpha(98)
                    spec.FillBlendMode = SKBlendMode.SrcOver
            End Select

            Return spec
        End Function

        ''' <summary>
        ''' Built only from Danger, PrimaryText and InverseText, so the danger look follows the
        ''' semantic palette rather than the button theme. Tal gets lighter values in every layer
        ''' that depends on personality, for example an inner highlight alpha of 98 against 118 and
        ''' a body glow of 18 against 34. A missing Semantics or TextColors group yields the
        ''' transparent surface, not a themed one.
        ''' </summary>
        Private Shared Function ResolveDangerBaseSurface(app As IMASAppTheme,
                                                     personality As DRAVOLIOButtonPersonality,
                                                     state As MelneZaState) As DRAVOLIOButtonSurfaceTheme
            If DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing OrElse
           DRAVOLIOAppThemeContracts.Foundation(app).TextColors Is Nothing Then
                Return ButtonPolicyDefaults.TransparentSurface()
            End If

            Dim danger = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Danger
            Dim primary = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText
            Dim inverse = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText

            ' The top fill is mixed with InverseText and the bottom fill with PrimaryText, at 0.1
            ' and 0.34 for Tal and 0.07 and 0.42 otherwise, so the two fill stops differ.
            Dim fillTop = ColorMath.Mix(danger, inverse, If(personality = DRAVOLIOButtonPersonality.Tal, 0.1F, 0.07F))
            Dim fillBottom = ColorMath.Mix(danger, primary, If(personality = DRAVOLIOButtonPersonality.Tal, 0.34F, 0.42F))
            ' The outer border mixes Danger with PrimaryText, then mixes that result with Danger
            ' again at 0.32, before a fixed alpha of 215.
            Dim surface = New DRAVOLIOButtonSurfaceTheme(
            fillTop,
            fillBottom,
            ColorMath.Mix(ColorMath.Mix(danger, primary, 0.28F), danger, 0.32F).WithAlpha(215),
            ColorMath.Mix(danger, inverse, 0.34F).WithAlpha(155),
            inverse.WithAlpha(If(personality = DRAVOLIOButtonPersonality.Tal, CByte(98), CByte(118))),
            primary.WithAlpha(If(personality = DRAVOLIOButtonPersonality.Tal, CByte(64), CByte(92))),
            danger.WithAlpha(If(personality = DRAVOLIOButtonPersonality.Tal, CByte(32), CByte(44))),
            ColorMath.Mix(danger, inverse, 0.16F).WithAlpha(If(personality = DRAVOLIOButtonPersonality.Tal, CByte(18), CByte(34))),
            inverse.WithAlpha(If(personality = DRAVOLIOButtonPersonality.Tal, CByte(32), CByte(48))))

            ' Tested as a flag rather than by equality. The disabled danger surface is built here,
            ' and ApplyDangerStateSurface later returns it as is.
            If ButtonPolicyDefaults.Has(state, MelneZaState.Disabled) Then
                Return BuildDisabledDangerSurface(surface, app)
            End If

            Return surface
        End Function

        ''' <summary>
        ''' Same shape as the personality rules but with fixed alphas throughout. Hover replaces the
        ''' inner highlight and top sheen with InverseText outright (165 and 92) instead of mixing,
        ''' so the base colours of those layers are lost. Focused and Selected mix the bottom fill
        ''' with Danger.
        ''' </summary>
        Private Shared Function ApplyDangerStateSurface(surface As DRAVOLIOButtonSurfaceTheme,
                                                app As IMASAppTheme,
                                                personality As DRAVOLIOButtonPersonality,
                                                state As MelneZaState) As DRAVOLIOButtonSurfaceTheme
            If DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing OrElse
           DRAVOLIOAppThemeContracts.Foundation(app).TextColors Is Nothing Then
                Return surface
            End If

            Dim inverse = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText
            Dim primary = DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText
            Dim danger = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Danger

            Dim fillTop = surface.FillTop
            Dim fillBottom = surface.FillBottom
            Dim borderOuter = surface.BorderOuter
            Dim borderInner = surface.BorderInner
            Dim innerHighlight = surface.InnerHighlight
            Dim innerShade = surface.InnerShade
            Dim materialWash = surface.MaterialWash
            Dim bodyGlow = surface.BodyGlow
            Dim topSheen = surface.TopSheen

            Select Case state
                Case MelneZaState.Hovered
                    fillTop = ColorMath.Mix(fillTop, inverse, 0.14F)
                    fillBottom = ColorMath.Mix(fillBottom, inverse, 0.04F)
                    borderOuter = ColorMath.Mix(borderOuter, inverse, 0.12F).WithAlpha(235)
                    borderInner = ColorMath.Mix(borderInner, inverse, 0.22F).WithAlpha(205)
                    innerHighlight = inverse.WithAlpha(165)
                    materialWash = ColorMath.Mix(materialWash, inverse, 0.18F).WithAlpha(72)
                    bodyGlow = ColorMath.Mix(bodyGlow, inverse, 0.32F).WithAlpha(76)
                    topSheen = inverse.WithAlpha(92)

                Case MelneZaState.Pressed
                    ' Press is the only danger branch that changes the inner shade, mixing it with
                    ' PrimaryText at 0.25 and setting alpha 130, while the glow and sheen drop to
                    ' 18 and 26.
                    fillTop = ColorMath.Mix(fillTop, primary, 0.16F)
                    fillBottom = ColorMath.Mix(fillBottom, primary, 0.24F)
                    borderOuter = ColorMath.Mix(borderOuter, primary, 0.24F).WithAlpha(235)
                    borderInner = ColorMath.Mix(borderInner, danger, 0.18F).WithAlpha(135)
                    innerHighlight = innerHighlight.WithAlpha(72)
                    innerShade = ColorMath.Mix(innerShade, primary, 0.25F).WithAlpha(130)
                    materialWash = ColorMath.Mix(materialWash, primary, 0.18F).WithAlpha(42)
                    bodyGlow = bodyGlow.WithAlpha(18)
                    topSheen = topSheen.WithAlpha(26)

                Case MelneZaState.Selected
                    fillTop = ColorMath.Mix(fillTop, inverse, 0.05F)
                    fillBottom = ColorMath.Mix(fillBottom, danger, 0.18F)
                    borderOuter = ColorMath.Mix(borderOuter, danger, 0.32F).WithAlpha(235)
                    borderInner = ColorMath.Mix(borderInner, inverse, 0.16F).WithAlpha(185)
                    innerHighlight = innerHighlight.WithAlpha(132)
                    materialWash = ColorMath.Mix(materialWash, danger, 0.26F).WithAlpha(62)
                    bodyGlow = ColorMath.Mix(bodyGlow, inverse, 0.18F).WithAlpha(52)
                    topSheen = topSheen.WithAlpha(72)

                Case MelneZaState.Focused
                    fillTop = ColorMath.Mix(fillTop, inverse, 0.04F)
                    fillBottom = ColorMath.Mix(fillBottom, danger, 0.04F)
                    borderOuter = ColorMath.Mix(
                    borderOuter,
                    DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong,
                    0.14F).WithAlpha(205)
                    borderInner = ColorMath.Mix(borderInner, inverse, 0.08F).WithAlpha(150)
                    innerHighlight = innerHighlight.WithAlpha(100)
                    bodyGlow = ColorMath.Mix(
                    bodyGlow,
                    DRAVOLIOAppThemeContracts.Foundation(app).Semantics.FocusStrong,
                    0.08F).WithAlpha(34)
                    topSheen = topSheen.WithAlpha(34)

                Case MelneZaState.Disabled
                    ' ResolveDangerBaseSurface has already built the disabled danger surface.
                    Return surface
            End Select

            Return New DRAVOLIOButtonSurfaceTheme(
        fillTop,
        fillBottom,
        borderOuter,
        borderInner,
        innerHighlight,
        innerShade,
        materialWash,
        bodyGlow,
        topSheen)
        End Function

        ''' <summary>
        ''' Mixes far harder than the ordinary Disabled branches: 0.72 and 0.76 with
        ''' Neutrals.Surface2 on the fills, against 0.28 and 0.34. Alphas are set outright. Missing
        ''' Neutrals or Semantics returns the danger surface undimmed.
        ''' </summary>
        Private Shared Function BuildDisabledDangerSurface(surface As DRAVOLIOButtonSurfaceTheme,
                                                   app As IMASAppTheme) As DRAVOLIOButtonSurfaceTheme
            If DRAVOLIOAppThemeContracts.Foundation(app).Neutrals Is Nothing OrElse
           DRAVOLIOAppThemeContracts.Foundation(app).Semantics Is Nothing Then
                Return surface
            End If

            Dim neutralSurface = DRAVOLIOAppThemeContracts.Foundation(app).Neutrals.Surface2
            Dim disabledDanger = DRAVOLIOAppThemeContracts.Foundation(app).Semantics.Disabled

            Return New DRAVOLIOButtonSurfaceTheme(
        ColorMath.Mix(surface.FillTop, neutralSurface, 0.72F),
        ColorMath.Mix(surface.FillBottom, neutralSurface, 0.76F),
        ColorMath.Mix(surface.BorderOuter, disabledDanger, 0.7F).WithAlpha(150),
        ColorMath.Mix(surface.BorderInner, neutralSurface, 0.72F).WithAlpha(120),
        surface.InnerHighlight.WithAlpha(40),
        surface.InnerShade.WithAlpha(28),
        surface.MaterialWash.WithAlpha(18),
        surface.BodyGlow.WithAlpha(10),
        surface.TopSheen.WithAlpha(16))
        End Function

        ''' <summary>
        ''' Returns Nothing when ctx or its ButtonTheme is absent, which ApplyThemeOverlayColors
        ''' treats as an instruction to keep the resolver's colours.
        ''' </summary>
        Private Shared Function ResolveInteractionTheme(ctx As JalriRexContext,
                                                    personality As DRAVOLIOButtonPersonality,
                                                    intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonInteractionTheme
            If ctx Is Nothing Then Return Nothing
            Dim btnTheme = ctx.ButtonTheme
            If btnTheme Is Nothing Then Return Nothing
            Return btnTheme.Interaction(personality, intent)
        End Function

        ''' <summary>
        ''' Moves the rect vertically only and keeps its size. Because dpi is multiplied straight
        ''' in, it acts as a scale factor. For DRAVOLIO at dpi 1.5, hover gives -0.9 (up, since y grows
        ''' downward), press gives +1.2 and selected gives -0.45. Focused, Disabled and None leave
        ''' the shadow at baseRect.
        ''' </summary>
        Private Shared Function ResolveShadowRect(baseRect As SKRect,
                                              personality As DRAVOLIOButtonPersonality,
                                              state As MelneZaState,
                                              dpi As Single) As SKRect
            ' Starts at zero, so any state without a branch leaves the shadow in place. Every
            ' personality other than Tal takes the DRAVOLIO offsets, unlike the state surface
            ' rules, where other personalities get no change.
            Dim yOffset As Single = 0

            ' Tal moves the shadow much less than DRAVOLIO: hover is -0.22 per unit of dpi against
            ' -0.6.
            If personality = DRAVOLIOButtonPersonality.Tal Then
                ' Tal at dpi 2 gives hover -0.44, press +0.24 and selected -0.08.
                Select Case state
                    Case MelneZaState.Hovered
                        yOffset = -0.22F * dpi
                    Case MelneZaState.Pressed
                        yOffset = 0.12F * dpi
                    Case MelneZaState.Selected
                        yOffset = -0.04F * dpi
                End Select
            Else
                Select Case state
                    Case MelneZaState.Hovered
                        yOffset = -0.6F * dpi
                    Case MelneZaState.Pressed
                        yOffset = 0.8F * dpi
                    Case MelneZaState.Selected
                        yOffset = -0.3F * dpi
                End Select
            End If

            ' Top and Bottom move by the same amount, so the height is kept: baseRect (10, 20,
            ' 110, 60) hovered for DRAVOLIO at dpi 1 becomes (10, 19.4, 110, 59.4).
            Return New SKRect(baseRect.Left, baseRect.Top + yOffset, baseRect.Right, baseRect.Bottom + yOffset)
        End Function

        ''' <summary>
        ''' The shadow stays at baseRect, so a caller that gets the fallback can still place a
        ''' shadow.
        ''' </summary>
        Private Shared Function CreateFallback(baseRect As SKRect) As ButtonSurfaceVisualResult
            Return New ButtonSurfaceVisualResult With {
            .DRAVOLIOVisualInteractionState = MelneZaState.None,
            .Surface = ButtonPolicyDefaults.TransparentSurface(),
            .Overlay = ButtonPolicyDefaults.EmptyOverlaySpec(),
            .ShadowRect = baseRect
        }
        End Function

        ''' <summary>
        ''' Takes the RGB from the theme colour and the alpha from the resolver's spec, so the alpha
        ''' of any colour in DRAVOLIOButtonInteractionTheme has no effect on the overlay.
        ''' </summary>
        Private Shared Function RecolorPreserveAlpha(source As SKColor, replacement As SKColor) As SKColor
            Return New SKColor(replacement.Red, replacement.Green, replacement.Blue, source.Alpha)
        End Function

        ''' <summary>
        ''' Raises alpha to a floor but never lowers it. Current 120 with minimum 150 returns 150,
        ''' while current 200 returns 200. The DRAVOLIO state rules rely on this so that a stronger alpha
        ''' already set by the theme survives.
        ''' </summary>
        Private Shared Function MaxAlpha(current As Byte, minimum As Byte) As Byte
            Return If(current < minimum, minimum, current)
        End Function

        ''' <summary>
        ''' Multiplies, rounds to an integer and clamps to a byte. A negative multiplier is treated
        ''' as zero and gives alpha 0. A multiplier above 1 can pass 255 and is capped, so 200 × 1.5
        ''' = 300 becomes 255. CInt rounds to the nearest integer with ties to even: 150 × 0.72 =
        ''' 108, and 99 × 0.88 = 87.12 becomes 87.
        ''' </summary>
        Private Shared Function ScaleAlpha(alpha As Byte, mul As Single) As Byte
            Dim x = CInt(alpha * Math.Max(0.0F, mul))
            If x < 0 Then x = 0
            If x > 255 Then x = 255
            Return CByte(x)
        End Function

        ''' <summary>
        ''' True only when every bit of state is also set in value; with a state of zero it is true
        ''' for any value.
        ''' </summary>
        Private Shared Function Has(value As MelneZaState,
                                state As MelneZaState) As Boolean
            Return (value And state) = state
        End Function
    End Class
End Namespace
