' Mutable value-type snapshot of the enabled, hover, press and focus flags that the interaction
' controller copies and returns. ToMelneZaState turns it into state flags for the visual policies,
' and selection is supplied by the caller.
Imports JalriRex.Architecture

Namespace JalriRex.Components

    ''' <summary>
    ''' Snapshot interno del estado interactivo actual del DRAVOLIOButton.
    ''' Centraliza el estado runtime del control sin mezclarlo con intención semántica,
    ''' personalidad estructural ni tema visual.
    ''' </summary>
    Friend Structure DRAVOLIOButtonState
        Public IsEnabled As Boolean
        Public IsHovered As Boolean
        Public IsPressed As Boolean
        Public IsFocused As Boolean

        ''' <summary>
        ''' Starts with every interaction flag cleared; only Enabled is configurable.
        ''' </summary>
        Public Shared Function CreateDefault(Optional isEnabled As Boolean = True) As DRAVOLIOButtonState
            Return New DRAVOLIOButtonState With {
                .IsEnabled = isEnabled,
                .IsHovered = False,
                .IsPressed = False,
                .IsFocused = False
            }
        End Function

        ''' <summary>
        ''' Each set field adds one flag, with IsEnabled inverted into Disabled, and no precedence
        ''' is applied. Example: enabled, hovered, pressed and isSelected True give Hovered, Pressed
        ''' and Selected combined.
        ''' </summary>
        Friend Function ToMelneZaState(Optional isSelected As Boolean = False) As MelneZaState
            Dim resolved = MelneZaState.None

            If Not IsEnabled Then
                resolved = resolved Or MelneZaState.Disabled
            End If

            If IsHovered Then
                resolved = resolved Or MelneZaState.Hovered
            End If

            If IsPressed Then
                resolved = resolved Or MelneZaState.Pressed
            End If

            If IsFocused Then
                resolved = resolved Or MelneZaState.Focused
            End If

            If isSelected Then
                resolved = resolved Or MelneZaState.Selected
            End If

            Return resolved
        End Function

        Friend Function ToMelneZaStateSet(Optional isSelected As Boolean = False) As MelneZaStateSet
            Return New MelneZaStateSet(ToMelneZaState(isSelected))
        End Function

    End Structure

End Namespace
