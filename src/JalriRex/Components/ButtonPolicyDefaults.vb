Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Theming
Imports JalriRex.General

Namespace JalriRex.Components

    ''' <summary>
    ''' Helpers por defecto para las políticas internas del DRAVOLIOButton.
    ''' Consolida factories vacíos y comparaciones de flags de estado interactivo
    ''' para evitar duplicación entre las políticas del botón.
    ''' </summary>
    Friend NotInheritable Class ButtonPolicyDefaults

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Crea un ButtonSurfaceTheme completamente transparente.
        ''' Se usa como valor inicial seguro en resultados de policies.
        ''' </summary>
        Friend Shared Function TransparentSurface() As ButtonSurfaceTheme
            ' All nine surface colours are transparent.
            Return New ButtonSurfaceTheme(
            SKColors.Transparent, SKColors.Transparent, SKColors.Transparent,
            SKColors.Transparent, SKColors.Transparent, SKColors.Transparent,
            SKColors.Transparent, SKColors.Transparent, SKColors.Transparent
        )
        End Function

        ''' <summary>
        ''' Crea un InteractionOverlaySpec deshabilitado (sin fill ni ring).
        ''' Se usa como valor inicial o en estados sin preview activo.
        ''' </summary>
        Friend Shared Function EmptyOverlaySpec() As InteractionOverlaySpec
            ' Fill and ring both start off. SrcOver blending and zero insets mean that enabling
            ' either one draws with normal blending and no extra inset.
            Return New InteractionOverlaySpec With {
            .FillEnabled = False,
            .RingEnabled = False,
            .Fill = SKColors.Transparent,
            .Ring = SKColors.Transparent,
            .FillBlendMode = SKBlendMode.SrcOver,
            .ExtraFillInsetPx = 0.0F,
            .ExtraRingInsetPx = 0.0F,
            .Shape = InteractionOverlayShape.Closed,
            .State = MelneZaState.None
        }
        End Function

        ''' <summary>
        ''' Verifica si un MelneZaState contiene un flag concreto.
        ''' </summary>
        Friend Shared Function Has(state As MelneZaState, flag As MelneZaState) As Boolean
            ' Every bit of flag must be present, so a combined flag matches only when all of its
            ' parts are set.
            Return (state And flag) = flag
        End Function

        ''' <summary>
        ''' Prioridad dominante de estados interactivos para el botón.
        ''' DON'T CHANGE.
        ''' </summary>
        Friend Shared Function DominantState(state As MelneZaState) As MelneZaState
            ' The check order is the priority: Disabled, then Pressed, Selected, Hovered and
            ' Focused. For example, Hovered, Pressed and Focused together give Pressed. Reordering
            ' changes which look wins.
            If Has(state, MelneZaState.Disabled) Then Return MelneZaState.Disabled
            If Has(state, MelneZaState.Pressed) Then Return MelneZaState.Pressed
            If Has(state, MelneZaState.Selected) Then Return MelneZaState.Selected
            If Has(state, MelneZaState.Hovered) Then Return MelneZaState.Hovered
            If Has(state, MelneZaState.Focused) Then Return MelneZaState.Focused
            Return MelneZaState.None
        End Function

        ''' <summary>
        ''' Indica si el estado permite interacción visual (no está deshabilitado).
        ''' </summary>
        Friend Shared Function IsInteractive(state As MelneZaState) As Boolean
            ' False both for disabled and for a state with none of the five flags set, so an idle
            ' button counts as not interactive.
            Dim s = DominantState(state)
            Return s <> MelneZaState.None AndAlso s <> MelneZaState.Disabled
        End Function

    End Class

End Namespace
