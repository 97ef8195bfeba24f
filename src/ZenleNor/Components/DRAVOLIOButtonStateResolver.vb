' Builds the final ButtonStateRenderSpec for one draw. It converts the interaction flags into a
' normalized MelneZaState and fills a spec with transparent colors, an empty overlay, a zero
' offset and the unmodified base rectangle. When a context, app theme and contract are all
' present, it then copies the visual result from ButtonVisualPolicy over those defaults.
Imports System
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Theming
Imports ZenleNor.General

Namespace ZenleNor.Components

''' <summary>
''' Resolves the final button render specification from one contract consumption.
''' </summary>
Friend NotInheritable Class DRAVOLIOButtonStateResolver

    Private Sub New()
    End Sub

    Friend Shared Function ResolveRenderSpec(ByVal ctx As JalriRexContext, ByVal personality As DRAVOLIOButtonPersonality, ByVal intent As DRAVOLIOButtonIntent, ByVal isDefault As Boolean, ByVal state As DRAVOLIOButtonState, ByVal contract As DRAVOLIOResolvedComponentContract, ByVal isSelected As Boolean, ByVal baseRect As SKRect, ByVal dpi As Single) As ButtonStateRenderSpec
        ' Both the state field and the state set use this normalized value, including on the
        ' early-return path.
        Dim visualInteractionState As MelneZaState = MelneZaResolver.NormalizeState(state.ToMelneZaState(isSelected))
        Dim spec As New ButtonStateRenderSpec()
        spec.DRAVOLIOVisualInteractionState = visualInteractionState
        spec.InteractionStateSet = New MelneZaStateSet(visualInteractionState)
        spec.Surface = ButtonPolicyDefaults.TransparentSurface()
        spec.TextColor = SKColors.Transparent
        spec.IconColor = SKColors.Transparent
        spec.Overlay = ButtonPolicyDefaults.EmptyOverlaySpec()
        spec.ShadowRect = baseRect
        spec.ContentOffsetY = 0F

        ' Any missing input returns the default spec, so the caller still gets the base rect and
        ' state but a transparent surface and content.
        If ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse contract Is Nothing Then
            Return spec
        End If

        ' The contract is checked before ButtonVisualPolicy consumes it.
        contract.AssertConsumable()

        ' ButtonVisualPolicy receives the raw state structure, not the normalized flags computed
        ' above.
        Dim visual As ButtonVisualPolicy.ButtonVisualResult = ButtonVisualPolicy.Resolve(ctx, personality, intent, isDefault, state, contract, isSelected, baseRect, dpi)
        spec.Surface = visual.Surface
        spec.TextColor = visual.TextColor
        spec.IconColor = visual.IconColor
        spec.Overlay = visual.Overlay
        spec.ShadowRect = visual.ShadowRect
        spec.ContentOffsetY = visual.ContentOffsetY

        Return spec
    End Function

    Friend Structure ButtonStateRenderSpec
        Friend DRAVOLIOVisualInteractionState As MelneZaState
        Friend InteractionStateSet As MelneZaStateSet
        Friend Surface As DRAVOLIOButtonSurfaceTheme
        Friend TextColor As SKColor
        Friend IconColor As SKColor
        Friend Overlay As DRAVOLIOVisualInteractionOverlaySpec
        Friend ShadowRect As SKRect
        Friend ContentOffsetY As Single
    End Structure

End Class

End Namespace
