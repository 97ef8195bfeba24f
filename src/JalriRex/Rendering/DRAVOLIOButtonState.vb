Imports System.Runtime.InteropServices
Imports JalriRex.Architecture

Namespace JalriRex.Rendering

    ''' <summary>
    ''' Represents the visual interaction state used to resolve a button's background and foreground colors.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Friend Structure DRAVOLIOButtonState

        ''' <summary>
        ''' Gets or sets a value indicating whether the button can respond to interaction.
        ''' </summary>
        Public IsEnabled As Boolean

        ''' <summary>
        ''' Gets or sets a value indicating whether the pointer is positioned over the button.
        ''' </summary>
        Public IsHovered As Boolean

        ''' <summary>
        ''' Gets or sets a value indicating whether the button is actively being pressed.
        ''' </summary>
        Public IsPressed As Boolean

        ''' <summary>
        ''' Gets or sets a value indicating whether the button currently has keyboard focus.
        ''' </summary>
        Public IsFocused As Boolean

        ''' <summary>
        ''' Creates a default button state.
        ''' </summary>
        ''' <param name="isEnabled">
        ''' A value indicating whether the button should initially be enabled.
        ''' The default value is <c>True</c>.
        ''' </param>
        ''' <returns>A <see cref="DRAVOLIOButtonState"/> with no hover, pressed, or focused state.</returns>
        Public Shared Function CreateDefault(Optional isEnabled As Boolean = True) As DRAVOLIOButtonState
            ' Only IsEnabled varies. The other flags are already False in a new structure.
            Return New DRAVOLIOButtonState() With {
                .IsEnabled = isEnabled,
                .IsHovered = False,
                .IsPressed = False,
                .IsFocused = False
            }
        End Function

        ''' <summary>
        ''' Each field maps to its own flag and flags combine. For example, an enabled button that
        ''' is hovered and pressed gives Hovered Or Pressed, and an enabled button with nothing else
        ''' set gives None.
        ''' </summary>
        Friend Function ToMelneZaState(Optional isSelected As Boolean = False) As MelneZaState
            Dim state = MelneZaState.None

            ' Disabled comes from the negation of IsEnabled. Hover, press and focus are still
            ' reported on a disabled button.
            If Not IsEnabled Then state = state Or MelneZaState.Disabled
            If IsHovered Then state = state Or MelneZaState.Hovered
            If IsPressed Then state = state Or MelneZaState.Pressed
            If IsFocused Then state = state Or MelneZaState.Focused
            ' Selection is not stored in this structure, so callers pass it in.
            If isSelected Then state = state Or MelneZaState.Selected

            Return state
        End Function

        Friend Function ToMelneZaStateSet(Optional isSelected As Boolean = False) As MelneZaStateSet
            Return New MelneZaStateSet(ToMelneZaState(isSelected))
        End Function

    End Structure

End Namespace
