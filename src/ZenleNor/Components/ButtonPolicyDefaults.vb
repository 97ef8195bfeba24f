' Holds shared fallback values and state-flag helpers for button rendering: a surface whose nine
' colors are all transparent, an overlay spec with fill and ring switched off, a bitwise flag
' test, and a fixed priority that reduces a combined MelneZaState to one dominant flag.
Imports SkiaSharp
Imports ZenleNor.Theming
Imports ZenleNor.Architecture
Imports ZenleNor.General

Namespace ZenleNor.Components

''' <summary>
''' Gemeinsame Fallback- und Normalisierungswerte für Button-Renderentscheidungen.
''' </summary>
Friend NotInheritable Class ButtonPolicyDefaults

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Erzeugt eine vollständig transparente Button-Oberfläche als robuste Fallback-Basis.
    ''' </summary>
    Friend Shared Function TransparentSurface() As DRAVOLIOButtonSurfaceTheme
        Return New DRAVOLIOButtonSurfaceTheme(SKColors.Transparent, SKColors.Transparent, SKColors.Transparent, SKColors.Transparent, SKColors.Transparent, SKColors.Transparent, SKColors.Transparent, SKColors.Transparent, SKColors.Transparent)
    End Function

    ''' <summary>
    ''' Erzeugt ein neutrales Leer-Overlay ohne sichtbare Zustandsdarstellung.
    ''' </summary>
    Friend Shared Function EmptyOverlaySpec() As DRAVOLIOVisualInteractionOverlaySpec
        Dim spec As New DRAVOLIOVisualInteractionOverlaySpec()
        spec.FillEnabled = False
        spec.RingEnabled = False
        spec.Fill = SKColors.Transparent
        spec.Ring = SKColors.Transparent
        spec.FillBlendMode = SKBlendMode.SrcOver
        spec.ExtraFillInsetPx = 0F
        spec.ExtraRingInsetPx = 0F
        spec.Shape = DRAVOLIOVisualInteractionOverlayShape.Closed
        spec.State = MelneZaState.None
        Return spec
    End Function

    Friend Shared Function Has(ByVal state As MelneZaState, ByVal flag As MelneZaState) As Boolean
        ' Returns True only when every bit of flag is set in state. With flag = None the test is
        ' always True, because both sides are zero.
        Return (state And flag) = flag
    End Function

    Friend Shared Function DominantState(ByVal state As MelneZaState) As MelneZaState
        ' The priority is fixed: Disabled, Pressed, Selected, Hovered, Focused. For example,
        ' Hovered Or Pressed Or Focused yields Pressed, and Disabled Or Pressed yields Disabled.
        If Has(state, MelneZaState.Disabled) Then
            Return MelneZaState.Disabled
        End If

        If Has(state, MelneZaState.Pressed) Then
            Return MelneZaState.Pressed
        End If

        If Has(state, MelneZaState.Selected) Then
            Return MelneZaState.Selected
        End If

        If Has(state, MelneZaState.Hovered) Then
            Return MelneZaState.Hovered
        End If

        If Has(state, MelneZaState.Focused) Then
            Return MelneZaState.Focused
        End If

        Return MelneZaState.None
    End Function

    Friend Shared Function IsInteractive(ByVal state As MelneZaState) As Boolean
        ' A state counts as interactive when some interaction flag dominates and it is not
        ' Disabled. Focused alone gives True, while Disabled Or Hovered and None both give False.
        Dim dominant As MelneZaState = DominantState(state)
        Return dominant <> MelneZaState.None AndAlso dominant <> MelneZaState.Disabled
    End Function

End Class

End Namespace
