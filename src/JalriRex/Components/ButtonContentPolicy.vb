' Works out the text colour, icon colour and vertical content offset that a button draws with,
' from the theme context, personality, intent and interactive state flags. Resolve starts from a
' transparent, zero-offset result and returns it unchanged when the context or its theme is
' missing. Otherwise ResolveTextTheme picks the colour set, ResolveVisibleColor swaps any fully
' transparent choice for an app-theme colour or black, and ResolveContentOffsetY adds a downward
' shift while pressed.
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Theming

Namespace JalriRex.Components

    ''' <summary>
    ''' Política interna de contenido visual del DRAVOLIOButton.
    ''' Resuelve los colores efectivos de texto/icono y el desplazamiento
    ''' vertical del contenido según la personalidad y el estado interactivo.
    ''' </summary>
    Friend NotInheritable Class ButtonContentPolicy

        ''' <summary>
        ''' Resultado interno de la política de contenido del botón.
        ''' </summary>
        Friend Structure ButtonContentVisualResult
            ''' <summary>
            ''' After a Resolve that reaches the theme, this colour always has alpha above zero,
            ''' because ResolveVisibleColor ends in opaque black.
            ''' </summary>
            Public TextColor As SKColor
            Public IconColor As SKColor
            ''' <summary>
            ''' Only 0, 0.35 or 0.75 come out of ResolveContentOffsetY; the fallback result keeps 0.
            ''' </summary>
            Public ContentOffsetY As Single
        End Structure

        ''' <summary>
        ''' Only shared members exist, so the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Colours depend on Disabled alone, while the offset also depends on Pressed and
        ''' personality; both parts read the same state flags independently.
        ''' </summary>
        Friend Shared Function Resolve(
            ctx As ThemeContext,
            personality As ButtonPersonality,
            intent As ButtonIntent,
            state As MelneZaState,
            dpi As Single
        ) As ButtonContentVisualResult

            ' Callers get invisible content, not an exception, when the theme context or app theme
            ' is absent.
            Dim result = CreateFallback()
            If ctx Is Nothing Then Return result

            Dim app = ctx.Theme
            If app Is Nothing Then Return result

            ' Danger intent is settled here before the button theme is consulted, so it wins over
            ' any personality-specific colours.
            Dim textTheme = ResolveTextTheme(ctx, app, personality, intent)

            ' Disabled outranks every other flag for colour: Disabled plus Pressed still takes the
            ' disabled colours.
            If ButtonPolicyDefaults.Has(state, MelneZaState.Disabled) Then
                result.TextColor = ResolveVisibleColor(textTheme.DisabledText, app.TextColors.DisabledText)
                ' The disabled icon falls back to the disabled text colour, since the app theme
                ' supplies no separate icon colour here.
                result.IconColor = ResolveVisibleColor(textTheme.DisabledIcon, app.TextColors.DisabledText)
            Else
                result.TextColor = ResolveVisibleColor(textTheme.Text, app.TextColors.PrimaryText)
                ' The enabled icon likewise falls back to the primary text colour.
                result.IconColor = ResolveVisibleColor(textTheme.Icon, app.TextColors.PrimaryText)
            End If

            result.ContentOffsetY = ResolveContentOffsetY(personality, state)

            Return result
        End Function

        Private Shared Function CreateFallback() As ButtonContentVisualResult
            Return New ButtonContentVisualResult With {
                .TextColor = SKColors.Transparent,
                .IconColor = SKColors.Transparent,
                .ContentOffsetY = 0.0F
            }
        End Function

        ''' <summary>
        ''' A colour counts as missing only when its alpha is 0. For example, a transparent
        ''' candidate with an opaque fallback returns the fallback, and when both have alpha 0 the
        ''' result is Black.
        ''' </summary>
        Private Shared Function ResolveVisibleColor(candidate As SKColor, fallback As SKColor) As SKColor
            If candidate.Alpha > 0 Then Return candidate
            If fallback.Alpha > 0 Then Return fallback
            Return SKColors.Black
        End Function

        ''' <summary>
        ''' Priority is Danger intent first, then ctx.ButtonTheme for the personality and intent,
        ''' then the app's primary and disabled text colours. The personality only matters in the
        ''' middle step.
        ''' </summary>
        Private Shared Function ResolveTextTheme(
            ctx As ThemeContext,
            app As IAppTheme,
            personality As ButtonPersonality,
            intent As ButtonIntent
        ) As ButtonTextTheme
            If intent = ButtonIntent.Danger Then
                Return New ButtonTextTheme(
                app.TextColors.InverseText,
                app.TextColors.InverseText,
                app.TextColors.DisabledText,
                app.TextColors.DisabledText
            )
            End If

            ' The button theme is optional on the context; without it, every non-Danger intent
            ' shares the same app text colours.
            Dim buttonTheme = ctx.ButtonTheme
            If buttonTheme IsNot Nothing Then
                Return buttonTheme.Text(personality, intent)
            End If

            Return New ButtonTextTheme(
            app.TextColors.PrimaryText,
            app.TextColors.PrimaryText,
            app.TextColors.DisabledText,
            app.TextColors.DisabledText
        )
        End Function

        ''' <summary>
        ''' Example: Pressed with personality Tal gives 0.35; Pressed with any other personality
        ''' gives 0.75; Hovered alone or Disabled plus Pressed gives 0.
        ''' </summary>
        Private Shared Function ResolveContentOffsetY(
            personality As ButtonPersonality,
            state As MelneZaState
        ) As Single
            ' Checked before Pressed, so a disabled button never shifts even if a press flag is
            ' still set.
            If ButtonPolicyDefaults.Has(state, MelneZaState.Disabled) Then
                Return 0.0F
            End If

            If ButtonPolicyDefaults.Has(state, MelneZaState.Pressed) Then
                If personality = ButtonPersonality.Tal Then
                    Return 0.35F
                End If

                Return 0.75F
            End If

            Return 0.0F
        End Function

    End Class

End Namespace
