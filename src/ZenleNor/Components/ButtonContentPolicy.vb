' Turns button content theme data into concrete text and icon colors plus a vertical content
' offset for one interaction state. Resolve starts from a transparent, zero-offset result and
' returns it unchanged when there is no context or app theme. Otherwise it picks a text theme,
' chooses the disabled or normal color pair from it, and derives the offset from the personality
' and state. ResolveVisibleColor ensures that once a theme is present, neither color comes out
' fully transparent.
Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.Architecture

Namespace ZenleNor.Components

''' <summary>
''' Konsumiert Button-Content-Theme-Daten und resolviert daraus
''' konkrete Paint-Farben sowie Content-Offsets pro Interaktionszustand.
''' </summary>
Friend NotInheritable Class ButtonContentPolicy

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Löst Text- und Icon-Farben sowie den Pressed-Offset konsistent auf.
    ''' </summary>
    Friend Shared Function Resolve(ByVal ctx As JalriRexContext, ByVal personality As DRAVOLIOButtonPersonality, ByVal intent As DRAVOLIOButtonIntent, ByVal state As MelneZaState, ByVal dpi As Single) As ButtonContentVisualResult
        ' Starting from the transparent fallback means callers without a context or theme get
        ' invisible content rather than an arbitrary color.
        Dim resolved As ButtonContentVisualResult = CreateFallback()

        If ctx Is Nothing Then
            Return resolved
        End If

        Dim app As IMASAppTheme = ctx.Theme
        If app Is Nothing Then
            Return resolved
        End If

        Dim textTheme As DRAVOLIOButtonTextTheme = ResolveTextTheme(ctx, app, personality, intent)

        ' Disabled wins over every other flag here, so Disabled Or Hovered still takes the
        ' disabled pair. The foundation DisabledText color is the backup when the theme entry has
        ' zero alpha.
        If ButtonPolicyDefaults.Has(state, MelneZaState.Disabled) Then
            resolved.TextColor = ResolveVisibleColor(textTheme.DisabledText, DRAVOLIOAppThemeContracts.Foundation(app).TextColors.DisabledText)
            resolved.IconColor = ResolveVisibleColor(textTheme.DisabledIcon, DRAVOLIOAppThemeContracts.Foundation(app).TextColors.DisabledText)
        Else
            resolved.TextColor = ResolveVisibleColor(textTheme.Text, DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText)
            resolved.IconColor = ResolveVisibleColor(textTheme.Icon, DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText)
        End If

        resolved.ContentOffsetY = ResolveContentOffsetY(personality, state)

        Return resolved
    End Function

    Private Shared Function CreateFallback() As ButtonContentVisualResult
        Dim fallback As New ButtonContentVisualResult()
        fallback.TextColor = SKColors.Transparent
        fallback.IconColor = SKColors.Transparent
        fallback.ContentOffsetY = 0F
        Return fallback
    End Function

    Private Shared Function ResolveVisibleColor(ByVal candidate As SKColor, ByVal fallback As SKColor) As SKColor
        ' Only alpha decides visibility, so a color with alpha 0 is skipped even if its RGB
        ' channels are set. For example, a transparent candidate with an opaque fallback yields
        ' the fallback, and both transparent yields black.
        If candidate.Alpha > 0 Then
            Return candidate
        End If

        If fallback.Alpha > 0 Then
            Return fallback
        End If

        Return SKColors.Black
    End Function

    Private Shared Function ResolveTextTheme(ByVal ctx As JalriRexContext, ByVal app As IMASAppTheme, ByVal personality As DRAVOLIOButtonPersonality, ByVal intent As DRAVOLIOButtonIntent) As DRAVOLIOButtonTextTheme
        ' The Danger intent bypasses ctx.ButtonTheme entirely, whatever the personality. It builds
        ' its text theme from the foundation inverse and disabled text colors.
        If intent = DRAVOLIOButtonIntent.Danger Then
            Return New DRAVOLIOButtonTextTheme(DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText, DRAVOLIOAppThemeContracts.Foundation(app).TextColors.InverseText, DRAVOLIOAppThemeContracts.Foundation(app).TextColors.DisabledText, DRAVOLIOAppThemeContracts.Foundation(app).TextColors.DisabledText)
        End If

        Dim buttonTheme As IMASButtonTheme = ctx.ButtonTheme
        If buttonTheme IsNot Nothing Then
            Return buttonTheme.Text(personality, intent)
        End If

        ' Used when no button theme is set; the theme is built only from the foundation primary
        ' and disabled text colors.
        Return New DRAVOLIOButtonTextTheme(DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText, DRAVOLIOAppThemeContracts.Foundation(app).TextColors.PrimaryText, DRAVOLIOAppThemeContracts.Foundation(app).TextColors.DisabledText, DRAVOLIOAppThemeContracts.Foundation(app).TextColors.DisabledText)
    End Function

    Private Shared Function ResolveContentOffsetY(ByVal personality As DRAVOLIOButtonPersonality, ByVal state As MelneZaState) As Single
        ' Disabled is checked before Pressed, so a disabled button never shifts even if the
        ' Pressed flag is still set. Pressed with the Tal personality shifts by 0.35, any other
        ' personality by 0.75, and all other states give 0.
        If ButtonPolicyDefaults.Has(state, MelneZaState.Disabled) Then
            Return 0F
        End If

        If ButtonPolicyDefaults.Has(state, MelneZaState.Pressed) Then
            If personality = DRAVOLIOButtonPersonality.Tal Then
                Return 0.35F
            End If

            Return 0.75F
        End If

        Return 0F
    End Function

    Friend Structure ButtonContentVisualResult
        Friend TextColor As SKColor
        Friend IconColor As SKColor
        Friend ContentOffsetY As Single
    End Structure

End Class

End Namespace
