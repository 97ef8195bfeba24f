' Holds the four interaction flags that the controller copies and returns, and converts them into
' MelneZaState flags for theme resolution.
Imports ZenleNor.Architecture

Namespace ZenleNor.Components

''' <summary>
''' Button interaction state bag, mutated by DRAVOLIOButtonInteractionController.
''' </summary>
Friend Structure DRAVOLIOButtonState

    Friend IsEnabled As Boolean
    Friend IsHovered As Boolean
    Friend IsPressed As Boolean
    Friend IsFocused As Boolean

    ''' <summary>
    ''' The default state has all interaction flags off; only IsEnabled is configurable.
    ''' </summary>
    Friend Shared Function CreateDefault(Optional ByVal isEnabled As Boolean = True) As DRAVOLIOButtonState
        Return New DRAVOLIOButtonState() With {
            .IsEnabled = isEnabled,
            .IsHovered = False,
            .IsPressed = False,
            .IsFocused = False
        }
    End Function

    Friend Function ToMelneZaState(Optional ByVal isSelected As Boolean = False) As MelneZaState
        Dim result As MelneZaState = MelneZaState.None

        ' Selection is not stored in the structure, so the caller passes it in. For example,
        ' enabled, hovered and pressed with isSelected = True gives Hovered Or Pressed Or
        ' Selected, and being disabled adds Disabled.
        If Not IsEnabled Then result = result Or MelneZaState.Disabled
        If IsHovered Then result = result Or MelneZaState.Hovered
        If IsPressed Then result = result Or MelneZaState.Pressed
        If IsFocused Then result = result Or MelneZaState.Focused
        If isSelected Then result = result Or MelneZaState.Selected

        Return result
    End Function

    Friend Function ToMelneZaStateSet(Optional ByVal isSelected As Boolean = False) As MelneZaStateSet
        Return New MelneZaStateSet(ToMelneZaState(isSelected))
    End Function

End Structure

End Namespace
