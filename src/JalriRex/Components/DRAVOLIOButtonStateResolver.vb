Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Theming
Imports JalriRex.General

Namespace JalriRex.Components

    ''' <summary>
    ''' Resolvedor interno de estados interactivos del DRAVOLIOButton.
    ''' Aplica el flujo canónico:
    ''' Estado runtime del control -> MelneZaState normalizado
    ''' -> ButtonVisualPolicy
    ''' Consolida la resolución de estado en un solo punto.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOButtonStateResolver

        ''' <summary>
        ''' Spec estructural de renderizado del botón para un estado interactivo dado.
        ''' </summary>
        Friend Structure ButtonStateRenderSpec
            Public InteractionState As MelneZaState
            Public InteractionStateSet As MelneZaStateSet

            Public Surface As ButtonSurfaceTheme
            Public TextColor As SKColor
            Public IconColor As SKColor

            Public Overlay As InteractionOverlaySpec
            Public ShadowRect As SKRect
            Public ContentOffsetY As Single
        End Structure

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Always returns a spec. When the theme context, theme or contract is missing, every
        ''' colour is transparent, the offset is zero and ShadowRect equals baseRect, so drawing it
        ''' shows nothing.
        ''' </summary>
        Friend Shared Function ResolveRenderSpec(
        ctx As ThemeContext,
        personality As ButtonPersonality,
        intent As ButtonIntent,
        isDefault As Boolean,
        state As DRAVOLIOButtonState,
        contract As DRAVOLIOResolvedComponentContract,
        isSelected As Boolean,
        baseRect As SKRect,
        dpi As Single) As ButtonStateRenderSpec

            ' InteractionState and InteractionStateSet hold this normalized value, while
            ' ButtonVisualPolicy below receives the raw DRAVOLIOButtonState and isSelected instead.
            Dim normalizedState = MelneZaResolver.NormalizeState(
            state.ToMelneZaState(isSelected))

            Dim spec As New ButtonStateRenderSpec With {
            .InteractionState = normalizedState,
            .InteractionStateSet = New MelneZaStateSet(normalizedState),
            .Surface = ButtonPolicyDefaults.TransparentSurface(),
            .TextColor = SKColors.Transparent,
            .IconColor = SKColors.Transparent,
            .Overlay = ButtonPolicyDefaults.EmptyOverlaySpec(),
            .ShadowRect = baseRect,
            .ContentOffsetY = 0.0F
        }

            If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse contract Is Nothing Then
                Return spec
            End If

            ' Reached only after the null checks, so a missing contract returns the fallback
            ' without asserting.
            contract.AssertConsumable()

            Dim visual = ButtonVisualPolicy.Resolve(
            ctx,
            personality,
            intent,
            isDefault,
            state,
            contract,
            isSelected,
            baseRect,
            dpi)

            ' Only these six fields come from the visual policy. The interaction state fields keep
            ' the normalized value computed here.
            spec.Surface = visual.Surface
            spec.TextColor = visual.TextColor
            spec.IconColor = visual.IconColor
            spec.Overlay = visual.Overlay
            spec.ShadowRect = visual.ShadowRect
            spec.ContentOffsetY = visual.ContentOffsetY

            Return spec
        End Function

    End Class

End Namespace
