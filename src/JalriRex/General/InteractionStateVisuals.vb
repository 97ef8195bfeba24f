' Turns an interaction-state flag set into the colours and strengths used to paint an interaction
' overlay. Every resolver first collapses the flags with NormalizeVisualState, which keeps one
' state by the priority disabled, pressed, selected, focused, hovered. Colours come from the
' theme's Interaction settings, with danger variants chosen by a flag, and fall back to
' transparent. Strengths come from InteractionPersonalityProfiles for the control kind and are
' clamped to the range 0 to 1. The ring lookups have no disabled case, so a disabled state yields
' no ring colour and no ring strength.
Imports SkiaSharp

Imports JalriRex.Architecture
Imports JalriRex.Theming
Imports JalriRex.Values

Namespace JalriRex.General
    Friend NotInheritable Class InteractionStateVisuals

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A missing theme or interaction block yields transparent rather than throwing. With
        ''' danger set, only the Danger entries are consulted: if DangerPressed.Fill is disabled,
        ''' the result is transparent, not the ordinary Pressed fill. Disabled uses DisabledFill
        ''' whether or not danger is set.
        ''' </summary>
        Friend Shared Function ResolveFillColor(theme As IAppTheme,
                                                kind As CommonEnums.ControlKind,
                                                state As MelneZaState,
                                                Optional danger As Boolean = False) As SKColor
            If theme Is Nothing Then Return SKColors.Transparent
            If theme.Interaction Is Nothing Then Return SKColors.Transparent

            Select Case NormalizeVisualState(state)
                Case MelneZaState.Disabled
                    If theme.Interaction.DisabledFill.Enabled Then Return theme.Interaction.DisabledFill.Color

                Case MelneZaState.Pressed
                    If danger Then
                        If theme.Interaction.DangerPressed.Fill.Enabled Then Return theme.Interaction.DangerPressed.Fill.Color
                    ElseIf theme.Interaction.Pressed.Fill.Enabled Then
                        Return theme.Interaction.Pressed.Fill.Color
                    End If

                Case MelneZaState.Selected
                    If danger Then
                        If theme.Interaction.DangerSelected.Fill.Enabled Then Return theme.Interaction.DangerSelected.Fill.Color
                    ElseIf theme.Interaction.Selected.Fill.Enabled Then
                        Return theme.Interaction.Selected.Fill.Color
                    End If

                Case MelneZaState.Focused
                    If danger Then
                        If theme.Interaction.DangerFocused.Fill.Enabled Then Return theme.Interaction.DangerFocused.Fill.Color
                    ElseIf theme.Interaction.Focused.Fill.Enabled Then
                        Return theme.Interaction.Focused.Fill.Color
                    End If

                Case MelneZaState.Hovered
                    If danger Then
                        If theme.Interaction.DangerHover.Fill.Enabled Then Return theme.Interaction.DangerHover.Fill.Color
                    ElseIf theme.Interaction.Hover.Fill.Enabled Then
                        Return theme.Interaction.Hover.Fill.Color
                    End If
            End Select

            Return SKColors.Transparent
        End Function

        ''' <summary>
        ''' Mirrors ResolveFillColor for the ring. A disabled state falls through the Select to
        ''' transparent, because there is no disabled ring entry.
        ''' </summary>
        Friend Shared Function ResolveRingColor(theme As IAppTheme,
                                                kind As CommonEnums.ControlKind,
                                                state As MelneZaState,
                                                Optional danger As Boolean = False) As SKColor
            If theme Is Nothing Then Return SKColors.Transparent
            If theme.Interaction Is Nothing Then Return SKColors.Transparent

            Select Case NormalizeVisualState(state)
                Case MelneZaState.Pressed
                    If danger Then
                        If theme.Interaction.DangerPressed.Ring.Enabled Then Return theme.Interaction.DangerPressed.Ring.Color
                    ElseIf theme.Interaction.Pressed.Ring.Enabled Then
                        Return theme.Interaction.Pressed.Ring.Color
                    End If

                Case MelneZaState.Selected
                    If danger Then
                        If theme.Interaction.DangerSelected.Ring.Enabled Then Return theme.Interaction.DangerSelected.Ring.Color
                    ElseIf theme.Interaction.Selected.Ring.Enabled Then
                        Return theme.Interaction.Selected.Ring.Color
                    End If

                Case MelneZaState.Focused
                    If danger Then
                        If theme.Interaction.DangerFocused.Ring.Enabled Then Return theme.Interaction.DangerFocused.Ring.Color
                    ElseIf theme.Interaction.Focused.Ring.Enabled Then
                        Return theme.Interaction.Focused.Ring.Color
                    End If

                Case MelneZaState.Hovered
                    If danger Then
                        If theme.Interaction.DangerHover.Ring.Enabled Then Return theme.Interaction.DangerHover.Ring.Color
                    ElseIf theme.Interaction.Hover.Ring.Enabled Then
                        Return theme.Interaction.Hover.Ring.Color
                    End If
            End Select

            Return SKColors.Transparent
        End Function

        ''' <summary>
        ''' The strength comes from the kind's personality profile, not from the theme. A disabled
        ''' layer gives 0 whatever strength it stores, Disabled reads DisabledFill, and None gives
        ''' 0.
        ''' </summary>
        Friend Shared Function ResolveFillStrength(kind As CommonEnums.ControlKind, state As MelneZaState) As Single
            Dim normalized = NormalizeVisualState(state)
            Dim p = InteractionPersonalityProfiles.ResolveProfile(kind)

            Select Case normalized
                Case MelneZaState.Hovered : Return ResolveLayerStrength(p.Hover.Fill)
                Case MelneZaState.Pressed : Return ResolveLayerStrength(p.Pressed.Fill)
                Case MelneZaState.Selected : Return ResolveLayerStrength(p.Selected.Fill)
                Case MelneZaState.Focused : Return ResolveLayerStrength(p.Focused.Fill)
                Case MelneZaState.Disabled : Return ResolveLayerStrength(p.DisabledFill)
                Case Else : Return 0.0F
            End Select
        End Function

        ''' <summary>
        ''' Works like ResolveFillStrength, but disabled and none both give 0.
        ''' </summary>
        Friend Shared Function ResolveRingStrength(kind As CommonEnums.ControlKind, state As MelneZaState) As Single
            Dim normalized = NormalizeVisualState(state)
            Dim p = InteractionPersonalityProfiles.ResolveProfile(kind)

            Select Case normalized
                Case MelneZaState.Hovered : Return ResolveLayerStrength(p.Hover.Ring)
                Case MelneZaState.Pressed : Return ResolveLayerStrength(p.Pressed.Ring)
                Case MelneZaState.Selected : Return ResolveLayerStrength(p.Selected.Ring)
                Case MelneZaState.Focused : Return ResolveLayerStrength(p.Focused.Ring)
                Case Else : Return 0.0F
            End Select
        End Function

        ''' <summary>
        ''' The order of the checks sets the priority when several flags are set. For example,
        ''' Hovered Or Pressed returns Pressed, and Disabled Or Selected returns Disabled, so
        ''' disabled always wins.
        ''' </summary>
        Friend Shared Function NormalizeVisualState(state As MelneZaState) As MelneZaState
            If Has(state, MelneZaState.Disabled) Then Return MelneZaState.Disabled
            If Has(state, MelneZaState.Pressed) Then Return MelneZaState.Pressed
            If Has(state, MelneZaState.Selected) Then Return MelneZaState.Selected
            If Has(state, MelneZaState.Focused) Then Return MelneZaState.Focused
            If Has(state, MelneZaState.Hovered) Then Return MelneZaState.Hovered
            Return MelneZaState.None
        End Function

        ''' <summary>
        ''' True only when every bit of the mask is also set in value.
        ''' </summary>
        Private Shared Function Has(value As MelneZaState, state As MelneZaState) As Boolean
            Return (value And state) = state
        End Function

        Private Shared Function ResolveLayerStrength(layer As InteractionPersonalityProfiles.InteractionLayerTuning) As Single
            If Not layer.Enabled Then Return 0.0F
            Return Clamp01(layer.Strength)
        End Function

        ''' <summary>
        ''' Non-finite strengths become 0 rather than being clamped to an edge, so positive infinity
        ''' gives 0, not 1. Finite values are clamped, so 1.4 becomes 1 and -0.2 becomes 0.
        ''' </summary>
        Private Shared Function Clamp01(v As Single) As Single
            If Single.IsNaN(v) OrElse Single.IsInfinity(v) Then Return 0.0F
            If v < 0.0F Then Return 0.0F
            If v > 1.0F Then Return 1.0F
            Return v
        End Function

    End Class
End Namespace
