' Works out how one button body should look for a frame: its layered surface colors, its
' interaction overlay and the position of its shadow. Resolve is the only entry point. It folds
' the raw button state and selection into one dominant state and hands that same value to three
' paths. The first builds a base surface and then adjusts it for the state. The second builds an
' overlay with MelneZaResolver, then recolors and retunes it. The third shifts the shadow by a
' dpi-scaled offset. Danger intent branches off early in both color paths and wins over
' personality, while the DRAVOLIO and Tal personalities each have their own tuning tables.
Option Strict On
Option Explicit On
Option Infer Off

Imports System

Imports JalriRex.Architecture
Imports JalriRex.Theming
Imports JalriRex.General
Imports JalriRex.Values

Imports SkiaSharp

Namespace JalriRex.Components

    ''' <summary>
    ''' A holder for shared functions only; it has no fields, so results depend solely on the
    ''' arguments passed in.
    ''' </summary>
    Friend NotInheritable Class ButtonSurfacePolicy

        ''' <summary>
        ''' Private, so the type cannot be created; every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The value Resolve hands back. It is a Structure, so each caller receives its own copy.
        ''' </summary>
        Friend Structure ButtonSurfaceVisualResult
            ''' <summary>
            ''' The single dominant state that the surface, overlay and shadow were all derived
            ''' from; it is None in the fallback.
            ''' </summary>
            Public InteractionState As MelneZaState
            Public Surface As ButtonSurfaceTheme
            Public Overlay As InteractionOverlaySpec
            ''' <summary>
            ''' The input button rectangle moved vertically for the state, with its width and height
            ''' unchanged.
            ''' </summary>
            Public ShadowRect As SKRect
        End Structure

        ''' <summary>
        ''' Runs three steps in a fixed order: guards, state resolution, then the surface, overlay
        ''' and shadow paths. All three paths use the same resolved state, so they always agree with
        ''' each other.
        ''' </summary>
        Friend Shared Function Resolve(
    ctx As ThemeContext,
    personality As ButtonPersonality,
    intent As ButtonIntent,
    isDefault As Boolean,
    state As DRAVOLIOButtonState,
    contract As DRAVOLIOResolvedComponentContract,
    isSelected As Boolean,
    baseRect As SKRect,
    dpi As Single
) As ButtonSurfaceVisualResult

            ' Built first so that every early exit returns the same neutral result: state None, a
            ' transparent surface, an empty overlay and the shadow at baseRect. The success path
            ' fills this local copy and returns it.
            Dim fallback As ButtonSurfaceVisualResult = CreateFallback(baseRect)

            ' A missing context or contract gives the neutral result rather than an exception, so
            ' a button without a theme still draws.
            If ctx Is Nothing OrElse contract Is Nothing Then
                Return fallback
            End If

            ' Called before any theme data is read. ResolveOverlay calls it again on the same
            ' contract.
            contract.AssertConsumable()

            Dim app As IAppTheme = ctx.Theme
            If app Is Nothing Then
                Return fallback
            End If

            ' Selection is merged into the button state first, then normalised, then reduced to
            ' one dominant state. That is why a pressed and selected button is styled by one
            ' state's table rather than by two stacked tables.
            Dim resolvedInteractionState As MelneZaState =
        ButtonPolicyDefaults.DominantState(MelneZaResolver.NormalizeState(state.ToMelneZaState(isSelected)))

            ' The base already carries the default accent when isDefault is set, so the state pass
            ' below adjusts the accented colors and does not undo them.
            Dim surface As ButtonSurfaceTheme =
        ResolveBaseSurface(ctx, app, personality, intent, resolvedInteractionState, isDefault)

            ' ApplyStateSurface receives the same resolved state. For Danger, the Disabled look
            ' was already applied while building the base.
            surface = ApplyStateSurface(surface, app, personality, intent, resolvedInteractionState)

            Dim overlay As InteractionOverlaySpec =
        ResolveOverlay(ctx, app, contract, personality, intent, resolvedInteractionState)

            ' Only the shadow moves; baseRect itself is passed through unchanged.
            Dim shadowRect As SKRect =
        ResolveShadowRect(baseRect, personality, resolvedInteractionState, dpi)

            fallback.InteractionState = resolvedInteractionState
            fallback.Surface = surface
            fallback.Overlay = overlay
            fallback.ShadowRect = shadowRect
            Return fallback

        End Function

        ' =========================================================
        ' Base surface
        ' =========================================================

        Private Shared Function ResolveBaseSurface(
        ctx As ThemeContext,
        app As IAppTheme,
        personality As ButtonPersonality,
        intent As ButtonIntent,
        state As MelneZaState,
        isDefault As Boolean
    ) As ButtonSurfaceTheme

            ' Danger builds its surface from the Danger semantic color and skips both the button
            ' theme and the default accent, so isDefault has no effect on danger buttons.
            If intent = ButtonIntent.Danger Then
                Return ResolveDangerBaseSurface(app, personality, state)
            End If

            Dim surface As ButtonSurfaceTheme
            ' ctx is not Nothing here, because Resolve returns before this call when it is.
            Dim themedSurface As IButtonTheme = ctx.ButtonTheme

            If themedSurface IsNot Nothing Then
                surface = themedSurface.Surface(personality, intent)
            Else
                ' When there is no button theme, a surface is built from the app's surface and
                ' text colors. The highlight, shade, glow and sheen layers are given low fixed
                ' alphas (40, 26, 12, 14) so they only tint the body.
                surface = New ButtonSurfaceTheme(
                app.Surface.SurfaceTop,
                app.Surface.SurfaceMid,
                app.Surface.BorderOuter,
                app.Surface.BorderInner,
                app.TextColors.InverseText.WithAlpha(40),
                app.TextColors.PrimaryText.WithAlpha(26),
                app.Surface.MaterialWash,
                app.TextColors.InverseText.WithAlpha(12),
                app.TextColors.InverseText.WithAlpha(14)
            )
            End If

            ' The accent is applied last, on top of whichever base was chosen.
            If isDefault Then
                surface = ApplyDefaultAccent(surface, app, personality)
            End If

            Return surface

        End Function

        Private Shared Function ApplyStateSurface(
        surface As ButtonSurfaceTheme,
        app As IAppTheme,
        personality As ButtonPersonality,
        intent As ButtonIntent,
        state As MelneZaState
    ) As ButtonSurfaceTheme

            ' Resolve never passes Nothing here, so this check only matters for other callers.
            If app Is Nothing Then Return surface
            ' None leaves the base surface untouched. Personalities other than DRAVOLIO and Tal also
            ' fall through unchanged.
            If state = MelneZaState.None Then Return surface

            ' Danger is checked before personality, so a Tal or DRAVOLIO danger button uses the
            ' danger table.
            If intent = ButtonIntent.Danger Then
                Return ApplyDangerStateSurface(surface, app, personality, state)
            End If

            Select Case personality
                Case ButtonPersonality.DRAVOLIO
                    Return ApplyDravolioStateSurface(surface, app, state)

                Case ButtonPersonality.Tal
                    Return ApplyTalStateSurface(surface, app, state)
            End Select

            Return surface

        End Function

        ' =========================================================
        ' State Surface Families
        ' =========================================================

        Private Shared Function ApplyDravolioStateSurface(
        surface As ButtonSurfaceTheme,
        app As IAppTheme,
        state As MelneZaState
    ) As ButtonSurfaceTheme

            ' If any of the three color groups is missing, the surface is returned as it came in,
            ' because each state case below reads from at least one of them.
            If app.TextColors Is Nothing OrElse
           app.Semantics Is Nothing OrElse
           app.Neutrals Is Nothing Then
                Return surface
            End If

            ' Each of the nine layers is copied into a local first. A state case overwrites only
            ' the layers it changes, and the rest reach the new surface untouched.
            Dim inverseText As SKColor = app.TextColors.InverseText
            Dim primaryText As SKColor = app.TextColors.PrimaryText
            Dim info As SKColor = app.Semantics.Info

            Dim fillTop As SKColor = surface.FillTop
            Dim fillBottom As SKColor = surface.FillBottom
            Dim borderOuter As SKColor = surface.BorderOuter
            Dim borderInner As SKColor = surface.BorderInner
            Dim innerHighlight As SKColor = surface.InnerHighlight
            Dim innerShade As SKColor = surface.InnerShade
            Dim materialWash As SKColor = surface.MaterialWash
            Dim bodyGlow As SKColor = surface.BodyGlow
            Dim topSheen As SKColor = surface.TopSheen

            Select Case state

                Case MelneZaState.Hovered
                    fillTop = ColorMath.Mix(fillTop, inverseText, 0.035F)
                    fillBottom = ColorMath.Mix(fillBottom, inverseText, 0.018F)
                    ' DRAVOLIO states mostly use MaxAlpha as a floor, never lowering a theme's alpha.
                    ' For example, hover turns a border alpha of 100 into 150 but keeps 200 at
                    ' 200. Tal, by contrast, sets absolute alphas.
                    borderOuter = ColorMath.Mix(borderOuter, inverseText, 0.055F).WithAlpha(MaxAlpha(borderOuter.Alpha, 150))
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.04F).WithAlpha(MaxAlpha(borderInner.Alpha, 120))
                    innerHighlight = ColorMath.Mix(innerHighlight, inverseText, 0.1F).WithAlpha(MaxAlpha(innerHighlight.Alpha, 82))
                    ' Inner shade is scaled instead of floored, so hover lightens it: an alpha of
                    ' 100 becomes 88.
                    innerShade = innerShade.WithAlpha(ScaleAlpha(innerShade.Alpha, 0.88F))
                    materialWash = ColorMath.Mix(materialWash, inverseText, 0.16F).WithAlpha(MaxAlpha(materialWash.Alpha, 44))
                    bodyGlow = ColorMath.Mix(bodyGlow, inverseText, 0.28F).WithAlpha(MaxAlpha(bodyGlow.Alpha, 46))
                    topSheen = ColorMath.Mix(topSheen, inverseText, 0.18F).WithAlpha(MaxAlpha(topSheen.Alpha, 52))

                ' Pressed mixes toward primary text instead of inverse text and scales the
                ' highlight, glow and sheen down. For example, a sheen alpha of 200 becomes 124 at
                ' 0.62.
                Case MelneZaState.Pressed
                    fillTop = ColorMath.Mix(fillTop, primaryText, 0.08F)
                    fillBottom = ColorMath.Mix(fillBottom, primaryText, 0.14F)
                    borderOuter = ColorMath.Mix(borderOuter, primaryText, 0.11F).WithAlpha(MaxAlpha(borderOuter.Alpha, 170))
                    borderInner = ColorMath.Mix(borderInner, primaryText, 0.06F).WithAlpha(MaxAlpha(borderInner.Alpha, 118))
                    innerHighlight = innerHighlight.WithAlpha(ScaleAlpha(innerHighlight.Alpha, 0.72F))
                    innerShade = ColorMath.Mix(innerShade, primaryText, 0.2F).WithAlpha(MaxAlpha(innerShade.Alpha, 82))
                    materialWash = ColorMath.Mix(materialWash, primaryText, 0.12F).WithAlpha(MaxAlpha(materialWash.Alpha, 36))
                    bodyGlow = bodyGlow.WithAlpha(ScaleAlpha(bodyGlow.Alpha, 0.7F))
                    topSheen = topSheen.WithAlpha(ScaleAlpha(topSheen.Alpha, 0.62F))

                Case MelneZaState.Selected
                    ' Selected tints the fill and the outer border and wash with the Info color,
                    ' while the inner border and glow lean toward inverse text.
                    fillTop = ColorMath.Mix(fillTop, info, 0.055F)
                    fillBottom = ColorMath.Mix(fillBottom, info, 0.08F)
                    borderOuter = ColorMath.Mix(borderOuter, info, 0.16F).WithAlpha(MaxAlpha(borderOuter.Alpha, 176))
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.07F).WithAlpha(MaxAlpha(borderInner.Alpha, 128))
                    innerHighlight = innerHighlight.WithAlpha(MaxAlpha(innerHighlight.Alpha, 86))
                    materialWash = ColorMath.Mix(materialWash, info, 0.18F).WithAlpha(MaxAlpha(materialWash.Alpha, 52))
                    bodyGlow = ColorMath.Mix(bodyGlow, inverseText, 0.16F).WithAlpha(MaxAlpha(bodyGlow.Alpha, 42))
                    topSheen = topSheen.WithAlpha(MaxAlpha(topSheen.Alpha, 48))

                ' Focused leaves the fill, highlight, shade and wash alone. Only the borders, glow
                ' and sheen carry the focus color or a floor.
                Case MelneZaState.Focused
                    borderOuter = ColorMath.Mix(borderOuter, app.Semantics.FocusStrong, 0.18F).WithAlpha(MaxAlpha(borderOuter.Alpha, 174))
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.045F).WithAlpha(MaxAlpha(borderInner.Alpha, 118))
                    bodyGlow = ColorMath.Mix(bodyGlow, app.Semantics.FocusStrong, 0.12F).WithAlpha(MaxAlpha(bodyGlow.Alpha, 34))
                    topSheen = topSheen.WithAlpha(MaxAlpha(topSheen.Alpha, 34))

                ' Disabled sets fixed alphas rather than floors, so a strong theme border of 240
                ' still drops to 118. The table matches Tal's Disabled case exactly.
                Case MelneZaState.Disabled
                    fillTop = ColorMath.Mix(fillTop, app.Neutrals.Surface2, 0.28F)
                    fillBottom = ColorMath.Mix(fillBottom, app.Neutrals.Surface2, 0.34F)
                    borderOuter = ColorMath.Mix(borderOuter, app.Semantics.Disabled, 0.32F).WithAlpha(118)
                    borderInner = borderInner.WithAlpha(105)
                    innerHighlight = innerHighlight.WithAlpha(52)
                    innerShade = innerShade.WithAlpha(34)
                    materialWash = materialWash.WithAlpha(28)
                    bodyGlow = bodyGlow.WithAlpha(18)
                    topSheen = topSheen.WithAlpha(24)

            End Select

            ' States without a case here, such as None, rebuild the surface from the unchanged
            ' locals, so the result equals the input.
            Return New ButtonSurfaceTheme(
            fillTop,
            fillBottom,
            borderOuter,
            borderInner,
            innerHighlight,
            innerShade,
            materialWash,
            bodyGlow,
            topSheen
        )

        End Function

        Private Shared Function ApplyTalStateSurface(
        surface As ButtonSurfaceTheme,
        app As IAppTheme,
        state As MelneZaState
    ) As ButtonSurfaceTheme

            ' Same guard as the DRAVOLIO family: if any color group is missing, the surface is
            ' returned unchanged.
            If app.TextColors Is Nothing OrElse
           app.Semantics Is Nothing OrElse
           app.Neutrals Is Nothing Then
                Return surface
            End If

            Dim inverseText As SKColor = app.TextColors.InverseText
            Dim primaryText As SKColor = app.TextColors.PrimaryText
            Dim info As SKColor = app.Semantics.Info

            Dim fillTop As SKColor = surface.FillTop
            Dim fillBottom As SKColor = surface.FillBottom
            Dim borderOuter As SKColor = surface.BorderOuter
            Dim borderInner As SKColor = surface.BorderInner
            Dim innerHighlight As SKColor = surface.InnerHighlight
            Dim innerShade As SKColor = surface.InnerShade
            Dim materialWash As SKColor = surface.MaterialWash
            Dim bodyGlow As SKColor = surface.BodyGlow
            Dim topSheen As SKColor = surface.TopSheen

            Select Case state

                Case MelneZaState.Hovered
                    fillTop = ColorMath.Mix(fillTop, inverseText, 0.16F)
                    fillBottom = ColorMath.Mix(fillBottom, inverseText, 0.05F)
                    ' Tal writes absolute alphas, so hover lifts an outer border of 100 to 212 but
                    ' also lowers one of 240 to 212.
                    borderOuter = borderOuter.WithAlpha(212)
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.16F).WithAlpha(218)
                    innerHighlight = ColorMath.Mix(innerHighlight, inverseText, 0.18F).WithAlpha(150)
                    innerShade = ColorMath.Mix(innerShade, primaryText, 0.02F).WithAlpha(54)
                    materialWash = ColorMath.Mix(materialWash, info, 0.18F).WithAlpha(42)
                    bodyGlow = ColorMath.Mix(bodyGlow, inverseText, 0.24F).WithAlpha(52)
                    topSheen = ColorMath.Mix(topSheen, inverseText, 0.2F).WithAlpha(72)

                ' Pressed darkens strongly toward primary text and nearly removes the glow and
                ' sheen (alphas 12 and 18). This makes the press read as a sunken body.
                Case MelneZaState.Pressed
                    fillTop = ColorMath.Mix(fillTop, primaryText, 0.16F)
                    fillBottom = ColorMath.Mix(fillBottom, primaryText, 0.28F)
                    borderOuter = ColorMath.Mix(borderOuter, primaryText, 0.26F).WithAlpha(245)
                    borderInner = ColorMath.Mix(borderInner, primaryText, 0.1F).WithAlpha(145)
                    innerHighlight = innerHighlight.WithAlpha(64)
                    innerShade = ColorMath.Mix(innerShade, primaryText, 0.32F).WithAlpha(128)
                    materialWash = ColorMath.Mix(materialWash, primaryText, 0.18F).WithAlpha(34)
                    bodyGlow = bodyGlow.WithAlpha(12)
                    topSheen = topSheen.WithAlpha(18)

                ' Selected leaves innerShade unchanged, as in the DRAVOLIO family.
                Case MelneZaState.Selected
                    fillTop = ColorMath.Mix(fillTop, info, 0.16F)
                    fillBottom = ColorMath.Mix(fillBottom, info, 0.22F)
                    borderOuter = ColorMath.Mix(borderOuter, info, 0.34F).WithAlpha(242)
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.2F).WithAlpha(215)
                    innerHighlight = innerHighlight.WithAlpha(142)
                    materialWash = ColorMath.Mix(materialWash, info, 0.32F).WithAlpha(68)
                    bodyGlow = ColorMath.Mix(bodyGlow, inverseText, 0.26F).WithAlpha(60)
                    topSheen = topSheen.WithAlpha(74)

                ' Unlike DRAVOLIO, Tal's Focused also nudges the fills slightly toward inverse
                ' text.
                Case MelneZaState.Focused
                    fillTop = ColorMath.Mix(fillTop, inverseText, 0.025F)
                    fillBottom = ColorMath.Mix(fillBottom, inverseText, 0.01F)
                    borderOuter = ColorMath.Mix(borderOuter, app.Semantics.FocusStrong, 0.14F).WithAlpha(190)
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.06F).WithAlpha(155)
                    innerHighlight = innerHighlight.WithAlpha(92)
                    bodyGlow = ColorMath.Mix(bodyGlow, app.Semantics.FocusStrong, 0.06F).WithAlpha(28)
                    topSheen = topSheen.WithAlpha(30)

                Case MelneZaState.Disabled
                    fillTop = ColorMath.Mix(fillTop, app.Neutrals.Surface2, 0.28F)
                    fillBottom = ColorMath.Mix(fillBottom, app.Neutrals.Surface2, 0.34F)
                    borderOuter = ColorMath.Mix(borderOuter, app.Semantics.Disabled, 0.32F).WithAlpha(118)
                    borderInner = borderInner.WithAlpha(105)
                    innerHighlight = innerHighlight.WithAlpha(52)
                    innerShade = innerShade.WithAlpha(34)
                    materialWash = materialWash.WithAlpha(28)
                    bodyGlow = bodyGlow.WithAlpha(18)
                    topSheen = topSheen.WithAlpha(24)

            End Select

            Return New ButtonSurfaceTheme(
            fillTop,
            fillBottom,
            borderOuter,
            borderInner,
            innerHighlight,
            innerShade,
            materialWash,
            bodyGlow,
            topSheen
        )

        End Function

        ' =========================================================
        ' Resolved Overlay
        ' =========================================================

        Private Shared Function ResolveOverlay(
        ctx As ThemeContext,
        app As IAppTheme,
        contract As DRAVOLIOResolvedComponentContract,
        personality As ButtonPersonality,
        intent As ButtonIntent,
        state As MelneZaState
    ) As InteractionOverlaySpec

            ' No overlay is drawn for the resting state. The two guards below return the same
            ' empty spec for missing inputs.
            If state = MelneZaState.None Then
                Return ButtonPolicyDefaults.EmptyOverlaySpec()
            End If

            If app Is Nothing Then
                Return ButtonPolicyDefaults.EmptyOverlaySpec()
            End If

            If contract Is Nothing Then
                Return ButtonPolicyDefaults.EmptyOverlaySpec()
            End If

            ' A second check on the contract, so this path also fails fast when it is called on
            ' its own.
            contract.AssertConsumable()

            ' Every intent other than Danger maps to the Neutral interaction intent, so
            ' Primary-style intents share the neutral overlay base.
            Dim overlay As InteractionOverlaySpec = MelneZaResolver.Build(
        contract,
        state,
        app,
        If(intent = ButtonIntent.Danger, InteractionIntent.Danger, InteractionIntent.Neutral)
    )

            ' This is Nothing when there is no context or button theme, in which case the recolor
            ' step below does nothing.
            Dim interactionTheme As ButtonInteractionTheme =
        ResolveInteractionTheme(ctx, personality, intent)

            ' Recoloring keeps MelneZaResolver's alphas. The personality and danger passes that
            ' follow then set the final alphas and blend modes.
            overlay = ApplyThemeOverlayColors(
        overlay,
        interactionTheme,
        intent,
        state
    )

            ' For Danger, the four states handled there replace both colors outright. The theme's
            ' danger overlay colors therefore survive only for Disabled, or when text colors or
            ' semantics are missing.
            If intent = ButtonIntent.Danger Then
                Return ApplyDangerOverlay(overlay, app, state)
            End If

            ' Personalities other than DRAVOLIO and Tal keep the recolored overlay as it is.
            Select Case personality
                Case ButtonPersonality.DRAVOLIO
                    Return ApplyDravolioOverlay(overlay, app, state)

                Case ButtonPersonality.Tal
                    Return ApplyTalOverlay(overlay, app, state)
            End Select

            Return overlay

        End Function

        Private Shared Function ApplyThemeOverlayColors(
        spec As InteractionOverlaySpec,
        interactionTheme As ButtonInteractionTheme,
        intent As ButtonIntent,
        state As MelneZaState
    ) As InteractionOverlaySpec

            ' Without an interaction theme, the overlay keeps the colors MelneZaResolver chose.
            If interactionTheme Is Nothing Then Return spec

            Select Case state

                ' Each state picks the danger or the plain pair of theme colors by intent, taking
                ' only their RGB and keeping the spec's alpha.
                Case MelneZaState.Hovered
                    If intent = ButtonIntent.Danger Then
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DangerHoverFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.DangerHoverRing)
                    Else
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.HoverFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.HoverRing)
                    End If

                Case MelneZaState.Pressed
                    If intent = ButtonIntent.Danger Then
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DangerPressedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.DangerPressedRing)
                    Else
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.PressedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.PressedRing)
                    End If

                Case MelneZaState.Selected
                    If intent = ButtonIntent.Danger Then
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DangerSelectedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.DangerSelectedRing)
                    Else
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.SelectedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.SelectedRing)
                    End If

                Case MelneZaState.Focused
                    If intent = ButtonIntent.Danger Then
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DangerFocusedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.DangerFocusedRing)
                    Else
                        spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.FocusedFill)
                        spec.Ring = RecolorPreserveAlpha(spec.Ring, interactionTheme.FocusedRing)
                    End If

                ' Disabled uses the same fill color for both intents and always clears the ring.
                Case MelneZaState.Disabled
                    spec.Fill = RecolorPreserveAlpha(spec.Fill, interactionTheme.DisabledFill)
                    spec.Ring = SKColors.Transparent

            End Select

            Return spec

        End Function

        Private Shared Function ApplyDravolioOverlay(
        spec As InteractionOverlaySpec,
        app As IAppTheme,
        state As MelneZaState
    ) As InteractionOverlaySpec

            ' DRAVOLIO keeps the theme's RGB and sets only alpha and blend mode. Multiply on press
            ' darkens what lies beneath, and Screen on select lightens it.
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

                ' Focus shows only a ring, at the strongest DRAVOLIO ring alpha (72), with the
                ' fill switched off.
                Case MelneZaState.Focused
                    spec.FillEnabled = False
                    spec.Fill = SKColors.Transparent
                    spec.RingEnabled = True
                    spec.Ring = spec.Ring.WithAlpha(72)
                    spec.FillBlendMode = SKBlendMode.SrcOver

                ' Disabled keeps a faint fill (alpha 14) and no ring.
                Case MelneZaState.Disabled
                    spec.FillEnabled = True
                    spec.Fill = spec.Fill.WithAlpha(14)
                    spec.RingEnabled = False
                    spec.Ring = SKColors.Transparent
                    spec.FillBlendMode = SKBlendMode.SrcOver

            End Select

            Return spec

        End Function

        Private Shared Function ApplyTalOverlay(
        spec As InteractionOverlaySpec,
        app As IAppTheme,
        state As MelneZaState
    ) As InteractionOverlaySpec

            ' Tal overrides only Hovered and Focused. Pressed, Selected and Disabled keep the
            ' MelneZaResolver result as recolored by the theme.
            If app.TextColors Is Nothing OrElse app.Semantics Is Nothing Then
                Return spec
            End If

            Select Case state

                ' Tal hover discards the theme fill color and uses a very faint inverse-text
                ' screen (alpha 10) with no ring.
                Case MelneZaState.Hovered
                    spec.FillEnabled = True
                    spec.Fill = app.TextColors.InverseText.WithAlpha(10)
                    spec.RingEnabled = False
                    spec.Ring = SKColors.Transparent
                    spec.FillBlendMode = SKBlendMode.Screen

                Case MelneZaState.Focused
                    spec.FillEnabled = False
                    spec.Fill = SKColors.Transparent
                    spec.RingEnabled = True
                    spec.Ring = app.Semantics.FocusStrong.WithAlpha(62)
                    spec.FillBlendMode = SKBlendMode.SrcOver

            End Select

            Return spec

        End Function

        Private Shared Function ApplyDangerOverlay(
        spec As InteractionOverlaySpec,
        app As IAppTheme,
        state As MelneZaState
    ) As InteractionOverlaySpec

            ' The danger overlay ignores personality and uses fixed colors from the semantics and
            ' text colors. Disabled has no case here, so it keeps the earlier result.
            If app.TextColors Is Nothing OrElse app.Semantics Is Nothing Then
                Return spec
            End If

            Select Case state

                Case MelneZaState.Hovered
                    spec.FillEnabled = True
                    spec.Fill = app.TextColors.InverseText.WithAlpha(18)
                    spec.RingEnabled = True
                    spec.Ring = app.Semantics.Danger.WithAlpha(86)
                    spec.FillBlendMode = SKBlendMode.Screen

                ' Pressed is the only danger state that uses primary text for both fill and ring,
                ' with Multiply to darken.
                Case MelneZaState.Pressed
                    spec.FillEnabled = True
                    spec.Fill = app.TextColors.PrimaryText.WithAlpha(34)
                    spec.RingEnabled = True
                    spec.Ring = app.TextColors.PrimaryText.WithAlpha(72)
                    spec.FillBlendMode = SKBlendMode.Multiply

                Case MelneZaState.Selected
                    spec.FillEnabled = True
                    spec.Fill = app.TextColors.InverseText.WithAlpha(18)
                    spec.RingEnabled = True
                    spec.Ring = app.Semantics.Danger.WithAlpha(104)
                    spec.FillBlendMode = SKBlendMode.Screen

                Case MelneZaState.Focused
                    spec.FillEnabled = False
                    spec.Fill = SKColors.Transparent
                    spec.RingEnabled = True
                    spec.Ring = app.Semantics.FocusStrong.WithAlpha(98)
                    spec.FillBlendMode = SKBlendMode.SrcOver

            End Select

            Return spec

        End Function

        ''' <summary>
        ''' Only borders and material wash take the accent; fills and glows are untouched. Tal uses
        ''' smaller mix weights than DRAVOLIO, for example 0.08 against 0.12 for the outer border.
        ''' </summary>
        Private Shared Function ApplyDefaultAccent(
        surface As ButtonSurfaceTheme,
        app As IAppTheme,
        personality As ButtonPersonality
    ) As ButtonSurfaceTheme

            ' With no semantics there is no Info color to use as an accent, so the surface is
            ' returned unchanged.
            If app.Semantics Is Nothing Then
                Return surface
            End If

            Dim accent As SKColor = app.Semantics.Info
            ' A fully transparent Info color is treated as no accent at all.
            If accent.Alpha = 0 Then
                Return surface
            End If

            Dim borderMix As Single = If(personality = ButtonPersonality.Tal, 0.08F, 0.12F)
            Dim innerMix As Single = If(personality = ButtonPersonality.Tal, 0.05F, 0.08F)
            Dim materialMix As Single = If(personality = ButtonPersonality.Tal, 0.015F, 0.02F)

            Return New ButtonSurfaceTheme(
            surface.FillTop,
            surface.FillBottom,
            ColorMath.Mix(surface.BorderOuter, accent, borderMix),
            ColorMath.Mix(surface.BorderInner, accent, innerMix),
            surface.InnerHighlight,
            surface.InnerShade,
            ColorMath.Mix(surface.MaterialWash, accent, materialMix),
            surface.BodyGlow,
            surface.TopSheen
        )

        End Function

        ' =========================================================
        ' Danger Surface Family
        ' =========================================================

        Private Shared Function ResolveDangerBaseSurface(
        app As IAppTheme,
        personality As ButtonPersonality,
        state As MelneZaState
    ) As ButtonSurfaceTheme

            ' Without semantics or text colors no danger color can be derived, so a transparent
            ' surface is returned rather than a themed one.
            If app.Semantics Is Nothing OrElse app.TextColors Is Nothing Then
                Return ButtonPolicyDefaults.TransparentSurface()
            End If

            Dim danger As SKColor = app.Semantics.Danger
            Dim inverseText As SKColor = app.TextColors.InverseText
            Dim primaryText As SKColor = app.TextColors.PrimaryText

            ' Tal weights differ from DRAVOLIO throughout this family: 0.10 against 0.07 here, and
            ' lower alphas below.
            Dim baseFillTop As SKColor =
                ColorMath.Mix(danger, inverseText, If(personality = ButtonPersonality.Tal, 0.1F, 0.07F))
            Dim baseFillBottom As SKColor =
                ColorMath.Mix(danger, primaryText, If(personality = ButtonPersonality.Tal, 0.34F, 0.42F))

            ' The strong border is mixed twice: danger toward primary text at 0.28, then that
            ' result back toward danger at 0.32. Its alpha is then fixed at 215 for both
            ' personalities.
            Dim dangerBorderStrong As SKColor = ColorMath.Mix(
            ColorMath.Mix(danger, primaryText, 0.28F),
            danger,
            0.32F
        ).WithAlpha(215)

            Dim dangerBorderSoft As SKColor = ColorMath.Mix(
            danger,
            inverseText,
            0.34F
        ).WithAlpha(155)

            ' The remaining layers are plain colors with personality-specific alphas; Tal is
            ' always the lower of each pair.
            Dim dangerInnerHighlight As SKColor =
                inverseText.WithAlpha(If(personality = ButtonPersonality.Tal, CByte(98), CByte(118)))
            Dim dangerInnerShade As SKColor =
                primaryText.WithAlpha(If(personality = ButtonPersonality.Tal, CByte(64), CByte(92)))
            Dim dangerWash As SKColor =
                danger.WithAlpha(If(personality = ButtonPersonality.Tal, CByte(32), CByte(44)))
            Dim dangerGlow As SKColor =
                ColorMath.Mix(danger, inverseText, 0.16F).WithAlpha(
                    If(personality = ButtonPersonality.Tal, CByte(18), CByte(34))
                )
            Dim dangerSheen As SKColor =
                inverseText.WithAlpha(If(personality = ButtonPersonality.Tal, CByte(32), CByte(48)))

            Dim surface As New ButtonSurfaceTheme(
            baseFillTop,
            baseFillBottom,
            dangerBorderStrong,
            dangerBorderSoft,
            dangerInnerHighlight,
            dangerInnerShade,
            dangerWash,
            dangerGlow,
            dangerSheen
        )

            ' This checks the state with ButtonPolicyDefaults.Has rather than by equality. The
            ' neutral treatment is applied here so that ApplyDangerStateSurface can skip Disabled.
            If ButtonPolicyDefaults.Has(state, MelneZaState.Disabled) Then
                surface = BuildDisabledDangerSurface(surface, app)
            End If

            Return surface

        End Function

        Private Shared Function ApplyDangerStateSurface(
        surface As ButtonSurfaceTheme,
        app As IAppTheme,
        personality As ButtonPersonality,
        state As MelneZaState
    ) As ButtonSurfaceTheme

            ' Same guard as the base builder. Here a missing group keeps the incoming surface
            ' rather than clearing it.
            If app.Semantics Is Nothing OrElse app.TextColors Is Nothing Then
                Return surface
            End If

            ' The state tweaks are the same for both personalities; personality only shaped the
            ' base surface.
            Dim inverseText As SKColor = app.TextColors.InverseText
            Dim primaryText As SKColor = app.TextColors.PrimaryText
            Dim danger As SKColor = app.Semantics.Danger

            Dim fillTop As SKColor = surface.FillTop
            Dim fillBottom As SKColor = surface.FillBottom
            Dim borderOuter As SKColor = surface.BorderOuter
            Dim borderInner As SKColor = surface.BorderInner
            Dim innerHighlight As SKColor = surface.InnerHighlight
            Dim innerShade As SKColor = surface.InnerShade
            Dim materialWash As SKColor = surface.MaterialWash
            Dim bodyGlow As SKColor = surface.BodyGlow
            Dim topSheen As SKColor = surface.TopSheen

            Select Case state

                ' Hover replaces the inner highlight and top sheen with inverse text outright
                ' instead of mixing, and leaves the inner shade unchanged.
                Case MelneZaState.Hovered
                    fillTop = ColorMath.Mix(fillTop, inverseText, 0.14F)
                    fillBottom = ColorMath.Mix(fillBottom, inverseText, 0.04F)
                    borderOuter = ColorMath.Mix(borderOuter, inverseText, 0.12F).WithAlpha(235)
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.22F).WithAlpha(205)
                    innerHighlight = inverseText.WithAlpha(165)
                    materialWash = ColorMath.Mix(materialWash, inverseText, 0.18F).WithAlpha(72)
                    bodyGlow = ColorMath.Mix(bodyGlow, inverseText, 0.32F).WithAlpha(76)
                    topSheen = inverseText.WithAlpha(92)

                Case MelneZaState.Pressed
                    fillTop = ColorMath.Mix(fillTop, primaryText, 0.16F)
                    fillBottom = ColorMath.Mix(fillBottom, primaryText, 0.24F)
                    borderOuter = ColorMath.Mix(borderOuter, primaryText, 0.24F).WithAlpha(235)
                    borderInner = ColorMath.Mix(borderInner, danger, 0.18F).WithAlpha(135)
                    innerHighlight = innerHighlight.WithAlpha(72)
                    innerShade = ColorMath.Mix(innerShade, primaryText, 0.25F).WithAlpha(130)
                    materialWash = ColorMath.Mix(materialWash, primaryText, 0.18F).WithAlpha(42)
                    bodyGlow = bodyGlow.WithAlpha(18)
                    topSheen = topSheen.WithAlpha(26)

                ' Selected pushes the lower fill, the outer border and the wash further toward
                ' danger, so the button deepens instead of lightening.
                Case MelneZaState.Selected
                    fillTop = ColorMath.Mix(fillTop, inverseText, 0.05F)
                    fillBottom = ColorMath.Mix(fillBottom, danger, 0.18F)
                    borderOuter = ColorMath.Mix(borderOuter, danger, 0.32F).WithAlpha(235)
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.16F).WithAlpha(185)
                    innerHighlight = innerHighlight.WithAlpha(132)
                    materialWash = ColorMath.Mix(materialWash, danger, 0.26F).WithAlpha(62)
                    bodyGlow = ColorMath.Mix(bodyGlow, inverseText, 0.18F).WithAlpha(52)
                    topSheen = topSheen.WithAlpha(72)

                ' Focused blends FocusStrong into the outer border and glow only lightly (0.14 and
                ' 0.08), so the danger color still dominates.
                Case MelneZaState.Focused
                    fillTop = ColorMath.Mix(fillTop, inverseText, 0.04F)
                    fillBottom = ColorMath.Mix(fillBottom, danger, 0.04F)
                    borderOuter = ColorMath.Mix(borderOuter, app.Semantics.FocusStrong, 0.14F).WithAlpha(205)
                    borderInner = ColorMath.Mix(borderInner, inverseText, 0.08F).WithAlpha(150)
                    innerHighlight = innerHighlight.WithAlpha(100)
                    bodyGlow = ColorMath.Mix(bodyGlow, app.Semantics.FocusStrong, 0.08F).WithAlpha(34)
                    topSheen = topSheen.WithAlpha(34)

                ' Disabled returns straight away: the base surface already has the neutral
                ' disabled treatment.
                Case MelneZaState.Disabled
                    Return surface

            End Select

            Return New ButtonSurfaceTheme(
            fillTop,
            fillBottom,
            borderOuter,
            borderInner,
            innerHighlight,
            innerShade,
            materialWash,
            bodyGlow,
            topSheen
        )

        End Function

        Private Shared Function BuildDisabledDangerSurface(
        surface As ButtonSurfaceTheme,
        app As IAppTheme
    ) As ButtonSurfaceTheme

            ' If the neutral or disabled colors are missing, the full danger surface is kept, so
            ' the button looks enabled.
            If app.Neutrals Is Nothing OrElse app.Semantics Is Nothing Then
                Return surface
            End If

            Dim neutralSurface As SKColor = app.Neutrals.Surface2
            Dim disabledBorder As SKColor = app.Semantics.Disabled

            ' Heavy mixes toward neutral (0.70 to 0.76) remove most of the red. The fixed low
            ' alphas, from 10 to 150, flatten the depth layers.
            Return New ButtonSurfaceTheme(
            ColorMath.Mix(surface.FillTop, neutralSurface, 0.72F),
            ColorMath.Mix(surface.FillBottom, neutralSurface, 0.76F),
            ColorMath.Mix(surface.BorderOuter, disabledBorder, 0.7F).WithAlpha(150),
            ColorMath.Mix(surface.BorderInner, neutralSurface, 0.72F).WithAlpha(120),
            surface.InnerHighlight.WithAlpha(40),
            surface.InnerShade.WithAlpha(28),
            surface.MaterialWash.WithAlpha(18),
            surface.BodyGlow.WithAlpha(10),
            surface.TopSheen.WithAlpha(16)
        )

        End Function

        ' =========================================================
        ' Helpers
        ' =========================================================

        Private Shared Function ResolveInteractionTheme(
    ctx As ThemeContext,
    personality As ButtonPersonality,
    intent As ButtonIntent
) As ButtonInteractionTheme

            ' Either missing link gives Nothing, which ApplyThemeOverlayColors treats as "keep the
            ' resolver colors".
            If ctx Is Nothing Then
                Return Nothing
            End If

            Dim btn As IButtonTheme = ctx.ButtonTheme
            If btn Is Nothing Then
                Return Nothing
            End If

            Return btn.Interaction(personality, intent)

        End Function

        ''' <summary>
        ''' Top and bottom move by the same amount, so the shadow keeps its size. A negative offset
        ''' moves it up in Skia's downward y axis.
        ''' </summary>
        Private Shared Function ResolveShadowRect(
        baseRect As SKRect,
        personality As ButtonPersonality,
        state As MelneZaState,
        dpi As Single
    ) As SKRect

            ' States without a case here, such as Focused, Disabled and None, leave the shadow
            ' exactly at baseRect.
            Dim yOffset As Single = 0F

            If personality = ButtonPersonality.Tal Then
                Select Case state
                    Case MelneZaState.Hovered
                        ' Offsets scale with dpi. At dpi 1.5, Tal hover moves up 0.33 and DRAVOLIO
                        ' hover moves up 0.9.
                        yOffset = -0.22F * dpi
                    Case MelneZaState.Pressed
                        yOffset = 0.12F * dpi
                    Case MelneZaState.Selected
                        ' Tal select barely moves: at dpi 2 it shifts up 0.08, against 0.6 for
                        ' DRAVOLIO.
                        yOffset = -0.04F * dpi
                End Select
            Else
                Select Case state
                    Case MelneZaState.Hovered
                        yOffset = -0.6F * dpi
                    Case MelneZaState.Pressed
                        ' Pressed moves down. At dpi 1.5, DRAVOLIO moves 1.2 and Tal moves 0.18.
                        yOffset = 0.8F * dpi
                    Case MelneZaState.Selected
                        yOffset = -0.3F * dpi
                End Select
            End If

            Return New SKRect(baseRect.Left, baseRect.Top + yOffset, baseRect.Right, baseRect.Bottom + yOffset)

        End Function

        ''' <summary>
        ''' Gives the neutral result that Resolve returns on every early exit and starts from on the
        ''' success path.
        ''' </summary>
        Private Shared Function CreateFallback(baseRect As SKRect) As ButtonSurfaceVisualResult
            Return New ButtonSurfaceVisualResult() With {
            .InteractionState = MelneZaState.None,
            .Surface = ButtonPolicyDefaults.TransparentSurface(),
            .Overlay = ButtonPolicyDefaults.EmptyOverlaySpec(),
            .ShadowRect = baseRect
        }
        End Function

        ''' <summary>
        ''' Takes RGB from the replacement and alpha from the source. For example, a source at alpha
        ''' 42 with opaque red as the replacement gives red at 42.
        ''' </summary>
        Private Shared Function RecolorPreserveAlpha(source As SKColor, replacement As SKColor) As SKColor
            Return New SKColor(replacement.Red, replacement.Green, replacement.Blue, source.Alpha)
        End Function

        ''' <summary>
        ''' Acts as an alpha floor: it raises values below the minimum and keeps higher ones. For
        ''' example, 100 with a minimum of 150 gives 150, and 200 gives 200.
        ''' </summary>
        Private Shared Function MaxAlpha(current As Byte, minimum As Byte) As Byte
            Return If(current < minimum, minimum, current)
        End Function

        ''' <summary>
        ''' A negative multiplier is clamped to 0, and the result is clamped to the byte range, so a
        ''' factor above 1 cannot overflow. CInt rounds to the nearest whole number; for example,
        ''' 100 times 0.88 gives 88.
        ''' </summary>
        Private Shared Function ScaleAlpha(alpha As Byte, mul As Single) As Byte
            Dim v As Integer = CInt(alpha * Math.Max(0.0F, mul))
            If v < 0 Then v = 0
            If v > 255 Then v = 255
            Return CByte(v)
        End Function

        ''' <summary>
        ''' True only when every bit set in state is also set in value.
        ''' </summary>
        Private Shared Function Has(value As MelneZaState, state As MelneZaState) As Boolean
            Return (value And state) = state
        End Function

    End Class

End Namespace
