' Combines a button's surface styling and content styling into one value for the renderer. Resolve
' first builds a transparent fallback and returns it when the context, contract or theme is
' missing. Otherwise ButtonSurfacePolicy supplies the surface, overlay and shadow rect. Its
' resolved interaction state is then fed to ButtonContentPolicy, which supplies the text color,
' icon color and vertical content offset.
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Theming
Imports ZenleNor.Controls
Imports ZenleNor.General
Namespace ZenleNor.Components
Friend NotInheritable Class ButtonVisualPolicy
    Private Sub New()
    End Sub
    Friend Structure ButtonVisualResult
        Friend Surface As DRAVOLIOButtonSurfaceTheme
        Friend TextColor As SKColor
        Friend IconColor As SKColor
        Friend Overlay As DRAVOLIOVisualInteractionOverlaySpec
        Friend ShadowRect As SKRect
        Friend ContentOffsetY As Single
    End Structure
    Friend Shared Function Resolve(
        ctx As JalriRexContext,
        personality As DRAVOLIOButtonPersonality,
        intent As DRAVOLIOButtonIntent,
        isDefault As Boolean,
        state As DRAVOLIOButtonState,
        contract As DRAVOLIOResolvedComponentContract,
        isSelected As Boolean,
        baseRect As SKRect,
        dpi As Single) As ButtonVisualResult
        ' The fallback is built before any check, so every early return and the final result start
        ' from the same transparent defaults.
        Dim fallback = CreateFallback(baseRect)
        If ctx Is Nothing OrElse contract Is Nothing Then Return fallback
        ' Runs only after the null checks, so a null contract returns the fallback instead of
        ' failing here.
        contract.AssertConsumable()
        If ctx.Theme Is Nothing Then Return fallback
        Dim surfaceResult = ButtonSurfacePolicy.Resolve(ctx, personality, intent, isDefault, state, contract, isSelected, baseRect, dpi)
        ' The content colors depend on the interaction state the surface policy derived, so the
        ' surface must be resolved first.
        Dim contentResult = ButtonContentPolicy.Resolve(ctx, personality, intent, surfaceResult.DRAVOLIOVisualInteractionState, dpi)
        Dim result As ButtonVisualResult = fallback
        result.Surface = surfaceResult.Surface
        result.TextColor = contentResult.TextColor
        result.IconColor = contentResult.IconColor
        result.Overlay = surfaceResult.Overlay
        result.ShadowRect = surfaceResult.ShadowRect
        result.ContentOffsetY = contentResult.ContentOffsetY
        Return result
    End Function
    ''' <summary>
    ''' Keeps ShadowRect at baseRect, so a fallback shadow still matches the button bounds.
    ''' </summary>
    Private Shared Function CreateFallback(baseRect As SKRect) As ButtonVisualResult
        Return New ButtonVisualResult() With {
            .Surface = ButtonPolicyDefaults.TransparentSurface(),
            .TextColor = SKColors.Transparent,
            .IconColor = SKColors.Transparent,
            .Overlay = ButtonPolicyDefaults.EmptyOverlaySpec(),
            .ShadowRect = baseRect,
            .ContentOffsetY = 0.0F
        }
    End Function
End Class
End Namespace
