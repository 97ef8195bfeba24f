' Combines the surface policy and the content policy into one set of values for drawing a button.
' Resolve starts from a transparent fallback and returns it unchanged when the theme context,
' contract or theme is missing. Otherwise ButtonSurfacePolicy supplies the surface, overlay and
' shadow rectangle. The interaction state it reports is then passed to ButtonContentPolicy, which
' supplies the text and icon colors and the vertical content offset, so the surface must be
' resolved first.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports JalriRex.Theming
Imports JalriRex.Architecture

Namespace JalriRex.Components

    Friend NotInheritable Class ButtonVisualPolicy
        Private Sub New()
        End Sub

        Friend Shared Function Resolve(
            ByVal ctx As ThemeContext,
            ByVal personality As ButtonPersonality,
            ByVal intent As ButtonIntent,
            ByVal isDefault As Boolean,
            ByVal state As DRAVOLIOButtonState,
            ByVal contract As DRAVOLIOResolvedComponentContract,
            ByVal isSelected As Boolean,
            ByVal baseRect As SKRect,
            ByVal dpi As Single) As ButtonVisualResult

            ' The fallback is built before any check, so every early return still yields a
            ' complete result that draws nothing visible.
            Dim result As ButtonVisualResult = CreateFallback(baseRect)

            If ctx Is Nothing OrElse contract Is Nothing Then
                Return result
            End If

            ' The contract is asserted as soon as it is known to be non-null, even when the theme
            ' check below then returns the fallback.
            contract.AssertConsumable()

            If ctx.Theme Is Nothing Then
                Return result
            End If

            Dim surfaceResult As ButtonSurfacePolicy.ButtonSurfaceVisualResult =
                ButtonSurfacePolicy.Resolve(ctx,
                                            personality,
                                            intent,
                                            isDefault,
                                            state,
                                            contract,
                                            isSelected,
                                            baseRect,
                                            dpi)

            ' Content colors depend on the interaction state the surface policy settled on, not on
            ' the raw button state passed in.
            Dim contentResult As ButtonContentPolicy.ButtonContentVisualResult =
                ButtonContentPolicy.Resolve(ctx,
                                            personality,
                                            intent,
                                            surfaceResult.InteractionState,
                                            dpi)

            result.Surface = surfaceResult.Surface
            result.TextColor = contentResult.TextColor
            result.IconColor = contentResult.IconColor
            result.Overlay = surfaceResult.Overlay
            result.ShadowRect = surfaceResult.ShadowRect
            result.ContentOffsetY = contentResult.ContentOffsetY

            Return result
        End Function

        ''' <summary>
        ''' Fallback values are transparent colors, an empty overlay, zero content offset and a
        ''' shadow rectangle equal to the base rectangle.
        ''' </summary>
        Private Shared Function CreateFallback(ByVal baseRect As SKRect) As ButtonVisualResult
            Return New ButtonVisualResult() With {
                .Surface = ButtonPolicyDefaults.TransparentSurface(),
                .TextColor = SKColors.Transparent,
                .IconColor = SKColors.Transparent,
                .Overlay = ButtonPolicyDefaults.EmptyOverlaySpec(),
                .ShadowRect = baseRect,
                .ContentOffsetY = 0.0F
            }
        End Function

        ''' <summary>
        ''' A value type, so each caller receives its own copy of the resolved fields.
        ''' </summary>
        Friend Structure ButtonVisualResult
            Friend Surface As Theming.ButtonSurfaceTheme
            Friend TextColor As SKColor
            Friend IconColor As SKColor
            Friend Overlay As General.InteractionOverlaySpec
            Friend ShadowRect As SKRect
            Friend ContentOffsetY As Single
        End Structure

    End Class

End Namespace
