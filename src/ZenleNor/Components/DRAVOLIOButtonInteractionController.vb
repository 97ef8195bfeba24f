' Computes how pointer, focus, keyboard, cancel and enable events change a button's hover, press,
' focus and enabled flags. The class keeps no fields: each handler copies the passed
' DRAVOLIOButtonState structure, edits the copy and returns it, setting ShouldInvalidate when any
' flag changed. The host must therefore store the returned State and pass it into the next call.
' Clicks come only from HandleMouseUp, after a press released inside, and from
' HandleKeyboardActivate on an enabled button.
Imports System

Namespace ZenleNor.Components

''' <summary>
''' Pure, UI-agnostic button interaction state machine.
''' 
''' The controller decides how pointer / hover / press / focus inputs change
''' button state. It does not paint or raise click events; it only reports
''' ShouldInvalidate and an IsClick flag for the host to act on.
''' </summary>
Friend NotInheritable Class DRAVOLIOButtonInteractionController

    Friend Function HandleMouseMove(ByVal state As DRAVOLIOButtonState, ByVal isEnabled As Boolean, ByVal isInside As Boolean) As DRAVOLIOButtonInteractionResult
        ' Because DRAVOLIOButtonState is a structure, this assignment copies it. The caller's
        ' value stays untouched until it adopts the returned State.
        Dim nextState As DRAVOLIOButtonState = state
        Dim changed As Boolean = False

        If nextState.IsEnabled <> isEnabled Then
            nextState.IsEnabled = isEnabled
            changed = True
        End If

        ' While disabled, hover and press are cleared but focus is kept, and the pointer position
        ' is ignored.
        If Not isEnabled Then
            If nextState.IsHovered Then
                nextState.IsHovered = False
                changed = True
            End If
            If nextState.IsPressed Then
                nextState.IsPressed = False
                changed = True
            End If
            Return New DRAVOLIOButtonInteractionResult() With {.State = nextState, .ShouldInvalidate = changed}
        End If

        If nextState.IsHovered <> isInside Then
            nextState.IsHovered = isInside
            changed = True
        End If

        ' Leaving the bounds cancels the press, and moving back inside does not restore it.
        ' Dragging out and back in before release therefore produces no click.
        If nextState.IsPressed AndAlso Not isInside Then
            nextState.IsPressed = False
            changed = True
        End If

        Return New DRAVOLIOButtonInteractionResult() With {.State = nextState, .ShouldInvalidate = changed}
    End Function

    Friend Function HandleMouseDown(ByVal state As DRAVOLIOButtonState, ByVal isEnabled As Boolean, ByVal isInside As Boolean) As DRAVOLIOButtonInteractionResult
        Dim nextState As DRAVOLIOButtonState = state
        Dim changed As Boolean = False

        If nextState.IsEnabled <> isEnabled Then
            nextState.IsEnabled = isEnabled
            changed = True
        End If

        If Not isEnabled Then
            If nextState.IsHovered Then
                nextState.IsHovered = False
                changed = True
            End If
            If nextState.IsPressed Then
                nextState.IsPressed = False
                changed = True
            End If
            Return New DRAVOLIOButtonInteractionResult() With {.State = nextState, .ShouldInvalidate = changed}
        End If

        ' A press outside the bounds changes nothing except the enabled sync, and mouse down never
        ' sets focus.
        If isInside Then
            If Not nextState.IsPressed Then
                nextState.IsPressed = True
                changed = True
            End If
            If Not nextState.IsHovered Then
                nextState.IsHovered = True
                changed = True
            End If
        End If

        Return New DRAVOLIOButtonInteractionResult() With {.State = nextState, .ShouldInvalidate = changed}
    End Function

    Friend Function HandleMouseUp(ByVal state As DRAVOLIOButtonState, ByVal isEnabled As Boolean, ByVal isInside As Boolean) As DRAVOLIOButtonInteractionResult
        Dim nextState As DRAVOLIOButtonState = state
        Dim changed As Boolean = False
        Dim wasPressed As Boolean

        If nextState.IsEnabled <> isEnabled Then
            nextState.IsEnabled = isEnabled
            changed = True
        End If

        If Not isEnabled Then
            ' Unlike mouse move and mouse down, a release on a disabled button also clears focus.
            If nextState.IsPressed Then
                nextState.IsPressed = False
                changed = True
            End If
            If nextState.IsHovered Then
                nextState.IsHovered = False
                changed = True
            End If
            If nextState.IsFocused Then
                nextState.IsFocused = False
                changed = True
            End If
            Return New DRAVOLIOButtonInteractionResult() With {.State = nextState, .ShouldInvalidate = changed}
        End If

        ' Captured from the incoming state before the press is cleared below. The enabled sync
        ' above does not touch IsPressed, so this equals the press held before release.
        wasPressed = state.IsPressed

        If nextState.IsPressed Then
            nextState.IsPressed = False
            changed = True
        End If

        If nextState.IsHovered <> isInside Then
            nextState.IsHovered = isInside
            changed = True
        End If

        ' For example, down inside then release inside gives IsClick = True. Down inside, move
        ' out, release inside gives False, because the move cleared IsPressed.
        Return New DRAVOLIOButtonInteractionResult() With {
            .State = nextState,
            .ShouldInvalidate = changed,
            .IsClick = (wasPressed AndAlso isInside)
        }
    End Function

    Friend Function HandleFocus(ByVal state As DRAVOLIOButtonState) As DRAVOLIOButtonInteractionResult
        Dim nextState As DRAVOLIOButtonState = state
        ' Focus is granted regardless of enabled state, and ShouldInvalidate is True only when
        ' focus was previously off.
        Dim changed As Boolean = Not nextState.IsFocused
        nextState.IsFocused = True
        Return New DRAVOLIOButtonInteractionResult() With {.State = nextState, .ShouldInvalidate = changed}
    End Function

    Friend Function HandleBlur(ByVal state As DRAVOLIOButtonState) As DRAVOLIOButtonInteractionResult
        Dim nextState As DRAVOLIOButtonState = state
        ' Blur also ends any press, so a release after focus loss cannot click.
        Dim changed As Boolean = nextState.IsFocused OrElse nextState.IsPressed
        nextState.IsFocused = False
        nextState.IsPressed = False
        Return New DRAVOLIOButtonInteractionResult() With {.State = nextState, .ShouldInvalidate = changed}
    End Function

    Friend Function HandleKeyboardActivate(ByVal state As DRAVOLIOButtonState, ByVal isEnabled As Boolean) As DRAVOLIOButtonInteractionResult
        Dim nextState As DRAVOLIOButtonState = state
        Dim changed As Boolean = False

        If nextState.IsEnabled <> isEnabled Then
            nextState.IsEnabled = isEnabled
            changed = True
        End If

        ' When disabled, focus is left as it is and IsClick stays at its default of False.
        If Not isEnabled Then
            Return New DRAVOLIOButtonInteractionResult() With {.State = nextState, .ShouldInvalidate = changed}
        End If

        If Not nextState.IsFocused Then
            nextState.IsFocused = True
            changed = True
        End If

        ' Keyboard activation clicks on every enabled call, with no press phase and without
        ' touching IsPressed or IsHovered.
        Return New DRAVOLIOButtonInteractionResult() With {.State = nextState, .ShouldInvalidate = changed, .IsClick = True}
    End Function

    Friend Function HandleCancel(ByVal state As DRAVOLIOButtonState) As DRAVOLIOButtonInteractionResult
        Dim nextState As DRAVOLIOButtonState = state
        Dim changed As Boolean = False

        ' Cancel clears the pointer-related flags but leaves focus and enabled unchanged.
        If nextState.IsHovered Then
            nextState.IsHovered = False
            changed = True
        End If
        If nextState.IsPressed Then
            nextState.IsPressed = False
            changed = True
        End If

        Return New DRAVOLIOButtonInteractionResult() With {.State = nextState, .ShouldInvalidate = changed}
    End Function

    Friend Function HandleHostLostFocus(ByVal state As DRAVOLIOButtonState) As DRAVOLIOButtonInteractionResult
        Dim nextState As DRAVOLIOButtonState = state
        Dim changed As Boolean = False

        ' Host focus loss clears hover, press and focus, and leaves IsEnabled as it is.
        If nextState.IsHovered Then
            nextState.IsHovered = False
            changed = True
        End If
        If nextState.IsPressed Then
            nextState.IsPressed = False
            changed = True
        End If
        If nextState.IsFocused Then
            nextState.IsFocused = False
            changed = True
        End If

        Return New DRAVOLIOButtonInteractionResult() With {.State = nextState, .ShouldInvalidate = changed}
    End Function

    Friend Function HandleEnabledChanged(ByVal state As DRAVOLIOButtonState, ByVal isEnabled As Boolean) As DRAVOLIOButtonInteractionResult
        Dim nextState As DRAVOLIOButtonState = state
        Dim changed As Boolean = False

        If nextState.IsEnabled <> isEnabled Then
            nextState.IsEnabled = isEnabled
            changed = True
        End If

        ' Enabling only flips IsEnabled, and hover returns with the next mouse move. Disabling
        ' clears hover, press and focus.
        If Not isEnabled Then
            If nextState.IsHovered Then
                nextState.IsHovered = False
                changed = True
            End If
            If nextState.IsPressed Then
                nextState.IsPressed = False
                changed = True
            End If
            If nextState.IsFocused Then
                nextState.IsFocused = False
                changed = True
            End If
        End If

        Return New DRAVOLIOButtonInteractionResult() With {.State = nextState, .ShouldInvalidate = changed}
    End Function

End Class

End Namespace
